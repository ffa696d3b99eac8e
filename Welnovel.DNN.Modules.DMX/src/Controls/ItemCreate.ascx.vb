' Lets an editor create or edit an entry as an uploaded file, a hyperlink or a collection, with a
' tab strip that picks the type and a pluggable upload control that does the file handling.
' Page_Init loads the upload control and Page_Load configures it from the current entry.
' WriteToCurrentEntry then copies the chosen type, URL or upload result into CurrentEntry. The
' submit, cancel, lock and store calls are passed on to the upload control, and its Next event is
' raised again as this control's NextClicked.
Imports Welnovel.DNN.Modules.DMX.Entities.Entries
Imports Welnovel.DNN.Modules.DMX.UI
Imports Welnovel.DNN.Modules.DMX.Framework
Imports DotNetNuke.Services.Localization
Imports DotNetNuke.Common
Imports Welnovel.DNN.Modules.DMX.Services.Upload
Imports System.IO

Namespace Controls
Partial Public Class ItemCreate
    Inherits EntrySettingsBase

    ''' <summary>
    ''' Fallback base type, used when there is no saved entry and no posted tab selection.
    ''' </summary>
    Private _currentBaseType As String = "File"

    ''' <summary>
    ''' Set by Lock and Unlock and read in Page_PreRender, where it hides the tab strip.
    ''' </summary>
    Private _isLocked As Boolean

#Region " Events "

    ''' <summary>
    ''' Passes the upload control's Next click on to this control's listeners.
    ''' </summary>
    Private Sub _uploadControl_NextClicked() Handles _uploadControl.NextClicked
        ClickNext()
    End Sub

    Public Event NextClicked()

#End Region

#Region " Methods "

    Public Overridable Sub ClickNext()
        RaiseEvent NextClicked()
    End Sub

#End Region

    Public Property CurrentBaseType() As String
        Get
            ' A saved entry always keeps its own base type. A new entry takes the type posted by
            ' the tab strip from the third character on, and with no post the field default stays
            ' in use.
            If Not (CurrentEntry Is Nothing) AndAlso CurrentEntry.EntryId > -1 Then
                _currentBaseType = ExtensionController.GetBaseEntryType(CurrentEntry.EntryType)
            ElseIf IsPostBack And Not Request.Params(tsUpload.ClientID & "_SelectedNode") Is Nothing Then
                _currentBaseType = Mid(Request.Params(tsUpload.ClientID & "_SelectedNode"), 3)
            End If

            Return _currentBaseType
        End Get
        Set(ByVal Value As String)
            _currentBaseType = Value
        End Set
    End Property

    Public ReadOnly Property Uploads() As List(Of Upload)
        Get
            Return _uploadControl.Uploads
        End Get
    End Property

    Public ReadOnly Property CanShowNext() As Boolean
        Get
            Return _uploadControl.CanShowNext
        End Get
    End Property

    Public Property NextButtonClientId() As String

    Public Sub StoreFiles()
        _uploadControl.StoreFiles()
    End Sub

    Public Overridable Sub Cancel()
        _uploadControl.Cancel()
    End Sub

    Public Overridable Sub Lock()
        _uploadControl.Lock()

        _isLocked = True
    End Sub

    Public Overridable Sub Unlock()
        _uploadControl.Unlock()

        _isLocked = False
    End Sub

    Public Overrides Sub LoadSettings()

    End Sub

    ''' <summary>
    ''' Writes into CurrentEntry. Errors are reported through ThrowError rather than by returning a
    ''' value.
    ''' </summary>
    Public Overrides Sub WriteToCurrentEntry(ByRef EntryToUpdate As EntryInfo)
        With CurrentEntry
            ' Inside the With block this unqualified EntryId is the control's own, so only a new
            ' entry gets its type set here.
            If EntryId = -1 Then
                .EntryType = CurrentBaseType
            End If


            Select Case CurrentBaseType
                Case "Collection"
                    .Entry = ""
                Case "Hyperlink"
                    ' "T" marks a page link, whose Url is converted to a navigable address. Any
                    ' other URL type is stored as entered, but it must not be empty.
                    Select Case ctlURL.UrlType
                        Case "T"
                            Try
                                ' For a page link Url holds a tab id; a non-numeric value is
                                ' reported through ThrowError with the parse message.
                                .Entry = Globals.NavigateURL(Integer.Parse(ctlURL.Url))
                            Catch exc As Exception
                                ThrowError(exc.Message)
                            End Try
                        Case Else
                            If ctlURL.Url = "" Then
                                ThrowError(Localization.GetString("MustSpecifyUrl.Error", "DesktopModules/Welnovel/DMX/App_LocalResources/SharedResources"))
                            Else
                                .Entry = ctlURL.Url
                            End If

                    End Select
                Case "File"
                    If Uploads.Count = 0 Then
                        ThrowError(Localization.GetString("MustUploadFile.Error", "DesktopModules/Welnovel/DMX/App_LocalResources/SharedResources"))
                    Else
                        ' A single upload on a new entry takes the type detected by the upload
                        ' control. Several uploads fall back to "File". A single upload on an
                        ' existing entry keeps its current type.
                        If Uploads.Count = 1 And Query.EntryId = -1 Then
                            CurrentEntry.EntryType = _uploadControl.EntryType
                        Else
                            If Uploads.Count > 1 Then CurrentEntry.EntryType = "File"
                        End If
                    End If
                Case Else

            End Select
        End With

        ' A new entry with one upload and no title is named after the file, so "report.pdf"
        ' becomes "report".
        If Query.EntryId = -1 AndAlso Uploads.Count = 1 AndAlso CurrentEntry.Title = "" Then
            CurrentEntry.Title = Path.GetFileNameWithoutExtension(Uploads(0).OriginalFilename)
        End If
    End Sub

    Public Overrides Sub BeforeSubmit(ByRef EntryBeingUpdated As EntryInfo)
        _uploadControl.BeforeSubmit(EntryBeingUpdated)
    End Sub

    Public Overrides Sub AfterSubmit(ByRef EntryBeingUpdated As EntryInfo)
        _uploadControl.AfterSubmit(EntryBeingUpdated)
    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        ' The upload control comes from the portal's upload provider. It is created in Init so it
        ' exists before Load and can handle its postback events, and it receives the module
        ' configuration and settings before it is added to the page.
        _uploadControl = CType(LoadControl(UploadProvider.Instance(PortalId).UploadControl), UploadControl)
        _uploadControl.ModuleConfiguration = ModuleConfiguration
        _uploadControl.ModuleContext.Configuration = ModuleConfiguration
        _uploadControl.Settings = Settings
        divUpload.Controls.Add(_uploadControl)
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        LocalResourceFile = TemplateSourceDirectory & "/" & Localization.LocalResourceDirectory & "/Upload"

        _uploadControl.NextButtonClientId = NextButtonClientId

        ' Multiple files are allowed only when creating, because an existing entry can hold one
        ' upload.
        _uploadControl.AllowMultiple = (EntryId = -1)

        ' Tab and page selection are made only on first load, and later postbacks keep the user's
        ' choice. Multipage ids are the base type name prefixed with "pg".
        If Not IsPostBack Then
            _uploadControl.CurrentEntry = CurrentEntry

            tsUpload.SelectedTab = tsUpload.FindItemById(ExtensionController.GetBaseEntryType(CurrentEntry.EntryType))


            mpUpload.SelectPageById("pg" & ExtensionController.GetBaseEntryType(CurrentEntry.EntryType))

            ' Existing entries cannot change type, so the tab strip is hidden for them.
            If Query.EntryId > -1 Then
                tsUpload.Visible = False
            End If

            If CurrentEntry.EntryType.StartsWith("Hyperlink") Then
                ctlURL.Url = CurrentEntry.Entry
            End If
        End If

        ' Shows the uploaded file's name and the remove button. Any error while formatting the
        ' label is ignored.
        If Uploads.Count = 1 Then
            Try
                lblFileUploaded.Text = String.Format(Localization.GetString("FileUploaded", LocalResourceFile), Uploads(0).OriginalFilename)
            Catch
            End Try

            cmdRemoveUploadedFile.Visible = True
        End If

    End Sub

    Private Sub Page_PreRender(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
        ' A locked control hides the type tabs so the type cannot change after the lock.
        If _isLocked Then
            tsUpload.Visible = False
        End If

        ' Tab captions are localized on every render from each tab's Value plus ".Type".
        For Each tab As ComponentArt.Web.UI.TabStripTab In tsUpload.Tabs
            tab.Text = Localization.GetString(tab.Value & ".Type", "DesktopModules/Welnovel/DMX/App_LocalResources/SharedResources")
        Next
    End Sub

    ''' <summary>
    ''' Discards the upload, unlocks the tabs and resets the uploaded-file display.
    ''' </summary>
    Private Sub cmdRemoveUploadedFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdRemoveUploadedFile.Click
        _uploadControl.Cancel()
        Unlock()
        lblFileUploaded.Text = ""
        cmdRemoveUploadedFile.Visible = False
    End Sub


End Class
End Namespace
