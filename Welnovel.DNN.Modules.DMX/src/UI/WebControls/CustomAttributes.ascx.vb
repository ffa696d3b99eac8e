' Builds an editing table for an entry's custom attributes, loads the attributes' current values
' into it, and writes the posted values back to the entry. CreateChildControls gives each
' attribute one table row. A built-in value type gets a two-cell row: a label, then an input
' control whose ID is "ctrl" plus the attribute id, followed by its validators. An attribute with
' its own control gets a single cell spanning both columns. Every other method relies on that cell
' count to tell the two kinds apart, and on the ID suffix to recover the attribute id. Values flow
' through _currentAttributes, which DataBind seeds, postbacks update and view state carries
' between requests.
Imports System
Imports System.Collections.Generic
Imports System.Data
Imports System.Text.RegularExpressions

Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Services.Localization

Imports Welnovel.DNN.Modules.DMX.Common
Imports Welnovel.DNN.Modules.DMX.Controls
Imports Welnovel.DNN.Modules.DMX.UI
Imports Welnovel.DNN.Modules.DMX.Entities.Attributes
Imports Welnovel.DNN.Modules.DMX.Entities.Entries


Namespace UI.WebControls
    Public Class CustomAttributes
        Inherits EntrySettingsBase

#Region "Private Members"

        ''' <summary>
        ''' Built fresh by each CreateChildControls call, so any reference to it is only valid until
        ''' the next rebuild.
        ''' </summary>
        Protected tblCustomFields As Table

        ''' <summary>
        ''' Lazily filled by the AttributeList getter and cached for the lifetime of this control
        ''' instance.
        ''' </summary>
        Private _attributeList As DataView
        ''' <summary>
        ''' Attribute id to its value as a string, for example 42 to the text typed into control
        ''' "ctrl42". It is saved in view state, so edits survive postbacks before the entry is
        ''' written.
        ''' </summary>
        Private _currentAttributes As Dictionary(Of Integer, String) = New Dictionary(Of Integer, String)
        ''' <summary>
        ''' Entry type the current child controls were built for; RenderControl compares it to
        ''' decide whether to rebuild.
        ''' </summary>
        Private _renderedEntryType As String = ""

#End Region

#Region "Event Handlers"

        ''' <summary>
        ''' Runs on every load. On a postback it first copies the posted form values into
        ''' _currentAttributes, then pushes _currentAttributes back into the controls so that
        ''' rebuilt controls show what the user entered. Custom-control rows (one cell) are skipped
        ''' in both passes.
        ''' </summary>
        Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
            ' This must be set before EnsureChildControls, because CreateChildControls reads
            ' LocalResourceFile for the drop-down placeholder text.
            LocalResourceFile = TemplateSourceDirectory & "/" & DotNetNuke.Services.Localization.Localization.LocalResourceDirectory & "/EditCoreMetaData"

            EnsureChildControls()
            If IsPostBack Then
                'Redisplay the entered values:
                For Each t As TableRow In tblCustomFields.Rows
                    ' Only two-cell rows hold built-in inputs; the input is always the first
                    ' control in the second cell, with any validators after it.
                    If t.Cells.Count > 1 Then
                        Dim c As Control = t.Cells(1).Controls(0)
                        If TypeOf c Is TextBox Then
                            Dim tb As TextBox = CType(c, TextBox)
                            ' Mid from position 5 skips the four-letter "ctrl" prefix, so "ctrl42"
                            ' yields 42. The posted field name is derived from the client ID by
                            ' turning underscores into dollar signs.
                            SetAttributeValue(Integer.Parse(Mid(tb.ID, 5)), Request.Params(tb.ClientID.Replace("_", "$")))
                        ElseIf TypeOf c Is ComponentArt.Web.UI.Calendar Then
                            Dim cld As ComponentArt.Web.UI.Calendar = CType(c, ComponentArt.Web.UI.Calendar)
                            Dim selectedDate As DateTime = Null.NullDate
                            Dim stringValue As String
                            ' The calendar's posted selection is parsed first. If that throws, for
                            ' example because the parameter is absent and Regex.Match gets
                            ' Nothing, the control's own SelectedDate is used instead.
                            Try
                                Dim paramName As String = cld.ClientID & "_selecteddates"
                                stringValue = Me.Request.Params.Item(paramName)
                                selectedDate = ParseCACalendarDate(stringValue)
                            Catch ex As Exception
                                selectedDate = cld.SelectedDate
                            End Try
                            If selectedDate <> Null.NullDate Then
                                ' Format "u" gives a 20-character universal sortable string ending
                                ' in "Z"; taking the left 19 characters drops that trailing "Z".
                                SetAttributeValue(Integer.Parse(Mid(cld.ID, 5)), Left(selectedDate.ToString("u"), 19))
                            End If
                        ElseIf TypeOf c Is SelectDate Then
                            Dim scal As SelectDate = CType(c, SelectDate)
                            Dim selectedDate As DateTime = Null.NullDate
                            ' Unlike the calendar branch, this branch asks the control first and
                            ' only falls back to parsing the "_datePicker_selecteddates" form
                            ' field when reading SelectedDate throws.
                            Try
                                selectedDate = scal.SelectedDate
                            Catch ex As Exception
                                Dim paramName As String = scal.ClientID & "_datePicker_selecteddates"
                                Dim stringValue = Me.Request.Params.Item(paramName)
                                selectedDate = ParseCACalendarDate(stringValue)
                            End Try
                            If selectedDate <> Null.NullDate Then
                                SetAttributeValue(Integer.Parse(Mid(scal.ID, 5)), Left(selectedDate.ToString("u"), 19))
                            End If
                        ElseIf TypeOf c Is CheckBox Then
                            Dim cb As CheckBox = CType(c, CheckBox)
                            ' An unchecked box posts nothing, so pval is Nothing. In that case the
                            ' stored value is left as it was rather than set to False.
                            Dim pval = Request.Params(cb.ClientID.Replace("_", "$"))
                            If Not pval Is Nothing Then
                                SetAttributeValue(Integer.Parse(Mid(cb.ID, 5)), GetABoolean(Request.Params(cb.ClientID.Replace("_", "$"))).ToString)
                            End If
                        ElseIf TypeOf c Is DropDownList Then
                            Dim ddl As DropDownList = CType(c, DropDownList)
                            SetAttributeValue(Integer.Parse(Mid(ddl.ID, 5)), Request.Params(ddl.ClientID.Replace("_", "$")))
                        End If
                    End If
                Next
            End If
            ' Second pass: shows each stored value in its control. A missing key throws
            ' KeyNotFoundException, and the empty Catch leaves the control at its default.
            For Each t As TableRow In tblCustomFields.Rows
                If t.Cells.Count > 1 Then
                    Dim c As Control = t.Cells(1).Controls(0)
                    If TypeOf c Is TextBox Then
                        Dim tb As TextBox = CType(c, TextBox)
                        Dim i As Integer = Integer.Parse(Mid(tb.ID, 5))
                        Try
                            tb.Text = _currentAttributes(i)
                        Catch ex As Exception
                        End Try
                    ElseIf TypeOf c Is ComponentArt.Web.UI.Calendar Then
                        Dim cld As ComponentArt.Web.UI.Calendar = CType(c, ComponentArt.Web.UI.Calendar)
                        Dim i As Integer = Integer.Parse(Mid(cld.ID, 5))
                        Try
                            cld.SelectedDate = GetADate(_currentAttributes(i))
                        Catch ex As Exception
                        End Try
                    ElseIf TypeOf c Is SelectDate Then
                        Dim scal As SelectDate = CType(c, SelectDate)
                        Dim i As Integer = Integer.Parse(Mid(scal.ID, 5))
                        Try
                            ' A stored value of "now" makes the current time the fallback; any
                            ' other value falls back to DateTime.MinValue if GetADate cannot parse
                            ' it.
                            If _currentAttributes(i).ToLower = "now" Then
                                scal.SelectedDate = GetADate(_currentAttributes(i), DateAndTime.Now)
                            Else
                                scal.SelectedDate = GetADate(_currentAttributes(i), DateTime.MinValue)
                            End If
                        Catch ex As Exception
                        End Try
                    ElseIf TypeOf c Is CheckBox Then
                        Dim cb As CheckBox = CType(c, CheckBox)
                        Dim i As Integer = Integer.Parse(Mid(cb.ID, 5))
                        Try
                            cb.Checked = GetABoolean(_currentAttributes(i))
                        Catch ex As Exception
                        End Try
                    ElseIf TypeOf c Is DropDownList Then
                        Dim ddl As DropDownList = CType(c, DropDownList)
                        Dim i As Integer = Integer.Parse(Mid(ddl.ID, 5))
                        Try
                            ' FindByText returns Nothing when no item matches the stored text. The
                            ' resulting exception is swallowed, so the list keeps its current
                            ' selection.
                            ddl.Items.FindByText(_currentAttributes(i)).Selected = True
                        Catch ex As Exception
                        End Try
                    End If
                End If
            Next
        End Sub

#End Region

#Region "Public Methods"

        ''' <summary>
        ''' Nothing to load here; the controls and their values come from CreateChildControls,
        ''' DataBind and Page_Load.
        ''' </summary>
        Public Overrides Sub LoadSettings()
        End Sub

        ''' <summary>
        ''' Writes only the child controls, with no wrapping markup of its own. If the entry type
        ''' changed since the table was built, it rebuilds first so the rows match the current
        ''' type's attributes.
        ''' </summary>
        Public Overrides Sub RenderControl(ByVal writer As System.Web.UI.HtmlTextWriter)
            If CurrentEntry.EntryType <> _renderedEntryType Then
                CreateChildControls()
            Else
                EnsureChildControls()
            End If
            For Each c As Control In Controls
                c.RenderControl(writer)
            Next
        End Sub

        ''' <summary>
        ''' Exposes the protected EnsureChildControls to code outside this control, so callers can
        ''' force the table to exist before reading it.
        ''' </summary>
        Public Sub EnsureChildControlsPublic()
            MyBase.EnsureChildControls()
        End Sub

#End Region

#Region "Overridden Methods"

        ''' <summary>
        ''' Rebuilds the table from scratch with one row per attribute applicable to the entry. Rows
        ''' for attributes that do not apply are still created but hidden with inline CSS, which
        ''' keeps them in the posted form and in every row loop.
        ''' </summary>
        Protected Overrides Sub CreateChildControls()
            'Load Custom Attributes

            Controls.Clear()

            tblCustomFields = New Table
            Controls.Add(tblCustomFields)

            ' The same lookup is repeated in DataBind, WriteToCurrentEntry, BeforeSubmit and
            ' AfterSubmit, so all of them see the same set of attribute ids as the table rows.
            Dim d As Dictionary(Of Integer, EntryAttributeInfo) = EntryAttributesController.GetAttributeListForEntry(PortalId, CollectionId, EntryId, EntryType, False, False, Locale)
            Dim javascripts As String = ""
            For Each v As EntryAttributeInfo In d.Values
                Dim nr As TableRow = New TableRow
                If Not v.Applies Then
                    nr.Attributes.Add("style", "display: none;")
                End If
                tblCustomFields.Rows.Add(nr)

                Dim k As String = v.AttributeId.ToString
                ' An empty ControlToLoad means a built-in value type with a label cell and an
                ' input cell; otherwise the attribute supplies its own control in one spanning
                ' cell.
                If GetAString(v.Attribute.ControlToLoad) = "" Then
                    Dim nc As New TableCell
                    nc.Width = Unit.Pixel(200)
                    ' Without a resource file the raw attribute name is shown. With one, the DNN
                    ' LabelControl looks up the attribute's Key in that file and appends ":".
                    If GetAString(v.Attribute.ResourceFile) = "" Then
                        'No internationalization
                        Dim l As New System.Web.UI.WebControls.Label
                        l.Text = v.Attribute.AttributeName
                        l.CssClass = "SubHead"
                        nc.Controls.Add(l)
                    Else
                        nc.CssClass = "SubHead"
                        Dim lc As New DotNetNuke.UI.UserControls.LabelControl
                        lc.ControlName = ""
                        lc.LocalResourceFile = DotNetNuke.Common.Globals.ResolveUrl("~/" & v.Attribute.ResourceFile)
                        lc.ResourceKey = v.Attribute.Key
                        lc.Suffix = ":"
                        nc.Controls.Add(lc)
                    End If
                    nr.Cells.Add(nc)


                    nc = New TableCell
                    nr.Cells.Add(nc)

                    ' ValueType is compared in lower case against the AttributeTypes constants, so
                    ' its casing in the data does not matter. An unknown type gets a label and an
                    ' empty second cell; Cells(1).Controls(0) would then throw in later loops.
                    Select Case v.Attribute.ValueType.ToLower
                        Case AttributeTypes.STRING.ToLower    'Edit text field for string
                            Dim tb As New System.Web.UI.WebControls.TextBox
                            tb.Width = Unit.Pixel(300)
                            ' The "ctrl" prefix plus attribute id is the contract used by every
                            ' later Mid(ID, 5) parse.
                            tb.ID = "ctrl" & k
                            nc.Controls.Add(tb)
                            If GetABoolean(v.Attribute.Required) And v.Applies Then
                                Dim rv As New RequiredFieldValidator
                                rv.ErrorMessage = Localization.GetString("Required.Error", "DesktopModules/Welnovel/DMX/App_LocalResources/SharedResources")
                                rv.Display = ValidatorDisplay.Dynamic
                                rv.ControlToValidate = tb.ID
                                rv.Enabled = v.Applies
                                nc.Controls.Add(rv)
                            End If
                            ' For string attributes, Values holds a regular expression pattern
                            ' that the text must match.
                            If GetAString(v.Attribute.Values) <> "" And v.Applies Then
                                Dim rx As New RegularExpressionValidator
                                rx.ErrorMessage = Localization.GetString("Regex.Error", "DesktopModules/Welnovel/DMX/App_LocalResources/SharedResources")
                                rx.Display = ValidatorDisplay.Dynamic
                                rx.ControlToValidate = tb.ID
                                rx.Enabled = v.Applies
                                rx.ValidationExpression = GetAString(v.Attribute.Values)
                                nc.Controls.Add(rx)
                            End If
                        Case AttributeTypes.INTEGER.ToLower   'Edit text field for whole
                            Dim tb As New System.Web.UI.WebControls.TextBox
                            tb.Width = Unit.Pixel(300)
                            tb.ID = "ctrl" & k
                            nc.Controls.Add(tb)
                            ' Validators are added only for applying attributes, so hidden rows
                            ' never block page validation.
                            If v.Applies Then
                                Dim cp As New CompareValidator
                                cp.ErrorMessage = Localization.GetString("WholeNumber.Error", "DesktopModules/Welnovel/DMX/App_LocalResources/SharedResources")
                                cp.Operator = ValidationCompareOperator.DataTypeCheck
                                cp.Type = ValidationDataType.Integer
                                cp.Display = ValidatorDisplay.Dynamic
                                cp.ControlToValidate = tb.ID
                                cp.Enabled = v.Applies
                                nc.Controls.Add(cp)
                            End If
                            If GetABoolean(v.Attribute.Required) And v.Applies Then
                                Dim rv As New RequiredFieldValidator
                                rv.ErrorMessage = Localization.GetString("Required.Error", "DesktopModules/Welnovel/DMX/App_LocalResources/SharedResources")
                                rv.Display = ValidatorDisplay.Dynamic
                                rv.ControlToValidate = tb.ID
                                rv.Enabled = v.Applies
                                nc.Controls.Add(rv)
                            End If
                        Case AttributeTypes.DOUBLE.ToLower        'Edit text field for double
                            Dim tb As New System.Web.UI.WebControls.TextBox
                            tb.Width = Unit.Pixel(300)
                            tb.ID = "ctrl" & k
                            nc.Controls.Add(tb)
                            If v.Applies Then
                                Dim cp As New CompareValidator
                                cp.ErrorMessage = Localization.GetString("Number.Error", "DesktopModules/Welnovel/DMX/App_LocalResources/SharedResources")
                                cp.Operator = ValidationCompareOperator.DataTypeCheck
                                cp.Type = ValidationDataType.Double
                                cp.Display = ValidatorDisplay.Dynamic
                                cp.ControlToValidate = tb.ID
                                cp.Enabled = v.Applies
                                nc.Controls.Add(cp)
                            End If
                            If GetABoolean(v.Attribute.Required) And v.Applies Then
                                Dim rv As New RequiredFieldValidator
                                rv.ErrorMessage = Localization.GetString("Required.Error", "DesktopModules/Welnovel/DMX/App_LocalResources/SharedResources")
                                rv.Display = ValidatorDisplay.Dynamic
                                rv.ControlToValidate = tb.ID
                                rv.Enabled = v.Applies
                                nc.Controls.Add(rv)
                            End If
                        Case AttributeTypes.DATE.ToLower        'Control for entering date values
                            Dim myDate As SelectDate = LoadControl(ResolveUrl("~/DesktopModules/Welnovel/DMX/Controls/SelectDate.ascx"))
                            With myDate
                                .ID = "ctrl" & k
                                ' Values equal to "now" preselects the current time. The same word
                                ' also triggers the "now" fallback in Page_Load.
                                .Required = GetABoolean(v.Attribute.Required) And v.Applies
                                .MaxDate = ComponentArt.Web.UI.Calendar.MaxDateTime
                                .MinDate = ComponentArt.Web.UI.Calendar.MinDateTime
                                If GetAString(v.Attribute.Values).ToLower = "now" Then .SelectedDate = DateAndTime.Now
                            End With
                            nc.Controls.Add(myDate)
                        Case AttributeTypes.BOOLEAN.ToLower
                            Dim cb As New CheckBox
                            cb.ID = "ctrl" & k
                            nc.Controls.Add(cb)
                        Case AttributeTypes.SELECT.ToLower
                            Dim ddl As New DropDownList
                            ddl.ID = "ctrl" & k
                            ' For selects, Values is a semicolon-separated option list, for
                            ' example "Red;Green" gives two items. Each item's text is also its
                            ' value.
                            For Each s As String In GetAString(v.Attribute.Values).Split(";"c)
                                ddl.Items.Add(New ListItem(s))
                            Next
                            ' A placeholder with an empty value goes in at index 0. The required
                            ' validator's InitialValue of "" treats this placeholder as no choice.
                            ddl.Items.Insert(0, New ListItem(Localization.GetString("Select", LocalResourceFile), ""))
                            nc.Controls.Add(ddl)
                            If GetABoolean(v.Attribute.Required) And v.Applies Then
                                Dim rv As New RequiredFieldValidator
                                rv.ErrorMessage = Localization.GetString("Required.Error", "DesktopModules/Welnovel/DMX/App_LocalResources/SharedResources")
                                rv.Display = ValidatorDisplay.Dynamic
                                rv.ControlToValidate = ddl.ID
                                rv.InitialValue = ""
                                rv.Enabled = v.Applies
                                nc.Controls.Add(rv)
                            End If
                    End Select
                Else
                    'Control is totally customized
                    Dim c As New TableCell
                    c.ColumnSpan = 2

                    Dim e As EntrySettingsBase
                    ' A path ending in ".ascx" is loaded as a user control under
                    ' ~/DesktopModules/. Anything else is treated as a type name and created
                    ' through DNN reflection, with a cache key built from the attribute id.
                    If v.Attribute.ControlToLoad.ToLower.EndsWith(".ascx") Then
                        e = LoadControl(ResolveUrl("~/DesktopModules/" & v.Attribute.ControlToLoad))
                    Else
                        e = DotNetNuke.Framework.Reflection.CreateObject(v.Attribute.ControlToLoad, "DMX_AttCtrl_" & v.AttributeId.ToString, True)
                    End If
                    ' The child control gets the entry and module context before LoadSettings
                    ' runs, so LoadSettings can read them.
                    e.CurrentEntry = Me.CurrentEntry
                    e.ModuleConfiguration = Me.ModuleConfiguration
                    With e
                        .ModuleContext.Configuration = Me.ModuleConfiguration
                        ' The ID is the file or type name without extension plus the attribute id,
                        ' for example "Picker.ascx" with id 7 gives "Picker7". This keeps several
                        ' custom controls distinct.
                        .ID = IO.Path.GetFileNameWithoutExtension(v.Attribute.ControlToLoad) & k
                        .LoadSettings()
                    End With
                    c.Controls.Add(e)
                    nr.Cells.Add(c)
                End If
            Next
            ' Nothing in this method appends to javascripts, so no script block is registered from
            ' here.
            If javascripts <> "" Then
                Page.ClientScript.RegisterClientScriptBlock(GetType(String), "CalendarPickers", "<script language=""javascript"" type=""text/javascript"">" & javascripts & "</script>", False)
            End If

            ' Recorded last, so RenderControl only skips a rebuild once every row for this entry
            ' type has been built.
            _renderedEntryType = CurrentEntry.EntryType
        End Sub

#End Region

#Region "Support Functions"

        ''' <summary>
        ''' Expects six dot-separated numbers, with a four-digit year first. Only year, month and
        ''' day are used; the time groups are matched but ignored. A non-matching string, or a
        ''' DateSerial failure, returns Null.NullDate. A Nothing argument makes Regex.Match throw,
        ''' which callers catch.
        ''' </summary>
        Private Function ParseCACalendarDate(ByVal paramValue As String) As DateTime
            Dim m As Match = Regex.Match(paramValue, "(\d\d\d\d)\.(\d+)\.(\d+)\.(\d+)\.(\d+)\.(\d+)")
            If m.Success Then
                Try
                    Return DateSerial(Integer.Parse(m.Groups(1).Value), Integer.Parse(m.Groups(2).Value), Integer.Parse(m.Groups(3).Value))
                Catch ex As Exception
                    Return Null.NullDate
                End Try
            Else
                Return Null.NullDate
            End If
        End Function

        ''' <summary>
        ''' Inserts or overwrites the value for the id. A Nothing value is ignored, so a field
        ''' absent from the post keeps its earlier value.
        ''' </summary>
        Private Sub SetAttributeValue(ByVal AttributeId As Integer, ByVal AttributeValue As String)
            If Not AttributeValue Is Nothing Then
                If _currentAttributes.ContainsKey(AttributeId) Then
                    _currentAttributes(AttributeId) = AttributeValue
                Else
                    _currentAttributes.Add(AttributeId, AttributeValue)
                End If
            End If
        End Sub

#End Region

#Region "Properties"

        ''' <summary>
        ''' True if any custom control (single-cell row) reports an error. Built-in inputs rely on
        ''' their validators instead, and the base flag written by the setter is not read back here.
        ''' </summary>
        Public Overloads Overrides Property IsInError() As Boolean
            Get
                IsInError = False
                For Each r As TableRow In tblCustomFields.Rows
                    If r.Cells.Count = 1 Then
                        Dim c As EntrySettingsBase = CType(r.Cells(0).Controls(0), EntrySettingsBase)
                        IsInError = IsInError Or c.IsInError

                    End If
                Next
            End Get
            Set(ByVal Value As Boolean)
                MyBase.IsInError = Value
            End Set
        End Property

        ''' <summary>
        ''' Walks all custom-control rows and returns the message of the last one, whether or not
        ''' that control is in error. If there are no custom controls it returns "".
        ''' </summary>
        Public Overloads Overrides Property ErrorMessage() As String
            Get
                Dim m As String = ""
                For Each r As TableRow In tblCustomFields.Rows
                    If r.Cells.Count = 1 Then
                        Dim c As EntrySettingsBase = CType(r.Cells(0).Controls(0), EntrySettingsBase)
                        m = c.ErrorMessage
                    End If
                Next
                Return m
            End Get
            Set(ByVal Value As String)
                MyBase.ErrorMessage = Value
            End Set
        End Property

        ''' <summary>
        ''' Uses the lazily loaded AttributeList, so the first call queries attributes for the
        ''' current culture.
        ''' </summary>
        Public Function HasCustomAttributes() As Boolean
            Return AttributeList.Count > 0
        End Function

        Public Property AttributeList As DataView
            Get
                If _attributeList Is Nothing Then
                    ' Loaded by portal, entry type and the current thread's culture name, then
                    ' cached. A value assigned through the setter replaces this lookup.
                    _attributeList = AttributesController.GetAttributeList(PortalId, EntryType, Threading.Thread.CurrentThread.CurrentCulture.Name)
                End If
                Return _attributeList
            End Get
            Set(ByVal value As DataView)
                _attributeList = value
            End Set
        End Property

#End Region

#Region "Dta Binding"

        ''' <summary>
        ''' Seeds _currentAttributes with the stored values so Page_Load can show them in the
        ''' controls. Dictionary.Add throws on a repeated id, so this expects the dictionary not to
        ''' hold these ids yet.
        ''' </summary>
        Public Overrides Sub DataBind()

            EnsureChildControls()

            Dim d As Dictionary(Of Integer, EntryAttributeInfo) = EntryAttributesController.GetAttributeListForEntry(PortalId, CollectionId, EntryId, EntryType, False, False, Locale)
            For Each a As EntryAttributeInfo In d.Values
                _currentAttributes.Add(a.AttributeId, a.Value)
            Next
        End Sub

#End Region

#Region "Write Data to Entry"

        ''' <summary>
        ''' Builds a new attribute collection from the posted form values of applying attributes
        ''' only and assigns it to the entry, replacing what was there. Custom controls then write
        ''' to the entry themselves.
        ''' </summary>
        Public Overrides Sub WriteToCurrentEntry(ByRef EntryToUpdate As EntryInfo)
            'Clear and re-write all Custom Attributes to the collection
            EnsureChildControls()

            Dim cd As Dictionary(Of Integer, EntryAttributeInfo) = EntryAttributesController.GetAttributeListForEntry(PortalId, CollectionId, EntryId, EntryType, False, False, Locale)

            Dim nca As New EntryAttributesCollection

            For Each tr As TableRow In tblCustomFields.Rows
                If tr.Cells.Count > 1 Then
                    Dim c As Control = tr.Cells(1).Controls(0)
                    If TypeOf c Is TextBox Then
                        Dim tb As TextBox = CType(c, TextBox)

                        ' The indexer throws if the parsed id is missing from the lookup, so the
                        ' table and this lookup must come from the same entry type.
                        Dim a As EntryAttributeInfo = cd(Integer.Parse(Mid(tb.ID, 5)))
                        If Not a Is Nothing AndAlso a.Applies Then
                            Dim vs As String = Request.Params(tb.ClientID.Replace("_", "$"))
                            ' Text equal to Null.NullString is skipped, leaving that attribute out
                            ' of the new collection.
                            If vs <> Null.NullString Then
                                a.Value = vs
                                nca.Add(a)
                            End If
                        End If
                    ElseIf TypeOf c Is ComponentArt.Web.UI.Calendar Then
                        Dim cld As ComponentArt.Web.UI.Calendar = CType(c, ComponentArt.Web.UI.Calendar)

                        Dim a As EntryAttributeInfo = cd(Integer.Parse(Mid(cld.ID, 5)))
                        If Not a Is Nothing AndAlso a.Applies Then
                            Dim selectedDate As DateTime = Null.NullDate
                            Dim stringValue As String
                            Try
                                Dim paramName As String = cld.ClientID & "_selecteddates"
                                stringValue = Me.Request.Params.Item(paramName)
                                selectedDate = ParseCACalendarDate(stringValue)
                            Catch ex As Exception
                                selectedDate = cld.SelectedDate
                            End Try
                            If selectedDate <> Null.NullDate Then
                                a.Value = Left(selectedDate.ToString("u"), 19)
                                nca.Add(a)
                            End If
                        End If
                    ElseIf TypeOf c Is SelectDate Then
                        Dim scal As SelectDate = CType(c, SelectDate)

                        Dim a As EntryAttributeInfo = cd(Integer.Parse(Mid(scal.ID, 5)))
                        If Not a Is Nothing AndAlso a.Applies Then
                            Dim selectedDate As DateTime = Null.NullDate
                            Try
                                selectedDate = scal.SelectedDate
                            Catch ex As Exception
                                Dim paramName As String = scal.ClientID & "_datePicker_selecteddates"
                                Dim param = Me.Request.Params.Item(paramName)
                                selectedDate = ParseCACalendarDate(param)
                            End Try
                            If selectedDate <> Null.NullDate Then
                                a.Value = Left(selectedDate.ToString("u"), 19)
                                nca.Add(a)
                            End If
                        End If
                    ElseIf TypeOf c Is CheckBox Then
                        Dim cb As CheckBox = CType(c, CheckBox)

                        Dim a As EntryAttributeInfo = cd(Integer.Parse(Mid(cb.ID, 5)))
                        If Not a Is Nothing AndAlso a.Applies Then
                            ' An unchecked box posts nothing; the stored value is whatever
                            ' GetABoolean returns for that missing parameter.
                            a.Value = GetABoolean(Request.Params(cb.ClientID.Replace("_", "$"))).ToString
                            nca.Add(a)
                        End If
                    ElseIf TypeOf c Is DropDownList Then
                        Dim ddl As DropDownList = CType(c, DropDownList)

                        Dim a As EntryAttributeInfo = cd(Integer.Parse(Mid(ddl.ID, 5)))
                        If Not a Is Nothing AndAlso a.Applies Then
                            a.Value = Request.Params(ddl.ClientID.Replace("_", "$"))
                            nca.Add(a)
                        End If
                    End If

                End If
            Next
            ' Assigned before the custom controls run, so they see and may change the collection
            ' built from the built-in inputs.
            EntryToUpdate.CustomAttributes = nca

            For Each r As TableRow In tblCustomFields.Rows
                If r.Cells.Count = 1 Then
                    Dim c As EntrySettingsBase = CType(r.Cells(0).Controls(0), EntrySettingsBase)
                    c.WriteToCurrentEntry(EntryToUpdate)
                End If
            Next
        End Sub

#End Region

        ''' <summary>
        ''' Passes the pre-save step on to each custom control in row order; built-in inputs need no
        ''' work before saving.
        ''' </summary>
        Public Overrides Sub BeforeSubmit(ByRef EntryBeingUpdated As EntryInfo)

            EnsureChildControls()

            Dim d As Dictionary(Of Integer, EntryAttributeInfo) = EntryAttributesController.GetAttributeListForEntry(PortalId, CollectionId, EntryId, EntryType, False, False, Locale)

            For Each r As TableRow In tblCustomFields.Rows
                If r.Cells.Count = 1 Then
                    Dim c As EntrySettingsBase = CType(r.Cells(0).Controls(0), EntrySettingsBase)
                    c.BeforeSubmit(EntryBeingUpdated)

                End If
            Next
        End Sub

        ''' <summary>
        ''' Passes the post-save step on to each custom control in row order.
        ''' </summary>
        Public Overrides Sub AfterSubmit(ByRef EntryBeingUpdated As EntryInfo)
            EnsureChildControls()

            Dim d As Dictionary(Of Integer, EntryAttributeInfo) = EntryAttributesController.GetAttributeListForEntry(PortalId, CollectionId, EntryId, EntryType, False, False, Locale)

            For Each r As TableRow In tblCustomFields.Rows
                If r.Cells.Count = 1 Then
                    Dim c As EntrySettingsBase = CType(r.Cells(0).Controls(0), EntrySettingsBase)
                    c.AfterSubmit(EntryBeingUpdated)

                End If
            Next
        End Sub

#Region "View State"

        ''' <summary>
        ''' Reads back the four slots that SaveViewState writes, in the same order: base state,
        ''' entry type, entry id and the attribute value dictionary. Each slot is applied only when
        ''' present.
        ''' </summary>
        Protected Overrides Sub LoadViewState(ByVal savedState As Object)
            If Not savedState Is Nothing Then
                Dim states() As Object = savedState

                If Not states(0) Is Nothing Then
                    MyBase.LoadViewState(states(0))
                End If
                If Not states(1) Is Nothing Then
                    EntryType = CStr(states(1))
                End If
                If Not states(2) Is Nothing Then
                    EntryId = CInt(states(2))
                End If
                If Not states(3) Is Nothing Then
                    _currentAttributes = CType(states(3), Dictionary(Of Integer, String))
                End If
            End If
        End Sub

        ''' <summary>
        ''' The slot order here must match LoadViewState. _currentAttributes is stored so that
        ''' values entered on earlier postbacks are still there after the table is rebuilt.
        ''' </summary>
        Protected Overrides Function SaveViewState() As Object
            Dim states(3) As Object

            states(0) = MyBase.SaveViewState

            states(1) = EntryType
            states(2) = EntryId
            states(3) = _currentAttributes

            Return states
        End Function

#End Region

    End Class

End Namespace
