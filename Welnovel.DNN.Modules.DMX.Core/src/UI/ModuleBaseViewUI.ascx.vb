Namespace UI

    Public MustInherit Class ModuleBaseViewUI
        Inherits ModuleBase

        ''' <summary>
        ''' Defaults to empty, and views override it with their own control name.
        ''' </summary>
        Public Overridable Property SettingsControl As String = ""  ' A control name for a control that handles the settings display and functionality for the current view

    End Class
End Namespace
