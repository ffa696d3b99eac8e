' Edits an entry's core metadata: its title and remarks with their localizations, author,
' keywords, entry type, versions to keep, publish window and thumbnail. On first load DataBind
' copies CurrentEntry into the controls. On postback the unzip and name-as-folder checkboxes are
' copied into fields, which a custom view state keeps across requests, and any uploaded thumbnail
' image is saved. PreRender sets which rows show for multi-edit and thumbnail settings and draws
' any existing thumbnails. WriteToCurrentEntry later copies the form back into an entry, parsing
' the publish dates and dropping thumbnails when the checkbox is cleared.
Imports System.Globalization
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DotNetNuke
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Services.Exceptions
Imports DotNetNuke.Services.Localization
Imports Welnovel.DNN.Modules.DMX.Common
Imports Welnovel.DNN.Modules.DMX.Services
Imports Welnovel.DNN.Modules.DMX.Services.Thumbnails
Imports Welnovel.DNN.Modules.DMX.Entities.Entries
Imports Welnovel.DNN.Modules.DMX.UI.WebControls
Imports Welnovel.DNN.Modules.DMX.Common.Settings
Imports Welnovel.DNN.Modules.DMX.Framework

Namespace Controls
  Partial Public Class EditCoreMetaData
    Inherits UI.EntrySettingsBase

  #Region " Private Members "

    Private _baseType As String = ""
    Private _unzipFile As Boolean = False
    Private _useNameAsFolder As Boolean = False
    Private _entryTypeChangeCausesPostback As Boolean = False

  #End Region

  #Region " Event Handlers "

    Private Sub Page_Init(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Init

      AddScript("dmx.editscreen")

      ' The portal setting chooses the remarks editor: rich text at 400 pixels, otherwise a plain
      ' box at 200 pixels.
      If Common.Settings.PortalSettings.GetPortalSettings(PortalId).RemarksAsHtml Then
        With lteRemarks
          .ShowRichTextBox = True
          .Height = Unit.Pixel(400)
        End With
      Else
        With lteRemarks
          .ShowRichTextBox = False
          .Height = Unit.Pixel(200)
        End With

      End If
      steTitle.DefaultLanguage = PortalSettings.DefaultLanguage

    End Sub

    Private Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load

      ' This is set on every request, before any LocalizeString or GetString call reads from it.
      LocalResourceFile = TemplateSourceDirectory & "/" & Localization.LocalResourceDirectory & "/EditCoreMetaData"

      Try
        If Not IsPostBack Then
          steTitle.DefaultText = Localization.GetString("DefaultTitle", LocalResourceFile)
          DataBind()
        Else
          ' The checkbox states are copied into fields so that UnzipFile and UseNameAsFolder give
          ' the user's choice, and SaveViewState keeps them for later postbacks.
          _unzipFile = chkUnzip.Checked
          _useNameAsFolder = chkUseNameAsFolder.Checked
          If uplThumbnail.HasFile Then
            ' Any postback that carries a file in the thumbnail upload saves that image as a
            ' thumbnail.
            ThumbnailController.SaveImageAsThumbnail(PortalId, uplThumbnail.FileContent)
          End If
        End If
        ' Regenerating is only offered for entries that already exist, meaning an EntryId above
        ' zero.
        cmdRegenerateThumbnail.Visible = (EntryId > 0)
      Catch exc As Exception
        ' Errors here go to the DNN module load exception handler instead of propagating.
        Exceptions.ProcessModuleLoadException(Me, exc)
      End Try

    End Sub

    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As EventArgs) Handles Me.PreRender

      ' In multi-edit the description and type rows are hidden, and the original names of the
      ' uploaded files are listed instead, HTML-encoded.
      If IsInMultiEdit Then
        trDescription.Visible = False
        trEntryType.Visible = False
        trUploadedFiles.Visible = True
        uplThumbnail.Visible = False
        For Each currentUpload As Services.Upload.Upload In UploadedFiles
          plhUploadedFiles.Controls.Add(New LiteralControl(Server.HtmlEncode(currentUpload.OriginalFilename) & "<br />"))
        Next
      Else
        trUploadedFiles.Visible = False
      End If

      ' With thumbnails disabled, the thumbnail row is hidden and the thumbnail logic below is
      ' skipped.
      If Not Settings.PortalSettings.EnableThumbnails Then
        trThumbnail.Visible = False
        Exit Sub
      End If

      ' EntryId -1 marks a new entry. For each upload, a file named after it plus ".tn.jpg" counts
      ' as its thumbnail. For example, an upload at X/a.pdf is matched by X/a.pdf.tn.jpg and shown
      ' from the thumbnail path as a.pdf.tn.jpg.
      If CurrentEntry.EntryId = -1 Then
        ' It's an insert
        Dim foundOne As Boolean = False
        For Each currentUpload As Services.Upload.Upload In UploadedFiles
          If IO.File.Exists(String.Format("{0}.tn.jpg", currentUpload.UploadedFile)) Then
            plhThumbnail.Controls.Add(New LiteralControl(String.Format("<img src=""{0}{1}.tn.jpg"" />&nbsp;", Paths.GetPath(Paths.PathTypes.Thumbnail), Server.HtmlEncode(IO.Path.GetFileName(currentUpload.UploadedFile)))))
            foundOne = True
          End If
        Next
        If foundOne Then
          plhThumbnail.Controls.Add(New LiteralControl("<br />"))
          ' Pre-checking the box keeps these thumbnails unless the user clears it, which
          ' WriteToCurrentEntry checks.
          chkUseThumbnail.Checked = True
        End If

      ElseIf CurrentEntry.Thumbnail <> "" Then
        ' It's an update, we show the thumbnail
        plhThumbnail.Controls.Add(New LiteralControl(String.Format("<img src=""{0}"" />&nbsp;<br />", ThumbnailController.GetThumbnailUrl(PortalId, CurrentEntry.Thumbnail))))
        ' An existing thumbnail is likewise shown and kept by default.
        chkUseThumbnail.Checked = True
      End If
    End Sub

    ''' <summary>
    ''' Ensures the child controls exist, then renders each one directly instead of going through
    ''' the base class rendering.
    ''' </summary>
    Public Overrides Sub RenderControl(ByVal writer As System.Web.UI.HtmlTextWriter)
      EnsureChildControls()
      For Each ctrl As Control In Controls
        ctrl.RenderControl(writer)
      Next
    End Sub

    Private Sub cmdRegenerateThumbnail_Click(sender As Object, e As EventArgs) Handles cmdRegenerateThumbnail.Click
      ' The entry's thumbnail is replaced with whatever value the regeneration returns.
      CurrentEntry.Thumbnail = ThumbnailController.RegenerateThumbnail(CurrentEntry)
    End Sub

  #End Region

  #Region " Control Methods "

    Public Overrides Sub LoadSettings()

      'Base Class Method

    End Sub

    ''' <summary>
    ''' Copies the form into the given entry. The thumbnail removal at the end acts on CurrentEntry
    ''' and UploadedFiles, not on EntryToUpdate.
    ''' </summary>
    Public Overrides Sub WriteToCurrentEntry(ByRef EntryToUpdate As EntryInfo)

      EntryToUpdate.Title = steTitle.DefaultText
      EntryToUpdate.TitleLocalizations = steTitle.GetLocalizedTexts
      EntryToUpdate.Author = txtAuthor.Text
      EntryToUpdate.Keywords = txtKeywords.Text
      EntryToUpdate.Remarks = lteRemarks.DefaultText
      EntryToUpdate.RemarksLocalizations = lteRemarks.GetLocalizedTexts
      EntryToUpdate.EntryType = ddEntryType.SelectedValue
      Dim versionsToKeep As Integer
      ' A blank or non-numeric value leaves VersionsToKeep as it was. For example, "abc" changes
      ' nothing, while " 5 " sets 5.
      If txtVersionsToKeep.Text.Trim <> "" Then
        If Integer.TryParse(txtVersionsToKeep.Text.Trim, versionsToKeep) Then
          EntryToUpdate.VersionsToKeep = versionsToKeep
        End If
      End If

      ' An empty hidden field means no lower bound (glbMinDate). Otherwise the value is parsed in
      ' the current culture and converted to UTC.
      If hidPublishFrom.Value = "" Then
        EntryToUpdate.PublishFrom = Common.Globals.glbMinDate
      Else
        EntryToUpdate.PublishFrom = DateTime.Parse(hidPublishFrom.Value, CultureInfo.CurrentCulture, DateTimeStyles.AdjustToUniversal)
      End If

      If hidPublishTo.Value = "" Then
        EntryToUpdate.PublishTo = Common.Globals.glbMaxDate
      Else
        EntryToUpdate.PublishTo = DateTime.Parse(hidPublishTo.Value, CultureInfo.CurrentCulture, DateTimeStyles.AdjustToUniversal)
      End If

      ' When the box is cleared, a new entry drops the thumbnails made from its uploads. An
      ' existing entry has its thumbnail deleted only while thumbnails are enabled.
      If Not chkUseThumbnail.Checked Then
        If CurrentEntry.EntryId = -1 Then
          ThumbnailController.RemoveAnyUploadedThumbnails(UploadedFiles)
        ElseIf Settings.PortalSettings.EnableThumbnails Then
          ThumbnailController.DeleteEntryThumbnail(CurrentEntry)
        End If
      End If

    End Sub

    Public Overrides Sub DataBind()

      MyBase.DataBind()

      steTitle.DefaultText = CurrentEntry.Title
      steTitle.LocalizedTexts = CurrentEntry.TitleLocalizations
      steTitle.ManualUpdate = True        ' All LocalizedTextEdit based controls are updated via AJAX or in Response.close. 
      steTitle.DataBind()                 ' So we don't want this a to be updated on the form.
      steTitle.ManualUpdate = False

      txtAuthor.Text = CurrentEntry.Author
      txtKeywords.Text = CurrentEntry.Keywords
      lteRemarks.DefaultText = CurrentEntry.Remarks
      lteRemarks.LocalizedTexts = CurrentEntry.RemarksLocalizations
      lteRemarks.ManualUpdate = True         ' Idem
      lteRemarks.DataBind()
      lteRemarks.ManualUpdate = False

      ' The versions-to-keep row applies only to entries whose base type is "File".
      If CurrentBaseType = "File" Then
        trVersionsToKeep.Visible = True
        txtVersionsToKeep.Text = CurrentEntry.VersionsToKeep.ToString()
      Else
        trVersionsToKeep.Visible = False
      End If

      'Check EntryType
      Try
        With ddEntryType
          .AutoPostBack = EntryTypeChangeCausesPostback
          .Items.Clear()
          .DataSource = ExtensionController.GetEntryTypeList(PortalId, UserId, CurrentBaseType)
          .DataBind()
          .ClearSelection()
          ' If the entry's type is not in the list, FindByValue returns Nothing and the exception
          ' is swallowed below. The list then stays unselected and the unzip row keeps its
          ' visibility.
          .Items.FindByValue(CurrentEntry.EntryType).Selected = True
          ' The comparison is case-insensitive, so "File.ZIP" also shows the unzip row.
          If CurrentEntry.EntryType.ToLower = "file.zip" Then
            trUnzip.Visible = True
          Else
            trUnzip.Visible = False
          End If
        End With

      Catch ex As Exception
        ' EntryType not found. For instance, the corresponding file type was removed in the Extension Manager.
      End Try

      ' The client date picker gets the first two letters of the locale, for example "de-DE"
      ' becomes "de", plus the ids of the hidden fields it reads and writes.
      divVisibilityDate.Attributes.Add("data-locale", Locale.Substring(0, 2).ToLower)
      divVisibilityDate.Attributes.Add("data-start-id", hidPublishFrom.ClientID)
      divVisibilityDate.Attributes.Add("data-end-id", hidPublishTo.ClientID)
      divVisibilityDate.Attributes.Add("data-start-title", LocalizeString("PublishFrom"))
      divVisibilityDate.Attributes.Add("data-end-title", LocalizeString("PublishTo"))
      ' The "u" format gives a sortable "yyyy-MM-dd HH:mm:ssZ" string, which the picker edits and
      ' WriteToCurrentEntry parses back.
      hidPublishFrom.Value = CurrentEntry.PublishFrom.ToString("u")
      hidPublishTo.Value = CurrentEntry.PublishTo.ToString("u")

      If IsInMultiEdit Then
        steTitle.Visible = False
        ddEntryType.Visible = False
      End If

    End Sub

    ''' <summary>
    ''' Expects the three-slot array from SaveViewState: slot 0 is the base state, slot 1 the unzip
    ''' flag and slot 2 the name-as-folder flag. Both methods must keep this order.
    ''' </summary>
    Protected Overrides Sub LoadViewState(ByVal savedState As Object)

      If savedState IsNot Nothing Then
        Dim values As Object() = DirectCast(savedState, Object())
        If values(0) IsNot Nothing Then
          MyBase.LoadViewState(values(0))
        End If

        If values(1) IsNot Nothing Then
          _unzipFile = CType(values(1), Boolean)
        End If

        If values(2) IsNot Nothing Then
          _useNameAsFolder = CType(values(2), Boolean)
        End If
      End If

    End Sub

    Protected Overrides Function SaveViewState() As Object

      ' values(2) declares three elements, indexed 0 to 2.
      Dim values(2) As Object
      values(0) = MyBase.SaveViewState
      values(1) = _unzipFile
      values(2) = _useNameAsFolder

      Return values

    End Function

  #End Region

  #Region " Public Properties "

    ''' <summary>
    ''' Derived from the entry type on first read and cached in _baseType. An empty string means it
    ''' has not been computed yet.
    ''' </summary>
    Private Property CurrentBaseType As String
      Get
        If _baseType = "" Then
          _baseType = ExtensionController.GetBaseEntryType(CurrentEntry.EntryType)
        End If
        Return _baseType
      End Get
      Set(ByVal Value As String)
        _baseType = Value
      End Set
    End Property

    Public Property UnzipFile() As Boolean
      Get
        Return _unzipFile
      End Get
      Set(ByVal value As Boolean)
        _unzipFile = value
      End Set
    End Property

    Public Property UseNameAsFolder() As Boolean
      Get
        Return _useNameAsFolder
      End Get
      Set(ByVal value As Boolean)
        _useNameAsFolder = value
      End Set
    End Property

    ''' <summary>
    ''' DataBind reads this to set the entry type list's AutoPostBack, so it must be set before
    ''' DataBind runs. It is not kept in view state.
    ''' </summary>
    Public Property EntryTypeChangeCausesPostback() As Boolean
      Get
        Return _entryTypeChangeCausesPostback
      End Get
      Set(ByVal value As Boolean)
        _entryTypeChangeCausesPostback = value
      End Set
    End Property

  #End Region

  End Class
End Namespace
