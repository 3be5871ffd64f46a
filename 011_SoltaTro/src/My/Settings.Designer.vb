Namespace My

    ''' <summary>
    ''' The project's settings: the address the SdI exchange service client starts with. The code
    ''' then points it at the company's UrlSync.
    ''' </summary>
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
         Global.System.Configuration.DefaultSettingValueAttribute("http://127.0.0.1/FatSdiWeb.asmx")>
        Public ReadOnly Property SoltaTro_FatSdi_FatSdiWeb() As String
            Get
                Return CType(Me("SoltaTro_FatSdi_FatSdiWeb"), String)
            End Get
        End Property
    End Class
End Namespace
