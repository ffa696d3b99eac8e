' Binds an entry's detail panels: the versions list, the change log and a repeater of its custom
' attributes. Page_Load calls DataBind, and the _dataBound flag turns any later call in the same
' request into a no-op. Each child control receives EntryId, Entry and the module configuration
' before its own DataBind runs.
Imports Welnovel.DNN.Modules.DMX.Common.Utilities


Namespace Controls

Partial Class Details
    Inherits UI.DetailsBase

#Region "Private Members"
    Private _localResourcefile As String
    ''' <summary>
    ''' Guards against a second bind when DataBind is also called from outside after Page_Load.
    ''' </summary>
    Private _dataBound As [Boolean] = False
#End Region

#Region "Public Properties"
    Public ReadOnly Property LocalResourceFile() As String
        Get
            Return _localResourcefile
        End Get
    End Property

#End Region

#Region "Private Methods"
    Private Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        DataBind()
    End Sub
#End Region

#Region "Public Overrides Methods"
    Public Overrides Sub DataBind()
        If _dataBound = False Then
            ' The path joins the control's template directory, the platform's local resource
            ' folder name and "Details".
            _localResourcefile = Me.TemplateSourceDirectory & "/" & DotNetNuke.Services.Localization.Localization.LocalResourceDirectory & "/" & "Details"

            'Bind Versions with module properties
            With ctlVersions
                .EntryId = EntryId
                .Entry = Entry
                .ModuleConfiguration = ModuleConfiguration
                ' The configuration is set on both ModuleConfiguration and ModuleContext, so the
                ' child control sees it through either one.
                .ModuleContext.Configuration = ModuleConfiguration
                .DataBind()
            End With

            With ctlLog
                .EntryId = EntryId
                .Entry = Entry
                .ModuleConfiguration = ModuleConfiguration
                .ModuleContext.Configuration = ModuleConfiguration
                .DataBind()
            End With

            With rpAttributes
                .DataSource = Entry.CustomAttributes
                .DataBind()
            End With
            _dataBound = True
        End If
    End Sub
#End Region

End Class

End Namespace
