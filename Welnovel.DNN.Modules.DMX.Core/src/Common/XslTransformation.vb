Imports System.Xml.Xsl

Namespace Common

    ''' <summary>Renders the Source XML transformed by the XSLT file TransformFile.</summary>
    Public Class XslTransformation
        Inherits Control

        Public Property TransformFile As String = ""
        Public Property Source As String = ""
        Public Property ModuleConfiguration As DotNetNuke.Entities.Modules.ModuleInfo

        Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
            ' Nothing is rendered unless both the stylesheet file and the source XML are set.
            If String.IsNullOrEmpty(TransformFile) OrElse String.IsNullOrEmpty(Source) Then Exit Sub
            Dim transform As New XslCompiledTransform()
            ' The stylesheet is loaded and compiled again on every render.
            transform.Load(TransformFile)
            Dim arguments As New XsltArgumentList()
            If ModuleConfiguration IsNot Nothing Then
                ' The parameters are added with an empty namespace URI, so the stylesheet can read
                ' them as $ModuleId and $TabId once it declares them as xsl:param.
                arguments.AddParam("ModuleId", "", ModuleConfiguration.ModuleID)
                arguments.AddParam("TabId", "", ModuleConfiguration.TabID)
            End If
            writer.Write(Globals.XslTransform(transform, arguments, Source, ""))
        End Sub

    End Class

End Namespace
