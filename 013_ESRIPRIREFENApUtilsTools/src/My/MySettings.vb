' The project's settings (its settings file is not in the tree): the address of the HydroOp web
' service the proxy in ApHydroWS/Reference.vb calls. It points at this machine; a host's
' configuration (applicationSettings) may set another.
Namespace My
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
         Global.System.Configuration.DefaultSettingValueAttribute("http://127.0.0.1:8013/ApHydroWS/HydroOp.asmx")>
        Public ReadOnly Property ApUtilsTools_ApHydroWS_HydroOp() As String
            Get
                Return CType(Me("ApUtilsTools_ApHydroWS_HydroOp"), String)
            End Get
        End Property
    End Class
End Namespace
