' Adds a geoprocessing tool that takes a DEM and a stream feature layer, runs StreamLinesQC over
' them with a configured step size, and writes an adjusted stream line output. ParameterInfo
' builds the four tool parameters and stores each one's position in an index field. Validate,
' Execute and UpdateParameters read parameters and messages through those fields, so ParameterInfo
' must run first, and its order must match the fields. Execute checks the Spatial Analyst license
' and validates the inputs, filling invalid ones from project configuration defaults. It then
' resolves tagged ApLayers, runs the QC routine and sets the output paths. The project manager
' (m_apProgMgr) and config node name are shared across calls: they are taken from the open map
' when available, otherwise loaded from ArcHydroTools.xml.
Imports System
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.ArcCatalog
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geometry
Imports System.Runtime.InteropServices.Marshal
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.PRIREFEN.ArcHM
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.GISXDE.ArcGISCommun
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApHydro.RasterHelper
''' <summary>
''' The class is COM-visible with a fixed GUID so the geoprocessing framework can create it; the
''' string returned by Name must match the one FullName passes to the function factory.
''' </summary>
<ComVisible(True)> _
<Guid("0A7E0C8E-9272-43F4-A6F1-A104B462F006")> _
Public Class AHStreamQC : Implements IGPFunction2

#Region "class_local_variables"
    Private m_metaDataFile As String = "StreamQC_archydro.xml"
    ''' <summary>
    ''' Returned through the Integer HelpContext property; the value is below 2^31, so the narrowing
    ''' conversion keeps it intact.
    ''' </summary>
    Private m_helpContextID As Int64 = 60030101
    ''' <summary>
    ''' Created lazily in ParameterInfo; Validate and Execute call it without a null check, so they
    ''' rely on ParameterInfo having already run.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' First filled by ParameterInfo, then replaced by the live parameter values in
    ''' UpdateParameters; InternalValidate receives it as the reference parameter set.
    ''' </summary>
    Private m_parameters As IArray
    ''' <summary>
    ''' Taken from the open map when GetProgMgrInMap finds one; otherwise a new manager is built and
    ''' loaded from ArcHydroTools.xml.
    ''' </summary>
    Private m_apProgMgr As ApProgworkMgr
    Private m_ahdName As String
    Private m_ahProjName As String
    Private m_geoProcessor As GeoProcessor = New GeoProcessor
    ''' <summary>
    ''' Assigned only when LoadXml runs; otherwise it is passed unchanged to GetProgMgrInMap and the
    ''' configuration lookups.
    ''' </summary>
    Private m_configNodeName As String
    ''' <summary>
    ''' Positions of each parameter in the parameter array, set as ParameterInfo adds them (0 to 3);
    ''' Execute and UpdateParameters index both parameters and validation messages by these values.
    ''' </summary>
    Dim m_DEMIndex As Integer
    Dim m_streamIndex As Integer
    Dim m_DrainageLineIndex As Integer
    Dim m_outOCIndex As Integer

    Dim cApLayers As ApLayers
    Dim i As Integer
#End Region
#Region "ArcToolboxOverrides"
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Return "StreamQC"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Stream QC"
        End Get
    End Property

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            Dim pFuncName As IGPFunctionName
            Dim pName As IName
            Try
                ' Looks the function up by the same string that Name returns; any failure is
                ' swallowed and the property returns Nothing.
                pFuncName = CType(New AHGPFunctionFactory(), IGPFunctionFactory).GetFunctionName("StreamQC")
                pName = CType(pFuncName, IName)
                Return pName
            Catch
            End Try
            Return Nothing
        End Get
    End Property

    Public Function GetRenderer(ByVal gpParam As IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    ''' <summary>
    ''' Always reports licensed; the Spatial Analyst license is checked at the start of Execute
    ''' instead.
    ''' </summary>
    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            ' Each call rebuilds the whole array and re-resolves the manager; if anything throws,
            ' the error is logged and the property falls through to return Nothing.
            Try
                'create gputilities and prog manager
                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New GPUtilities
                End If
                'ap prog manager
                m_apProgMgr = GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgworkMgr
                    ' Fallback path: the configuration is loaded from the application folder, and
                    ' LoadXml supplies the node name used by every later lookup.
                    m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    ' Project name derived from the map element, passed to GetApLayer so defaults
                    ' come from this map's project.
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If
                Dim [paramArray] As IArray = New ESRI.ArcGIS.esriSystem.ArrayClass

                Dim param As IGPParameterEdit3 = New GPParameter
                Dim outParam As IGPParameterEdit3 = New GPParameter

                Dim apLyr As ApLayer
                Dim dataset As String
                ' The configured vector location is passed only to the output parameter, so its
                ' default path lands in that workspace; the inputs get an empty path.
                dataset = m_apProgMgr.GetVectorLocation(m_configNodeName, "")
                'input the DEM

                apLyr = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DEM", dataset, True, ApLayer.ApLayerType.ApGeoDataset, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApNone, ApLayer.ApHas.ApNone, Nothing)
                ' Default DEM comes from the configuration tag "DEM"; it becomes required input 0.
                param = GetGPParameterFromApLayer("", apLyr, "in_dem_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                [paramArray].Add(param)
                m_DEMIndex = 0
                'input the sream to be adjusted
                apLyr = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Stream", dataset, True, ApLayer.ApLayerType.ApGeoDataset, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApNone, ApLayer.ApHas.ApNone, Nothing)
                param = GetGPParameterFromApLayer("", apLyr, "in_stream_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                [paramArray].Add(param)
                m_streamIndex = 1
                'output drainage line
                apLyr = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "StreamQC", dataset, True, ApLayer.ApLayerType.ApGeoDataset, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApNone, ApLayer.ApHas.ApNone, Nothing)
                ' The output uses the "StreamQC" tag; Execute later looks the resolved layer up by
                ' that same tag to report its final path.
                outParam = GetGPParameterFromApLayer(dataset, apLyr, "out_adjusted_stream_line", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                [paramArray].Add(outParam)
                m_DrainageLineIndex = 2
                'output OC
                outParam = New GPParameter
                outParam.Name = "out_objectclass"
                outParam.DisplayName = "Output Feature Class/Table Name"
                outParam.DataType = New GPFeatureLayerType
                outParam.Value = New GPFeatureLayer
                outParam.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                outParam.Enabled = True
                outParam.ParameterType = esriGPParameterType.esriGPParameterTypeDerived
                [paramArray].Add(outParam)
                m_outOCIndex = 3

                Return [paramArray]
            Catch ex As Exception
                ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Finally
                ' Forcing a collection and waiting for finalizers lets unreachable COM wrappers
                ' release their references before control returns to the framework.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Try
            ' if the parameters are nothing create parameters

            If m_parameters Is Nothing Then
                ' Parameters are built lazily on the first Validate call and reused afterwards.
                m_parameters = Me.ParameterInfo
            End If

            If updateValues Then
                ' Only when the framework asks for updated values; this also swaps m_parameters
                ' for the live values.
                UpdateParameters(paramvalues, envMgr)
            End If

            ' internally validate
            Dim validateMsgs As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            ' Messages pass through UpdateMessages before being returned unchanged.
            UpdateMessages(paramvalues, envMgr, validateMsgs)

            Return validateMsgs

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            ' Any exception becomes a fresh message set holding one error, so the dialog shows the
            ' failure instead of the exception propagating.
            Dim errMsgs As IGPMessages = New GPMessagesClass
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try
    End Function

    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Dim errMsg As String = Nothing
        Dim validateMsgs As IGPMessages
        Dim hasError As Boolean = False
        Dim pParam As IGPParameter
        Dim apLyr As ApLayer
        Dim pGPValue As IGPValue
        Dim outStreamValue As IGPValue
        Dim outStreamParam As IGPParameter
        Dim dataset As String = Nothing
        Try
            ' An empty errMsg means the license is available; otherwise the tool stops before
            ' reading any parameter.
            RasterHelper.CheckSpatialAnalystLicense(errMsg)
            If errMsg <> "" Then
                message.AddError(2, errMsg)
                Return
            End If

            ' internally validate
            validateMsgs = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            ' This first pass only notes whether any error exists; the per-parameter checks below
            ' decide what to repair.
            If validateMsgs.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                hasError = True
            End If

            'ap prog manager
            m_apProgMgr = GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            Dim demValue As IGPValue
            Dim streamValue As IGPValue
            Dim streamParam As IGPParameter
            Dim streamFC As IFeatureClass
            Dim gpValues As Hashtable
            Dim inLayers As ApLayers
            Dim apFld As ApField
            Dim spatialRef As ISpatialReference
            Dim outLayers As ApLayers
            Dim stepSize As String
            Dim outOCParam As IGPParameter
            Dim outOCValue As IGPValue
            ' Same fallback as in ParameterInfo, repeated because Execute can run in a different
            ' context from the dialog.
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            'fill in default values for invalid inputs
            If validateMsgs.GetMessage(m_DEMIndex).IsError() Then
                ' InternalValidate returns one message per parameter, so the DEM message is read
                ' at m_DEMIndex; an invalid DEM is replaced with the configured default DEM layer,
                ' and hasError forces a second validation.
                pParam = CType(paramvalues.Element(m_DEMIndex), IGPParameter)
                m_gpUtilities.UnpackGPValue(pParam)
                apLyr = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DEM", dataset, True, ApLayer.ApLayerType.ApGeoDataset, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApNone, ApLayer.ApHas.ApNone, Nothing)
                pGPValue = GPValueFromApLayer(dataset, apLyr, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pGPValue, pParam)
                hasError = True
            End If
            ' Same repair for the stream input, using the "Stream" configuration tag.
            If validateMsgs.GetMessage(m_streamIndex).IsError() Then
                pParam = CType(paramvalues.Element(m_streamIndex), IGPParameter)
                m_gpUtilities.UnpackGPValue(pParam)
                apLyr = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Stream", dataset, True, ApLayer.ApLayerType.ApGeoDataset, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApNone, ApLayer.ApHas.ApNone, Nothing)
                pGPValue = GPValueFromApLayer(dataset, apLyr, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pGPValue, pParam)
                hasError = True
            End If

            If hasError Then
                ' Re-validation happens only when a default was substituted; otherwise the first
                ' results stand.
                validateMsgs = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            End If

            ' Reset so hasError now reflects only the final results: for example, an invalid DEM
            ' with a configured default passes here, while one without a default yields the
            ' in_dem_raster error and stops the tool.
            hasError = False
            If validateMsgs.GetMessage(m_DEMIndex).IsError() Then
                message.AddError(2, "in_dem_raster not defined properly.")
                hasError = True
            End If
            If validateMsgs.GetMessage(m_streamIndex).IsError() Then
                message.AddError(2, "in_stream_features not defined properly.")
                hasError = True
            End If
            If hasError Then
                Return
            End If

            'input values
            pParam = CType(paramvalues.Element(m_DEMIndex), IGPParameter)
            demValue = m_gpUtilities.UnpackGPValue(pParam)
            streamParam = CType(paramvalues.Element(m_streamIndex), IGPParameter)
            streamValue = m_gpUtilities.UnpackGPValue(streamParam)
            ' streamFC decoded here is overwritten later by the feature class of the resolved
            ' layer.
            m_gpUtilities.DecodeFeatureLayer(streamValue, streamFC, Nothing)

            'output value
            outStreamParam = CType(paramvalues.Element(m_DrainageLineIndex), IGPParameter)
            outStreamValue = m_gpUtilities.UnpackGPValue(outStreamParam)

            'build the layer collection
            gpValues = New Hashtable
            ' Layers are described by tag, and the hashtable maps each tag to its GP value;
            ' GetApLayersByGPValueCollection pairs them by these tags, so tag names must match.
            inLayers = New ApLayers
            apLyr = inLayers.Create("DEM", True)
            inLayers.Add(apLyr, apLyr.TagName)
            gpValues.Add(apLyr.TagName, demValue)

            apLyr = inLayers.Create("Stream", True)
            inLayers.Add(apLyr, apLyr.TagName)
            With apLyr.Fields
                ' The stream layer declares its required attribute fields, each created with
                ' ApFieldCreateIfMissing; only QCVALUE is given an explicit type (integer).
                apFld = .Create("QCVALUE", ApField.ApFieldMustExist.ApFieldCreateIfMissing)
                apFld.FieldType = esriFieldType.esriFieldTypeInteger
                .Add(apFld, apFld.TagName)
                apFld = .Create("HYDROID", ApField.ApFieldMustExist.ApFieldCreateIfMissing)
                .Add(apFld, apFld.TagName)
                apFld = .Create("GRIDID", ApField.ApFieldMustExist.ApFieldCreateIfMissing)
                .Add(apFld, apFld.TagName)
                apFld = .Create("NEXTDOWNID", ApField.ApFieldMustExist.ApFieldCreateIfMissing)
                .Add(apFld, apFld.TagName)
                apFld = .Create("FROMNODE", ApField.ApFieldMustExist.ApFieldCreateIfMissing)
                .Add(apFld, apFld.TagName)
                apFld = .Create("TONODE", ApField.ApFieldMustExist.ApFieldCreateIfMissing)
                .Add(apFld, apFld.TagName)
                apFld = .Create("FEATUREID", ApField.ApFieldMustExist.ApFieldCreateIfMissing)
                .Add(apFld, apFld.TagName)
            End With
            gpValues.Add(apLyr.TagName, streamValue)

            ' The output layer is created with False where both inputs use True; its tag is used
            ' again when the output paths are set.
            apLyr = inLayers.Create("StreamQC", False)
            inLayers.Add(apLyr, apLyr.TagName)
            gpValues.Add(apLyr.TagName, outStreamValue)

            ' The DEM's spatial reference is handed to layer resolution, so the DEM value must
            ' implement IDEGeoDataset or the cast throws into the outer Catch.
            spatialRef = CType(demValue, IDEGeoDataset).SpatialReference
            outLayers = GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, inLayers, gpValues, errMsg, spatialRef, "", False)
            If errMsg <> "" Then
                message.AddError(2, errMsg)
                Return
            End If
            If errMsg <> "" Then
                message.AddError(2, errMsg)
                Return
            End If

            ' The stream feature class is taken from the resolved layer, not from the value
            ' decoded earlier.
            streamFC = CType(outLayers.GetApLayerByTagName("Stream").pLayer, IFeatureLayer).FeatureClass

            'step size
            stepSize = m_apProgMgr.GetFunctionParam(m_configNodeName, "BurnStreamSlope", "StepSize", "", "")
            ' The step size comes from the BurnStreamSlope function settings; empty or non-numeric
            ' text falls back to 0.5 (e.g. "" gives 0.5, "abc" gives 0.5, "1.5" is kept). It is
            ' then normalised by ParseNumberWithRegionalSettingsDelimiter before CDbl parses it.
            stepSize = CStr(IIf(stepSize = "", 0.5, stepSize))
            stepSize = CStr(IIf(IsNumeric(stepSize), stepSize, 0.5))
            stepSize = ParseNumberWithRegionalSettingsDelimiter(stepSize)
            ' Echoes both the normalised text and the parsed double, which exposes any
            ' decimal-separator mismatch in the log.
            message.AddMessage("Stepsize: " & stepSize & " " & CDbl(stepSize))

            ' Debug level is read from configuration before the routine runs.
            ApConfigBasic.ProgDebugLevel = m_apProgMgr.GetProgDebug(m_configNodeName, "")
            ' StreamLinesQC works on the resolved layers and reports failure through errMsg rather
            ' than by throwing.
            StreamLinesQC(outLayers, CDbl(stepSize), trackcancel, message, errMsg, ApConfig.AppDebugLevel)
            If errMsg <> "" Then
                message.AddError(2, errMsg)
                Return
            End If

            'set the outputs
            outOCParam = CType(paramvalues.Element(m_outOCIndex), IGPParameter)
            ' The derived output points at the resolved stream feature class path.
            apLyr = outLayers.GetApLayerByTagName("Stream")
            outOCValue = m_gpUtilities.CreateParameterValue(apLyr.FullDataPathFC, New GPFeatureLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
            m_gpUtilities.PackGPValue(outOCValue, outOCParam)

            apLyr = outLayers.GetApLayerByTagName("StreamQC")
            ' The adjusted stream output gets the path produced by layer resolution, both as text
            ' and as a newly packed value, replacing whatever the user entered.
            outStreamParam.Value.SetAsText(apLyr.FullDataPathFC)
            outStreamValue = m_gpUtilities.CreateParameterValue(apLyr.FullDataPathFC, New GPFeatureLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
            m_gpUtilities.PackGPValue(outStreamValue, outStreamParam)
            Return
        Catch ex As Exception
            ' The full exception text, including the stack trace, goes to the tool messages.
            message.AddError(2, ex.ToString)
            Return
        Finally
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()
        End Try
    End Sub

    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            If CType(Messages, IGPMessage).IsError Then
            End If

        Catch ex As Exception
            ' Exceptions here are only logged, so Validate still returns its messages.
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub


    'Adding control
    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try
            ' Later InternalValidate calls in Validate and Execute use these live values as the
            ' reference parameter set.
            m_parameters = paramvalues
            Dim pParam As IGPParameter
            Dim pGPValue As IGPValue
            pParam = CType(paramvalues.Element(m_streamIndex), IGPParameter)
            pGPValue = m_gpUtilities.UnpackGPValue(pParam)

            ' Runs only when a stream input is set; decoding works on a clone so the parameter's
            ' own value is not disturbed.
            If Not pGPValue.IsEmpty() Then
                Dim newVal As IGPValue = CType(CType(pGPValue, IClone).Clone, IGPValue)
                If Not (m_gpUtilities.DecodeDETable(newVal) Is Nothing) Then
                    ' When the input decodes as a table, the stream input and the derived output
                    ' parameter are passed to UpdateOutputDETableWithInput.
                    Dim outParam As IGPParameter = paramvalues.Element(m_outOCIndex)
                    UpdateOutputDETableWithInput(pParam, outParam)
                End If
            End If

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try

    End Sub
#End Region
End Class
