' Static gateway between AddonInfo and the data provider. Reads hand the provider's result to
' DotNetNuke's CBO helpers to build AddonInfo objects, and writes pass each property as a separate
' argument. EnsureAddon combines a lookup with an insert so registration can safely be repeated.
Imports System
Imports System.Collections
Imports Welnovel.DNN.Modules.DMX.Data
Imports DotNetNuke
Imports DotNetNuke.Common.Utilities

Namespace Framework
    Public Class AddonsController
        Public Enum AddonFeatures
            SupportsRequestXml = 1
        End Enum

        Public Shared Function GetAddon(ByVal AddonKey As String) As AddonInfo
            Return CBO.FillObject(Of AddonInfo)(DataProvider.Instance().GetAddon(AddonKey))
        End Function

        Public Shared Sub AddAddon(ByVal objAddon As AddonInfo)
            DataProvider.Instance().AddAddon(objAddon.AddonKey, objAddon.Availability, objAddon.Controller, objAddon.Description, objAddon.Features, objAddon.Installed, objAddon.Name)
        End Sub

        Public Shared Sub UpdateAddon(ByVal objAddon As AddonInfo)
            DataProvider.Instance().UpdateAddon(objAddon.AddonKey, objAddon.Availability, objAddon.Controller, objAddon.Description, objAddon.Features, objAddon.Installed, objAddon.Name)
        End Sub

        Public Shared Sub DeleteAddon(ByVal AddonKey As String)
            DataProvider.Instance().DeleteAddon(AddonKey)
        End Sub

        ''' <summary>
        ''' The enum member is passed as its integer value, which is 1 for SupportsRequestXml.
        ''' </summary>
        Public Shared Function GetAddonsWithFeature(ByVal Feature As AddonsController.AddonFeatures) As ArrayList
            Return CBO.FillCollection(DataProvider.Instance().GetAddonsWithFeature(CInt(Feature)), GetType(AddonInfo))
        End Function

        ''' <summary>
        ''' Inserts only when GetAddon returns Nothing for the key. An existing record keeps its
        ''' stored values even if these arguments differ, since nothing is updated.
        ''' </summary>
        Public Shared Sub EnsureAddon(ByVal AddonKey As String, ByVal Availability As String, ByVal Controller As String, ByVal Description As String, ByVal Features As Integer, ByVal Installed As DateTime, ByVal Name As String)
            If GetAddon(AddonKey) Is Nothing Then
                AddAddon(New AddonInfo(AddonKey, Availability, Controller, Description, Features, Installed, Name))
            End If
        End Sub
    End Class
End Namespace
