' Shared routines that load the site's web.config through DotNetNuke's Config.Load, edit handler
' and module entries as XML, and write the result back with Config.Save. Each routine loads its
' own copy of the document, so calling several in a row is safe only because each one saves before
' returning. Most routines check both the classic system.web section and the integrated
' system.webServer section, because the same entry can appear in either. Some save only when they
' changed something, while others always save. Touch changes only the file's timestamp.
Imports DotNetNuke.Common.Utilities
Imports System.Xml
Imports System.IO

Namespace Common
Public Class Configuration

    ''' <summary>
    ''' Adds the WebDAV component through WebConfig.AddComponent and then always saves, whether or
    ''' not the helper changed the document.
    ''' </summary>
    Public Shared Sub AddItemsToConfig()
        Dim d As XmlDocument = DotNetNuke.Common.Utilities.Config.Load
        WebConfig.AddComponent(d, WebConfig.Components.WebDAV)
        DotNetNuke.Common.Utilities.Config.Save(d)
    End Sub

    ''' <summary>
    ''' Both removal helpers work on the same in-memory document, so a single save writes both
    ''' changes at once.
    ''' </summary>
    Public Shared Sub RemoveAllWelnovelHandlersAndModules()
        Dim doc As XmlDocument = DotNetNuke.Common.Utilities.Config.Load()

        WebConfig.RemoveAllWelnovelHttpHandlers(doc)
        WebConfig.RemoveAllWelnovelHttpModules(doc)

        DotNetNuke.Common.Utilities.Config.Save(doc)
    End Sub

    ''' <summary>
    ''' Renames the progress handler path in both handler sections. The file is saved only if at
    ''' least one entry matched.
    ''' </summary>
    Public Shared Sub RenameWelnovelRadUploadAspx()
        Dim sHandlerSelect As String = "/configuration/system.web/httpHandlers"
        Dim sHandlerSelect2k8 As String = "/configuration/system.webServer/handlers"
        ' This XPath is relative and runs against each section node. It matches the path attribute
        ' exactly and is case-sensitive.
        Dim sBringHandlerSelect As String = "add[@path='Welnovel.Telerik.RadUploadProgressHandler.aspx']"

        Dim objConfigDoc As XmlDocument
        Dim objNode As XmlNode
        Dim objNodeList As XmlNodeList
        Dim bNeedsSave As Boolean
        objConfigDoc = DotNetNuke.Common.Utilities.Config.Load

        objNode = objConfigDoc.SelectSingleNode(sHandlerSelect)
        If objNode IsNot Nothing Then
            objNodeList = objNode.SelectNodes(sBringHandlerSelect)
            If objNodeList.Count > 0 Then
                For Each otherNode As XmlNode In objNodeList
                    ' The path attribute is known to exist here because the XPath selected the
                    ' node by that attribute.
                    otherNode.Attributes("path").InnerText = "Telerik_Rad_Welnovel_UploadProgressHandler.aspx"
                    bNeedsSave = True
                Next
            End If
        End If

        objNode = objConfigDoc.SelectSingleNode(sHandlerSelect2k8)
        If objNode IsNot Nothing Then
            objNodeList = objNode.SelectNodes(sBringHandlerSelect)
            If objNodeList.Count > 0 Then
                For Each otherNode As XmlNode In objNodeList
                    otherNode.Attributes("path").InnerText = "Telerik_Rad_Welnovel_UploadProgressHandler.aspx"
                    bNeedsSave = True
                Next
            End If
        End If


        ' When nothing matched, the file is left unwritten, so its timestamp does not change.
        If bNeedsSave Then _
            DotNetNuke.Common.Utilities.Config.Save(objConfigDoc)

    End Sub

    ''' <summary>
    ''' Replaces each matching upload module entry with one entry added through
    ''' WebConfig.AddHttpModule, under the name DMX_RadUploadModule and with the same type string.
    ''' The file is saved even when neither section contains a match.
    ''' </summary>
    Public Shared Sub RenameWelnovelRadUpload()
        Dim sModuleSelect As String = "/configuration/system.web/httpModules"
        Dim sModuleSelect2k8 As String = "/configuration/system.webServer/modules"
        Dim sBringModuleSelect As String = "add[@type='Welnovel.Telerik.WebControls.RadUploadHttpModule, Welnovel.Telerik.RadUpload.Net2']"

        Dim objConfigDoc As XmlDocument
        Dim objModulesNode As XmlNode
        Dim objHandlerList As XmlNodeList
        objConfigDoc = DotNetNuke.Common.Utilities.Config.Load

        objModulesNode = objConfigDoc.SelectSingleNode(sModuleSelect)
        If objModulesNode IsNot Nothing Then
            objHandlerList = objModulesNode.SelectNodes(sBringModuleSelect)
            ' The module is re-added only after something was removed, and only once per section,
            ' so duplicate old entries collapse into one call.
            If objHandlerList.Count > 0 Then
                Dim otherNode As XmlNode
                For Each otherNode In objHandlerList
                    objModulesNode.RemoveChild(otherNode)
                Next otherNode
                WebConfig.AddHttpModule(objConfigDoc, 6, "DMX_RadUploadModule", "Welnovel.Telerik.WebControls.RadUploadHttpModule, Welnovel.Telerik.RadUpload.Net2")
            End If
        End If

        objModulesNode = objConfigDoc.SelectSingleNode(sModuleSelect2k8)

        If objModulesNode IsNot Nothing Then
            objHandlerList = objModulesNode.SelectNodes(sBringModuleSelect)
            If objHandlerList.Count > 0 Then
                For Each objNode As XmlNode In objHandlerList
                    objModulesNode.RemoveChild(objNode)
                Next
                WebConfig.AddHttpModule(objConfigDoc, 7, "DMX_RadUploadModule", "Welnovel.Telerik.WebControls.RadUploadHttpModule, Welnovel.Telerik.RadUpload.Net2")
            End If
        End If

        DotNetNuke.Common.Utilities.Config.Save(objConfigDoc)
    End Sub

    ''' <summary>
    ''' Rewrites the type of matching handler and module entries to the ComponentArt type names.
    ''' Only the system.web sections are scanned. The type is lowercased before comparing, so any
    ''' casing of the old name matches. The file is always saved.
    ''' </summary>
    Public Shared Sub RenameWelnovelCAConfigComponents()
        Dim objConfigDoc As XmlDocument = DotNetNuke.Common.Utilities.Config.Load

        For Each objNode As XmlNode In objConfigDoc.SelectNodes("/configuration/system.web/httpHandlers/add")
            Dim sTypeHandler As String = objNode.Attributes("type").InnerText.ToLower
            Select Case sTypeHandler
                Case "welnovel.componentart.web.ui.uploadprogresshandler, welnovel.componentart.web.ui"
                    objNode.Attributes("type").InnerText = "ComponentArt.Web.UI.UploadProgressHandler, ComponentArt.Web.UI"
            End Select
        Next

        For Each objNode As XmlNode In objConfigDoc.SelectNodes("/configuration/system.web/httpModules/add")
            Dim sTypeHandler As String = objNode.Attributes("type").InnerText.ToLower
            Select Case sTypeHandler
                Case "welnovel.componentart.web.ui.uploadmodule, welnovel.componentart.web.ui"
                    objNode.Attributes("type").InnerText = "ComponentArt.Web.UI.UploadModule, ComponentArt.Web.UI"
            End Select
        Next
        DotNetNuke.Common.Utilities.Config.Save(objConfigDoc)
    End Sub

    ''' <summary>
    ''' Forces the path of the WebDAV handler to "*". In the classic section the handler is found by
    ''' its type and verb, and in the integrated section by its name. The file is saved only if a
    ''' path changed or the IIS7 helper reports a change.
    ''' </summary>
    Public Shared Sub RepairWebDAV()
        Dim objConfigDoc As XmlDocument = DotNetNuke.Common.Utilities.Config.Load

        Dim Changed As Boolean = False
        For Each objNode As XmlNode In objConfigDoc.SelectNodes("/configuration/system.web/httpHandlers/add")
            ' Both values are lowercased before comparing. For example, "OPTIONS,PROPFIND"
            ' matches, but "OPTIONS, PROPFIND" (with a space) does not.
            If objNode.Attributes("type").InnerText.ToLower = "welnovel.dnn.modules.dmx.webdav.davhandler, welnovel.dnn.modules.dmx.webdav" And objNode.Attributes("verb").InnerText.ToLower = "options,propfind" Then
                If objNode.Attributes("path").InnerText <> "*" Then
                    objNode.Attributes("path").InnerText = "*"
                    Changed = True
                End If
            End If
        Next

        For Each objNode As XmlNode In objConfigDoc.SelectNodes("/configuration/system.webServer/handlers/add")
            Select Case objNode.Attributes("name").InnerText.ToLower
                Case "dmxdav wildcard handler"
                    If objNode.Attributes("path").InnerText <> "*" Then
                        objNode.Attributes("path").InnerText = "*"
                        Changed = True
                    End If
            End Select
        Next

        ' VB's Or does not short-circuit, so AddWebDAVRemoveIIS7 always runs even when Changed is
        ' already True.
        Changed = Changed Or WebConfig.AddWebDAVRemoveIIS7(objConfigDoc)

        If Changed Then
            DotNetNuke.Common.Utilities.Config.Save(objConfigDoc)
        End If

    End Sub

    ''' <summary>
    ''' Finds a system.webServer/handlers node at any depth. If none exists, it returns without
    ''' saving.
    ''' </summary>
    Public Shared Sub RemoveRunTime2Dependencies()
        Dim objConfigDoc As XmlDocument = DotNetNuke.Common.Utilities.Config.Load
        Dim Changed As Boolean = False

        Dim objNode As XmlNode = objConfigDoc.SelectSingleNode("//system.webServer/handlers")
        If objNode Is Nothing Then Exit Sub

        ' ChildNodes can also contain remove, clear or comment nodes, so only add elements are
        ' examined.
        For Each objChild As XmlNode In objNode.ChildNodes
            If objChild.Name.ToLower = "add" Then
                ' Matches when "welnovel" appears in either the type or the name, in any case.
                If (objChild.Attributes("type") IsNot Nothing AndAlso objChild.Attributes("type").InnerText.ToLower.IndexOf("welnovel") > -1) OrElse _
                    objChild.Attributes("name").InnerText.ToLower.IndexOf("welnovel") > -1 Then
                    ' Entries without a preCondition attribute are skipped. The comparison is
                    ' exact and case-sensitive, so "integratedMode,runtimeVersionv2.0" becomes
                    ' "integratedMode", while any other value is left alone.
                    If objChild.Attributes("preCondition") IsNot Nothing Then
                        If objChild.Attributes("preCondition").InnerText = "integratedMode,runtimeVersionv2.0" Then
                            objChild.Attributes("preCondition").InnerText = ("integratedMode")
                            Changed = True
                        End If
                    End If
                End If
            End If
        Next

        If Changed Then
            DotNetNuke.Common.Utilities.Config.Save(objConfigDoc)
        End If

    End Sub

    ''' <summary>
    ''' Sets the last-write time of web.config to now without changing its content, so ASP.NET's
    ''' file-change monitoring sees the file as modified.
    ''' </summary>
    Public Shared Sub Touch()
        File.SetLastWriteTime(DotNetNuke.Common.Globals.ApplicationMapPath & "/web.config", Date.Now)
    End Sub

End Class
End Namespace
