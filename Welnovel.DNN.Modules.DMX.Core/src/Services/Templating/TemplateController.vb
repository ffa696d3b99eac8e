Imports Welnovel.DNN.Modules.DMX.Common
Imports Welnovel.DNN.Modules.DMX.Common.Settings

Namespace Services.Templating

    Public Class TemplateController

        ''' <summary>
        ''' Version 6 names a module's view template with its origin: "[P]name" for a template of
        ''' the portal (its ViewTemplates folder), "[G]name" for one shipped with the module.
        ''' A bare version 5 name becomes "[P]" when the portal has that template, else "[G]".
        ''' </summary>
        Public Shared Sub UpgradeTemplates5To6(ByVal PortalId As Integer)
            Dim portalTemplates As String = Paths.GetMappedPath(Paths.PathTypes.ViewTemplates, PortalId)
            For Each instance As DotNetNuke.Entities.Modules.ModuleInfo In DNNModuleController.GetModuleInstancesByDefinition(PortalId, "Welnovel\DMX")
                Dim settings As ModuleSettings = ModuleSettings.GetModuleSettings(instance.ModuleID)
                If String.IsNullOrEmpty(settings.Template) OrElse settings.Template.StartsWith("[") Then Continue For
                If IO.Directory.Exists(IO.Path.Combine(portalTemplates, settings.Template)) Then
                    settings.Template = "[P]" & settings.Template
                Else
                    settings.Template = "[G]" & settings.Template
                End If
                settings.UpdateSettings()
            Next
        End Sub

    End Class

End Namespace
