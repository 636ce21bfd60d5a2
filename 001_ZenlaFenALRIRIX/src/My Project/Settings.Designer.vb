Option Strict On
Option Explicit On

Namespace My

    ''' <summary>
    ''' The application settings of Settings.settings. The host program's config file overrides
    ''' them in its applicationSettings section "ZenlaFen.ALRIRIX.My.MySettings".
    ''' </summary>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        ''' <summary>The URL of the transaction-publishing web service.</summary>
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),
         Global.System.Configuration.DefaultSettingValueAttribute("http://localhost:8733/TransactionPublishingService")>
        Public ReadOnly Property ALRIRIX_TransactionPublishingService_TransactionPublishingService() As String
            Get
                Return CType(Me("ALRIRIX_TransactionPublishingService_TransactionPublishingService"), String)
            End Get
        End Property
    End Class

End Namespace
