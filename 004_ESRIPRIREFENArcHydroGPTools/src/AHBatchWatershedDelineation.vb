' Implements a geoprocessing tool that delineates watersheds in batch. Its inputs are a point
' feature class, flow direction and stream rasters, and catchment and adjoint catchment feature
' classes, and it writes watershed and watershed point feature classes. ParameterInfo builds nine
' parameters in a fixed order and records each one's position in an index field, which
' UpdateParameters and Execute then use to read values. Until UpdateParameters first runs,
' m_iInitTool holds -9999 and ParameterInfo returns cached placeholder definitions. That first
' call sets it to 0, after which definitions are looked up from the ArcHydroTools.xml
' configuration. Execute resolves the chosen datasets into ApLayers, derives a snap tolerance in
' map units, calls ArcHydroOp.DelineateWatershedBatch and can then add both outputs to the map.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesRaster

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro

''' <summary>
''' One instance keeps its state across ParameterInfo, Validate, UpdateParameters and Execute, so
''' the index and configuration fields set by one call are read by the next.
''' </summary>
Public Class AHBatchWatershedDelineation
    Implements IGPFunction2

    'Member variables
    'geoprocessing
    Private m_geoProcessor As GeoProcessor = New GeoProcessorClass
    ''' <summary>
    ''' Created in ParameterInfo when it runs in config mode, or in Validate; Execute and
    ''' UpdateParameters use it without creating it.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Starts as the definitions from ParameterInfo. After the first UpdateParameters call it
    ''' refers to the incoming values array, and Execute passes it to InternalValidate.
    ''' </summary>
    Private m_parameters As IArray
    Private m_metaDataFile As String = "BatchWatershedDelineation_archydro.xml"
    Private m_helpContextID As Long = 60100003
    'ApFramework
    Private m_ahdName As String
    ''' <summary>
    ''' Project name taken from the map element, set only when a program manager is found in the
    ''' map; otherwise it keeps its last value and is passed as is to configuration lookups.
    ''' </summary>
    Private m_ahProjName As String
    ''' <summary>
    ''' Program manager holding the loaded configuration; set by ParameterInfo in config mode and
    ''' set again at the start of every Execute.
    ''' </summary>
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Node name returned by LoadXml, and passed to GetProgMgrInMap on later lookups.
    ''' </summary>
    Private m_configNodeName As String
    'parameters
    Private m_batchPointIndex As Integer
    ''' <summary>
    ''' These index fields are assigned only inside ParameterInfo (0 through 8), so they stay 0
    ''' until ParameterInfo has run; each must match the order of the paramList.Add calls there.
    ''' </summary>
    Private m_flowDirIndex As Integer
    Private m_streamGridIndex As Integer
    Private m_snapStreamGridIndex As Integer
    Private m_catchmentIndex As Integer
    Private m_adjointCatchmentIndex As Integer
    Private m_watershedIndex As Integer
    Private m_watershedPointIndex As Integer
    Private m_clearfeaturesIndex As Integer
    ''' <summary>
    ''' -9999 marks placeholder mode, where ParameterInfo builds definitions without reading
    ''' configuration; UpdateParameters sets it to 0 once, and ParameterInfo stays in config mode
    ''' from then on.
    ''' </summary>
    Private m_iInitTool As Integer = -9999
    ''' <summary>
    ''' Cache of the placeholder definitions, filled only in placeholder mode and returned by later
    ''' placeholder-mode calls.
    ''' </summary>
    Private m_parametersInit As IArray

    Public Sub New()

    End Sub

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Return "BatchWatershedDelineation"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Batch Watershed Delineation"
        End Get
    End Property

    ''' <summary>
    ''' Looks up the name object through the factory with the same string that Name returns, so the
    ''' two must stay in step.
    ''' </summary>
    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            Dim pFactory As IGPFunctionFactory = New AHGPFunctionFactory
            Return CType(pFactory.GetFunctionName("BatchWatershedDelineation"), IName)
        End Get
    End Property

    Public Function GetRenderer(pParam As IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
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

    ''' <summary>
    ''' Builds the nine parameter definitions in a fixed order. In placeholder mode each ApLayer
    ''' carries only a tag and a layer type, and the result is cached; in config mode each is
    ''' resolved from configuration and a new array is returned on every call.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Try
                Dim paramList As IArray
                Dim paramCoor As IGPParameterEdit3
                Dim pApLayer As ApLayer
                Dim dataName As String

                'initialize progMgr
                If m_iInitTool = 0 Then
                    If m_gpUtilities Is Nothing Then
                        ' The utilities object is created here in config mode, or in Validate if that runs first.
                        ' UpdateParameters reaches this before its own first use of m_gpUtilities.
                        m_gpUtilities = New GPUtilitiesClass
                    End If
                    ' Looks for a program manager attached to the current map under the node name;
                    ' when none exists, the XML in the application folder is loaded and its node
                    ' name kept for later lookups.
                    m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

                    If m_apProgMgr Is Nothing Then
                        m_apProgMgr = New ApProgworkMgr
                        m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                        m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                    Else
                        ' With a map-based manager, the project name is the map's element name,
                        ' used by every GetApLayer call below.
                        m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                    End If
                Else
                    ' Placeholder mode after the first build: the cached array is returned, so
                    ' repeated calls give the same definitions.
                    If Not m_parametersInit Is Nothing Then
                        Return m_parametersInit
                    End If
                End If


                paramList = New ESRI.ArcGIS.esriSystem.Array
                paramCoor = New GPParameter

                'the second parameter must be constructed as below when it is gp value table.also you can not add output rest tables from gpvalue table.
                'you must add the rest tables one by one with ApLayers.add method if you want to do the output rest table.
                Dim pGPTable As IGPParameter2 = New GPParameter


                '1 batchPoint as input fc
                If m_iInitTool = 0 Then
                    ' Config mode resolves the layer tagged BatchPoint from the project
                    ' configuration; the same dataName variable is passed to every lookup and
                    ' later handed to the output parameters.
                    pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "BatchPoint", dataName, True, ApLayer.ApLayerType.ApLayerUndefined, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApHasNone, ApLayer.ApHas.ApHasNone, Nothing)
                Else
                    ' Placeholder mode: a bare layer with only a tag and a type, so no
                    ' configuration is read.
                    pApLayer = New ApLayer
                    pApLayer.TagName = "BatchPoint"
                    pApLayer.LayerType = ApLayer.ApLayerType.ApLayerFeatureClass
                End If
                paramCoor = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_batchpoint_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                paramList.Add(paramCoor)
                m_batchPointIndex = 0

                '2 flowDirGrid as input grid
                If m_iInitTool = 0 Then
                    pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowDirGrid", dataName, True, ApLayer.ApLayerType.ApLayerUndefined, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApHasNone, ApLayer.ApHas.ApHasNone, Nothing)
                Else
                    pApLayer = New ApLayer
                    pApLayer.TagName = "FlowDirGrid"
                    pApLayer.LayerType = ApLayer.ApLayerType.ApLayerRasterDataset
                End If
                paramCoor = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_flow_direction_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                paramList.Add(paramCoor)
                m_flowDirIndex = 1

                '3 streamGrid as input grid
                If m_iInitTool = 0 Then
                    pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "StreamGrid", dataName, True, ApLayer.ApLayerType.ApLayerUndefined, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApHasNone, ApLayer.ApHas.ApHasNone, Nothing)
                Else
                    pApLayer = New ApLayer
                    pApLayer.TagName = "StreamGrid"
                    pApLayer.LayerType = ApLayer.ApLayerType.ApLayerRasterDataset
                End If
                paramCoor = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_stream_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                paramList.Add(paramCoor)
                m_streamGridIndex = 2

                '4 snapStreamGrid as input grid
                If m_iInitTool = 0 Then
                    pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SnapStreamGrid", dataName, True, ApLayer.ApLayerType.ApLayerUndefined, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApHasNone, ApLayer.ApHas.ApHasNone, Nothing)
                Else
                    pApLayer = New ApLayer
                    pApLayer.TagName = "SnapStreamGrid"
                    pApLayer.LayerType = ApLayer.ApLayerType.ApLayerRasterDataset
                End If
                ' The only optional raster input. When the resolved snap stream layer has no
                ' raster layer, Execute measures the snap tolerance from the stream raster's cells
                ' instead.
                paramCoor = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_snapstream_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional, m_iInitTool)
                paramList.Add(paramCoor)
                m_snapStreamGridIndex = 3

                '5 catchment as input fc
                If m_iInitTool = 0 Then
                    pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Catchment", dataName, True, ApLayer.ApLayerType.ApLayerUndefined, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApHasNone, ApLayer.ApHas.ApHasNone, Nothing)
                Else
                    pApLayer = New ApLayer
                    pApLayer.TagName = "Catchment"
                    pApLayer.LayerType = ApLayer.ApLayerType.ApLayerFeatureClass
                End If
                paramCoor = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_catchment_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                paramList.Add(paramCoor)
                m_catchmentIndex = 4

                '6 adjointCatchment as input fc
                If m_iInitTool = 0 Then
                    pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "AdjointCatchment", dataName, True, ApLayer.ApLayerType.ApLayerUndefined, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApHasNone, ApLayer.ApHas.ApHasNone, Nothing)
                Else
                    pApLayer = New ApLayer
                    pApLayer.TagName = "AdjointCatchment"
                    pApLayer.LayerType = ApLayer.ApLayerType.ApLayerFeatureClass
                End If
                paramCoor = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_adjointcatchment_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                paramList.Add(paramCoor)
                m_adjointCatchmentIndex = 5

                '7
                paramCoor = ApConfigGP.GetGPParameterBoolean(ApConfigGP.ReturnBooleanDomain("CLEARFEATURES_YES", "CLEARFEATURES_NO"), False, "clear_features", "Clear Existing Features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                paramList.Add(paramCoor)
                m_clearfeaturesIndex = 6


                'out_watershed
                '8 watershed as output fc
                If m_iInitTool = 0 Then
                    ' Config mode resolves the output layer under the Watershed tag, through the
                    ' same shared dataName variable.
                    pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Watershed", dataName, True, ApLayer.ApLayerType.ApLayerUndefined, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApHasNone, ApLayer.ApHas.ApHasNone, Nothing)
                Else
                    pApLayer = New ApLayer
                    pApLayer.TagName = "Watershed"
                    pApLayer.LayerType = ApLayer.ApLayerType.ApLayerFeatureClass
                End If
                ' Outputs pass dataName as the first argument, whereas every input passes an empty
                ' string.
                paramCoor = ApConfigGP.GetGPParameterFromApLayer(dataName, pApLayer, "out_watershed_features", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                paramList.Add(paramCoor)
                m_watershedIndex = 7

                '9 watershedPoint as output fc
                If m_iInitTool = 0 Then
                    pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "WatershedPoint", dataName, True, ApLayer.ApLayerType.ApLayerUndefined, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApHasNone, ApLayer.ApHas.ApHasNone, Nothing)
                Else
                    pApLayer = New ApLayer
                    pApLayer.TagName = "WatershedPoint"
                    pApLayer.LayerType = ApLayer.ApLayerType.ApLayerFeatureClass
                End If
                paramCoor = ApConfigGP.GetGPParameterFromApLayer(dataName, pApLayer, "out_watershedpoint_features", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                paramList.Add(paramCoor)
                m_watershedPointIndex = 8

                ' Only placeholder-mode lists are cached; config-mode lists are rebuilt on each
                ' call.
                If Not m_iInitTool = 0 Then
                    m_parametersInit = paramList
                End If

                Return paramList

            Catch ex As Exception
                ' Logs and falls through, so the property returns Nothing on failure.
                ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Finally
                ' Runs on every path, including the cached return, forcing a collection and
                ' waiting for finalizers before control goes back.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Makes sure definitions exist and refreshes dependent outputs when updateValues is set. It
    ''' then runs the standard internal validation and passes the resulting messages to
    ''' UpdateMessages.
    ''' </summary>
    Public Function Validate(paramvalues As ESRI.ArcGIS.esriSystem.IArray, updateValues As Boolean, envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Try

            If m_parameters Is Nothing Then
                ' On the first call this returns placeholder definitions, since m_iInitTool is
                ' still -9999.
                m_parameters = ParameterInfo
            End If

            If updateValues Then
                ' Runs before InternalValidate, because it can fill empty values with configured
                ' defaults and replace m_parameters with paramvalues.
                UpdateParameters(paramvalues, envMgr)
            End If

            If m_gpUtilities Is Nothing Then
                m_gpUtilities = New GPUtilitiesClass
            End If

            ' Any exception in this method is logged, and the function then returns messages
            ' holding that error.
            Dim messages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, messages)
            Return messages


        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Dim errMessages As IGPMessages = New GPMessagesClass
            ' Exceptions become a single error message instead of propagating to the caller.
            errMessages.AddError(2, ex.Message)
            Return errMessages
        End Try
    End Function

    ''' <summary>
    ''' On the first call, fills empty values from configuration. Then, for each output that has a
    ''' value, it applies the configured field schema and copies output properties derived from the
    ''' flow direction value.
    ''' </summary>
    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try

            Dim param As IGPParameter
            Dim gpValue As IGPValue
            Dim tmpParam As IGPParameter
            Dim tmpGpValue As IGPValue
            Dim pApLayers As ApLayers
            Dim pApLayer As ApLayer
            Dim pApField As ApField
            Dim i As Integer

            ' First call only. Rebuild the definitions from config, then copy their default text
            ' into the incoming values that are empty. Parameters that already have text keep it.
            If m_iInitTool <> 0 Then
                ' Switches to config mode before calling ParameterInfo, so that call reads
                ' configuration instead of returning the placeholder cache.
                m_iInitTool = 0
                m_parameters = ParameterInfo
                If Not m_parameters Is Nothing Then
                    ' Definitions and incoming values are matched position by position, so
                    ' paramvalues needs at least as many elements as m_parameters.
                    For i = 0 To m_parameters.Count - 1
                        Dim tmpGPParam As ESRI.ArcGIS.Geoprocessing.IGPParameter3 = paramvalues.Element(i)
                        Dim tmpGPValue1 As IGPValue = m_gpUtilities.UnpackGPValue(tmpGPParam)
                        If Not tmpGPValue1.GetAsText() = "" Then
                            Continue For
                        End If
                        param = m_parameters.Element(i)
                        gpValue = m_gpUtilities.UnpackGPValue(param)
                        ' Only the text form of the configured default is carried over; the value
                        ' is then packed back into the incoming parameter.
                        tmpGPValue1.SetAsText(gpValue.GetAsText())
                        m_gpUtilities.PackGPValue(tmpGPValue1, tmpGPParam)
                    Next i
                End If
            End If

            ' From here on m_parameters is the live values array, and Validate passes it to
            ' InternalValidate after this returns.
            m_parameters = paramvalues

            ' The flow direction value is the source for output properties below. When it is
            ' empty, outputs still get their field schema but no properties.
            param = paramvalues.Element(m_flowDirIndex)
            gpValue = m_gpUtilities.UnpackGPValue(param)

            '1 parameter: out_watershed
            pApLayers = New ApLayers
            ' Template layers name the fields each output carries; below, only their tags are
            ' used, to fetch the configured layer.
            pApLayer = pApLayers.Create("Watershed", False)
            With pApLayer.Fields
                pApField = .Create("HYDROID", ApField.ApFieldMustExist.Existed)
                .Add(pApField, pApField.TagName)
                pApField = .Create("NAME", ApField.ApFieldMustExist.Existed)
                .Add(pApField, pApField.TagName)
            End With
            pApLayers.Add(pApLayer, pApLayer.TagName)

            '2 parameter
            pApLayer = pApLayers.Create("WatershedPoint", False)
            With pApLayer.Fields
                pApField = .Create("HYDROID", ApField.ApFieldMustExist.Existed)
                .Add(pApField, pApField.TagName)
                pApField = .Create("DRAINID", ApField.ApFieldMustExist.Existed)
                .Add(pApField, pApField.TagName)
                pApField = .Create("NAME", ApField.ApFieldMustExist.Existed)
                .Add(pApField, pApField.TagName)
                pApField = .Create("DESCRIPTION", ApField.ApFieldMustExist.Existed)
                .Add(pApField, pApField.TagName)
            End With
            pApLayers.Add(pApLayer, pApLayer.TagName)


            'watershed
            tmpParam = paramvalues.Element(m_watershedIndex) '7
            tmpGpValue = m_gpUtilities.UnpackGPValue(tmpParam)
            ' Empty outputs are left untouched.
            If Not tmpGpValue.IsEmpty Then
                pApLayer = pApLayers.GetApLayerByTagName("Watershed")
                ' Replaces the template with the layer from configuration, so the fields applied
                ' come from configuration and not from the template above.
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayer.TagName, "", True, ApLayer.ApLayerType.ApLayerUndefined, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApHasNone, ApLayer.ApHas.ApHasNone, Nothing)
                ApConfigGP.UpdateGPParameterWithFields(tmpParam, pApLayer)

                If Not gpValue.IsEmpty Then
                    ' Derives output properties from the environment and the flow direction value,
                    ' then packs them back into the output parameter.
                    ApConfigGP.UpdateOutputProperties(pEnvMgr, gpValue, tmpGpValue)
                    m_gpUtilities.PackGPValue(tmpGpValue, tmpParam)
                End If
            End If

            'watershed point
            tmpParam = paramvalues.Element(m_watershedPointIndex) '9
            tmpGpValue = m_gpUtilities.UnpackGPValue(tmpParam)
            ' Same steps as for the watershed output, keyed by the WatershedPoint tag.
            If Not tmpGpValue.IsEmpty Then
                pApLayer = pApLayers.GetApLayerByTagName("WatershedPoint")
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayer.TagName, "", True, ApLayer.ApLayerType.ApLayerUndefined, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApHasNone, ApLayer.ApHas.ApHasNone, Nothing)
                ApConfigGP.UpdateGPParameterWithFields(tmpParam, pApLayer)

                If Not gpValue.IsEmpty Then
                    ApConfigGP.UpdateOutputProperties(pEnvMgr, gpValue, tmpGpValue)
                    m_gpUtilities.PackGPValue(tmpGpValue, tmpParam)
                End If
            End If

        Catch ex As Exception
            ' Errors are only logged; any changes made before the failure remain in the
            ' parameters.
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the messages as a single IGPMessage and returns at once when it is an error; neither
    ''' case adds any messages.
    ''' </summary>
    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            Dim msg As IGPMessage = Messages
            If msg.IsError Then
                Return
            End If

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Checks the Spatial Analyst license, reloads configuration and debug level, and resolves the
    ''' nine values into configured ApLayers. It then computes the snap tolerance, runs the batch
    ''' delineation and adds both outputs to the map when allowed. Any exception is logged and
    ''' reported as an error message.
    ''' </summary>
    Public Sub Execute(paramvalues As IArray, trackcancel As ITrackCancel, envMgr As IGPEnvironmentManager, message As IGPMessages) Implements IGPFunction2.Execute
        Dim iMsgType As Integer
        Dim sMsg As String

        Dim sErr As String

        Dim htGPValues As Hashtable = New Hashtable
        Dim pApLayers As ApLayers
        Dim pApLayer As ApLayer
        Dim apLayersSelected As ApLayers
        Dim pApField As ApField
        Dim pRster As IRasterLayer
        '
        'input parameters
        '
        Dim batchPointParam As IGPParameter
        Dim batchPointGpValue As IGPValue
        Dim flowDirParam As IGPParameter
        Dim flowDirGpValue As IGPValue
        Dim streamGridParam As IGPParameter
        Dim streamGridGpValue As IGPValue
        Dim snapStreamGridParam As IGPParameter
        Dim snapStreamGridGpValue As IGPValue

        Dim catchmentParam As IGPParameter
        Dim catchmentGpValue As IGPValue
        Dim adjointCatchmentParam As IGPParameter
        Dim adjointCatchmentGpValue As IGPValue
        Dim clearfeaturesParam As IGPParameter
        Dim clearfeaturesGpValue As IGPValue
        Dim bClearFeatures As Boolean
        '
        'output parameters
        '
        Dim watershedParam As IGPParameter
        Dim watershedGpValue As IGPValue
        Dim watershedPointParam As IGPParameter
        Dim watershedPointGpValue As IGPValue

        Dim sNumCells As String
        Dim dSnapTolerance As Double
        Dim dSnapToleranceMapUnit As Double

        Dim tStart As Long = DateTime.Now.Ticks

        Dim spatialRef As ISpatialReference = Nothing

        Dim iProgDebugLevelSav As Integer

        Try
            '1. Check licenses
            '1.1 Spatial Analyst 
            If (ApConfigBasic.ProgDebugLevel And 1) = 1 Then
                ' Bit 1 of the debug level turns on timing entries; tStart is the tick count taken
                ' on entry.
                ApConfigBasic.write2Log(Me.GetType().Name & " start.", False, tStart)
            End If
            ' A non-empty sErr means the license check failed, and the run stops before any data
            ' is read.
            RasterHelper.CheckSpatialAnalystLicense(sErr)
            If Not sErr = "" Then
                message.AddError(2, sErr)
                Exit Sub
            End If

            'check whether input is valid.

            iMsgType = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr).MaxSeverity

            ' Configuration is loaded again here in the same way as in ParameterInfo: the manager
            ' from the map if present, otherwise the XML in the application folder.
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            '
            'Set debug level first.
            '
            ApConfigBasic.ProgDebugLevel = m_apProgMgr.GetProgDebug(m_configNodeName, "")
            ' The level read from configuration replaces the value held before this call, so the
            ' bit-1 check at the top of this method used the earlier value.
            message.AddMessage("DebugLevel=" & ApConfigBasic.ProgDebugLevel)
            If ApConfigBasic.ProgDebugLevel > 0 Then
                ' Any positive level opens the log file before further logging.
                ApConfigBasic.OpenLogFile("ApGP", "C:\Temp", True, 14)
                ApConfigBasic.write2Log("AHBatchWatershedDelineation.Execute: ConfigLoaded From: " & m_ahdName, True)
            End If

            iProgDebugLevelSav = ApConfigBasic.ProgDebugLevel

            'get all parameters
            '1 batchPointParam
            batchPointParam = paramvalues.Element(m_batchPointIndex)
            ' Each value is fetched by the index recorded in ParameterInfo, so ParameterInfo must
            ' have run before Execute.
            batchPointGpValue = m_gpUtilities.UnpackGPValue(batchPointParam)
            '2 flowDirParam
            flowDirParam = paramvalues.Element(m_flowDirIndex)
            flowDirGpValue = m_gpUtilities.UnpackGPValue(flowDirParam)
            '3 streamGridParam
            streamGridParam = paramvalues.Element(m_streamGridIndex)
            streamGridGpValue = m_gpUtilities.UnpackGPValue(streamGridParam)
            '4 snapStreamGridParam
            snapStreamGridParam = paramvalues.Element(m_snapStreamGridIndex)
            snapStreamGridGpValue = m_gpUtilities.UnpackGPValue(snapStreamGridParam)

            '5 catchmentParam
            catchmentParam = paramvalues.Element(m_catchmentIndex)
            catchmentGpValue = m_gpUtilities.UnpackGPValue(catchmentParam)
            '6 adjointCatchmentParam
            adjointCatchmentParam = paramvalues.Element(m_adjointCatchmentIndex)
            adjointCatchmentGpValue = m_gpUtilities.UnpackGPValue(adjointCatchmentParam)
            '7
            clearfeaturesParam = paramvalues.Element(m_clearfeaturesIndex)
            clearfeaturesGpValue = m_gpUtilities.UnpackGPValue(clearfeaturesParam)
            ' Empty counts as true, the text "true" counts as true, and any other text, such as
            ' "false", counts as false.
            If clearfeaturesGpValue.IsEmpty Then
                bClearFeatures = True
            Else
                If clearfeaturesGpValue.GetAsText = "true" Then
                    bClearFeatures = True
                Else
                    bClearFeatures = False
                End If
            End If

            '8 watershedParam
            watershedParam = paramvalues.Element(m_watershedIndex)
            watershedGpValue = m_gpUtilities.UnpackGPValue(watershedParam)
            '9 watershedPointParam
            watershedPointParam = paramvalues.Element(m_watershedPointIndex)
            watershedPointGpValue = m_gpUtilities.UnpackGPValue(watershedPointParam)

            'initialize all layers
            pApLayers = New ApLayers
            ' Inputs are created with the second argument True and their fields marked Must;
            ' outputs below use fields marked Existed and the NotExist creation option.
            pApLayer = pApLayers.Create("BatchPoint", True)
            With pApLayer.Fields
                pApField = .Create("NAME", ApField.ApFieldMustExist.Must)
                .Add(pApField, pApField.TagName)
                pApField = .Create("DESCRIPTION", ApField.ApFieldMustExist.Must)
                .Add(pApField, pApField.TagName)
                pApField = .Create("SNAPON", ApField.ApFieldMustExist.Must)
                .Add(pApField, pApField.TagName)
                pApField = .Create("BATCHDONE", ApField.ApFieldMustExist.Must)
                .Add(pApField, pApField.TagName)
            End With
            pApLayers.Add(pApLayer, pApLayer.TagName)
            ' Maps each tag to its GP value; Hashtable.Add throws on a repeated key, so each tag
            ' may be added only once.
            htGPValues.Add(pApLayer.TagName, batchPointGpValue)

            pApLayer = pApLayers.Create("FlowDirGrid", True)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            htGPValues.Add(pApLayer.TagName, flowDirGpValue)

            pApLayer = pApLayers.Create("StreamGrid", True)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            htGPValues.Add(pApLayer.TagName, streamGridGpValue)

            pApLayer = pApLayers.Create("SnapStreamGrid", True)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            htGPValues.Add(pApLayer.TagName, snapStreamGridGpValue)

            pApLayer = pApLayers.Create("Catchment", True)
            With pApLayer.Fields
                ' Both catchment layers list GRIDID as a Must field.
                pApField = .Create("GRIDID", ApField.ApFieldMustExist.Must)
                .Add(pApField, pApField.TagName)
            End With
            pApLayers.Add(pApLayer, pApLayer.TagName)
            htGPValues.Add(pApLayer.TagName, catchmentGpValue)

            pApLayer = pApLayers.Create("AdjointCatchment", True)
            With pApLayer.Fields
                pApField = .Create("GRIDID", ApField.ApFieldMustExist.Must)
                .Add(pApField, pApField.TagName)
            End With
            pApLayers.Add(pApLayer, pApLayer.TagName)
            htGPValues.Add(pApLayer.TagName, adjointCatchmentGpValue)

            ' Output feature class created with the NotExist option; its fields are marked
            ' Existed.
            pApLayer = pApLayers.Create("Watershed", False, ApLayer.ApLayerType.ApLayerFeatureClass, ApLayer.ApLayerCreation.NotExist)
            With pApLayer.Fields
                pApField = .Create("HYDROID", ApField.ApFieldMustExist.Existed)
                .Add(pApField, pApField.TagName)
                pApField = .Create("NAME", ApField.ApFieldMustExist.Existed)
                .Add(pApField, pApField.TagName)
            End With
            pApLayers.Add(pApLayer, pApLayer.TagName)
            htGPValues.Add(pApLayer.TagName, watershedGpValue)

            pApLayer = pApLayers.Create("WatershedPoint", False, ApLayer.ApLayerType.ApLayerFeatureClass, ApLayer.ApLayerCreation.NotExist)
            With pApLayer.Fields
                pApField = .Create("HYDROID", ApField.ApFieldMustExist.Existed)
                .Add(pApField, pApField.TagName)
                pApField = .Create("DRAINID", ApField.ApFieldMustExist.Existed)
                .Add(pApField, pApField.TagName)
                pApField = .Create("NAME", ApField.ApFieldMustExist.Existed)
                .Add(pApField, pApField.TagName)
                pApField = .Create("DESCRIPTION", ApField.ApFieldMustExist.Existed)
                .Add(pApField, pApField.TagName)
            End With
            pApLayers.Add(pApLayer, pApLayer.TagName)
            htGPValues.Add(pApLayer.TagName, watershedPointGpValue)

            'Select apLayers.

            spatialRef = CType(flowDirGpValue, IDEGeoDataset).SpatialReference

            ' The spatial reference comes from casting the flow direction value to a dataset
            ' element, so that value must be one. Every tag is resolved against its GP value and
            ' the configuration, and any problem comes back in sErr and stops the run.
            apLayersSelected = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayers, htGPValues, sErr, spatialRef, "", False)

            If Not sErr = "" Then
                message.AddError(2, sErr)
                Exit Sub
            End If


            ' Reads the SnapToleranceNumCells setting for this function from configuration, as
            ' text.
            sNumCells = m_apProgMgr.GetFunctionParam(m_configNodeName, "BatchWatershedDelineation", "SnapToleranceNumCells", "", "")
            ' An empty or non-numeric setting falls back to 6 cells. The text is then normalised
            ' for the regional decimal separator before conversion.
            sNumCells = IIf(sNumCells = "", 6, sNumCells)
            sNumCells = IIf(IsNumeric(sNumCells), sNumCells, 6)

            sNumCells = ApConfigGP.ParseNumberWithRegionalSettingsDelimiter(sNumCells)

            dSnapTolerance = CDbl(sNumCells)

            ' The snap stream raster sets the cell size when present, otherwise the stream raster
            ' does.
            pRster = apLayersSelected.GetApLayerByTagName("SnapStreamGrid").pLayer

            If pRster Is Nothing Then
                pRster = apLayersSelected.GetApLayerByTagName("StreamGrid").pLayer
            End If

            ' The tolerance in map units is the raster's mean X cell size times the cell count;
            ' for example, 6 cells on a raster with 30-unit cells gives 180.
            dSnapToleranceMapUnit = CType(pRster.Raster, IRasterProps).MeanCellSize.X * dSnapTolerance

            ' The debug level now in effect is passed to the delineation.
            Dim j As Integer = ApConfigBasic.ProgDebugLevel
            If Not message Is Nothing Then
                If (ApConfigBasic.ProgDebugLevel And 1) = 1 Then
                    message.AddMessage("clear features=" & bClearFeatures & " DebugLevel=" & j)
                End If
            End If
            ' Returns a summary message and reports failures through sErr; an error stops the run
            ' before any output is added to the map.
            sMsg = ArcHydroOp.DelineateWatershedBatch(apLayersSelected, bClearFeatures, dSnapToleranceMapUnit, j, trackcancel, message, sErr)

            If Not sErr = "" Then
                message.AddError(2, sErr)
                Exit Sub
            End If
            If Not sMsg = "" Then
                message.AddMessage(sMsg)
            End If

            ' Outputs are added only when the utilities allow map access and the geoprocessor's
            ' AddOutputsToMap setting is on.
            If m_gpUtilities.CanAddToMap Then
                If (m_geoProcessor).AddOutputsToMap Then
                    pApLayer = apLayersSelected.GetApLayerByTagName("Watershed")
                    ' Wraps the output path as a feature layer value, stores it in the output
                    ' parameter, adds it to the map under the layer's name and applies its
                    ' symbology.
                    watershedGpValue = m_gpUtilities.CreateParameterValue(pApLayer.FullDataPathFC, New GPFeatureLayerType(), esriGPParameterDirection.esriGPParameterDirectionOutput)
                    m_gpUtilities.PackGPValue(watershedGpValue, watershedParam)
                    m_gpUtilities.AddToMap(watershedGpValue, pApLayer.Name, False, Nothing)
                    ApConfigGP.ApplySymbology(m_apProgMgr, pApLayer)

                    ' Also writes the path text into the output parameter's value.
                    watershedParam.Value.SetAsText(pApLayer.FullDataPathFC)

                    pApLayer = apLayersSelected.GetApLayerByTagName("WatershedPoint")
                    watershedPointGpValue = m_gpUtilities.CreateParameterValue(pApLayer.FullDataPathFC, New GPFeatureLayerType(), esriGPParameterDirection.esriGPParameterDirectionOutput)
                    m_gpUtilities.PackGPValue(watershedPointGpValue, watershedPointParam)
                    m_gpUtilities.AddToMap(watershedPointGpValue, pApLayer.Name, False, Nothing)
                    ApConfigGP.ApplySymbology(m_apProgMgr, pApLayer)

                    watershedPointParam.Value.SetAsText(pApLayer.FullDataPathFC)
                End If
            End If

        Catch ex As Exception
            ' The full exception text goes to both the log and the tool messages.
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            message.AddError(2, ex.ToString)
        Finally
            If Not spatialRef Is Nothing Then
                ' Releases the COM spatial reference taken from the flow direction value on every
                ' path, including early exits.
                Runtime.InteropServices.Marshal.ReleaseComObject(spatialRef)
                spatialRef = Nothing
            End If
        End Try
    End Sub

End Class
