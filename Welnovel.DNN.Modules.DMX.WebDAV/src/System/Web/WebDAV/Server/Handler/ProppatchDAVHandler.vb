' Handles a WebDAV PROPPATCH request for an existing item. It parses the XML body, collects the
' properties to set and to remove, and then either rejects the whole request or passes both lists
' to the item's UpdateProperties. If any property from a fixed list of read-only DAV-namespace
' properties appears, nothing is updated and every property is reported: 409 for the read-only
' ones and 424 for the rest. A MultipropResponse result is written as one multistatus response
' grouped by status code; any other result only sets the response status.
Option Strict On
Option Explicit On 
Option Infer Off

Imports System.Xml
Imports System.Web.WebDAV.Server.Response

Namespace System.Web.WebDAV.Server.Handler

	Friend Class ProppatchDAVHandler
		Inherits BaseDAVHandler
		' Request xml
		Private propRequest As XmlDocument

		Sub New(ByVal engine As Engine, ByVal request As Request, ByVal response As IResponse)
			MyBase.New(engine, request, response)
		End Sub

		Public Overrides Sub Go()

			' Get the hierarchy item.
			Dim item As IHierarchyItem = GetItemByPath(RequestPath)

			RequireExists(item)

			Dim instream As New IO.StreamReader(m_engine.FilterStreamInput, m_request.ContentEncoding)
			propRequest = New XmlDocument
			' With no resolver, the parser does not fetch external DTDs or entities referenced by
			' the body.
			propRequest.XmlResolver = Nothing
			Try
				propRequest.Load(instream)
			Catch ex As XmlException
				' Malformed XML, including an empty body, ends the request with 400.
				Throw New DavException(400, "Bad Request")
			End Try

			Dim ns As New XmlNamespaceManager(propRequest.NameTable)
			' The XPath prefix d is bound to the DAV namespace, so queries match whatever prefix
			' the client used.
			ns.AddNamespace("d", c_nsDav)

			Dim setprops As New List(Of [Property])
			Dim delprops As New List(Of [Property])

			'<D:propertyupdate xmlns:D="DAV:">
			'  <D:set>
			'	 <D:prop>
			'		<a:specialprop xmlns:a="DMXWebDAV:">Some number 1</a:specialprop>
			'	 </D:prop>
			'  </D:set>
			'  <D:set>
			'	 <D:prop>
			'		<a:specialprop xmlns:a="DMXWebDAV:">Some number 2</a:specialprop>
			'	 </D:prop>
			'  </D:set>
			'</D:propertyupdate>

			' Get the properties to be set.
			Dim setpropsNodes As XmlNodeList = propRequest.SelectNodes("/d:propertyupdate/d:set/d:prop/*", ns)

			If (setpropsNodes.Count > 0) Then
				' Only direct children of d:prop are taken, and properties from every d:set block
				' are merged in document order. InnerText flattens any nested markup into plain
				' text.
				For x As Integer = 0 To setpropsNodes.Count - 1
					Dim p As New [Property]
					p.Name = setpropsNodes(x).LocalName
					p.Namespace = setpropsNodes(x).NamespaceURI
					p.Value = setpropsNodes(x).InnerText

					setprops.Add(p)
				Next
			End If

			' Get the properties to remove.
			Dim removepropsNodes As XmlNodeList = propRequest.SelectNodes("/d:propertyupdate/d:remove/d:prop/*", ns)

			' All set properties are collected before any removals, whatever order the set and
			' remove blocks had in the body.
			If (removepropsNodes.Count > 0) Then
				For x As Integer = 0 To removepropsNodes.Count - 1
					Dim p As New [Property]
					p.Name = removepropsNodes(x).LocalName
					p.Namespace = removepropsNodes(x).NamespaceURI
					p.Value = ""

					delprops.Add(p)
				Next
			End If

			' A body with neither set nor remove properties, such as one whose root is not
			' propertyupdate, is rejected with 400.
			If (setprops.Count = 0 AndAlso delprops.Count = 0) Then
				Throw New DavException(400, "Bad Request")
			End If

			' Check for read-only props.
			Dim propsro() As Boolean
			Dim propsHaveRO As Boolean
			If setprops IsNot Nothing Then
				ReDim propsro(setprops.Count - 1)
				' The flags line up by index with setprops, so propsro(x) describes setprops(x);
				' the same holds for delpropsro and delprops.
				propsHaveRO = FindReadOnlyProps(setprops, propsro)
			Else
				propsro = Nothing
				propsHaveRO = False
			End If

			Dim delpropsro() As Boolean
			Dim delpropsHaveRO As Boolean
			If delprops IsNot Nothing Then
				ReDim delpropsro(delprops.Count - 1)
				delpropsHaveRO = FindReadOnlyProps(delprops, delpropsro)
			Else
				delpropsro = Nothing
				delpropsHaveRO = False
			End If

			Dim result As WebDAVResponse

			' A single read-only property aborts the whole request: UpdateProperties is not
			' called, so no property changes.
			If propsHaveRO OrElse delpropsHaveRO Then
				' some of the properties we are trying to set are read-only, need to
				' return a multistatus result.
				Dim resp As New MultipropResponse
				If setprops IsNot Nothing Then
					For x As Integer = 0 To setprops.Count - 1
						If propsro(x) Then
							resp.AddResponses(New PropResponse(setprops(x), New ConflictResponse))
						Else
							resp.AddResponses(New PropResponse(setprops(x), New FailedDependencyResponse))
						End If
					Next
				End If
				If delprops IsNot Nothing Then
					For x As Integer = 0 To delprops.Count - 1
						If delpropsro(x) Then
							resp.AddResponses(New PropResponse(delprops(x), New ConflictResponse))
						Else
							resp.AddResponses(New PropResponse(delprops(x), New FailedDependencyResponse))
						End If
					Next
				End If
				result = resp
			Else
				' Try to update the properties.
				result = item.UpdateProperties(setprops, delprops)
			End If

			Dim mpResult As MultipropResponse = TryCast(result, MultipropResponse)

			If mpResult IsNot Nothing Then
				' This is the code that handles the multistatus return for proppatch
				' There is one property for each <response></response>
				Dim aResponses As PropResponse() = mpResult.Responses
				Dim iResponseCount As Integer = mpResult.Responses.Length

				' bResponded marks properties already written inside a propstat, so each one
				' appears exactly once.
				Dim bResponded(iResponseCount - 1) As Boolean

				For i As Integer = 0 To iResponseCount - 1
					bResponded(i) = False
				Next

				StartMultiStatusResponse()

				m_msWriter.WriteStartElement("response", c_nsDav)

				m_msWriter.WriteElementString("href", c_nsDav, GetHref(item))

				' Groups properties by code in order of first appearance. For example, codes 409,
				' 424, 409 give a 409 propstat holding properties 0 and 2, then a 424 propstat
				' holding property 1.
				For i As Integer = 0 To iResponseCount - 1

					If Not bResponded(i) Then

						' new propstat element
						m_msWriter.WriteStartElement("propstat", c_nsDav)

						' The group's status line comes from its first member, for example
						' "HTTP/1.1 409 Conflict".
						m_msWriter.WriteElementString("status", c_nsDav, "HTTP/1.1 " & aResponses(i).Response.Code & " " & aResponses(i).Response.Description)
						m_msWriter.WriteStartElement("prop", c_nsDav)

						For j As Integer = i To iResponseCount - 1

							If aResponses(j).Response.Code = aResponses(i).Response.Code Then
								' Properties are written as empty elements; their values are never
								' echoed back.
								m_msWriter.WriteElementString(aResponses(j).PropName, aResponses(j).PropNamespace, "")
								bResponded(j) = True
							End If

						Next j

						m_msWriter.WriteEndElement()
						m_msWriter.WriteEndElement()

					End If

				Next i

				m_msWriter.WriteEndElement()

				EndMultiStatusResponse()

			Else
				' A result that is not a MultipropResponse, such as an error from
				' UpdateProperties, sets only the status code and description.
				SetStatus(result.Code, result.Description)
			End If

		End Sub

		' Find read-only properties in the property list.  Return list of read-only flags.
		Private Function FindReadOnlyProps(ByVal props As List(Of [Property]), ByRef propsro() As Boolean) As Boolean
			' Flags each property in the DAV namespace whose name is in the fixed list. Flags for
			' all other properties keep the array default of False, and the function returns True
			' if any property was flagged.
			Dim foundro As Boolean = False
			For i As Integer = 0 To props.Count - 1
				If (props(i).Namespace = c_nsDav) Then
					Select Case props(i).Name
						Case "creationdate", "displayname", "getcontentlength", "getcontenttype", "getlastmodified", "resourcetype", "supportedlock", "lockdiscovery"
							propsro(i) = True
							foundro = True
						Case Else
							propsro(i) = False
					End Select
				End If
			Next
			Return foundro
		End Function

	End Class
End Namespace
