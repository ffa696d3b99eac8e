' Code-behind for an admin panel that lists, orders, adds, edits and deletes attribute definitions
' for one scope, chosen by the CollectionId request parameter: portal-wide (-1), the root entry
' (0) or a specific entry. Page_Init resolves that scope and its entry on every request, and each
' handler afterwards relies on the _collectionId and _collection it sets. A DataList shows the
' attributes, and a hidden field carries the id of the attribute being edited across the edit
' panel's postbacks. ViewOrder is kept as a 0-based sequence by ResetViewOrder, which runs on
' first load, after a delete and on return, and a new attribute is appended at the current count.
' For a specific entry, turning off inheritance copies the inherited attributes onto that entry
' before the flag is cleared.
Imports Welnovel.DNN.Modules.DMX.Common
Imports Welnovel.DNN.Modules.DMX.Data
Imports Welnovel.DNN.Modules.DMX.Entities.Attributes
Imports Welnovel.DNN.Modules.DMX.Entities.Entries
Imports Welnovel.DNN.Modules.DMX.Framework
Imports Welnovel.DNN.Modules.DMX.UI.WebControls

Imports DotNetNuke.Common
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Services.Exceptions
Imports DotNetNuke.Services.Localization
Imports DotNetNuke.UI.Utilities
Imports DotNetNuke.Web.Client
Imports DotNetNuke.Web.Client.ClientResourceManagement

Imports System.Web.UI.WebControls

Namespace Admin

    Partial Public Class Attributes
        Inherits AdminPanel

        ''' <summary>
        ''' Permission key that a user must hold to open this panel.
        ''' </summary>
        Public Overrides ReadOnly Property RequiredPermission As String
            Get
                Return "DOCADMIN"
            End Get
        End Property

#Region " Private Properties "

        ''' <summary>
        ''' -1 is the default when the request has no CollectionId, and it selects the portal-wide
        ''' scope.
        ''' </summary>
        Private _collectionId As Integer = -1
        ''' <summary>
        ''' Stays Nothing for the portal-wide scope, so code that reads it must first check that
        ''' _collectionId is 0 or more.
        ''' </summary>
        Private _collection As EntryInfo = Nothing

#End Region

#Region " Public Properties "

        Public ReadOnly Property CollectionId As Integer
            Get
                Return _collectionId
            End Get
        End Property

        Public ReadOnly Property Collection As EntryInfo
            Get
                Return _collection
            End Get
        End Property

#End Region

#Region " Event Handlers "

        Private Sub Page_Init(sender As Object, e As EventArgs) Handles MyBase.Init

            ' Runs on every request, postbacks included, so the scope and entry are fresh before
            ' any event handler uses them.
            Request.Params.ReadValue("CollectionId", _collectionId)

            If _collectionId = -1 Then

                lblScope.Text = Localization.GetString("ScopeAll", LocalResourceFile)
                tblCollection.Visible = False

            ElseIf _collectionId = 0 Then

                ' Id 0 maps to the portal's root entry; its title goes into the scope label, but
                ' the inheritance table stays hidden because the root has nothing to inherit from.
                _collection = EntriesController.GetRootEntry(PortalId)

                lblScope.Text = String.Format(Localization.GetString("ScopeCollection", LocalResourceFile), _collection.Title)
                tblCollection.Visible = False

            Else

                _collection = EntriesController.GetEntry(PortalId, _collectionId, Locale, False, False)

                lblScope.Text = String.Format(Localization.GetString("ScopeCollection", LocalResourceFile), _collection.Title)
                ' Only a real entry (id > 0) shows the inheritance checkbox table.
                tblCollection.Visible = True

            End If

        End Sub

        Private Sub Page_Load(sender As Object, e As EventArgs) Handles MyBase.Load

            Try

                If Not IsPostBack Then

                    pnlEdit.Visible = False

                    ' Renumbers the scope's attributes before the first bind, so gaps left by
                    ' other changes don't show as odd order values.
                    ResetViewOrder()

                    BindGrid()

                    If _collectionId > 0 Then
                        chkInherit.Checked = _collection.InheritAttributes
                        ' The box is enabled only while it is checked, so an admin can turn
                        ' inheritance off here but never back on.
                        chkInherit.Enabled = chkInherit.Checked
                    End If

                End If

                ' The confirm prompts are attached on every request, not only the first one.
                ClientAPI.AddButtonConfirm(cmdDelete, Localization.GetString("Delete.Confirm", LocalResourceFile))
                ClientAPI.AddButtonConfirm(chkInherit, Localization.GetString("RemoveInherit.Confirm", LocalResourceFile))

            Catch exc As Exception

                Exceptions.ProcessModuleLoadException(Me, exc)

            End Try

        End Sub

        ''' <summary>
        ''' Every attribute this folder currently sees, except portal-wide ones and the folder's own,
        ''' is copied under this folder's id. Stored entry values below the folder's path then move from the old id
        ''' to the new id. This runs before InheritAttributes is cleared, so the folder's entries
        ''' keep their values.
        ''' </summary>
        Private Sub chkInherit_CheckedChanged(sender As Object, e As EventArgs) Handles chkInherit.CheckedChanged

            ' add specific attributes before removing inheritance
            Using dt As DataTable = DotNetNuke.Common.Globals.ConvertDataReaderToDataTable(DataProvider.Instance().GetAttributes(PortalId, _collectionId, False, Locale))

                Using dv As New DataView(dt)

                    ' Portal-wide attributes (CollectionId -1) apply everywhere, so they are not
                    ' copied. The folder's own attributes already carry its id.
                    dv.RowFilter = "CollectionId>-1 AND CollectionId<>" & _collectionId.ToString()

                    For Each dr As DataRowView In dv

                        ' get attribute
                        Dim att = AttributesController.GetAttribute(CInt(dr("AttributeId")), "")

                        ' change the collectionid; the copy gets a key of its own (AddAttribute's default)
                        att.CollectionId = _collectionId
                        att.Key = ""

                        ' add new attribute
                        Dim newId = AttributesController.AddAttribute(att)

                        ' move entry attributes to the new id
                        EntryAttributesController.MoveEntryAttributes(_collection.Path, att.AttributeId, newId)

                    Next

                End Using

            End Using

            ' remove inheritance for collection
            _collection.InheritAttributes = False
            ' Saves the cleared InheritAttributes flag on the entry after the attribute copies
            ' exist.
            EntriesController.UpdateEntry(_collection, False, False, False, False)

            chkInherit.Checked = _collection.InheritAttributes
            ' Once inheritance is off the box is unchecked and disabled, which blocks a second
            ' copy pass.
            chkInherit.Enabled = chkInherit.Checked

            ' Rebinds so the copied attributes now show as the entry's own.
            BindGrid()

        End Sub

        Private Sub cmdReturn_Click(sender As Object, e As EventArgs) Handles cmdReturn.Click

            ' update viewOrder
            ResetViewOrder()

            ' Drops the portal's cached entry SQL, which may depend on the attribute set just
            ' edited, so the next read rebuilds it.
            DataCache.RemoveCache("EntryBaseSql" & PortalId.ToString())

            If _collectionId > 0 Then
                ' Passing True ends the response after the redirect, so nothing else runs after
                ' this call.
                Response.Redirect(DotNetNuke.Common.Globals.NavigateURL(TabId, "", "EntryId=" & _collectionId.ToString()), True)
            Else
                Response.Redirect(DotNetNuke.Common.Globals.NavigateURL(), True)
            End If

        End Sub

        Private Sub dlAttributes_EditCommand(source As Object, e As DataListCommandEventArgs) Handles dlAttributes.EditCommand

            ' DataKeys holds each row's AttributeId, found here by the clicked row's index.
            Dim attId = CInt(dlAttributes.DataKeys(e.Item.ItemIndex))

            showEdit(attId)

        End Sub

        Private Sub dlAttributes_ItemCommand(source As Object, e As DataListCommandEventArgs) Handles dlAttributes.ItemCommand

            Dim attId = CInt(dlAttributes.DataKeys(e.Item.ItemIndex))
            ' Only "up" and "down" move a row, by -1 or +1 in ViewOrder; any other command name
            ' falls through and just rebinds.
            Select Case e.CommandName.ToLower

                Case "up"
                    AttributesController.MoveAttribute(PortalId, attId, -1)

                Case "down"
                    AttributesController.MoveAttribute(PortalId, attId, 1)

            End Select

            ' Rebinds after every command so the list shows the new order.
            BindGrid()

        End Sub

        Private Sub ddTypes_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddTypes.SelectedIndexChanged

            If ddTypes.SelectedValue.ToLower = "custom" Then
                trControlToLoad.Visible = True
            Else
                ' Clears the path when a non-custom type is chosen, so the attribute is saved with
                ' an empty ControlToLoad.
                txtControlToLoad.Text = ""
                trControlToLoad.Visible = False
            End If

        End Sub

        Private Sub cmdAdd_Click(sender As Object, e As EventArgs) Handles cmdAdd.Click
            showEdit(-1)
        End Sub

        Private Sub cmdCancel_Click(sender As Object, e As EventArgs) Handles cmdCancel.Click
            CloseEdit()
        End Sub

        Private Sub cmdDelete_Click(sender As Object, e As EventArgs) Handles cmdDelete.Click

            ' delete attribute rule
            AttributesController.DeleteAttribute(CInt(hidAttributeId.Value))

            ' update viewOrder
            ResetViewOrder()

            ' CloseEdit rebinds, so the list shows the renumbered order. Example: orders 0,1,2
            ' with 1 deleted become 0,2, and ResetViewOrder makes them 0,1.
            CloseEdit()

        End Sub

        Private Sub cmdUpdate_Click(sender As Object, e As EventArgs) Handles cmdUpdate.Click

            ' -1 in the hidden field means add mode, as set by showEdit.
            Dim AttId As Integer = CInt(hidAttributeId.Value)
            Dim att As AttributeInfo = Nothing

            If AttId = -1 Then

                att = New AttributeInfo()
                With att
                    .Addon = "Core"
                    .CollectionId = _collectionId
                    .PortalId = PortalId
                    .ShowInUI = True
                    ' Appends at the end: with three attributes ordered 0..2 in this scope, the
                    ' count is 3, which is the next free slot.
                    .ViewOrder = GetAttributeCount()
                End With

            Else

                ' An existing attribute is loaded with the current locale, so only the fields set
                ' below change.
                att = AttributesController.GetAttribute(AttId, Locale)

            End If

            steAttName.Update()

            With att
                .ControlToLoad = txtControlToLoad.Text
                .AttributeName = steAttName.DefaultText
                .AttributeNameLocalizations = steAttName.GetLocalizedTexts
                .Required = chkRequired.Checked
                .ShowInUI = True
                .Values = txtValues.Text
                .ValueType = ddTypes.SelectedValue

                ' parse entryTypes to list
                Dim entryTypes = txtEntryTypes.Text.Split(";"c)
                ' Entry types are stored as a ";"-separated string in the textbox; an empty box
                ' gives a list that holds one empty string.
                Dim entryTypeList = New List(Of String)(entryTypes.Length)
                entryTypeList.AddRange(entryTypes)
                .EntryTypes = entryTypeList

            End With

            ' The same hidden id decides whether to insert or update, matching the branch above.
            If (AttId = -1) Then
                AttributesController.AddAttribute(att)
            Else
                AttributesController.UpdateAttribute(att)
            End If

            CloseEdit()

        End Sub

#End Region

#Region " Private Methods "

        Private Sub BindGrid()

            ' The provider may return rows from several scopes, so a filter follows.
            Using dt As DataTable = DotNetNuke.Common.Globals.ConvertDataReaderToDataTable(DataProvider.Instance().GetAttributes(PortalId, _collectionId, False, Locale))
                Using dv As New DataView(dt)

                    If _collectionId = -1 Then
                        ' Portal-wide scope lists only the rows with CollectionId -1.
                        dv.RowFilter = "CollectionId=-1"
                    Else
                        ' For an entry scope, every returned row with a real collection id is
                        ' listed and portal-wide rows are left out.
                        dv.RowFilter = "CollectionId>-1"
                    End If

                    dv.Sort = "ViewOrder"

                    dlAttributes.DataSource = dv
                    dlAttributes.DataBind()

                End Using
            End Using

        End Sub

        Private Sub showEdit(AttId As Integer)

            If AttId = -1 Then

                With steAttName
                    .DefaultText = ""
                    ' A new, empty LocalizedText is used so that translations from an earlier edit
                    ' don't carry over.
                    .LocalizedTexts = New Global.Welnovel.DNN.Modules.DMX.Services.Localization.LocalizedText()
                    .DataBind()
                End With

                ' Clearing the selection can fail without harm; the empty Catch leaves the
                ' dropdown as it is.
                Try
                    ddTypes.ClearSelection()
                Catch

                End Try

                txtControlToLoad.Text = ""
                txtValues.Text = ""
                chkRequired.Checked = False
                txtEntryTypes.Text = ""

            Else

                Dim att As AttributeInfo = AttributesController.GetAttribute(AttId, Locale)

                With steAttName
                    .DefaultText = att.AttributeName
                    .LocalizedTexts = att.AttributeNameLocalizations
                    .DataBind()
                End With

                Try
                    ddTypes.ClearSelection()
                    ' FindByValue returns Nothing when the stored type isn't in the list; the
                    ' Catch then leaves no item selected.
                    ddTypes.Items.FindByValue(att.ValueType).Selected = True
                Catch

                End Try

                txtControlToLoad.Text = att.ControlToLoad
                txtValues.Text = att.Values
                chkRequired.Checked = att.Required
                ' Joins the list back with ";" to match the split done in cmdUpdate_Click.
                txtEntryTypes.Text = String.Join(";", att.EntryTypes.ToArray())

            End If

            ' Row visibility follows the type the dropdown ends up with, not the stored one.
            trControlToLoad.Visible = ddTypes.SelectedValue.ToLower = "custom"

            ' Saves the id for the Update and Delete handlers on the next postback.
            hidAttributeId.Value = AttId.ToString()

            pnlEdit.Visible = True
            ' The list and the edit form are never shown together.
            pnlList.Visible = False

        End Sub

        Private Sub CloseEdit()

            pnlEdit.Visible = False
            pnlList.Visible = True

            ' Rebinds so any add, update or delete shows in the list.
            BindGrid()

        End Sub

        Private Sub ResetViewOrder()

            Using dt As DataTable = DotNetNuke.Common.Globals.ConvertDataReaderToDataTable(DataProvider.Instance().GetAttributesByPortal(PortalId, Locale))

                ' Takes only the rows whose CollectionId equals this scope, sorted by their
                ' current order, so other scopes are left alone.
                Using dv As New DataView(dt, "CollectionId=" & _collectionId.ToString, "vieworder", DataViewRowState.CurrentRows)
                    Dim i = 0
                    For Each dr As DataRowView In dv
                        Dim att = AttributesController.GetAttribute(CInt(dr("AttributeId")), "")
                        att.ViewOrder = i
                        ' Each row gets the next index, even when it already had it. Example:
                        ' orders 2,5,9 become 0,1,2.
                        AttributesController.UpdateAttribute(att)
                        i += 1
                    Next
                End Using

            End Using

        End Sub

        Private Function GetAttributeCount() As Integer

            Using dt As DataTable = DotNetNuke.Common.Globals.ConvertDataReaderToDataTable(DataProvider.Instance().GetAttributesByPortal(PortalId, Locale))

                ' Uses the same filter as ResetViewOrder, so the count is the next free ViewOrder
                ' once the order has been renumbered.
                Using dv As New DataView(dt, "CollectionId=" & _collectionId.ToString, "vieworder", DataViewRowState.CurrentRows)
                    Return dv.Count
                End Using

            End Using

        End Function

#End Region

    End Class

End Namespace
