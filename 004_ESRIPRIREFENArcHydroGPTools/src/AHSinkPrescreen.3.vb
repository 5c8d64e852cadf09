' Runs a sink-prescreening operation on a raw DEM as a geoprocessing tool. It reads the Arc Hydro
' document and project names from the geoprocessor environment, loads the configuration, and
' builds four parameters whose defaults come from configured layers: input raw DEM, minimum
' drainage area, output pre-fill DEM raster and output sink raster. Validate and Execute both run
' the framework's internal validation; when the first message is an error, they pack the
' configured RawDEM value into parameter 0 and validate again. Execute then pairs the parameter
' values with tagged layers, calls the hydro operation, saves the configuration node back to the
' document, and adds both outputs to the map when allowed. Validate and Execute rely on
' ParameterInfo having set m_gpUtilities and the configuration fields, and Execute uses the
' m_parameters that Validate caches.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports System.Runtime.InteropServices
Imports ESRI.PRIREFEN.ApHydro

''' <summary>
''' The three GUIDs give the COM class, interface and event identifiers, so changing them breaks
''' existing registrations.
''' </summary>
<ComClass("5e49c56f-1569-4be0-9a78-e740c710db8e", "0f38bb62-3165-4e22-97e4-936d93429baa", "bc597a79-a6bd-475e-8939-73db04480eb7")> _
<ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHSinkPrescreen")> _
Public Class AHSinkPrescreen
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction

    ''' <summary>
    ''' Created only inside ParameterInfo, so Validate and Execute fail if that property has not
    ''' been read first.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities

    Private m_geoProcessor As IGeoProcessor

    ''' <summary>
    ''' Parameter definitions cached by Validate and reused by Execute, so the configuration is not
    ''' reloaded on every validation pass.
    ''' </summary>
    Private m_parameters As IArray

    Private m_metaDataFile As String = "SinkPrescreen_archydro.xml"
    ''' <summary>
    ''' Returned by HelpContext together with HelpFile to locate this tool's help topic.
    ''' </summary>
    Private m_helpContextID As Long = 60030013

    ''' <summary>
    ''' These four fields hold the loaded configuration; ParameterInfo sets them and Execute reloads
    ''' them before running.
    ''' </summary>
    Private m_apProgMgr As ApFramework9.ApProgWorkMgr
    Private m_configNodeName As String
    Private m_ahdName As String
    Private m_ahProjName As String


    Public Sub New()

        ' The geoprocessor is used only to read the "ahdocument" and "ahprojectname" environment
        ' values.
        m_geoProcessor = New GeoProcessor
    End Sub

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "SinkPrescreen"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Sink Prescreening"
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            ' Any failure while loading the configuration or building parameters makes the
            ' property return Nothing instead of raising an error.
            Try
                m_gpUtilities = New GPUtilities

                m_ahdName = m_geoProcessor.GetEnvironmentValue("ahdocument")
                m_ahProjName = m_geoProcessor.GetEnvironmentValue("ahprojectname")
                ' The value returned by CheckAndCreateAHD replaces the environment value and is
                ' the document that LoadXml reads.
                m_ahdName = ApConfigGP.CheckAndCreateAHD(m_ahdName)
                m_apProgMgr = New ApFramework9.ApProgWorkMgr
                ' The returned node name is passed to every later GetApLayer call and, in Execute,
                ' to SaveNode2File.
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)


                Dim [paramArray] As IArray = New ESRI.ArcGIS.esriSystem.ArrayClass

                Dim apLayer As ApFramework9.ApLayer
                Dim ahLayerName As String

                ' ahLayerName receives the configured layer name; the input passes "" as the
                ' default name, while each output below passes the name it received.
                apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "RawDEM", ahLayerName)
                Dim inparam As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit
                inparam = ApConfigGP.GetGPParameterFromApLayer("", apLayer, "in_rawdem_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                [paramArray].Add(inparam)

                ' Defaults to 0, and the domain's inclusive lower limit of 0 accepts 0 but fails
                ' validation for any negative area.
                Dim area As New ESRI.ArcGIS.Geoprocessing.GPDouble
                area.Value = 0
                Dim area_domain As New ESRI.ArcGIS.Geoprocessing.GPNumericDomain
                area_domain.LowLimit = 0
                area_domain.LowLimitInclusive = True
                inparam = New GPParameter
                With inparam
                    .Name = "prescreen_area"
                    .DisplayName = "Minimum drainage area for potential sinks"
                    .DataType = New GPDoubleType
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .Value = area
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                    .Domain = area_domain
                End With
                ' Parameter order is fixed: indexes 0 to 3 are read by position in Validate and
                ' Execute.
                [paramArray].Add(inparam)

                Dim outparam As IGPParameterEdit
                apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "PreFillDEM", ahLayerName)
                outparam = ApConfigGP.GetGPParameterFromApLayer(ahLayerName, apLayer, "out_prefildem_raster", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                [paramArray].Add(outparam)

                apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Sink", ahLayerName)
                outparam = ApConfigGP.GetGPParameterFromApLayer(ahLayerName, apLayer, "out_sink_raster", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                [paramArray].Add(outparam)

                ParameterInfo = [paramArray]
            Catch ex As Exception
                ParameterInfo = Nothing
            End Try
        End Get
    End Property

    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Try
            ' ParameterInfo reloads the configuration each time it runs, so the definitions are
            ' built once and cached.
            If m_parameters Is Nothing Then
                m_parameters = Me.ParameterInfo
            End If

            Dim gpMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            Dim gpMessage As IGPMessage
            ' Only message 0 is inspected for the raw DEM fallback; errors on other parameters do
            ' not trigger it.
            gpMessage = gpMessages.GetMessage(0)
            Dim ReComputeOptionalAfterRequired As Boolean

            If gpMessage.IsError Then
                'initialize the variable to the default value
                Dim tmpParam As IGPParameter
                Dim tmpValue As IGPValue

                ' The current value of parameter 0 is overwritten with the configured RawDEM layer
                ' value, and the next validation checks that value instead.
                tmpParam = paramvalues.Element(0)
                tmpValue = m_gpUtilities.UnpackGPValue(tmpParam)

                Dim ex_apLayer As ApFramework9.ApLayer
                Dim ex_ahLayerName As String
                ex_apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "RawDEM", ex_ahLayerName)
                Dim ex_Value As IGPValue = ApConfigGP.GPValueFromApLayer(ex_ahLayerName, ex_apLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(ex_Value, tmpParam)
                ReComputeOptionalAfterRequired = True
            End If

            If ReComputeOptionalAfterRequired Then
                gpMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            End If

            ' Outputs are updated only when no error remains and the input DEM is not empty.
            If gpMessages.MaxSeverity < esriGPMessageSeverity.esriGPMessageSeverityError Then
                Dim tmpParam As IGPParameter
                Dim tmpValue As IGPValue

                tmpParam = paramvalues.Element(0)
                tmpValue = m_gpUtilities.UnpackGPValue(tmpParam)

                If Not tmpValue.IsEmpty Then
                    tmpParam = paramvalues.Element(2)
                    Dim pArcValue As IGPValue
                    pArcValue = m_gpUtilities.UnpackGPValue(tmpParam)

                    ' Each output value is passed with the input DEM value to
                    ' UpdateOutputProperties and then packed back into its parameter, so the
                    ' outputs follow the chosen input.
                    ApConfigGP.UpdateOutputProperties(envMgr, tmpValue, pArcValue)
                    m_gpUtilities.PackGPValue(pArcValue, tmpParam)

                    tmpParam = paramvalues.Element(3)

                    Dim outGPValue As IGPValue
                    outGPValue = m_gpUtilities.UnpackGPValue(tmpParam)
                    ApConfigGP.UpdateOutputProperties(envMgr, tmpValue, outGPValue)
                    m_gpUtilities.PackGPValue(outGPValue, tmpParam)
                End If
            End If

            Return gpMessages
        Catch ex As Exception
            ' Exceptions become a single error message with code 2, so the dialog shows the error
            ' instead of failing.
            Dim errMessages As IGPMessages = New GPMessages
            errMessages.AddError(2, ex.Message)
            Return errMessages
        End Try
    End Function

    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute

        Try
            Dim tmpArg As String

            'Confirm Validation
            Dim gpMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            Dim ReComputeOptionalAfterRequired As Boolean
            ' Any error from any parameter forces a second validation, even when message 0 is not
            ' itself an error.
            If gpMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                ReComputeOptionalAfterRequired = True
            End If

            Dim gpMessage As IGPMessage
            gpMessage = gpMessages.GetMessage(0)

            If gpMessage.IsError Then
                'initialize the variable to the default value
                Dim tmpParam As IGPParameter
                Dim tmpValue As IGPValue

                tmpParam = paramvalues.Element(0)
                tmpValue = m_gpUtilities.UnpackGPValue(tmpParam)

                Dim ex_apLayer As ApFramework9.ApLayer
                Dim ex_ahLayerName As String
                ex_apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "RawDEM", ex_ahLayerName)
                Dim MyValue As IGPValue = ApConfigGP.GPValueFromApLayer(ex_ahLayerName, ex_apLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(MyValue, tmpParam)
                ReComputeOptionalAfterRequired = True

            End If

            If ReComputeOptionalAfterRequired Then
                gpMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            End If
            ' The flag is reset so that only an error still present on message 0 after the second
            ' validation stops the run.
            ReComputeOptionalAfterRequired = False

            gpMessage = gpMessages.GetMessage(0)
            If gpMessage.IsError Then
                message.AddError(2, "in_raw_dem not defined properly.")
                ReComputeOptionalAfterRequired = True
            End If

            If ReComputeOptionalAfterRequired Then
                Exit Sub
            End If

            'get parameter value
            Dim inparam As IGPParameter, out_prefill_param As IGPParameter, out_sink_param As IGPParameter
            Dim in_rawDemValue As IGPValue, prescreen_area_value As IGPValue, out_prefill_value As IGPValue, out_sink_value As IGPValue

            inparam = paramvalues.Element(0)
            in_rawDemValue = m_gpUtilities.UnpackGPValue(inparam)

            inparam = paramvalues.Element(1)
            prescreen_area_value = m_gpUtilities.UnpackGPValue(inparam)

            out_prefill_param = paramvalues.Element(2)
            out_prefill_value = m_gpUtilities.UnpackGPValue(out_prefill_param)

            out_sink_param = paramvalues.Element(3)
            out_sink_value = m_gpUtilities.UnpackGPValue(out_sink_param)

            ' The configuration is reloaded from the current environment, so the run and the node
            ' saved later use the document as it is now.
            m_ahdName = m_geoProcessor.GetEnvironmentValue("ahdocument")
            m_ahProjName = m_geoProcessor.GetEnvironmentValue("ahprojectname")
            m_ahdName = ApConfigGP.CheckAndCreateAHD(m_ahdName)
            m_apProgMgr = New ApFramework9.ApProgWorkMgr
            m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)

            Dim apHashtable As New Hashtable

            Dim aoLayer As ApFramework9.ApLayers, apLayer As ApFramework9.ApLayer
            aoLayer = New ApFramework9.ApLayers
            ' Creates one layer per tag, with True only for the input, and keys each parameter
            ' value by that tag in the hashtable for the mapping call.
            apLayer = aoLayer.Create("RawDEM", True, 0, 0, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False, "", "", "", "", 0, 0, "", True)
            aoLayer.Add(apLayer, apLayer.TagName)
            apHashtable.Add(apLayer.TagName, in_rawDemValue)

            apLayer = aoLayer.Create("PreFillDEM", False, 0, 0, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False, "", "", "", "", 0, 0, "", True)
            aoLayer.Add(apLayer, apLayer.TagName)
            apHashtable.Add(apLayer.TagName, out_prefill_value)

            apLayer = aoLayer.Create("Sink", False, 0, 0, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False, "", "", "", "", 0, 0, "", True)
            aoLayer.Add(apLayer, apLayer.TagName)
            apHashtable.Add(apLayer.TagName, out_sink_value)

            Dim outLayer As ApFramework9.ApLayers
            ' tmpArg receives error text; a non-empty result stops the run before any processing.
            outLayer = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, aoLayer, apHashtable, tmpArg)

            If tmpArg <> "" Then
                message.AddError(2, tmpArg)
                Exit Sub
            End If

            ' If the area text is empty, in_area stays 0; otherwise the text is converted
            ' implicitly, so "2.5" gives 2.5, and non-numeric text throws and is reported by the
            ' Catch block.
            Dim in_area As Double
            If prescreen_area_value.GetAsText() <> "" Then
                in_area = prescreen_area_value.GetAsText()
            End If

            ' Runs on the mapped layers with the prescreen area, the cancel tracker and the
            ' message list; any error text comes back through tmpArg.
            ESRI.PRIREFEN.ApHydro.ArcHydroOp.SinkPreScreen(outLayer, in_area, 0, trackcancel, message, tmpArg)

            If tmpArg <> "" Then
                message.AddError(2, tmpArg)
                Exit Sub
            End If

            ' The configuration node is written back to the document only after the operation
            ' returns no error.
            m_apProgMgr.pXMLMgr.SaveNode2File(m_ahdName, m_configNodeName)

            'output
            'Prepare the Output Message
            If m_gpUtilities.CanAddToMap Then
                apLayer = outLayer.GetApLayerByTagName("PreFillDEM")
                out_prefill_value = m_gpUtilities.CreateParameterValue(apLayer.TargetLocation & "\" & apLayer.Name, New GPRasterLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)

                m_gpUtilities.PackGPValue(out_prefill_value, out_prefill_param)
                m_gpUtilities.AddToMap(out_prefill_value, apLayer.Name, False, Nothing)
                out_prefill_param.Value.SetAsText(apLayer.TargetLocation & "\" & apLayer.Name)

                apLayer = outLayer.GetApLayerByTagName("Sink")
                out_sink_value = m_gpUtilities.CreateParameterValue(apLayer.TargetLocation & "\" & apLayer.Name, New GPRasterLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)

                m_gpUtilities.PackGPValue(out_sink_value, out_sink_param)
                m_gpUtilities.AddToMap(out_sink_value, apLayer.Name, False, Nothing)
                out_sink_param.Value.SetAsText(apLayer.TargetLocation & "\" & apLayer.Name)
            End If

        Catch ex As Exception
            ' ex.ToString is used instead of ex.Message, so the stack trace also appears in the
            ' tool messages.
            message.AddError(2, ex.ToString)
        Finally
        End Try
    End Sub

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Dim pFnc As IGPFunctionFactory
            pFnc = New AHGPFunctionFactory
            ' Looks up the function name under the same "SinkPrescreen" string returned by Name,
            ' so the two must match.
            Return DirectCast(pFnc.GetFunctionName("SinkPrescreen"), IName)
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            Return "Arc_Hydro_toc.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            ' Returning Nothing means the tool provides no custom dialog.
            Return Nothing
        End Get
    End Property
End Class
