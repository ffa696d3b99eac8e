Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Entities.Modules
Imports Welnovel.DNN.Modules.DMX.Data

Namespace Common

    ''' <summary>Lookups of the host's module instances.</summary>
    Public Class DNNModuleController

        ''' <summary>
        ''' The undeleted instances of the module named ModuleName (e.g. "Welnovel\DMX") in the
        ''' portal, with ModuleID, ModuleTitle and TabID.
        ''' </summary>
        Public Shared Function GetModuleInstancesByDefinition(ByVal PortalId As Integer, ByVal ModuleName As String) As List(Of ModuleInfo)
            Return CBO.FillCollection(Of ModuleInfo)(DataProvider.Instance().GetModuleInstancesByDefinition(PortalId, ModuleName))
        End Function

    End Class

End Namespace
