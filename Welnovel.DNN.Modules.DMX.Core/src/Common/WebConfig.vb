' Reads and edits an ASP.NET web.config held as an XmlDocument, registering or unregistering the
' HTTP modules and handlers behind an upload component and a WebDAV endpoint. The component-level
' Add, Remove, Toggle and IsPresent methods map each Components value to fixed name, path, type
' and verb strings for either the IIS 6 system.web sections or the IIS 7 system.webServer
' sections. They pass those strings to the low-level handler and module helpers, which find a
' section with XPath and then add, replace or delete add elements. Nothing is saved here: callers
' load the document, call these methods and write it back themselves. Further helpers build node
' paths on demand, set attributes and derive a string from the machineKey element.
Imports System.Web
Imports System.Web.Configuration
Imports System.Xml
Imports System.IO
Imports System.Text
Imports System.Web.Compilation
Imports DotNetNuke
Imports DotNetNuke.Entities
Imports DotNetNuke.Entities.Portals
Imports DotNetNuke.Common.Utilities
Imports System.Security.Cryptography

Namespace Common
    Public Class WebConfig
        Inherits DotNetNuke.Common.Utilities.Config

        ''' <summary>
        ''' Select Case blocks below compare these numeric values, so two members that share a value
        ''' take the same branch.
        ''' </summary>
        Public Enum Components
            ComponentArtUpload = 0
            WebDAV = 1
            ''' <summary>
            ''' ContentAdvisor has the same value, 0, as ComponentArtUpload, so passing it adds,
            ''' removes or tests exactly the same upload entries.
            ''' </summary>
            ContentAdvisor = ComponentArtUpload
        End Enum

        ''' <summary>
        ''' Toggles the IIS 6 and IIS 7 sections independently. If the component is present only in
        ''' system.webServer, one call adds it to system.web and removes it from system.webServer,
        ''' so the two end up swapped rather than matched.
        ''' </summary>
        Public Shared Sub ToggleComponent(ByRef xmlDoc As XmlDocument, ByVal Component As Components)

            ToggleComponent(xmlDoc, Component, "6")
            ToggleComponent(xmlDoc, Component, "7")

        End Sub

        ''' <summary>
        ''' Applies the component to both section families, and each one is skipped quietly when its
        ''' parent section is absent from the document.
        ''' </summary>
        Public Shared Sub AddComponent(ByRef xmlDoc As XmlDocument, ByVal Component As Components)

            AddComponent(xmlDoc, Component, "6")
            AddComponent(xmlDoc, Component, "7")

        End Sub

        ''' <summary>
        ''' Removes from both section families; a missing section or entry on either side is not an
        ''' error.
        ''' </summary>
        Public Shared Sub RemoveComponent(ByRef xmlDoc As XmlDocument, ByVal Component As Components)

            RemoveComponent(xmlDoc, Component, "6")
            RemoveComponent(xmlDoc, Component, "7")

        End Sub

        ''' <summary>
        ''' Presence is decided by IsPresent, which needs every entry of the component. A partly
        ''' registered component therefore counts as absent and is added again; the add helpers skip
        ''' or replace what already exists.
        ''' </summary>
        Public Shared Sub ToggleComponent(ByRef xmlDoc As XmlDocument, ByVal Component As Components, ByVal IISVersion As String)

            If IsPresent(xmlDoc, Component, IISVersion) Then

                RemoveComponent(xmlDoc, Component, IISVersion)

            Else

                AddComponent(xmlDoc, Component, IISVersion)

            End If

        End Sub

        ''' <summary>
        ''' IISVersion is compared as a string, so only "6" and "7" do anything; any other value,
        ''' such as "7.5", leaves the document unchanged.
        ''' </summary>
        Public Shared Sub AddComponent(ByRef xmlDoc As XmlDocument, ByVal Component As Components, ByVal IISVersion As String)

            Select Case IISVersion

                Case "6"

                    Select Case Component

                        Case Components.ComponentArtUpload
                            AddHttpModule(xmlDoc, 6, "ComponentArtUploadModule", "ComponentArt.Web.UI.UploadModule, ComponentArt.Web.UI")
                            ' Validate True writes no validate attribute, so ASP.NET applies its
                            ' default for this handler.
                            AddHttpHandler(xmlDoc, "ComponentArtUploadProgress.axd", "ComponentArt.Web.UI.UploadProgressHandler, ComponentArt.Web.UI", "*", True)

                        Case Components.WebDAV
                            AddHttpModule(xmlDoc, 6, "WebDAVAuthenticationModule", "Welnovel.DNN.Modules.DMX.WebDAV.AuthenticationModule, Welnovel.DNN.Modules.DMX.WebDAV")
                            AddHttpHandler(xmlDoc, "dmxdav.axd", "Welnovel.DNN.Modules.DMX.WebDAV.DavHandler, Welnovel.DNN.Modules.DMX.WebDAV", "GET,HEAD,PUT,OPTIONS,PROPFIND,PROPPATCH,COPY,MOVE,DELETE,MKCOL,LOCK,UNLOCK,DEBUG", False)
                            ' Path "*" with OPTIONS and PROPFIND sends those verbs to the DAV
                            ' handler for every URL. The dmxdav.axd entry above covers the full
                            ' verb list on its own path.
                            AddHttpHandler(xmlDoc, "*", "Welnovel.DNN.Modules.DMX.WebDAV.DavHandler, Welnovel.DNN.Modules.DMX.WebDAV", "OPTIONS,PROPFIND", False)

                    End Select


                Case "7"
                    Select Case Component
                        Case Components.ComponentArtUpload
                            AddHttpModule(xmlDoc, 7, "ComponentArtUploadModule", "ComponentArt.Web.UI.UploadModule, ComponentArt.Web.UI")
                            ' On IIS 7 the handler is keyed by its name, and any existing entry
                            ' with this name is replaced instead of being duplicated.
                            AddHttpHandler(xmlDoc, "Welnovel CA Upload", "ComponentArtUploadProgress.axd", "ComponentArt.Web.UI.UploadProgressHandler, ComponentArt.Web.UI", "*")

                        Case Components.WebDAV
                            AddHttpModule(xmlDoc, 7, "WebDAVAuthenticationModule", "Welnovel.DNN.Modules.DMX.WebDAV.AuthenticationModule, Welnovel.DNN.Modules.DMX.WebDAV")
                            AddHttpHandler(xmlDoc, "DMXDAV Handler", "dmxdav.axd", "Welnovel.DNN.Modules.DMX.WebDAV.DavHandler, Welnovel.DNN.Modules.DMX.WebDAV", "GET,HEAD,PUT,OPTIONS,PROPFIND,PROPPATCH,COPY,MOVE,DELETE,MKCOL,LOCK,UNLOCK,DEBUG")
                            AddHttpHandler(xmlDoc, "DMXDAV Wildcard Handler", "*", "Welnovel.DNN.Modules.DMX.WebDAV.DavHandler, Welnovel.DNN.Modules.DMX.WebDAV", "OPTIONS,PROPFIND")
                            ' Prepends remove entries for the IIS WebDAV handler and module so
                            ' that they do not answer requests meant for the handler registered
                            ' above.
                            AddWebDAVRemoveIIS7(xmlDoc)
                    End Select


            End Select

        End Sub

        ''' <summary>
        ''' IIS 6 entries are found by path, type and verb together, so an entry whose verb list was
        ''' edited by hand is no longer matched or removed. IIS 7 entries are found by name alone.
        ''' </summary>
        Public Shared Sub RemoveComponent(ByRef xmlDoc As XmlDocument, ByVal Component As Components, ByVal IISVersion As String)

            Select Case IISVersion

                Case "6"

                    Select Case Component
                        Case Components.ComponentArtUpload
                            RemoveHttpModule(xmlDoc, 6, "ComponentArtUploadModule")
                            RemoveHttpHandler(xmlDoc, "ComponentArtUploadProgress.axd", "ComponentArt.Web.UI.UploadProgressHandler, ComponentArt.Web.UI", "*")

                        Case Components.WebDAV
                            RemoveHttpModule(xmlDoc, 6, "WebDAVAuthenticationModule")
                            RemoveHttpHandler(xmlDoc, "*", "Welnovel.DNN.Modules.DMX.WebDAV.DavHandler, Welnovel.DNN.Modules.DMX.WebDAV", "OPTIONS,PROPFIND")
                            RemoveHttpHandler(xmlDoc, "dmxdav.axd", "Welnovel.DNN.Modules.DMX.WebDAV.DavHandler, Welnovel.DNN.Modules.DMX.WebDAV", "GET,HEAD,PUT,OPTIONS,PROPFIND,PROPPATCH,COPY,MOVE,DELETE,MKCOL,LOCK,UNLOCK,DEBUG")
                    End Select

                Case "7"

                    Select Case Component
                        Case Components.ComponentArtUpload
                            RemoveHttpModule(xmlDoc, 7, "ComponentArtUploadModule")
                            ' Only the name is matched, so an entry with this name is removed even
                            ' if its path or type was changed.
                            RemoveHttpHandler(xmlDoc, "Welnovel CA Upload")

                        Case Components.WebDAV
                            RemoveHttpModule(xmlDoc, 7, "WebDAVAuthenticationModule")
                            RemoveHttpHandler(xmlDoc, "DMXDAV Handler")
                            RemoveHttpHandler(xmlDoc, "DMXDAV Wildcard Handler")


                    End Select


            End Select

        End Sub

        ''' <summary>
        ''' Returns False for an IISVersion other than "6" or "7", and for any component without a
        ''' branch, because the function then ends without a Return and Boolean defaults to False.
        ''' </summary>
        Public Shared Function IsPresent(ByRef xmlDoc As XmlDocument, ByVal Component As Components, ByVal IISVersion As String) As Boolean

            Select Case IISVersion

                Case "6"

                    Select Case Component

                        Case Components.ComponentArtUpload
                            ' And evaluates both operands, so every lookup runs, and the result is
                            ' True only when the handler and the module are both present.
                            ' Attributes the lookup does not name, such as validate, are ignored.
                            Return ExistsHttpHandler(xmlDoc, "ComponentArtUploadProgress.axd", "ComponentArt.Web.UI.UploadProgressHandler, ComponentArt.Web.UI", "*") And ExistsHttpModule(xmlDoc, 6, "ComponentArtUploadModule", "ComponentArt.Web.UI.UploadModule, ComponentArt.Web.UI")

                        Case Components.WebDAV
                            Return ExistsHttpHandler(xmlDoc, "*", "Welnovel.DNN.Modules.DMX.WebDAV.DavHandler, Welnovel.DNN.Modules.DMX.WebDAV", "OPTIONS,PROPFIND") And ExistsHttpHandler(xmlDoc, "dmxdav.axd", "Welnovel.DNN.Modules.DMX.WebDAV.DavHandler, Welnovel.DNN.Modules.DMX.WebDAV", "GET,HEAD,PUT,OPTIONS,PROPFIND,PROPPATCH,COPY,MOVE,DELETE,MKCOL,LOCK,UNLOCK,DEBUG") And ExistsHttpModule(xmlDoc, 6, "WebDAVAuthenticationModule", "Welnovel.DNN.Modules.DMX.WebDAV.AuthenticationModule, Welnovel.DNN.Modules.DMX.WebDAV")
                    End Select


                Case "7"

                    Select Case Component
                        Case Components.ComponentArtUpload
                            Return ExistsHttpHandler(xmlDoc, "Welnovel CA Upload", "ComponentArtUploadProgress.axd", "ComponentArt.Web.UI.UploadProgressHandler, ComponentArt.Web.UI", "*") And ExistsHttpModule(xmlDoc, 7, "ComponentArtUploadModule", "ComponentArt.Web.UI.UploadModule, ComponentArt.Web.UI")

                        Case Components.WebDAV
                            Return ExistsHttpHandler(xmlDoc, "DMXDAV Wildcard Handler", "*", "Welnovel.DNN.Modules.DMX.WebDAV.DavHandler, Welnovel.DNN.Modules.DMX.WebDAV", "OPTIONS,PROPFIND") And ExistsHttpHandler(xmlDoc, "DMXDAV Handler", "dmxdav.axd", "Welnovel.DNN.Modules.DMX.WebDAV.DavHandler, Welnovel.DNN.Modules.DMX.WebDAV", "GET,HEAD,PUT,OPTIONS,PROPFIND,PROPPATCH,COPY,MOVE,DELETE,MKCOL,LOCK,UNLOCK,DEBUG") And ExistsHttpModule(xmlDoc, 7, "WebDAVAuthenticationModule", "Welnovel.DNN.Modules.DMX.WebDAV.AuthenticationModule, Welnovel.DNN.Modules.DMX.WebDAV")
                    End Select

            End Select

        End Function

#Region " HTTPHandler Methods "

        ''' <summary>
        ''' Removes every add element in the chosen section whose type equals the argument exactly.
        ''' Version 6 selects system.web, and any other number selects system.webServer.
        ''' </summary>
        Public Shared Sub RemoveHttpHandlers(ByRef xmlDoc As XmlDocument, ByVal IISVersion As Integer, ByVal Type As String)

            Dim xmlNode As XmlNode = Nothing

            If IISVersion = 6 Then
                xmlNode = xmlDoc.SelectSingleNode("//system.web/httpHandlers")
            Else
                xmlNode = xmlDoc.SelectSingleNode("//system.webServer/handlers")
            End If

            If xmlNode IsNot Nothing Then

                ' The type is spliced into the XPath between apostrophes, so a type containing an
                ' apostrophe makes the expression invalid and throws.
                For Each child As XmlNode In xmlNode.SelectNodes("add[@type='" + Type + "']")
                    xmlNode.RemoveChild(child)
                Next

            End If

        End Sub

        ''' <summary>
        ''' Uses paths from the /configuration root, so sections inside location elements are left
        ''' alone, unlike the // lookups elsewhere. Every add entry must have a path attribute, and
        ''' one in system.web a type attribute, otherwise reading them throws.
        ''' </summary>
        Public Shared Sub RemoveAllWelnovelHttpHandlers(ByRef xmlDoc As XmlDocument)

            For Each child As XmlNode In xmlDoc.SelectNodes("/configuration/system.web/httpHandlers/add")
                ' The type is compared in lowercase, so the marker text matches whatever its case
                ' in the config.
                If child.Attributes("type").InnerText.ToLower.Contains("welnovel") Then
                    child.ParentNode.RemoveChild(child)
                End If
                If child.Attributes("path").InnerText = "ComponentArtUploadProgress.axd" Then
                    child.ParentNode.RemoveChild(child)
                End If
            Next

            For Each child As XmlNode In xmlDoc.SelectNodes("/configuration/system.webServer/handlers/add")
                ' Only here is a missing type attribute tolerated, since the handlers section may
                ' contain add entries that have no type.
                If child.Attributes("type") IsNot Nothing AndAlso child.Attributes("type").InnerText.ToLower.Contains("welnovel") Then
                    child.ParentNode.RemoveChild(child)
                End If
                If child.Attributes("path").InnerText = "ComponentArtUploadProgress.axd" Then
                    child.ParentNode.RemoveChild(child)
                End If
            Next

        End Sub

        ''' <summary>
        ''' Four-argument overload for the IIS 6 httpHandlers section. The five-argument overload
        ''' below adds a name and reads system.webServer. The first section in document order wins,
        ''' so a copy inside a location element can be the one tested.
        ''' </summary>
        Public Shared Function ExistsHttpHandler(ByVal xmlDoc As XmlDocument, ByVal Path As String, ByVal Type As String, ByVal Verb As String) As Boolean

            Dim blnExists As Boolean

            Dim xmlNode As XmlNode = xmlDoc.SelectSingleNode("//system.web/httpHandlers")
            ' All three attributes must match exactly; a path of "*" is matched literally, not as
            ' a wildcard.
            If xmlNode IsNot Nothing AndAlso xmlNode.SelectSingleNode("add[@path='" + Path + "' and @verb='" + Verb + "' and @type='" + Type + "']") IsNot Nothing Then
                blnExists = True
            Else
                blnExists = False
            End If

            Return blnExists

        End Function

        ''' <summary>
        ''' Adds the handler only when the section exists and no entry matches path, verb and type.
        ''' An entry with the same path but a different verb list is kept, and the new one is
        ''' appended after it.
        ''' </summary>
        Public Shared Sub AddHttpHandler(ByRef xmlDoc As XmlDocument, ByVal Path As String, ByVal Type As String, ByVal Verb As String, ByVal Validate As Boolean)

            Dim xmlNode As XmlNode
            Dim xmlElement As XmlElement

            xmlNode = xmlDoc.SelectSingleNode("//system.web/httpHandlers")
            If xmlNode IsNot Nothing AndAlso xmlNode.SelectSingleNode("add[@path='" + Path + "' and @verb='" + Verb + "' and @type='" + Type + "']") Is Nothing Then
                xmlElement = xmlDoc.CreateElement("add")
                xmlElement.SetAttribute("path", Path)
                xmlElement.SetAttribute("verb", Verb)
                xmlElement.SetAttribute("type", Type)
                ' Only False writes an attribute, which produces validate="false".
                If Validate = False Then
                    xmlElement.SetAttribute("validate", "false")
                End If
                xmlNode.AppendChild(xmlElement)
            End If

        End Sub

        ''' <summary>
        ''' Removes only the first entry that matches all three values; the section itself is left
        ''' in place even when it becomes empty.
        ''' </summary>
        Public Shared Sub RemoveHttpHandler(ByRef xmlDoc As XmlDocument, ByVal Path As String, ByVal Type As String, ByVal Verb As String)

            Dim xmlNode As XmlNode
            Dim xmlChildNode As XmlNode

            xmlNode = xmlDoc.SelectSingleNode("//system.web/httpHandlers")
            If xmlNode IsNot Nothing Then
                xmlChildNode = xmlNode.SelectSingleNode("add[@path='" + Path + "' and @verb='" + Verb + "' and @type='" + Type + "']")
                If xmlChildNode IsNot Nothing Then
                    xmlNode.RemoveChild(xmlChildNode)
                End If
            End If

        End Sub

        ''' <summary>
        ''' IIS 7 counterpart of the check above; name, path, verb and type must all match exactly.
        ''' </summary>
        Public Shared Function ExistsHttpHandler(ByVal xmlDoc As XmlDocument, ByVal Name As String, ByVal Path As String, ByVal Type As String, ByVal Verb As String) As Boolean

            Dim blnExists As Boolean
            Dim xmlNode As XmlNode = xmlDoc.SelectSingleNode("//system.webServer/handlers")
            If xmlNode IsNot Nothing AndAlso xmlNode.SelectSingleNode("add[@name='" + Name + "' and @path='" + Path + "' and @verb='" + Verb + "' and @type='" + Type + "']") IsNot Nothing Then
                blnExists = True
            Else
                blnExists = False
            End If

            Return blnExists

        End Function

        ''' <summary>
        ''' Unlike the IIS 6 overload, an existing entry is replaced rather than kept, so calling
        ''' this again with new values updates the registration. The new entry always goes to the
        ''' end of the section.
        ''' </summary>
        Public Shared Sub AddHttpHandler(ByRef xmlDoc As XmlDocument, ByVal Name As String, ByVal Path As String, ByVal Type As String, ByVal Verb As String)

            Dim xmlNode As XmlNode
            Dim xmlElement As XmlElement

            xmlNode = xmlDoc.SelectSingleNode("//system.webServer/handlers")
            If xmlNode IsNot Nothing Then
                'remove any handler with the same name, arbitrary pieces must be unique
                Dim sameNameEntry As XmlNode = xmlNode.SelectSingleNode("add[@name='" + Name + "']")
                If sameNameEntry IsNot Nothing Then
                    xmlNode.RemoveChild(sameNameEntry)
                End If

                xmlElement = xmlDoc.CreateElement("add")
                xmlElement.SetAttribute("name", Name)
                xmlElement.SetAttribute("path", Path)
                xmlElement.SetAttribute("verb", Verb)
                xmlElement.SetAttribute("type", Type)
                ' integratedMode limits the handler to application pools running the integrated
                ' pipeline.
                xmlElement.SetAttribute("preCondition", "integratedMode")
                xmlNode.AppendChild(xmlElement)
            End If

        End Sub

        ''' <summary>
        ''' Removes only the first entry carrying this name; nothing happens if the section or the
        ''' entry is missing.
        ''' </summary>
        Public Shared Sub RemoveHttpHandler(ByRef xmlDoc As XmlDocument, ByVal Name As String)

            Dim xmlNode As XmlNode
            Dim xmlChildNode As XmlNode

            xmlNode = xmlDoc.SelectSingleNode("//system.webServer/handlers")
            If xmlNode IsNot Nothing Then
                xmlChildNode = xmlNode.SelectSingleNode("add[@name='" + Name + "']")
                If xmlChildNode IsNot Nothing Then
                    xmlNode.RemoveChild(xmlChildNode)
                End If
            End If

        End Sub

#End Region

#Region " HTTPModule Methods "

        ''' <summary>
        ''' Version 6 reads system.web/httpModules and any other number reads
        ''' system.webServer/modules. Both the name and the type must match exactly.
        ''' </summary>
        Public Shared Function ExistsHttpModule(ByVal xmlDoc As XmlDocument, ByVal IISVersion As Integer, ByVal Name As String, ByVal Type As String) As Boolean

            Dim blnExists As Boolean
            Dim xmlNode As XmlNode = Nothing

            If IISVersion = 6 Then
                xmlNode = xmlDoc.SelectSingleNode("//system.web/httpModules")
            Else
                xmlNode = xmlDoc.SelectSingleNode("//system.webServer/modules")
            End If

            If xmlNode IsNot Nothing AndAlso xmlNode.SelectSingleNode("add[@name='" + Name + "' and @type='" + Type + "']") IsNot Nothing Then
                blnExists = True
            Else
                blnExists = False
            End If

            Return blnExists

        End Function

        ''' <summary>
        ''' Appends the module, first removing one existing entry of the same name so that a changed
        ''' type replaces the old registration. Nothing is created when the target section is
        ''' missing.
        ''' </summary>
        Public Shared Sub AddHttpModule(ByRef xmlDoc As XmlDocument, ByVal IISVersion As Integer, ByVal Name As String, ByVal Type As String)

            Dim xmlNode As XmlNode = Nothing
            Dim xmlElement As XmlElement

            If IISVersion = 6 Then
                xmlNode = xmlDoc.SelectSingleNode("//system.web/httpModules")
            Else
                xmlNode = xmlDoc.SelectSingleNode("//system.webServer/modules")
            End If

            If xmlNode IsNot Nothing Then
                Dim sameNameEntry As XmlNode = xmlNode.SelectSingleNode("add[@name='" + Name + "']")
                If sameNameEntry IsNot Nothing Then
                    xmlNode.RemoveChild(sameNameEntry)
                End If
                xmlElement = xmlDoc.CreateElement("add")
                xmlElement.SetAttribute("name", Name)
                xmlElement.SetAttribute("type", Type)
                ' Only the value 7 adds the precondition; for example version 8 still writes to
                ' system.webServer but leaves it out.
                If IISVersion = 7 Then
                    xmlElement.SetAttribute("preCondition", "managedHandler")
                End If
                xmlNode.AppendChild(xmlElement)
            End If

        End Sub

        ''' <summary>
        ''' Deletes the first module entry with this name whatever its type, in the section chosen
        ''' by the same 6 versus other rule.
        ''' </summary>
        Public Shared Sub RemoveHttpModule(ByRef xmlDoc As XmlDocument, ByVal IISVersion As Integer, ByVal Name As String)

            Dim xmlNode As XmlNode = Nothing
            Dim xmlChildNode As XmlNode

            If IISVersion = 6 Then
                xmlNode = xmlDoc.SelectSingleNode("//system.web/httpModules")
            Else
                xmlNode = xmlDoc.SelectSingleNode("//system.webServer/modules")
            End If

            If xmlNode IsNot Nothing Then
                xmlChildNode = xmlNode.SelectSingleNode("add[@name='" + Name + "']")
                If xmlChildNode IsNot Nothing Then
                    xmlNode.RemoveChild(xmlChildNode)
                End If
            End If

        End Sub

        ''' <summary>
        ''' Deletes every module entry whose type equals the argument exactly, in the section chosen
        ''' by version.
        ''' </summary>
        Public Shared Sub RemoveHttpModules(ByRef xmlDoc As XmlDocument, ByVal IISVersion As Integer, ByVal Type As String)

            Dim xmlNode As XmlNode = Nothing

            If IISVersion = 6 Then
                xmlNode = xmlDoc.SelectSingleNode("//system.web/httpModules")
            Else
                xmlNode = xmlDoc.SelectSingleNode("//system.webServer/modules")
            End If

            If xmlNode IsNot Nothing Then

                For Each child As XmlNode In xmlNode.SelectNodes("add[@type='" + Type + "']")
                    xmlNode.RemoveChild(child)
                Next

            End If

        End Sub


        ''' <summary>
        ''' Same rules as RemoveAllWelnovelHttpHandlers, keyed on name instead of path for the
        ''' upload module.
        ''' </summary>
        Public Shared Sub RemoveAllWelnovelHttpModules(ByRef xmlDoc As XmlDocument)

            For Each child As XmlNode In xmlDoc.SelectNodes("/configuration/system.web/httpModules/add")
                If child.Attributes("type").InnerText.ToLower.Contains("welnovel") Then
                    child.ParentNode.RemoveChild(child)
                End If
                If child.Attributes("name").InnerText = "ComponentArtUploadModule" Then
                    child.ParentNode.RemoveChild(child)
                End If
            Next

            For Each child As XmlNode In xmlDoc.SelectNodes("/configuration/system.webServer/modules/add")
                If child.Attributes("type").InnerText.ToLower.Contains("welnovel") Then
                    child.ParentNode.RemoveChild(child)
                End If
                If child.Attributes("name").InnerText = "ComponentArtUploadModule" Then
                    child.ParentNode.RemoveChild(child)
                End If
            Next

        End Sub

        ''' <summary>
        ''' Returns True when at least one of the two remove elements was inserted. It returns False
        ''' when both already exist, or when an insert fails because its parent section is missing
        ''' and the resulting exception is swallowed.
        ''' </summary>
        Public Shared Function AddWebDAVRemoveIIS7(ByRef xmlDoc As XmlDocument) As Boolean

            Dim ret As Boolean = False

            ' Looks only under the top-level system.webServer, not inside location elements.
            If xmlDoc.SelectSingleNode("/configuration/system.webServer/handlers/remove[@name='WebDAV']") Is Nothing Then
                Dim childNode As XmlElement = xmlDoc.CreateElement("remove")
                childNode.SetAttribute("name", "WebDAV")
                Try
                    ' PrependChild puts the remove element ahead of every add, so the inherited
                    ' entry is cleared before the entries that follow.
                    xmlDoc.SelectSingleNode("/configuration/system.webServer/handlers").PrependChild(childNode)
                    ret = True
                Catch ex As Exception
                End Try

            End If

            If xmlDoc.SelectSingleNode("/configuration/system.webServer/modules/remove[@name='WebDAVModule']") Is Nothing Then
                Dim childNode As XmlElement = xmlDoc.CreateElement("remove")
                childNode.SetAttribute("name", "WebDAVModule")
                Try
                    xmlDoc.SelectSingleNode("/configuration/system.webServer/modules").PrependChild(childNode)
                    ret = True
                Catch ex As Exception
                End Try
            End If

            ' Each of the two inserts sets the flag on its own, so adding just one of them still
            ' returns True.
            Return ret

        End Function

#End Region

#Region " Magic Key Methods "

        ''' <summary>
        ''' Returns an empty string when there is no machineKey element, when either key attribute
        ''' is missing, when the validation key equals the fixed value below, or when any step
        ''' throws.
        ''' </summary>
        Public Shared Function MagicKey(ByVal xmlDoc As XmlDocument) As String

            Dim magicKeyVal As String = ""
            Try
                Dim magicNode As XmlNode = xmlDoc.SelectSingleNode("//system.web/machineKey")
                If magicNode IsNot Nothing Then
                    Dim validationKey As String = magicNode.Attributes("validationKey").InnerText
                    Dim decryptionKey As String = magicNode.Attributes("decryptionKey").InnerText
                    ' A validation key equal to this fixed value yields no result.
                    If validationKey <> "F9D1A2D3E1D3E2F7B3D9F90FF3965ABDAC304902" Then
                        ' A decryption key shorter than the validation key makes the loop index
                        ' past its end, which throws and leaves the result empty.
                        Dim bytValue1 As Byte() = HexCoder.GetBytes(validationKey)
                        Dim bytValue2 As Byte() = HexCoder.GetBytes(decryptionKey)

                        ' In VB the array bound is the upper index, so bytRes holds one byte more
                        ' than the loop fills, and that last byte stays zero.
                        Dim bytRes(bytValue1.Length) As Byte
                        For i As Integer = 0 To bytValue1.Length - 1
                            ' Each byte is the bitwise AND of the bytes at the same index in the
                            ' two keys.
                            bytRes(i) = CByte(bytValue1(i) And bytValue2(i))
                        Next
                        ' Mid is 1-based: it takes up to 18 characters starting at the 6th
                        ' character of the hex text, and it returns fewer characters if the text
                        ' is shorter.
                        magicKeyVal = Mid(HexCoder.ToString(bytRes), 6, 18)
                    End If
                End If
            Catch ex As Exception
            End Try
            Return magicKeyVal

        End Function

#End Region

        ''' <summary>
        ''' Works on slash-separated paths. For "/configuration/system.web/pages" with only
        ''' /configuration present, it appends system.web under configuration and then pages under
        ''' that, and returns pages. The first segment is never tested, so it must already exist;
        ''' otherwise subDoc is Nothing and AppendChild throws.
        ''' </summary>
        Public Shared Function GetOrCreateNode(ByRef xmlDoc As XmlDocument, ByVal nodePath As String) As XmlNode

            'this function returns a node that matches nodePath. If the node
            'doesn't exist, then it is created. 

            Dim NodeTest As XmlNode
            Dim subPath As String()
            Dim subDoc As XmlNode
            Dim TargetNodePath As String
            Dim idx As Integer
            Dim prevIdx As Integer

            ' The search starts at index 2 so that a leading "//" is not taken as a separator.
            idx = nodePath.IndexOf("/"c, 2)
            While idx > -1
                prevIdx = idx
                idx = nodePath.IndexOf("/"c, idx + 1)
                If idx = -1 Then
                    idx = -1
                    Exit While
                End If
                ' Tests each prefix that ends before the next slash. The loop stops at the first
                ' missing prefix, leaving prevIdx on the slash before the last prefix that was
                ' found or assumed.
                NodeTest = xmlDoc.SelectSingleNode(Left(nodePath, idx))
                If NodeTest Is Nothing Then
                    Exit While
                End If
            End While

            If idx = -1 Then
                'intact node found
                GetOrCreateNode = xmlDoc.SelectSingleNode(nodePath)
                ' prevIdx stays 0 only when no separator follows index 1. In that case the lookup
                ' result is returned even when it is Nothing, and nothing is created.
                If GetOrCreateNode IsNot Nothing OrElse prevIdx = 0 Then Exit Function
            End If

            'get here when Node was judged to be missing
            TargetNodePath = Left(nodePath, prevIdx)
            ' Left with prevIdx drops the slash at that index, so the target is the deepest
            ' existing parent.
            subDoc = xmlDoc.SelectSingleNode(TargetNodePath)

            ' Mid is 1-based, so position prevIdx + 2 is the character just after that slash. For
            ' the example above this gives "system.web/pages".
            subPath = (Mid(nodePath, prevIdx + 2)).Split("/"c)
            For Each p As String In subPath
                Dim xEle As XmlNode
                xEle = xmlDoc.CreateElement(p)
                subDoc.AppendChild(xEle)
                ' Moves down to the child just created; each new segment is nested under the
                ' previous one.
                subDoc = subDoc.SelectSingleNode(p)
            Next
            Return subDoc

        End Function

        ''' <summary>
        ''' Creates the attribute through the node's owner document when it is absent, and otherwise
        ''' overwrites its text.
        ''' </summary>
        Public Shared Sub SetOrCreateAttribute(ByRef node As XmlNode, ByVal attributeName As String, ByVal attributeValue As String)

            If node.Attributes(attributeName) Is Nothing Then
                Dim xAtt = node.OwnerDocument.CreateAttribute(attributeName)
                xAtt.InnerText = attributeValue
                node.Attributes.Append(xAtt)
            Else
                node.Attributes(attributeName).InnerText = attributeValue
            End If

        End Sub

    End Class

End Namespace
