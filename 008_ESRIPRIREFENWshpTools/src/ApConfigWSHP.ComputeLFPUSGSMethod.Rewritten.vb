' Traces a longest flow path across a watershed raster and returns it as one polyline geometry.
' The boundary cells of the watershed raster are found first. The boundary cells farthest
' downstream from the outlet become start cells. When a small-stream threshold is given, the
' search narrows to the small watershed draining to where that path first reaches the threshold,
' and start cells are re-picked with a curvature-weighted flow length. The start cells are written
' to a temporary grid, turned into points by the geoprocessor and routed down the flow direction
' grid as cost-path polylines, one of which is kept. Raster operators are re-created after each
' mask change because a new operator takes the default analysis environment in force when it is
' created.
Imports System.IO
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.PRIREFEN.ApFramework

Partial Public Class ApConfigWSHP
    Inherits ApConfig


    ''' <summary>
    ''' Computes Longest flow path using VELVATEC method
    ''' </summary>
    ''' <param name="pGeoBigWatersheds"></param>
    ''' <param name="pGeoFlowAcc"></param>
    ''' <param name="lSmallThreshold"></param>
    ''' <param name="pWS"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ComputeLFPUSGSMethod(ByVal pGeoBigWatersheds As IGeoDataset, _
                                        ByVal pGeoRawDEM As IGeoDataset, _
                                        ByVal pGeoFlowDir As IGeoDataset, _
                                        ByVal pGeoFlowAcc As IGeoDataset, _
                                        ByVal lSmallThreshold As Integer, _
                                        ByVal pWS As IWorkspace, _
                                        Optional ByVal bHasBigNode As Boolean = False, _
                                        Optional ByRef sErrMsg As String = "", _
                                        Optional ByVal pTmpWks As IWorkspace = Nothing, _
                                        Optional ByRef messages As IGPMessages = Nothing, _
                                        Optional ByRef bUseFullExtent As Boolean = False) As IGeometry

        'high resolution 20 m lfp mis-calculates lfp in the small watershed
        'b/c flow dir grid is defined on llhr while flow accumulation grid is defined on
        'llhr. update for the bug fix

        Dim bAddToMap As Boolean
        Dim pFCDescriptor As IFeatureClassDescriptor
        Dim pFlowLine As IGeometry
        Dim sOutFile As String
        Dim pGeoprocessor As IGeoProcessor
        ' Progress marker that the outer handler appends to sErrMsg, so a failure can be placed by
        ' the last stage label reached; the labels are not a sequence and some repeat.
        Dim lLine As Integer
        Dim bOverwrite As Boolean
        Dim pStreamBasin As IGeoDataset
        Dim pCursor As IFeatureCursor
        Dim dCellSize As Object
        Dim pConversionOp2 As IConversionOp
        Dim dUpper As Double
        Dim dLower As Double
        Dim pGPUtils As IGPUtilities2
        Dim iIndex As Short
        Dim lAccThreshold As Integer
        Dim lThreshold As Integer
        Dim pApLayer As ApLayer
        Dim pGpVariant As IVariantArray
        Dim pBand As IRasterBand
        Dim pCondOp As IConditionalOp
        Dim pZero As IGeoDataset
        Dim pConversionOp As IConversionOp
        Dim pDataset As IDataset
        Dim pAnalysisEnv As IRasterAnalysisEnvironment
        Dim pEnvWs As IEnvelope
        Dim pFeaPt As IFeature
        Dim pBigZones As IGeoDataset
        Dim pConditional As IGeoDataset
        Dim pCostPath As IGeoDataset
        Dim pCurve As IGeoDataset
        Dim pStreamCost As IGeoDataset
        Dim pCost As IGeoDataset
        Dim pFlowLen As IGeoDataset
        Dim pHigh As IGeoDataset
        Dim pResidence As IGeoDataset
        Dim pResidenceBuf As IGeoDataset
        Dim pGeoConstant2 As IGeoDataset
        Dim pHighCond As IGeoDataset
        Dim pMax As IGeoDataset
        Dim pPtsLFP As IGeometryCollection
        Dim pGeoConstant As IGeoDataset
        Dim pNotLink As IGeoDataset
        Dim pMin As IGeoDataset
        Dim pSliceGrid As IGeoDataset
        Dim pStreamLink As IGeoDataset
        Dim pPourPts As IGeoDataset
        Dim pThresholdConst As IGeoDataset
        Dim pSmallWatersheds As IGeoDataset
        Dim pHydroOp As IHydrologyOp
        Dim pFeatureClass As IFeatureClass
        Dim pFea As IFeature
        Dim pMathOp As ILogicalOp
        Dim pMathOp3 As IMathOp
        Dim pMathOp2 As IMathOp
        Dim pNbrOp As INeighborhoodOp
        Dim pPtCollection As IPointCollection
        Dim pDistOp As IDistanceOp
        Dim pCollection As IRasterBandCollection
        Dim pMakerOp As IRasterMakerOp
        Dim pNbr As IRasterNeighborhood
        Dim pStats As IRasterStatistics
        Dim pReclassOp As IReclassOp
        Dim pProfile As IRasterProps
        Dim pSurfaceOp As ISurfaceOp
        Dim pTab As ITable
        Dim pZonalOp As IZonalOp
        Dim sOutWs As String
        Dim sOutFileName As String
        Dim sDelTableName As String

        Try
            Dim sWsPath As String
            Dim sRas As String
            Dim pEdges As IGeoDataset
            Dim pFilledWatersheds As IGeoDataset
            Dim pGeoOne As IGeoDataset
            Dim pVariety As IGeoDataset
            Dim pNotNullGrid As IGeoDataset
            Dim pNoDataConst As IGeoDataset
            Dim pNbrRect As IRasterNeighborhood
            Dim pNbrOpRect As INeighborhoodOp
            Dim bDone As Boolean

            lLine = 0
            pGPUtils = New GPUtilities
            pGeoprocessor = New GeoProcessor

            'keep the previous settings
            bAddToMap = pGeoprocessor.AddOutputsToMap
            bOverwrite = pGeoprocessor.OverwriteOutput

            ' Outputs stay off the map and existing outputs such as TempInlets may be overwritten;
            ' the Finally block puts both saved settings back whether the method succeeds or
            ' fails.
            pGeoprocessor.AddOutputsToMap = False
            pGeoprocessor.OverwriteOutput = True
            lAccThreshold = 0

            If bUseFullExtent = True Then
                pEnvWs = pGeoBigWatersheds.Extent
                pProfile = pGeoBigWatersheds
                dCellSize = pProfile.MeanCellSize.X
                pEnvWs.Expand(dCellSize, dCellSize, False)
                pAnalysisEnv = ApConfigWork.pApProgMgr.pUtils.SetAnalysisEnvironment(pGeoBigWatersheds, pEnvWs)
            Else
                pAnalysisEnv = ApConfigWork.pApProgMgr.pUtils.SetAnalysisEnvironment(pGeoBigWatersheds, Nothing)
            End If

            ' The environment ends up as the watershed extent grown by one cell on every side,
            ' whichever branch ran above; Expand with asRatio False adds dCellSize to each edge,
            ' e.g. 10 m cells turn a 0..1000 m span into -10..1010 m, so the 3x3 window below sees
            ' one cell past the outermost watershed cells.
            pEnvWs = pGeoBigWatersheds.Extent
            pProfile = pGeoBigWatersheds
            dCellSize = pProfile.MeanCellSize.X
            pEnvWs.Expand(dCellSize, dCellSize, False)
            pAnalysisEnv = ApConfigWork.pApProgMgr.pUtils.SetAnalysisEnvironment(pGeoBigWatersheds, pEnvWs)


            pCondOp = New RasterConditionalOp
            pMakerOp = New RasterMakerOp
            pMathOp = New RasterMathOps
            ' IsNull gives 1 on NoData cells and 0 elsewhere; the Con below puts -9999 on those
            ' cells, so outside cells keep a value of their own instead of dropping out of the
            ' focal statistics.
            pNotNullGrid = pMathOp.IsNull(pGeoBigWatersheds)
            pNoDataConst = pMakerOp.MakeConstant(-9999, True)
            pFilledWatersheds = pCondOp.Con(pNotNullGrid, pNoDataConst, pGeoBigWatersheds)

            'convert the big watersheds into multi-discrete polygons


            pNbrOpRect = New RasterNeighborhoodOp
            pNbrRect = New RasterNeighborhood
            pNbrRect.SetRectangle(3, 3, esriGeoAnalysisUnitsEnum.esriUnitsCells)
            ' Variety counts distinct values in each 3x3 window with NoData not ignored; interior
            ' cells give 1, while a cell whose window spans two zones, or a zone and the -9999
            ' fill, gives 2 or more, e.g. a zone-7 cell beside outside cells gives 2.
            pVariety = pNbrOpRect.FocalStatistics(pFilledWatersheds, esriGeoAnalysisStatisticsEnum. _
                        esriGeoAnalysisStatsVariety, pNbrRect, False)

            ' The extent is no longer forced, and the mask limits later outputs to cells where the
            ' watershed raster has data; operators created after SetAsNewDefaultEnvironment take
            ' this setting, which is why the whole set is re-created below.
            pAnalysisEnv = ApConfigWork.pApProgMgr.pUtils.SetAnalysisEnvironment(pGeoBigWatersheds, Nothing)
            pAnalysisEnv.Mask = pGeoBigWatersheds
            pAnalysisEnv.SetAsNewDefaultEnvironment()

            'Used Raw Dem as wet dem callation come ignore lakes or swamps
            ' Used flow direction, flow length grid that has a significantly smaller cell size than the 
            'original dem. This is because spatial inconsistencies between grids created at different analysis 
            '(or cell) sizes spawn flow-routing errors.

            pHydroOp = New RasterHydrologyOp
            pZonalOp = New RasterZonalOp
            pCondOp = New RasterConditionalOp
            pMathOp = New RasterMathOps
            pConversionOp = New RasterConversionOp
            pDistOp = New RasterDistanceOp
            pMakerOp = New RasterMakerOp
            pSurfaceOp = New RasterSurfaceOp
            pReclassOp = New RasterReclassOp
            pConversionOp2 = New RasterConversionOp


            'NOTE... uses the Raw Dem*** not the wet Dem

            lLine = 100000


            pGeoOne = pMakerOp.MakeConstant(1, True)

            ' pEdges is 1 on boundary cells; Con with no false raster keeps 1 there and NoData
            ' elsewhere, so pBigZones is a single zone made of every boundary cell in the masked
            ' area.
            pEdges = pMathOp.GreaterThan(pVariety, pGeoOne)
            pBigZones = pCondOp.Con(pEdges, pEdges)
            lLine = 90

            'change the analysis working directory to tmp
            pMathOp2 = New RasterMathOps

            ' Casting an operator to IRasterAnalysisEnvironment reaches that operator's own
            ' settings, and pointing OutWorkspace at pTmpWks writes its outputs there; the same
            ' pattern recurs before many calls below and changes only the operator just cast.
            If Not pTmpWks Is Nothing Then
                pAnalysisEnv = pMathOp2
                pAnalysisEnv.OutWorkspace = pTmpWks
            End If

            ' Subtracting the watershed raster from itself gives 0 inside the watersheds and
            ' NoData outside; adding that to the DEM, flow direction and flow accumulation clips
            ' each to the watershed footprint without changing its values.
            pZero = pMathOp2.Minus(pGeoBigWatersheds, pGeoBigWatersheds)
            pResidence = pMathOp2.Plus(pZero, pGeoRawDEM)

            pCost = pMathOp2.Plus(pZero, pGeoFlowDir)
            pStreamCost = pMathOp2.Plus(pZero, pGeoFlowAcc)

            lLine = 30

            pMakerOp = New RasterMakerOp
            pCondOp = New RasterConditionalOp
            pNbrOp = New RasterNeighborhoodOp
            pMathOp = New RasterMathOps
            pNbr = New RasterNeighborhood


            ' Both branches pick the same start cells; they differ in the temporary workspace
            ' settings here and in the else branch, where a failed zonal maximum ends the method
            ' at once with a message and a Nothing result.
            If bHasBigNode Then   'at least we have one big node

                lLine = 100
                If Not pTmpWks Is Nothing Then
                    pAnalysisEnv = pHydroOp
                    pAnalysisEnv.OutWorkspace = pTmpWks
                End If
                ' With True passed as the downstream flag, each cell gets its flow distance to the
                ' outlet along the clipped flow direction grid.
                pFlowLen = pHydroOp.FlowLength(pCost, True, Nothing)

                lLine = 101
                If Not pTmpWks Is Nothing Then
                    pAnalysisEnv = pZonalOp
                    pAnalysisEnv.OutWorkspace = pTmpWks
                End If

                ' The zonal maximum over the single boundary zone spreads the largest downstream
                ' length found on any boundary cell to all boundary cells.
                pMax = pZonalOp.ZonalStatistics(pBigZones, pFlowLen, _
                    esriGeoAnalysisStatisticsEnum.esriGeoAnalysisStatsMaximum, True)

                lLine = 102
                If Not pTmpWks Is Nothing Then
                    pAnalysisEnv = pMathOp
                    pAnalysisEnv.OutWorkspace = pTmpWks
                End If
                ' NotEqual is 0 only where a cell matches that maximum, and SetNull then keeps
                ' only those cells, valued with the maximum; e.g. boundary lengths 120, 480 and
                ' 480 leave the two 480 cells as start cells.
                pConditional = pMathOp.NotEqual(pFlowLen, pMax)

                lLine = 103
                If Not pTmpWks Is Nothing Then
                    pAnalysisEnv = pCondOp
                    pAnalysisEnv.OutWorkspace = pTmpWks
                End If
                pResidenceBuf = pCondOp.SetNull(pConditional, pMax)
            Else
                pFlowLen = pHydroOp.FlowLength(pCost, True, Nothing)
                Try
                    pMax = pZonalOp.ZonalStatistics(pBigZones, pFlowLen, _
                                    esriGeoAnalysisStatisticsEnum.esriGeoAnalysisStatsMaximum, True)
                Catch ex As Exception

                    sErrMsg = "Boundary Grid could not be created."
                    Exit Function
                End Try

                pConditional = pMathOp.NotEqual(pFlowLen, pMax)
                pResidenceBuf = pCondOp.SetNull(pConditional, pMax)
            End If

            ' A threshold of zero or less skips the refinement, and the pResidenceBuf from the big
            ' watershed step becomes the final start grid.
            If lSmallThreshold > 0 Then

                lLine = 104
                If Not pTmpWks Is Nothing Then
                    pAnalysisEnv = pDistOp
                    pAnalysisEnv.OutWorkspace = pTmpWks
                End If
                ' Traces a path from each start cell, with the clipped flow direction grid passed
                ' as both the cost-distance and the backlink input.
                pCostPath = pDistOp.CostPath(pResidenceBuf, pCost, pCost, esriGeoAnalysisPathEnum. _
                                esriGeoAnalysisPathForEachCell)
                lLine = 105
                If Not pTmpWks Is Nothing Then
                    pAnalysisEnv = pMakerOp
                    pAnalysisEnv.OutWorkspace = pTmpWks
                End If
                pThresholdConst = pMakerOp.MakeConstant(lSmallThreshold, True)
                lLine = 106
                ' Flags clipped cells whose flow accumulation is at least the threshold; the Con,
                ' BooleanNot and SetNull that follow keep only path cells that pass, valued 1, and
                ' leave every other cell NoData.
                pStreamLink = pMathOp.GreaterThanEqual(pStreamCost, pThresholdConst)


                lLine = 107
                pStreamLink = pCondOp.Con(pCostPath, pStreamLink)
                lLine = 108
                pConditional = pMathOp.BooleanNot(pStreamLink)
                lLine = 109
                pStreamLink = pCondOp.SetNull(pConditional, pStreamLink)

                'Mask off the Small Watersheds, To avoid beed too many resources. 

                '--------------------------  
                lLine = 110
                ' Gives each remaining path cell its big watershed value, so each watershed the
                ' path crosses forms its own zone.
                pStreamLink = pCondOp.Con(pStreamLink, pGeoBigWatersheds)
                lLine = 111
                'Calculate the flow accumulation for the Small Thresold
                bDone = False
                Try
                    ' Per zone, the smallest accumulation among qualifying path cells marks where
                    ' the path first reaches the threshold; e.g. threshold 400 with path values
                    ' 350, 520 and 900 gives 520. An empty zone grid makes this call throw, and
                    ' that case is handled as non-fatal.
                    pStreamBasin = pZonalOp.ZonalStatistics(pStreamLink, pStreamCost, _
                                    esriGeoAnalysisStatisticsEnum.esriGeoAnalysisStatsMinimum, True)

                Catch ex As Exception
                    ' sErrMsg is set but the method carries on and can still return a path, so a
                    ' message returned alongside a result means this fallback was used.
                    sErrMsg = "Small stream threshold " & lSmallThreshold & _
                         " is greater than the maximum flow accumulation within the area considered. " & _
                            "Using big watershed as small watershed."
                    bDone = True
                End Try


                If bDone = False Then

                    lLine = 112
                    ' Keeps the cells whose accumulation equals their zone minimum as pour points;
                    ' Watershed then delineates the area draining to each one along the clipped
                    ' flow direction grid.
                    pConditional = pMathOp.NotEqual(pStreamBasin, pStreamCost)

                    lLine = 113
                    pPourPts = pCondOp.SetNull(pConditional, pStreamCost)
                    pSmallWatersheds = pHydroOp.Watershed(pCost, pPourPts)

                    lLine = 114
                    ' The small watersheds become the default mask, and the operators are
                    ' re-created right after so that their outputs are limited to that area.
                    pAnalysisEnv.Mask = pSmallWatersheds
                    pAnalysisEnv.SetAsNewDefaultEnvironment()


                    'mask off the problem area "holes", fill in the holes
                    'the cause maybe the set of parameters in the watershed delineation l-thresholds
                    pHydroOp = New RasterHydrologyOp
                    pCondOp = New RasterConditionalOp
                    pMathOp = New RasterMathOps
                    pMakerOp = New RasterMakerOp
                    pSurfaceOp = New RasterSurfaceOp
                    pNbrOp = New RasterNeighborhoodOp
                    pNbr = New RasterNeighborhood
                    pReclassOp = New RasterReclassOp

                    ' Standard curvature of the clipped DEM, with the profile and plan flags off,
                    ' feeds the flow-length weighting below.
                    pCurve = pSurfaceOp.Curvature(pResidence, False, False)

                    lLine = 115
                    'Compute mean and sd to make a new constant dem 
                    pNbr.SetCircle(2, esriGeoAnalysisUnitsEnum.esriUnitsCells)
                    lLine = 116


                    'can not only focal mean, requires focal mean with 2 cell radius focal mean
                    pHigh = pNbrOp.FocalStatistics(pCurve, esriGeoAnalysisStatisticsEnum. _
                                esriGeoAnalysisStatsMean, pNbr, True)

                    lLine = 117

                    ' Reads band statistics of the smoothed curvature; the Con calls below clamp
                    ' values lying beyond two standard deviations from the mean to those bounds,
                    ' e.g. mean 0.1 and deviation 0.5 give bounds -0.9 and 1.1, so a cell at 3.0
                    ' becomes 1.1.
                    pCollection = pHigh
                    pBand = pCollection.Item(0)
                    pStats = pBand.Statistics

                    dLower = pStats.Mean - 2 * pStats.StandardDeviation
                    dUpper = pStats.Mean + 2 * pStats.StandardDeviation

                    pGeoConstant = pMakerOp.MakeConstant(dLower, False)
                    pGeoConstant2 = pMakerOp.MakeConstant(dUpper, False)
                    lLine = 120
                    pNotLink = pMathOp.LessThanEqual(pHigh, pGeoConstant)

                    lLine = 130
                    pHighCond = pMathOp.GreaterThanEqual(pHigh, pGeoConstant2)

                    lLine = 140
                    pConditional = pCondOp.Con(pNotLink, pGeoConstant, pHigh)
                    lLine = 150
                    pConditional = pCondOp.Con(pHighCond, pGeoConstant2, pConditional)


                    lLine = 160

                    ' A failure anywhere in the weighted step drops to the Catch, which re-picks
                    ' start cells with the unweighted downstream flow length and the boundary-zone
                    ' maximum.
                    Try
                        ' Splits the clamped curvature range into 100 equal-width classes; the
                        ' class grid is then the weight in the downstream flow length, so cells in
                        ' higher classes add more length per cell.
                        pSliceGrid = pReclassOp.Slice(pConditional, esriGeoAnalysisSliceEnum. _
                            esriGeoAnalysisSliceEqualInterval, 100)

                        lLine = 170
                        pFlowLen = pHydroOp.FlowLength(pCost, True, pSliceGrid)

                        lLine = 180
                        ' Reset clears the small-watershed mask before the boundary cells become
                        ' the mask again, so the zones built next are limited to boundary cells.
                        pAnalysisEnv.Reset()
                        lLine = 181
                        pAnalysisEnv.Mask = pBigZones
                        lLine = 182
                        pAnalysisEnv.SetAsNewDefaultEnvironment()

                        lLine = 183

                        pMathOp3 = New RasterMathOps
                        If Not pTmpWks Is Nothing Then
                            pAnalysisEnv = pMathOp3
                            pAnalysisEnv.OutWorkspace = pTmpWks
                        End If

                        lLine = 184
                        'add the Small Watershed back
                        pBigZones = pMathOp3.Plus(pBigZones, pSmallWatersheds)

                        lLine = 185

                        pZonalOp = New RasterZonalOp
                        pMathOp = New RasterMathOps
                        pCondOp = New RasterConditionalOp

                        ' The zonal minimum of the weighted flow length is taken per new zone; the
                        ' NotEqual and SetNull steps then keep only the boundary cells that reach
                        ' it, valued with their weighted length.
                        lLine = 190
                        If Not pTmpWks Is Nothing Then
                            pAnalysisEnv = pZonalOp
                            pAnalysisEnv.OutWorkspace = pTmpWks
                        End If

                        'Calculate the minimum value of flow length for each big watershed
                        pMin = pZonalOp.ZonalStatistics(pBigZones, pFlowLen, _
                                        esriGeoAnalysisStatisticsEnum.esriGeoAnalysisStatsMinimum, True)
                        If Not pTmpWks Is Nothing Then
                            pAnalysisEnv = pMathOp
                            pAnalysisEnv.OutWorkspace = pTmpWks
                        End If
                        'This is used to get rid of holes inside by comparing Flow Length Max to 
                        'Flow length Min,The cell value is not equal is filled with holes
                        pConditional = pMathOp.NotEqual(pFlowLen, pMin)
                        If Not pTmpWks Is Nothing Then
                            pAnalysisEnv = pCondOp
                            pAnalysisEnv.OutWorkspace = pTmpWks
                        End If
                        pResidenceBuf = pCondOp.SetNull(pConditional, pFlowLen)

                        ' The clipped flow direction grid becomes the default mask, and a fresh
                        ' distance operator is created under it for the cost-path polylines later
                        ' on.
                        pAnalysisEnv.Mask = pCost
                        pAnalysisEnv.SetAsNewDefaultEnvironment()
                        pDistOp = New RasterDistanceOp
                    Catch ex As Exception

                        lLine = 150
                        ' If the failure came after the small watersheds were added, pBigZones
                        ' already holds those summed values, and the start cells are taken from
                        ' those zones.
                        pFlowLen = pHydroOp.FlowLength(pCost, True, Nothing)
                        If Not pTmpWks Is Nothing Then
                            pAnalysisEnv = pZonalOp
                            pAnalysisEnv.OutWorkspace = pTmpWks
                        End If
                        pMax = pZonalOp.ZonalStatistics(pBigZones, pFlowLen, _
                                            esriGeoAnalysisStatisticsEnum.esriGeoAnalysisStatsMaximum, True)
                        If Not pTmpWks Is Nothing Then
                            pAnalysisEnv = pMathOp
                            pAnalysisEnv.OutWorkspace = pTmpWks
                        End If
                        pConditional = pMathOp.NotEqual(pFlowLen, pMax)
                        If Not pTmpWks Is Nothing Then
                            pAnalysisEnv = pCondOp
                            pAnalysisEnv.OutWorkspace = pTmpWks
                        End If
                        pResidenceBuf = pCondOp.SetNull(pConditional, pMax)
                    End Try
                End If


            End If

            lLine = 300

            ' Picks a feature class name starting with TempInlets that is not yet used in pWS, to
            ' hold the start-cell points.
            sOutFileName = ApConfigWork.pApProgMgr.pUtils.GetUniqueFeatureClassName(pWS, "TempInlets")

            lLine = 310

            If Not pTmpWks Is Nothing Then
                pAnalysisEnv = pConversionOp
                pAnalysisEnv.OutWorkspace = pTmpWks
            End If

            ' Without pTmpWks the grid goes to the folder from GetTempRasterWorkspace; the same
            ' folder later serves as the fallback shapefile workspace.
            If pTmpWks Is Nothing Then
                sWsPath = GetTempRasterWorkspace("")
            Else
                sWsPath = pTmpWks.PathName
            End If

            ' The base name of a temp file, which is deleted again, is used as a unique raster name.
            sRas = ESRI.PRIREFEN.ApHydro.RasterHelper.GetTempBaseName()
            ' Saves the start-cell grid under sRas so that the geoprocessor tool can read it by
            ' path.
            MakePermanentGrid(pResidenceBuf, sWsPath, sRas, True, sOutFile)

            s = ""

            Try

                ' RasterToPoint_conversion takes the input raster path and the output feature
                ' class path, in that order, and makes one point per cell that has data.
                pGpVariant = New VarArray
                pGpVariant.Add(System.IO.Path.Combine(sWsPath, sRas))
                pGpVariant.Add(pWS.PathName & "\" & sOutFileName)

                pGeoprocessor.Execute("RasterToPoint_conversion", pGpVariant, Nothing)
                pFeatureClass = pGPUtils.OpenFeatureClassFromString(pWS.PathName & "\" & sOutFileName)

            Catch ex As Exception

                ' If writing into pWS fails, the points go into a shapefile in the raster folder
                ' under a name unique there; a second failure ends the method with the exception
                ' text in sErrMsg and a Nothing result.
                Try
                    Dim pTmpWS1 As IWorkspace
                    pTmpWS1 = ApConfigWork.pApProgMgr.pUtils.OpenShapeFileWorkSpace(sWsPath, 0)
                    sOutFileName = ApConfigWork.pApProgMgr.pUtils.GetUniqueFeatureClassName(pTmpWS1, "TempInlets")
                    pGpVariant = New VarArray
                    pGpVariant.Add(System.IO.Path.Combine(sWsPath, sRas))
                    pGpVariant.Add(pTmpWS1.PathName & "\" & sOutFileName)
                    pGeoprocessor.Execute("RasterToPoint_conversion", pGpVariant, Nothing)
                    pFeatureClass = pGPUtils.OpenFeatureClassFromString(pTmpWS1.PathName & "\" & sOutFileName)

                Catch ex1 As Exception

                    sErrMsg = ex1.Message
                    If Not messages Is Nothing Then
                        messages.AddWarning("Computelfpugsmethod RasterToPoint_conversion error " & ex1.ToString)
                    End If
                    pFeatureClass = Nothing
                    Exit Function
                End Try

            End Try

            lLine = 320

            'Derived the inlets cell mass point form the culminating grid
            lLine = 330
            ' Every point feature is copied into one multipoint so that all start cells are routed
            ' in a single call; the cursor is then released at once rather than left for the
            ' Finally block.
            pCursor = pFeatureClass.Search(Nothing, False)
            lLine = 340
            pFea = pCursor.NextFeature
            lLine = 350
            pPtCollection = New Multipoint

            lLine = 360
            Do Until pFea Is Nothing
                pPtCollection.AddPoint(pFea.ShapeCopy)
                pFea = pCursor.NextFeature
            Loop
            If Not pCursor Is Nothing Then
                Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If

            'cal least-cost path from the masked landuse grid
            'to the inlets cell masspoint

            lLine = 370

            ' The unclipped flow direction grid is the mask here and serves as both cost-distance
            ' and backlink input, so each start point is traced down the full grid and one
            ' polyline per path is collected.
            pAnalysisEnv.Mask = pGeoFlowDir
            pAnalysisEnv.SetAsNewDefaultEnvironment()

            pPtsLFP = pDistOp.CostPathAsPolyline(pPtCollection, pGeoFlowDir, pGeoFlowDir)

            lLine = 380
            'select the longest least-cost path from all lfp calculated

            pFlowLine = GetLongestGeometry(pPtsLFP)

            pDataset = pFeatureClass
            ' The temporary point feature class is deleted when the dataset allows it; the
            ' start-cell grid saved earlier is not removed here.
            If pDataset.CanDelete = True Then pDataset.Delete()
            lLine = 390
        Catch ex As Exception
            ' Other failures land here with the last lLine value; one that occurs before the path
            ' is picked leaves pFlowLine as Nothing, and that is what gets returned.
            sErrMsg = "ComputeLFPUSGSMethod " & ex.Message & " line position " & lLine
            If Not messages Is Nothing Then
                messages.AddWarning("ComputeLFPUSGSMethod error:" & ex.ToString)
            End If
        Finally
            ' Puts back the geoprocessor's add-to-map and overwrite settings saved at the start;
            ' this runs on every exit, the Exit Function paths included.
            If Not pGeoprocessor Is Nothing Then
                pGeoprocessor.AddOutputsToMap = bAddToMap
                pGeoprocessor.OverwriteOutput = bOverwrite
            End If
            If Not pFCDescriptor Is Nothing Then
                Marshal.ReleaseComObject(pFCDescriptor)
                pFCDescriptor = Nothing
            End If
            If Not pCursor Is Nothing Then
                Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
        End Try
        ' Nothing when a step failed early; otherwise the geometry chosen from the cost-path
        ' polylines.
        Return pFlowLine

    End Function

End Class
