Option Strict On
Option Explicit On

Namespace My

    ''' <summary>
    ''' Application settings; the web service's address is read from App.config.
    ''' </summary>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl), _
         Global.System.Configuration.DefaultSettingValueAttribute("http://localhost:8738/ws_esfa_mobile3_8.asmx")> _
        Public ReadOnly Property wa_bo_sender_ws_esfa_mobile_ws_esfa_mobile3_8() As String
            Get
                Return CType(Me("wa_bo_sender_ws_esfa_mobile_ws_esfa_mobile3_8"), String)
            End Get
        End Property

    End Class

End Namespace
