' Implements an ArcHydro geoprocessing tool that splits a stream raster into links and can leave
' out links that fall inside sinks. ParameterInfo loads the ApProgWorkMgr and the configuration
' names that Validate and Execute reuse, and it builds five parameters in a fixed order: stream
' grid, flow direction grid, output link grid, sink watershed grid and sink link grid. Validate
' and Execute both refill a bad stream or flow direction input from its configured ArcHydro layer
' and then validate again. Execute resolves the values into ApLayers, runs the hydrology
' StreamLink operation, optionally masks the result with a sink grid, saves it as a permanent
' raster and may add it to the map. All parameter and message access is by index, so the order set
' in ParameterInfo must be kept.
Imports System.Runtime.InteropServices
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.GeoAnalyst
Imports ApFramework9
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem


''' <summary>
''' COM registration makes the tool creatable by its ProgId, and the fixed GUIDs tie it to that
''' identity.
''' </summary>
<ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHStreamSegmentation"), _
ComClass("47ce27e7-4b7e-47e2-95d4-8d2e929da277", "98508817-2aac-40f0-a532-89f6c23fed47", "f9abfbdc-f282-4749-8956-762e37f0997d"), _
Guid("47ce27e7-4b7e-47e2-95d4-8d2e929da277"), _
ClassInterface(ClassInterfaceType.None)> _
Public Class AHStreamSegmentation
    Implements IGPFunction

#Region "Private Members"

    ''' <summary>
    ''' Metadata document name returned by MetadataFile.
    ''' </summary>
    Private m_metaDataFile As String = "StreamSegmentation_archydro.xml"
    ''' <summary>
    ''' Help topic id returned by HelpContext, which narrows this Long to an Integer.
    ''' </summary>
    Private m_helpContextID As Long = 60030016

    'Geoprocessor utilities
    Private m_gpUtilities As IGPUtilities = New GPUtilitiesClass
    ''' <summary>
    ''' Read only in Execute, where its OverwriteOutput flag decides whether MakePermanentGrid may
    ''' replace an existing grid.
    ''' </summary>
    Private m_geoProcessor As IGeoProcessor = New GeoProcessorClass
    ''' <summary>
    ''' Parameter definitions cached by Validate on first use. Execute reads this field but never
    ''' sets it, so it holds the list only after Validate has run on this instance.
    ''' </summary>
    Private m_parameters As IArray
    '------------------------------------------

    'ApFramework Variables
    Private m_apProgMgr As ApFramework9.ApProgWorkMgr
    ''' <summary>
    ''' Configuration node name; it is set from LoadXml when no map manager is found and is passed
    ''' to every ApConfigGPNoAHD lookup.
    ''' </summary>
    Private m_configNodeName As String
    ''' <summary>
    ''' Full path of the ArcHydroTools.xml file under the application path, used only when the
    ''' configuration has to be loaded from disk.
    ''' </summary>
    Private m_ahdName As String
    ''' <summary>
    ''' Project name taken from the map element; it is set only when a manager already exists in the
    ''' map and stays empty otherwise.
    ''' </summary>
    Private m_ahProjName As String


#End Region


#Region "Properties"

    Public ReadOnly Property Name() As String Implements _
    ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Name = "StreamSegmentation"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements _
    ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            DisplayName = "Stream Segmentation"
        End Get
    End Property

    Public ReadOnly Property FullName() As IName Implements _
    ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Dim functionFactory As IGPFunctionFactory
            functionFactory = New AHGPFunctionFactory
            ' The name comes from the tool's own function factory, so it must match the
            ' "StreamSegmentation" entry that the factory knows.
            FullName = functionFactory.GetFunctionName("StreamSegmentation")
        End Get
    End Property


    ''' <summary>
    ''' Returns no custom renderer, so the output uses the default symbology.
    ''' </summary>
    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements _
      ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        GetRenderer = Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements _
    ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            HelpContext = m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements _
    ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            HelpFile = "Arc_Hydro_toc.chm"
        End Get
    End Property

    ''' <summary>
    ''' Reports the tool as licensed in every case, with no check.
    ''' </summary>
    Public Function IsLicensed() As Boolean Implements _
     ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        IsLicensed = True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements _
    ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            MetadataFile = m_metaDataFile
        End Get
    End Property

    ''' <summary>
    ''' Returns no dialog class, so the standard geoprocessing dialog is used.
    ''' </summary>
    Public ReadOnly Property DialogCLSID() As UID Implements _
    ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Rebuilds the list on every call, with defaults taken from the ArcHydro layers configured for
    ''' the current map. Validate caches the first result in m_parameters.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As IArray Implements _
        ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo

        Get
            Dim outParameter As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit
            Dim inParameter As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit
            Dim apLayer As ApLayer 'input ArcHydro Layer
            Dim errMsg As String
            Dim outParameters As IArray

            Try
                'initialize geoprocessor
                If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilitiesClass

                'Open progtreeMgr and load in config file
                m_apProgMgr = ApConfigGPNoAHD.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

                ' Falls back to loading ArcHydroTools.xml from the application folder when the map
                ' has no manager. m_ahProjName is then left unset, so the layer lookups below run
                ' without a project name.
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApFramework9.ApProgWorkMgr
                    m_ahdName = ApConfig.appPath + "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    ' With an existing manager, the project name is the map's element name, so the
                    ' layer defaults come from that map's ArcHydro project.
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                outParameters = New Array

                '1.input stream grid
                apLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "StreamGrid", errMsg, True)
                ' Each GetApLayer call reuses errMsg, and input parameters pass an empty message
                ' into GetGPParameterFromApLayer. Only the output parameter passes on errMsg from
                ' its lookup.
                inParameter = ApConfigGPNoAHD.GetGPParameterFromApLayer("", apLayer, "in_stream_raster", esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                                          esriGPParameterType.esriGPParameterTypeRequired)
                outParameters.Add(inParameter)

                '2.FlowDirGrid
                apLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowDirGrid", errMsg, True)
                inParameter = ApConfigGPNoAHD.GetGPParameterFromApLayer("", apLayer, "in_flow_direction_raster", esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                                          esriGPParameterType.esriGPParameterTypeRequired)
                outParameters.Add(inParameter)

                '3.Output Stream Link Grid
                apLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "StreamLink", errMsg, True)
                ' The output link grid is required, and its default comes from the "StreamLink"
                ' layer entry.
                outParameter = ApConfigGPNoAHD.GetGPParameterFromApLayer(errMsg, apLayer, "out_streamlink_raster", esriGPParameterDirection.esriGPParameterDirectionOutput, _
                                                                          esriGPParameterType.esriGPParameterTypeRequired)
                outParameters.Add(outParameter)


                '4.input sink_watershed
                apLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SinkWatershed", errMsg, True)
                inParameter = ApConfigGPNoAHD.GetGPParameterFromApLayer("", apLayer, "in_sink_watershed_raster", _
                                                                          esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                ' Clears the default from the configured layer so that the optional sink grid
                ' starts empty and the sink masking in Execute is off unless the user supplies the
                ' grid.
                inParameter.Value = Nothing
                outParameters.Add(inParameter)

                '5.Sink Link Grid
                apLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SinkLink", errMsg, True)
                inParameter = ApConfigGPNoAHD.GetGPParameterFromApLayer("", apLayer, "in_sink_link_raster", _
                                                                          esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                inParameter.Value = Nothing
                outParameters.Add(inParameter)

                ' Index order here (0 stream, 1 flow direction, 2 output, 3 sink watershed, 4 sink
                ' link) is the order that Validate and Execute read paramvalues in.
                ParameterInfo = outParameters

            Catch ex As Exception
                ' Any failure while building the parameters is passed on instead of returning a
                ' partial list.
                Throw

            Finally
                ' Forces a collection and waits for finalizers after every build, whether it
                ' succeeded or failed, so objects left by the layer lookups are released before
                ' returning.
                GC.Collect()
                GC.WaitForPendingFinalizers()

            End Try

        End Get
    End Property

    ''' <summary>
    ''' Validates the values, replaces an erroring stream or flow direction input with its
    ''' configured ArcHydro layer, and fills in output properties once no errors remain.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements _
     ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Dim validateMsgs As IGPMessages

        ' Built once per instance, and the same definitions are then used for every later
        ' validation.
        If m_parameters Is Nothing Then m_parameters = Me.ParameterInfo
        If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilitiesClass

        ' Message i from InternalValidate belongs to parameter i, which is why the checks below
        ' read message 0 and 1 for the first two inputs.
        validateMsgs = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, _
                                                      envMgr)

        'we set the paramenter infor from apLayers
        Dim apLayer As ApLayer
        Dim gpvalue As IGPValue
        Dim updated As Boolean
        Dim outParameter As IGPParameter
        Dim outgpvalue As IGPValue
        Dim errMsg As String

        Dim idx As Integer

        Dim inParameter As IGPParameter


        idx = 0
        Dim msg As IGPMessage
        ' Example: if the user leaves the stream grid blank and message 0 is an error, the value
        ' of the configured "StreamGrid" layer is packed into parameter 0 in place of the blank.
        msg = validateMsgs.GetMessage(idx)
        If msg.IsError Then
            outParameter = paramvalues.Element(idx)
            outgpvalue = m_gpUtilities.UnpackGPValue(outParameter)
            apLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "StreamGrid", errMsg, True)
            gpvalue = ApConfigGPNoAHD.GPValueFromApLayer(errMsg, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
            m_gpUtilities.PackGPValue(gpvalue, outParameter)
            updated = True
        End If

        idx = 1
        msg = validateMsgs.GetMessage(idx)
        If msg.IsError = True Then
            outParameter = paramvalues.Element(idx)
            outgpvalue = m_gpUtilities.UnpackGPValue(outParameter)
            apLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowDirGrid", errMsg, True)
            gpvalue = ApConfigGPNoAHD.GPValueFromApLayer(errMsg, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
            m_gpUtilities.PackGPValue(gpvalue, outParameter)
            updated = True
        End If

        ' Validates again only if a value was replaced, so the messages returned reflect the
        ' substituted layers.
        If updated = True Then validateMsgs = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, _
                                                      envMgr)

        'when there is not error, adding output name automatally
        If validateMsgs.MaxSeverity < esriGPMessageSeverity.esriGPMessageSeverityError Then
            Dim inGPValue As IGPValue
            ' Output defaults are derived only when validation found no error and the stream grid
            ' input has a value.
            inParameter = paramvalues.Element(0)
            inGPValue = m_gpUtilities.UnpackGPValue(inParameter)
            If Not inGPValue.IsEmpty Then
                Dim outGPValue As IGPValue
                Dim outputParameter As IGPParameter = paramvalues.Element(2)
                outGPValue = m_gpUtilities.UnpackGPValue(outputParameter)
                ' The output value is updated from the environment and the stream grid input, then
                ' packed back into parameter 2.
                ApConfigGPNoAHD.UpdateOutputProperties(envMgr, inGPValue, outGPValue)
                m_gpUtilities.PackGPValue(outGPValue, outputParameter)
            End If

        End If

        Validate = validateMsgs

    End Function

    ''' <summary>
    ''' Runs the tool, which writes errors into message and returns early rather than throwing. Any
    ''' exception is caught and reported as an error.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) _
        Implements _
        ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Dim validateMsgs As IGPMessages

        Try
            'check parameters
            validateMsgs = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, _
                                                                          envMgr)

            Dim idx As Integer
            Dim outParameter As IGPParameter
            Dim outGPValue As IGPValue
            Dim layerErrMsg As String
            Dim apLayer As ApLayer 'output ArcHydro Layer
            Dim hasError As Boolean

            ' hasError starts true if any parameter failed, including the output and the optional
            ' sinks. It then forces the revalidation below even when neither input was replaced.
            If validateMsgs.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then hasError = True

            idx = 0
            Dim msg As IGPMessage
            msg = validateMsgs.GetMessage(idx)

            ' Repeats the repair done in Validate: an erroring input is replaced by the value of
            ' its configured ArcHydro layer before the final check.
            If msg.IsError = True Then
                outParameter = paramvalues.Element(idx)
                outGPValue = m_gpUtilities.UnpackGPValue(outParameter)
                apLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "StreamGrid", layerErrMsg, True)
                outGPValue = ApConfigGPNoAHD.GPValueFromApLayer(layerErrMsg, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(outGPValue, outParameter)
                hasError = True
            End If

            idx = 1
            msg = validateMsgs.GetMessage(idx)
            If msg.IsError = True Then
                outParameter = paramvalues.Element(idx)
                outGPValue = m_gpUtilities.UnpackGPValue(outParameter)
                apLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowDirGrid", layerErrMsg, True)
                outGPValue = ApConfigGPNoAHD.GPValueFromApLayer(layerErrMsg, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(outGPValue, outParameter)
                hasError = True
            End If

            'we only update this parameter when previous update is done to avoid infinite loop in validatation 
            If hasError = True Then validateMsgs = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, _
                                                      False, envMgr)

            ' Flag is reset so that only the three required parameters decide whether to stop.
            ' Errors on the optional sink parameters are not checked here.
            hasError = False
            idx = 0
            msg = validateMsgs.GetMessage(idx)
            If msg.IsError = True Then
                ' Each failing required parameter adds its own error, so all bad inputs are
                ' reported together before the early exit.
                message.AddError(2, "in_stream_raster not defined properly.")
                hasError = True
            End If

            idx = 1
            msg = validateMsgs.GetMessage(idx)
            If msg.IsError = True Then
                message.AddError(2, "in_flow_direction_raster not defined properly.")
                hasError = True
            End If

            idx = 2
            msg = validateMsgs.GetMessage(idx)
            If msg.IsError = True Then
                message.AddError(2, "out_link_raster not defined properly.")
                hasError = True
            End If


            ' Stops before any raster work when a required parameter is still invalid after the
            ' repair attempt.
            If hasError = True Then
                Exit Sub
            End If

            Dim inStreamGridParam As IGPParameter
            Dim inFlowDirGridParam As IGPParameter
            Dim inSinkWatershedParam As IGPParameter
            Dim inSinkDepressionParam As IGPParameter

            Dim outStreamLinkParam As IGPParameter

            Dim inStreamGridValue As IGPValue
            Dim inFlowDirGridValue As IGPValue
            Dim inSinkWatershedValue As IGPValue
            Dim inSinkDepressionValue As IGPValue

            Dim outStreamLinkValue As IGPValue


            'get in parameters
            inStreamGridParam = paramvalues.Element(0)
            inStreamGridValue = m_gpUtilities.UnpackGPValue(inStreamGridParam)
            inFlowDirGridParam = paramvalues.Element(1)
            inFlowDirGridValue = m_gpUtilities.UnpackGPValue(inFlowDirGridParam)

            outStreamLinkParam = paramvalues.Element(2)
            outStreamLinkValue = m_gpUtilities.UnpackGPValue(outStreamLinkParam)

            inSinkWatershedParam = paramvalues.Element(3)
            inSinkWatershedValue = m_gpUtilities.UnpackGPValue(inSinkWatershedParam)
            inSinkDepressionParam = paramvalues.Element(4)
            inSinkDepressionValue = m_gpUtilities.UnpackGPValue(inSinkDepressionParam)

            ' A sink grid counts as absent when its value is Nothing or empty. Absent sinks are
            ' neither resolved nor used for masking.
            Dim noSinkWatershed As Boolean 'true if no existing sink watershed defined
            Dim noSinkDepression As Boolean 'true if no existing sink link defined
            If inSinkWatershedValue Is Nothing Then
                noSinkWatershed = True
            ElseIf inSinkWatershedValue.IsEmpty Then
                noSinkWatershed = True
            End If

            If inSinkDepressionValue Is Nothing Then
                noSinkDepression = True
            ElseIf inSinkDepressionValue.IsEmpty Then
                noSinkDepression = True
            End If


            'Open progtreeMgr and load in config file
            m_apProgMgr = ApConfigGPNoAHD.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

            ' Repeats ParameterInfo's manager lookup so that the configuration node and project
            ' name are set for this run.
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApFramework9.ApProgWorkMgr
                m_ahdName = ApConfig.appPath + "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            'open layers as layer type        
            Dim apLayers As ApLayers
            ' Maps each layer tag name to its geoprocessing value. GetApLayersByGPValueCollection
            ' uses these pairs to resolve the ApLayers, so each tag added to apLayers needs an
            ' entry here.
            Dim hTable As New Hashtable 'GPvalue table to pass in the ApLayer Project 

            'set up input layers
            apLayers = New ApLayers

            With apLayers
                apLayer = .Create("StreamGrid", True)
                .Add(apLayer, apLayer.TagName)
                hTable.Add(apLayer.TagName, inStreamGridValue)

                apLayer = .Create("FlowDirGrid", True)
                .Add(apLayer, apLayer.TagName)
                hTable.Add(apLayer.TagName, inFlowDirGridValue)

                ' The output link is created as a raster layer with the browse-to-save creation
                ' mode, unlike the existing inputs created with True.
                apLayer = .Create("StreamLink", False, ApLayerType.ApRasterLayer, ApLayerCreation.ApBrowseToSave)
                .Add(apLayer, apLayer.TagName)
                hTable.Add(apLayer.TagName, outStreamLinkValue)


                ' Sink layers are registered only when supplied, so GetApLayerByTagName is later
                ' called for them only under the same flags.
                If noSinkWatershed = False Then
                    apLayer = .Create("SinkWatershed", True)
                    .Add(apLayer, apLayer.TagName)
                    hTable.Add(apLayer.TagName, inSinkWatershedValue)
                End If

                If noSinkDepression = False Then
                    apLayer = .Create("SinkLink", True)
                    .Add(apLayer, apLayer.TagName)
                    hTable.Add(apLayer.TagName, inSinkDepressionValue)
                End If

            End With


            ' A non-empty errMsg from the resolution step ends the run with that text as the
            ' error.
            Dim outApLayers As ApLayers
            Dim errMsg As String


            'get apLayers from geoprocessor values
            outApLayers = ApConfigGPNoAHD.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, apLayers, hTable, _
                                                                   errMsg, Nothing)

            If errMsg <> "" Then
                message.AddError(2, errMsg)
                Exit Sub
            End If


            'Get Streamgrid
            Dim appStreamGridLayer As IRasterLayer
            Dim qFlowDirLayer As IRasterLayer
            Dim appStreamGridLyr As ApLayer
            Dim sPathStream As String
            Dim appFlowDirGridLyr As ApLayer
            Dim aoStreamGridDS As IGeoDataset
            Dim aoFlowDirGridDS As IGeoDataset

            Dim outStreamLinkGrid As IRasterDataset
            Dim sStreamLinkGridName As String
            Dim myRasterAnalysisEnv As IRasterAnalysisEnvironment

            'sink layer
            Dim appSinkDepressionGridLyr As ApLayer
            Dim aoSinkDepressionGridDS As IGeoDataset
            Dim pSinkDepressionRasterLayer As IRasterLayer
            Dim appSinkWatershedGridLyr As ApLayer
            Dim aoSinkWatershedGridDS As IGeoDataset
            Dim pSinkWatershedRasterLayer As IRasterLayer


            ' Each resolved ApLayer holds a raster layer, and its Raster is used as the dataset
            ' for the hydrology operations.
            appStreamGridLyr = outApLayers.GetApLayerByTagName("StreamGrid")
            appStreamGridLayer = appStreamGridLyr.pLayer
            aoStreamGridDS = appStreamGridLayer.Raster

            appFlowDirGridLyr = outApLayers.GetApLayerByTagName("FlowDirGrid")
            qFlowDirLayer = appFlowDirGridLyr.pLayer
            aoFlowDirGridDS = qFlowDirLayer.Raster

            If noSinkWatershed = False Then
                appSinkWatershedGridLyr = outApLayers.GetApLayerByTagName("SinkWatershed")
                pSinkWatershedRasterLayer = appSinkWatershedGridLyr.pLayer
                aoSinkWatershedGridDS = pSinkWatershedRasterLayer.Raster
            End If

            If noSinkDepression = False Then
                appSinkDepressionGridLyr = outApLayers.GetApLayerByTagName("SinkLink")
                pSinkDepressionRasterLayer = appSinkDepressionGridLyr.pLayer
                aoSinkDepressionGridDS = pSinkDepressionRasterLayer.Raster
            End If

            Dim appStreamLinkGrid As ApLayer = outApLayers.GetApLayerByTagName("StreamLink")
            ' Returns the full output path for adding the result to the map, and also yields
            ' sStreamLinkGridName, which names the saved grid below.
            sPathStream = ApConfigGPNoAHD.GetApLayerFullPath(appStreamLinkGrid, sStreamLinkGridName)

            'set new default envir setting as input raster 
            myRasterAnalysisEnv = RasterHelper.SetNewDefaultEnvironment(aoFlowDirGridDS, errMsg)


            Dim rasterHydOps As IHydrologyOp
            Dim p_aoStreamGrid As IGeoDataset

            'Perform the actual stream link function or streamorder function.
            rasterHydOps = New RasterHydrologyOpClass()
            ' StreamLink gives each stretch of the stream raster between junctions its own value,
            ' with connections traced through the flow direction raster.
            p_aoStreamGrid = rasterHydOps.StreamLink(aoStreamGridDS, aoFlowDirGridDS)

            Dim rasterMathOps As ILogicalOp
            Dim rasterConditionOp As IConditionalOp
            Dim aoConNull As IGeoDataset


            rasterMathOps = New RasterMathOpsClass()
            rasterConditionOp = New RasterConditionalOpClass()

            ' When both sink grids are given, only the sink watershed grid is used for the mask.
            ' The sink link grid masks only when it is the one sink supplied.
            If noSinkWatershed = True Then
                If noSinkDepression = False Then
                    aoConNull = rasterMathOps.IsNull(aoSinkDepressionGridDS)
                    ' IsNull yields 1 where the sink grid is NoData. Con with no false value keeps
                    ' the link value there and gives NoData elsewhere. Example: a cell with link
                    ' value 7 inside a sink becomes NoData, while the same cell outside any sink
                    ' stays 7.
                    p_aoStreamGrid = rasterConditionOp.Con(aoConNull, p_aoStreamGrid, )
                End If
            Else 'update output so that it is 0 to replace nodata value 
                aoConNull = rasterMathOps.IsNull(aoSinkWatershedGridDS)
                p_aoStreamGrid = rasterConditionOp.Con(aoConNull, p_aoStreamGrid, )

            End If

            ' The flag from the geoprocessor decides whether an existing grid of the same name may
            ' be replaced.
            Dim b As Boolean
            ' 'Make the output permanent by saving the data 
            b = m_geoProcessor.OverwriteOutput
            outStreamLinkGrid = RasterHelper.MakePermanentGrid(p_aoStreamGrid, sStreamLinkGridName, appStreamLinkGrid.Name, _
                                                b, errMsg)

            If errMsg <> "" Then
                message.AddError(2, errMsg)
                Exit Sub
            End If

            ' The output is added to the map only when the geoprocessing context allows it. The
            ' output parameter is repointed at the saved path, so the result shows the actual
            ' location.
            If m_gpUtilities.CanAddToMap() Then
                outStreamLinkValue = m_gpUtilities.CreateParameterValue(sPathStream, New GPRasterLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(outStreamLinkValue, outStreamLinkParam)
                m_gpUtilities.AddToMap(outStreamLinkValue, appStreamLinkGrid.Name, False, Nothing)
                outStreamLinkParam.Value.SetAsText(sPathStream)
            End If


        Catch ex As Exception
            ' The full exception text, stack trace included, is written as the error. The
            ' exception is not rethrown, so the caller sees a failed tool rather than an
            ' exception.
            message.AddError(2, ex.ToString)

        Finally

        End Try
    End Sub

#End Region

End Class
