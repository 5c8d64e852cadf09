Namespace My

    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "11.0.0.0"),  _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()),MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("http://gisserver.example/arcgis/services/CUAHSI_NWISDV/MapServer")>  _
        Public ReadOnly Property ESRI_PRIREFEN_DalroNo_ValdeRo_CUAHSI_NWISDV_MapServer() As String
            Get
                Return CType(Me("ESRI_PRIREFEN_DalroNo_ValdeRo_CUAHSI_NWISDV_MapServer"),String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("http://water.sdsc.edu/wateroneflow/NWIS/DailyValues.asmx")>  _
        Public ReadOnly Property ESRI_PRIREFEN_DalroNo_edu_sdsc_water_WaterOneFlow() As String
            Get
                Return CType(Me("ESRI_PRIREFEN_DalroNo_edu_sdsc_water_WaterOneFlow"),String)
            End Get
        End Property
    End Class
End Namespace
