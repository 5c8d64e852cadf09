' Prepares terrain rasters for a hydrology workflow, working on layers looked up by tag in an
' ApLayers collection. It burns vector streams into a DEM, then computes flow direction, flow
' accumulation and a stream grid from an accumulation threshold. The last three are chained
' through tags: FlowDirection writes FlowDirGrid, FlowAccumulation reads it and writes
' FlowAccGrid, and StreamDefinition reads that, so they must run in that order. Each method
' creates a geoprocessor, saves the environment settings it changes (outputs-to-map, overwrite,
' extent, snap raster, mask) and restores them in Finally. Exceptions are caught and reported
' through exMessage instead of being thrown.
Imports System.IO
Imports System.Runtime.InteropServices.Marshal
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.PRIREFEN.ApFramework

Partial Public Class ArcHydroOp
#Region "Surface Utilities"

    ''' <summary>
    ''' Lowers the RawDEM along the AgreeStream lines in two stages. Inside a buffer around the
    ''' rasterized streams, cells are blended linearly from the buffer-edge elevation down to the
    ''' stream elevation minus smoothDrop; stream cells then drop a further sharpDrop. Cells beyond
    ''' the buffer keep the original DEM values. The result is saved as a grid at the AgreeDEM
    ''' layer's path.
    ''' </summary>
    Public Shared Function DEMReconditioning(ByVal apLayers As ApLayers, ByVal numCellsBuff As Double, ByVal sharpDrop As Double, ByVal smoothDrop As Double, ByVal raiseNegative As Boolean, _
                  ByRef trackcancel As ITrackCancel, ByRef messages As IGPMessages, ByRef exMessage As String) As IRasterDataset

        Dim workspace As IWorkspace = Nothing
        Dim outWorkspace As IRasterWorkspaceEx
        Dim rasterPath As String
        Dim pRasterAnalysisEnvOr As IRasterAnalysisEnvironment
        Dim pRasterAnlysisEnvOut As IRasterAnalysisEnvironment
        Dim isInteger As Boolean

        Dim pGeoProc As IGeoProcessor
        Dim addToMap, overwrite As Boolean
        Dim existingSnapLayerValue, existingExtentValue As String

        Try
            Dim utils As ApUtilsGen = New ApUtilsGen
            Dim pGPUtil As IGPUtilities = New GPUtilitiesClass

            Dim pRawDEM As ApLayer
            Dim pDEMGeoDataset As IGeoDataset
            Dim pFlowLineLayer As ApLayer
            Dim pFlowLineFC As IFeatureClass
            Dim pAgreeDEMLayer As ApLayer
            Dim offset As Boolean
            Dim agreeDEMPath As String

            Dim offsetMessage As String

            'Get DEM
            pRawDEM = apLayers.GetApLayerByTagName("RawDEM")
            pDEMGeoDataset = CType(CType(pRawDEM.pLayer, IRasterLayer).Raster, IGeoDataset)

            'Get flow lines
            pFlowLineLayer = apLayers.GetApLayerByTagName("AgreeStream")
            pFlowLineFC = CType(pFlowLineLayer.pLayer, IFeatureLayer).FeatureClass

            'Get outputraster Agreedem
            pAgreeDEMLayer = apLayers.GetApLayerByTagName("AgreeDEM")

            ' The environment's OutWorkspace receives the temporary stream grid below; the
            ' environment is reset and released in Finally.
            pRasterAnalysisEnvOr = RasterHelper.SetNewDefaultEnvironment(pDEMGeoDataset, exMessage, workspace)
            ' Determine data type of rawdem
            isInteger = CType(pDEMGeoDataset, IRasterProps).IsInteger

            GDBHelper.GetApLayerFullPath(pAgreeDEMLayer, agreeDEMPath)

            Dim pConversionOp As IConversionOp
            pConversionOp = New RasterConversionOpClass

            ' GetTempFileName creates an empty temp file and returns a unique path; only its base
            ' name is kept, as a grid name unlikely to clash in the output workspace.
            Dim agreeGridName As String = System.IO.Path.GetFileNameWithoutExtension(System.IO.Path.GetTempFileName)

            pGeoProc = New ESRI.ArcGIS.Geoprocessing.GeoProcessorClass
            ' These original settings are restored in Finally, whether or not the steps below
            ' succeed.
            addToMap = pGeoProc.AddOutputsToMap()
            overwrite = pGeoProc.OverwriteOutput()
            existingSnapLayerValue = CStr(pGeoProc.GetEnvironmentValue("SnapRaster"))
            existingExtentValue = CStr(pGeoProc.GetEnvironmentValue("Extent"))
            pGeoProc.AddOutputsToMap = False
            pGeoProc.OverwriteOutput = True

            'Setting geoprocessing environments

            Dim strExtent As String = "" & pDEMGeoDataset.Extent.XMin & " " & pDEMGeoDataset.Extent.YMin & " " & pDEMGeoDataset.Extent.XMax & " " & pDEMGeoDataset.Extent.YMax

            pGeoProc.SetEnvironmentValue("Extent", strExtent) 'Set GP Extent to DEM extent

            ' Snapping to the DEM aligns the rasterized streams cell for cell with the DEM, which
            ' all later cell-by-cell algebra depends on.
            pGeoProc.SetEnvironmentValue("SnapRaster", pRawDEM.FullDataPathFC) 'Set GP SnapRaster to Raw DEM


            'Converting stream lines to raster output
            Dim varArray As ESRI.ArcGIS.esriSystem.IVariantArray
            varArray = New ESRI.ArcGIS.esriSystem.VarArrayClass

            ' Arguments in tool order: input lines, OID field as the value field, output path,
            ' empty cell-assignment and priority options, and the DEM as the cell-size source.
            varArray.Add(pFlowLineLayer.FullDataPathFC)
            varArray.Add(pFlowLineFC.OIDFieldName)
            ' The workspace path and grid name are joined directly, so the path must already end
            ' in a separator.
            varArray.Add(pRasterAnalysisEnvOr.OutWorkspace.PathName + agreeGridName)
            varArray.Add("")
            varArray.Add("")
            varArray.Add(pRawDEM.FullDataPathFC) 'DEM Grid for cell size

            pGeoProc.Execute("PolylineToRaster_conversion", varArray, trackcancel)

            Dim pFlowLineGeoDS As IGeoDataset
            pFlowLineGeoDS = pGPUtil.OpenRasterDatasetFromString(pRasterAnalysisEnvOr.OutWorkspace.PathName + agreeGridName)

            Dim pRMO As IRasterMakerOp

            pRMO = New RasterMakerOpClass

            'Make a constant grid with cell value = agreeDist
            Dim meanCellSize As Double

            'Get mean cell size from the DEM
            meanCellSize = RasterHelper.GetMeanCellSize(pDEMGeoDataset, exMessage)

            'Calculate agreeDist
            Dim agreeDistValue As Double

            ' Buffer distance in map units, measured from stream cell centres; e.g. 5 cells of 30
            ' units gives 5*30 - 15 = 135.
            agreeDistValue = numCellsBuff * meanCellSize - meanCellSize / 2.0

            Dim pAgreeDistGeoDS As IGeoDataset

            If Not messages Is Nothing Then
                messages.AddMessage("Making buffer constant grid ..")
            End If
            ' Float constant rasters (second argument False) so they combine with the DEM in map
            ' algebra without integer truncation.
            pAgreeDistGeoDS = pRMO.MakeConstant(agreeDistValue, False)

            Dim pSmoothDropGeoDS As IGeoDataset
            If Not messages Is Nothing Then
                messages.AddMessage("Making smooth constant grid ..")
            End If
            pSmoothDropGeoDS = pRMO.MakeConstant(smoothDrop, False)

            Dim pSharpDropGeoDS As IGeoDataset
            If Not messages Is Nothing Then
                messages.AddMessage("Making sharp constant grid ..")
            End If
            pSharpDropGeoDS = pRMO.MakeConstant(sharpDrop, False)

            Dim pRMOLO As ILogicalOp
            pRMOLO = New RasterMathOpsClass

            Dim pRMOMO As IMathOp
            pRMOMO = New RasterMathOpsClass

            'Check if DEM contains negative values
            Dim rastStats As IRasterStatistics
            Dim demMinPStats As Double


            ' The DEM minimum decides whether the whole surface must be lifted before any drops
            ' are applied.
            rastStats = RasterHelper.GetRasterStatistics(CType(pDEMGeoDataset, IRaster), exMessage)
            demMinPStats = rastStats.Minimum

            ' Negative elevations not allowed in agreeino table. Apply offset to avoid agreein 
            ' table corruption
            Dim offsetGeodataset As IGeoDataset
            ' With a minimum of -5, smoothDrop 10 and sharpDrop 1000, the offset is 10 + 1000 + 6
            ' = 1016, so the lowest cell becomes 1011 and still stays at 1 after both drops.
            ' offsetGeodataset is only assigned here and only used again under the same flag.
            If demMinPStats <= 0 Then
                offset = True
                demMinPStats = Math.Abs(demMinPStats) + 1
                offsetGeodataset = pRMOMO.Plus(pSmoothDropGeoDS, pSharpDropGeoDS)
                offsetGeodataset = pRMOMO.Plus(offsetGeodataset, pRMO.MakeConstant(demMinPStats, False))
                pDEMGeoDataset = pRMOMO.Plus(pDEMGeoDataset, offsetGeodataset)
            End If

            Dim pIsNullGeoDS As IGeoDataset
            ' 1 where no stream was rasterized, 0 on stream cells.
            pIsNullGeoDS = pRMOLO.IsNull(pFlowLineGeoDS)

            Dim condOp As IConditionalOp
            condOp = New RasterConditionalOpClass

            Dim pDEMMinusSmoothDropGeodataset As IGeoDataset
            pDEMMinusSmoothDropGeodataset = pRMOMO.Minus(pDEMGeoDataset, pSmoothDropGeoDS)

            Dim pSmoothESwDropGeoDS As IGeoDataset

            If Not messages Is Nothing Then
                messages.AddMessage("Computing smooth drop/raise grid ..")
            End If
            ' Keeps only stream cells, each holding its DEM elevation lowered by smoothDrop; every
            ' other cell becomes NoData and acts as background for the distance tools.
            pSmoothESwDropGeoDS = condOp.SetNull(pIsNullGeoDS, pDEMMinusSmoothDropGeodataset)

            'Calculate AgreeDist
            Dim AgreeDistGeoDS As IGeoDataset
            Dim AgreeAllocGeoDS1 As IGeoDataset

            Dim distOp As IDistanceOp
            distOp = New RasterDistanceOpClass

            If Not messages Is Nothing Then
                messages.AddMessage("Computing vector distance grid ..")
            End If
            ' Distance is taken from the float grid before the truncation below, so it uses the
            ' stream cells' exact extent.
            AgreeDistGeoDS = distOp.EucDistance(pSmoothESwDropGeoDS, Nothing, Nothing)
            pSmoothESwDropGeoDS = pRMOMO.Int(pSmoothESwDropGeoDS)
            If Not messages Is Nothing Then
                messages.AddMessage("Computing vector allocation grid ..")
            End If
            ' Gives each cell the lowered elevation of its nearest stream cell; allocation sources
            ' must be integer, which is why the grid was truncated just above.
            AgreeAllocGeoDS1 = distOp.EucAllocation(pSmoothESwDropGeoDS, Nothing, Nothing)

            'Calculate DEM
            'DEM outside of the buffer
            Dim pSmoothConGeoDS As IGeoDataset
            ' The variable is reused: here it is 1 for cells farther from a stream than the buffer
            ' distance.
            pIsNullGeoDS = pRMOLO.GreaterThan(AgreeDistGeoDS, pAgreeDistGeoDS)
            If Not messages Is Nothing Then
                messages.AddMessage("Computing elevation grid outside of the buffer ..")
            End If
            ' Leaves DEM elevations outside the buffer and NoData inside it, so the next distance
            ' and allocation measure from the buffer edge.
            pSmoothConGeoDS = condOp.Con(pIsNullGeoDS, pDEMGeoDataset, Nothing)
            pSmoothConGeoDS = pRMOMO.Int(pSmoothConGeoDS)

            'DEM inside the buffer
            Dim nonNullDistGeoDS As IGeoDataset
            Dim nonNullAlocGeoDS As IGeoDataset
            If Not messages Is Nothing Then
                messages.AddMessage("Computing buffer distance grid ..")
            End If
            ' For cells inside the buffer these give the distance to, and the elevation of, the
            ' nearest cell outside it.
            nonNullDistGeoDS = distOp.EucDistance(pSmoothConGeoDS, Nothing, Nothing)
            If Not messages Is Nothing Then
                messages.AddMessage("Computing buffer allocation grid ..")
            End If
            nonNullAlocGeoDS = distOp.EucAllocation(pSmoothConGeoDS, Nothing, Nothing)

            'Calculate the new DEM
            Dim zValGridGeoDS As IGeoDataset
            Dim zoffsetGridGeoDS As IGeoDataset
            Dim offseTpDistanceGeoDS As IGeoDataset
            Dim newDEMGeoDS As IGeoDataset

            ' Linear interpolation between stream and buffer edge: with stream elevation 90, edge
            ' elevation 100, 20 units to the stream and 10 to the edge, the result is 90 +
            ' (100-90)/(10+20)*20 = 96.67.
            zValGridGeoDS = pRMOMO.Minus(nonNullAlocGeoDS, AgreeAllocGeoDS1)
            offseTpDistanceGeoDS = pRMOMO.Plus(nonNullDistGeoDS, AgreeDistGeoDS)
            zoffsetGridGeoDS = pRMOMO.Divide(zValGridGeoDS, offseTpDistanceGeoDS)
            zoffsetGridGeoDS = pRMOMO.Times(zoffsetGridGeoDS, AgreeDistGeoDS)
            newDEMGeoDS = pRMOMO.Plus(AgreeAllocGeoDS1, zoffsetGridGeoDS)

            'Computing Sharp Drop Grid and interpolated elevation grid 
            Dim pSharpEswDropGeoDS As IGeoDataset
            Dim pInterpolatedGeoDS As IGeoDataset


            pIsNullGeoDS = pRMOLO.IsNull(pDEMGeoDataset)
            If Not messages Is Nothing Then
                messages.AddMessage("Computing smooth elevation grid ..")
            End If
            ' Where the DEM is NoData the result stays NoData; elsewhere it takes the interpolated
            ' surface.
            newDEMGeoDS = condOp.Con(pIsNullGeoDS, pDEMGeoDataset, newDEMGeoDS)

            pIsNullGeoDS = pRMOLO.IsNull(pFlowLineGeoDS)
            If Not messages Is Nothing Then
                messages.AddMessage("Computing sharp drop/raise grid ..")
            End If
            ' Stream cells only, each lowered by sharpDrop from the smoothed surface.
            pSharpEswDropGeoDS = condOp.SetNull(pIsNullGeoDS, pRMOMO.Minus(newDEMGeoDS, pSharpDropGeoDS))
            If Not messages Is Nothing Then
                messages.AddMessage("Computing interpolated elevation grid ..")
            End If
            ' Non-stream cells keep the smoothed surface and stream cells take the sharp-drop
            ' value.
            pInterpolatedGeoDS = condOp.Con(pIsNullGeoDS, newDEMGeoDS, pSharpEswDropGeoDS)

            ' Compensate offset
            If offset Then
                pInterpolatedGeoDS = pRMOMO.Minus(pInterpolatedGeoDS, offsetGeodataset)
                pDEMGeoDataset = pRMOMO.Minus(pDEMGeoDataset, offsetGeodataset)

            End If

            pIsNullGeoDS = pRMOLO.IsNull(pSmoothConGeoDS)
            ' Inside the buffer (where the edge grid is NoData) the reconditioned surface is used;
            ' outside it the original DEM is copied unchanged.
            pInterpolatedGeoDS = condOp.Con(pIsNullGeoDS, pInterpolatedGeoDS, pDEMGeoDataset)

            'Check if new DEM contains negative values
            Dim pAgreeDEMMinPStats As Double
            rastStats = RasterHelper.GetRasterStatistics(CType(pInterpolatedGeoDS, IRaster), exMessage)
            pAgreeDEMMinPStats = rastStats.Minimum

            offsetMessage = ""
            ' Int rounds down, so a minimum of -3.4 gives |-4 - 10| = 14, added to every cell,
            ' leaving the new minimum at 10.6.
            If raiseNegative Then
                If pAgreeDEMMinPStats < 0 Then
                    pAgreeDEMMinPStats = Math.Abs(Int(pAgreeDEMMinPStats) - 10)
                    If Not messages Is Nothing Then
                        messages.AddMessage("Raising agree grid to eliminate negative values ..")
                    End If
                    pInterpolatedGeoDS = pRMOMO.Plus(pInterpolatedGeoDS, pRMO.MakeConstant(pAgreeDEMMinPStats, False))
                    If Not messages Is Nothing Then
                        messages.AddMessage("The Agree DEM was raised " & pAgreeDEMMinPStats + 10 & " vertical units.")
                        messages.AddMessage("Remember to use the original DEM for parameter extraction!")
                    End If
                End If
            End If

            pAgreeDEMMinPStats = RasterHelper.GetRasterStatistics(CType(pInterpolatedGeoDS, IRaster), exMessage).Minimum
            ' Truncating to integers can erase drops smaller than one unit, which is what the
            ' warning messages describe.
            If isInteger Then
                pInterpolatedGeoDS = pRMOMO.Int(pInterpolatedGeoDS)
                If Not messages Is Nothing Then
                    messages.AddMessage("The AgreeDEM will be generated as integer")
                    messages.AddMessage("You may lose some of the smoothening depending upon the buffer/drop ratio!")
                End If


            End If

            ' Uses the overwrite setting saved on entry, not the True forced on the geoprocessor,
            ' to decide whether an existing AgreeDEM can be replaced.
            RasterHelper.MakePermanentGrid(CType(pInterpolatedGeoDS, IRaster), agreeDEMPath, pAgreeDEMLayer.Name, overwrite, exMessage)



        Catch ex As Exception
            ' Only the message text is kept; callers learn of failure through exMessage being set.
            exMessage = ex.Message
        Finally
            ' Runs on success and failure alike so the shared environment and geoprocessor
            ' settings do not carry into later tools.
            If Not pRasterAnalysisEnvOr Is Nothing Then
                pRasterAnalysisEnvOr.Reset()
                ReleaseComObject(pRasterAnalysisEnvOr)
                pRasterAnalysisEnvOr = Nothing
            End If
            If Not pGeoProc Is Nothing Then
                pGeoProc.AddOutputsToMap = addToMap
                pGeoProc.OverwriteOutput = overwrite
                pGeoProc.SetEnvironmentValue("Extent", existingExtentValue)
                pGeoProc.SetEnvironmentValue("SnapRaster", existingSnapLayerValue)
            End If

        End Try

    End Function

    ''' <summary>
    ''' Runs the Spatial Analyst flow-direction tool on the HydroDEM layer into the FlowDirGrid
    ''' layer. If an ExtWallPoly layer with a feature class exists, flow direction goes first to a
    ''' temporary grid and is then copied into FlowDirGrid only inside the rasterized wall polygons.
    ''' The messages argument is not used.
    ''' </summary>
    Public Shared Function FlowDirection(ByRef aplayers As ApLayers, ByVal trackCancel As ITrackCancel, ByVal messages As IGPMessage, ByRef exMessage As String) As String
        Dim pHydroDEMGeoDS As IGeoDataset
        Dim pExtWallFC As IFeatureClass
        Dim pGeoProc As IGeoProcessor
        Dim addToMap, overwrite As Boolean
        Dim workspace As String
        Dim existingSnapLayerValue, existingMaskValue As String
        Dim snapChanged, maskChanged As Boolean

        Try
            Dim pGPUtil As IGPUtilities2 = New GPUtilitiesClass
            Dim pRawDEMLayer As ApLayer
            Dim pFlirDirLayer As ApLayer
            Dim pExtWallPolygonLayer As ApLayer
            Dim pExtWallFeatureLayer As IFeatureLayer
            Dim pExtWallPolyGeoDS As IGeoDataset
            Dim pFlowDirGeoDS As IGeoDataset

            Dim pDataset As IDataset

            Dim existingExtentValue As String

            pGeoProc = New ESRI.ArcGIS.Geoprocessing.GeoProcessorClass
            overwrite = pGeoProc.OverwriteOutput()
            addToMap = pGeoProc.AddOutputsToMap()
            pGeoProc.AddOutputsToMap = False
            pGeoProc.OverwriteOutput = True

            'Computing Flow Direction Layer
            pRawDEMLayer = aplayers.GetApLayerByTagName("HydroDEM") ' hydro DEM 
            pHydroDEMGeoDS = CType(CType(pRawDEMLayer.pLayer, IRasterLayer).Raster, IGeoDataset)
            pFlirDirLayer = aplayers.GetApLayerByTagName("FlowDirGrid")  ' flow direction grid

            ' If ApExtendedPolygon exists get the feature class
            pExtWallPolygonLayer = aplayers.GetApLayerByTagName("ExtWallPoly")
            ' The wall layer is optional; when absent or without a feature class, pExtWallFC stays
            ' Nothing and the tool writes directly to the final path.
            If Not pExtWallPolygonLayer Is Nothing Then
                pExtWallFeatureLayer = CType(pExtWallPolygonLayer.pLayer, IFeatureLayer)
                If Not pExtWallFeatureLayer Is Nothing Then
                    pExtWallFC = pExtWallFeatureLayer.FeatureClass
                End If
            End If

            ' Default target is the final flow-direction layer; it is replaced by a temporary path
            ' when walls are used.
            Dim withMaskFlowDirFullDataPathFC As String = pFlirDirLayer.FullDataPathFC

            ' handle extended walls
            If Not pExtWallFC Is Nothing Then
                Dim flowDirGridName As String = System.IO.Path.GetFileNameWithoutExtension(System.IO.Path.GetTempFileName)
                workspace = RasterHelper.GetTempRasterWorkspace("")
                Dim flowDirCompletePath As String = workspace + flowDirGridName

                ' Any dataset already at the temporary path is deleted so the tool can create its
                ' output there.
                pDataset = pGPUtil.OpenDatasetFromLocation(flowDirCompletePath)
                If Not pDataset Is Nothing Then
                    If pDataset.CanDelete Then
                        pDataset.Delete()
                    End If
                End If
                withMaskFlowDirFullDataPathFC = flowDirCompletePath
            End If

            Dim varArray As ESRI.ArcGIS.esriSystem.IVariantArray
            varArray = New ESRI.ArcGIS.esriSystem.VarArrayClass

            ' Input DEM, output path, "NORMAL" edge option and an empty optional drop-raster
            ' output.
            varArray.Add(pRawDEMLayer.FullDataPathFC)
            varArray.Add(withMaskFlowDirFullDataPathFC)
            varArray.Add("NORMAL")
            varArray.Add("")
            pGeoProc.Execute("FlowDirection_sa", varArray, trackCancel)

            'masksetting bug affects all spatial anlyst tools when using PolygonToRaster tool inside ArcHydro tools
            If Not pExtWallFC Is Nothing Then
                ' A second unique name for the rasterized wall polygons; it reuses the workspace
                ' set in the first wall block, which runs under the same condition.
                Dim flowDirGridName As String = System.IO.Path.GetFileNameWithoutExtension(System.IO.Path.GetTempFileName)
                Dim flowDirCompletePath As String = workspace + flowDirGridName

                pDataset = pGPUtil.OpenDatasetFromLocation(flowDirCompletePath)
                If Not pDataset Is Nothing Then
                    If pDataset.CanDelete Then
                        pDataset.Delete()
                    End If
                End If


                existingSnapLayerValue = CStr(pGeoProc.GetEnvironmentValue("SnapRaster"))
                snapChanged = True
                ' Snapping the polygon raster to the DEM keeps its cells aligned with the
                ' flow-direction grid used as the mask below.
                pGeoProc.SetEnvironmentValue("SnapRaster", pRawDEMLayer.FullDataPathFC)

                Dim meanCellSize As Double = RasterHelper.GetMeanCellSize(pHydroDEMGeoDS, exMessage)
                pGeoProc.AddOutputsToMap = False


                varArray = New ESRI.ArcGIS.esriSystem.VarArrayClass
                varArray.Add(pExtWallPolygonLayer.FullDataPathFC)
                varArray.Add(pExtWallFC.OIDFieldName)
                varArray.Add(flowDirCompletePath)
                varArray.Add("")
                varArray.Add("")
                ' The DEM's mean cell size sets the polygon raster's resolution to match the DEM.
                varArray.Add(meanCellSize)
                pGeoProc.Execute("PolygonToRaster_conversion", varArray, trackCancel)

                existingMaskValue = CStr(pGeoProc.GetEnvironmentValue("Mask"))
                maskChanged = True
                ' Makes the wall-polygon raster the processing mask, so the next tool writes
                ' values only inside the polygons.
                pGeoProc.SetEnvironmentValue("Mask", flowDirCompletePath)


                ' Adding 0 under the mask copies the temporary flow direction into FlowDirGrid
                ' unchanged within the walls and as NoData elsewhere.
                varArray = New ESRI.ArcGIS.esriSystem.VarArrayClass
                varArray.Add(withMaskFlowDirFullDataPathFC)
                varArray.Add("0")
                varArray.Add(pFlirDirLayer.FullDataPathFC)

                pGeoProc.Execute("Plus_sa", varArray, trackCancel)

                ' Restored here right after use; the flags make Finally restore them again if an
                ' error occurred between setting and restoring.
                pGeoProc.SetEnvironmentValue("Mask", existingMaskValue)
                pGeoProc.SetEnvironmentValue("SnapRaster", existingSnapLayerValue)

            End If


        Catch ex As Exception
            exMessage = ex.ToString
        Finally
            ' The DEM and wall feature class COM references are released whether or not the tools
            ' succeeded.
            If Not pHydroDEMGeoDS Is Nothing Then
                ReleaseComObject(pHydroDEMGeoDS)
                pHydroDEMGeoDS = Nothing
            End If

            If Not pGeoProc Is Nothing Then
                pGeoProc.AddOutputsToMap = addToMap
                pGeoProc.OverwriteOutput = overwrite
                If maskChanged Then
                    pGeoProc.SetEnvironmentValue("Mask", existingMaskValue)
                End If
                If snapChanged Then
                    pGeoProc.SetEnvironmentValue("SnapRaster", existingSnapLayerValue)
                End If
            End If

            If Not pExtWallFC Is Nothing Then
                ReleaseComObject(pExtWallFC)
            End If

            pExtWallFC = Nothing

        End Try

    End Function

    'Function for better management and testability of flow accumulation
    Public Shared Function FlowAccumulation(ByRef aplayers As ApLayers, ByVal trackCancel As ITrackCancel, ByVal messages As IGPMessages, ByRef exMessage As String) As String
        ' Runs the flow-accumulation tool from FlowDirGrid into FlowAccGrid, with extent and snap
        ' raster set to the flow-direction grid. It picks integer or float output from the grid's
        ' size, then restores the geoprocessor settings it changed.
        Dim pFlowDirGeoDS As IGeoDataset
        Dim pGeoProc As IGeoProcessor
        Dim addToMap As Boolean
        Dim existingExtentValue, existingSnapLayerValue As String

        Try
            Dim pGPUtil As IGPUtilities2 = New GPUtilitiesClass
            Dim pFlirDirLayer As ApLayer
            Dim pFlowAccLayer As ApLayer

            pGeoProc = New ESRI.ArcGIS.Geoprocessing.GeoProcessorClass
            addToMap = pGeoProc.AddOutputsToMap()
            pGeoProc.AddOutputsToMap = False
            existingExtentValue = CStr(pGeoProc.GetEnvironmentValue("Extent"))
            pFlirDirLayer = aplayers.GetApLayerByTagName("FlowDirGrid")  ' flow direction grid
            pFlowDirGeoDS = CType(CType(pFlirDirLayer.pLayer, IRasterLayer).Raster, IGeoDataset)
            pFlowAccLayer = aplayers.GetApLayerByTagName("FlowAccGrid")
            Dim varArray As ESRI.ArcGIS.esriSystem.IVariantArray

            Dim strExtent As String = "" & pFlowDirGeoDS.Extent.XMin & " " & pFlowDirGeoDS.Extent.YMin & " " & pFlowDirGeoDS.Extent.XMax & " " & pFlowDirGeoDS.Extent.YMax
            pGeoProc.SetEnvironmentValue("Extent", strExtent) ' Set GP Extent to Flow Direction extent
            existingSnapLayerValue = CStr(pGeoProc.GetEnvironmentValue("SnapRaster"))
            pGeoProc.SetEnvironmentValue("SnapRaster", pFlirDirLayer.FullDataPathFC)

            'Raster format can vary for out flow flocation grid. This work out to define the appropriate data type depends on the data size. 
            varArray = New ESRI.ArcGIS.esriSystem.VarArrayClass
            varArray.Add(pFlirDirLayer.FullDataPathFC)
            varArray.Add("ROWCOUNT")
            ' The row and column counts come back from the tool as text, so they are checked with
            ' IsNumeric before use.
            Dim rowcount As String = pGeoProc.Execute("GetRasterProperties_management", varArray, trackCancel).GetOutput(0).GetAsText
            varArray = New ESRI.ArcGIS.esriSystem.VarArrayClass
            varArray.Add(pFlirDirLayer.FullDataPathFC)
            varArray.Add("COLUMNCOUNT")
            Dim colcount As String = pGeoProc.Execute("GetRasterProperties_management", varArray, trackCancel).GetOutput(0).GetAsText
            Dim rasterType As String = "FLOAT"
            If IsNumeric(rowcount) And IsNumeric(colcount) Then
                ' Integer output is chosen only when the cell count fits in a 32-bit signed
                ' integer: 40000 x 40000 = 1.6e9 gives INTEGER, while 50000 x 50000 = 2.5e9 gives
                ' FLOAT. If either count is not numeric, FLOAT is kept.
                If CDbl(rowcount) * CDbl(colcount) <= 2147483647 Then
                    rasterType = "INTEGER"
                End If
            End If
            If rasterType = "FLOAT" Then
                If Not messages Is Nothing Then
                    messages.AddWarning("Performing flow accumulation using FLOAT option.")
                End If
            End If

            varArray = New ESRI.ArcGIS.esriSystem.VarArrayClass
            ' Flow direction input, output path, empty weight raster so each cell counts as one,
            ' and the chosen data type.
            varArray.Add(pFlirDirLayer.FullDataPathFC)
            varArray.Add(pFlowAccLayer.FullDataPathFC)
            varArray.Add("")
            varArray.Add(rasterType)

            pGeoProc.Execute("FlowAccumulation_sa", varArray, trackCancel)
        Catch ex As Exception
            exMessage = ex.ToString
        Finally
            If Not pGeoProc Is Nothing Then
                pGeoProc.AddOutputsToMap = addToMap
                pGeoProc.SetEnvironmentValue("Extent", existingExtentValue)
                pGeoProc.SetEnvironmentValue("SnapRaster", existingSnapLayerValue)
            End If
            If Not pFlowDirGeoDS Is Nothing Then
                ReleaseComObject(pFlowDirGeoDS)
                pFlowDirGeoDS = Nothing
            End If
        End Try

    End Function

    'Function to calculate stream setup
    ''' <summary>This function calculates stream grid
    ''' </summary>
    ''' <param name="aplayers">ApLayers in the data frame
    ''' </param>
    ''' <param name="numCells">number of cells in the flow accumulation grid at which 
    ''' the streams will be defined
    ''' </param>
    ''' <param name="trackCancel"></param>
    ''' <param name="messages"></param>
    ''' <param name="exMessage">error message, set if the function fails
    ''' </param>
    Public Shared Function StreamDefinition(ByRef aplayers As ApLayers, _
                                                  ByVal numCells As Double, _
                                                  ByVal trackCancel As ITrackCancel, _
                                                  ByVal messages As IGPMessage, ByRef exMessage As String) _
                                                  As String
        ' Builds the stream grid with a conditional tool on FlowAccGrid, using that grid's extent
        ' and snap raster, and restores the geoprocessor settings afterwards.
        Dim pFlowAccGeoDS As IGeoDataset
        Dim pGeoProc As IGeoProcessor
        Dim addToMap, overwrite As Boolean
        Dim existingExtentValue, existingSnapLayerValue As String
        Try
            Dim textfile As System.IO.StreamWriter
            Dim params As String
            'Get temporary workspace
            RasterHelper.GetTempRasterWorkspace("")

            pGeoProc = New ESRI.ArcGIS.Geoprocessing.GeoProcessorClass
            addToMap = pGeoProc.AddOutputsToMap()
            overwrite = pGeoProc.OverwriteOutput()
            pGeoProc.AddOutputsToMap = False
            pGeoProc.OverwriteOutput = True

            existingExtentValue = CStr(pGeoProc.GetEnvironmentValue("Extent"))
            Dim pFlowAccLayer As ApLayer
            pFlowAccLayer = aplayers.GetApLayerByTagName("FlowAccGrid")
            pFlowAccGeoDS = CType(CType(pFlowAccLayer.pLayer, IRasterLayer).Raster, IGeoDataset)


            Dim pStreamGridLayer As ApLayer
            Dim strExtent As String = "" & pFlowAccGeoDS.Extent.XMin & " " & pFlowAccGeoDS.Extent.YMin & " " & pFlowAccGeoDS.Extent.XMax & " " & pFlowAccGeoDS.Extent.YMax
            pGeoProc.SetEnvironmentValue("Extent", strExtent) ' Set GP Extent to Stream Def extent

            pStreamGridLayer = aplayers.GetApLayerByTagName("StreamGrid")
            existingSnapLayerValue = CStr(pGeoProc.GetEnvironmentValue("SnapRaster"))
            pGeoProc.SetEnvironmentValue("SnapRaster", pFlowAccLayer.FullDataPathFC)

            Dim varArray As ESRI.ArcGIS.esriSystem.IVariantArray
            varArray = New ESRI.ArcGIS.esriSystem.VarArrayClass
            ' Input, true value "1", output, empty false value so failing cells become NoData, and
            ' the where clause. With numCells 1000, a cell with accumulation 1001 becomes 1 and a
            ' cell with 1000 becomes NoData.
            varArray.Add(pFlowAccLayer.FullDataPathFC)
            varArray.Add("1")
            varArray.Add(pStreamGridLayer.FullDataPathFC)
            varArray.Add("")
            varArray.Add("VALUE > " & numCells)

            pGeoProc.Execute("Con_sa", varArray, trackCancel)


        Catch ex As Exception
            exMessage = ex.ToString
        Finally
            If Not pGeoProc Is Nothing Then
                pGeoProc.AddOutputsToMap = addToMap
                pGeoProc.OverwriteOutput = overwrite
                pGeoProc.SetEnvironmentValue("Extent", existingExtentValue)
                pGeoProc.SetEnvironmentValue("SnapRaster", existingSnapLayerValue)
            End If
            ' The accumulation dataset's COM reference is released on both success and failure.
            If Not pFlowAccGeoDS Is Nothing Then
                ReleaseComObject(pFlowAccGeoDS)
                pFlowAccGeoDS = Nothing
            End If
        End Try

    End Function

#End Region 'Surface Utilities

End Class 'ArcHydroOp
