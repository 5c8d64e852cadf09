' Provides an ArcGIS geoprocessing function that takes a HydroDEM raster and deranged polygons and
' produces flow direction, sink point, sink link and sink watershed outputs through
' ArcHydroOp.FlowDirectionWithSinks. ParameterInfo builds seven parameters in two modes: bare
' tag-named layer descriptions while m_iInitTool is nonzero, which it caches, or layers looked up
' in the project configuration once m_iInitTool is 0. UpdateParameters switches the tool into
' configured mode the first time it runs and fills leading empty parameters with configured
' defaults. Validate delegates to InternalValidate over the stored parameter array. Execute
' validates again, fills empty inputs from configuration, pairs each tag name with its value,
' resolves the layers, runs the operation and can then add the outputs to the map.
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry

''' <summary> 
''' Summary description for FlowDirWithSinks.
''' </summary>
Public Class AHFDWithSinks
    Implements IGPFunction2

#Region "class members"
    Private m_metaDataFile As String  'xml meta data file
    Private m_helpContextID As Long
    ''' <summary>
    ''' Used for InternalValidate, pack/unpack of parameter values and adding outputs to the map;
    ''' ParameterInfo recreates it if it is Nothing.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' The parameter array that InternalValidate checks values against. It starts as
    ''' ParameterInfo's result, and after UpdateParameters it holds the caller's paramvalues array.
    ''' </summary>
    Private m_parameters As IArray
    Private m_geoProcessor As GeoProcessor
    Private m_ahdName As String
    Private m_ahProjName As String
    ''' <summary>
    ''' Program manager for the current map, or one loaded from ArcHydroTools.xml under the
    ''' application path when the map has none. ParameterInfo loads it in configured mode and
    ''' Execute loads it again.
    ''' </summary>
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Read by GetProgMgrInMap before anything has set it; when the XML fallback is used, LoadXml's
    ''' return value is stored here.
    ''' </summary>
    Private m_configNodeName As String

    ''' <summary>
    ''' Positions in the parameter array, assigned as ParameterInfo adds each parameter: HydroDEM 0,
    ''' DerangedPoly 1, FlowDir 2, SinkPoint 3, SinkLink 4, SinkWatershed 5, ExtWall 6.
    ''' UpdateParameters reads them, while Execute uses the same positions as literals.
    ''' </summary>
    Private m_ExtWallIndex As Integer
    Private m_derangedPolyIndex As Integer
    Private m_flowDirIndex As Integer
    Private m_sinkLinkIndex As Integer
    Private m_sinkPointIndex As Integer
    Private m_hydroDEMIndex As Integer
    Private m_sinkWshdIndex As Integer

    ''' <summary>
    ''' Mode flag. Any nonzero value means the parameters are built without configuration; 0 means
    ''' they come from the project configuration. It is also passed to every
    ''' GetGPParameterFromApLayer call, and UpdateParameters sets it to 0.
    ''' </summary>
    Private m_iInitTool As Integer = -9999
    ''' <summary>
    ''' Cached parameter array from the unconfigured mode, returned unchanged by ParameterInfo until
    ''' m_iInitTool becomes 0.
    ''' </summary>
    Private m_parametersInit As IArray
#End Region
#Region "Class GUIDs"
    'GDTID{/TEST/FLOWDIRWITHSINKS}
    Public Const ClassId As String = "33b5a9a2-ea76-4da8-ac25-ac850240e0b4"
    Public Const InterfaceId As String = "d59a9b2f-0dd5-45a1-9ea5-bce9b8600986"
    Public Const EventsId As String = "dae39c06-46c5-4785-83ec-1be10ba444ac"
#End Region

#Region "Constructor"
    'class constructor
    Public Sub New()
        'initialize the GPTool
        m_metaDataFile = "FlowDirWithSinks_archydro.xml"
        m_helpContextID = 60030011
        ' Used only in Execute, where its AddOutputsToMap setting decides whether results are
        ' added to the map.
        m_geoProcessor = New GeoProcessor
        m_gpUtilities = New GPUtilitiesClass

    End Sub

#End Region
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            ' Must equal the name FullName passes to GetFunctionName, or the factory would resolve
            ' a different function.
            Return "FlowDirWithSinks"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Flow Direction with Sinks"
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Try
                ' In configured mode, the program manager is fetched from the map, with the XML
                ' file as a fallback that also supplies the node name. Otherwise, a cached
                ' unconfigured array is returned at once, skipping the rebuild.
                If m_iInitTool = 0 Then
                    If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilitiesClass
                    m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                    If m_apProgMgr Is Nothing Then
                        m_apProgMgr = New ApProgworkMgr
                        m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                        m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                    Else
                        m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                    End If
                ElseIf m_parametersInit IsNot Nothing Then
                    Return m_parametersInit
                End If

                Dim [paramArray] As IArray = New ESRI.ArcGIS.esriSystem.Array
                Dim gpParam As IGPParameterEdit3 = New GPParameterClass

                'make first parameter
                Dim outputFC As String
                ' outputFC is passed to each configured GetApLayer call and then as the first
                ' argument for the output parameters; input parameters pass an empty string in
                ' that position.
                Dim outApLayer As ApLayer
                Dim gpParamOut As IGPParameterEdit3 = New GPParameterClass
                ' Configured mode looks the layer up by tag name in the project; otherwise an
                ' ApLayer is built that carries only the tag name and layer type, with no data
                ' behind it.
                If m_iInitTool = 0 Then
                    outApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
                                                       "HydroDEM", outputFC, True)
                Else
                    outApLayer = New ApLayer
                    outApLayer.TagName = "HydroDEM"
                    outApLayer.LayerType = ApLayer.ApLayerType.ApGeoDatasetLayer
                End If
                gpParam = ApConfigGP.GetGPParameterFromApLayer("", outApLayer, "in_hydrodem_raster", _
                                                                esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                                esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                [paramArray].Add(gpParam)
                ' Recorded so UpdateParameters can find the DEM value when it derives output
                ' properties.
                m_hydroDEMIndex = 0

                ''make 'outFile' parameter
                If m_iInitTool = 0 Then
                    outApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
                                                       "DerangedPoly", outputFC, True)
                Else
                    outApLayer = New ApLayer
                    outApLayer.TagName = "DerangedPoly"
                    outApLayer.LayerType = ApLayer.ApLayerType.ApFeatureLayer
                End If
                gpParam = ApConfigGP.GetGPParameterFromApLayer("", outApLayer, "in_deranged_poly_features", _
                                                                esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                                esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                [paramArray].Add(gpParam)
                ' DerangedPoly is a required input feature layer at index 1; Execute later
                ' requires it to carry HYDROID and ISSINK fields.
                m_derangedPolyIndex = 1

                If m_iInitTool = 0 Then
                    outApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
                                                    "FlowDirGrid", outputFC, True)
                Else
                    outApLayer = New ApLayer
                    outApLayer.TagName = "FlowDirGrid"
                    outApLayer.LayerType = ApLayer.ApLayerType.ApGeoDatasetLayer
                End If
                ' Outputs use esriGPParameterDirectionOutput and receive outputFC from the
                ' preceding GetApLayer call, so the configured mode can offer a default output
                ' name.
                gpParamOut = ApConfigGP.GetGPParameterFromApLayer(outputFC, outApLayer, "out_flow_direction_raster", _
                                                                esriGPParameterDirection.esriGPParameterDirectionOutput, _
                                                                esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                [paramArray].Add(gpParamOut)
                m_flowDirIndex = 2

                ''make 'outFile' parameter
                If m_iInitTool = 0 Then
                    outApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
                                                       "SinkPoint", outputFC, True)
                Else
                    outApLayer = New ApLayer
                    outApLayer.TagName = "SinkPoint"
                    outApLayer.LayerType = ApLayer.ApLayerType.ApFeatureLayer
                End If
                ' SinkPoint is a feature layer output, unlike the three raster outputs.
                gpParamOut = ApConfigGP.GetGPParameterFromApLayer(outputFC, outApLayer, "out_sinkpoint_features", _
                                                                esriGPParameterDirection.esriGPParameterDirectionOutput, _
                                                                esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                [paramArray].Add(gpParamOut)
                m_sinkPointIndex = 3

                If m_iInitTool = 0 Then
                    outApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
                                                        "SinkLink", outputFC, True)
                Else
                    outApLayer = New ApLayer
                    outApLayer.TagName = "SinkLink"
                    outApLayer.LayerType = ApLayer.ApLayerType.ApGeoDatasetLayer
                End If
                gpParamOut = ApConfigGP.GetGPParameterFromApLayer(outputFC, outApLayer, "out_sinklink_raster", _
                                                                esriGPParameterDirection.esriGPParameterDirectionOutput, _
                                                                esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                [paramArray].Add(gpParamOut)
                m_sinkLinkIndex = 4

                If m_iInitTool = 0 Then
                    outApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
                                                       "SinkWatershedGrid", outputFC, True)
                Else
                    outApLayer = New ApLayer
                    outApLayer.TagName = "SinkWatershedGrid"
                    outApLayer.LayerType = ApLayer.ApLayerType.ApGeoDatasetLayer
                End If
                gpParamOut = ApConfigGP.GetGPParameterFromApLayer(outputFC, outApLayer, "out_sinkwatershed_raster", _
                                                                 esriGPParameterDirection.esriGPParameterDirectionOutput, _
                                                                 esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                [paramArray].Add(gpParamOut)
                m_sinkWshdIndex = 5

                'External wall polygon 'in_external_wall_features'
                If m_iInitTool = 0 Then
                    outApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
                                                       "ExtWallPoly", outputFC, True)
                Else
                    outApLayer = New ApLayer
                    outApLayer.TagName = "ExtWallPoly"
                    outApLayer.LayerType = ApLayer.ApLayerType.ApFeatureLayer
                End If
                ' The external wall polygons are the only optional parameter. The value is cleared
                ' on the next line, so no configured layer is preselected, and Execute does not
                ' report an error for index 6.
                gpParam = ApConfigGP.GetGPParameterFromApLayer("", outApLayer, "in_external_wall_features", _
                                                                esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                                esriGPParameterType.esriGPParameterTypeOptional, m_iInitTool)
                gpParam.Value = Nothing
                [paramArray].Add(gpParam)
                m_ExtWallIndex = 6

                ' Only the unconfigured array is cached. In configured mode the array is rebuilt
                ' on every call, so it reflects the current configuration.
                If Not m_iInitTool = 0 Then
                    m_parametersInit = [paramArray]
                End If
                Return [paramArray]
            Catch ex As Exception
                ' On an exception the error is only logged, and the property returns Nothing;
                ' Validate and UpdateParameters then store that Nothing in m_parameters.
                Call ApConfig.Write2Log(ex.ToString)
            Finally
                ' Because this is in Finally, a full collection and a wait for finalizers run on
                ' every call, including the early return of the cached array.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    Public Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, _
                             ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Try
            'Get the array to store the parameter info
            If m_parameters Is Nothing Then
                ' Fetched once; later calls reuse the stored array, which UpdateParameters may
                ' have replaced with paramvalues.
                m_parameters = Me.ParameterInfo
            End If

            If updateValues Then
                ' Runs before InternalValidate, so a first update can switch the tool to
                ' configured mode and fill default values before they are checked.
                UpdateParameters(paramvalues, envMgr)
            End If

            'Call InternalValidate to perform minimum gptoolbox validation
            Dim gpMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, _
                                                                           True, envMgr)
            ' Lets UpdateMessages inspect the framework messages after InternalValidate has
            ' produced them.
            UpdateMessages(paramvalues, envMgr, gpMessages)

            Return gpMessages
        Catch ex As Exception
            Call ApConfig.Write2Log(ex.ToString)
            ' Any exception is turned into a fresh message set holding a single error with code 2
            ' and the exception text, instead of propagating to the framework.
            Dim errMessages As IGPMessages = New GPMessages
            errMessages.AddError(2, ex.ToString)
            Return errMessages
        End Try
    End Function
    Public Sub Execute(ByVal paramvalues As IArray, _
             ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, _
             ByVal message As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Dim htFCnameGPValue As New Hashtable()
        Dim outApLayers As ApLayers
        Dim spRef As ISpatialReference
        Dim inApLayersInMap As ApLayers
        Try
            Dim msgs As IGPMessages
            Dim pError As Boolean
            Dim inputFC As String

            Dim pStReturnMessages As String = ""
            ' A non-empty message after this check means the Spatial Analyst license check failed,
            ' so the tool stops before reading any parameter.
            RasterHelper.CheckSpatialAnalystLicense(pStReturnMessages)
            If (pStReturnMessages <> "") Then
                message.AddError(2, pStReturnMessages)
                Return
            End If

            'Call InternalValidate to perform minimium validation
            msgs = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            'Log an error if InternalValidate fail
            If (msgs.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError) Then pError = True
            ' If the HydroDEM input is empty, it takes the layer configured under the HydroDEM
            ' tag. DerangedPoly gets the same fallback below, but outputs get none.
            If msgs.GetMessage(0).IsError AndAlso m_gpUtilities.UnpackGPValue(CType(paramvalues.Element(0), IGPParameter)).IsEmpty Then
                ' Reached only when parameter 0 failed validation and is empty; the configured
                ' HydroDEM layer is packed into it.
                Dim param As IGPParameter
                param = paramvalues.Element(0)
                m_gpUtilities.UnpackGPValue(param)
                Dim apLayer0 As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
                                                   "HydroDEM", inputFC, True)
                Dim inGPValue As IGPValue = ApConfigGP.GPValueFromApLayer(inputFC, apLayer0, _
                                                                           esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(inGPValue, param)
                ' Marks that a value was filled in, so validation is run again below; the stale
                ' messages would still report the empty input.
                pError = True
            End If
            If msgs.GetMessage(1).IsError AndAlso m_gpUtilities.UnpackGPValue(CType(paramvalues.Element(1), IGPParameter)).IsEmpty Then
                Dim param As IGPParameter
                param = paramvalues.Element(1)
                m_gpUtilities.UnpackGPValue(param)
                Dim apLayer0 As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
                                                   "DerangedPoly", inputFC, True)
                Dim inGPValue As IGPValue = ApConfigGP.GPValueFromApLayer(inputFC, apLayer0, _
                                                                           esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(inGPValue, param)
                pError = True
            End If
            If pError Then
                ' Re-validation produces messages that reflect the filled-in defaults.
                msgs = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            End If

            ' From here, pError only tracks whether a specific parameter is still invalid. Each of
            ' the six required positions adds its own error, so all failing parameters are
            ' reported together.
            pError = False
            If msgs.GetMessage(0).IsError Then
                message.AddError(2, "in_hydrodem_raster not defined properly.")
                pError = True
            End If
            If msgs.GetMessage(1).IsError Then
                message.AddError(2, "in_deranged_poly_features not defined properly.")
                pError = True
            End If
            If msgs.GetMessage(2).IsError Then
                message.AddError(2, "out_flow_direction_raster not defined properly.")
                pError = True
            End If
            If msgs.GetMessage(3).IsError Then
                message.AddError(2, "out_sinkpoint_features not defined properly.")
                pError = True
            End If
            If msgs.GetMessage(4).IsError Then
                message.AddError(2, "out_sinklink_raster not defined properly.")
                pError = True
            End If
            If msgs.GetMessage(5).IsError Then
                message.AddError(2, "out_sinkwatershed_raster not defined properly.")
                pError = True
            End If
            If pError Then
                Return
            End If

            'get the input values
            Dim param0 As IGPParameter
            ' Positions 0 to 6 are the same order in which ParameterInfo built the parameters.
            param0 = paramvalues.Element(0)
            Dim inHydroDEM_GPValue As IGPValue = m_gpUtilities.UnpackGPValue(param0)
            Dim param1 As IGPParameter
            param1 = paramvalues.Element(1)
            Dim inDerangedPoly_GPValue As IGPValue = m_gpUtilities.UnpackGPValue(param1)
            Dim param2 As IGPParameter
            param2 = paramvalues.Element(2)
            Dim outFlowDirGPValue As IGPValue = m_gpUtilities.UnpackGPValue(param2)
            Dim param3 As IGPParameter = paramvalues.Element(3)
            Dim outSinkPointGPValue As IGPValue = m_gpUtilities.UnpackGPValue(param3)
            Dim param4 As IGPParameter = paramvalues.Element(4)
            Dim outSinkLinkGPValue As IGPValue = m_gpUtilities.UnpackGPValue(param4)
            Dim param5 As IGPParameter = paramvalues.Element(5)
            Dim outSinkWatershedGPValue As IGPValue = m_gpUtilities.UnpackGPValue(param5)
            Dim param6 As IGPParameter = paramvalues.Element(6)
            Dim inExtWallPolyGPValue As IGPValue = m_gpUtilities.UnpackGPValue(param6)

            ' Execute resolves the program manager itself instead of relying on state left by
            ' ParameterInfo, so both branches of the XML fallback apply here as well.
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            ' Each layer is added to outApLayers under its tag name, and the same tag is used as
            ' the key for its GP value in htFCnameGPValue; GetApLayersByGPValueCollection pairs
            ' the two. Hashtable.Add throws on a duplicate key, so each tag may appear only once.
            outApLayers = New ApLayers
            Dim outApLayer As ApLayer
            'add input HydroDEM
            outApLayer = outApLayers.Create("HydroDEM", True)
            outApLayers.Add(outApLayer, outApLayer.TagName)
            htFCnameGPValue.Add(outApLayer.TagName, inHydroDEM_GPValue)

            ' Add input DerangedPoly 
            outApLayer = outApLayers.Create("DerangedPoly", True)
            Dim outField As ApField
            Dim outFields As ApFields = outApLayer.Fields
            ' ApMustExist means the supplied deranged polygons must already have HYDROID and
            ' ISSINK fields.
            outField = outFields.Create("HYDROID", ApField.ApFieldMustExist.ApMustExist)
            outFields.Add(outField, outField.TagName)
            outField = outFields.Create("ISSINK", ApField.ApFieldMustExist.ApMustExist)
            outFields.Add(outField, outField.TagName)
            outApLayers.Add(outApLayer, outApLayer.TagName)
            htFCnameGPValue.Add(outApLayer.TagName, inDerangedPoly_GPValue)

            'Add input ExtWallPoly
            outApLayer = outApLayers.Create("ExtWallPoly", True)
            Dim outExtWallFields As ApFields = outApLayer.Fields
            outApLayers.Add(outApLayer, outApLayer.TagName)
            htFCnameGPValue.Add(outApLayer.TagName, inExtWallPolyGPValue)

            ' Add output FlowDir 
            outApLayer = outApLayers.Create("FlowDirGrid", False, ApLayer.ApLayerType.ApGeoDatasetLayer, ApLayer.ApLayerCreation.ApCreatedLayer)
            outApLayers.Add(outApLayer, outApLayer.TagName)
            htFCnameGPValue.Add(outApLayer.TagName, outFlowDirGPValue)

            'Add output SinkPoint
            outApLayer = outApLayers.Create("SinkPoint", False, ApLayer.ApLayerType.ApFeatureLayer, ApLayer.ApLayerCreation.ApCreatedOrExistingLayer)
            outFields = outApLayer.Fields
            outField = outFields.Create("HYDROID", ApField.ApFieldMustExist.ApMustCreate)
            outFields.Add(outField, outField.TagName)
            outApLayers.Add(outApLayer, outApLayer.TagName)
            htFCnameGPValue.Add(outApLayer.TagName, outSinkPointGPValue)

            'Add  output SinkLink
            outApLayer = outApLayers.Create("SinkLink", False, ApLayer.ApLayerType.ApGeoDatasetLayer, ApLayer.ApLayerCreation.ApCreatedLayer)
            outApLayers.Add(outApLayer, outApLayer.TagName)
            htFCnameGPValue.Add(outApLayer.TagName, outSinkLinkGPValue)

            'Add  output SinkWatershed
            outApLayer = outApLayers.Create("SinkWatershedGrid", False, ApLayer.ApLayerType.ApGeoDatasetLayer, ApLayer.ApLayerCreation.ApCreatedLayer)
            outApLayers.Add(outApLayer, outApLayer.TagName)
            htFCnameGPValue.Add(outApLayer.TagName, outSinkWatershedGPValue)

            ' The HydroDEM value must be castable to IDEGeoDataset; if it is not, the cast throws
            ' and the catch below reports the exception. The spatial reference obtained here is
            ' handed to layer resolution.
            spRef = CType(inHydroDEM_GPValue, IDEGeoDataset).SpatialReference
            inApLayersInMap = ApConfigGP.GetApLayersByGPValueCollection( _
                                                                          m_apProgMgr, m_configNodeName, m_ahProjName, _
                                                                          outApLayers, htFCnameGPValue, pStReturnMessages, spRef, "", False)
            ' pStReturnMessages is still empty here, because the license check returned early
            ' otherwise; any text now comes from layer resolution.
            If pStReturnMessages <> "" Then
                message.AddError(2, pStReturnMessages)
                Return
            End If

            ' Runs the hydro operation on the resolved layers. Failures are reported through
            ' pStReturnMessages and are also copied into message as an error.
            ApHydro.ArcHydroOp.FlowDirectionWithSinks(inApLayersInMap, 0, trackcancel, message, pStReturnMessages)
            If pStReturnMessages <> "" Then
                message.AddError(2, pStReturnMessages)
                Return
            End If

            ' Outputs are added only when the utilities allow adding to the map and the
            ' geoprocessor's AddOutputsToMap setting is on.
            If (m_gpUtilities.CanAddToMap) Then
                If (m_geoProcessor.AddOutputsToMap) Then
                    outApLayer = inApLayersInMap.GetApLayerByTagName("FlowDirGrid")
                    Dim outValue As ESRI.ArcGIS.Geodatabase.IGPValue
                    ' Each output follows the same sequence: look up the resolved layer by tag,
                    ' build a GP value from its full data path, pack it into the output parameter,
                    ' add it to the map under the layer name, and set the parameter text to that
                    ' path. This way the returned parameter names the location actually written.
                    outValue = m_gpUtilities.CreateParameterValue(outApLayer.FullDataPathFC, New GPRasterLayerType(), esriGPParameterDirection.esriGPParameterDirectionOutput)
                    m_gpUtilities.PackGPValue(outValue, param2)
                    m_gpUtilities.AddToMap(outValue, outApLayer.Name, False)
                    param2.Value.SetAsText(outApLayer.FullDataPathFC)
                    outApLayer = inApLayersInMap.GetApLayerByTagName("SinkPoint")
                    Dim sinkpoint_outValue As ESRI.ArcGIS.Geodatabase.IGPValue
                    ' SinkPoint is wrapped as a feature layer type; the other three outputs are
                    ' wrapped as raster layer types.
                    sinkpoint_outValue = m_gpUtilities.CreateParameterValue(outApLayer.FullDataPathFC, New GPFeatureLayerType(), esriGPParameterDirection.esriGPParameterDirectionOutput)
                    m_gpUtilities.PackGPValue(sinkpoint_outValue, param3)
                    m_gpUtilities.AddToMap(sinkpoint_outValue, outApLayer.Name, False)
                    param3.Value.SetAsText(outApLayer.FullDataPathFC)
                    outApLayer = inApLayersInMap.GetApLayerByTagName("SinkLink")
                    Dim sinklink_outValue As ESRI.ArcGIS.Geodatabase.IGPValue
                    sinklink_outValue = m_gpUtilities.CreateParameterValue(outApLayer.FullDataPathFC, New GPRasterLayerType(), esriGPParameterDirection.esriGPParameterDirectionOutput)
                    m_gpUtilities.PackGPValue(sinklink_outValue, param4)
                    m_gpUtilities.AddToMap(sinklink_outValue, outApLayer.Name, False)
                    param4.Value.SetAsText(outApLayer.FullDataPathFC)
                    outApLayer = inApLayersInMap.GetApLayerByTagName("SinkWatershedGrid")
                    Dim sinkwshd_outValue As ESRI.ArcGIS.Geodatabase.IGPValue
                    sinkwshd_outValue = m_gpUtilities.CreateParameterValue(outApLayer.FullDataPathFC, New GPRasterLayerType(), esriGPParameterDirection.esriGPParameterDirectionOutput)
                    m_gpUtilities.PackGPValue(sinkwshd_outValue, param5)
                    m_gpUtilities.AddToMap(sinkwshd_outValue, outApLayer.Name, False)
                    param5.Value.SetAsText(outApLayer.FullDataPathFC)

                End If
            End If
        Catch ex As Exception
            ' Any exception during execution, including a failed cast or lookup, becomes a single
            ' error with code 2 rather than propagating.
            message.AddError(2, ex.ToString)
        Finally
            ' Runs on every exit, including the early returns. spRef is still Nothing if the
            ' method returned before the DEM was read, which is why it is checked.
            If Not (spRef Is Nothing) Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(spRef)
                spRef = Nothing
            End If
            If Not (htFCnameGPValue Is Nothing) Then
                htFCnameGPValue.Clear()
                htFCnameGPValue = Nothing
            End If
            inApLayersInMap = Nothing
            outApLayers = Nothing
        End Try
    End Sub
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public ReadOnly Property FullName() As IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            Dim functionFactory As IGPFunctionFactory
            Dim functionName As IName

            ' The function name is produced by the same factory that registers the tool, keyed by
            ' the string that Name returns.
            functionFactory = CType(New AHGPFunctionFactory, IGPFunctionFactory)

            functionName = CType(functionFactory.GetFunctionName("FlowDirWithSinks"), IName)
            Return functionName
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
        ' Returning Nothing leaves the rendering of outputs to the framework.
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
        Get
            ' The Long field is narrowed to the Integer the interface expects.
            Return CInt(m_helpContextID)
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property
    'Called when the function is initially loaded to check for additional licenses.
    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        ' Always reports licensed at load time; the Spatial Analyst license is checked only when
        ' Execute runs.
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            'return nothing to increase performance as function might open dialog.
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property DialogCLSID1() As UID
        Get

        End Get
    End Property

    Public ReadOnly Property DisplayName1() As String
        Get

        End Get
    End Property

    'Such as : FlowDirectionWithSinks
    Public Sub Execute1(ByVal paramvalues As IArray, ByVal TrackCancel As ITrackCancel, _
                       ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) _

    End Sub

    Public ReadOnly Property FullName1() As IName
        Get

        End Get
    End Property

    Public Function GetRenderer1(ByVal pParam As IGPParameter) As Object

    End Function

    Public ReadOnly Property HelpContext1() As Integer
        Get

        End Get
    End Property

    Public ReadOnly Property HelpFile1() As String
        Get

        End Get
    End Property

    Public Function IsLicensed1() As Boolean

    End Function

    Public ReadOnly Property MetadataFile1() As String
        Get

        End Get
    End Property

    Public ReadOnly Property Name1() As String
        Get

        End Get
    End Property

    Public ReadOnly Property ParameterInfo1() As IArray
        Get

        End Get
    End Property

    Public Sub UpdateMessages(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager, ByVal Messages As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            If (CType(Messages, IGPMessage).IsError) Then
                'Update messages.
            End If
        Catch ex As Exception
            Call ApConfig.Write2Log(ex.ToString)
        End Try
    End Sub
    Public Sub UpdateParameters(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try
            ' First update in unconfigured mode: the flag is switched to 0, so ParameterInfo now
            ' builds the configured parameters whose values act as defaults.
            If m_iInitTool <> 0 Then
                m_iInitTool = 0
                m_parameters = ParameterInfo
                If Not m_parameters Is Nothing Then
                    Dim i As Integer
                    ' Walks the parameters in order and stops at the first one whose value already
                    ' has text, copying configured text into the empty ones before it. For
                    ' example, if HydroDEM is empty but DerangedPoly is set, only HydroDEM
                    ' receives its default; parameters 2 to 6 stay as they are even if empty.
                    ' paramvalues must have at least as many elements as m_parameters.
                    For i = 0 To m_parameters.Count - 1
                        Dim paramvarPar As IGPParameter3
                        paramvarPar = paramvalues.Element(i)
                        Dim valuePar As IGPValue
                        valuePar = m_gpUtilities.UnpackGPValue(paramvarPar)
                        If (valuePar.GetAsText() <> "") Then Exit For
                        Dim paramvarInit As IGPParameter
                        paramvarInit = m_parameters.Element(i)
                        Dim valueInit As IGPValue
                        valueInit = m_gpUtilities.UnpackGPValue(paramvarInit)
                        valuePar.SetAsText(valueInit.GetAsText())
                        m_gpUtilities.PackGPValue(valuePar, paramvarPar)
                    Next
                End If
            End If
            ' From here on, m_parameters is the caller's values array; Validate and Execute
            ' validate against it.
            m_parameters = paramvalues
            Dim paramvar As IGPParameter = paramvalues.Element(m_hydroDEMIndex)

            ' Get the Feature Class or Shapefile name
            Dim pValue As IGPValue = m_gpUtilities.UnpackGPValue(paramvar)
            ' Output properties are derived only once a HydroDEM value exists. Each raster output
            ' and the sink point output is unpacked, adjusted by UpdateOutputProperties using the
            ' DEM value and the environment, and packed back.
            If Not pValue.IsEmpty Then
                Dim paramvar1 As IGPParameter = paramvalues.Element(m_flowDirIndex)
                Dim pValue1 As IGPValue = m_gpUtilities.UnpackGPValue(paramvar1)
                ApConfigGP.UpdateOutputProperties(pEnvMgr, pValue, pValue1)
                m_gpUtilities.PackGPValue(pValue1, paramvar1)

                paramvar1 = paramvalues.Element(m_sinkLinkIndex)
                pValue1 = m_gpUtilities.UnpackGPValue(paramvar1)
                ApConfigGP.UpdateOutputProperties(pEnvMgr, pValue, pValue1)
                m_gpUtilities.PackGPValue(pValue1, paramvar1)

                paramvar1 = paramvalues.Element(m_sinkWshdIndex)
                pValue1 = m_gpUtilities.UnpackGPValue(paramvar1)
                ApConfigGP.UpdateOutputProperties(pEnvMgr, pValue, pValue1)
                m_gpUtilities.PackGPValue(pValue1, paramvar1)

                paramvar1 = paramvalues.Element(m_sinkPointIndex)
                pValue1 = m_gpUtilities.UnpackGPValue(paramvar1)
                ApConfigGP.UpdateOutputProperties(pEnvMgr, pValue, pValue1)
                m_gpUtilities.PackGPValue(pValue1, paramvar1)

            End If
        Catch ex As Exception
            ' Failures are logged only; no message reaches the tool dialog, and the parameters
            ' keep whatever values they held when the exception occurred.
            Call ApConfig.Write2Log(ex.ToString)
        End Try
    End Sub

    Public Function Validate1(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages

    End Function

End Class
