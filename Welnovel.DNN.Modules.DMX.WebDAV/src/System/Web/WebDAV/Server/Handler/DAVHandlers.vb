' Holds the handlers for LOCK, MKCOL, MOVE, OPTIONS, POST and PROPFIND. Engine.Run builds one of
' them per request and calls Go once. Go finds items through GetItemByPath, checks the Depth,
' Destination, Overwrite and Timeout headers, and asks the item or its parent folder to do the
' work. It then reports back either through SetStatus or through a multistatus body written
' between StartMultiStatusResponse and EndMultiStatusResponse. Rejections are thrown as
' DavException, which the engine turns into the status line. LOCK and PROPFIND parse XML bodies,
' with the prefix "d" bound to c_nsDav for their XPath queries.
#Region " Usings "

Imports System
Imports System.Collections.Generic
Imports System.Collections.Specialized
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Web.WebDAV.Server.Response
Imports System.Xml

#End Region

Namespace System.Web.WebDAV.Server.Handler

#Region " LockDAVHandler "

  ''' <summary>
  ''' Handles LOCK. A request with an empty body refreshes a lock the client already holds. A
  ''' request with a body creates a lock on an existing item, or a lock-null placeholder in an
  ''' existing folder.
  ''' </summary>
  Friend Class LockDAVHandler
    Inherits BaseDAVHandler

#Region " Constructors "

    Public Sub New(ByVal engine As Engine, ByVal request As Request, ByVal response As IResponse)
      MyBase.New(engine, request, response)
    End Sub

#End Region ' Constructors

#Region " BaseHandler Members "

    Public Overloads Overrides Sub Go()
      ' The lookup happens before the branch because both paths need it; item is Nothing when the
      ' path names nothing yet.
      Dim item As IHierarchyItem = GetItemByPath(RequestPath)

      Dim linfo As LockInfo
      Dim response As WebDAVResponse

      ' A zero Content-Length is treated as a refresh, so the item must already exist and
      ' implement ILock, otherwise the answer is 405.
      If m_request.ContentLength = 0 Then ' Refresh
        RequireExists(item)
        Dim lockItem As ILock = TryCast(item, ILock)
        ' The TryCast result is used only after this type check passes, so lockItem is never
        ' Nothing past this point.
        If TypeOf item IsNot ILock Then
          Throw New DavException(405, "Method Not Allowed")
        End If
        Dim tokens As StringCollection = m_request.ClientLockTokens
        ' A refresh needs at least one token from the client's lock tokens, otherwise the answer
        ' is 400. Only the first token is passed on.
        If tokens.Count = 0 Then
          Throw New DavException(400, "Bad Request")
        End If
        ' For a refresh, only the token and the timeout come from the request; scope, depth and
        ' owner are fixed values.
        linfo.Token = tokens(0)
        linfo.Timeout = GetTimeout()
        linfo.Shared = False
        linfo.Deep = False
        linfo.Owner = Nothing
        response = lockItem.RefreshLock(linfo)
      Else
        ' The body is parsed before the item branch, so a malformed body, a missing lockscope or a
        ' bad Depth gives 400 even when the parent folder does not exist.
        linfo = GetLockInfo()

        ' No item at the path: the lock goes to the parent folder as a lock-null entry named by
        ' the last path segment. The parent must exist and implement IFolderLock.
        If item Is Nothing Then ' LockNull
          Dim itemName As String = ""
          Dim parent As IFolder = GetParentAndName(RequestPath, itemName)
          RequireParentExists(parent)
          Dim lockParent As IFolderLock = TryCast(parent, IFolderLock)
          If TypeOf parent IsNot IFolderLock Then
            Throw New DavException(405, "Method Not Allowed")
          End If
          response = lockParent.CreateLockNull(itemName, linfo)
        Else
          Dim lockItem As ILock = TryCast(item, ILock)
          If TypeOf item IsNot ILock Then
            Throw New DavException(405, "Method Not Allowed")
          End If
          response = lockItem.Lock(linfo)
        End If

        ' Only newly created locks get the header; a refresh never reaches this line. A token abc
        ' is sent as <opaquelocktoken:abc>.
        If response.IsSuccess Then
          AddHeader("Lock-Token", "<opaquelocktoken:" & linfo.Token & ">")
        End If
      End If

      ' When the item answers with a multistatus, its per-item responses are written first,
      ' followed by one extra response for the request path.
      Dim mr As MultistatusResponse = TryCast(response, MultistatusResponse)
      If Not mr Is Nothing Then
        StartMultiStatusResponse()
        For Each ir As ItemResponse In mr.Responses
          AddStatusResponse(ir)
        Next
        ' The extra response gives the request path 424 Failed Dependency with an empty
        ' lockdiscovery property.
        m_msWriter.WriteStartElement("response", c_nsDav)
        ' children failed - Probably because lock-private fails and short-circuits children
        Dim href As String = m_request.Url.Scheme & "://" & m_request.Url.Host & _
            CStr(IIf(m_request.Url.Port = 80, "", ":" & m_request.Url.Port.ToString())) & RequestPath
        m_msWriter.WriteElementString("href", c_nsDav, href)
        m_msWriter.WriteStartElement("propstat", c_nsDav)
        m_msWriter.WriteElementString("status", c_nsDav, "HTTP/1.1 424 Failed Dependency")
        m_msWriter.WriteStartElement("prop", c_nsDav)
        m_msWriter.WriteElementString("lockdiscovery", c_nsDav, "")
        m_msWriter.WriteEndElement()
        m_msWriter.WriteEndElement()
        m_msWriter.WriteEndElement()
        EndMultiStatusResponse()
      Else
        ' With a single response, its code becomes the status. Only on success is a
        ' prop/lockdiscovery body written describing linfo.
        SetStatus(response.Code, response.Description)
        If response.IsSuccess Then
          ' Write response body
          m_response.ContentType = "text/xml"
          partners.Framework.Logger.FileLogger.WriteMessage(partners.Framework.Logger.LogLevel.Info, "Content-Type: text/xml")
          m_response.ContentEncoding = Encoding.UTF8
          ' The body goes straight to the engine's output stream, without a byte order mark.
          Dim writer As New XmlTextWriter(m_engine.FilterStreamOutput, New UTF8Encoding(False))
          writer.WriteStartDocument()
          writer.WriteStartElement("d", "prop", c_nsDav)
          writer.WriteStartElement("lockdiscovery", c_nsDav)
          WriteLockInfo(writer, linfo)
          writer.WriteEndElement()
          writer.WriteEndElement()
          writer.WriteEndDocument()
          writer.Flush()
        End If
      End If
    End Sub

#End Region ' BaseHandler Members

#Region " Private Members "

    ''' <summary>
    ''' Builds a LockInfo from the request body and headers: scope from the XML, depth from the
    ''' Depth header, timeout from GetTimeout, and owner from the XML.
    ''' </summary>
    Private Function GetLockInfo() As LockInfo
      Dim lockinfo As New LockInfo()

      ' Get information from body
      Dim reader As New StreamReader(m_engine.FilterStreamInput, m_request.ContentEncoding)
      Dim xdoc As New XmlDocument()
      ' With no resolver, the document loader does not fetch external DTDs or entities referenced
      ' by the body.
      xdoc.XmlResolver = Nothing
      Try
        ' Only an XmlException becomes 400; any other failure while reading falls through to the
        ' engine, which answers 500.
        xdoc.Load(reader)
      Catch ex As XmlException
        Throw New DavException(400, "Bad Request")
      End Try
      Dim mgr As New XmlNamespaceManager(xdoc.NameTable)
      mgr.AddNamespace("d", c_nsDav)

      Dim node As XmlNode

      ' Shared is checked first, so a body naming both scopes gets a shared lock. A body naming
      ' neither gets 400.
      node = xdoc.SelectSingleNode("/d:lockinfo/d:lockscope/d:shared", mgr)
      If Not node Is Nothing Then
        lockinfo.Shared = True
      Else
        node = xdoc.SelectSingleNode("/d:lockinfo/d:lockscope/d:exclusive", mgr)
        If (node Is Nothing) Then
          Throw New DavException(400, "Bad Request")
        End If
        lockinfo.Shared = False
      End If

      ' depth stuff
      If Depth = "0" Then
        lockinfo.Deep = False
      ElseIf Depth Is Nothing OrElse Depth.ToLower() = "infinity" Then
        lockinfo.Deep = True
      Else
        Throw New DavException(400, "Bad Request")
      End If
      lockinfo.Timeout = GetTimeout()

      ' New locks start without a token.
      lockinfo.Token = Nothing

      node = xdoc.SelectSingleNode("/d:lockinfo/d:owner", mgr)
      If (Not node Is Nothing) Then
        ' The owner is the element's text only, so any markup inside owner is flattened. A missing
        ' owner becomes an empty string.
        lockinfo.Owner = node.InnerText
      Else
        lockinfo.Owner = ""
      End If

      Return lockinfo
    End Function

    ''' <summary>
    ''' Returns the lock timeout in seconds. Without a Timeout header, the portal's LockDuration is
    ''' used, or 1200 seconds when reading it throws.
    ''' </summary>
    Private Function GetTimeout() As Long
      If m_request.Headers("Timeout") Is Nothing Then
        ' Return a default value
        Try
          Return CLng(Welnovel.DNN.Modules.DMX.Common.Settings.PortalSettings.GetPortalSettings(Welnovel.DNN.Modules.DMX.WebDAV.Commons.PortalId).LockDuration.TotalSeconds)
        Catch ex As Exception
          Return 20 * 60
        End Try
      End If
      ' The header is lowercased and trimmed so that the unit prefixes below match in any letter
      ' case.
      Dim str As String = m_request.Headers("Timeout").ToLower().Trim()
      If str.StartsWith("infinite") Then
        ' Infinite is capped at 86400 seconds.
        Return 24 * 60 * 60
      End If
      Dim comma As Integer = str.IndexOf(","c)
      ' Only the first of several comma-separated values is used. For example, "Second-600,
      ' Infinite" becomes "second-600", which gives 600.
      If comma >= 0 Then
        str = str.Substring(0, comma)
      End If
      Dim dur As Long
      ' Units are converted to seconds: "Minute-5" gives 300, "Hour-2" gives 7200, "Day-1" gives
      ' 86400. Text after the prefix that is not a number is answered with 400.
      Try
        ' An empty number such as "second-" throws FormatException and gives 400. A number too
        ' large for Long throws OverflowException, which is not caught here and reaches the engine
        ' as 500.
        If str.StartsWith("second-") Then
          dur = Convert.ToInt64(str.Substring(7))
        ElseIf str.StartsWith("minute-") Then
          dur = Convert.ToInt64(str.Substring(7)) * 60
        ElseIf str.StartsWith("hour-") Then
          dur = Convert.ToInt64(str.Substring(5)) * 60 * 60
        ElseIf str.StartsWith("day-") Then
          dur = Convert.ToInt64(str.Substring(4)) * 60 * 60 * 24
        Else
          Try
            ' An unknown unit falls back to the same default as a missing header.
            dur = CLng(Welnovel.DNN.Modules.DMX.Common.Settings.PortalSettings.GetPortalSettings(Welnovel.DNN.Modules.DMX.WebDAV.Commons.PortalId).LockDuration.TotalSeconds)
          Catch ex As Exception
            dur = 20 * 60
          End Try
        End If
      Catch fex As FormatException
        Throw New DavException(400, "Bad Request")
      End Try
      Return dur
    End Function

#End Region ' Private Members

  End Class

#End Region ' LockDAVHandler

#Region " MkcolDAVHandler "

  ''' <summary>
  ''' Handles MKCOL, which creates a folder at the request path. Any request body is rejected.
  ''' </summary>
  Friend Class MkcolDAVHandler
    Inherits BaseDAVHandler

#Region " Constructors "

    Public Sub New(ByVal engine As Engine, ByVal request As Request, ByVal response As IResponse)
      MyBase.New(engine, request, response)
    End Sub

#End Region ' Constructors

#Region " BaseHandler Members "

    Public Overloads Overrides Sub Go()
      Dim hasBody As Boolean
      ' On a seekable stream, any length above zero counts as a body. On a non-seekable stream,
      ' anything other than Stream.Null is treated as having a body, whatever it contains, and
      ' gets 415.
      If m_request.InputStream.CanSeek Then
        hasBody = (m_request.InputStream.Length > 0)
      Else
        hasBody = (m_request.InputStream IsNot Stream.Null)
      End If

      If hasBody Then
        Throw New DavException(415, "Unsupported Media Type")
      End If

      Dim subResponse As WebDAVResponse
      Dim item As IHierarchyItem = GetItemByPath(RequestPath)
      ' An existing path can only become a folder if it is a lock-null placeholder; any other
      ' existing item gets NotAllowedResponse.
      If item IsNot Nothing Then
        If TypeOf item Is ILockNull Then
          subResponse = (TryCast(item, ILockNull)).ConvertToFolder()
        Else
          subResponse = New NotAllowedResponse()
        End If
      Else
        Dim itemName As String = ""
        ' The parent must exist, and it creates the folder named by the last path segment.
        Dim parent As IFolder = GetParentAndName(RequestPath, itemName)
        RequireParentExists(parent)

        subResponse = parent.CreateFolder(itemName)
      End If
      ' Only the status is sent; MKCOL writes no body.
      SetStatus(subResponse.Code, subResponse.Description)
    End Sub

#End Region ' BaseHandler Members

  End Class

#End Region ' MkcolDAVHandler

#Region " MoveDAVHandler "

  ''' <summary>
  ''' Handles MOVE to the Destination header's path. Unlike COPY, it never reads the Depth header.
  ''' </summary>
  Friend Class MoveDAVHandler
    Inherits BaseDAVHandler

#Region " Constructors "

    Public Sub New(ByVal engine As Engine, ByVal request As Request, ByVal response As IResponse)
      MyBase.New(engine, request, response)
    End Sub

#End Region ' Constructors

#Region " BaseHandler Members "

    Public Overloads Overrides Sub Go()
      ' This is a plain string comparison, so only an exact match with the request path is refused
      ' with 403.
      If Destination = RequestPath Then
        ' Cannot move item to itself
        Throw New DavException(403, "Forbidden")
      End If

      Dim srcItem As IHierarchyItem = GetItemByPath(RequestPath)
      RequireExists(srcItem)

      Dim destPath As String = Destination
      Dim newName As String = ""
      ' The destination is split into its parent folder and new name before checking whether
      ' something already exists there.
      Dim newParent As IFolder = GetParentAndName(destPath, newName)
      Dim dstItem As IHierarchyItem = GetItemByPath(destPath)
      ' An existing destination may be replaced only when Overwrite allows it.
      If dstItem IsNot Nothing Then
        ' Destination item already exists
        RequireOverwrite()
      End If
      ' The item carries out the move. A multistatus result is copied into the body item by item;
      ' any other result becomes the status line.
      Dim response As WebDAVResponse = srcItem.MoveTo(newParent, newName)
      Dim mr As MultistatusResponse = TryCast(response, MultistatusResponse)
      If mr IsNot Nothing Then
        StartMultiStatusResponse()
        For Each ir As ItemResponse In mr.Responses
          AddStatusResponse(ir)
        Next
        EndMultiStatusResponse()
      Else
        SetStatus(response.Code, response.Description)
      End If
    End Sub

#End Region ' BaseHandler Members

  End Class

#End Region ' MoveDAVHandler

#Region " OptionsDAVHandler "

  ''' <summary>
  ''' Handles OPTIONS. It advertises the allowed methods and the DAV compliance class, based on what
  ''' is at the path or on what could be created there.
  ''' </summary>
  Friend Class OptionsDAVHandler
    Inherits BaseDAVHandler

#Region " Constructors "

    Public Sub New(ByVal engine As Engine, ByVal request As Request, ByVal response As IResponse)
      MyBase.New(engine, request, response)
    End Sub

#End Region ' Constructors

#Region " BaseHandler Members "

    Public Overloads Overrides Sub Go()
      Dim item As IHierarchyItem = GetItemByPath(RequestPath)

      Dim str As New StringBuilder()

      Dim dav As String
      ' For an existing item, the base method set is extended with GET, HEAD and PUT for
      ' resources, and with LOCK and UNLOCK plus class "1, 2" for lockable items. For example, a
      ' lockable resource gets all thirteen methods.
      If item IsNot Nothing Then
        str.Append("OPTIONS, PROPFIND, PROPPATCH, COPY, MOVE, DELETE, MKCOL")
        If TypeOf item Is IResource Then
          str.Append(", GET, HEAD, PUT")
        End If
        If TypeOf item Is ILock Then
          str.Append(", LOCK, UNLOCK")
          dav = "1, 2"
        Else
          dav = "1"
        End If
      Else
        ' For a missing item with an existing parent, only methods that can create or inspect the
        ' path are listed, plus LOCK when the parent can hold lock-null entries.
        Dim itemName As String = ""
        Dim parent As IFolder = GetParentAndName(RequestPath, itemName)
        If parent IsNot Nothing Then
          str.Append("OPTIONS, GET, HEAD, PUT, MKCOL, PROPFIND")
          If TypeOf parent Is IFolderLock Then
            str.Append(", LOCK")
            dav = "1, 2"
          Else
            dav = "1"
          End If
        Else
          ' When neither the item nor its parent exists, Allow stays empty and the DAV class
          ' follows the root item.
          item = GetItemByPath("/")
          dav = CStr(IIf(TypeOf item Is ILock, "1, 2", "1"))
        End If
      End If

      AddHeader("DAV", dav)
      AddHeader("Allow", str.ToString())
      ' The same list is sent under both headers.
      AddHeader("Public", str.ToString())
      AddHeader("Accept-Ranges", "bytes")

      SetStatus(200, "OK")
    End Sub

#End Region ' BaseHandler Members

  End Class

#End Region ' OptionsDAVHandler

#Region " PostDAVHandler "

  ''' <summary>
  ''' Handles POST by answering 200 with no body, whatever the path.
  ''' </summary>
  Friend Class PostDAVHandler
    Inherits BaseDAVHandler

#Region " Constructors "

    Public Sub New(ByVal engine As Engine, ByVal request As Request, ByVal response As IResponse)
      MyBase.New(engine, request, response)
    End Sub

#End Region ' Constructors

#Region " BaseHandler Members "

    Public Overloads Overrides Sub Go()
      SetStatus(200, "OK")
    End Sub

#End Region ' BaseHandler Members

  End Class

#End Region ' PostDAVHandler

#Region " PropfindDAVHandler "

  ''' <summary>
  ''' Handles PROPFIND by writing a multistatus with one response per item.
  ''' </summary>
  Friend Class PropfindDAVHandler
    Inherits BaseDAVHandler

#Region " Constructors "

    Public Sub New(ByVal engine As Engine, ByVal request As Request, ByVal response As IResponse)
      MyBase.New(engine, request, response)
    End Sub

#End Region ' Constructors

#Region " BaseHandler Members "

    Public Overloads Overrides Sub Go()
      ' Depth may be 0, 1, infinity in any letter case, or absent; any other value gets 400 before
      ' the item is looked up.
      If Depth <> "0" AndAlso Depth <> "1" AndAlso Depth IsNot Nothing AndAlso Depth.ToLower() <> "infinity" Then
        Throw New DavException(400, "BadRequest")
      End If

      Dim item As IHierarchyItem = GetItemByPath(RequestPath)
      RequireExists(item)

      GeneratePropfindResponse(item)
    End Sub

    ''' <summary>
    ''' Picks the mode (all properties, property names, or named properties) from the body and
    ''' writes the multistatus. It sets propRequest, mgr and the mode flags that WriteElement reads,
    ''' so it must run before WriteElement.
    ''' </summary>
    Public Sub GeneratePropfindResponse(ByVal item As IHierarchyItem)
      Dim hasBody As Boolean

      ' Body detection works as in MKCOL: a non-seekable stream other than Stream.Null always
      ' counts as having a body.
      If m_request.InputStream.CanSeek Then
        hasBody = (m_request.InputStream.Length > 0)
      Else
        hasBody = (m_request.InputStream IsNot Stream.Null)
      End If
      If hasBody Then
        Dim reader As New StreamReader(m_engine.FilterStreamInput, m_request.ContentEncoding)
        propRequest = New XmlDocument()
        propRequest.XmlResolver = Nothing
        Try
          propRequest.Load(reader)
        Catch
          Throw New DavException(400, "Bad Request")
        End Try
        mgr = New XmlNamespaceManager(propRequest.NameTable)
        mgr.AddNamespace("d", c_nsDav)

        ' A propfind containing allprop, propname or neither falls back to all properties. The
        ' named-property mode is used only when a d:prop element is present.
        If propRequest.SelectSingleNode("/d:propfind/d:allprop", mgr) IsNot Nothing Then
          _allprop = True
        ElseIf propRequest.SelectSingleNode("/d:propfind/d:propname", mgr) IsNot Nothing Then
          _propname = True
        ElseIf propRequest.SelectSingleNode("/d:propfind/d:prop", mgr) Is Nothing Then
          _allprop = True
        End If
      Else
        _allprop = True
      End If

      If Depth <> "0" AndAlso Depth <> "1" AndAlso Depth IsNot Nothing AndAlso Depth.ToLower() <> "infinity" Then
        Throw New DavException(501, "Not Implemented")
      End If

      StartMultiStatusResponse()
      ' Depth 0 writes the item, and Depth 1 adds the folder's direct children. Any other accepted
      ' depth writes just the item. Every call passes recurse False.
      If Depth = "0" Then
        WriteElement(item, False)
      ElseIf Depth = "1" Then
        WriteElement(item, False)
        Dim folder As IFolder = TryCast(item, IFolder)
        If folder IsNot Nothing Then
          For Each child As IHierarchyItem In folder.Children
            WriteElement(child, False)
          Next
        End If
      Else
        WriteElement(item, False)
      End If
      EndMultiStatusResponse()
    End Sub

#End Region ' BaseHandler Members

#Region " Private Members "

    ''' <summary>
    ''' Writes one response element for the item, with an href and one or two propstat blocks
    ''' depending on the mode chosen in GeneratePropfindResponse.
    ''' </summary>
    Private Sub WriteElement(ByVal item As IHierarchyItem, ByVal recurse As Boolean)
      ' Add <response>
      m_msWriter.WriteStartElement("response", c_nsDav)
      ' href
      m_msWriter.WriteElementString("href", c_nsDav, HttpUtility.UrlPathEncode(GetHref(item).Replace("%", HttpUtility.UrlEncode("%"))).Replace("&", HttpUtility.UrlEncode("&")))
      ' OK propstat
      m_msWriter.WriteStartElement("propstat", c_nsDav)
      m_msWriter.WriteElementString("status", c_nsDav, "HTTP/1.1 200 OK")
      ' props
      m_msWriter.WriteStartElement("prop", c_nsDav)
      ' Returns the seven standard properties, followed by every property the item reports.
      ' Lockdiscovery is included only when it is asked for by name.
      If _allprop Then
        ' Standard properties.  Use GetProperties to get the others
        WriteContentLength(item)
        WriteContentType(item)
        WriteDisplayName(item)
        WriteResourceType(item)
        WriteCreated(item)
        WriteModified(item)
        WriteSupportedLock(item)

        Dim props As New List(Of [Property])()
        Dim subresponse As WebDAVResponse = item.GetProperties(props)
        ' A failed GetProperties changes the status of the whole reply, while the propstat written
        ' here still says 200 and any returned properties are still written.
        If Not subresponse.IsSuccess Then
          SetStatus(subresponse.Code, subresponse.Description)
        End If
        If props IsNot Nothing Then
          For Each prop As [Property] In props
            m_msWriter.WriteElementString(prop.Name, prop.Namespace, prop.Value)
          Next
        End If

        m_msWriter.WriteEndElement()   ' prop
        m_msWriter.WriteEndElement()  ' propStat
      ElseIf _propname Then
        ' In propname mode, the same standard names and the item's own property names are written
        ' with empty values.
        m_msWriter.WriteElementString("getcontentlength", c_nsDav, "")
        m_msWriter.WriteElementString("getcontenttype", c_nsDav, "")
        m_msWriter.WriteElementString("displayname", c_nsDav, "")
        m_msWriter.WriteElementString("resourcetype", c_nsDav, "")
        m_msWriter.WriteElementString("creationdate", c_nsDav, "")
        m_msWriter.WriteElementString("getlastmodified", c_nsDav, "")
        m_msWriter.WriteElementString("supportedlock", c_nsDav, "")

        Dim props As New List(Of [Property])()
        Dim subresponse As WebDAVResponse = item.GetProperties(props)
        If Not subresponse.IsSuccess Then
          SetStatus(subresponse.Code, subresponse.Description)
        End If
        For Each prop As [Property] In props
          m_msWriter.WriteElementString(prop.Name, prop.Namespace, "")
        Next
        m_msWriter.WriteEndElement()   ' prop
        m_msWriter.WriteEndElement()   ' propstat
      Else
        ' Get the list of requested properties
        Dim lstGet As New List(Of [Property])()
        ' This mode is reached only when d:prop was found in the body, so allprops is not Nothing
        ' here.
        Dim allprops As XmlNode = propRequest.SelectSingleNode("/d:propfind/d:prop", mgr)

        For Each child As XmlNode In allprops.ChildNodes
          ' Standard DAV properties are written directly. Unknown DAV names and properties in
          ' other namespaces are collected with Value Nothing and passed to the item together.
          If child.NamespaceURI = c_nsDav Then
            ' Try the default props
            Select Case child.LocalName
              Case "creationdate"
                WriteCreated(item)
              Case "displayname"
                WriteDisplayName(item)
              Case "getcontentlength"
                WriteContentLength(item)
              Case "getcontenttype"
                WriteContentType(item)
              Case "getlastmodified"
                WriteModified(item)
              Case "resourcetype"
                WriteResourceType(item)
              Case "supportedlock"
                WriteSupportedLock(item)
              Case "lockdiscovery"
                WriteLockDiscovery(item)
              Case Else
                Dim prop As New [Property]()
                prop.Name = child.LocalName
                prop.Namespace = child.NamespaceURI
                prop.Value = Nothing
                lstGet.Add(prop)
            End Select
          Else
            Dim prop As New [Property]()
            prop.Name = child.LocalName
            prop.Namespace = child.NamespaceURI
            prop.Value = Nothing
            lstGet.Add(prop)
          End If
        Next

        ' Try any other props
        Dim subresponse As WebDAVResponse = item.GetProperties(lstGet)
        If Not subresponse.IsSuccess Then
          SetStatus(subresponse.Code, subresponse.Description)
        End If

        ' Write these props
        For Each prop As [Property] In lstGet
          ' A property the item fills in goes into the 200 propstat. One still left as Nothing is
          ' listed in the 404 propstat below.
          If prop.Value IsNot Nothing Then
            m_msWriter.WriteElementString(prop.Name, prop.Namespace, prop.Value)
          End If
        Next
        m_msWriter.WriteEndElement()   ' prop
        m_msWriter.WriteEndElement()  ' propstat

        ' Failed propstat
        m_msWriter.WriteStartElement("propstat", c_nsDav)
        m_msWriter.WriteElementString("status", c_nsDav, "HTTP/1.1 404 Not Found")
        m_msWriter.WriteStartElement("prop", c_nsDav)
        ' Write failed props
        For Each prop As [Property] In lstGet
          If prop.Value Is Nothing Then
            m_msWriter.WriteElementString(prop.Name, prop.Namespace, "")
          End If
        Next
        m_msWriter.WriteEndElement()   ' prop
        m_msWriter.WriteEndElement()  ' propstat
      End If
      m_msWriter.WriteEndElement() ' response

      ' Add child elements (recurse)
      If recurse Then
        ' When recurse is True, the whole subtree is written depth-first.
        Dim folder As IFolder = TryCast(item, IFolder)
        If folder IsNot Nothing Then
          For Each child As IHierarchyItem In folder.Children
            WriteElement(child, True)
          Next
        End If
      End If
    End Sub

    ''' <summary>
    ''' The date is written without any conversion to UTC. The RFC1123 pattern adds the literal
    ''' "GMT" whatever the kind of the value.
    ''' </summary>
    Private Sub WriteModified(ByVal item As IHierarchyItem)
      ' format according to RFC 2068, section 3.3
      Dim culture As New CultureInfo("en-US", False)
      Dim format As DateTimeFormatInfo = culture.DateTimeFormat
      m_msWriter.WriteStartElement("getlastmodified", c_nsDav)
      m_msWriter.WriteString(item.Modified.ToString(format.RFC1123Pattern, format))
      m_msWriter.WriteEndElement()
    End Sub

    Private Sub WriteCreated(ByVal item As IHierarchyItem)
      m_msWriter.WriteStartElement("creationdate", c_nsDav)
      ' NOTE: should format according to http://www.w3.org/2001/XMLSchema-datatypes
      m_msWriter.WriteString(item.Created.ToString("yyyy'-'MM'-'dd'T'HH':'mm':'ss'Z'"))
      m_msWriter.WriteEndElement()
    End Sub

    Private Sub WriteResourceType(ByVal item As IHierarchyItem)
      m_msWriter.WriteStartElement("resourcetype", c_nsDav)
      ' Folders are marked with a collection child; other items get an empty resourcetype.
      If TypeOf item Is IFolder Then
        m_msWriter.WriteElementString("collection", c_nsDav, "")
      End If
      m_msWriter.WriteEndElement()
    End Sub

    Private Sub WriteContentType(ByVal item As IHierarchyItem)
      Dim ct As String
      Dim resource As IResource = TryCast(item, IResource)
      ' Only resources have a content type; other items get an empty value.
      If resource IsNot Nothing Then
        ct = resource.ContentType
      Else
        ct = ""
      End If

      m_msWriter.WriteElementString("getcontenttype", c_nsDav, ct)
    End Sub

    Private Sub WriteDisplayName(ByVal item As IHierarchyItem)
      m_msWriter.WriteElementString("displayname", c_nsDav, item.Name)
    End Sub

    Private Sub WriteContentLength(ByVal item As IHierarchyItem)
      Dim resource As IResource = TryCast(item, IResource)
      m_msWriter.WriteStartElement("getcontentlength", c_nsDav)
      ' Folders get an empty getcontentlength element.
      If resource IsNot Nothing Then
        m_msWriter.WriteString(resource.ContentLength.ToString())
      End If
      m_msWriter.WriteEndElement()
    End Sub

    Private Sub WriteSupportedLock(ByVal item As IHierarchyItem)
      m_msWriter.WriteStartElement("supportedlock", c_nsDav)
      ' Lockable items advertise both an exclusive and a shared write lock; other items get an
      ' empty supportedlock.
      If TypeOf item Is ILock Then
        ' exclusive write lock
        m_msWriter.WriteStartElement("lockentry", c_nsDav)
        m_msWriter.WriteStartElement("lockscope", c_nsDav)
        m_msWriter.WriteElementString("exclusive", c_nsDav, "")
        m_msWriter.WriteEndElement()
        m_msWriter.WriteStartElement("locktype", c_nsDav)
        m_msWriter.WriteElementString("write", c_nsDav, "")
        m_msWriter.WriteEndElement()
        m_msWriter.WriteEndElement()
        ' shared write lock
        m_msWriter.WriteStartElement("lockentry", c_nsDav)
        m_msWriter.WriteStartElement("lockscope", c_nsDav)
        m_msWriter.WriteElementString("shared", c_nsDav, "")
        m_msWriter.WriteEndElement()
        m_msWriter.WriteStartElement("locktype", c_nsDav)
        m_msWriter.WriteElementString("write", c_nsDav, "")
        m_msWriter.WriteEndElement()
        m_msWriter.WriteEndElement()
      End If
      m_msWriter.WriteEndElement()
    End Sub

    Private Sub WriteLockDiscovery(ByVal item As IHierarchyItem)
      Dim lockitem As ILock = TryCast(item, ILock)
      m_msWriter.WriteStartElement("lockdiscovery", c_nsDav)
      ' Each active lock is written through WriteLockInfo. Items that cannot be locked get an
      ' empty lockdiscovery.
      If lockitem IsNot Nothing Then
        For Each info As LockInfo In lockitem.ActiveLocks
          WriteLockInfo(m_msWriter, info)
        Next
      End If
      m_msWriter.WriteEndElement()
    End Sub

#End Region ' Private Members

#Region " Private Variables "

    ''' <summary>
    ''' Set only when the request has a body; read by the named-property branch of WriteElement.
    ''' </summary>
    Private propRequest As XmlDocument
    Private mgr As XmlNamespaceManager
    ''' <summary>
    ''' These flags start False and are never reset, so one handler instance serves a single
    ''' request.
    ''' </summary>
    Private _allprop As Boolean = False
    Private _propname As Boolean = False

#End Region ' Private Variables

  End Class

#End Region ' PropfindDAVHandler

End Namespace
