' The part's own settings (My.Settings): the search terms offered in frmRegWork's search box.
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
         Global.System.Configuration.DefaultSettingValueAttribute("BRINODOR,HECGEORAS,ArcHydroTools,ALL,CUSTOMIZE")>
        Public ReadOnly Property Strings2Search() As String
            Get
                Return CType(Me("Strings2Search"), String)
            End Get
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module MySettingsProperty
        Friend ReadOnly Property Settings() As Global.ESRI.PRIREFEN.ApRegWork.My.MySettings
            Get
                Return Global.ESRI.PRIREFEN.ApRegWork.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
