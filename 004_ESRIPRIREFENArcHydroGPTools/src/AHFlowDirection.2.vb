' Runs an Arc Hydro flow-direction step as a geoprocessing tool. ParameterInfo builds three
' parameters from layer definitions in an Arc Hydro XML configuration: the input DEM raster, the
' output flow-direction raster and optional external wall polygons. Validate fills an empty DEM
' from the configuration and lets the output's properties follow the DEM. Execute re-validates,
' resolves the layers and runs the Spatial Analyst flow direction tool. When wall polygons are
' given, the result is clipped to the rasterized walls through a Mask environment. Execute relies
' on m_parameters and the program manager fields set by an earlier Validate/ParameterInfo call,
' and it saves and restores the geoprocessor environments it changes.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ApFramework9
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.GISXDE.Utils
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.GeoAnalyst

<ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHFlowDirection")> _
<ComClass("a1621f8b-05bc-43e4-a760-4e0e12c74e47", "41a7b0e7-a179-4afe-a144-1a4434f1b7e6", "329901e6-485b-4bca-9a40-d5b0d7902e5f")> _
Public Class AHFlowDirection
   Implements IGPFunction

   ''' <summary>
   ''' Metadata file name handed to the framework through MetadataFile.
   ''' </summary>
   Private m_metaDataFile As String = "FlowDirection_archydro.xml"
   Dim m_apProgMgr As ApProgWorkMgr
   ''' <summary>
   ''' Full path of the configuration XML, built from the application path only when no program
   ''' manager is bound to the map.
   ''' </summary>
   Dim m_ahdName As String
   ''' <summary>
   ''' Configuration node name returned by LoadXml and passed to every GetApLayer call, so layer
   ''' lookups resolve against the loaded configuration.
   ''' </summary>
   Dim m_configNodeName As String
   Dim m_gpUtilities As IGPUtilities
   ''' <summary>
   ''' Cached parameter template, filled lazily in Validate from ParameterInfo and used as the
   ''' reference array for every InternalValidate call.
   ''' </summary>
   Dim m_parameters As IArray
   ''' <summary>
   ''' Project name read from the active map element; it is only refreshed when a program manager is
   ''' found in the map.
   ''' </summary>
   Private m_ahProjName As String
   Private m_helpContextID As Long = 60030010
   ''' <summary>
   ''' Geoprocessor used in Execute to run system tools and to read and change the SnapRaster, Mask
   ''' and add-outputs-to-map settings.
   ''' </summary>
   Dim m_geoProcessor As IGeoProcessor2


   ''' <summary>
   ''' Creates the shared utilities and geoprocessor; ParameterInfo and Validate recreate the
   ''' utilities if they are ever missing.
   ''' </summary>
   Sub New()
       m_gpUtilities = New GPUtilities
       m_geoProcessor = New GeoProcessorClass
   End Sub

#Region "IGPFunction Members"

   Public ReadOnly Property Name() As String Implements IGPFunction.Name
       Get
           Return "FlowDirection"
       End Get
   End Property

   Public ReadOnly Property DisplayName() As String Implements IGPFunction.DisplayName
       Get
           Return "Flow Direction"
       End Get
   End Property

   Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements IGPFunction.FullName
       Get
           Dim gpFactory As IGPFunctionFactory
           ' Looks the function up by the same "FlowDirection" string that Name returns, so the
           ' two must stay identical for the factory to find this tool.
           gpFactory = New AHGPFunctionFactory
           Return gpFactory.GetFunctionName("FlowDirection")
       End Get
   End Property

   Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.geoprocessing.IGPParameter) As Object Implements IGPFunction.GetRenderer
       ' No custom renderer is supplied for any parameter.
       Return Nothing
   End Function

   Public ReadOnly Property HelpContext() As Integer Implements IGPFunction.HelpContext
       Get
           Return CInt(m_helpContextID)
       End Get
   End Property

   Public ReadOnly Property HelpFile() As String Implements IGPFunction.HelpFile
       Get
           Return "Arc_Hydro_toc.chm"
       End Get
   End Property

   Public Function IsLicensed() As Boolean Implements IGPFunction.IsLicensed
       ' Reports the tool as licensed unconditionally; no license check is made before Execute.
       Return True
   End Function

   Public ReadOnly Property MetadataFile() As String Implements IGPFunction.MetadataFile
       Get
           Return m_metaDataFile
       End Get
   End Property

   Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements IGPFunction.DialogCLSID
       Get
           ' Nothing means no custom dialog class is supplied for the tool.
           Return Nothing
       End Get
   End Property

   Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements IGPFunction.ParameterInfo
       Get
           Try

               If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilities
               Dim prjFilename As String

               ' Prefers a program manager already bound to the current map; otherwise loads the
               ' configuration XML from the application folder and keeps the node name that
               ' LoadXml returns.
               m_apProgMgr = GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
               If m_apProgMgr Is Nothing Then
                   'get the programmanager for the correct project
                   m_apProgMgr = New ApFramework9.ApProgWorkMgr
                   m_ahdName = ApConfig.appPath & "ArcHydroTools.xml"
                   m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
               Else
                   m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
               End If

               Dim val As IArray = New ArrayClass
               Dim apLayer As ApFramework9.ApLayer
               Dim gpParameter As IGPParameterEdit

               'Input HydroDEM Grid
               apLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "HydroDEM", prjFilename, True)
               ' Without a HydroDEM definition, Exit Try jumps to Finally and the property ends
               ' without a Return, so it yields Nothing and Validate will call it again next time.
               If apLayer Is Nothing Then Exit Try
               gpParameter = GetGPParameterFromApLayer("", apLayer, "in_hydrodem_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
               val.Add(gpParameter)

               'Output Flow Direction (Raster)
               apLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowDirGrid", prjFilename, True)
               ' Only the output parameter receives prjFilename; both input parameters pass an
               ' empty string.
               gpParameter = GetGPParameterFromApLayer(prjFilename, apLayer, "out_flow_direction_raster", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
               val.Add(gpParameter)

               'Input External Wall (Feature Class)
               apLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "ExtWallPoly", prjFilename, True)
               gpParameter = GetGPParameterFromApLayer("", apLayer, "in_external_wall_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
               ' The optional wall parameter starts empty, so Execute skips the wall masking
               ' unless the user supplies polygons.
               gpParameter.Value = Nothing
               val.Add(gpParameter)

               'Return Value
               Return val

           Catch ex As Exception
               ' Any failure while reading the configuration yields Nothing instead of a partial
               ' parameter list.
               Return Nothing
           Finally
               ' Forces a collection and waits for finalizers so COM wrappers created while
               ' reading the configuration are finalized before returning.
               System.GC.Collect()
               System.GC.WaitForPendingFinalizers()
           End Try

       End Get
   End Property

   Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.geodatabase.IGPMessages Implements IGPFunction.Validate
       ' Builds the template only once; because it stays Nothing after a failed ParameterInfo, the
       ' next validation tries again.
       If m_parameters Is Nothing Then m_parameters = Me.ParameterInfo
       If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilities

       Dim updateOutputValues As Boolean
       Dim GpMessages As IGPMessages
       ' InternalValidate returns one message per parameter in the ParameterInfo order, so index 0
       ' is the DEM, 1 the output and 2 the wall features.
       GpMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

       Dim gpMessage As IGPMessage = GpMessages.GetMessage(0)
       ' An error on the DEM message is treated as an empty DEM, which is replaced by the
       ' configured HydroDEM layer and re-validated so the returned messages describe the filled
       ' value.
       If gpMessage.IsError Then
           'hydrodem is empty: prepopulate with layer in toc 
           Dim gpParamHydroDEM As IGPParameter
           Dim gpHydroDEM As IGPValue
           Dim prjFilename As String
           gpParamHydroDEM = paramvalues.Element(0)
           gpHydroDEM = m_gpUtilities.UnpackGPValue(gpParamHydroDEM)
           Dim apLayer As ApLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "HydroDEM", prjFilename, True)
           Dim tmpValue As IGPValue = GPValueFromApLayer(prjFilename, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
           m_gpUtilities.PackGPValue(tmpValue, gpParamHydroDEM)
           updateOutputValues = True
       End If

       If updateOutputValues Then
           GpMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
       End If

       ' The output is only adjusted when no message reaches Error severity, so warnings alone
       ' still allow the update.
       If GpMessages.MaxSeverity < esriGPMessageSeverity.esriGPMessageSeverityError Then
           'HYDRODEM present: request update of filename
           Dim hydrodem As IGPParameter = paramvalues.Element(0)
           Dim gpHydrodemValue As IGPValue = m_gpUtilities.UnpackGPValue(hydrodem)

           If Not gpHydrodemValue.IsEmpty Then
               Dim flowdir As IGPParameter = paramvalues.Element(1)
               Dim gpflowdirValue As IGPValue = m_gpUtilities.UnpackGPValue(flowdir)
               ' Gives the helper the environment manager, the DEM value and the current output
               ' value so the output value can be adjusted before it is packed back.
               ApConfigGPNoAHD.UpdateOutputProperties(envMgr, gpHydrodemValue, gpflowdirValue)
               ' Packing writes the adjusted value back into the parameter so the change is
               ' visible to the caller.
               m_gpUtilities.PackGPValue(gpflowdirValue, flowdir)
           End If
       End If

       Return GpMessages
   End Function

   Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.geodatabase.IGPMessages) Implements IGPFunction.Execute


       Dim hasError As Boolean = False
       ' Remembers the user's add-outputs-to-map setting, because the intermediate tool runs
       ' switch it off; it is restored after the tools and again in Finally.
       Dim isOutputFeatureClass As Boolean = m_geoProcessor.AddOutputsToMap
       Dim flowDirFenceGPPath As String
       Dim DatasetFeaturesDs As IDataset
       Dim gpMessages As IGPMessages
       Dim gpApLayer As ApFramework9.ApLayer
       Dim gpApLayers As ApFramework9.ApLayers
       Dim createdPath As String
       Dim errMsg As String
       Dim flowDirFenceApLayer As ApFramework9.ApLayer
       Dim fenceWallFC As IFeatureClass = Nothing, fenceWallLayer As IFeatureLayer
       Dim oldMask As String
       ' Saved so the SnapRaster environment can be restored after the wall rasterization changes
       ' it.
       Dim oldSnapRaster As String = m_geoProcessor.GetEnvironmentValue("SnapRaster")

       'Input Hydro DEM
       Dim hydroDemGeoDS As IGeoDataset, hydroRasterLayer As IRasterLayer
       Dim hydroDEMGPvalue As IGPValue

       'Output FlowDirection
       Dim gpParamFlowDir As IGPParameter
       Dim gpFlowDirValue As IGPValue


       Dim flowdirApLayer As ApLayer, flowdirprjFile As String

       Try
           ' Validates without updating values; the flags reset at the end of this block only
           ' decide whether a second validation is needed.
           gpMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)

           If gpMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
               hasError = True
           End If

           'HydroDEM
           Dim gpMessage As IGPMessage = gpMessages.GetMessage(0)
           ' Same fallback as Validate: an invalid DEM is replaced with the configured HydroDEM
           ' layer before the re-validation.
           If gpMessage.IsError Then
               Dim tmpParam As IGPParameter = paramvalues.Element(0)
               Dim tmpValue As IGPValue = m_gpUtilities.UnpackGPValue(tmpParam)
               flowdirApLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "HydroDEM", flowdirprjFile, True)

               Dim tmpValue2 As IGPValue = GPValueFromApLayer(flowdirprjFile, flowdirApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)

               m_gpUtilities.PackGPValue(tmpValue2, tmpParam)

               hasError = True
           End If

           'External Wall
           gpMessage = gpMessages.GetMessage(2)
           If gpMessage.IsError Then
               Dim tmpParam As IGPParameter = paramvalues.element(2)
               Dim tmpValue As IGPValue = m_gpUtilities.UnpackGPValue(tmpParam)
               flowdirApLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "ExtWallPoly", flowdirprjFile, True)

               Dim tmpValue2 As IGPValue = GPValueFromApLayer(flowdirprjFile, flowdirApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)

               m_gpUtilities.PackGPValue(tmpValue2, tmpParam)

               hasError = True
           End If

           If hasError Then
               gpMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
           End If
           'Look at the individual messages of interest.
           hasError = False
           gpMessage = gpMessages.GetMessage(0)
           If gpMessage.IsError Then
               message.AddError(2, "in_hydrodem_raster not defined properly.")
               hasError = True
           End If
           gpMessage = gpMessages.GetMessage(1)
           If gpMessage.IsError Then
               message.AddError(2, "out_flow_direction_raster not defined properly.")
               hasError = True
           End If
           gpMessage = gpMessages.GetMessage(2)
           If gpMessage.IsError Then
               message.AddError(2, "in_external_wall_features not defined properly.")
               hasError = True
           End If

           If hasError Then Return

           'Input Hydro DEM
           gpParamFlowDir = paramvalues.Element(0)
           hydroDEMGPvalue = m_gpUtilities.UnpackGPValue(gpParamFlowDir)

           'Output Flow Direction
           Dim gpParamFlowDirOutput As IGPParameter = paramvalues.Element(1)
           gpFlowDirValue = m_gpUtilities.UnpackGPValue(gpParamFlowDirOutput)

           'Input External Wall
           Dim gpParamExternalWall As IGPParameter = paramvalues.Element(2)
           Dim gpExternalWallValue As IGPValue = m_gpUtilities.UnpackGPValue(gpParamExternalWall)

           'recreate the grid on disk based on passed gpvalues
           m_apProgMgr = GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
           If m_apProgMgr Is Nothing Then
               'get the programmanager for the correct project
               m_apProgMgr = New ApFramework9.ApProgWorkMgr
               m_ahdName = ApConfig.appPath & "ArcHydroTools.xml"
               m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
           Else
               m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
           End If


           ' The hashtable and the ApLayers collection are both keyed by tag name, which lets
           ' GetApLayersByGPValueCollection pair each definition with its GP value; only the
           ' output is created as a raster grid on disk.
           Dim apLayersGPValueColl As New Hashtable
           Dim apLayerInputs As New ApLayers

           'Input Hydro DEM
           gpApLayer = apLayerInputs.Create("HydroDEM", True)
           apLayerInputs.Add(gpApLayer, gpApLayer.TagName)
           apLayersGPValueColl.Add(gpApLayer.TagName, hydroDEMGPvalue)

           'Output Flow Direction Grid
           gpApLayer = apLayerInputs.Create("FlowDirGrid", False, ApLayerType.ihsRasterGridDataType, ApLayerCreation.ihsFileDisk)
           apLayerInputs.Add(gpApLayer, gpApLayer.TagName)
           apLayersGPValueColl.Add(gpApLayer.TagName, gpFlowDirValue)

           'Input External Wall
           gpApLayer = apLayerInputs.Create("ExtWallPoly", True)
           apLayerInputs.Add(gpApLayer, gpApLayer.TagName)
           apLayersGPValueColl.Add(gpApLayer.TagName, gpExternalWallValue)


           'Get the layers
           gpApLayers = GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, apLayerInputs, apLayersGPValueColl, errMsg, Nothing)

           ' Any text in errMsg from resolving the layers stops the run, reported as one error.
           If Not errMsg = "" Then
               message.AddError(2, errMsg)
               Return
           End If


           'Input Hydro DEM
           gpApLayer = gpApLayers.GetApLayerByTagName("HydroDEM")
           ' The HydroDEM layer is used as a raster layer; its raster supplies the analysis
           ' environment and the cell size for the wall rasterization.
           hydroRasterLayer = gpApLayer.pLayer
           hydroDemGeoDS = hydroRasterLayer.Raster

           'Output Flow Direction Grid
           flowDirFenceApLayer = gpApLayers.GetApLayerByTagName("FlowDirGrid")

           'Input Flow Fence Wall
           If Not gpExternalWallValue Is Nothing AndAlso Not gpExternalWallValue.IsEmpty Then
               'fence wall
               fenceWallLayer = gpApLayers.GetApLayerByTagName("ExtWallPoly").pLayer
               fenceWallFC = fenceWallLayer.FeatureClass
           End If

           'Get the full layer path in FGDBs
           flowDirFenceGPPath = GetApLayerFullPath(flowDirFenceApLayer, createdPath)

           ' Messages this helper writes into errMsg are only reported at the errMsg check after
           ' the tools have run.
           Dim rasterEnv As IRasterAnalysisEnvironment = RasterHelper.SetNewDefaultEnvironment(hydroDemGeoDS, errMsg)


           Dim rasterHydroOp As IHydrologyOp = New RasterHydrologyOp
           Dim overwriteOutput As Boolean = m_geoProcessor.OverwriteOutput

           ' With overwrite enabled, an existing output dataset is deleted before the tools write
           ' to that path.
           If overwriteOutput Then
               If m_gpUtilities.Exists(gpFlowDirValue) Then
                   m_gpUtilities.Delete(gpFlowDirValue)
               End If
           End If


           Dim outRaster As IGeoDataset

           outRaster = rasterHydroOp.FlowDirection(hydroDemGeoDS, False, False)

           Dim tmpRasterName As String, tmpRasterPath As String

           'Postprocesing - copy the results so far
           ' some work in FGDB scenarios with fence feature dataset
           Dim tmpflowDirFenceGPPath As String = flowDirFenceGPPath
           ' With walls, flow direction goes to a temporary dataset first. GetTempFileName creates
           ' a uniquely named empty file; it is deleted and its base name reused in the temp
           ' folder, e.g. a file tmp1A2B.tmp gives the dataset path <temp>\tmp1A2B. Any dataset
           ' already at that path is removed.
           If Not (fenceWallFC Is Nothing) Then
               tmpRasterPath = IO.Path.GetTempFileName
               tmpRasterName = IO.Path.GetFileNameWithoutExtension(tmpRasterPath)
               IO.File.Delete(tmpRasterPath)
               tmpRasterPath = System.IO.Path.GetTempPath() & tmpRasterName

               DatasetFeaturesDs = m_gpUtilities.OpenDatasetFromLocation(tmpRasterPath)
               If Not DatasetFeaturesDs Is Nothing Then
                   If DatasetFeaturesDs.CanDelete Then
                       DatasetFeaturesDs.Delete()
                   End If
               End If
               tmpflowDirFenceGPPath = tmpRasterPath
           End If

           m_geoProcessor.AddOutputsToMap = False

           Dim parameters As New ESRI.ArcGIS.esriSystem.VarArray
           parameters = New ESRI.ArcGIS.esriSystem.VarArray
           ' Arguments for the Spatial Analyst Flow Direction tool: input surface, output raster,
           ' NORMAL so edge cells are not forced to flow outward, and an empty optional drop
           ' raster.
           parameters.Add(hydroDEMGPvalue.GetAsText)
           parameters.Add(tmpflowDirFenceGPPath)
           parameters.Add("NORMAL")
           parameters.Add("")
           m_geoProcessor.Execute("FlowDirection_sa", parameters, trackcancel)

           If Not fenceWallFC Is Nothing Then


               'Rasterize the fence wall polygons
               tmpRasterPath = IO.Path.GetTempFileName
               tmpRasterName = IO.Path.GetFileNameWithoutExtension(tmpRasterPath)
               IO.File.Delete(tmpRasterPath)
               tmpRasterPath = System.IO.Path.GetTempPath() & tmpRasterName

               DatasetFeaturesDs = m_gpUtilities.OpenDatasetFromLocation(tmpRasterPath)

               If Not DatasetFeaturesDs Is Nothing Then
                   If DatasetFeaturesDs.CanDelete Then
                       DatasetFeaturesDs.Delete()
                   End If
               End If

               ' Snapping to the DEM keeps the wall raster cells aligned with the flow-direction
               ' cells.
               m_geoProcessor.SetEnvironmentValue("SnapRaster", hydroDEMGPvalue.GetAsText)

               Dim cellSize As Double
               ' Uses the DEM's mean cell size so the wall raster has the same resolution; for a
               ' DEM with 10 by 10 cells this passes 10.
               cellSize = RasterHelper.GetMeanCellSize(hydroDemGeoDS, errMsg)
               m_geoProcessor.AddOutputsToMap = False

               parameters = New ESRI.ArcGIS.esriSystem.VarArray
               ' Polygon to Raster arguments: wall features, the object ID field as cell value,
               ' output path, empty cell assignment and priority field, and the DEM cell size.
               parameters.Add(gpExternalWallValue.GetAsText)
               parameters.Add(fenceWallFC.OIDFieldName)
               parameters.Add(tmpRasterPath)
               parameters.Add("")
               parameters.Add("")
               parameters.Add(cellSize)
               m_geoProcessor.Execute("PolygonToRaster_conversion", parameters, trackcancel)

               oldMask = m_geoProcessor.GetEnvironmentValue("Mask")
               ' With the wall raster as Mask, cells outside the polygons are NoData in any raster
               ' the next tool writes.
               m_geoProcessor.SetEnvironmentValue("Mask", tmpRasterPath)

               ' Adding zero copies the temporary flow direction into the final path unchanged
               ' inside the mask, so a cell with direction 4 inside the walls stays 4 and one
               ' outside becomes NoData.
               parameters = New ESRI.ArcGIS.esriSystem.VarArray
               parameters.Add(tmpflowDirFenceGPPath)
               parameters.Add("0")
               parameters.Add(flowDirFenceGPPath)
               m_geoProcessor.Execute("Plus_sa", parameters, trackcancel)

               'Restore old mask 
               m_geoProcessor.SetEnvironmentValue("Mask", oldMask)

               m_geoProcessor.SetEnvironmentValue("SnapRaster", oldSnapRaster)

               'Remove the intermediate rasters
               For Each tmpPath As String In New String() {tmpflowDirFenceGPPath, tmpRasterPath}
                   DatasetFeaturesDs = m_gpUtilities.OpenDatasetFromLocation(tmpPath)
                   If Not DatasetFeaturesDs Is Nothing AndAlso DatasetFeaturesDs.CanDelete Then
                       DatasetFeaturesDs.Delete()
                   End If
               Next
               DatasetFeaturesDs = Nothing
           End If

           ' Restores the user's setting before the result is added to the map.
           m_geoProcessor.AddOutputsToMap = isOutputFeatureClass
           If errMsg <> "" Then
               message.AddError(2, errMsg)
               Return
           End If

           ' When adding to the map is allowed, the output value is rebuilt as a raster layer from
           ' the final path, packed into the output parameter and added to the map under the
           ' configured layer name.
           If m_gpUtilities.CanAddToMap = True Then

               gpFlowDirValue = m_gpUtilities.CreateParameterValue(flowDirFenceGPPath, New GPRasterLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
               m_gpUtilities.PackGPValue(gpFlowDirValue, gpParamFlowDirOutput)
               m_gpUtilities.AddToMap(gpFlowDirValue, flowDirFenceApLayer.Name, False, Nothing)
               gpParamFlowDirOutput.Value.SetAsText(flowDirFenceGPPath)

           End If

       Catch ex As Exception
           ' Any exception ends the run with its full text as an error message.
           message.AddError(2, ex.ToString)
       Finally
           ' Runs on every exit path, including the early returns, so the environments changed
           ' during the run are put back.
           m_geoProcessor.SetEnvironmentValue("Mask", oldMask)
           m_geoProcessor.SetEnvironmentValue("SnapRaster", oldSnapRaster)
           m_geoProcessor.AddOutputsToMap = isOutputFeatureClass
           If Not fenceWallFC Is Nothing Then
               ' Releases the COM reference to the wall feature class explicitly instead of
               ' waiting for garbage collection.
               Marshal.ReleaseComObject(fenceWallFC)
               fenceWallFC = Nothing
           End If
           If Not DatasetFeaturesDs Is Nothing Then
               DatasetFeaturesDs.CanDelete()
           End If
       End Try

   End Sub

#End Region

End Class
