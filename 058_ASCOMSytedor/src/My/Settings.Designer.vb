Option Strict On
Option Explicit On

Namespace My

    ''' <summary>
    ''' The project's settings (My.Settings), kept per user: UserDefPos is the position that the control pad's
    ''' user-defined button shows and moves to.
    ''' </summary>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("10000")>
        Public Property UserDefPos() As String
            Get
                Return CType(Me("UserDefPos"), String)
            End Get
            Set
                Me("UserDefPos") = Value
            End Set
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module MySettingsProperty

        Friend ReadOnly Property Settings() As Global.ASCOM.Sytedor.My.MySettings
            Get
                Return Global.ASCOM.Sytedor.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
