Imports System.Text
Imports System.Xml
Imports System.Web.WebDAV.Server.Response

Namespace System.Web.WebDAV.Server.Handler
	''' <summary>
	''' The base of the method handlers: request headers, item lookup through the engine, the
	''' status line and the multistatus body they share.
	''' </summary>
	Friend MustInherit Class BaseDAVHandler
		Protected Const c_nsDav As String = "DAV:"

		Protected m_engine As Engine
		Protected m_request As Request
		Protected m_response As IResponse
		''' <summary> Writes the multistatus body between StartMultiStatusResponse and EndMultiStatusResponse. </summary>
		Protected m_msWriter As XmlTextWriter

		Public Sub New(ByVal engine As Engine, ByVal request As Request, ByVal response As IResponse)
			m_engine = engine
			m_request = request
			m_response = response
		End Sub

		''' <summary> Answers the request. </summary>
		Public MustOverride Sub Go()

#Region " Request "

		''' <summary> The URL path of the request, escaped as in the URL. </summary>
		Protected ReadOnly Property RequestPath() As String
			Get
				Return m_request.Url.AbsolutePath
			End Get
		End Property

		''' <summary> The Depth header, or Nothing when the request has none. </summary>
		Protected ReadOnly Property Depth() As String
			Get
				Return m_request.Headers("Depth")
			End Get
		End Property

		''' <summary> The URL path of the Destination header, in the same form as RequestPath. </summary>
		Protected ReadOnly Property Destination() As String
			Get
				Dim header As String = m_request.Headers("Destination")
				If String.IsNullOrEmpty(header) Then
					Throw New DavException(400, "Bad Request")
				End If
				Return New Uri(m_request.Url, header).AbsolutePath
			End Get
		End Property

		''' <summary> Refuses with 412 when the Overwrite header is F. </summary>
		Protected Sub RequireOverwrite()
			Dim overwrite As String = m_request.Headers("Overwrite")
			If overwrite IsNot Nothing AndAlso overwrite.Trim().ToUpperInvariant() = "F" Then
				Throw New DavException(412, "Precondition Failed")
			End If
		End Sub

#End Region

#Region " Items "

		Protected Function GetItemByPath(ByVal path As String) As IHierarchyItem
			Return m_engine.GetHierarchyItem(path)
		End Function

		''' <summary>
		''' Returns the folder that holds the last segment of the path, or Nothing; name receives
		''' that segment unescaped. "/a/b%20c/" gives the folder at "/a/" and "b c".
		''' </summary>
		Protected Function GetParentAndName(ByVal path As String, ByRef name As String) As IFolder
			Dim trimmed As String = path.TrimEnd("/"c)
			Dim slash As Integer = trimmed.LastIndexOf("/"c)
			name = Uri.UnescapeDataString(trimmed.Substring(slash + 1))
			Return TryCast(GetItemByPath(trimmed.Substring(0, slash + 1)), IFolder)
		End Function

		Protected Sub RequireExists(ByVal item As IHierarchyItem)
			If item Is Nothing Then
				Throw New DavException(404, "Not Found")
			End If
		End Sub

		''' <summary> A missing parent folder is a conflict (RFC 4918, 9.3.1 and 9.7.1). </summary>
		Protected Sub RequireParentExists(ByVal parent As IFolder)
			If parent Is Nothing Then
				Throw New DavException(409, "Conflict")
			End If
		End Sub

		''' <summary>
		''' The unescaped URL path of the item, from the names of the item and its parents under
		''' the application path; folders end with "/".
		''' </summary>
		Protected Function GetHref(ByVal item As IHierarchyItem) As String
			Dim names As New List(Of String)
			Dim current As IHierarchyItem = item
			While current IsNot Nothing
				names.Insert(0, current.Name)
				current = current.Parent
			End While
			Dim href As String = String.Join("/", names.ToArray())
			If Not href.StartsWith("/") Then
				href = "/" & href
			End If
			If TypeOf item Is IFolder AndAlso Not href.EndsWith("/") Then
				href &= "/"
			End If
			Return m_request.ApplicationPath.TrimEnd("/"c) & href
		End Function

#End Region

#Region " Response "

		Protected Sub SetStatus(ByVal code As Integer, ByVal description As String)
			m_response.StatusCode = code
			m_response.StatusDescription = description
		End Sub

		Protected Sub AddHeader(ByVal name As String, ByVal value As String)
			m_response.AddHeader(name, value)
		End Sub

		''' <summary> Sets status 207 and opens the multistatus document on the output. </summary>
		Protected Sub StartMultiStatusResponse()
			SetStatus(207, "Multi-Status")
			m_response.ContentType = "text/xml"
			m_response.ContentEncoding = Encoding.UTF8
			m_msWriter = New XmlTextWriter(m_engine.FilterStreamOutput, New UTF8Encoding(False))
			m_msWriter.WriteStartDocument()
			m_msWriter.WriteStartElement("d", "multistatus", c_nsDav)
		End Sub

		Protected Sub EndMultiStatusResponse()
			m_msWriter.WriteEndElement()
			m_msWriter.WriteEndDocument()
			m_msWriter.Flush()
		End Sub

		''' <summary> One response element with the item's href and status. </summary>
		Protected Sub AddStatusResponse(ByVal ir As ItemResponse)
			m_msWriter.WriteStartElement("response", c_nsDav)
			m_msWriter.WriteElementString("href", c_nsDav, ir.ItemPath)
			m_msWriter.WriteElementString("status", c_nsDav, "HTTP/1.1 " & ir.Response.Code & " " & ir.Response.Description)
			m_msWriter.WriteEndElement()
		End Sub

		''' <summary> One activelock element (RFC 4918, 14.1). </summary>
		Protected Sub WriteLockInfo(ByVal writer As XmlWriter, ByVal info As LockInfo)
			writer.WriteStartElement("activelock", c_nsDav)
			writer.WriteStartElement("locktype", c_nsDav)
			writer.WriteElementString("write", c_nsDav, "")
			writer.WriteEndElement()
			writer.WriteStartElement("lockscope", c_nsDav)
			writer.WriteElementString(CStr(IIf(info.Shared, "shared", "exclusive")), c_nsDav, "")
			writer.WriteEndElement()
			writer.WriteElementString("depth", c_nsDav, CStr(IIf(info.Deep, "infinity", "0")))
			If info.Owner IsNot Nothing Then
				writer.WriteElementString("owner", c_nsDav, info.Owner)
			End If
			writer.WriteElementString("timeout", c_nsDav, "Second-" & info.Timeout.ToString())
			writer.WriteStartElement("locktoken", c_nsDav)
			writer.WriteElementString("href", c_nsDav, "opaquelocktoken:" & info.Token)
			writer.WriteEndElement()
			writer.WriteEndElement()
		End Sub

#End Region

	End Class
End Namespace
