Namespace My

    ''' <summary>
    ''' The application's settings (Settings.settings holds none yet); saved by the X button.
    ''' </summary>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module MySettingsProperty

        Friend ReadOnly Property Settings() As Global.PCDMIS_ValviviaPBMS_Konverter.My.MySettings
            Get
                Return Global.PCDMIS_ValviviaPBMS_Konverter.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
