Namespace My

    ' The settings class behind My.Settings (MySettingsProperty). The driver keeps no settings of its own.
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Public Shared ReadOnly Property [Default]() As MySettings = CType(Synchronized(New MySettings()), MySettings)
    End Class
End Namespace
