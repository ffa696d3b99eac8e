' Turns template tokens written as command_property into the URL, visibility flag, label or
' tooltip for each toolbar action on a document entry, so a DNN token-replace template can render
' its buttons. The constructor builds a base URL for the module's page, adds any extra parameters
' and a trailing separator, and loads the portal clipboard. GetProperty then splits each token
' name at its first underscore and answers from the current Query. Visibility combines the view
' type, whether the entry is the root, its lock, delete, approval and subscription state, the
' accessing user's ID and the entry's permission checks, and doc admins pass most of those
' permission checks. Action URLs are the base URL plus a command and entry ID, and stay empty when
' no entry was requested.
Imports Welnovel.DNN.Modules.DMX.Framework

Imports Welnovel.DNN.Modules.DMX.Common.Globals
Imports Welnovel.DNN.Modules.DMX.Common


Imports DotNetNuke.Common
Imports DotNetNuke.Common.Globals
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Entities.Users
Imports DotNetNuke.Entities.Modules
Imports DotNetNuke.Services.Localization
Imports DotNetNuke.Services.Tokens
Imports DotNetNuke.Entities.Content

Namespace Services.Templating

''' <summary>
''' Apart from BaseUrl, nothing changes after construction. GetProperty only reads the stored
''' module, query and clipboard, so one instance can answer every token of a rendering in any order.
''' </summary>
Public Class ButtonList
    Implements IPropertyAccess

#Region "Private Members"

    Private _module As ModuleInfo
    ''' <summary>
    ''' Every entry-dependent answer comes from here: EntryId, RequestedEntry, RootId,
    ''' ThisIsTheRoot, ViewType, IsDocAdmin and Subscribed. GetProperty dereferences it without a
    ''' check, so it must be set.
    ''' </summary>
    Private _query As Query = Nothing
    ''' <summary>
    ''' After the constructor runs, this ends with "?" or "&amp;". GetProperty depends on that and
    ''' appends "Command=..." or "cmd=..." with no separator of its own.
    ''' </summary>
    Private _baseUrl As String = ""
    Private _collectionId As Integer = -1
    ''' <summary>
    ''' Fetched once, for the module's portal, in the constructor. Only the paste visibility rule
    ''' reads it, through IsEmpty.
    ''' </summary>
    Private _clipboard As ClipBoard


#End Region
    ''' <summary>
    ''' Setting this replaces the constructor's value exactly as given. A new value needs its own
    ''' trailing "?" or "&amp;", because GetProperty concatenates parameters straight onto it;
    ''' setting "/docs?" yields "/docs?cmd=lock&amp;EntryId=9" for a lock on entry 9.
    ''' </summary>
    Public Property BaseUrl() As String
        Get
            Return _baseUrl
        End Get
        Set(ByVal value As String)
            _baseUrl = value
        End Set
    End Property

#Region "Constructors"

    ''' <summary>
    ''' urlParameters are ready-made name=value pairs that are carried on every action URL. They are
    ''' appended unencoded, each followed by "&amp;".
    ''' </summary>
    Public Sub New(moduleConfiguration As ModuleInfo, query As Query, ParamArray urlParameters() As String)
        _module = moduleConfiguration
        _query = query
        _baseUrl = NavigateURL(_module.TabID)
        ' Picks the separator from whether NavigateURL already carries a query string. A friendly
        ' URL "/Docs" becomes "/Docs?", while "/Default.aspx?TabId=5" becomes
        ' "/Default.aspx?TabId=5&".
        _baseUrl += CStr(IIf(_baseUrl.Contains("?"), "&", "?"))
        ' With parameters "a=1" and "b=2", "/Docs?" becomes "/Docs?a=1&b=2&". The trailing "&"
        ' keeps the invariant that the commands appended later need no separator.
        For Each param As String In urlParameters
            _baseUrl += param & "&"
        Next
        _clipboard = ClipBoard.GetClipBoard(_module.PortalID)
    End Sub
#End Region

#Region "IPropertyAccess Members"

    ''' <summary>
    ''' Reports to the DNN token engine that this object's values may be cached fully.
    ''' </summary>
    Public ReadOnly Property Cacheability() As CacheLevel Implements IPropertyAccess.Cacheability
        Get
            Return CacheLevel.fullyCacheable
        End Get
    End Property


    ''' <summary>
    ''' Called by the token engine once per token, with the part after the object prefix, for
    ''' example "edit_visible". It returns a URL, a boolean rendered through FormatBoolean with
    ''' strFormat, or a localized string. Unknown commands or properties yield an empty string.
    ''' </summary>
    Public Function GetProperty(strPropertyName As String, strFormat As String, formatProvider As System.Globalization.CultureInfo, AccessingUser As UserInfo, AccessLevel As Scope, ByRef PropertyNotFound As Boolean) As String Implements IPropertyAccess.GetProperty
        Dim OutputFormat As String = String.Empty
        If strFormat = String.Empty Then
            OutputFormat = ""
        End If

        ' Starts empty so that any property name not matched below, and any url case whose guard
        ' fails, returns an empty string.
        Dim returnValue As String = String.Empty
        ' Splits at the first underscore. IndexOf is zero-based and Mid is one-based, so for
        ' "new_url" the index is 3, Left takes "new" and Mid(…, 5) takes "url". A name without an
        ' underscore gives an index of -1, and Left then raises an ArgumentException.
        Dim CommandName As String = Left(strPropertyName, strPropertyName.IndexOf("_"))
        Dim PropertyName As String = Mid(strPropertyName, strPropertyName.IndexOf("_") + 2)
        ' Only the command part is lowercased, so "New_url" matches but "new_URL" does not. Each
        ' command answers the same four property names: url, visible, text and tooltip.
        Select Case CommandName.ToLower
            Case "new"
                Select Case PropertyName
                    Case "url"
                        ' With no requested entry, a new item goes under the root. With RootId 3
                        ' and no entry, the URL ends in "Command=Core_Edit&CollectionId=3".
                        ' Otherwise the current entry, for example 42, becomes the target
                        ' collection.
                        If _query.EntryId = -1 Or _query.RequestedEntry Is Nothing Then
                            returnValue = _baseUrl & "Command=Core_Edit&CollectionId=" & _query.RootId.ToString
                        Else
                            returnValue = _baseUrl & "Command=Core_Edit&CollectionId=" & _query.EntryId
                        End If
                    Case "visible"
                        ' Category views never show creation buttons. The same check recurs in
                        ' almost every visible case below.
                        If _query.ViewType = ViewType.CategoryView Then
                            returnValue = FormatBoolean(False, strFormat)
                            Exit Select
                        End If
                        ' At a root with no entry, creating is limited to
                        ' doc admins.
                        If _query.RequestedEntry Is Nothing Then
                            returnValue = FormatBoolean(_query.IsDocAdmin, strFormat)
                            Exit Select
                        End If

                        ' Needs both a collection-type entry and either add permission or
                        ' doc-admin rights. And and Or evaluate every operand here, so CanAdd runs
                        ' even for non-collections.
                        returnValue = FormatBoolean((_query.RequestedEntry.EntryType.StartsWith("Collection") And (_query.RequestedEntry.CanAdd(AccessingUser.UserID) Or _query.IsDocAdmin)), strFormat)

                    Case "text"
                        ' Labels and tooltips come from the module's shared Menu resource file.
                        ' Each command uses a .Text and a .ToolTip key, resolved for the current
                        ' culture by DNN localization.
                        returnValue = DotNetNuke.Services.Localization.Localization.GetString("New.Text", "DesktopModules/Welnovel/DMX/App_LocalResources/Menu")
                    Case "tooltip"
                        returnValue = DotNetNuke.Services.Localization.Localization.GetString("New.ToolTip", "DesktopModules/Welnovel/DMX/App_LocalResources/Menu")
                End Select

            Case "newversion"
                Select Case PropertyName
                    Case "url"
                        ' The empty Then branch leaves the URL empty when there is no entry to act
                        ' on. The same guard recurs in every later url case.
                        If _query.EntryId = -1 Or _query.RequestedEntry Is Nothing Then
                        Else
                            ' Reuses the edit command and adds NewVersion=True, so the edit screen
                            ' works on the same EntryId in new-version mode.
                            returnValue = _baseUrl & "Command=Core_Edit" & "&NewVersion=True" & "&EntryId=" & _query.EntryId
                        End If
                    Case "visible"
                        ' A new version applies only to a real, non-root file-type entry outside
                        ' category view. Collections are rejected next.
                        If _query.ThisIsTheRoot Or _query.RequestedEntry Is Nothing Or _query.ViewType = ViewType.CategoryView Then
                            returnValue = FormatBoolean(False, strFormat)
                            Exit Select
                        End If
                        If _query.RequestedEntry.EntryType.StartsWith("Collection") Then
                            returnValue = FormatBoolean(False, strFormat)
                            Exit Select
                        End If
                        ' A locked entry offers a new version only to the user holding the lock or
                        ' a doc admin, whatever CanEdit says. An unlocked one falls through to
                        ' CanEdit.
                        If _query.RequestedEntry.IsLocked Then
                            returnValue = FormatBoolean((_query.RequestedEntry.LockedBy = AccessingUser.UserID Or _query.IsDocAdmin), strFormat)
                            Exit Select
                        End If
                        returnValue = FormatBoolean(_query.RequestedEntry.CanEdit(AccessingUser.UserID) Or _query.IsDocAdmin, strFormat)
                    Case "text"
                        returnValue = DotNetNuke.Services.Localization.Localization.GetString("NewVersion.Text", "DesktopModules/Welnovel/DMX/App_LocalResources/Menu")
                    Case "tooltip"
                        returnValue = DotNetNuke.Services.Localization.Localization.GetString("NewVersion.ToolTip", "DesktopModules/Welnovel/DMX/App_LocalResources/Menu")
                End Select
            Case "edit"
                Select Case PropertyName
                    Case "url"
                        If _query.EntryId = -1 Or _query.RequestedEntry Is Nothing Then
                        Else
                            returnValue = _baseUrl & "Command=Core_Edit" & "&EntryId=" & _query.EntryId
                        End If
                    Case "visible"
                        ' Unlike newversion, edit keeps collections eligible, so collection
                        ' attributes can be edited too.
                        If _query.ThisIsTheRoot Or _query.RequestedEntry Is Nothing Or _query.ViewType = ViewType.CategoryView Then
                            returnValue = FormatBoolean(False, strFormat)
                            Exit Select
                        End If

                        ' Lock rule: if the entry is unlocked, edit permission or doc-admin rights
                        ' decide. If it is locked, only the lock holder or a doc admin sees it;
                        ' for an entry locked by user 5, user 5 sees it and non-admin user 6 does
                        ' not.
                        If Not _query.RequestedEntry.IsLocked Then
                            returnValue = FormatBoolean(_query.RequestedEntry.CanEdit(AccessingUser.UserID) Or _query.IsDocAdmin, strFormat)
                            Exit Select
                        End If
                        returnValue = FormatBoolean(_query.RequestedEntry.LockedBy = AccessingUser.UserID Or _query.IsDocAdmin, strFormat)
                    Case "text"
                        returnValue = DotNetNuke.Services.Localization.Localization.GetString("EditAttributes.Text", "DesktopModules/Welnovel/DMX/App_LocalResources/Menu")
                    Case "tooltip"
                        returnValue = DotNetNuke.Services.Localization.Localization.GetString("EditAttributes.ToolTip", "DesktopModules/Welnovel/DMX/App_LocalResources/Menu")
                End Select
            Case "download"
                Select Case PropertyName
                    Case "url"
                        If _query.EntryId = -1 Or _query.RequestedEntry Is Nothing Then
                        Else
                            ' Collections download zipped, through Zipped=true on the same
                            ' Core_Download command. Other entries download directly.
                            If _query.RequestedEntry.IsCollection Then
                                returnValue = _baseUrl & "Command=Core_Download" & "&Zipped=true" & "&EntryId=" & _query.EntryId
                            Else
                                returnValue = _baseUrl & "Command=Core_Download" & "&EntryId=" & _query.EntryId
                            End If

                        End If
                    Case "visible"
                        If _query.ThisIsTheRoot Or _query.RequestedEntry Is Nothing Or _query.ViewType = ViewType.CategoryView Then
                            returnValue = FormatBoolean(False, strFormat)
                            Exit Select
                        End If
                        ' The button shows only for entry types starting with "File", and then
                        ' only with view permission or doc-admin rights.
                        If Not _query.RequestedEntry.EntryType.StartsWith("File") Then
                            returnValue = FormatBoolean(False, strFormat)
                            Exit Select
                        End If
                        returnValue = FormatBoolean(_query.RequestedEntry.CanView(AccessingUser.UserID) Or _query.IsDocAdmin, strFormat)
                    Case "text"
                        ' The IsNot Nothing check comes first with AndAlso because text and
                        ' tooltip have no guard of their own and may be asked for when no entry
                        ' was requested.
                        If _query.RequestedEntry IsNot Nothing AndAlso _query.RequestedEntry.IsCollection Then
                            returnValue = DotNetNuke.Services.Localization.Localization.GetString("DownloadSelection.Text", "DesktopModules/Welnovel/DMX/App_LocalResources/Menu")
                        Else
                            returnValue = DotNetNuke.Services.Localization.Localization.GetString("Download.Text", "DesktopModules/Welnovel/DMX/App_LocalResources/Menu")
                        End If
                    Case "tooltip"
                        If _query.RequestedEntry IsNot Nothing AndAlso _query.RequestedEntry.IsCollection Then
                            returnValue = DotNetNuke.Services.Localization.Localization.GetString("DownloadSelection.ToolTip", "DesktopModules/Welnovel/DMX/App_LocalResources/Menu")
                        Else
                            returnValue = DotNetNuke.Services.Localization.Localization.GetString("Download.ToolTip", "DesktopModules/Welnovel/DMX/App_LocalResources/Menu")
                        End If

                End Select
            ' Same URL and visibility rules as the unzipped download path, but it always uses the
            ' DownloadSelection labels.
            Case "downloadselection"
                Select Case PropertyName
                    Case "url"
                        If _query.EntryId = -1 Or _query.RequestedEntry Is Nothing Then
                        Else
                            returnValue = _baseUrl & "Command=Core_Download" & "&EntryId=" & _query.EntryId
                        End If
                    Case "visible"
                        If _query.ThisIsTheRoot Or _query.RequestedEntry Is Nothing Or _query.ViewType = ViewType.CategoryView Then
                            returnValue = FormatBoolean(False, strFormat)
                            Exit Select
                        End If
                        If Not _query.RequestedEntry.EntryType.StartsWith("File") Then
                            returnValue = FormatBoolean(False, strFormat)
                            Exit Select
                        End If
                        returnValue = FormatBoolean(_query.RequestedEntry.CanView(AccessingUser.UserID) Or _query.IsDocAdmin, strFormat)
                    Case "text"

                        returnValue = DotNetNuke.Services.Localization.Localization.GetString("DownloadSelection.Text", "DesktopModules/Welnovel/DMX/App_LocalResources/Menu")
                    Case "tooltip"
                        returnValue = DotNetNuke.Services.Localization.Localization.GetString("DownloadSelection.ToolTip", "DesktopModules/Welnovel/DMX/App_LocalResources/Menu")
                End Select

            Case "mailme"
                Select Case PropertyName
                    Case "url"
                        If _query.EntryId = -1 Or _query.RequestedEntry Is Nothing Then
                        Else
                            ' Uses the short "cmd=" form rather than "Command=Core_…". The handler
                            ' reading the request decides which form applies.
                            returnValue = _baseUrl & "cmd=mailme" & "&EntryId=" & _query.EntryId
                        End If
                    Case "visible"
                        If _query.ThisIsTheRoot Or _query.RequestedEntry Is Nothing Or _query.ViewType = ViewType.CategoryView Then
                            returnValue = FormatBoolean(False, strFormat)
                            Exit Select
                        End If
                        ' A negative user ID, which DNN uses for anonymous visitors, hides the
                        ' button before any permission check. Lock, unlock, delete, undelete,
                        ' subscribe, unsubscribe and approve apply the same rule.
                        If AccessingUser.UserID < 0 Then
                            returnValue = FormatBoolean(False, strFormat)
                            Exit Select
                        End If
                        If Not _query.RequestedEntry.EntryType.StartsWith("File") Then
                            returnValue = FormatBoolean(False, strFormat)
                            Exit Select
                        End If
                        returnValue = FormatBoolean(_query.RequestedEntry.CanView(AccessingUser.UserID) Or _query.IsDocAdmin, strFormat)
                    Case "text"

                        returnValue = DotNetNuke.Services.Localization.Localization.GetString("MailMe.Text", "DesktopModules/Welnovel/DMX/App_LocalResources/Menu")
                    Case "tooltip"

                        returnValue = DotNetNuke.Services.Localization.Localization.GetString("MailMe.ToolTip", "DesktopModules/Welnovel/DMX/App_LocalResources/Menu")
                End Select
            Case "cut"
                Select Case PropertyName
                    Case "url"
                        If _query.EntryId = -1 Or _query.RequestedEntry Is Nothing Then
                        Else
                            returnValue = _baseUrl & "cmd=cuttocb" & "&EntryId=" & _query.EntryId
                        End If
                    Case "visible"
                        If _query.ThisIsTheRoot Or _query.RequestedEntry Is Nothing Or _query.ViewType = ViewType.CategoryView Then
                            returnValue = FormatBoolean(False, strFormat)
                            Exit Select
                        End If

                        ' Cutting needs edit permission or doc-admin rights. Lock state is not
                        ' considered here.
                        returnValue = FormatBoolean(_query.RequestedEntry.CanEdit(AccessingUser.UserID) Or _query.IsDocAdmin, strFormat)
                    Case "text"
                        returnValue = DotNetNuke.Services.Localization.Localization.GetString("CutX.Text", "DesktopModules/Welnovel/DMX/App_LocalResources/Menu")
                    Case "tooltip"
                        returnValue = DotNetNuke.Services.Localization.Localization.GetString("CutX.ToolTip", "DesktopModules/Welnovel/DMX/App_LocalResources/Menu")
                End Select
            Case "copy"

                Select Case PropertyName
                    Case "url"
                        If _query.EntryId = -1 Or _query.RequestedEntry Is Nothing Then
                        Else
                            returnValue = _baseUrl & "cmd=copytocb" & "&EntryId=" & _query.EntryId
                        End If
                    Case "visible"
                        If _query.ThisIsTheRoot Or _query.RequestedEntry Is Nothing Or _query.ViewType = ViewType.CategoryView Then
                            returnValue = FormatBoolean(False, strFormat)
                            Exit Select
                        End If
                        ' Copy carries no permission or lock check. Any non-root requested entry
                        ' outside category view shows it.
                        returnValue = FormatBoolean(True, strFormat)
                    Case "text"
                        returnValue = DotNetNuke.Services.Localization.Localization.GetString("CopyX.Text", "DesktopModules/Welnovel/DMX/App_LocalResources/Menu")
                    Case "tooltip"
                        returnValue = DotNetNuke.Services.Localization.Localization.GetString("CopyX.ToolTip", "DesktopModules/Welnovel/DMX/App_LocalResources/Menu")
                End Select
            Case "paste"
                Select Case PropertyName
                    Case "url"
                        If _query.EntryId = -1 Or _query.RequestedEntry Is Nothing Then
                        Else
                            returnValue = _baseUrl & "cmd=paste" & "&EntryId=" & _query.EntryId
                        End If
                    Case "visible"
                        ' An empty clipboard hides paste first, so the entry rules below only run
                        ' when there is something to paste.
                        If _clipboard.IsEmpty Or _query.ViewType = ViewType.CategoryView Then
                            returnValue = FormatBoolean(False, strFormat)
                            Exit Select
                        End If
                        If (_query.ThisIsTheRoot And _query.RootId = 0) OrElse _query.RequestedEntry Is Nothing Then
                            returnValue = FormatBoolean(False, strFormat)
                            Exit Select
                        End If
                        ' The target must be a collection the user may add to, or the user must be
                        ' a doc admin, mirroring the "new" rule.
                        returnValue = FormatBoolean(_query.RequestedEntry.EntryType.StartsWith("Collection") And (_query.RequestedEntry.CanAdd(AccessingUser.UserID) Or _query.IsDocAdmin), strFormat)
                    Case "text"
                        returnValue = DotNetNuke.Services.Localization.Localization.GetString("Paste1.Text", "DesktopModules/Welnovel/DMX/App_LocalResources/Menu")
                    Case "tooltip"
                        returnValue = DotNetNuke.Services.Localization.Localization.GetString("Paste1.ToolTip", "DesktopModules/Welnovel/DMX/App_LocalResources/Menu")
                End Select
            ' These old tokens still resolve, so existing templates render. They return the
            ' literal "deprecated" and a false visibility, which keeps the buttons hidden.
            Case "addtoclipboard", "clearclipboard", "moveclipboard", "copyclipboard"
                Select Case PropertyName
                    Case "url"
                        returnValue = "deprecated"
                    Case "visible"
                        returnValue = FormatBoolean(False, strFormat)
                    Case "text"
                        returnValue = "deprecated"
                    Case "tooltip"
                        returnValue = "deprecated"
                End Select
            Case "import"
                Select Case PropertyName
                    Case "url"
                        If _query.EntryId = -1 Or _query.RequestedEntry Is Nothing Then
                        Else
                            ' Goes to the Import control of this module through ctl and mid,
                            ' passing the current entry as the target collection.
                            returnValue = _baseUrl & "ctl=Import&mid=" & _module.ModuleID.ToString & "&CollectionId=" & _query.EntryId
                        End If
                    Case "visible"
                        ' And binds tighter than Or, so this reads as (root And RootId = 0) Or
                        ' category view. Unlike other commands, a missing entry is not rejected
                        ' here.
                        If _query.ThisIsTheRoot And _query.RootId = 0 Or _query.ViewType = ViewType.CategoryView Then
                            returnValue = FormatBoolean(False, strFormat)
                            Exit Select
                        End If

                        ' Only a requested entry that is not a collection is excluded. With no
                        ' entry, the result rests on doc-admin rights alone, while the url case
                        ' above stays empty.
                        If Not _query.RequestedEntry Is Nothing AndAlso Not _query.RequestedEntry.IsCollection Then
                            returnValue = FormatBoolean(False, strFormat)
                            Exit Select
                        End If
                        returnValue = FormatBoolean(_query.IsDocAdmin, strFormat)
                    Case "text"
                        returnValue = DotNetNuke.Services.Localization.Localization.GetString("Import1.Text", "DesktopModules/Welnovel/DMX/App_LocalResources/Menu")
                    Case "tooltip"
                        returnValue = DotNetNuke.Services.Localization.Localization.GetString("Import1.ToolTip", "DesktopModules/Welnovel/DMX/App_LocalResources/Menu")
                End Select
            Case "lock"
                Select Case PropertyName
                    Case "url"
                        If _query.EntryId = -1 Or _query.RequestedEntry Is Nothing Then
                        Else
                            returnValue = _baseUrl & "cmd=lock" & "&EntryId=" & _query.EntryId
                        End If
                    Case "visible"
                        If _query.ThisIsTheRoot Or _query.RequestedEntry Is Nothing Or _query.ViewType = ViewType.CategoryView Then
                            returnValue = FormatBoolean(False, strFormat)
                            Exit Select
                        End If
                        If _query.RequestedEntry.IsCollection Then
                            returnValue = FormatBoolean(False, strFormat)
                            Exit Select
                        End If
                        If AccessingUser.UserID < 0 Then
                            returnValue = FormatBoolean(False, strFormat)
                            Exit Select
                        End If
                        ' Lock is offered only for unlocked, non-collection entries to users with
                        ' edit permission or doc-admin rights. Unlock below is its exact
                        ' complement on IsLocked.
                        returnValue = FormatBoolean((_query.RequestedEntry.CanEdit(AccessingUser.UserID) Or _query.IsDocAdmin) And Not _query.RequestedEntry.IsLocked, strFormat)
                    Case "text"
                        returnValue = DotNetNuke.Services.Localization.Localization.GetString("LockX.Text", "DesktopModules/Welnovel/DMX/App_LocalResources/Menu")
                    Case "tooltip"
                        returnValue = DotNetNuke.Services.Localization.Localization.GetString("LockX.ToolTip", "DesktopModules/Welnovel/DMX/App_LocalResources/Menu")
                End Select
            Case "unlock"
                Select Case PropertyName
                    Case "url"
                        If _query.EntryId = -1 Or _query.RequestedEntry Is Nothing Then
                        Else
                            returnValue = _baseUrl & "cmd=unlock" & "&EntryId=" & _query.EntryId.ToString
                        End If
                    Case "visible"
                        If _query.ThisIsTheRoot Or _query.RequestedEntry Is Nothing Or _query.ViewType = ViewType.CategoryView Then
                            returnValue = FormatBoolean(False, strFormat)
                            Exit Select
                        End If
                        If _query.RequestedEntry.IsCollection Then
                            returnValue = FormatBoolean(False, strFormat)
                            Exit Select
                        End If
                        If AccessingUser.UserID < 0 Then
                            returnValue = FormatBoolean(False, strFormat)
                            Exit Select
                        End If

                        ' Only the lock holder or a doc admin may unlock, and only while the entry
                        ' is locked. For an entry locked by user 5, user 5 and doc admins see it,
                        ' and any other user does not.
                        returnValue = FormatBoolean((_query.RequestedEntry.LockedBy = AccessingUser.UserID Or _query.IsDocAdmin) And _query.RequestedEntry.IsLocked, strFormat)
                    Case "text"
                        returnValue = DotNetNuke.Services.Localization.Localization.GetString("UnlockX.Text", "DesktopModules/Welnovel/DMX/App_LocalResources/Menu")
                    Case "tooltip"
                        returnValue = DotNetNuke.Services.Localization.Localization.GetString("UnlockX.ToolTip", "DesktopModules/Welnovel/DMX/App_LocalResources/Menu")
                End Select
            Case "delete"
                Select Case PropertyName
                    Case "url"
                        If _query.EntryId = -1 Or _query.RequestedEntry Is Nothing Then
                        Else
                            ' EntryId carries the parent collection and sel carries the entry
                            ' itself. Entry 42 in collection 7 gives
                            ' "cmd=delete&EntryId=7&sel=42". Hard delete and approve use the same
                            ' shape.
                            returnValue = _baseUrl & "cmd=delete&EntryId=" & _query.RequestedEntry.CollectionId.ToString & "&sel=" & _query.EntryId.ToString

                        End If
                    Case "visible"
                        If _query.ThisIsTheRoot Or _query.RequestedEntry Is Nothing Or _query.ViewType = ViewType.CategoryView Then
                            returnValue = FormatBoolean(False, strFormat)
                            Exit Select
                        End If
                        If AccessingUser.UserID < 0 Then
                            returnValue = FormatBoolean(False, strFormat)
                            Exit Select
                        End If
                        ' Soft delete needs edit permission or doc-admin rights, and the entry
                        ' must be neither locked nor already deleted. Undelete below is shown only
                        ' on the Deleted side.
                        returnValue = FormatBoolean((_query.RequestedEntry.CanEdit(AccessingUser.UserID) Or _query.IsDocAdmin) And Not _query.RequestedEntry.IsLocked And Not _query.RequestedEntry.Deleted, strFormat)
                    Case "text"
                        returnValue = DotNetNuke.Services.Localization.Localization.GetString("DeleteX.Text", "DesktopModules/Welnovel/DMX/App_LocalResources/Menu")
                    Case "tooltip"
                        returnValue = DotNetNuke.Services.Localization.Localization.GetString("DeleteX.ToolTip", "DesktopModules/Welnovel/DMX/App_LocalResources/Menu")
                End Select
            Case "undelete"
                Select Case PropertyName
                    Case "url"
                        If _query.EntryId = -1 Or _query.RequestedEntry Is Nothing Then
                        Else
                            returnValue = _baseUrl & "cmd=recover&EntryId=" & _query.EntryId.ToString

                        End If
                    Case "visible"
                        If _query.ThisIsTheRoot Or _query.RequestedEntry Is Nothing Or _query.ViewType = ViewType.CategoryView Then
                            returnValue = FormatBoolean(False, strFormat)
                            Exit Select
                        End If
                        If AccessingUser.UserID < 0 Then
                            returnValue = FormatBoolean(False, strFormat)
                            Exit Select
                        End If
                        ' Shown only for entries already marked Deleted, to users who could edit
                        ' them. Lock state is not checked, unlike delete.
                        returnValue = FormatBoolean((_query.RequestedEntry.CanEdit(AccessingUser.UserID) Or _query.IsDocAdmin) And _query.RequestedEntry.Deleted, strFormat)
                    Case "text"
                        returnValue = DotNetNuke.Services.Localization.Localization.GetString("UnDeleteX.Text", "DesktopModules/Welnovel/DMX/App_LocalResources/Menu")
                    Case "tooltip"
                        returnValue = DotNetNuke.Services.Localization.Localization.GetString("UnDeleteX.ToolTip", "DesktopModules/Welnovel/DMX/App_LocalResources/Menu")
                End Select
            Case "harddelete"
                Select Case PropertyName
                    Case "url"
                        If _query.EntryId = -1 Or _query.RequestedEntry Is Nothing Then
                        Else
                            ' Same EntryId/sel shape as delete, with the parent collection first
                            ' and the entry in sel.
                            returnValue = _baseUrl & "cmd=harddelete&EntryId=" & _query.RequestedEntry.CollectionId.ToString & "&sel=" & _query.EntryId.ToString
                        End If
                    Case "visible"
                        If _query.ThisIsTheRoot Or _query.RequestedEntry Is Nothing Or _query.ViewType = ViewType.CategoryView Then
                            returnValue = FormatBoolean(False, strFormat)
                            Exit Select
                        End If
                        ' Hard delete depends on doc-admin rights alone. It ignores lock, delete
                        ' state, the anonymous-user check and entry permissions.
                        returnValue = FormatBoolean(_query.IsDocAdmin, strFormat)

                    Case "text"
                        returnValue = DotNetNuke.Services.Localization.Localization.GetString("HardDeleteX.Text", "DesktopModules/Welnovel/DMX/App_LocalResources/Menu")
                    Case "tooltip"
                        returnValue = DotNetNuke.Services.Localization.Localization.GetString("HardDeleteX.ToolTip", "DesktopModules/Welnovel/DMX/App_LocalResources/Menu")
                End Select
            Case "subscribe"
                Select Case PropertyName
                    Case "url"
                        If _query.EntryId = -1 Or _query.RequestedEntry Is Nothing Then
                        Else
                            returnValue = _baseUrl & "cmd=subscribe" & "&EntryId=" & _query.EntryId
                        End If
                    Case "visible"
                        If _query.ThisIsTheRoot Or _query.RequestedEntry Is Nothing Or _query.ViewType = ViewType.CategoryView Then
                            returnValue = FormatBoolean(False, strFormat)
                            Exit Select
                        End If
                        If AccessingUser.UserID < 0 Then
                            returnValue = FormatBoolean(False, strFormat)
                            Exit Select
                        End If
                        ' Subscribe and unsubscribe split on _query.Subscribed, so at most one of
                        ' the two shows for a given entry.
                        returnValue = FormatBoolean((_query.RequestedEntry.CanView(AccessingUser.UserID) Or _query.IsDocAdmin) And Not _query.Subscribed, strFormat)
                    Case "text"
                        returnValue = DotNetNuke.Services.Localization.Localization.GetString("SubscribeX.Text", "DesktopModules/Welnovel/DMX/App_LocalResources/Menu")
                    Case "tooltip"
                        returnValue = DotNetNuke.Services.Localization.Localization.GetString("SubscribeX.ToolTip", "DesktopModules/Welnovel/DMX/App_LocalResources/Menu")
                End Select
            Case "unsubscribe"
                Select Case PropertyName
                    Case "url"
                        If _query.EntryId = -1 Or _query.RequestedEntry Is Nothing Then
                        Else
                            returnValue = _baseUrl & "cmd=unsubscribe" & "&EntryId=" & _query.EntryId
                        End If
                    Case "visible"
                        If _query.ThisIsTheRoot Or _query.RequestedEntry Is Nothing Or _query.ViewType = ViewType.CategoryView Then
                            returnValue = FormatBoolean(False, strFormat)
                            Exit Select
                        End If
                        If AccessingUser.UserID < 0 Then
                            returnValue = FormatBoolean(False, strFormat)
                            Exit Select
                        End If
                        returnValue = FormatBoolean((_query.RequestedEntry.CanView(AccessingUser.UserID) Or _query.IsDocAdmin) And _query.Subscribed, strFormat)
                    Case "text"
                        returnValue = DotNetNuke.Services.Localization.Localization.GetString("UnSubscribeX.Text", "DesktopModules/Welnovel/DMX/App_LocalResources/Menu")
                    Case "tooltip"
                        returnValue = DotNetNuke.Services.Localization.Localization.GetString("UnSubscribeX.ToolTip", "DesktopModules/Welnovel/DMX/App_LocalResources/Menu")
                End Select
            Case "approve"
                Select Case PropertyName
                    Case "url"
                        If _query.EntryId = -1 Or _query.RequestedEntry Is Nothing Then
                        Else

                            ' The same EntryId/sel shape as delete: the parent collection, then
                            ' the entry to approve.
                            returnValue = _baseUrl & "cmd=approve&EntryId=" & _query.RequestedEntry.CollectionId.ToString & "&sel=" & _query.EntryId.ToString
                        End If
                    Case "visible"
                        If _query.ThisIsTheRoot Or _query.RequestedEntry Is Nothing Or _query.ViewType = ViewType.CategoryView Then
                            returnValue = FormatBoolean(False, strFormat)
                            Exit Select
                        End If
                        ' Already approved entries hide the button before user and permission
                        ' checks run.
                        If _query.RequestedEntry.IsApproved Then
                            returnValue = FormatBoolean(False, strFormat)
                            Exit Select
                        End If
                        If AccessingUser.UserID < 0 Then
                            returnValue = FormatBoolean(False, strFormat)
                            Exit Select
                        End If
                        ' Approval needs CanApprove or doc-admin rights, and the entry must be
                        ' neither locked nor deleted.
                        returnValue = FormatBoolean((_query.RequestedEntry.CanApprove(AccessingUser.UserID) Or _query.IsDocAdmin) And Not _query.RequestedEntry.IsLocked And Not _query.RequestedEntry.Deleted, strFormat)

                    Case "text"
                        returnValue = DotNetNuke.Services.Localization.Localization.GetString("ApproveX.Text", "DesktopModules/Welnovel/DMX/App_LocalResources/Menu")
                    Case "tooltip"
                        returnValue = DotNetNuke.Services.Localization.Localization.GetString("ApproveX.ToolTip", "DesktopModules/Welnovel/DMX/App_LocalResources/Menu")
                End Select
            Case Else

                ' Unknown command names resolve to DNN's null string, which is empty, so
                ' unrecognised tokens render as nothing.
                returnValue = Null.NullString
        End Select


        Return returnValue
    End Function
#End Region


End Class
End Namespace
