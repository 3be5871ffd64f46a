Option Strict Off
Option Explicit On

Namespace My

    ''' <summary>
    ''' The service's application settings: the ReWiDe web service address the client starts with
    ''' (GoPlusServiceReWiDe sets the real one from sp_ParamRwd_Key before each call).
    ''' </summary>
    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),
         Global.System.Configuration.DefaultSettingValueAttribute("http://localhost/ReWiDeWs.asmx")>
        Public ReadOnly Property GoPlusService_ReWiDe_PlusWebService() As String
            Get
                Return CType(Me("GoPlusService_ReWiDe_PlusWebService"), String)
            End Get
        End Property
    End Class
End Namespace
