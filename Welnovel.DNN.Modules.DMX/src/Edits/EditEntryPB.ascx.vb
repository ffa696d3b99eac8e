' Runs a two-step add-or-edit form for a document entry: an upload step first, then sections for
' core metadata, custom attributes, permissions and categories. OnInit decides which sections are
' allowed from the license, the user's rights, portal settings and request values. Page_Load
' builds or fetches the working EntryInfo and LoadUpControls hands that same object to every child
' control. The Next click moves from the upload step to the detail step, and the Update click runs
' FinishWizard, which saves, indexes, logs and redirects. The entry, the section flags, the
' upload-passed flag and the upload list live in a custom view-state array, so every postback
' works on the same entry.
Imports System
Imports DotNetNuke.Security
Imports DotNetNuke.Services.Exceptions
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Services.Localization
Imports Welnovel.DNN.Modules.DMX.Entities.Entries
Imports System.Collections.Generic
Imports DotNetNuke.UI.Modules
Imports Welnovel.DNN.Modules.DMX.Security.Controls
Imports Welnovel.DNN.Modules.DMX.Services.Upload
Imports Welnovel.DNN.Modules.DMX.Common.Utils
Imports Welnovel.DNN.Modules.DMX.Entities.Attributes
Imports Welnovel.DNN.Modules.DMX.Framework
Imports Welnovel.DNN.Modules.DMX.Security.Permissions
Imports Welnovel.DNN.Modules.DMX.Services.Thumbnails
Imports Welnovel.DNN.Modules.DMX.Services.Logging
Imports Welnovel.DNN.Modules.DMX.Services.Compression
Imports Welnovel.DNN.Modules.DMX.Common
Imports Welnovel.DNN.Modules.DMX.Services.Search
Imports Welnovel.DNN.Modules.DMX.Security
Imports System.Web
Imports Welnovel.DNN.Modules.DMX.UI.WebControls
Imports DotNetNuke.Web.Client.ClientResourceManagement
Imports DotNetNuke.Web.Client
Imports Welnovel.DNN.Modules.DMX.Controls
Imports Welnovel.DNN.Modules.DMX.Services.Licensing
Imports System.Data
Imports System.IO

Namespace Edits

    Partial Public Class EditEntryPB
        Inherits UI.ModuleBase

        ''' <summary>
        ''' Each section flag starts True and OnInit only narrows it. The flags are also kept in
        ''' view state, so the decisions made on the first request still hold on later postbacks.
        ''' </summary>
        Private _showUpload As Boolean = True
        Private _showMetaData As Boolean = True
        Private _showPermissions As Boolean = True
        Private _showCategories As Boolean = True
        Private _showCustom As Boolean = True
        ''' <summary>
        ''' Working entry shared by all steps. Page_Load creates it for an add or takes the
        ''' requested entry for an edit, HandleNextClick replaces it with the upload control's
        ''' entry, and LoadViewState restores it on postback.
        ''' </summary>
        Private _currentEntry As EntryInfo = Nothing
        ''' <summary>
        ''' When an existing entry is edited, the upload step appears only if this is True, which
        ''' means a new version of the file is being uploaded.
        ''' </summary>
        Private _newVersion As Boolean = False
        Private _uploadedFiles As List(Of Upload)
        ''' <summary>
        ''' True means the upload step is finished or not needed. SetVisibility uses it to choose
        ''' between the upload step and the detail step. It starts False only on a first request
        ''' that shows the upload step, and HandleNextClick sets it back to True.
        ''' </summary>
        Private _uploadPassed As Boolean = True
        Private _ShowNext As Boolean = True

#Region " Event Handlers "

        ''' <summary>
        ''' Works out the section flags before Load runs, and configures only the child controls
        ''' that will be shown. Any early Exit Sub leaves every section hidden and an error in
        ''' lblErrorMsg.
        ''' </summary>
        Protected Overrides Sub OnInit(e As EventArgs)
            MyBase.OnInit(e)

            ' Set first, so every localized lookup later in this method reads from the EditEntry
            ' resources.
            LocalResourceFile = "DesktopModules/Welnovel/DMX/Edits/App_LocalResources/EditEntry"

            Request.Params.ReadValue("NewVersion", _newVersion)

            ctlCoreMetaData.ModuleConfiguration = ModuleConfiguration
            ctlCoreMetaData.ModuleContext.Configuration = ModuleConfiguration
            ctlCustomAttributes.ModuleConfiguration = ModuleConfiguration
            ctlCustomAttributes.ModuleContext.Configuration = ModuleConfiguration
            ctlCategories.ModuleConfiguration = ModuleConfiguration
            lblErrorMsg.Text = ""

            ' With an invalid license the whole form is disabled. God-mode users see the license
            ' status text with [LICENSEURL] replaced by the License edit URL, and everyone else
            ' sees a generic shared message.
            If Not LicenseController.GetCurrentLicense.IsValid Then
                If User.IsInGodMode Then
                    LoadPanelWithError(LicenseController.GetCurrentLicense.StatusMessage.Replace("[LICENSEURL]", EditUrl("License")))
                Else
                    LoadPanelWithError(Localization.GetString("LicenseErrorUser", "DesktopModules/Welnovel/DMX/App_LocalResources/SharedResources"))
                End If
                _showUpload = False
                _showMetaData = False
                _showPermissions = False
                _showCategories = False
                _showCustom = False
                Exit Sub
            End If

            ' An EntryId of -1 means a new entry in Query.CollectionId; any other value means
            ' Query.RequestedEntry is being edited.
            If Query.EntryId <> -1 Then
                If Query.ThisIsTheRoot Then
                    Throw New Exception("Cannot edit the root")
                Else
                    ' A user without edit rights on the entry gets no sections at all, only the
                    ' NoAccess message.
                    If Not Query.RequestedEntry.CanEdit Then
                        _showUpload = False
                        _showMetaData = False
                        _showPermissions = False
                        _showCategories = False
                        _showCustom = False
                        LoadPanelWithError(Localization.GetString("NoAccess", LocalResourceFile))
                        Exit Sub
                    End If
                    ' Collections have no file content, so the upload step is dropped for them.
                    If Query.RequestedEntry.IsCollection Then
                        _showUpload = False
                    End If
                    ' Example: editing a File entry when no attribute is defined for that type in
                    ' the current locale hides the custom section.
                    _showCustom = AttributesController.HasAttributesAvailable(PortalId, Query.RequestedEntry.EntryType, Locale)
                    ' Example: editing a file without NewVersion=true in the request skips the
                    ' upload step and opens straight on the detail step.
                    If Not _newVersion Then _showUpload = False
                End If
            Else
                ' The type of a new entry is not known yet, so this checks the whole portal.
                ' HandleNextClick and HandleVisibleControls check again once a type is set.
                _showCustom = AttributesController.PortalHasAttributes(PortalId, Locale)
                ' Adding requires the ADD permission on the target collection, unless the user is
                ' a document admin.
                If EntryPermissionController.HasEntryPermission(PortalId, Query.CollectionId, DefaultPermissionTypes.ADD, UserId) Or User.IsDocAdmin Then
                    'Can add items -- Just proceed
                Else
                    _showUpload = False
                    _showMetaData = False
                    _showPermissions = False
                    _showCategories = False
                    _showCustom = False
                    LoadPanelWithError(Localization.GetString("NoAccess", LocalResourceFile))
                    Exit Sub
                End If
            End If

            ' A portal with no categories never shows the categories section.
            If Data.DataProvider.Instance.NumberOfCategories(PortalId) < 1 Then _showCategories = False

            ' Request values let a caller choose which sections appear. The admin-only rule below
            ' runs after them, so it still decides the permissions section.
            Request.Params.ReadValue("ShowUpload", _showUpload)
            Request.Params.ReadValue("ShowMetaData", _showMetaData)
            Request.Params.ReadValue("ShowPermissions", _showPermissions)
            Request.Params.ReadValue("ShowCategories", _showCategories)
            Request.Params.ReadValue("ShowCustom", _showCustom)

            ' If admin-only permission editing is on for the portal, for this entry or for its
            ' collection, the permissions section is shown only to document admins.
            If Settings.PortalSettings.PermissionsOnlyByAdmin Or
                    EntryPermissionController.IsEntryPermissionByAdmin(PortalId, Query.EntryId) Or
                    EntryPermissionController.IsEntryPermissionByAdmin(PortalId, Query.CollectionId) Then
                _showPermissions = User.IsDocAdmin
            End If

            ' hasPermissions is read back after the call as its result, so the section is hidden
            ' when the user holds no permissions in the portal.
            If _showPermissions And Settings.PortalSettings.HidePermissionsWhenNoPermissions Then
                Dim hasPermissions As Boolean = False
                PermissionsController.GetPermissionsByPortal(PortalId, UserId, hasPermissions)
                _showPermissions = hasPermissions
            End If

            ' On the first request the wizard starts on the upload step. On a postback,
            ' _uploadPassed is later restored from view state instead. NextButtonClientId gives
            ' the upload control the client id of the Next button.
            If _showUpload Then
                ctlUpload.ModuleConfiguration = ModuleConfiguration
                ctlUpload.ModuleContext.Configuration = ModuleConfiguration
                ctlUpload.Settings = Settings
                ctlUpload.NextButtonClientId = cmdNext.ClientID
                If Not IsPostBack Then _uploadPassed = False
            End If

            If _showMetaData Then
                ctlCoreMetaData.Settings = Settings
            End If

            If _showCustom Then
                ctlCustomAttributes.Settings = Settings
            End If

            If _showCategories Then
                ctlCategories.RootId = Settings.ModuleSettings.CategoryRootId
            End If

            ' Page_Load sets this again with a path built from TemplateSourceDirectory.
            ctlPermissions.ResourceFile = LocalResourceFile
        End Sub

        ''' <summary>
        ''' On the first request the entry is built or fetched and the title is set. On a postback
        ''' the entry restored from view state receives the user's edits first. In both cases the
        ''' child controls are then refreshed from the entry.
        ''' </summary>
        Private Sub Page_Load(sender As Object, e As EventArgs) Handles MyBase.Load
            Try
                ctlPermissions.ResourceFile = TemplateSourceDirectory & "/" & Localization.LocalResourceDirectory & "/EditEntry"
                If Not Page.IsPostBack Then
                    If Query.EntryId = -1 Then
                        ' A new entry defaults to type "File" unless the EntryType request value
                        ' names another type. It inherits the parent's permissions, or the root
                        ' collection permissions when there is no parent, and takes the portal's
                        ' setting for versions to keep.
                        _currentEntry = New EntryInfo()
                        With _currentEntry
                            .EntryType = "File"
                            .CollectionId = Query.CollectionId
                            .PortalId = PortalId
                            If Page.Request.Params("EntryType") IsNot Nothing Then .EntryType = Page.Request.Params("EntryType")
                            If Query.RequestedEntryParent IsNot Nothing Then
                                .Permissions = Query.RequestedEntryParent.Permissions
                            Else
                                .Permissions = EntryPermissionController.GetRootCollectionPermissions(PortalId, PortalSettings.AdministratorRoleId)
                            End If
                            .VersionsToKeep = Settings.PortalSettings.Versions
                            ' If DisplayName is Nothing, Trim throws, the exception is swallowed
                            ' and Author stays unset.
                            Try
                                .Author = User.DisplayName.Trim
                            Catch
                            End Try
                        End With
                    Else
                        _currentEntry = Query.RequestedEntry
                    End If
                    SetTitle()
                Else
                    ' Load runs before click handlers, so copying the posted values into the entry
                    ' here means FinishWizard later saves what the user typed.
                    HandleVisibleControls()
                End If
                LoadUpControls()
            Catch ex As Exception
                ' Any load failure goes to the DotNetNuke module load exception handler instead of
                ' breaking the page.
                Exceptions.ProcessModuleLoadException(Me, ex)
            End Try
        End Sub

        ''' <summary>
        ''' Runs after the click handlers have changed the flags, so SetVisibility reflects the step
        ''' the user has just moved to.
        ''' </summary>
        Private Sub Page_PreRender(sender As Object, e As EventArgs) Handles MyBase.PreRender
            dshCoreMetaData.Text = Localization.GetString("dshCoreMetaData", LocalResourceFile)
            dshCustomAttributes.Text = Localization.GetString("dshCustomAttributes", LocalResourceFile)
            dshPermissions.Text = Localization.GetString("dshPermissions", LocalResourceFile)
            dshCategories.Text = Localization.GetString("dshCategories", LocalResourceFile)

            SetVisibility()
        End Sub

        ''' <summary>
        ''' Visibility is combined with And, so this can only hide the permissions section. It hides
        ''' it when the permissions control has nothing enabled, even if SetVisibility turned it on.
        ''' </summary>
        Protected Overrides Sub Render(output As HtmlTextWriter)
            dshPermissions.Visible = dshPermissions.Visible And ctlPermissions.HasEnabledPermissions
            ctlPermissions.Visible = ctlPermissions.Visible And ctlPermissions.HasEnabledPermissions
            divPermissions.Visible = divPermissions.Visible And ctlPermissions.HasEnabledPermissions
            MyBase.Render(output)
        End Sub

        ''' <summary>
        ''' The upload control's own NextClicked event and the Next button lead to the same
        ''' transition.
        ''' </summary>
        Private Sub ctlUpload_NextClicked() Handles ctlUpload.NextClicked
            HandleNextClick()
        End Sub

        Private Sub cmdNext_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdNext.Click
            HandleNextClick()
        End Sub

        ''' <summary>
        ''' Cancel discards pending uploads and their thumbnails, then returns to the entry's
        ''' collection, or to the requested collection for a new entry. Passing False to Redirect
        ''' lets the request finish instead of aborting the thread.
        ''' </summary>
        Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
            If _showUpload Then
                ctlUpload.Cancel()
                ThumbnailController.RemoveAnyUploadedThumbnails(UploadedFiles)
            End If

            If Query.RequestedEntry Is Nothing Then
                Response.Redirect(Urls.DMXUrl(Query.CollectionId, TabId, ModuleId), False)
            Else
                Response.Redirect(Urls.DMXUrl(Query.RequestedEntry.CollectionId, TabId, ModuleId), False)
            End If
        End Sub

        ''' <summary>
        ''' Core metadata errors are reported before custom attribute errors, and nothing is saved
        ''' while either control reports an error.
        ''' </summary>
        Private Sub cmdUpdate_Click(sender As Object, e As EventArgs) Handles cmdUpdate.Click
            If ctlCoreMetaData.IsInError Then
                lblErrorMsg.Text = ctlCoreMetaData.ErrorMessage
            ElseIf ctlCustomAttributes.IsInError Then
                lblErrorMsg.Text = ctlCustomAttributes.ErrorMessage
            Else
                FinishWizard()
            End If
        End Sub

#End Region

#Region " Methods "

        ''' <summary>
        ''' Moves from the upload step to the detail step. WriteToCurrentEntry(Nothing) makes the
        ''' upload control fill its own entry. If that fails, the message is shown and the wizard
        ''' stays on the upload step.
        ''' </summary>
        Private Sub HandleNextClick()
            ctlUpload.WriteToCurrentEntry(Nothing)
            If ctlUpload.IsInError Then
                lblErrorMsg.Text = ctlUpload.ErrorMessage
            Else
                ' From here on the entry built by the upload control, which holds file name and
                ' type, replaces the one created in Page_Load. The upload control is locked and
                ' its upload list kept for later steps.
                _currentEntry = ctlUpload.CurrentEntry
                ctlUpload.Lock()
                UploadedFiles = ctlUpload.Uploads

                Try
                    ' For each uploaded file, extensions registered for its file type whose names
                    ' match "EntryProcessor.%" are created by type name and called with
                    ' "AfterUpload" and the uploaded file. If any processor fails, the error is
                    ' logged and the remaining processors are skipped, but the wizard still goes
                    ' on.
                    For Each upload As Upload In ctlUpload.Uploads
                        Dim extensions As DataView = ExtensionController.GetExtensions(PortalId, PortalSettings.AdministratorId, False,
                                                                                        Common.Globals.GetFileType(PortalId, IO.Path.GetExtension(upload.OriginalFilename)), "EntryProcessor.%")
                        For Each extension As DataRowView In extensions
                            Dim controlToLoad As String = CType(extension("ControlToLoad"), String)
                            Dim processor As IEntryProcessor = DirectCast(DotNetNuke.Framework.Reflection.CreateObject(controlToLoad, controlToLoad), IEntryProcessor)

                            Dim args = New Specialized.NameValueCollection
                            args.Add("UploadedFile", upload.UploadedFile)

                            processor.ProcessEntry(_currentEntry, "AfterUpload", args)
                        Next
                    Next
                Catch ex As Exception
                    Exceptions.LogException(ex)
                End Try


                If _showMetaData Then
                    ctlCoreMetaData.CurrentEntry = _currentEntry
                    ctlCoreMetaData.DataBind()
                End If

                If _showPermissions Then
                    ctlPermissions.EntryType = _currentEntry.EntryType
                End If

                ' For a new entry the type is now known from the upload, so the custom section is
                ' shown only if attributes exist for that type.
                If Query.EntryId = -1 Then _showCustom = AttributesController.HasAttributesAvailable(PortalId, _currentEntry.EntryType, Locale)

                ' Get the default permissions for this item
                If Query.EntryId = -1 AndAlso Query.RequestedEntryParent IsNot Nothing Then
                    ' The parent's default child permissions for this type replace the plain
                    ' parent permissions copied in Page_Load.
                    _currentEntry.Permissions = EntryPermissionController.GetDefaultEntryChildPermissions(PortalId, Query.RequestedEntryParent, _currentEntry.EntryType)
                End If
                ' Setting this flag switches SetVisibility to the detail step. SetTitle then shows
                ' the uploaded file name, and LoadUpControls gives the controls the new entry.
                _uploadPassed = True
                SetTitle()
                LoadUpControls()
            End If
        End Sub

        ''' <summary>
        ''' Runs in Load, before SetVisibility, so Visible still reflects the previous render. Only
        ''' the sections the user actually saw write their posted values into the entry.
        ''' </summary>
        Private Sub HandleVisibleControls()
            If ctlCoreMetaData.Visible Then ctlCoreMetaData.WriteToCurrentEntry(_currentEntry)
            If ctlCustomAttributes.Visible Then ctlCustomAttributes.WriteToCurrentEntry(_currentEntry)
            If ctlCategories.Visible Then ctlCategories.WriteToCurrentEntry(_currentEntry)
            If ctlPermissions.Visible Then ctlPermissions.EntryType = _currentEntry.EntryType

            ' The metadata control may have changed the type of a new entry, so the custom section
            ' is checked again for that type.
            If Query.EntryId = -1 Then _showCustom = AttributesController.HasAttributesAvailable(PortalId, _currentEntry.EntryType, Locale)
        End Sub

        ''' <summary>
        ''' Step one shows only the upload panel and Next; step two shows each section whose flag is
        ''' set. Example: editing without a new version leaves _showUpload False and _uploadPassed
        ''' True, so the upload panel and Next are hidden and the sections plus Update are shown.
        ''' </summary>
        Private Sub SetVisibility()
            If ctlUpload IsNot Nothing Then
                ctlUpload.Visible = _showUpload And Not _uploadPassed
                ShowNext = ctlUpload.CanShowNext
            End If
            divUpload.Visible = _showUpload And Not _uploadPassed
            dshCoreMetaData.Visible = _showMetaData And _uploadPassed
            ctlCoreMetaData.Visible = _showMetaData And _uploadPassed
            divCoreMetaData.Visible = _showMetaData And _uploadPassed
            dshCustomAttributes.Visible = _showCustom And _uploadPassed
            ctlCustomAttributes.Visible = _showCustom And _uploadPassed
            divCustomAttributes.Visible = _showCustom And _uploadPassed
            dshPermissions.Visible = _showPermissions And _uploadPassed
            ctlPermissions.Visible = _showPermissions And _uploadPassed
            divPermissions.Visible = _showPermissions And _uploadPassed
            dshCategories.Visible = _showCategories And _uploadPassed
            ctlCategories.Visible = _showCategories And _uploadPassed
            divCategories.Visible = _showCategories And _uploadPassed
            cmdNext.Visible = _showUpload And Not _uploadPassed
            cmdUpdate.Visible = _uploadPassed Or Not _showUpload
        End Sub

        ''' <summary>
        ''' Passes the same entry instance to every child control. Metadata and custom attributes
        ''' bind only on the first request so that posted values are not overwritten, while
        ''' categories bind on every call.
        ''' </summary>
        Private Sub LoadUpControls()
            With ctlUpload
                .CurrentEntry = _currentEntry
                .Settings = Settings
            End With

            With ctlCoreMetaData
                .CurrentEntry = _currentEntry
                .EntryId = Query.EntryId
                .CollectionId = Query.CurrentCollectionId
                .UploadedFiles = UploadedFiles
                If Not IsPostBack Then .DataBind()
            End With

            With ctlCustomAttributes
                .CurrentEntry = _currentEntry
                .EntryId = Query.EntryId
                .CollectionId = Query.CurrentCollectionId
                .UploadedFiles = UploadedFiles
                If Not IsPostBack Then .DataBind()
            End With

            With ctlPermissions
                .EntryType = _currentEntry.EntryType

                ' An existing entry's permissions are loaded by its ID, while a new entry uses the
                ' permission list prepared on the entry itself.
                If Query.EntryId > -1 Then
                    .EntryID = Query.EntryId
                Else
                    .Permissions = _currentEntry.Permissions
                End If

                .TabId = TabId
                .CurrentUserId = UserId
                .UserIsAdmin = User.IsDocAdmin
                ' Document admins can always approve. For an existing entry the entry decides, and
                ' for a new entry in a collection with an id above 0 the APPROVE permission on
                ' that collection decides. Otherwise CanApprove is left as the control already has
                ' it.
                If User.IsDocAdmin Then
                    .CanApprove = True
                ElseIf Query.EntryId > -1 Then
                    .CanApprove = _currentEntry.CanApprove(UserId)
                ElseIf Query.CollectionId > 0 Then
                    .CanApprove = EntryPermissionController.HasEntryPermission(PortalId, Query.CollectionId, DefaultPermissionTypes.APPROVE, UserId)
                End If
            End With

            With ctlCategories
                .CurrentEntry = _currentEntry
                .EntryId = Query.EntryId
                .DataBind()
            End With
        End Sub

        ''' <summary>
        ''' The caption is the original file name, else the title, else the localized NewItem text.
        ''' The type comes from the shared resources, keyed by EntryType, or UnknownType when there
        ''' is no name or title or when the type is empty. The folder is the parent's title or the
        ''' root folder name. These three fill the lblTitle format.
        ''' </summary>
        Private Sub SetTitle()
            Dim strCaption As String = ""
            Dim entryType As String = ""
            Dim strFolderName As String = ""

            If _currentEntry.OriginalFileName = "" Then
                If _currentEntry.Title = "" Then
                    strCaption = Localization.GetString("NewItem", LocalResourceFile)
                    entryType = Localization.GetString("UnknownType", LocalResourceFile)
                Else
                    strCaption = _currentEntry.Title
                End If
            Else
                strCaption = _currentEntry.OriginalFileName
            End If

            If entryType = "" Then
                If _currentEntry.EntryType = "" Then
                    entryType = Localization.GetString("UnknownType", LocalResourceFile)
                Else
                    entryType = Localization.GetString(_currentEntry.EntryType, "DesktopModules/Welnovel/DMX/App_LocalResources/SharedResources")
                End If
            End If

            If Query.RequestedEntryParent Is Nothing Then
                strFolderName = Globals.RootFoldername
            Else
                strFolderName = Query.RequestedEntryParent.Title
            End If

            lblTitle.Text = String.Format(Localization.GetString("lblTitle", LocalResourceFile), strCaption, entryType, strFolderName)
        End Sub

        Private Sub LoadPanelWithError(ErrorMessage As String)
            lblErrorMsg.Text = ErrorMessage
        End Sub

        ''' <summary>
        ''' Saves the wizard. Add or Edit follows from EntryId being -1. The method then handles
        ''' versioning, permissions and approval, runs the BeforeSubmit hooks, saves and indexes
        ''' each entry, runs processors and thumbnails, and finally logs every saved entry, unzips
        ''' archives and redirects.
        ''' </summary>
        Private Sub FinishWizard()
            Dim operation As String = "Edit"
            Dim refreshTree As Boolean = False

            If _currentEntry.EntryId = -1 Then
                With _currentEntry
                    .Created = Now
                    .Version = 1
                End With
                operation = "Add"
            End If

            ' When a file is uploaded during an edit, BackupEntry returns the version number the
            ' entry takes. A hyperlink edit with no upload is versioned the same way. Files are
            ' stored before the entry is saved.
            If _showUpload Then
                If ctlUpload.Uploads.Count > 0 Then
                    _currentEntry.Created = Now
                    If operation = "Edit" Then _currentEntry.Version = EntriesController.BackupEntry(PortalId, _currentEntry.EntryId)
                    ctlUpload.StoreFiles()
                    refreshTree = True
                Else
                    If _currentEntry.IsHyperlink Then
                        _currentEntry.Created = Now
                        If operation = "Edit" Then _currentEntry.Version = EntriesController.BackupEntry(PortalId, _currentEntry.EntryId)
                    End If
                End If
            End If

            ' Permissions shown in the form win. Otherwise a new entry under a parent gets that
            ' parent's default child permissions for its type.
            If _showPermissions Then
                _currentEntry.Permissions = ctlPermissions.Permissions
                _currentEntry.PermissionsOnlyByAdmin = ctlPermissions.PermissionsOnlyByAdmin
            Else
                If Query.RequestedEntryParent IsNot Nothing And _currentEntry.EntryId = -1 Then
                    _currentEntry.Permissions = EntryPermissionController.GetDefaultEntryChildPermissions(PortalId, Query.RequestedEntryParent, _currentEntry.EntryType)
                End If
            End If

            ' Unless the metadata section is shown, archives are not unzipped, and the entry name
            ' is used as the folder name.
            Dim unzipFile As Boolean = False
            Dim useNameAsFolder As Boolean = True

            If _showMetaData Then
                unzipFile = ctlCoreMetaData.UnzipFile
                useNameAsFolder = ctlCoreMetaData.UseNameAsFolder
            End If

            With _currentEntry
                ' The saved entry is always unlocked and owned by the current user.
                .LockedBy = -1
                .LockedUntil = Now
                .Owner = UserId

                ' Example: adding an uploaded file whose permissions contain an APPROVE key leaves
                ' it unapproved. Any other add is approved, an edit keeps its state, and ticking
                ' approve in the permissions control overrides all of these.
                If refreshTree And .Permissions.ContainsPermissionKey(DefaultPermissionTypes.APPROVE) Then
                    .IsApproved = False
                ElseIf _currentEntry.EntryId = -1 Then
                    .IsApproved = True
                End If

                If ctlPermissions IsNot Nothing AndAlso ctlPermissions.ApproveEntry Then .IsApproved = True

                If .Title = "" Then .Title = "No Title"
            End With

            If _showUpload Then ctlUpload.BeforeSubmit(_currentEntry)
            If _showMetaData Then ctlCoreMetaData.BeforeSubmit(_currentEntry)
            If _showCustom Then ctlCustomAttributes.BeforeSubmit(_currentEntry)
            If _showCategories Then
            End If

            Dim savedEntries As New List(Of EntryInfo)
            ' Adding files creates one entry per upload by reusing the same entry object. Example:
            ' uploading a.pdf and b.zip together gives two entries titled a and b, each typed from
            ' its own extension; with a single upload the title and type from the form are kept.
            If operation = "Add" Then
                If _currentEntry.IsFile Then
                    For Each up As Upload In ctlUpload.Uploads
                        With _currentEntry

                            .Entry = up.NewId

                            .FileSize = up.FileSize
                            .MD5Hash = up.MD5Hash
                            .OriginalFileName = up.OriginalFilename
                            .StorageProviderID = up.StorageProviderID

                            If ctlUpload.Uploads.Count > 1 Then
                                .EntryType = Globals.GetFileType(PortalId, Path.GetExtension(.OriginalFileName))
                                .Title = Path.GetFileNameWithoutExtension(.OriginalFileName)
                            End If
                        End With

                        ' Reset before every add, because the same object is reused from the
                        ' previous upload.
                        _currentEntry.LastVersionId = -1
                        Dim entryId As Integer = EntriesController.AddEntry(_currentEntry)
                        SearchProvider.Instance(PortalId).AddDocument(_currentEntry)
                        savedEntries.Add(EntriesController.GetEntry(PortalId, _currentEntry.EntryId))
                        ' The id returned by AddEntry is stored on the entry, so the processors,
                        ' thumbnails and AfterSubmit hooks below work on the saved record.
                        _currentEntry.EntryId = entryId


                        Try
                            ' AfterSubmit processors get the uploaded file of this iteration. A
                            ' failure in a processor or in thumbnail handling is logged and does
                            ' not stop the remaining uploads.
                            Dim extensions As DataView = ExtensionController.GetExtensions(PortalId, PortalSettings.AdministratorId, False,
                                                                                           _currentEntry.EntryType, "EntryProcessor.%")
                            For Each extension As DataRowView In extensions
                                Dim controlToLoad As String = CType(extension("ControlToLoad"), String)
                                Dim processor As IEntryProcessor = DirectCast(DotNetNuke.Framework.Reflection.CreateObject(controlToLoad, controlToLoad), IEntryProcessor)

                                Dim args = New Specialized.NameValueCollection
                                args.Add("UploadedFile", up.UploadedFile)

                                processor.ProcessEntry(_currentEntry.Clone, "AfterSubmit", args)
                            Next


                            ThumbnailController.ProcessUploadedThumbnails(_currentEntry.Clone, up.UploadedFile)
                        Catch ex As Exception
                            Exceptions.LogException(ex)
                        End Try

                        If _showUpload Then ctlUpload.AfterSubmit(_currentEntry)
                        If _showMetaData Then ctlCoreMetaData.AfterSubmit(_currentEntry)
                        If _showCustom Then ctlCustomAttributes.AfterSubmit(_currentEntry)
                        If _showCategories Then
                        End If
                    Next
                Else
                    ' An add with no file content, such as a hyperlink, saves a single entry. Its
                    ' processors are called without an UploadedFile argument.
                    Dim entryId As Integer = EntriesController.AddEntry(_currentEntry)
                    SearchProvider.Instance(PortalId).AddDocument(_currentEntry)
                    savedEntries.Add(EntriesController.GetEntry(PortalId, _currentEntry.EntryId))
                    _currentEntry.EntryId = entryId

                    Try
                        Dim extensions As DataView = ExtensionController.GetExtensions(PortalId, PortalSettings.AdministratorId, False,
                                                                                       _currentEntry.EntryType, "EntryProcessor.%")
                        For Each extension As DataRowView In extensions
                            Dim controlToLoad As String = CType(extension("ControlToLoad"), String)
                            Dim processor As IEntryProcessor = DirectCast(DotNetNuke.Framework.Reflection.CreateObject(controlToLoad, controlToLoad), IEntryProcessor)

                            Dim args = New Specialized.NameValueCollection

                            processor.ProcessEntry(_currentEntry, "AfterSubmit", args)
                        Next


                        ThumbnailController.ProcessUploadedThumbnails(_currentEntry.Clone)
                    Catch ex As Exception
                        Exceptions.LogException(ex)
                    End Try
                End If
            Else
                ' An edit keeps only the first upload, whose file data replaces the entry's
                ' content.
                If _showUpload AndAlso ctlUpload.Uploads.Count > 0 Then
                    Dim firstUpload As Upload = ctlUpload.Uploads(0)
                    With _currentEntry
                        .Entry = firstUpload.NewId
                        .FileSize = firstUpload.FileSize
                        .MD5Hash = firstUpload.MD5Hash
                        .OriginalFileName = firstUpload.OriginalFilename
                        .StorageProviderID = firstUpload.StorageProviderID
                    End With
                End If
                ' Save first, then reload into savedEntries for logging, then update the search index and
                ' drop old versions.
                EntriesController.UpdateEntry(_currentEntry)
                savedEntries.Add(EntriesController.GetEntry(PortalId, _currentEntry.EntryId))
                SearchProvider.Instance(PortalId).ModifyDocument(_currentEntry)
                EntriesController.RemoveOldVersions(_currentEntry)

                ' As for adds, processor or thumbnail failures are logged and the save still
                ' counts as done.
                Try
                    Dim extensions As DataView = ExtensionController.GetExtensions(PortalId, PortalSettings.AdministratorId, False,
                                                                                   _currentEntry.EntryType, "EntryProcessor.%")
                    For Each extension As DataRowView In extensions
                        Dim controlToLoad As String = CType(extension("ControlToLoad"), String)
                        Dim processor As IEntryProcessor = DirectCast(DotNetNuke.Framework.Reflection.CreateObject(controlToLoad, controlToLoad), IEntryProcessor)

                        Dim args = New Specialized.NameValueCollection

                        processor.ProcessEntry(_currentEntry, "AfterSubmit", args)
                    Next


                    ThumbnailController.ProcessUploadedThumbnails(_currentEntry.Clone)
                Catch ex As Exception
                    Exceptions.LogException(ex)
                End Try

                If _showUpload Then ctlUpload.AfterSubmit(_currentEntry)
                If _showMetaData Then ctlCoreMetaData.AfterSubmit(_currentEntry)
                If _showCustom Then ctlCustomAttributes.AfterSubmit(_currentEntry)
                If _showCategories Then
                End If
            End If

            ' Each saved entry is logged with its operation. If asked, its permissions are unified
            ' for the user set on the permissions control. If unzipping was chosen, a zip entry is
            ' extracted; the lowercase compare makes a type such as File.ZIP match.
            For Each entry As EntryInfo In savedEntries
                LoggingController.Log(PortalSettings.PortalId, entry.EntryId, UserId, operation)
                If _showCustom Then ctlCustomAttributes.AfterSubmit(entry)
                If _showPermissions AndAlso ctlPermissions.Unify Then EntryPermissionController.UnifyPermissions(entry, ctlPermissions.CurrentUserId)
                If unzipFile And entry.EntryType.ToLower = "file.zip" Then
                    UnzipZipFile(PortalId, entry.EntryId, UserId, User, useNameAsFolder)
                End If
            Next

            ' Returns to the collection of the saved entry; False lets the request complete
            ' instead of aborting it.
            Response.Redirect(Urls.DMXUrl(_currentEntry.CollectionId, TabId, ModuleId), False)
        End Sub

#End Region

#Region " Properties "

        ''' <summary>
        ''' The show flags are public so a host can read or set them; OnInit and the view state
        ''' restore also write them.
        ''' </summary>
        Public Property ShowUpload() As Boolean
            Get
                Return _showUpload
            End Get
            Set(ByVal value As Boolean)
                _showUpload = value
            End Set
        End Property
        Public Property ShowMetaData() As Boolean
            Get
                Return _showMetaData
            End Get
            Set(ByVal value As Boolean)
                _showMetaData = value
            End Set
        End Property
        Public Property ShowPermissions() As Boolean
            Get
                Return _showPermissions
            End Get
            Set(ByVal value As Boolean)
                _showPermissions = value
            End Set
        End Property
        Public Property ShowCategories() As Boolean
            Get
                Return _showCategories
            End Get
            Set(ByVal value As Boolean)
                _showCategories = value
            End Set
        End Property

        Public Property ShowCustom() As Boolean
            Get
                Return _showCustom
            End Get
            Set(ByVal value As Boolean)
                _showCustom = value
            End Set
        End Property
        Public Property ShowNext As Boolean
            Get
                Return _ShowNext
            End Get
            Set(ByVal value As Boolean)
                _ShowNext = value
            End Set
        End Property

        ''' <summary>
        ''' Set on Next from the upload control and kept in view state. It is passed to the metadata
        ''' and custom attribute controls and used on Cancel to remove uploaded thumbnails.
        ''' </summary>
        Public Property UploadedFiles As List(Of Upload)
            Get
                Return _uploadedFiles
            End Get
            Set(value As List(Of Upload))
                _uploadedFiles = value
            End Set
        End Property

#End Region
        ''' <summary>
        ''' Restores the fields by position in the array built by SaveViewState, so the two must
        ''' keep the same order. Nothing slots leave the field's current value. LoadUpControls then
        ''' gives the child controls the restored entry before Load runs.
        ''' </summary>
        Protected Overloads Overrides Sub LoadViewState(ByVal savedState As Object)
            If savedState IsNot Nothing Then
                Dim values() As Object
                values = CType(savedState, Object())

                If values(0) IsNot Nothing Then
                    MyBase.LoadViewState(values(0))
                End If
                If values(1) IsNot Nothing Then
                    _currentEntry = CType(values(1), EntryInfo)
                End If
                If values(2) IsNot Nothing Then
                    _showUpload = CType(values(2), Boolean)
                End If
                If values(3) IsNot Nothing Then
                    _showMetaData = CType(values(3), Boolean)
                End If
                If values(4) IsNot Nothing Then
                    _showPermissions = CType(values(4), Boolean)
                End If
                If values(5) IsNot Nothing Then
                    _showCategories = CType(values(5), Boolean)
                End If
                If values(6) IsNot Nothing Then
                    _showCustom = CType(values(6), Boolean)
                End If
                If values(7) IsNot Nothing Then
                    _uploadPassed = CType(values(7), Boolean)
                End If
                If values(8) IsNot Nothing Then
                    _uploadedFiles = CType(values(8), List(Of Upload))
                End If

                'Refresh control objects' state
                LoadUpControls()
            End If
        End Sub

        ''' <summary>
        ''' Slot 0 holds base state, 1 the entry, 2 to 6 the section flags, 7 the upload-passed flag
        ''' and 8 the uploads, matching LoadViewState. EntryInfo and List(Of Upload) must be
        ''' serializable for ASP.NET view state to store them.
        ''' </summary>
        Protected Overloads Overrides Function SaveViewState() As Object
            'Here you save the state of your Control objects (not the actual Control)
            Return New Object() {MyBase.SaveViewState(),
                                    _currentEntry,
                                    _showUpload,
                                    _showMetaData,
                                    _showPermissions,
                                    _showCategories,
                                    _showCustom,
                                    _uploadPassed,
                                    UploadedFiles,
                                    Nothing
                                 }
        End Function

    End Class

End Namespace
