' Implements a geoprocessing tool that takes a flow-direction raster and stream features and
' produces a stream-adjusted flow-direction raster, a stream-link raster and drainage-line
' features. ParameterInfo builds five parameters in a fixed order and records their positions in
' index fields, and UpdateParameters, Validate and Execute all read parameter values by position.
' The m_iInitTool flag switches ParameterInfo between cached placeholder parameters and parameters
' looked up in the project configuration; UpdateParameters flips it the first time it runs.
' Execute pairs each value with a layer definition, resolves these against the configuration,
' reads two numeric settings and passes everything to ArcHydroOp.FlowDirectionWithStreams, then
' may add the outputs to the map.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.WshpTools
''' <summary>
''' State kept in the fields below carries between ParameterInfo, UpdateParameters, Validate and
''' Execute when they run on the same instance, so the order of those calls matters.
''' </summary>
Public Class AHFlowDirectionWithStreams

    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2

    ''' <summary>
    ''' Fixed identifiers used to register the class, its interface and its events with COM;
    ''' changing them breaks an existing registration.
    ''' </summary>
    Public Const ClassId As String = "c16d5ce5-6e42-4cee-aa83-14bfe9b223fd"
    Public Const InterfaceId As String = "f80f7601-ffa9-4e94-be5f-45dd98931902"
    Public Const EventsId As String = "cc073603-cf0b-4e65-8fdd-4cb5c66944b4"

    ''' <summary>
    ''' Returned unchanged by MetadataFile.
    ''' </summary>
    Private m_metaDataFile As String = "FlowDirectionWithStreams_archydro.xml"
    ''' <summary>
    ''' Returned through CInt by HelpContext, so it must stay inside the Integer range or that
    ''' property throws an overflow.
    ''' </summary>
    Private m_helpContextID As Long = 60030022
    ''' <summary>
    ''' Created lazily in ParameterInfo only; Execute and UpdateParameters call it directly, so
    ''' ParameterInfo must have run on this instance first.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2 'thin layer above the native geoprocessor
    ''' <summary>
    ''' Starts as the definitions from ParameterInfo and is replaced by the live values in
    ''' UpdateParameters; Validate and Execute both hand whatever it holds to InternalValidate.
    ''' </summary>
    Private m_parameters As IArray 'for validation
    ''' <summary>
    ''' Used only to read AddOutputsToMap at the end of Execute.
    ''' </summary>
    Private m_geoProcessor As New GeoProcessor
    ''' <summary>
    ''' Full path of ArcHydroTools.xml under the application path, set only when no manager is found
    ''' in the map.
    ''' </summary>
    Private m_ahdName As String
    ''' <summary>
    ''' Map element name of the current project, set only when an existing manager is found in the
    ''' map; it is passed to every layer lookup.
    ''' </summary>
    Private m_ahProjName As String
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Filled from the return value of LoadXml and passed back into GetProgMgrInMap and every
    ''' configuration lookup.
    ''' </summary>
    Private m_configNodeName As String
    Private m_DrainageLineIndex As Integer
    Private m_flowDirIndex As Integer
    Private m_streamIndex As Integer
    Private m_streamSlopeFdrIndex As Integer
    Private m_strLinkIndex As Integer
    ''' <summary>
    ''' Stays -9999 until UpdateParameters first runs. Any non-zero value makes ParameterInfo build
    ''' placeholders without the configuration and cache them; zero makes it consult the
    ''' configuration on every call.
    ''' </summary>
    Private m_iInitTool As Integer = -9999
    ''' <summary>
    ''' Cache of the placeholder array, filled only while m_iInitTool is non-zero.
    ''' </summary>
    Private m_parametersInit As ESRI.ArcGIS.esriSystem.IArray

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Name = "FlowDirectionWithStreams"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            DisplayName = "Flow Direction with Streams"
        End Get
    End Property

    ''' <summary>
    ''' Builds the five parameter definitions. For each one it either looks up the configured layer
    ''' by tag name or makes a bare ApLayer with the same tag and a raster or feature type, then
    ''' converts that layer to a parameter with GetGPParameterFromApLayer.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Try
                Dim [paramArray] As IArray
                Dim StreamSlpFdrGridOut As IGPParameterEdit3
                Dim DrainageLineFCOut As IGPParameterEdit3
                Dim FlowDirGridIn As IGPParameterEdit3
                Dim StreamFCIn As IGPParameterEdit3
                Dim pApLayer As ApLayer
                Dim sError As String
                ' Lazy creation here is the only place the utilities object is made.
                If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilities
                ' In configured mode the manager is looked up in the map first; only when none
                ' exists is the XML loaded from disk, which also sets the node name used by later
                ' lookups.
                If m_iInitTool = 0 Then
                    m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                    If m_apProgMgr Is Nothing Then
                        m_apProgMgr = New ApProgworkMgr
                        m_ahdName = ApConfig.AppPath + "ArcHydroTools.xml"
                        m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                    Else
                        m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                    End If
                Else
                    ' In placeholder mode a previous build is reused. On the first call the cache
                    ' is still Nothing, so the code falls through and builds it.
                    If Not m_parametersInit Is Nothing Then
                        Return m_parametersInit
                    End If
                End If
                [paramArray] = New Array
                FlowDirGridIn = New GPParameter
                StreamSlpFdrGridOut = New GPParameter

                ' The same two-way choice repeats for every parameter: configured lookup when
                ' m_iInitTool is zero, otherwise a bare layer carrying only tag and type.
                If m_iInitTool = 0 Then
                    pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowDirGrid", sError, True, ApLayer.ApLayerType.ePRIREFEN_LayerType_Unknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ePRIREFEN_Has_Unknown, ApLayer.ApHas.ePRIREFEN_Has_Unknown, Nothing)
                Else
                    pApLayer = New ApLayer
                    pApLayer.TagName = "FlowDirGrid"
                    pApLayer.LayerType = ApLayer.ApLayerType.ePRIREFEN_LayerType_Raster
                End If
                ' m_iInitTool is passed on so the conversion can tell which mode built the layer.
                FlowDirGridIn = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_flowdir_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                [paramArray].Add(FlowDirGridIn)
                ' Must equal the parameter's position in the array, since UpdateParameters indexes
                ' paramvalues with it.
                m_flowDirIndex = 0

                If m_iInitTool = 0 Then
                    pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Stream", sError, True, ApLayer.ApLayerType.ePRIREFEN_LayerType_Unknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ePRIREFEN_Has_Unknown, ApLayer.ApHas.ePRIREFEN_Has_Unknown, Nothing)
                Else
                    pApLayer = New ApLayer
                    pApLayer.TagName = "Stream"
                    pApLayer.LayerType = ApLayer.ApLayerType.ePRIREFEN_LayerType_Feature
                End If
                StreamFCIn = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_stream_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                [paramArray].Add(StreamFCIn)
                m_streamIndex = 1

                If m_iInitTool = 0 Then
                    pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FdrStrAdj", sError, True, ApLayer.ApLayerType.ePRIREFEN_LayerType_Unknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ePRIREFEN_Has_Unknown, ApLayer.ApHas.ePRIREFEN_Has_Unknown, Nothing)
                Else
                    pApLayer = New ApLayer
                    pApLayer.TagName = "FdrStrAdj"
                    pApLayer.LayerType = ApLayer.ApLayerType.ePRIREFEN_LayerType_Raster
                End If
                StreamSlpFdrGridOut = ApConfigGP.GetGPParameterFromApLayer(sError, pApLayer, "out_streamadjusted_fdr_raster", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                [paramArray].Add(StreamSlpFdrGridOut)
                m_streamSlopeFdrIndex = 2

                If m_iInitTool = 0 Then
                    pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "StreamLink", sError, True, ApLayer.ApLayerType.ePRIREFEN_LayerType_Unknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ePRIREFEN_Has_Unknown, ApLayer.ApHas.ePRIREFEN_Has_Unknown, Nothing)
                Else
                    pApLayer = New ApLayer
                    pApLayer.TagName = "StreamLink"
                    pApLayer.LayerType = ApLayer.ApLayerType.ePRIREFEN_LayerType_Raster
                End If
                ' The variable is reused for the stream-link parameter; the earlier value is
                ' already in the array, so it is not lost.
                StreamSlpFdrGridOut = ApConfigGP.GetGPParameterFromApLayer(sError, pApLayer, "out_streamlink_raster", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                [paramArray].Add(StreamSlpFdrGridOut)
                m_strLinkIndex = 3

                If m_iInitTool = 0 Then
                    pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DrainageLine", sError, True, ApLayer.ApLayerType.ePRIREFEN_LayerType_Unknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ePRIREFEN_Has_Unknown, ApLayer.ApHas.ePRIREFEN_Has_Unknown, Nothing)
                Else
                    pApLayer = New ApLayer
                    pApLayer.TagName = "DrainageLine"
                    pApLayer.LayerType = ApLayer.ApLayerType.ePRIREFEN_LayerType_Feature
                End If
                DrainageLineFCOut = ApConfigGP.GetGPParameterFromApLayer(sError, pApLayer, "out_drainageline_features", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                [paramArray].Add(DrainageLineFCOut)
                m_DrainageLineIndex = 4
                ' Only placeholder builds are cached. Configured builds are rebuilt on every call
                ' so they reflect the current map and configuration.
                If Not m_iInitTool = 0 Then
                    m_parametersInit = [paramArray]
                End If
                Return [paramArray]
            Catch ex As Exception
                ' On failure the exception is logged and the property ends without a return value,
                ' so callers get Nothing.
                ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Finally
                ' Runs after every build, whether it succeeded or failed, to release COM objects
                ' held by the temporary layers.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Validation runs in three steps in this order: optional parameter update, framework
    ''' validation against m_parameters, then UpdateMessages on the same message set.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As IArray, _
        ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Try
            ' Ensures there are definitions to validate against when Validate runs before any
            ' UpdateParameters call.
            If m_parameters Is Nothing Then m_parameters = Me.ParameterInfo
            'call update parameters in case the user chose not to
            If updateValues = True Then UpdateParameters(paramvalues, envMgr)
            'internally validate the parameter values using the base class
            'i.e., checks whether any required parameters are null, 
            'the value type is invalid, or the value is otherwise incorrect
            Dim retVal As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            'update the parameter messages based on any additional validation requirements
            UpdateMessages(paramvalues, envMgr, retVal)
            Return retVal
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            ' Any exception becomes a single error message with code 2 carrying the full exception
            ' text, so the tool dialog still receives a message set.
            Dim errMessages As IGPMessages = New GPMessages
            errMessages.AddError(2, ex.ToString)
            Return errMessages
        End Try
    End Function

    ''' <summary>
    ''' Checks the Spatial Analyst licence, validates, fills empty inputs from the configuration,
    ''' revalidates, builds layer definitions for all five parameters, resolves them against the
    ''' configuration, and runs the flow-direction operation. Every failure path adds an error and
    ''' returns early without throwing.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As IArray, ByVal TrackCancel As ITrackCancel, _
        ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, _
        ByVal message As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute


        Try
            Dim strError As String
            ' The licence check reports through strError; any non-empty text stops the run before
            ' parameters are touched.
            Call RasterHelper.CheckSpatialAnalystLicense(strError)
            If Not strError = "" Then
                message.AddError(2, strError)
                Exit Sub
            End If

            Dim retVal As IGPMessages

            ' Validation without updating values; its messages are indexed by parameter position
            ' below.
            retVal = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)

            Dim bRecheck As Boolean
            ' An error at this point forces a second validation after the inputs may have been
            ' filled in.
            If retVal.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                bRecheck = True
            End If

            ' fill out default layers with input layer pApLayer, parameters in config.xml
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath + "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            Dim pGpParam As IGPParameter
            Dim pApLayer As ApLayer
            Dim pGPValue As IGPValue
            Dim sError As String

            ' An empty flow-direction input takes the FlowDirGrid layer configured for the
            ' project. Error text from the lookup goes to sError and is not reported here.
            If (retVal.GetMessage(0).IsError) AndAlso m_gpUtilities.UnpackGPValue(CType(paramvalues.Element(0), IGPParameter)).IsEmpty Then
                ' The configured layer is packed into the parameter itself, so the recheck below
                ' sees the filled value.
                pGpParam = paramvalues.Element(0)
                m_gpUtilities.UnpackGPValue(pGpParam)
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowDirGrid", sError, True, ApLayer.ApLayerType.ePRIREFEN_LayerType_Unknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ePRIREFEN_Has_Unknown, ApLayer.ApHas.ePRIREFEN_Has_Unknown, Nothing)
                pGPValue = ApConfigGP.GPValueFromApLayer(sError, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pGPValue, pGpParam)
                bRecheck = True
            End If

            ' An empty stream input likewise takes the configured Stream layer.
            If retVal.GetMessage(1).IsError AndAlso m_gpUtilities.UnpackGPValue(CType(paramvalues.Element(1), IGPParameter)).IsEmpty Then
                pGpParam = paramvalues.Element(1)
                m_gpUtilities.UnpackGPValue(pGpParam)
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Stream", sError, True, ApLayer.ApLayerType.ePRIREFEN_LayerType_Unknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ePRIREFEN_Has_Unknown, ApLayer.ApHas.ePRIREFEN_Has_Unknown, Nothing)
                pGPValue = ApConfigGP.GPValueFromApLayer(sError, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pGPValue, pGpParam)

                bRecheck = True
            End If
            'Updating parameters changes the retVal so that output errors no longer exist
            'because the output dirty area, so recheck in this case
            If bRecheck Then
                ' Only this later result decides whether the run continues.
                retVal = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            End If

            'only go forward if Validate has no errors
            bRecheck = False
            ' Only the messages for positions 0, 1 and 2 are tested; errors on positions 3 and 4
            ' do not stop the run here.
            If (retVal.GetMessage(0).IsError = True) Then
                message.AddError(2, "in_dem_raster not defined properly.")
                bRecheck = True
            End If
            If (retVal.GetMessage(1).IsError = True) Then
                message.AddError(2, "in_flowdir_raster not defined properly.")
                bRecheck = True
            End If
            If (retVal.GetMessage(2).IsError = True) Then
                message.AddError(2, "in_stream_features not defined properly.")
                bRecheck = True
            End If
            ' All three checks run before exiting, so every failing parameter is reported in one
            ' pass.
            If bRecheck Then Exit Sub

            'get values
            Dim pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter
            Dim FlowDirGridIn As IGPValue
            Dim StreamFCIn As IGPValue
            Dim StreamSlpFdrGridOut As IGPValue
            Dim DrainageLineFCOut As IGPValue
            Dim siStrmLnkRasOut As IGPValue

            ' Values are read by literal position and must follow the order built in
            ' ParameterInfo.
            pParam = paramvalues.Element(0)
            FlowDirGridIn = m_gpUtilities.UnpackGPValue(pParam)

            pParam = paramvalues.Element(1)
            StreamFCIn = m_gpUtilities.UnpackGPValue(pParam)

            pParam = paramvalues.Element(2)
            StreamSlpFdrGridOut = m_gpUtilities.UnpackGPValue(pParam)

            pParam = paramvalues.Element(3)
            siStrmLnkRasOut = m_gpUtilities.UnpackGPValue(pParam)

            pParam = paramvalues.Element(4)
            DrainageLineFCOut = m_gpUtilities.UnpackGPValue(pParam)

            'decode
            Dim DrainLineFCOut As IFeatureClass
            Call m_gpUtilities.DecodeFeatureLayer(StreamFCIn, DrainLineFCOut, Nothing)

            Dim pApLayers As ApLayers
            Dim pApFields As ApFields
            Dim pApField As ApField
            ' Maps each layer tag to the value the user supplied; Hashtable.Add throws on a
            ' repeated key, so each tag below must be unique.
            Dim htPara As New Hashtable

            pApLayers = New ApLayers
            ' The drainage-line output is defined as a new feature class whose six fields are all
            ' created new.
            pApLayer = pApLayers.Create("DrainageLine", False, ApLayer.ApLayerType.ePRIREFEN_LayerType_Feature, ApLayer.ApLayerCreation.ePRIREFEN_LayerCreation_NewFC)
            pApFields = pApLayer.Fields
            pApField = pApFields.Create("HYDROID", ApField.ApFieldMustExist.ePRIREFEN_NewCreate)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("GRIDID", ApField.ApFieldMustExist.ePRIREFEN_NewCreate)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("NEXTDOWNID", ApField.ApFieldMustExist.ePRIREFEN_NewCreate)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("FROMNODE", ApField.ApFieldMustExist.ePRIREFEN_NewCreate)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("TONODE", ApField.ApFieldMustExist.ePRIREFEN_NewCreate)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("FEATUREID", ApField.ApFieldMustExist.ePRIREFEN_NewCreate)
            pApFields.Add(pApField, pApField.TagName)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            htPara.Add(pApLayer.TagName, DrainageLineFCOut)

            ' The flow-direction input needs no field definitions; it is registered under its tag
            ' and paired with the input value.
            pApLayer = pApLayers.Create("FlowDirGrid", True)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            htPara.Add(pApLayer.TagName, FlowDirGridIn)

            pApLayer = pApLayers.Create("Stream", True)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            pApFields = pApLayer.Fields
            ' The stream input must already carry HYDROID.
            pApField = pApFields.Create("HYDROID", ApField.ApFieldMustExist.ePRIREFEN_MustBeExist)
            pApFields.Add(pApField, pApField.TagName)
            htPara.Add(pApLayer.TagName, StreamFCIn)

            ' Both raster outputs are registered with NewDef creation and no fields, unlike the
            ' drainage-line feature class.
            pApLayer = pApLayers.Create("FdrStrAdj", False, ApLayer.ApLayerType.ePRIREFEN_LayerType_Raster, ApLayer.ApLayerCreation.ePRIREFEN_LayerCreation_NewDef)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            htPara.Add(pApLayer.TagName, StreamSlpFdrGridOut)

            pApLayer = pApLayers.Create("StreamLink", False, ApLayer.ApLayerType.ePRIREFEN_LayerType_Raster, ApLayer.ApLayerCreation.ePRIREFEN_LayerCreation_NewDef)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            htPara.Add(pApLayer.TagName, siStrmLnkRasOut)

            Dim pSpaRef As ESRI.ArcGIS.Geometry.ISpatialReference
            ' The spatial reference comes from the flow-direction value. A value that is not an
            ' IDEGeoDataset makes the cast throw, which the outer Catch reports as an error.
            pSpaRef = CType(FlowDirGridIn, IDEGeoDataset).SpatialReference
            Dim pOutApLayers As ApLayers
            ' Turns the definitions plus user values into resolved layers in that spatial
            ' reference; any error text ends the run.
            pOutApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayers, htPara, strError, pSpaRef, "", False)
            If Not strError = "" Then
                message.AddError(2, strError)
                Exit Sub
            End If

            If strError <> "" Then
                message.AddError(2, strError)
                Exit Sub
            End If

            Dim pStreamFC As IFeatureClass
            pStreamFC = CType(pOutApLayers.GetApLayerByTagName("Stream").pLayer, IFeatureLayer).FeatureClass

            Dim stepSize As String
            Dim startElevation As String
            ' Read from the BurnStreamSlope section. For example an empty setting becomes 0.75, a
            ' non-numeric one such as "abc" also becomes 0.75, and "1.5" is kept as given before
            ' the regional parser runs.
            stepSize = m_apProgMgr.GetFunctionParam(m_configNodeName, "BurnStreamSlope", "StepSize", "", "")
            stepSize = IIf(stepSize = "", 0.75, stepSize)
            stepSize = IIf(IsNumeric(stepSize), stepSize, 0.75)
            'Parse down to a number in current system
            stepSize = ApConfigGP.ParseNumberWithRegionalSettingsDelimiter(stepSize)
            ' Shows the text and its CDbl conversion side by side, so a wrong decimal separator is
            ' visible in the tool messages.
            message.AddMessage("Stepsize: " & stepSize & " " & CDbl(stepSize))

            ' Read from the AssignStreamSlope section. An empty or non-numeric value falls
            ' back to 10000. As with stepSize, it is run through the regional-settings
            ' parser.
            startElevation = m_apProgMgr.GetFunctionParam(m_configNodeName, "AssignStreamSlope", "StartElevation", "", "")
            startElevation = IIf(startElevation = "", 10000, startElevation)
            startElevation = IIf(IsNumeric(startElevation), startElevation, 10000)
            startElevation = ApConfigGP.ParseNumberWithRegionalSettingsDelimiter(startElevation)
            message.AddMessage("Start Elevation: " & startElevation)

            ' An existing adjusted flow-direction raster is deleted first so the operation can
            ' write its output under the same name.
            If m_gpUtilities.Exists(StreamSlpFdrGridOut) Then
                m_gpUtilities.Delete(StreamSlpFdrGridOut)
            End If
            ' The debug level is copied from the configuration into a shared setting before the
            ' operation runs.
            ApConfigBasic.ProgDebugLevel = m_apProgMgr.GetProgDebug(m_configNodeName, "")
            ' Gets the resolved layers and both settings as text, reports progress and
            ' cancellation through TrackCancel and message, and returns failure through strError.
            ArcHydroOp.FlowDirectionWithStreams(pOutApLayers, stepSize, startElevation, TrackCancel, message, strError)
            If strError <> "" Then
                message.AddError(2, strError)
                Exit Sub
            End If

            ' Outputs are added only when the utilities allow adding to the map and the
            ' geoprocessor setting also asks for it.
            If (m_gpUtilities.CanAddToMap() = True) AndAlso m_geoProcessor.AddOutputsToMap Then
                'Process output
                pApLayer = pOutApLayers.GetApLayerByTagName("FdrStrAdj")
                ' The parameter is repacked with the data path actually written by the operation,
                ' which can differ from what the user entered, and the layer is then added with
                ' the configured symbology.
                StreamSlpFdrGridOut = m_gpUtilities.CreateParameterValue(pApLayer.FullDataPathFC, New GPRasterLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(StreamSlpFdrGridOut, paramvalues.Element(2))
                m_gpUtilities.AddToMap(StreamSlpFdrGridOut, pApLayer.Name, False, Nothing)
                ApConfigGP.ApplySymbology(m_apProgMgr, pApLayer)
                CType(paramvalues.Element(2), IGPParameter).Value.SetAsText(pApLayer.FullDataPathFC)

                pApLayer = pOutApLayers.GetApLayerByTagName("DrainageLine")
                DrainageLineFCOut = m_gpUtilities.CreateParameterValue(pApLayer.FullDataPathFC, New GPFeatureLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(DrainageLineFCOut, paramvalues.Element(4))
                m_gpUtilities.AddToMap(DrainageLineFCOut, pApLayer.Name, False, Nothing)
                ApConfigGP.ApplySymbology(m_apProgMgr, pApLayer)
                CType(paramvalues.Element(4), IGPParameter).Value.SetAsText(pApLayer.FullDataPathFC)

                pApLayer = pOutApLayers.GetApLayerByTagName("StreamLink")
                siStrmLnkRasOut = m_gpUtilities.CreateParameterValue(pApLayer.FullDataPathFC, New GPRasterLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(siStrmLnkRasOut, paramvalues.Element(3))
                m_gpUtilities.AddToMap(siStrmLnkRasOut, pApLayer.Name, False, Nothing)
                ApConfigGP.ApplySymbology(m_apProgMgr, pApLayer)
            End If
        Catch ex As Exception
            message.AddError(2, ex.ToString)
        End Try


    End Sub

    ''' <summary>
    ''' Creates a 200 by 100 cell single-band unsigned 8-bit GRID raster with one-unit cells, its
    ''' origin at 0,0 and an unknown coordinate system in the given directory. It fills the raster
    ''' with a pattern, writes it back, computes statistics and builds an attribute table. Any
    ''' exception makes it return Nothing.
    ''' </summary>
    Public Function createFileRasterDataset(ByVal directoryName As String, ByVal fileName As String) As IRasterDataset
        Try
            ' Adapted from FileRasterData.cs
            Dim fileRasterDataset As IRasterDataset
            fileRasterDataset = Nothing
            Dim origin As IPoint
            origin = New ESRI.ArcGIS.Geometry.Point()
            origin.PutCoords(0, 0)
            ' The workspace comes from createRasterWorkspace, so directoryName must be an existing
            ' folder that a raster workspace factory can open.
            fileRasterDataset = Me.createRasterWorkspace(directoryName).CreateRasterDataset(fileName, "GRID", origin, _
                200, 100, 1.0#, 1.0#, 1, rstPixelType.PT_UCHAR, New ESRI.ArcGIS.Geometry.UnknownCoordinateSystem, True)
            ' Create an IRasterBandCollection
            ' Local variables used for writing rasters 
            Dim thisRawPixels As IRawPixels
            thisRawPixels = Nothing
            Dim rBands As IRasterBandCollection
            rBands = CType(fileRasterDataset, IRasterBandCollection)
            ' Get Raw Pixels of RasterBand 0
            thisRawPixels = CType(rBands.Item(0), IRawPixels)
            ' get Raster props
            Dim n As IRasterProps
            n = CType(thisRawPixels, IRasterProps)
            ' set block to size of the image
            Dim pnt As IPnt
            pnt = Nothing
            pnt = New Pnt()
            pnt.SetCoords(0, 0)
            Dim pnt2 As IPnt
            pnt2 = Nothing
            pnt2 = New Pnt()
            ' The second point sets the block size to the full raster, so one read and one write
            ' cover every cell.
            pnt2.SetCoords(n.Width, n.Height)
            ' create pixel block and read
            Dim iPix As IPixelBlock3
            iPix = Nothing
            iPix = CType(thisRawPixels.CreatePixelBlock(pnt2), IPixelBlock3)
            thisRawPixels.Read(pnt, CType(iPix, IPixelBlock))
            Dim thisPA As System.Array
            thisPA = CType(iPix.PixelData(0), System.Array)
            ' fill raster with data
            Dim x As Integer
            For x = 0 To n.Width - 1
                Dim y As Integer
                For y = 0 To n.Height - 1
                    ' Each cell gets (x * y) Mod 255, which always lies between 0 and 254 and so
                    ' fits a byte; for example x = 20 and y = 13 gives 260 Mod 255 = 5. The array
                    ' is indexed column first.
                    thisPA.SetValue(Convert.ToByte((x * y) Mod 255), x, y)
                Next 'y
            Next 'x
            ' set data back to pixel bock
            iPix.PixelData(0) = CType(thisPA, System.Object)
            ' write out pixel block
            Dim ptr As Object
            ' The write happens between acquiring and returning the cache, and the handle from
            ' AcquireCache is handed back to ReturnCache.
            ptr = thisRawPixels.AcquireCache()
            thisRawPixels.Write(pnt, CType(iPix, IPixelBlock))
            thisRawPixels.ReturnCache(ptr)
            ' Compute statistics and build the attribute table.
            Dim myRB As IRasterBand
            myRB = rBands.Item(0)
            ' Statistics are computed after the write so they describe the written values rather
            ' than the initial contents.
            myRB.ComputeStatsAndHist()
            CType(myRB.RasterDataset, IRasterDatasetEdit2).BuildAttributeTable()
            Return fileRasterDataset
        Catch exc As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Opens a folder as a raster workspace through a new factory each call; a failure to open
    ''' propagates to the caller, where createFileRasterDataset's Catch turns it into Nothing.
    ''' </summary>
    Public Function createRasterWorkspace(ByVal pathName As String) As IRasterWorkspace2
        ' Modified from RasterWorkspaceFactoryClass.cs
        Dim factory As IWorkspaceFactory
        factory = New RasterWorkspaceFactory
        Return CType(factory.OpenFromFile(pathName, 0), IRasterWorkspace2)
    End Function

    ''' <summary>
    ''' Asks the function factory for the entry registered under the tool's name, so the string here
    ''' must match the one returned by Name.
    ''' </summary>
    Public ReadOnly Property FullName() As IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get

            'Fullname is a singleton that lives with the factory

            Dim factoryName As IGPFunctionFactory = New AHGPFunctionFactory

            'now call the FunctionFactory to get the FunctionName object associated with this
            'function.

            FullName = factoryName.GetFunctionName("FlowDirectionWithStreams")
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
        Return Nothing
    End Function

    ''' <summary>
    ''' Narrows the Long help ID with CInt.
    ''' </summary>
    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
        Get
            HelpContext = CInt(m_helpContextID)
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
        Get
            'provide the path to the .chm file with which to replace the standard help documentation
            HelpFile = "arc_hydro_toolbox.chm"
        End Get
    End Property

    ''' <summary>
    ''' Always reports the tool as licensed; the Spatial Analyst licence is checked only when
    ''' Execute starts.
    ''' </summary>
    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            ' Provide the name of the .xml file to replace the default tool help.
            MetadataFile = m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        'returning a Nothing or empty UID causes the tool to display with the default property page
        Get
            Return Nothing
        End Get
    End Property

    Private ReadOnly Property DialogCLSID1() As ESRI.ArcGIS.esriSystem.UID
        Get

        End Get
    End Property

    Private ReadOnly Property DisplayName1() As String
        Get

        End Get
    End Property

    Public Sub Execute1(ByVal paramvalues As IArray, ByVal TrackCancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages)

    End Sub

    Private ReadOnly Property FullName1() As IName
        Get

        End Get
    End Property

    Public Function GetRenderer1(ByVal pParam As IGPParameter) As Object

    End Function

    Private ReadOnly Property HelpContext1() As Integer
        Get

        End Get
    End Property

    Private ReadOnly Property HelpFile1() As String
        Get

        End Get
    End Property

    Public Function IsLicensed1() As Boolean

    End Function

    Private ReadOnly Property MetadataFile1() As String
        Get

        End Get
    End Property

    Private ReadOnly Property Name1() As String
        Get

        End Get
    End Property

    Private ReadOnly Property ParameterInfo1() As IArray
        Get

        End Get
    End Property

    Public Sub UpdateMessages(ByVal paramvalues As IArray, _
        ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, _
       ByVal Messages As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages

        Try
            Dim bIsError As Boolean
            bIsError = Messages.IsError

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub
    ''' <summary>
    ''' On its first call it switches to configured mode and copies configured defaults into empty
    ''' parameters. Every call then saves the live values and, once a flow-direction raster is
    ''' given, derives properties for the three outputs from it.
    ''' </summary>
    Public Sub UpdateParameters(ByVal paramvalues As IArray, _
              ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters

        Try
            Dim pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter
            Dim flowDirGrid As IGPValue
            Dim pOutValue As IGPValue
            Dim StreamSlpFdrGridOut As IGPParameter
            Dim StrLinkGridOut As IGPParameter
            Dim DrainLineFCOut As IGPParameter

            ' Runs once, because m_iInitTool is set to zero here and nothing sets it back; the
            ' ParameterInfo call right after therefore rebuilds the definitions from the
            ' configuration.
            If Not m_iInitTool = 0 Then
                m_iInitTool = 0
                m_parameters = ParameterInfo
                If Not m_parameters Is Nothing Then
                    ' Defaults are copied in position order only until the first parameter that
                    ' already has text. For example, if position 0 is empty and position 1 is
                    ' filled, only position 0 receives its configured value and the loop stops.
                    For i As Integer = 0 To m_parameters.Count - 1
                        Dim gpParamValue As IGPParameter3
                        Dim gpValue As IGPValue
                        gpParamValue = paramvalues.Element(i)
                        gpValue = m_gpUtilities.UnpackGPValue(gpParamValue)
                        If gpValue.GetAsText <> "" Then
                            Exit For
                        End If
                        pParam = CType(m_parameters.Element(i), IGPParameter)
                        pOutValue = m_gpUtilities.UnpackGPValue(pParam)
                        gpValue.SetAsText(pOutValue.GetAsText)
                        m_gpUtilities.PackGPValue(gpValue, gpParamValue)

                    Next
                End If
            End If
            'save parameters
            m_parameters = paramvalues

            pParam = paramvalues.Element(m_flowDirIndex)
            flowDirGrid = m_gpUtilities.UnpackGPValue(pParam)

            ' With no flow-direction raster yet, the outputs are left unchanged.
            If Not flowDirGrid.IsEmpty Then
                StreamSlpFdrGridOut = paramvalues.Element(m_streamSlopeFdrIndex)
                pOutValue = m_gpUtilities.UnpackGPValue(StreamSlpFdrGridOut)
                ' Output properties for both rasters are derived from the flow-direction value
                ' together with the environment settings.
                ApConfigGP.UpdateOutputProperties(pEnvMgr, flowDirGrid, pOutValue)
                m_gpUtilities.PackGPValue(pOutValue, StreamSlpFdrGridOut)

                StrLinkGridOut = paramvalues.Element(m_strLinkIndex)
                pOutValue = m_gpUtilities.UnpackGPValue(StrLinkGridOut)
                ApConfigGP.UpdateOutputProperties(pEnvMgr, flowDirGrid, pOutValue)
                m_gpUtilities.PackGPValue(pOutValue, StrLinkGridOut)

                Dim papLayers As ApLayers
                Dim pApLayer As ApLayer
                Dim pApFields As ApFields
                Dim pApField As ApField
                Dim pOutApLayer As ApLayer

                ' The drainage-line field list here matches the one Execute builds, so the output
                ' schema in the dialog agrees with what Execute creates.
                papLayers = New ApLayers
                pApLayer = papLayers.Create("DrainageLine", False)
                pApFields = pApLayer.Fields
                pApField = pApFields.Create("HYDROID", ApField.ApFieldMustExist.ePRIREFEN_NewCreate)
                pApFields.Add(pApField, pApField.TagName)
                pApField = pApFields.Create("GRIDID", ApField.ApFieldMustExist.ePRIREFEN_NewCreate)
                pApFields.Add(pApField, pApField.TagName)
                pApField = pApFields.Create("NEXTDOWNID", ApField.ApFieldMustExist.ePRIREFEN_NewCreate)
                pApFields.Add(pApField, pApField.TagName)
                pApField = pApFields.Create("FROMNODE", ApField.ApFieldMustExist.ePRIREFEN_NewCreate)
                pApFields.Add(pApField, pApField.TagName)
                pApField = pApFields.Create("TONODE", ApField.ApFieldMustExist.ePRIREFEN_NewCreate)
                pApFields.Add(pApField, pApField.TagName)
                pApField = pApFields.Create("FEATUREID", ApField.ApFieldMustExist.ePRIREFEN_NewCreate)
                pApFields.Add(pApField, pApField.TagName)
                papLayers.Add(pApLayer, pApLayer.TagName)

                DrainLineFCOut = paramvalues.Element(m_DrainageLineIndex)
                pApLayer = papLayers.GetApLayerByTagName("DrainageLine")
                ' The configured DrainageLine layer is looked up with an empty error string, so
                ' lookup failures are not reported here.
                pOutApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayer.TagName, "", True, ApLayer.ApLayerType.ePRIREFEN_LayerType_Unknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ePRIREFEN_Has_Unknown, ApLayer.ApHas.ePRIREFEN_Has_Unknown, Nothing)
                ' The parameter's fields are updated by combining the locally defined field list
                ' with the configured layer.
                ApConfigGP.UpdateGPParameterWithFields(DrainLineFCOut, pApLayer, pOutApLayer)
                pOutValue = m_gpUtilities.UnpackGPValue(DrainLineFCOut)
                ApConfigGP.UpdateOutputProperties(pEnvMgr, flowDirGrid, pOutValue)
                m_gpUtilities.PackGPValue(pOutValue, DrainLineFCOut)


            End If
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub

    Public Function Validate1(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages

    End Function

End Class
