Namespace UI

    ''' <summary>
    ''' ViewSettingsBase is a base class exposing common Settings loading methods for use with View Settings controls
    ''' </summary>
    ''' <remarks></remarks>
    Public MustInherit Class ViewSettingsBase
        Inherits ModuleBase

        ' Abstract methods to exposing loading and saving of settings
        Public MustOverride Sub LoadSettings(settings As Common.Settings.ModuleSettings)
        ''' <summary>
        ''' ByRef lets an implementation replace the settings object, not only change its values.
        ''' </summary>
        Public MustOverride Sub WriteSettings(ByRef settings As Common.Settings.ModuleSettings)

    End Class

End Namespace
