' Holds one document-library entry, which may be a file, a collection or a hyperlink depending on
' the prefix of EntryType, and moves it between the data store, XML, JSON and token-replacement
' output. Instances are filled by the constructors, by Fill from a data reader, or by one of two
' XML importers, and are written back out by WriteXml, ToXml and WriteJSON. Categories,
' localizations and the extension record are fetched lazily from the controllers on first access
' and then cached on the instance. The permission checks resolve the current user and the admin
' flag once and reuse them. HandleServiceRequest walks a slash-separated request path through
' child entries and ends by streaming JSON for the entry it reaches.
Imports System.IO
Imports System.Runtime.Serialization
Imports System.Text
Imports System.Web
Imports System.Xml
Imports System.Xml.Serialization
Imports Welnovel.DNN.Modules.DMX.Common
Imports Welnovel.DNN.Modules.DMX.Data
Imports Welnovel.DNN.Modules.DMX.Entities.Attributes
Imports Welnovel.DNN.Modules.DMX.Entities.Categories
Imports Welnovel.DNN.Modules.DMX.Framework
Imports Welnovel.DNN.Modules.DMX.Security
Imports Welnovel.DNN.Modules.DMX.Security.Permissions
Imports Welnovel.DNN.Modules.DMX.Services.Web
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Entities.Modules
Imports DotNetNuke.Services.Exceptions
Imports DotNetNuke.Services.Tokens

Namespace Entities.Entries
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''   The EntryInfo class provides the Entity Layer for DMX Entries
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    <Serializable(), XmlRoot("Entry"), DataContract()> _
    Public Class EntryInfo
        Implements IHydratable, IPropertyAccess, IRequestHandler


#Region "Lazy Fields"

#Region "Lazy fields"

        ''' <summary>
        ''' Backing fields for the lazily loaded members below; Nothing means "not loaded yet" for
        ''' the categories, localizations and extension. _permissions is only ever assigned, never
        ''' loaded on demand, so it holds whatever a caller or importer put there.
        ''' </summary>
        Private _permissions As EntryPermissionCollection
        Private _titleLocalizations As Welnovel.DNN.Modules.DMX.Services.Localization.LocalizedText
        Private _remarksLocalizations As Welnovel.DNN.Modules.DMX.Services.Localization.LocalizedText
        Private _categories As List(Of CategoryInfo)
        ''' <summary>
        ''' Created eagerly as an empty collection, so CustomAttributes starts non-null and the
        ''' attribute helpers can iterate it without a load step.
        ''' </summary>
        Private _customAttributes As New Attributes.EntryAttributesCollection
        Private _extension As ExtensionInfo = Nothing

        '''  <summary>
        ''' Permission for the user to access this folder
        '''  </summary>
        Public Property Permissions() As EntryPermissionCollection
            Get
                ' Returns the stored collection as is; nothing here fetches permissions from the
                ' store, so callers must assign it before the Can* checks read Count.
                Return _permissions
            End Get
            Set(ByVal Value As EntryPermissionCollection)
                _permissions = Value
            End Set
        End Property

        '''  <summary>
        ''' list of categories assigned to this entry
        '''  </summary>
        Public Property Categories(ByVal DefaultLanguage As String) As List(Of CategoryInfo)
            Get
                ' The language is used only on the first read, when the list is loaded; every
                ' later call returns the cached list whatever language it passes. For example,
                ' reading Categories("de-DE") first and then Categories("") gives back the same
                ' list.
                If _categories Is Nothing Then
                    _categories = CategoriesController.GetEntryCategories(PortalId, EntryId, DefaultLanguage)
                End If
                Return _categories
            End Get
            Set(ByVal value As List(Of CategoryInfo))
                ' Replaces the cached list outright; the argument of the indexer is ignored on
                ' assignment.
                _categories = value
            End Set
        End Property

        '''  <summary>
        ''' collection of the localisations of the title for this entry
        '''  </summary>
        Public Property TitleLocalizations() As Welnovel.DNN.Modules.DMX.Services.Localization.LocalizedText
            Get
                'we need to load the localizations as configured in DMX
                If _titleLocalizations Is Nothing Then
                    ' An entry that has never been saved still has EntryId -1, so it gets an empty
                    ' localization set and the data store is not queried.
                    If _EntryId = -1 Then
                        _titleLocalizations = New Welnovel.DNN.Modules.DMX.Services.Localization.LocalizedText
                    Else
                        ' Loads every localization row for the entry and keeps only the ones for
                        ' the "Title" field; RemarksLocalizations makes its own separate call for
                        ' "Remarks".
                        _titleLocalizations = New DMX.Services.Localization.LocalizedText(DataProvider.Instance().GetEntryLocalizations(EntryId), "Title")
                    End If
                End If
                Return _titleLocalizations
            End Get
            Set(ByVal Value As Welnovel.DNN.Modules.DMX.Services.Localization.LocalizedText)
                _titleLocalizations = Value
            End Set
        End Property

        '''  <summary>
        ''' collection of the localisations of the remarks for this entry
        '''  </summary>
        Public Property RemarksLocalizations() As Welnovel.DNN.Modules.DMX.Services.Localization.LocalizedText
            Get
                'we need to load the localizations as configured in DMX
                If _remarksLocalizations Is Nothing Then
                    ' Same rule as for the title: an unsaved entry (EntryId -1) starts with an
                    ' empty set instead of a data store lookup.
                    If _EntryId = -1 Then
                        _remarksLocalizations = New Welnovel.DNN.Modules.DMX.Services.Localization.LocalizedText
                    Else
                        _remarksLocalizations = New DMX.Services.Localization.LocalizedText(DataProvider.Instance().GetEntryLocalizations(EntryId), "Remarks")
                    End If
                End If
                Return _remarksLocalizations
            End Get
            Set(ByVal Value As Welnovel.DNN.Modules.DMX.Services.Localization.LocalizedText)
                _remarksLocalizations = Value
            End Set
        End Property

        '''  <summary>
        ''' additional custom attributes for this entry
        '''  </summary>
        Public Property CustomAttributes() As Attributes.EntryAttributesCollection
            Get
                Return _customAttributes
            End Get
            Set(ByVal Value As Attributes.EntryAttributesCollection)
                _customAttributes = Value
            End Set
        End Property

        ''' <summary>
        ''' The empty private setter lets the property carry DataMember, because data contract
        ''' serialization of a property needs both accessors; assigned values are dropped, so the
        ''' value is always recomputed from LockedUntil.
        ''' </summary>
        <DataMember()> _
        Public Property IsLocked() As Boolean
            Get
                ' The constructor sets LockedUntil to the creation time, so a fresh entry reads as
                ' unlocked as soon as the clock moves past that instant.
                Return LockedUntil > Now
            End Get
            Private Set(ByVal value As Boolean)
                'Do nothing
            End Set
        End Property

        ''' <summary>
        ''' Remaining lock time, or a zero TimeSpan once the lock has expired. For example, with
        ''' LockedUntil ten minutes ahead the result is about ten minutes.
        ''' </summary>
        Public ReadOnly Property LockDuration() As TimeSpan
            Get
                If IsLocked Then
                    Return LockedUntil.Subtract(Now)
                End If
                Return New TimeSpan(0)
            End Get
        End Property

        <DataMember()> _
        Public Property IsCollection() As Boolean
            Get
                ' The type test is a prefix match on EntryType, so any type string that begins
                ' with "Collection" counts as a collection. The empty setter only satisfies the
                ' DataMember contract.
                Return _EntryType.StartsWith("Collection")
            End Get
            Private Set(ByVal value As Boolean)
                'Do nothing
            End Set
        End Property

        <DataMember()> _
        Public Property IsFile() As Boolean
            Get
                ' Prefix match as with IsCollection; DavFullName and DavRenameEntry use the same
                ' "File" prefix test on EntryType.
                Return _EntryType.StartsWith("File")
            End Get
            Private Set(ByVal value As Boolean)
                'Do nothing
            End Set
        End Property

        <DataMember()> _
        Public Property IsHyperlink() As Boolean
            Get
                Return _EntryType.StartsWith("Hyperlink")
            End Get
            Private Set(ByVal value As Boolean)
                'Do nothing
            End Set
        End Property

        Public Property Extension() As ExtensionInfo
            Get
                If _extension Is Nothing Then
                    ' Cached by EntryType and PortalId on first access. The cache is not cleared
                    ' when EntryType later changes (for example through DavRenameEntry), so the
                    ' first value stays until Extension is assigned.
                    _extension = Framework.ExtensionController.GetExtension(EntryType, PortalId)
                End If
                Return _extension
            End Get
            Set(ByVal Value As ExtensionInfo)
                _extension = Value
            End Set
        End Property

        Public ReadOnly Property IsPublished() As Boolean
            Get
                ' Both ends of the window are inclusive. With the constructor defaults the window
                ' spans Globals.glbMinDate to Globals.glbMaxDate.
                Return PublishFrom <= DateTime.Now And PublishTo >= DateTime.Now
            End Get
        End Property


        ''' <summary>
        ''' -4 marks "not resolved yet". The current DNN user is looked up once per instance and
        ''' reused by the permission checks and the subscription token.
        ''' </summary>
        Private ReadOnly Property UserId() As Integer
            Get
                If _userId = -4 Then
                    Try
                        _userId = DotNetNuke.Framework.ServiceLocator(Of DotNetNuke.Entities.Users.IUserController, DotNetNuke.Entities.Users.UserController).Instance.GetCurrentUserInfo.UserID
                    Catch ex As Exception
                        _userId = -1 'if no user is available (i.e. we are running in a cronjob), we need a default value
                    End Try
                End If
                Return _userId
            End Get
        End Property
        Private ReadOnly Property UserIsDocAdmin() As Boolean
            Get
                ' Tri-state cache: -1 means not checked, 1 means the current user is a document
                ' admin, 0 means not an admin or no user could be determined.
                If _userIsDocAdmin = -1 Then
                    Try
                        If DMXUser.GetCurrentUser.IsDocAdmin Then
                            _userIsDocAdmin = 1
                        Else
                            _userIsDocAdmin = 0
                        End If
                    Catch ex As Exception
                        _userIsDocAdmin = 0 'if no user is available (i.e. we are running in a cronjob), we need a default value
                    End Try
                End If
                Return _userIsDocAdmin = 1
            End Get
        End Property

        ''' <summary>
        ''' Sentinel read by the UserId property; a real user id or the fallback -1 replaces it on
        ''' first use.
        ''' </summary>
        Private _userId As Integer = -4
        ''' <summary>
        ''' Sentinel read by UserIsDocAdmin; only the values -1, 0 and 1 are ever stored in it.
        ''' </summary>
        Private _userIsDocAdmin As Integer = -1
        Private _fullPath As String = Nothing
        Private _folderPath As String = Nothing
#End Region
        ''' <summary>
        ''' Builds a WebDAV display name from Title plus the extension of OriginalFileName. For
        ''' example, Title "Report" with OriginalFileName "r1.pdf" gives "Report.pdf".
        ''' </summary>
        Public Function DavName(ByVal urlEncode As Boolean) As String
            If urlEncode Then
                Return Title & System.IO.Path.GetExtension(OriginalFileName)

            Else
                Return HttpContext.Current.Server.UrlEncode(Title & System.IO.Path.GetExtension(OriginalFileName))

            End If
        End Function

        Public Function DavFullName(ByVal urlEncode As Boolean) As String
            ' Files get the extension of OriginalFileName appended to the stored path; collections
            ' and hyperlinks use the stored path unchanged. The empty locale is passed straight on
            ' to FullPath.
            If EntryType.StartsWith("File") Then
                Return FullPath(urlEncode, "") & System.IO.Path.GetExtension(OriginalFileName)
            Else
                Return FullPath(urlEncode, "")
            End If
        End Function
        ''' <summary>
        ''' The path is computed by the data provider for this EntryId and PortalId, with a separate
        ''' provider call for the URL-encoded form; nothing is cached on the instance.
        ''' </summary>
        Public Function FullPath(ByVal urlEncode As Boolean, ByVal Locale As String) As String
            If urlEncode Then
                Return DataProvider.Instance.GetEntryUrlEncodedFullPath(EntryId, PortalId, Locale)
            Else
                Return DataProvider.Instance.GetEntryFullPath(EntryId, PortalId, Locale)

            End If
        End Function

        ''' <summary>
        ''' Cuts the full path at its last slash. For example, "/Docs/Reports/q1" has its last "/"
        ''' at index 13 and gives "/Docs/Reports". A path without a slash gives -1, which Math.Max
        ''' raises to 0, so the result is "".
        ''' </summary>
        Public Function FolderPath(ByVal urlEncode As Boolean, ByVal Locale As String) As String
            Dim l = FullPath(urlEncode, Locale)
            Return Left(l, Math.Max(l.LastIndexOf("/"), 0))
        End Function

        ''' <summary>
        ''' Applies a WebDAV rename to this instance only; nothing is saved here, so the caller must
        ''' persist the entry afterwards.
        ''' </summary>
        Public Sub DavRenameEntry(newName As String)
            ' The incoming name is URL-decoded first, so "Q1%20Report.docx" becomes "Q1
            ' Report.docx" before it is split.
            newName = HttpContext.Current.Server.UrlDecode(newName)

            ' For a file, the decoded name becomes OriginalFileName, its part without the
            ' extension becomes Title ("Q1 Report"), and EntryType is looked up again from the
            ' extension (".docx") through Globals.GetFileType. Other entry types only get a new
            ' Title.
            If EntryType.StartsWith("File") Then
                OriginalFileName = newName
                Title = System.IO.Path.GetFileNameWithoutExtension(newName)
                EntryType = Globals.GetFileType(PortalId, System.IO.Path.GetExtension(newName))
            Else
                Title = newName
            End If

        End Sub

#End Region


#Region "Public Properties"

        ''' <summary>
        ''' Auto-implemented properties. Members marked DataMember appear in the JSON written by
        ''' WriteJSON; Entry, LockedBy and StorageProviderID do not. EntryId -1 marks an entry that
        ''' has not been saved yet.
        ''' </summary>
        <DataMember()> Public Property EntryId() As Integer
        <DataMember()> Public Property Author() As String
        <DataMember()> Public Property CollectionId() As Integer
        <DataMember()> Public Property Deleted() As Boolean
        Public Property Entry() As String
        <DataMember()> Public Property EntryType() As String
        <DataMember()> Public Property FileSize() As Long
        <DataMember()> Public Property InheritAttributes() As Boolean
        <DataMember()> Public Property Created() As Date

        <DataMember()> Public Property IsApproved() As Boolean
        <DataMember()> Public Property Keywords() As String
        <DataMember()> Public Property LastModified() As Date
        <DataMember()> Public Property LastVersionId() As Integer
        Public Property LockedBy() As Integer
        <DataMember()> Public Property LockedUntil() As Date
        <DataMember()> Public Property LockKey() As Guid
        <DataMember()> Public Property MD5Hash() As String
        <DataMember()> Public Property OriginalFileName() As String
        <DataMember()> Public Property Owner() As Integer
        <DataMember()> Public Property Path() As String
        <DataMember()> Public Property PermissionsOnlyByAdmin() As Boolean
        <DataMember()> Public Property PortalId() As Integer
        <DataMember()> Public Property State() As String
        <DataMember()> Public Property Version() As Integer
        <DataMember()> Public Property WorkflowId() As String
        <DataMember()> Public Property PublishFrom() As Date
        <DataMember()> Public Property PublishTo() As Date

        <DataMember()> Public Property Title() As String
        <DataMember()> Public Property VersionsToKeep() As Integer
        <DataMember()> Public Property Remarks() As String
        Public Property StorageProviderID As Integer

        <DataMember()> Public Property Thumbnail() As String
        <DataMember()> Public Property Hidden() As Boolean

#End Region


#Region "Constructors"

        ''' <summary>
        ''' Sets the defaults for a new, unsaved entry: EntryId -1, type "File", approved, unlocked,
        ''' version 1, and a publish window from Globals.glbMinDate to Globals.glbMaxDate.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            EntryId = -1
            Author = ""
            CollectionId = 0
            Deleted = False
            Entry = ""
            EntryType = "File"
            FileSize = 0
            InheritAttributes = True
            Created = Now

            IsApproved = True
            Keywords = ""
            LastModified = Now
            LastVersionId = -1
            LockedBy = -1
            ' Setting LockedUntil to the current time means IsLocked is false from the start.
            LockedUntil = Now
            LockKey = Guid.Empty
            MD5Hash = ""
            OriginalFileName = ""
            Owner = -1
            Path = "0;"
            PermissionsOnlyByAdmin = False
            PortalId = -1
            State = ""
            Version = 1
            WorkflowId = ""
            PublishFrom = Welnovel.DNN.Modules.DMX.Common.Globals.glbMinDate
            PublishTo = Welnovel.DNN.Modules.DMX.Common.Globals.glbMaxDate

            Title = ""

            VersionsToKeep = -1
            Remarks = ""
            StorageProviderID = 0
            Thumbnail = ""
            Hidden = False

        End Sub

        ''' <summary>
        ''' Starts from the defaults of the parameterless constructor and then overwrites every
        ''' field it receives. FileSize arrives as Integer and is widened to the Long property.
        ''' Title, Remarks, Thumbnail, Hidden and StorageProviderID keep their defaults.
        ''' </summary>
        Public Sub New(ByVal EntryId As Integer, ByVal Author As String, ByVal CollectionId As Integer, ByVal Created As Date, ByVal Deleted As Boolean, ByVal Entry As String, ByVal EntryType As String, ByVal FileSize As Integer, ByVal InheritAttributes As Boolean, ByVal IsApproved As Boolean, ByVal Keywords As String, ByVal LastModified As Date, ByVal LastVersionId As Integer, ByVal LockedBy As Integer, ByVal LockedUntil As Date, ByVal LockKey As System.Guid, ByVal MD5Hash As String, ByVal OriginalFileName As String, ByVal Owner As Integer, ByVal Path As String, ByVal PermissionsOnlyByAdmin As Boolean, ByVal PortalId As Integer, ByVal State As String, ByVal Version As Integer, ByVal VersionsToKeep As Integer, ByVal WorkflowId As String, ByVal PublishFrom As Date, ByVal PublishTo As Date)
            Me.New()
            Me.Author = Author
            Me.CollectionId = CollectionId
            Me.Created = Created
            Me.Deleted = Deleted
            Me.Entry = Entry
            Me.EntryId = EntryId
            Me.EntryType = EntryType
            Me.FileSize = FileSize
            Me.InheritAttributes = InheritAttributes

            Me.IsApproved = IsApproved
            Me.Keywords = Keywords
            ' Assigns the auto-property backing field directly; this has the same effect as
            ' setting LastModified.
            _LastModified = LastModified
            Me.LastVersionId = LastVersionId
            Me.LockedBy = LockedBy
            Me.LockedUntil = LockedUntil
            Me.LockKey = LockKey
            Me.MD5Hash = MD5Hash
            Me.OriginalFileName = OriginalFileName
            Me.Owner = Owner
            _Path = Path
            Me.PermissionsOnlyByAdmin = PermissionsOnlyByAdmin
            Me.PortalId = PortalId
            Me.State = State
            Me.Version = Version
            Me.VersionsToKeep = VersionsToKeep
            Me.WorkflowId = WorkflowId
            Me.PublishFrom = PublishFrom
            Me.PublishTo = PublishTo

        End Sub

#End Region

        ''' <summary>
        ''' Reads the specified Xml Element and returns its content as string, 
        ''' streamlining Elements and nodes and making operation more tolerant
        ''' </summary>
        ''' <param name="reader">The XmlReader.</param>
        ''' <param name="ElementName">Name of the element to return.</param>
        Private Function readElement(ByVal reader As XmlReader, ByVal ElementName As String) As String
            ' If the reader is not already on the wanted element, ReadToFollowing moves forward to
            ' the next element with that name. The reader can only move forward, so callers must
            ' ask for elements in document order. A name that is not found leaves the reader at
            ' the end of the input, and every later lookup then returns "".
            If reader.NodeType <> XmlNodeType.Element OrElse reader.Name <> ElementName Then
                reader.ReadToFollowing(ElementName)
            End If

            If reader.NodeType = XmlNodeType.Element Then
                ' ReadElementContentAsString returns the text and moves the reader past the end
                ' tag, ready for the next lookup.
                Return reader.ReadElementContentAsString()
            Else
                Return ""
            End If
        End Function

        ''' <summary>
        ''' Reads a Xml from an Xml Reader.
        ''' </summary>
        ''' <param name="reader">The XmlReader.</param>
        ''' <remarks></remarks>
        ''' <exception cref="System.Exception">An error occured during import of an Entry</exception>
        Public Sub ReadXml(ByVal reader As XmlReader)
            ' Importer for the reader-based format. Each value is read with readElement in a fixed
            ' order. A number that fails to parse becomes DNN's null integer, a date that fails to
            ' parse becomes a fixed fallback, and a boolean that fails to parse becomes False. Any
            ' exception is logged and rethrown wrapped in a generic import error.
            Try
                Dim strTitleLocalizations As String = Nothing
                Dim strRemarksLocalizations As String = Nothing
                Dim strCategories As String = Nothing
                Dim objXmlDocument As XmlDocument = Nothing

                ' EntryId is not read, so a newly constructed instance keeps -1 and is treated as
                ' a new entry when added.
                Author = readElement(reader, "Author")
                Dim strCollectionId As String = readElement(reader, "CollectionId")
                If Not Integer.TryParse(strCollectionId, CollectionId) Then
                    CollectionId = Null.NullInteger
                End If
                Dim strCreated As String = readElement(reader, "Created")
                If Not Date.TryParse(strCreated, Created) Then
                    Created = Date.MinValue
                End If
                Dim strDeleted As String = readElement(reader, "Deleted")
                ' Boolean.TryParse sets its output to False when parsing fails, and the ByRef
                ' property receives that value, so a missing or malformed flag reads as False, not
                ' as the constructor default.
                Boolean.TryParse(strDeleted, Deleted)
                Entry = readElement(reader, "Entry")
                EntryType = readElement(reader, "EntryType")
                Dim strFileSize As String = readElement(reader, "FileSize")
                If Not Long.TryParse(strFileSize, FileSize) Then
                    FileSize = Null.NullInteger
                End If
                Dim strInheritAttributes As String = readElement(reader, "InheritAttributes")
                ' InheritAttributes is true in the constructor, but a missing element still turns
                ' it into False through the failed TryParse.
                Boolean.TryParse(strInheritAttributes, InheritAttributes)
                Dim strIsApproved As String = readElement(reader, "IsApproved")
                Boolean.TryParse(strIsApproved, IsApproved)
                Keywords = readElement(reader, "Keywords")
                Dim strLastModified As String = readElement(reader, "LastModified")
                If Not Date.TryParse(strLastModified, LastModified) Then
                    _LastModified = Date.MinValue
                End If
                Dim strLastVersionId As String = readElement(reader, "LastVersionId")
                If Not Integer.TryParse(strLastVersionId, LastVersionId) Then
                    LastVersionId = Null.NullInteger
                End If
                Dim strLockedBy As String = readElement(reader, "LockedBy")
                If Not Integer.TryParse(strLockedBy, LockedBy) Then
                    LockedBy = Null.NullInteger
                End If
                Dim strLockedUntil As String = readElement(reader, "LockedUntil")
                If Not Date.TryParse(strLockedUntil, LockedUntil) Then
                    LockedUntil = Date.MinValue
                End If
                Try
                    ' An empty or malformed GUID string makes the Guid constructor throw; the
                    ' exception is swallowed and LockKey keeps its previous value (Guid.Empty on a
                    ' new instance).
                    LockKey = New Guid(readElement(reader, "LockKey"))
                Catch
                End Try
                MD5Hash = readElement(reader, "MD5Hash")
                OriginalFileName = readElement(reader, "OriginalFileName")
                Dim strOwner As String = readElement(reader, "Owner")
                If Not Integer.TryParse(strOwner, Owner) Then
                    Owner = Null.NullInteger
                End If
                ' The backing field is written directly, which is the same as setting Path.
                _Path = readElement(reader, "Path")
                Dim strPermissionsOnlyByAdmin As String = readElement(reader, "PermissionsOnlyByAdmin")
                Boolean.TryParse(strPermissionsOnlyByAdmin, PermissionsOnlyByAdmin)
                Dim strPortalId As String = readElement(reader, "PortalId")
                If Not Integer.TryParse(strPortalId, PortalId) Then
                    PortalId = Null.NullInteger
                End If
                State = readElement(reader, "State")
                Dim strVersion As String = readElement(reader, "Version")
                If Not Integer.TryParse(strVersion, Version) Then
                    Version = Null.NullInteger
                End If
                Dim strVersionsToKeep As String = readElement(reader, "VersionsToKeep")
                If Not Integer.TryParse(strVersionsToKeep, VersionsToKeep) Then
                    VersionsToKeep = Null.NullInteger
                End If
                WorkflowId = readElement(reader, "WorkflowId")
                Dim strPublishFrom As String = readElement(reader, "PublishFrom")
                If Not Date.TryParse(strPublishFrom, PublishFrom) Then
                    ' An unparsable start date falls back to the widest bound, so the entry is not
                    ' kept out of publication by a bad value.
                    PublishFrom = Globals.glbMinDate
                End If
                Dim strPublishTo As String = readElement(reader, "PublishTo")
                If Not Date.TryParse(strPublishTo, PublishTo) Then
                    PublishTo = Globals.glbMaxDate
                End If
                Dim strStorageProviderID As String = readElement(reader, "StorageProviderID")
                If Not Integer.TryParse(strStorageProviderID, StorageProviderID) Then
                    StorageProviderID = Null.NullInteger
                End If

                Thumbnail = readElement(reader, "Thumbnail")
                Dim strHidden As String = readElement(reader, "Hidden")
                Boolean.TryParse(strHidden, Hidden)

                _Title = readElement(reader, "Title")
                strTitleLocalizations = Me.readElement(reader, "TitleLocalizations")
                ' The localizations element's text is parsed as a separate XML document. An empty
                ' string (element missing) makes LoadXml throw, and the outer handler then logs it
                ' and rethrows it as an import error.
                objXmlDocument = New XmlDocument
                objXmlDocument.LoadXml(strTitleLocalizations)
                TitleLocalizations.ReadXml(objXmlDocument.DocumentElement)

                _Remarks = Me.readElement(reader, "Remarks")
                strRemarksLocalizations = Me.readElement(reader, "RemarksLocalizations")
                objXmlDocument = New XmlDocument
                objXmlDocument.LoadXml(strRemarksLocalizations)
                RemarksLocalizations.ReadXml(objXmlDocument.DocumentElement)

                ' Permissions reads its own elements straight from the shared reader, so it has to
                ' come after the localizations and before the categories to match the element
                ' order.
                Permissions.ReadXml(reader)

                strCategories = Me.readElement(reader, "Categories")
                objXmlDocument = New XmlDocument
                objXmlDocument.LoadXml(strCategories)
                ' Each child node of the Categories document becomes a CategoryInfo with only its
                ' name set; the names are not resolved to stored categories here.
                For Each nodeCategory As XmlNode In objXmlDocument.DocumentElement.ChildNodes
                    Dim objCategory As New CategoryInfo
                    objCategory.CategoryName = nodeCategory.InnerText
                    ' The first call to Categories("") loads the list for the current EntryId and
                    ' PortalId, and the imported names are then appended to that list.
                    Categories("").Add(objCategory)
                Next

                ' Attributes are read last from the same reader, after every named element above.
                CustomAttributes.ReadXml(reader)

            Catch objException As Exception
                Exceptions.LogException(objException)
                Throw New Exception("An error occured during import of an Entry", objException)
            End Try
        End Sub

        ''' <summary>
        ''' Importer for the node-based format, used to bring an entry into the portal given by
        ''' PortalId. Users, roles, categories and attribute definitions are matched by name or key
        ''' in that portal, and anything that cannot be matched is dropped.
        ''' </summary>
        Public Sub ReadXml(ByVal PortalId As Integer, ByVal xEntry As XmlNode)
            Dim D As New Hashtable
            For Each e As XmlNode In xEntry.ChildNodes
                ' Every direct child element is stored by name with its inner text. Hashtable.Add
                ' throws on a duplicate key, so two child elements with the same name stop the
                ' import with an ArgumentException.
                D.Add(e.Name, e.InnerText)
            Next

            'Entry
            D.ReadValue("EntryId", EntryId)
            D.ReadValue("Author", Author)
            D.ReadValue("CollectionId", CollectionId)
            D.ReadValue("Created", Created)
            D.ReadValue("Deleted", Deleted)
            D.ReadValue("Entry", Entry)
            D.ReadValue("EntryType", EntryType)
            D.ReadValue("FileSize", FileSize)
            D.ReadValue("IsApproved", IsApproved)
            D.ReadValue("Keywords", Keywords)
            D.ReadValue("LastModified", LastModified)
            D.ReadValue("LastVersionId", LastVersionId)
            D.ReadValue("MD5Hash", MD5Hash)
            D.ReadValue("OriginalFileName", OriginalFileName)
            ' The owner is exported as a user name by WriteXml and turned back into a user id in
            ' the target portal here; if the element is absent, the Hashtable returns Nothing and
            ' Owner keeps its value.
            If D("Owner") IsNot Nothing Then Owner = DMXSerializer.UserToUserId(PortalId, CStr(D("Owner")))
            D.ReadValue("Path", Path)
            D.ReadValue("PermissionsOnlyByAdmin", PermissionsOnlyByAdmin)
            ' The portal comes from the argument, not from the XML, so an export taken from
            ' another portal lands in this one.
            Me.PortalId = PortalId
            D.ReadValue("State", State)
            D.ReadValue("Version", Version)
            D.ReadValue("VersionsToKeep", VersionsToKeep)
            D.ReadValue("WorkflowId", WorkflowId)
            D.ReadValue("PublishFrom", PublishFrom)
            D.ReadValue("PublishTo", PublishTo)
            D.ReadValue("StorageProviderID", StorageProviderID)
            D.ReadValue("Thumbnail", Thumbnail)
            D.ReadValue("Hidden", Hidden)
            D.ReadValue("Title", Title)
            D.ReadValue("Remarks", Remarks)

            ' Localizations are read from their own child nodes, not from the flattened text
            ' stored in the Hashtable.
            TitleLocalizations.ReadXml(xEntry.SelectSingleNode("TitleLocalizations"))
            RemarksLocalizations.ReadXml(xEntry.SelectSingleNode("RemarksLocalizations"))

            'permissions
            Dim importedPermissions As New EntryPermissionCollection
            ' Imported permissions are first read into a staging collection, so only the rows that
            ' map onto this portal's roles reach Permissions.
            importedPermissions.ReadXml(xEntry.SelectSingleNode("Permissions"))
            Permissions = New EntryPermissionCollection

            ' Role names are looked up in the target portal. A permission with a blank role name,
            ' or a name that does not exist there, is skipped, and each kept row gets the local
            ' RoleId and PortalId.
            Dim roles = Security.SecurityController.PortalRolesLookupDictionary(PortalId)
            For Each p As EntryPermissionInfo In importedPermissions
                p.PortalId = PortalId
                If p.RoleName <> "" AndAlso roles.ContainsKey(p.RoleName) Then
                    p.RoleId = roles(p.RoleName)
                    Permissions.Add(p)
                End If
            Next

            'categories
            _categories = New List(Of CategoryInfo)
            ' A Categories child element is required here. Each category name is resolved with an
            ' empty locale, and names with no matching category in the portal are left out.
            For Each xCategory As XmlNode In xEntry.SelectSingleNode("Categories").ChildNodes
                Dim myCategory As CategoryInfo = CategoriesController.GetCategoryByName(PortalId, xCategory.InnerText, "")

                If myCategory IsNot Nothing Then
                    _categories.Add(myCategory)
                End If
            Next

            'custom attributes
            Dim xa As New Attributes.EntryAttributesCollection
            ' Attributes are matched to local definitions by key; unmatched ones are discarded,
            ' and matched ones take the local AttributeId.
            xa.ReadXml(xEntry.SelectSingleNode("EntryAttributes"))
            _customAttributes = New Attributes.EntryAttributesCollection
            For Each ea As EntryAttributeInfo In xa
                Dim AttributeDefinition = Attributes.AttributesController.FindAttributeByKey(ea.Attribute.Key, PortalId, "")
                If AttributeDefinition IsNot Nothing Then
                    ea.AttributeId = AttributeDefinition.AttributeId
                    ea.EntryId = -1  'we'll set this on add
                    _customAttributes.Add(ea)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Writes the data to and Xml Writer.
        ''' </summary>
        ''' <param name="writer">The XmlWriter.</param>
        ''' <remarks></remarks>
        Public Sub WriteXml(ByVal writer As XmlWriter)

            'Write start of main elemenst
            writer.WriteStartElement("Entry")

            'write out properties
            writer.WriteElementString("EntryId", EntryId.ToString())

            ' Author and OriginalFileName are wrapped in CDATA, so characters such as "&" or "<"
            ' are kept without entity escaping.
            writer.WriteStartElement("Author") : writer.WriteCData(Author) : writer.WriteEndElement()
            writer.WriteElementString("CollectionId", CollectionId.ToString())
            ' Created, LastModified and LockedUntil use the culture-dependent default date format,
            ' while the reader-based importer parses them with Date.TryParse in the current
            ' culture, so an export and its import need compatible cultures. The publish dates use
            ' the "u" pattern instead.
            writer.WriteElementString("Created", Created.ToString())
            writer.WriteElementString("Deleted", Deleted.ToString())
            writer.WriteElementString("Entry", Entry)
            writer.WriteElementString("EntryType", EntryType)
            writer.WriteElementString("FileSize", FileSize.ToString())
            writer.WriteElementString("InheritAttributes", InheritAttributes.ToString())
            writer.WriteElementString("IsApproved", IsApproved.ToString())
            writer.WriteElementString("Keywords", Keywords)
            writer.WriteElementString("LastModified", LastModified.ToString())
            writer.WriteElementString("LastVersionId", LastVersionId.ToString())
            writer.WriteElementString("LockedBy", LockedBy.ToString())
            writer.WriteElementString("LockedUntil", LockedUntil.ToString())
            writer.WriteElementString("LockKey", LockKey.ToString())
            writer.WriteElementString("MD5Hash", MD5Hash)
            writer.WriteStartElement("OriginalFileName") : writer.WriteCData(OriginalFileName) : writer.WriteEndElement()
            ' Owner is written as a user name, not an id, so the node-based importer can map it to
            ' a user in another portal.
            writer.WriteElementString("Owner", DMXSerializer.UserIdToUser(PortalId, Owner))
            writer.WriteElementString("Path", Path)
            writer.WriteElementString("PermissionsOnlyByAdmin", PermissionsOnlyByAdmin.ToString())
            writer.WriteElementString("PortalId", PortalId.ToString())
            writer.WriteElementString("State", State)
            writer.WriteElementString("Version", Version.ToString())
            writer.WriteElementString("VersionsToKeep", VersionsToKeep.ToString())
            writer.WriteElementString("WorkflowId", WorkflowId)
            ' The "u" universal sortable pattern does not depend on the culture.
            writer.WriteElementString("PublishFrom", PublishFrom.ToString("u"))
            writer.WriteElementString("PublishTo", PublishTo.ToString("u"))
            writer.WriteElementString("StorageProviderID", StorageProviderID.ToString())

            writer.WriteElementString("Title", Title)
            writer.WriteStartElement("TitleLocalizations")
            TitleLocalizations.WriteXml(writer)
            writer.WriteEndElement()

            writer.WriteElementString("Remarks", Remarks)
            writer.WriteStartElement("RemarksLocalizations")
            RemarksLocalizations.WriteXml(writer)
            writer.WriteEndElement()

            ' The permission collection writes its own element block into the same writer.
            Permissions.WriteXml(writer)

            writer.WriteStartElement("Categories")
            ' Categories come from the default language (""), so the exported names are the master
            ' names; this triggers the lazy load if the list has not been read yet.
            For Each cat As CategoryInfo In Categories("") 'this are the default (master) categories
                writer.WriteStartElement("Category") : writer.WriteCData(cat.CategoryName) : writer.WriteEndElement()
            Next
            writer.WriteEndElement()

            CustomAttributes.WriteXml(writer)

            writer.WriteStartElement("Entries")
            ' Child entries are written nested inside this entry and recurse through their own
            ' children. Each child is written to a buffer first, so a child that throws is logged
            ' and skipped without leaving partial output, and the rest of the export continues.
            For Each myEntry As EntryInfo In EntriesController.GetCollectionContents(PortalId, EntryId, -1, True, "", True, True, False, False, "")
                Try
                    Dim childXml As New StringBuilder
                    ' A fragment-level writer without an XML declaration gives output that can be
                    ' spliced straight into the parent writer with WriteRaw.
                    Using childWriter As XmlWriter = XmlWriter.Create(childXml, New XmlWriterSettings With {.OmitXmlDeclaration = True, .ConformanceLevel = ConformanceLevel.Fragment})
                        myEntry.WriteXml(childWriter)
                    End Using
                    writer.WriteRaw(childXml.ToString())
                Catch e As Exception
                    Exceptions.LogException(e)
                End Try
            Next
            writer.WriteEndElement()

            writer.WriteEndElement()
        End Sub

        ''' <summary>
        ''' Writes the entry as one JSON object straight to the stream: first the data contract
        ''' fields, then optional arrays for child entries, categories, attributes, the extension
        ''' and permissions. MaxLevel 0 means unlimited depth; otherwise children are listed only
        ''' while CurrentLevel is below MaxLevel.
        ''' </summary>
        Public Sub WriteJSON(ByRef s As Stream, MaxLevel As Integer, CurrentLevel As Integer, IncludeCategories As Boolean, IncludeAttributes As Boolean, IncludeExtension As Boolean, IncludePermissions As Boolean)
            Using ms As New MemoryStream

                Dim ser As New Json.DataContractJsonSerializer(GetType(EntryInfo))
                ' Serializes every DataMember of this entry into a buffer; the closing brace of
                ' that object is removed below so that more members can be appended.
                ser.WriteObject(ms, Me)

                ' Only Length - 1 bytes are copied to the output, which drops the final "}" of the
                ' serialized object. The object stays open until the last Write("}") below.
                Dim json As Byte() = New Byte(ms.Length - 1) {}
                ms.Seek(0, SeekOrigin.Begin)
                ms.Read(json, 0, ms.Length - 1)
                s.Write(json, 0, ms.Length - 1)
            End Using

            ' The writer has no byte order mark, throws on invalid characters and leaves the
            ' stream open on dispose, because the caller and the recursive calls still write to
            ' the same stream.
            Using metadataWriter As New StreamWriter(s, New UTF8Encoding(False, True), 1024, True)
                ' Example: with MaxLevel 2, the entry at level 0 lists its children (level 1),
                ' those list theirs (level 2), and the level 2 entries emit no "Entries" array.
                ' With MaxLevel 0 every level is expanded.
                If CurrentLevel < MaxLevel Or MaxLevel = 0 Then
                    metadataWriter.Write(",""Entries"":[")
                    ' Each Flush is needed before a child writes to the stream directly; without
                    ' it the buffered separators would come out after the child's bytes and the
                    ' JSON would be out of order.
                    metadataWriter.Flush()
                    Dim isFirst As Boolean = True

                    ' Children are fetched for the current DMX user and the thread's culture, so
                    ' the listing reflects what that user may see.
                    For Each e In EntriesController.GetCollectionContents(PortalId, EntryId, DMXUser.GetCurrentUser.UserID, False, System.Threading.Thread.CurrentThread.CurrentCulture.Name)
                        If Not isFirst Then
                            metadataWriter.Write(",")
                            metadataWriter.Flush()
                        End If
                        isFirst = False
                        ' The child writes its own complete object, closing brace included, before
                        ' the loop moves on.
                        e.WriteJSON(s, MaxLevel, CurrentLevel + 1, IncludeCategories, IncludeAttributes, IncludeExtension, IncludePermissions)
                    Next
                    metadataWriter.Write("]")
                End If

                If IncludeCategories Then
                    metadataWriter.Write(",""Categories"":[")
                    metadataWriter.Flush()
                    Dim isFirst As Boolean = True
                    ' Categories are read in the thread's current culture; because the list is
                    ' cached, the language that loaded it first is the one that counts.
                    For Each c In Categories(System.Threading.Thread.CurrentThread.CurrentCulture.Name)
                        If Not isFirst Then
                            metadataWriter.Write(",")
                            metadataWriter.Flush()
                        End If
                        isFirst = False
                        c.WriteJSON(s, 0, 0, False, False, False)
                    Next
                    metadataWriter.Write("]")
                End If

                If IncludeAttributes Then
                    metadataWriter.Write(",""Attributes"":[")
                    metadataWriter.Flush()
                    Dim isFirst As Boolean = True
                    For Each a As EntryAttributeInfo In CustomAttributes
                        If Not isFirst Then
                            metadataWriter.Write(",")
                            metadataWriter.Flush()
                        End If
                        isFirst = False
                        a.WriteJSON(s)
                    Next
                    metadataWriter.Write("]")
                End If

                If IncludeExtension Then
                    metadataWriter.Write(",""Extension"":")
                    metadataWriter.Flush()
                    ' Extension is loaded lazily by EntryType if needed, and its JSON follows the
                    ' key directly as an object.
                    Extension.WriteJSON(s)
                End If

                If IncludePermissions Then
                    metadataWriter.Write(",""Permissions"":[")
                    metadataWriter.Flush()
                    Dim isFirst As Boolean = True
                    For Each p As EntryPermissionInfo In Me.Permissions
                        If Not isFirst Then
                            metadataWriter.Write(",")
                            metadataWriter.Flush()
                        End If
                        isFirst = False
                        p.WriteJSON(s)
                    Next
                    metadataWriter.Write("]")
                End If

                ' Closes the object opened by the serialized data contract fields; the final flush
                ' pushes the remaining text out before the writer is disposed.
                metadataWriter.Write("}")
                metadataWriter.Flush()
            End Using
        End Sub

#Region "IHydratable Implementation"
        ''' <summary>
        ''' Fills the object properties with data from the DB
        ''' </summary>
        ''' <param name="dr">The Data Reader with the data</param>
        Public Overridable Sub Fill(ByVal dr As IDataReader) Implements IHydratable.Fill
            ' Null.SetNull turns a DBNull column into DNN's null value for the field's type, so
            ' nullable columns do not throw in the conversions. Columns that are missing from the
            ' reader do throw.
            Author = Convert.ToString(Null.SetNull(dr("Author"), Author))
            CollectionId = Convert.ToInt32(Null.SetNull(dr("CollectionId"), CollectionId))
            Created = Convert.ToDateTime(Null.SetNull(dr("Created"), Created))
            Deleted = Convert.ToBoolean(Null.SetNull(dr("Deleted"), Deleted))
            Entry = Convert.ToString(Null.SetNull(dr("Entry"), Entry))
            EntryId = Convert.ToInt32(Null.SetNull(dr("EntryId"), EntryId))
            EntryType = Convert.ToString(Null.SetNull(dr("EntryType"), EntryType))
            FileSize = Convert.ToInt64(Null.SetNull(dr("FileSize"), FileSize))

            InheritAttributes = Convert.ToBoolean(Null.SetNull(dr("InheritAttributes"), InheritAttributes))
            IsApproved = Convert.ToBoolean(Null.SetNull(dr("IsApproved"), IsApproved))
            Keywords = Convert.ToString(Null.SetNull(dr("Keywords"), Keywords))
            ' The backing field is assigned directly, which is the same as setting LastModified.
            _LastModified = Convert.ToDateTime(Null.SetNull(dr("LastModified"), LastModified))
            LastVersionId = Convert.ToInt32(Null.SetNull(dr("LastVersionId"), LastVersionId))
            LockedBy = Convert.ToInt32(Null.SetNull(dr("LockedBy"), LockedBy))
            LockedUntil = Convert.ToDateTime(Null.SetNull(dr("LockedUntil"), LockedUntil))

            ' The key goes through its string form and is parsed back into a Guid, whether the
            ' column held a Guid or text.
            LockKey = New System.Guid(Convert.ToString(Null.SetNull(dr("LockKey"), LockKey)))
            MD5Hash = Convert.ToString(Null.SetNull(dr("MD5Hash"), MD5Hash))
            OriginalFileName = Convert.ToString(Null.SetNull(dr("OriginalFileName"), OriginalFileName))
            Owner = Convert.ToInt32(Null.SetNull(dr("Owner"), Owner))
            _Path = Convert.ToString(Null.SetNull(dr("Path"), Path))
            PermissionsOnlyByAdmin = Convert.ToBoolean(Null.SetNull(dr("PermissionsOnlyByAdmin"), PermissionsOnlyByAdmin))
            PortalId = Convert.ToInt32(Null.SetNull(dr("PortalId"), PortalId))
            State = Convert.ToString(Null.SetNull(dr("State"), State))
            Version = Convert.ToInt32(Null.SetNull(dr("Version"), Version))
            VersionsToKeep = Convert.ToInt32(Null.SetNull(dr("VersionsToKeep"), VersionsToKeep))
            WorkflowId = Convert.ToString(Null.SetNull(dr("WorkflowId"), WorkflowId))
            PublishFrom = Convert.ToDateTime(Null.SetNull(dr("PublishFrom"), PublishFrom))
            PublishTo = Convert.ToDateTime(Null.SetNull(dr("PublishTo"), PublishTo))
            StorageProviderID = Convert.ToInt32(Null.SetNull(dr("StorageProviderID"), StorageProviderID))
            Thumbnail = Convert.ToString(Null.SetNull(dr("Thumbnail"), Thumbnail))
            Hidden = Convert.ToBoolean(Null.SetNull(dr("Hidden"), Hidden))

            Title = Convert.ToString(Null.SetNull(dr("Title"), Title))
            Remarks = Convert.ToString(Null.SetNull(dr("Remarks"), Remarks))

        End Sub

        ''' <summary>
        ''' Gets and sets the Key ID
        ''' </summary>
        Public Property KeyID() As Integer Implements IHydratable.KeyID
            Get
                ' KeyID is simply an alias of EntryId for IHydratable.
                Return EntryId
            End Get
            Set(ByVal Value As Integer)
                EntryId = Value
            End Set
        End Property
#End Region


#Region "IPropertyAccess Implementation"

        ''' <summary>
        ''' Gets the property value.
        ''' </summary>
        ''' <param name="strPropertyName">Name of the property.</param>
        ''' <param name="strFormat">The format.</param>
        ''' <param name="formatProvider">The format provider.</param>
        ''' <param name="AccessingUser">The accessing user.</param>
        ''' <param name="AccessLevel">The access level.</param>
        ''' <param name="PropertyNotFound">if set to <c>true</c> the property was not found.</param>
        ''' <returns>The value of the property</returns>
        Public Overridable Function GetProperty(strPropertyName As String, strFormat As String, formatProvider As System.Globalization.CultureInfo, AccessingUser As DotNetNuke.Entities.Users.UserInfo, AccessLevel As Scope, ByRef PropertyNotFound As Boolean) As String Implements IPropertyAccess.GetProperty
            ' An empty format becomes "D". Integers then print as plain digits (EntryId 42 gives
            ' "42"), and dates print in the long date pattern of formatProvider.
            Dim OutputFormat As String = String.Empty
            If strFormat = String.Empty Then
                OutputFormat = "D"
            Else
                OutputFormat = strFormat
            End If
            ' Token names are lowercased first, so matching ignores case: "Title" and "TITLE" both
            ' reach the "title" case.
            strPropertyName = strPropertyName.ToLower
            Select Case strPropertyName
                Case "author" : Return DotNetNuke.Services.Tokens.PropertyAccess.FormatString(Author, strFormat)
                Case "collectionid" : Return CollectionId.ToString(OutputFormat, formatProvider)
                Case "created" : Return Created.ToString(OutputFormat, formatProvider)
                Case "deleted", "isdeleted" : Return Globals.FormatBoolean(Deleted, strFormat)
                Case "entry"
                    ' For files the "entry" token is always empty; only other entry types expose
                    ' the Entry value.
                    If IsFile() Then Return DotNetNuke.Common.Utilities.Null.NullString
                    Return DotNetNuke.Services.Tokens.PropertyAccess.FormatString(Entry, strFormat)
                Case "entryid" : Return EntryId.ToString(OutputFormat, formatProvider)
                Case "entrytype" : Return DotNetNuke.Services.Tokens.PropertyAccess.FormatString(EntryType, strFormat)
                Case "filesize" : Return FileSize.ToString(OutputFormat, formatProvider)
                ' Returns the formatted size from Globals.FormatSize and ignores strFormat.
                Case "filesizeformatted" : Return Globals.FormatSize(FileSize)
                Case "inheritattributes" : Return Globals.FormatBoolean(InheritAttributes, strFormat)
                Case "isapproved" : Return Globals.FormatBoolean(IsApproved, strFormat)
                Case "keywords" : Return DotNetNuke.Services.Tokens.PropertyAccess.FormatString(Keywords, strFormat)
                Case "lastmodified" : Return LastModified.ToString(OutputFormat, formatProvider)
                Case "lastversionid" : Return LastVersionId.ToString(OutputFormat, formatProvider)
                Case "lockedby" : Return LockedBy.ToString(OutputFormat, formatProvider)
                Case "lockeduntil" : Return LockedUntil.ToString(OutputFormat, formatProvider)
                Case "lockkey" : Return DotNetNuke.Services.Tokens.PropertyAccess.FormatString(LockKey.ToString(), strFormat)
                Case "islocked" : Return Globals.FormatBoolean(IsLocked, strFormat)
                Case "md5hash" : Return DotNetNuke.Services.Tokens.PropertyAccess.FormatString(MD5Hash, strFormat)
                Case "originalfilename" : Return DotNetNuke.Services.Tokens.PropertyAccess.FormatString(OriginalFileName, strFormat)
                Case "owner" : Return Owner.ToString(OutputFormat, formatProvider)
                Case "path" : Return DotNetNuke.Services.Tokens.PropertyAccess.FormatString(Path, strFormat)
                Case "permissionsonlybyadmin" : Return Globals.FormatBoolean(PermissionsOnlyByAdmin, strFormat)
                Case "portalid" : Return PortalId.ToString(OutputFormat, formatProvider)
                Case "state" : Return DotNetNuke.Services.Tokens.PropertyAccess.FormatString(State, strFormat)
                Case "version" : Return Version.ToString(OutputFormat, formatProvider)
                Case "versionstokeep" : Return VersionsToKeep.ToString(OutputFormat, formatProvider)
                Case "workflowid" : Return DotNetNuke.Services.Tokens.PropertyAccess.FormatString(WorkflowId, strFormat)
                ' Publish dates use strFormat directly, not OutputFormat; an empty format gives
                ' the default DateTime string, not the long date pattern.
                Case "publishfrom" : Return PublishFrom.ToString(strFormat)
                Case "publishto" : Return PublishTo.ToString(strFormat)
                Case "title" : Return DotNetNuke.Services.Tokens.PropertyAccess.FormatString(Title, strFormat)
                Case "remarks" : Return DotNetNuke.Services.Tokens.PropertyAccess.FormatString(Remarks, strFormat)

                Case "iscollection" : Return Globals.FormatBoolean(IsCollection, strFormat)
                Case "isfile" : Return Globals.FormatBoolean(IsFile, strFormat)
                Case "ishyperlink" : Return Globals.FormatBoolean(IsHyperlink, strFormat)
                Case "storageproviderid" : Return StorageProviderID.ToString(OutputFormat, formatProvider)

                Case "thumbnail" : Return DotNetNuke.Services.Tokens.PropertyAccess.FormatString(Thumbnail, strFormat)
                Case "thumbnailurl"
                    ' Without a thumbnail the token falls back to the site's spacer image under
                    ' ApplicationPath, so templates always receive a usable URL.
                    If String.IsNullOrEmpty(Thumbnail) Then Return DotNetNuke.Services.Tokens.PropertyAccess.FormatString(DotNetNuke.Common.Globals.ApplicationPath & "/images/spacer.gif", strFormat)
                    Return DotNetNuke.Services.Tokens.PropertyAccess.FormatString(DMX.Services.Thumbnails.ThumbnailController.GetThumbnailUrl(PortalId, Thumbnail), strFormat)
                Case "thumbnailoricon16"
                    ' Without a thumbnail the extension's ready-made 16-pixel icon markup is
                    ' returned; otherwise an img tag is built around the thumbnail URL.
                    If String.IsNullOrEmpty(Thumbnail) Then Return Extension.Icon16Html
                    Return String.Format("<img src=""{0}"" border=""0"" />", DMX.Services.Thumbnails.ThumbnailController.GetThumbnailUrl(PortalId, Thumbnail))
                Case "thumbnailoricon32"
                    If String.IsNullOrEmpty(Thumbnail) Then Return Extension.Icon32Html
                    Return String.Format("<img src=""{0}"" border=""0"" />", DMX.Services.Thumbnails.ThumbnailController.GetThumbnailUrl(PortalId, Thumbnail))
                Case "hidden" : Return Globals.FormatBoolean(Hidden, strFormat)

                ' The permission tokens use the parameterless checks, so they are evaluated for
                ' the current user and make this object unsuitable for caching.
                Case "canview" : Return Globals.FormatBoolean(CanView, strFormat)
                Case "canapprove" : Return Globals.FormatBoolean(CanApprove, strFormat)
                Case "canadd" : Return Globals.FormatBoolean(CanAdd, strFormat)
                Case "canedit" : Return Globals.FormatBoolean(CanEdit, strFormat)
                ' Uses the cached UserId, which is -1 when no user could be resolved.
                Case "issubscribed" : Return Globals.FormatBoolean(DMX.Services.Subscription.SubscriptionsController.IsSubscribed(EntryId, UserId), strFormat)

                Case "permissions" : Return DMX.UI.Utilities.FormatPermissions(Permissions)
                Case "categories" : Return DMX.UI.Utilities.FormatCategories(Categories(System.Threading.Thread.CurrentThread.CurrentCulture.Name))
                Case "addon" : Return DotNetNuke.Services.Tokens.PropertyAccess.FormatString(Extension.Addon, strFormat)
                Case "controltoload" : Return DotNetNuke.Services.Tokens.PropertyAccess.FormatString(Extension.ControlToLoad, strFormat)
                Case "custom" : Return DotNetNuke.Services.Tokens.PropertyAccess.FormatString(Extension.Custom, strFormat)
                Case "downloadurl" : Return DotNetNuke.Services.Tokens.PropertyAccess.FormatString(Extension.DownloadUrl, strFormat)
                Case "entrytypes" : Return DotNetNuke.Services.Tokens.PropertyAccess.FormatString(Extension.EntryTypes, strFormat)
                Case "extensionkey" : Return DotNetNuke.Services.Tokens.PropertyAccess.FormatString(Extension.ExtensionKey, strFormat)
                Case "icon16" : Return DotNetNuke.Services.Tokens.PropertyAccess.FormatString(Extension.Icon16, strFormat)
                Case "icon16html" : Return Extension.Icon16Html
                ' True only when no "/" appears. Example: "/images/a.png" and "images/a.png"
                ' give False, while a class name gives True.
                Case "icon16isclass" : Return Globals.FormatBoolean(Extension.Icon16.IndexOf("/") < 0, strFormat)
                Case "icon32" : Return DotNetNuke.Services.Tokens.PropertyAccess.FormatString(Extension.Icon32, strFormat)
                Case "icon32html" : Return Extension.Icon32Html
                ' Same rule as icon16isclass: no "/" in the Icon32 value means it is treated as a
                ' class name.
                Case "icon32isclass" : Return Globals.FormatBoolean(Extension.Icon32.IndexOf("/") < 0, strFormat)
                Case "isprivate" : Return Globals.FormatBoolean(Extension.IsPrivate, strFormat)
                Case "mimetype" : Return DotNetNuke.Services.Tokens.PropertyAccess.FormatString(Extension.MimeType, strFormat)
                Case "nodepattern" : Return DotNetNuke.Services.Tokens.PropertyAccess.FormatString(Extension.NodePattern, strFormat)
                Case "resourcefile" : Return DotNetNuke.Services.Tokens.PropertyAccess.FormatString(Extension.ResourceFile, strFormat)
                Case "settingscontrol" : Return DotNetNuke.Services.Tokens.PropertyAccess.FormatString(Extension.SettingsControl, strFormat)
                Case "viewbydefault" : Return Globals.FormatBoolean(Extension.ViewByDefault, strFormat)

                ' The locale for the path lookup is the name of formatProvider, so the token
                ' follows the culture that is passed for formatting.
                Case "fullpath" : Return DotNetNuke.Services.Tokens.PropertyAccess.FormatString(FullPath(urlEncode:=False, Locale:=formatProvider.Name), strFormat)
                Case "folderpath" : Return DotNetNuke.Services.Tokens.PropertyAccess.FormatString(FolderPath(urlEncode:=False, Locale:=formatProvider.Name), strFormat)

                ' Unknown names set PropertyNotFound and fall through to return DNN's null string.
                Case Else : PropertyNotFound = True
            End Select

            Return Null.NullString

        End Function

        Public ReadOnly Property Cacheability() As DotNetNuke.Services.Tokens.CacheLevel Implements DotNetNuke.Services.Tokens.IPropertyAccess.Cacheability
            Get
                ' The token values depend on the current user (permissions, subscription) and on
                ' the clock (lock state), so they must not be cached.
                Return DotNetNuke.Services.Tokens.CacheLevel.notCacheable
            End Get
        End Property

#End Region

#Region "ICustomRequestHandler Implementation"

        ''' <summary>
        ''' Serves a web request for this entry. An empty path returns this entry as JSON; otherwise
        ''' the first path segment picks a child and the rest of the path is handed on to that child
        ''' recursively. Every level checks CanView first.
        ''' </summary>
        Sub HandleServiceRequest(ByRef context As HttpContext, settings As Common.Settings.Settings, requestPath As String) Implements IRequestHandler.HandleServiceRequest
            If CanView() Then
                ' An empty remainder means this entry is the target. Levels, included sections and
                ' depth come from the request parameters.
                If requestPath = "" Then
                    Globals.SetContextResponseCode(context, HttpResponseCode.OK)

                    Dim reqParams = New RequestParameters(context.Request)
                    Dim s = context.Response.OutputStream
                    WriteJSON(s, reqParams.Levels, 0, reqParams.IncludeCategories, reqParams.IncludeAttributes, reqParams.IncludeExtension, reqParams.IncludePermissions)
                Else
                    Dim Splits() = requestPath.Split("/")
                    ' The segment is URL-decoded and lowercased before the title lookup, so
                    ' "Q1%20Report" is searched as "q1 report".
                    Dim ChildEntryName As String = context.Server.UrlDecode(Splits(0)).ToLower
                    Dim ChildEntry As EntryInfo = EntriesController.GetEntryByTitle(PortalId, EntryId, ChildEntryName, System.Threading.Thread.CurrentThread.CurrentCulture.Name, True, True)

                    If ChildEntry Is Nothing Then
                        ' If no child has that title, a second lookup by file name in this
                        ' collection is given ChildEntry to fill; if it is still Nothing
                        ' afterwards, the request ends with NotFound.
                        EntriesController.GetEntriesByFilenameInCollection(PortalId, EntryId, ChildEntryName, ChildEntry)
                    End If

                    If ChildEntry Is Nothing Then
                        Throw ServiceException.NotFound
                    Else
                        Dim Remainder = ""
                        ' IndexOf is zero-based and Mid is one-based, so adding 2 skips the slash.
                        ' For "Docs/Report.pdf" the slash is at index 4 and Mid starts at
                        ' character 6, giving "Report.pdf". A trailing slash, as in "Docs/", gives
                        ' "" and makes the child write its JSON.
                        If Splits.Length > 1 Then Remainder = Mid(requestPath, requestPath.IndexOf("/"c) + 2)
                        ChildEntry.HandleServiceRequest(context, settings, Remainder)
                    End If
                End If
            Else
                ' Any level the user cannot view stops the walk, so a hidden parent also hides
                ' everything below it.
                Throw ServiceException.Unauthorized
            End If
        End Sub

#End Region

        Public Function IsIn(ContainerId As Integer) As Boolean
            ' The containment test is answered by the data provider from the stored hierarchy, not
            ' from Path on this instance.
            Return DataProvider.Instance.EntryIsIn(PortalId, EntryId, ContainerId)
        End Function

        Public Function GetAttribute(ByVal AttributeId As Integer, Locale As String) As EntryAttributeInfo
            ' Reads the attribute value straight from the store for this EntryId and locale; the
            ' in-memory CustomAttributes collection is not consulted.
            Return Entities.Attributes.EntryAttributesController.GetEntryAttribute(AttributeId, EntryId, Locale)
        End Function
        ''' <summary>
        ''' Writes an attribute value straight to the store, adding a row if none exists and
        ''' updating it otherwise. It requires a saved entry, so EntryId must be 1 or more.
        ''' </summary>
        Public Sub SetAttribute(ByVal AttributeId As Integer, ByVal AttributeValue As Object)
            'Check object status
            If Me.EntryId < 1 Then Throw New Exception("You cannot add attributes to a non-existent entry")

            'Get current object value
            Dim objEntryAttribute As EntryAttributeInfo

            ' The existing value is looked up with an empty locale, so this method always works on
            ' the default-language row.
            objEntryAttribute = EntryAttributesController.GetEntryAttribute(AttributeId, Me.EntryId, "")

            'Add a record if no existing record found
            If objEntryAttribute Is Nothing Then
                objEntryAttribute = New EntryAttributeInfo()
                With objEntryAttribute
                    .AttributeId = AttributeId
                    .EntryId = Me.EntryId
                End With
                Globals.SetAttributeValue(objEntryAttribute, AttributeValue)
                EntryAttributesController.AddEntryAttribute(objEntryAttribute)
            Else
                Globals.SetAttributeValue(objEntryAttribute, AttributeValue)
                EntryAttributesController.UpdateEntryAttribute(objEntryAttribute)
            End If
        End Sub


        ''' <summary>
        ''' Checks edit rights for a given user in order. The lock holder may always edit a locked
        ''' entry, while any other user who is not the owner is refused. An unapproved entry may be
        ''' edited only by its owner or by a user with APPROVE. Everyone else needs the EDIT
        ''' permission. Example: an entry locked by user 5 and owned by user 7 gives true for 5,
        ''' continues to the later checks for 7, and gives false for 9.
        ''' </summary>
        Public Function CanEdit(ByVal UserId As Integer) As Boolean
            If IsLocked AndAlso LockedBy = UserId Then Return True
            If IsLocked And Owner <> UserId Then Return False
            If IsApproved = False And Owner <> UserId And Not Security.Permissions.EntryPermissionController.HasEntryPermission(_PortalId, _EntryId, Security.DefaultPermissionTypes.APPROVE, UserId) Then Return False
            Return Security.Permissions.EntryPermissionController.HasEntryPermission(_PortalId, _EntryId, Security.DefaultPermissionTypes.EDIT, UserId)
        End Function
        ''' <summary>
        ''' Current-user version. A document admin always passes, and a lock held by someone else
        ''' always refuses.
        ''' </summary>
        Public Function CanEdit() As Boolean
            If UserIsDocAdmin Then Return True
            If IsLocked AndAlso UserId <> LockedBy Then Return False
            ' When permissions are loaded and a web request is active, the decision comes from the
            ' loaded collection for the current user. The owner and approval checks of
            ' CanEdit(UserId) are then skipped.
            If Permissions.Count > 0 AndAlso HttpContext.Current IsNot Nothing Then
                Return Permissions.CurrentUserHasPermission(DefaultPermissionTypes.EDIT)
            End If
            ' Outside a web request, or with no permissions loaded, the check falls back to the
            ' store-based rules for the cached UserId.
            Return CanEdit(UserId)
        End Function

        ''' <summary>
        ''' ADD is checked against the store for this entry and the given user, with no lock or
        ''' approval rules.
        ''' </summary>
        Public Function CanAdd(ByVal UserId As Integer) As Boolean
            Return Security.Permissions.EntryPermissionController.HasEntryPermission(_PortalId, _EntryId, DefaultPermissionTypes.ADD, UserId)
        End Function
        ''' <summary>
        ''' Current-user version: the admin shortcut first, then the loaded permissions during a web
        ''' request, otherwise the store check for the cached UserId.
        ''' </summary>
        Public Function CanAdd() As Boolean
            If UserIsDocAdmin Then Return True

            If Permissions.Count > 0 AndAlso HttpContext.Current IsNot Nothing Then
                Return Permissions.CurrentUserHasPermission(DefaultPermissionTypes.ADD)
            End If
            Return CanAdd(UserId)
        End Function

        ''' <summary>
        ''' APPROVE is checked against the store for this entry and the given user.
        ''' </summary>
        Public Function CanApprove(ByVal UserId As Integer) As Boolean
            Return Security.Permissions.EntryPermissionController.HasEntryPermission(_PortalId, _EntryId, DefaultPermissionTypes.APPROVE, UserId)
        End Function
        ''' <summary>
        ''' Same resolution order as CanAdd(): admin, then the loaded permissions during a web
        ''' request, then the store.
        ''' </summary>
        Public Function CanApprove() As Boolean
            If UserIsDocAdmin Then Return True
            If Permissions.Count > 0 AndAlso HttpContext.Current IsNot Nothing Then
                Return Permissions.CurrentUserHasPermission(DefaultPermissionTypes.APPROVE)
            End If

            Return CanApprove(UserId)
        End Function

        ''' <summary>
        ''' VIEW is checked against the store; HandleServiceRequest and the "canview" token use the
        ''' parameterless form below.
        ''' </summary>
        Public Function CanView(ByVal UserId As Integer) As Boolean
            Return Security.Permissions.EntryPermissionController.HasEntryPermission(_PortalId, _EntryId, DefaultPermissionTypes.VIEW, UserId)
        End Function
        ''' <summary>
        ''' Same resolution order as the other current-user checks. Locks do not affect viewing.
        ''' </summary>
        Public Function CanView() As Boolean
            If UserIsDocAdmin Then Return True

            If Permissions.Count > 0 AndAlso HttpContext.Current IsNot Nothing Then
                Return Permissions.CurrentUserHasPermission(DefaultPermissionTypes.VIEW)
            End If
            Return CanView(UserId)
        End Function

        ''' <summary>
        ''' Searches only the in-memory CustomAttributes, matching both the attribute name and the
        ''' addon exactly; the first match wins and Nothing means there is none.
        ''' </summary>
        Public Function GetAttribute(Name As String, Addon As String) As EntryAttributeInfo
            For Each Attribute As EntryAttributeInfo In CustomAttributes
                If Attribute.Attribute.AttributeName = Name AndAlso Attribute.Attribute.Addon = Addon Then
                    Return Attribute
                End If
            Next
            Return Nothing
        End Function
        ''' <summary>
        ''' Sets a named attribute in memory only. An existing attribute just gets its Value
        ''' replaced. A new one makes sure the addon and the attribute definition exist, then
        ''' creates a value for this EntryId and adds it to CustomAttributes. Saving is left to the
        ''' caller.
        ''' </summary>
        Public Sub SetAttribute(Name As String, Addon As String, Value As String, IsPrivate As Boolean)
            Dim Attribute As EntryAttributeInfo = GetAttribute(Name, Addon)
            If Attribute Is Nothing Then
                ' The addon is registered on demand with availability "All", so WebDAV property
                ' writes can define attributes under addons that were never installed.
                If Framework.AddonsController.GetAddon(Addon) Is Nothing Then Framework.AddonsController.AddAddon(New AddonInfo() With {.AddonKey = Addon, .Availability = "All", .Description = "Automatically added Addon for WebDAV", .Installed = Now, .Name = Addon})
                Framework.ExtensionController.EnsureAttribute(PortalId, Addon, Name, AttributeTypes.STRING, New List(Of String), Nothing, IsPrivate)
                ' The definition is looked up by Name used as the key, with an empty locale.
                Dim info = AttributesController.FindAttributeByKey(Name, PortalId, "")

                Attribute = New EntryAttributeInfo(PortalId, EntryId, info.AttributeId, Value)

                CustomAttributes.Add(Attribute)
            Else
                Attribute.Value = Value
            End If

        End Sub

        ''' <summary>
        ''' The second argument is matched against the attribute's addon, as in GetAttribute.
        ''' Removing an attribute that is not present does nothing.
        ''' </summary>
        Public Sub DeleteAttribute(Name As String, NSpace As String)
            Dim Attribute As EntryAttributeInfo = GetAttribute(Name, NSpace)
            If Attribute IsNot Nothing Then CustomAttributes.Remove(Attribute)
        End Sub

        ''' <summary>
        ''' Builds an XML string by hand from the entry fields, plus optional blocks for
        ''' permissions, per-user permissions, attributes, categories and the activity log. Dates
        ''' use the "u" pattern. Author, Keywords, Title, Remarks, attribute names and values and
        ''' category names are passed through XMLEncode.
        ''' </summary>
        Public Function ToXml(ByVal UserId As Integer, ByVal Locale As String, IncludePermissions As Boolean, IncludeAttributes As Boolean, IncludeCategories As Boolean, IncludeLog As Boolean) As String
            Dim sOutput As New StringBuilder
            sOutput.Append("<entry>")

            Globals.AddElement(sOutput, "collectionid", CollectionId.ToString)
            Globals.AddElement(sOutput, "deleted", Deleted.ToString)
            Globals.AddElement(sOutput, "entry", Entry)
            Globals.AddElement(sOutput, "entryid", EntryId.ToString)
            Globals.AddElement(sOutput, "entrytype", EntryType)
            Globals.AddElement(sOutput, "filesize", FileSize.ToString)

            Globals.AddElement(sOutput, "lastversionid", LastVersionId.ToString)
            Globals.AddElement(sOutput, "lockedby", LockedBy.ToString)
            Globals.AddElement(sOutput, "lockeduntil", LockedUntil.ToString("u"))
            Globals.AddElement(sOutput, "lockkey", LockKey.ToString)
            Globals.AddElement(sOutput, "owner", Owner.ToString)

            Globals.AddElement(sOutput, "portalid", PortalId.ToString)
            Globals.AddElement(sOutput, "state", State.ToString)
            Globals.AddElement(sOutput, "version", Version.ToString)

            Globals.AddElement(sOutput, "created", Created.ToString("u"))
            Globals.AddElement(sOutput, "lastmodified", LastModified.ToString("u"))
            Globals.AddElement(sOutput, "workflowid", WorkflowId.ToString)
            Globals.AddElement(sOutput, "publishfrom", PublishFrom.ToString("u"))
            Globals.AddElement(sOutput, "publishto", PublishTo.ToString("u"))
            Globals.AddElement(sOutput, "originalfilename", OriginalFileName)
            Globals.AddElement(sOutput, "author", XmlUtils.XMLEncode(Author))
            Globals.AddElement(sOutput, "keywords", XmlUtils.XMLEncode(Keywords))

            Globals.AddElement(sOutput, "thumbnail", Thumbnail)

            If Locale Is Nothing Then
                Globals.AddElement(sOutput, "title", XmlUtils.XMLEncode(Title))
                Globals.AddElement(sOutput, "remarks", XmlUtils.XMLEncode(Remarks))
            Else 'we have a locale, display the values in there
                Globals.AddElement(sOutput, "title", XmlUtils.XMLEncode(Title))
                Globals.AddElement(sOutput, "remarks", XmlUtils.XMLEncode(Remarks))
            End If

            If IncludePermissions Then
                sOutput.Append("<permissions>")
                For Each ep As EntryPermissionInfo In Permissions
                    sOutput.Append("<permission>")
                    Try
                        ' Formatting the expiry is wrapped so that any error only leaves the
                        ' expires element out, while the rest of the permission is still written.
                        Globals.AddElement(sOutput, "expires", ep.Expires.ToString("u"))
                    Catch
                    End Try
                    Globals.AddElement(sOutput, "permissionkey", ep.PermissionKey)
                    Globals.AddElement(sOutput, "roleid", ep.RoleId.ToString)
                    ' Role names go through Globals.XmlSafeValue instead of XMLEncode.
                    Globals.AddElement(sOutput, "rolename", Globals.XmlSafeValue(ep.RoleName))
                    Globals.AddElement(sOutput, "userid", ep.UserId.ToString)
                    Globals.AddElement(sOutput, "username", ep.Username)
                    sOutput.Append("</permission>")
                Next
                sOutput.Append("</permissions>")
            End If

            ' Callers pass -2 or lower to leave out the per-user permission block; any higher
            ' value includes that user's permissions from the controller.
            If UserId > -2 Then 'we need to provide UserPermissions for the WebDAV Module
                sOutput.Append(EntriesController.GetUserPermissionsAsXml(EntryId, PortalId, UserId))
            End If

            If IncludeAttributes Then
                sOutput.Append("<attributes>")
                ' Attributes are reloaded from the store in the thread's current culture, whatever
                ' Locale was passed, not taken from CustomAttributes.
                For Each ea As EntryAttributeInfo In EntryAttributesController.GetEntryAttributesByEntry(EntryId, System.Threading.Thread.CurrentThread.CurrentCulture.Name)
                    sOutput.Append("<attribute>")
                    Globals.AddElement(sOutput, "id", ea.AttributeId.ToString)
                    Globals.AddElement(sOutput, "name", XmlUtils.XMLEncode(ea.Attribute.AttributeName))
                    Globals.AddElement(sOutput, "value", XmlUtils.XMLEncode(ea.Value))
                    sOutput.Append("</attribute>")
                Next
                sOutput.Append("</attributes>")
            End If

            If IncludeCategories Then
                sOutput.Append("<categories>")
                ' A missing Locale falls back to the thread culture for the category lookup;
                ' categories are read fresh from the controller, not from the cached list.
                If Locale Is Nothing Then
                    Locale = System.Threading.Thread.CurrentThread.CurrentCulture.Name
                End If
                For Each cat As CategoryInfo In CategoriesController.GetEntryCategories(PortalId, EntryId, Locale)
                    Globals.AddElement(sOutput, "category", XmlUtils.XMLEncode(cat.CategoryName))
                Next
                sOutput.Append("</categories>")
            End If

            'add the log if wanted
            If IncludeLog Then
                sOutput.Append("<entrylog>")
                ' The reader is disposed by Using even if building a log line throws; each row
                ' gives its time, action, user id and display name.
                Using objDR As IDataReader = DataProvider.Instance.GetLogsByEntry(EntryId, 0)
                    While objDR.Read
                        sOutput.Append("<log>")
                        Globals.AddElement(sOutput, "time", CDate(objDR("Datime")).ToString("u"))
                        Globals.AddElement(sOutput, "action", CStr(objDR("Action")))
                        Globals.AddElement(sOutput, "user", CStr(objDR("UserId")))
                        Globals.AddElement(sOutput, "displayname", CStr(objDR("DisplayName")))
                        sOutput.Append("</log>")
                    End While
                End Using

                sOutput.Append("</entrylog>")
            End If

            sOutput.Append("</entry>")
            Return sOutput.ToString
        End Function

        Public Function IsPermissionsOnlyByAdmin() As Boolean
            ' Asks the store for the current setting, unlike the PermissionsOnlyByAdmin property,
            ' which holds whatever value was loaded.
            Return Security.Permissions.EntryPermissionController.IsEntryPermissionByAdmin(PortalId, EntryId)
        End Function
        ''' <summary>
        ''' Soft delete: the entry is only flagged in the store. UnDelete clears the flag through
        ''' the same call.
        ''' </summary>
        Public Sub Delete()
            Delete(True)
        End Sub
        Public Sub UnDelete()
            Delete(False)
        End Sub
        Public Sub Delete(delete As Boolean)
            ' The flag value is passed straight to the provider: True marks the entry deleted,
            ' False restores it.
            Data.DataProvider.Instance.SoftDeleteEntry(PortalId, EntryId, delete)
        End Sub

        Public Sub HardDelete(user As DMXUser)
            ' Permanent removal is left to the controller, which receives the acting user.
            EntriesController.HardDeleteEntry(PortalId, EntryId, user)
        End Sub

        Public Sub HardDeleteThisVersion(user As DMXUser, NoNotifications As Boolean)
            ' Removes only the version this instance represents; NoNotifications is handed on to
            ' the controller.
            EntriesController.HardDeleteEntryVersion(Me, user, NoNotifications)
        End Sub

        ''' <summary>
        ''' Builds a new instance from every public member. Reading Extension, the localizations and
        ''' Categories here triggers their lazy loads on the source if they have not run yet.
        ''' Assigning IsLocked, IsCollection, IsFile and IsHyperlink has no effect because their
        ''' setters discard the value.
        ''' </summary>
        Public Function Clone() As EntryInfo
            Dim l As New EntryInfo With {
                .Author = Author,
                .CollectionId = CollectionId,
                .Created = Created,
                .CustomAttributes = CustomAttributes,
                .Deleted = Deleted,
                .Entry = Entry,
                .EntryId = EntryId,
                .EntryType = EntryType,
                .Extension = Extension,
                .FileSize = FileSize,
                .Hidden = Hidden,
                .InheritAttributes = InheritAttributes,
                .IsApproved = IsApproved,
                .IsCollection = IsCollection,
                .IsFile = IsFile,
                .IsHyperlink = IsHyperlink,
                .IsLocked = IsLocked,
                .KeyID = KeyID,
                .Keywords = Keywords,
                .LastModified = LastModified,
                .LastVersionId = LastVersionId,
                .LockedBy = LockedBy,
                .LockedUntil = LockedUntil,
                .LockKey = LockKey,
                .MD5Hash = MD5Hash,
                .OriginalFileName = OriginalFileName,
                .Owner = Owner,
                .Path = Path,
                .Permissions = Permissions,
                .PermissionsOnlyByAdmin = PermissionsOnlyByAdmin,
                .PortalId = PortalId,
                .Remarks = Remarks,
                .RemarksLocalizations = RemarksLocalizations,
                .State = State,
                .StorageProviderID = StorageProviderID,
                .Thumbnail = Thumbnail,
                .Title = Title,
                .TitleLocalizations = TitleLocalizations,
                .Version = Version,
                .VersionsToKeep = VersionsToKeep,
                .WorkflowId = WorkflowId,
                .PublishFrom = PublishFrom,
                .PublishTo = PublishTo
                    }
            ' Categories are copied after the initializer because the indexed property cannot be
            ' set in an object initializer; the "" argument only matters if the source has to load
            ' its list now.
            l.Categories("") = Categories("")
            Return l
        End Function

        ''' <summary>
        ''' Kept for callers of the old signature. NoNotifications is not passed on, so this behaves
        ''' exactly like HardDelete(user).
        ''' </summary>
        <System.ComponentModel.Browsable(False), System.Obsolete("Deprecated in 5.3.0. Use HardDelete(user As Security.DMXUser).")>
        Public Sub HardDelete(user As DMXUser, NoNotifications As Boolean)
            EntriesController.HardDeleteEntry(PortalId, EntryId, user)
        End Sub
    End Class
End Namespace
