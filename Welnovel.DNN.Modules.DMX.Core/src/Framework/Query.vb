Imports System.Web
Imports Welnovel.DNN.Modules.DMX.Common
Imports Welnovel.DNN.Modules.DMX.Entities.Entries
Imports Welnovel.DNN.Modules.DMX.Security.Permissions
Imports Welnovel.DNN.Modules.DMX.Services.Subscription
Imports Welnovel.DNN.Modules.DMX.Common.Settings
Imports DotNetNuke.Common
Imports DotNetNuke.Entities.Portals

Namespace Framework


    ''' <summary>
    ''' Turns one request into the entry, its parent, the view type, command, control to load,
    ''' subscription and permission list, and exposes them as tokens. Permissions, Subscribed and
    ''' ControlToLoad are worked out once in the constructor and are not recomputed later.
    ''' </summary>
    Public Class Query
        Implements DotNetNuke.Services.Tokens.IPropertyAccess

        Private _addon As String = "Core"
        Private _command As String = ""
        Private _requestedNode As String = ""
        Private _entryId As Integer = -1
        Private _collectionId As Integer = -1
        Private _categoryId As Integer = -1
        ''' <summary>
        ''' "{defaultview}" stays when no command resolves and the entry type gives no control. This
        ''' always happens when the module has a default pane and no command is given.
        ''' </summary>
        Private _controlToLoad As String = "{defaultview}"
        Private _invalidRequest As Boolean = False
        Private _entryType As String = ""
        Private _requestedEntry As EntryInfo

        Private _requestedEntryParent As EntryInfo
        Private _requestedExtension As ExtensionInfo
        Private _thisIsTheRoot As Boolean = True
        Private _rootId As Integer = 0
        Private _isOwner As Boolean = False
        Private _subscribed As Boolean = False
        Private _permissions As List(Of String)
        Private _viewType As Framework.ViewType = ViewType.CollectionView
        Private _parameters As System.Collections.Specialized.NameValueCollection
        Private _user As Security.DMXUser
        Private _settings As ModuleSettings


        Public Sub New(ByRef Request As HttpRequest, ByRef Portal As DotNetNuke.Entities.Portals.PortalInfo, ByRef User As Security.DMXUser, ByRef DmxModuleSettings As ModuleSettings)
            ' initializes the queries "self", the current entry and sets it view type
            _user = User
            _settings = DmxModuleSettings
            ' Any exception in ReadQuery, such as a non-numeric id, is swallowed. Fields set
            ' before it stopped are kept, the rest keep their defaults, and Permissions can stay
            ' Nothing.
            Try
                ReadQuery(Request.Params, Portal.PortalID, DmxModuleSettings.RootId, DmxModuleSettings.DefaultViewPane)
            Catch
            End Try
        End Sub

        Public Sub New(ByRef Request As HttpRequest, ByRef Portal As DotNetNuke.Entities.Portals.PortalSettings, ByRef User As Security.DMXUser, ByRef DmxModuleSettings As ModuleSettings)
            _user = User
            _settings = DmxModuleSettings
            ' initializes the queries "self", the current entry and sets it view type
            Try
                ReadQuery(Request.Params, Portal.PortalId, DmxModuleSettings.RootId, DmxModuleSettings.DefaultViewPane)
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' SetEntryId runs before ReadQuery. With an entry already resolved, the empty parameter
        ''' collection does not trigger the root fallback, and ReadQuery only resolves the control,
        ''' extension, subscription and permissions.
        ''' </summary>
        Public Sub New(ByVal EntryId As Integer, ByVal PortalId As Integer, ByRef DmxModuleSettings As ModuleSettings)
            ' sets the query "self" to the specified entry and sets its view type
            _user = Security.DMXUser.GetCurrentUser()
            SetEntryId(PortalId, DmxModuleSettings.RootId, EntryId)

            _settings = DmxModuleSettings
            Try
                ReadQuery(New System.Collections.Specialized.NameValueCollection, PortalId, DmxModuleSettings.RootId, DmxModuleSettings.DefaultViewPane)
            Catch
            End Try
        End Sub


        Public Sub New(ByVal EntryId As Integer, ByRef Portal As DotNetNuke.Entities.Portals.PortalSettings, ByRef User As Security.DMXUser, ByRef DmxModuleSettings As ModuleSettings)
            ' sets the query "self" to the specified entry and sets its view type
            _user = User
            _settings = DmxModuleSettings
            ' The entry is resolved first so that ReadQuery, given no parameters, keeps it instead
            ' of falling back to the root.
            SetEntryId(Portal.PortalId, DmxModuleSettings.RootId, EntryId)
            Try
                ReadQuery(New System.Collections.Specialized.NameValueCollection, Portal.PortalId, DmxModuleSettings.RootId, DmxModuleSettings.DefaultViewPane)
            Catch
            End Try
        End Sub

        Public Sub New(ByVal Parameters As Collections.Specialized.NameValueCollection, ByVal PortalId As Integer, ByRef DmxModuleSettings As ModuleSettings)
            ' initializes the queries "self", the current entry and sets its view type
            _user = Security.DMXUser.GetCurrentUser()
            Try
                _settings = DmxModuleSettings
                ReadQuery(Parameters, PortalId, DmxModuleSettings.RootId, DmxModuleSettings.DefaultViewPane)
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Order matters: EntryId, then CollectionId, then CategoryId. Each later parameter
        ''' overrides the parent or view type set by the one before it.
        ''' </summary>
        Private Sub ReadQuery(ByVal Parameters As Collections.Specialized.NameValueCollection, ByVal PortalId As Integer, ByVal RootId As Integer, DefaultPane As String)

            _parameters = Parameters
            _rootId = RootId

            ' The "ent" prefix is stripped before parsing, so "ent42" and "42" both give 42. Any
            ' other non-numeric text throws and ends the read.
            If Parameters("EntryId") IsNot Nothing AndAlso Parameters("EntryId") <> "" Then
                ' we have an entry id. it will get overwrite if the view type says the requested entry is a 
                ' collection/category/folder and it doesn't have a specifed collection id.
                SetEntryId(PortalId, RootId, Integer.Parse(Parameters("EntryId").Replace("ent", "")))

            End If

            If Parameters("CollectionId") IsNot Nothing Then
                ' we have a collection id. we use it to get the parent entry, rather than the term entry.
                ' this is when the requested _entryId is a track so we simulaneously want to show the track
                ' and a folder list
                _collectionId = Integer.Parse(Parameters("CollectionId").Replace("ent", ""))
                ' This replaces the parent that SetEntryId took from the entry's own CollectionId.
                _requestedEntryParent = EntriesController.GetEntry(PortalId, _collectionId)
                ' mark if the requested collection is the "root" defined by the administrator
                _thisIsTheRoot = (_collectionId = RootId Or _collectionId = 0)

            End If

            If Parameters("CategoryId") IsNot Nothing Then
                ' we have a category id. the view switches to the category view
                _categoryId = Integer.Parse(Parameters("CategoryId").Replace("cat", ""))
                ' Set after SetEntryId, so a category id wins over the details view chosen for a
                ' non-collection entry.
                _viewType = ViewType.CategoryView
            End If

            If Parameters("Command") IsNot Nothing Then
                ' there's a command, sets the command
                _command = Parameters("Command").Replace("_", ".")
                If InStr(_command, ".") > 0 Then
                    _addon = Left(_command, InStr(_command, ".") - 1)
                    _command = Mid(_command, InStr(_command, ".") + 1)

                End If
            End If

            Parameters.ReadValue("node", _requestedNode)

            ' Also reached when a CollectionId points at an entry that does not exist, since the
            ' parent is then Nothing too.
            If _requestedEntry Is Nothing AndAlso _requestedEntryParent Is Nothing Then
                ' no requested entry and no parent (collection or category) provided
                If RootId > 0 Then
                    ' and we have a root that's set. we use it as the requested entry.
                    ' we won't have a parent entry (collection or term)
                    _requestedEntry = EntriesController.GetEntry(PortalId, RootId)
                    ' A configured root that no longer exists falls back to the portal root entry.
                    If _requestedEntry Is Nothing Then _requestedEntry = EntriesController.GetRootEntry(PortalId)
                    _entryType = _requestedEntry.EntryType

                ElseIf RootId < 1 Then
                    ' otherwise, we use the portal root entry as the requested entry
                    ' we won't have a parent entry (collection or term)
                    _requestedEntry = EntriesController.GetRootEntry(PortalId)
                    _entryType = _requestedEntry.EntryType

                End If

            End If

            If _command <> "" Then
                ' we have a command, we get the extension behind the scenes
                If _command.StartsWith("Command.") Then
                    _requestedExtension = ExtensionController.GetExtension(_command, PortalId)
                Else
                    _requestedExtension = ExtensionController.GetExtension("Command." & _command, PortalId)
                End If

                If _requestedExtension IsNot Nothing Then
                    ' the command is valid since it resolved to an extensions
                    ' the control to load is always to the extension control
                    _controlToLoad = _requestedExtension.ControlToLoad
                Else
                    ' Clearing an unresolved command lets the entry-type branch below pick the
                    ' control, as if no command had been given.
                    _command = ""
                End If

            End If

            ' next will determine the control to load. We only load the entry type view
            ' when we don't have a command and no default pane is defined for the module

            If _command = "" And DefaultPane = "" Then
                ' we don't have a command, and there's no default pane set in the module settings.
                ' we'll determine the control to load based on the entry type 
                If _entryType.StartsWith("Custom.") Then
                    ' we have a custom entry type (not one of the core ones: folder, image, file, video, etc)
                    ' so we look for a matching extension
                    _requestedExtension = ExtensionController.GetExtension(_entryType, PortalId)
                    ' A custom type without a matching extension keeps "{defaultview}".
                    If _requestedExtension IsNot Nothing Then
                        _controlToLoad = _requestedExtension.ControlToLoad
                    End If
                ElseIf _entryType = "" Then
                    ' no entry type resolved, the control to load stays as it is

                Else
                    ' not a custom entry, looks for entry type on the resolved types 
                    Try
                        ' The indexer throws for a type that is not in the map, and the Catch
                        ' turns that into an empty control.
                        _controlToLoad = ExtensionController.GetAllTypeControls(PortalId)(_entryType)
                    Catch ex As Exception
                        ' not a valid type. use the default view then
                        _controlToLoad = ""
                    End Try
                End If

            End If

            ' if we can't pick a view based on the no overriding command or the entry type, we show
            ' the default pane provided on the module settings.

            If _controlToLoad = "" And DefaultPane <> "" Then
                _controlToLoad = DefaultPane
            End If


            ' Also reached when a command was given but did not resolve. The entry type, possibly
            ' empty, is then used as the extension key.
            If _requestedExtension Is Nothing Then
                ' we don't have a requested extension (meaning we don't have a command).
                ' we'll look for an extension that matters for the current entry type
                _requestedExtension = ExtensionController.GetExtension(_entryType, PortalId)

            End If

            ' we check if current user is subscribed to the entry

            Dim objSubscription As Services.Subscription.SubscriptionInfo
            ' EntryId is the possibly replaced _entryId, and is -1 when no entry was requested.
            objSubscription = SubscriptionsController.GetSubscription(EntryId, _user.UserID)
            If objSubscription Is Nothing Then
                _subscribed = False
            Else
                _subscribed = True
            End If

            ' _collectionId can also still be -1 here when neither id was given.
            If _entryId = -1 Then
                ' we have no entryid because we're on a collection view and are asking for its permission.
                ' The collection we are on is the _collectionId.
                _permissions = EntryPermissionController.GetEntryPermissionsForUser(PortalId, _collectionId, _user.UserID)

            ElseIf _entryId = 0 Then
                ' for _entry id 0, which is "root" or "homepage", admins get the add permission
                _permissions = New List(Of String)
                ' Entry 0 has no stored permissions. Only doc admins get ADD, and nobody else gets
                ' anything.
                If IsDocAdmin Then
                    _permissions.Add(Security.DefaultPermissionTypes.ADD)
                End If

            ElseIf _requestedEntry IsNot Nothing Then
                ' otherwise, we get permission for the _entry id requested
                ' note we get permissions even when the viewtype is not a collection (e.g. details or category)
                _permissions = EntryPermissionController.GetEntryPermissionsForUser(PortalId, _entryId, _user.UserID)
                ' _entryId may already point at the published version chosen in SetEntryId, so
                ' permissions and ownership follow that version.
                _isOwner = (_requestedEntry.Owner = _user.UserID)
            Else
                ' Reached for an id that did not resolve. An empty list rather than Nothing lets
                ' the ADMIN step below add to it.
                _permissions = New List(Of String)

            End If

            ' Runs after every branch, so god mode gets ADMIN even on invalid requests and on
            ' entry 0.
            If IsInGodMode Then
                _permissions.Add("ADMIN")
            End If

        End Sub

        ''' <summary>
        ''' Sets the entry, parent, entry type and view type for one id. A missing id is retried as
        ''' the root, then as 0. Example: id 57 missing with root 12 also missing goes 57, 12, 0,
        ''' and 0 never recurses, so there are at most two retries.
        ''' </summary>
        Private Sub SetEntryId(ByVal PortalId As Integer, ByVal RootId As Integer, ByVal EntryId As Integer)
            _entryId = EntryId

            ' Computed from the requested id, before any switch to a published version below.
            _thisIsTheRoot = (_entryId = RootId Or _entryId = 0)
            _requestedEntry = EntriesController.GetEntry(PortalId, EntryId)

            If _requestedEntry IsNot Nothing Then
                ' A draft stays visible only to doc admins, approvers and the owner, or when it is
                ' already approved or published. Everyone else is switched to the last published
                ' and approved version.
                If Not _user.IsDocAdmin AndAlso Not (_requestedEntry.IsApproved Or _requestedEntry.IsPublished) AndAlso Not _requestedEntry.CanApprove(_user.UserID) AndAlso _requestedEntry.Owner <> _user.UserID Then
                    ' the current user has no edit and approval permissions to the requested
                    ' preview entry. this means the user is just looking at this preview like
                    ' any visitor on the web. we then try to retrieve the latest published version 
                    ' which we will use for the query details
                    _requestedEntry = EntriesController.GetPublishedAndApprovedEntry(PortalId, _requestedEntry.LastVersionId)
                    If _requestedEntry Is Nothing Then
                        ' there's no published version so we treat as invalid request
                        _invalidRequest = True
                    Else
                        ' EntryId then reports the published version's id, not the id in the
                        ' request.
                        _entryId = _requestedEntry.EntryId
                    End If
                End If
            Else

                ' A missing id 0 is not retried; it becomes the "Collection" home below.
                If _entryId <> 0 Then
                    ' we didn't find anything by this _entry id value. 

                    If RootId <> 0 And _entryId = RootId Then
                        ' Special case. if the _entry id is the root, we clear it so we get 
                        ' the portals home instead 
                        SetEntryId(PortalId, RootId, 0)
                        ' The nested call has already set every field, so the rest of this call
                        ' must be skipped.
                        Return
                    Else
                        ' otherwise we try the root entry instead
                        SetEntryId(PortalId, RootId, RootId)
                        Return
                    End If

                End If

            End If

            If _requestedEntry IsNot Nothing Then
                ' we have a _entry we favor its type for view control selection
                _entryType = _requestedEntry.EntryType
                ' ReadQuery replaces this parent when a CollectionId parameter is present.
                _requestedEntryParent = EntriesController.GetEntry(PortalId, _requestedEntry.CollectionId)
                ' Collections keep the default CollectionView.
                If Not _requestedEntry.IsCollection Then
                    ' non folder entry requested, so set the view type to details mode
                    _viewType = ViewType.DetailsView
                End If

            Else
                ' we don't have a _entry. so, one of two things:
                If _entryId = 0 Then
                    ' the home page (aka "root")
                    _entryType = "Collection"
                Else
                    ' unable to resolve the requested _entry id. it might be invalid.
                    _invalidRequest = True
                End If

            End If


        End Sub

        ' -----------------------------------------------------------------
        ' Query read only properties
        ' -----------------------------------------------------------------

        Public ReadOnly Property Permissions As List(Of String)
            Get
                Return _permissions
            End Get
        End Property

        ''' <summary>
        ''' Reads and writes the DMXUser passed in. Setting it after construction does not add or
        ''' remove "ADMIN" in Permissions.
        ''' </summary>
        Public Property IsInGodMode As Boolean
            ' indicates if the current user is god mode 
            Get
                Return _user.IsInGodMode
            End Get
            Set(ByVal Value As Boolean)
                _user.IsInGodMode = Value
            End Set

        End Property

        ''' <summary>
        ''' Setting it after construction does not change the ADD decision for entry 0 made in
        ''' ReadQuery.
        ''' </summary>
        Public Property IsDocAdmin() As Boolean
            ' indicates if the current has admin global rights
            Get
                Return _user.IsDocAdmin
            End Get
            Set(ByVal Value As Boolean)
                _user.IsDocAdmin = Value
            End Set
        End Property
        Public ReadOnly Property IsOwner As Boolean
            Get
                Return _isOwner
            End Get
        End Property

        Public ReadOnly Property RootId As Integer
            ' the root id set in the module settings
            Get
                Return _rootId
            End Get

        End Property

        Public ReadOnly Property CollectionId As Integer
            ' the collectionId requested, typically passed for when the requested _entryid is
            ' not a collection.
            Get
                Return _collectionId
            End Get
        End Property

        ''' <summary>
        ''' Falls back in this order: the requested CollectionId (0 counts), the entry's
        ''' CollectionId, the parent's CollectionId, then -1.
        ''' </summary>
        Public ReadOnly Property CurrentCollectionId As Integer
            ' the entry id of the current collection for the request.
            ' if the request is coming not coming from a collection but from a _entry, then 
            ' the _entry's parent (usually collection) is used.
            Get
                If _collectionId > -1 Then
                    Return _collectionId
                ElseIf _requestedEntry IsNot Nothing Then
                    Return _requestedEntry.CollectionId
                ElseIf _requestedEntryParent IsNot Nothing Then
                    Return _requestedEntryParent.CollectionId
                Else
                    Return -1
                End If

            End Get
        End Property

        Public ReadOnly Property EntryId As Integer
            Get
                Return _entryId
            End Get
        End Property

        Public ReadOnly Property CategoryId As Integer
            Get
                Return _categoryId
            End Get
        End Property

        Public ReadOnly Property Command As String
            ' the command, if any, indicated in the query string
            Get
                Return _command
            End Get

        End Property

        Public ReadOnly Property RequestedNode As String
            ' the requested node. this is usually blank to reduce load, 
            ' but can be used for entry trees where needed.
            Get
                Return _requestedNode
            End Get

        End Property

        Public ReadOnly Property Addon As String
            ' the addon prefix of the command
            Get
                Return _addon
            End Get

        End Property

        Public ReadOnly Property ControlToLoad As String
            ' the user control the render engine will load based on the view type 
            Get
                Return _controlToLoad
            End Get
        End Property

        Public ReadOnly Property InvalidRequest As Boolean
            ' typically when a non existing id is provided
            Get
                Return _invalidRequest
            End Get
        End Property

        Public ReadOnly Property RequestedEntry As EntryInfo
            Get
                Return _requestedEntry
            End Get
        End Property

        Public ReadOnly Property RequestedEntryParent As EntryInfo
            Get
                Return _requestedEntryParent
            End Get
        End Property

        Public ReadOnly Property RequestedExtension As ExtensionInfo
            ' the extension matched to the requested command or result entry  
            Get
                Return _requestedExtension
            End Get
        End Property

        Public ReadOnly Property ThisIsTheRoot As Boolean
            ' checks whether the requested collection is the collection root
            Get
                Return _thisIsTheRoot
            End Get
        End Property

        Public ReadOnly Property Subscribed As Boolean
            ' indicates if the current user is subscribed to the requested _entry
            Get
                Return _subscribed
            End Get
        End Property

        Public ReadOnly Property ViewType As Framework.ViewType
            ' the query's view type 
            Get
                Return _viewType
            End Get
        End Property


#Region "Token Property Access"

        Public ReadOnly Property Cacheability() As DotNetNuke.Services.Tokens.CacheLevel Implements DotNetNuke.Services.Tokens.IPropertyAccess.Cacheability
            Get
                Return DotNetNuke.Services.Tokens.CacheLevel.notCacheable
            End Get
        End Property

        Public Function GetProperty(ByVal strPropertyName As String, ByVal strFormat As String, ByVal formatProvider As System.Globalization.CultureInfo,
                        ByVal AccessingUser As DotNetNuke.Entities.Users.UserInfo, ByVal AccessLevel As DotNetNuke.Services.Tokens.Scope, ByRef PropertyNotFound As Boolean) _
                        As String Implements DotNetNuke.Services.Tokens.IPropertyAccess.GetProperty

            Dim OutputFormat As String = String.Empty
            If strFormat = String.Empty Then OutputFormat = "g"

            Select Case strPropertyName.ToLower
                Case "addon"
                    Return Addon
                Case "categoryid", "requestedcategoryid"
                    Return CategoryId.ToString

                Case "currentcategoryid"
                    ' With no category requested, the module's category root is used. Without
                    ' settings, -1 is returned.
                    If CategoryId = -1 AndAlso _settings IsNot Nothing Then
                        Return _settings.CategoryRootId.ToString
                    Else
                        Return CategoryId.ToString
                    End If
                Case "collectionid"
                    Return CollectionId.ToString

                Case "command"
                    Return Command

                Case "controltoload"
                    Return ControlToLoad
                Case "entryid"
                    Return EntryId.ToString
                Case "invalidrequest"
                    Return FormatBoolean(InvalidRequest, strFormat)

                Case "isingodmode"
                    Return FormatBoolean(IsInGodMode, strFormat)

                Case "isdocadmin"
                    Return FormatBoolean(IsDocAdmin, strFormat)

                Case "isowner"
                    Return FormatBoolean(IsOwner, strFormat)

                Case "rootid"
                    Return RootId.ToString

                Case "subscribed"
                    Return FormatBoolean(Subscribed, strFormat)

                Case "thisistheroot"
                    Return FormatBoolean(ThisIsTheRoot, strFormat)

                Case "viewtype"
                    Return ViewType.ToString

                Case "authenticated"
                    ' DotNetNuke uses -1 as the UserID of an anonymous visitor.
                    Return FormatBoolean(_user.UserID <> -1, strFormat)
                Case Else
                    If strPropertyName.Contains("=") Then
                        ' a boolean indicator 
                        Dim strQParameter As String = Left(strPropertyName, strPropertyName.IndexOf("="))
                        ' IndexOf is zero-based and Mid is one-based, hence +2 to skip the "=".
                        ' For "view=list", IndexOf gives 4, the name is "view" and the value
                        ' "list". An empty value, as in "view=", is true when the parameter is
                        ' absent.
                        Dim strQValue As String = Mid(strPropertyName, strPropertyName.IndexOf("=") + 2)
                        If _parameters(strQParameter) Is Nothing Then
                            If String.IsNullOrEmpty(strQValue) Then
                                Return FormatBoolean(True, strFormat)
                            End If
                            Return FormatBoolean(False, strFormat)
                        Else
                            Return FormatBoolean(_parameters(strQParameter) = strQValue, strFormat)
                        End If

                    ElseIf _parameters(strPropertyName) IsNot Nothing Then
                        ' Any other token that names a request parameter returns its HTML-encoded value.
                        Return HttpUtility.HtmlEncode(_parameters(strPropertyName))

                    ElseIf strPropertyName.StartsWith("!") Then
                        ' reversed boolean indicator 
                        Return FormatBoolean(_parameters(Mid(strPropertyName, 2)) Is Nothing, strFormat)
                    Else
                        ' Unknown tokens render as an empty string; PropertyNotFound is never set.
                        Return DotNetNuke.Common.Utilities.Null.NullString
                    End If
            End Select

        End Function

#End Region


    End Class

End Namespace
