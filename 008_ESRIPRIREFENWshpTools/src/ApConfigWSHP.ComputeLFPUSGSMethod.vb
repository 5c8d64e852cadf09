' Traces a longest flow path through one or more watershed zones and returns it as a geometry.
' Raster algebra builds a layer of candidate start cells. First these are the cells whose flow
' length equals the zone maximum. With a positive threshold, they are refined using a
' curvature-weighted flow length inside the sub-basin that drains to chosen high-accumulation
' cells. The candidates are written to a temporary grid, converted to integer and then to
' polygons. The polygon centroids become one multipoint that is traced down the flow-direction
' grid as cost paths, and the longest path is picked. Several steps depend on which analysis
' environment is the default, so the order of mask changes and operator re-creation matters.
Imports ESRI.PRIREFEN.ApFramework
Imports System.IO
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Data.Odbc
Imports System.Runtime.InteropServices
Imports System.Data.Sql
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.GeoAnalyst
Imports atcUtility
Imports libStreamstatsDB
Imports ESRI.PRIREFEN.ApUniqueIDMgr

Partial Public Class ApConfigWSHP
  Inherits ApConfig

#Region "Create Points and Watershed Boundary"

  ''' <summary>
  ''' Returns Nothing when the boundary zonal step or both polygon conversions fail, or when any
  ''' other exception is caught; sErrMsg then carries the reason. The inputs are assumed to be
  ''' rasters that share the watershed grid's cell geometry, and the watershed raster must also
  ''' expose IRasterProps.
  ''' </summary>
  Public Shared Function ComputeLFPUSGSMethod(pGeoBigWatersheds As IGeoDataset _
                                   , pGeoRawDEM As IGeoDataset _
                                   , pGeoFlowDir As IGeoDataset _
                                   , pGeoFlowAcc As IGeoDataset _
                                   , lSmallThreshold As Integer _
                                   , pWS As IWorkspace _
                                   , Optional bHasBigNode As Boolean = False _
                                   , Optional ByRef sErrMsg As String = "" _
                                   , Optional pTmpWks As IWorkspace = Nothing _
                                   , Optional ByRef messages As IGPMessages = Nothing _
                                   , Optional ByRef bUseFullExtent As Boolean = False) As IGeometry
    Dim longestGeometry As IGeometry
    ' Progress marker, reported in sErrMsg when the outer Catch fires, so a failure message shows
    ' roughly which step was reached.
    Dim lCheckPT As Integer
    Dim pFeatCursor As IFeatureCursor
    Dim pFeatDescriptor As IFeatureClassDescriptor
    Dim gp As IGeoProcessor
    Dim sAddOutToMap, sOverWriteOut As Boolean
    Dim pVariantArray As IVariantArray
    Dim sTempInlets, sTempGrdWks As String
    Dim rasFileNameExtracted As String
    Dim rasFileName As String
    Dim outFC As IFeatureClass
    Dim outFeature As IFeature

    Try
      lCheckPT = 0
      Dim m_pApGPUtilities As IGPUtilities2 = New GPUtilitiesClass
      Dim sErrorCollect As String
      Dim pDataset As IDataset
      Dim oCellSize As Object
      Dim pGeoT2 As IGeoDataset
      Dim pGeoCon, pGeoSetNull As IGeoDataset
      Dim pGeoBigSlices As IGeoDataset
      Dim pGeoFlowLength, pGeoZonalStatistic, pGeoZonalStatisticDEM As IGeoDataset
      Dim pConProcess As IConditionalOp
      Dim pTemp As ILogicalOp
      Dim pGeoTemp As IGeoDataset
      Dim pHydroOp As IHydrologyOp
      Dim pZonalOp As IZonalOp
      Dim pRasConversionOP As IConversionOp
      Dim pNoDataConversionOP As IConversionOp
      Dim pDistanceOP As IDistanceOp
      Dim pRasMakerOP As IRasterMakerOp
      Dim pSurfaceOP As ISurfaceOp
      Dim pRasNeighborhood As IRasterNeighborhood
      Dim pReclassOp As IReclassOp

      ' The geoprocessor's own AddOutputsToMap and OverwriteOutput settings are saved here and
      ' restored in Finally. Overwrite is turned on so the Int_sa and RasterToPolygon outputs can
      ' replace existing datasets.
      gp = New GeoProcessor
      sAddOutToMap = gp.AddOutputsToMap
      sOverWriteOut = gp.OverwriteOutput
      gp.AddOutputsToMap = False
      gp.OverwriteOutput = True

      Dim pRasAnalysisEnv As IRasterAnalysisEnvironment

      ' Reset extents and other environment settings
      Dim pExtent As IEnvelope

      If bUseFullExtent Then
        pExtent = pGeoBigWatersheds.Extent
        oCellSize = CType(pGeoBigWatersheds, IRasterProps).MeanCellSize().X
        pExtent.Expand(CDbl(oCellSize), CDbl(oCellSize), False)
        pRasAnalysisEnv = ApConfigWork.pApProgMgr.pUtils.SetAnalysisEnvironment(pGeoBigWatersheds, pExtent)

      Else
        pRasAnalysisEnv = ApConfigWork.pApProgMgr.pUtils.SetAnalysisEnvironment(pGeoBigWatersheds, Nothing)
      End If

      '' Expand extents by one cell size
      pExtent = pGeoBigWatersheds.Extent
      ' Whatever the branch above chose, the environment ends up with the watershed extent grown
      ' by one mean cell size. That leaves a margin of cells around the edge for the 3x3 focal
      ' pass below.
      oCellSize = CType(pGeoBigWatersheds, IRasterProps).MeanCellSize().X
      pExtent.Expand(CDbl(oCellSize), CDbl(oCellSize), False)
      pRasAnalysisEnv = ApConfigWork.pApProgMgr.pUtils.SetAnalysisEnvironment(pGeoBigWatersheds, pExtent)

      pConProcess = New RasterConditionalOp
      pRasMakerOP = New RasterMakerOp
      pTemp = New RasterMathOps

      ' Fill null cells of the watershed raster
      Dim pIGeoTemp As IGeoDataset = pTemp.IsNull(pGeoBigWatersheds)
      ' Con turns every NoData cell of the watershed raster into -9999 and keeps the other cells.
      ' The focal statistic then reads real values across the whole neighbourhood instead of gaps.
      Dim pConstant0 As IGeoDataset = pRasMakerOP.MakeConstant(-9999, True)
      Dim pGeoFilledWshd As IGeoDataset = pConProcess.Con(pIGeoTemp, pConstant0, pGeoBigWatersheds)

      '' Correct flow directions
      Dim ipSurCorOP As INeighborhoodOp = New RasterNeighborhoodOp
      pRasNeighborhood = New RasterNeighborhood
      pRasNeighborhood.SetRectangle(3, 3, esriGeoAnalysisUnitsEnum.esriUnitsMap)
      Dim pGeoCorFD As IGeoDataset = ipSurCorOP.FocalStatistics(pGeoFilledWshd, CType(10, esriGeoAnalysisStatisticsEnum), pRasNeighborhood, False)
      ' Back to the plain watershed extent. From here on the watershed raster also serves as mask,
      ' so later outputs are limited to its cells.
      pRasAnalysisEnv = ApConfigWork.pApProgMgr.pUtils.SetAnalysisEnvironment(pGeoBigWatersheds, Nothing)

      '' mask processing environment
      pRasAnalysisEnv.Mask = pGeoBigWatersheds
      ' Operators pick up the default environment when they are constructed. That is why each
      ' operator is created again right after this call.
      pRasAnalysisEnv.SetAsNewDefaultEnvironment()

      pHydroOp = New RasterHydrologyOp
      pZonalOp = New RasterZonalOp
      pConProcess = New RasterConditionalOp
      pTemp = New RasterMathOps
      pRasConversionOP = New RasterConversionOp
      pDistanceOP = New RasterDistanceOp
      pRasMakerOP = New RasterMakerOp
      pSurfaceOP = New RasterSurfaceOp
      pReclassOp = New RasterReclassOp
      pNoDataConversionOP = New RasterConversionOp

      lCheckPT = 100000
      ' pGeoT2 holds 1 where the focal result exceeds 1 and NoData elsewhere, because Con is given
      ' no false raster. It is the zone raster for the zonal statistics that follow.
      Dim pGreaterThanConst0 As IGeoDataset = pRasMakerOP.MakeConstant(1, True)
      Dim pBoolGeoDS As IGeoDataset = pTemp.GreaterThan(pGeoCorFD, pGreaterThanConst0)
      pGeoT2 = pConProcess.Con(pBoolGeoDS, pBoolGeoDS)

      '' Create grid from the processing envrionment
      lCheckPT = 90
      Dim pRasMathOp As IMathOp = New RasterMathOps
      ' Casting an operator to IRasterAnalysisEnvironment sets that operator's own output
      ' workspace. pRasAnalysisEnv is reassigned many times this way, so later Mask calls act on
      ' whichever operator it last pointed to.
      If Not pTmpWks Is Nothing Then
        pRasAnalysisEnv = pRasMathOp
        pRasAnalysisEnv.OutWorkspace = pTmpWks
      End If
      ' Subtracting the watershed from itself gives 0 on watershed cells and NoData elsewhere.
      ' Adding that to the DEM, flow direction and flow accumulation clips each of them to the
      ' watershed footprint without changing their values.
      Dim pGeoOut As IGeoDataset = pRasMathOp.Minus(pGeoBigWatersheds, pGeoBigWatersheds)
      Dim pGeoTempDEM As IGeoDataset = pRasMathOp.Plus(pGeoOut, pGeoRawDEM)

      Dim pGeoTempFD As IGeoDataset = pRasMathOp.Plus(pGeoOut, pGeoFlowDir)

      Dim pGeoTempFA As IGeoDataset = pRasMathOp.Plus(pGeoOut, pGeoFlowAcc)


      lCheckPT = 30
      pRasMakerOP = New RasterMakerOp
      pConProcess = New RasterConditionalOp
      Dim pNeighborOp As INeighborhoodOp = New RasterNeighborhoodOp
      pTemp = New RasterMathOps
      pRasNeighborhood = New RasterNeighborhood

      ' Get Flow Length Grid
      ' first check if there are more than one large watershed
      Dim pSmallWshdGeoDS As IGeoDataset
      Dim pGeoFL As IGeoDataset
      Dim pZons As IGeoDataset
      Dim pGeoNEQ As IGeoDataset
      ' Both branches compute the same candidate layer: upstream flow length, its maximum per
      ' pGeoT2 zone, and then only the cells whose length equals that maximum. The first branch
      ' also routes each output to pTmpWks, and the second exits if the zonal step fails.
      If bHasBigNode Then
        ' Compute flow length for each watershed
        lCheckPT = 100
        If Not pTmpWks Is Nothing Then
          pRasAnalysisEnv = pHydroOp
          pRasAnalysisEnv.OutWorkspace = pTmpWks
        End If
        pGeoFlowLength = pHydroOp.FlowLength(pGeoTempFD, True)
        lCheckPT = 101
        If Not pTmpWks Is Nothing Then
          pRasAnalysisEnv = pZonalOp
          pRasAnalysisEnv.OutWorkspace = pTmpWks
        End If
        pGeoZonalStatistic = pZonalOp.ZonalStatistics(pGeoT2, pGeoFlowLength, esriGeoAnalysisStatisticsEnum.esriGeoAnalysisStatsMaximum, True)
        lCheckPT = 102
        If Not pTmpWks Is Nothing Then
          pRasAnalysisEnv = pTemp
          pRasAnalysisEnv.OutWorkspace = pTmpWks
        End If
        pGeoNEQ = pTemp.NotEqual(pGeoFlowLength, pGeoZonalStatistic)
        lCheckPT = 103
        If Not pTmpWks Is Nothing Then
          pRasAnalysisEnv = pConProcess
          pRasAnalysisEnv.OutWorkspace = pTmpWks
        End If
        ' SetNull removes cells where the length differs from the zone maximum. The remaining
        ' cells carry the maximum value. For example, with a zone maximum of 5400, only cells
        ' whose flow length is 5400 survive.
        pSmallWshdGeoDS = pConProcess.SetNull(pGeoNEQ, pGeoZonalStatistic)
      Else
        pGeoFL = pHydroOp.FlowLength(pGeoTempFD, True)
        Try
          pZons = pZonalOp.ZonalStatistics(pGeoT2, pGeoFL, esriGeoAnalysisStatisticsEnum.esriGeoAnalysisStatsMaximum, True)
        Catch ex As Exception
          sErrMsg = "Boundary Grid could not be created."
          ' The Finally block still runs, and the function returns Nothing with this message in
          ' sErrMsg.
          Exit Function
        End Try
        pGeoNEQ = pTemp.NotEqual(pGeoFL, pZons)
        pSmallWshdGeoDS = pConProcess.SetNull(pGeoNEQ, pZons)
      End If

      ' Added 7.10 as small basin id can be applied to the total basin
      If lSmallThreshold > 0 Then
        ' The refinement runs only when a positive stream threshold is given. With zero or less,
        ' the candidates from the flow-length maximum are used directly.
        lCheckPT = 104
        If Not pTmpWks Is Nothing Then
          pRasAnalysisEnv = pDistanceOP
          pRasAnalysisEnv.OutWorkspace = pTmpWks
        End If
        ' Each candidate cell is traced along the flow-direction grid, which serves as both cost
        ' and backlink. The result marks the cells on those paths.
        Dim pInletDistance As IGeoDataset = pDistanceOP.CostPath(pSmallWshdGeoDS, pGeoTempFD, pGeoTempFD, esriGeoAnalysisPathEnum.esriGeoAnalysisPathForEachCell)
        lCheckPT = 105
        If Not pTmpWks Is Nothing Then
          pRasAnalysisEnv = pRasMakerOP
          pRasAnalysisEnv.OutWorkspace = pTmpWks
        End If
        Dim ConstantMin As IGeoDataset = pRasMakerOP.MakeConstant(lSmallThreshold, True)

        ' Construct feasible grid
        Dim pGeoGreater As IGeoDataset
        lCheckPT = 106
        pGeoGreater = pTemp.GreaterThanEqual(pGeoTempFA, ConstantMin)

        lCheckPT = 107
        ' Keeps the threshold test only on path cells. Cells off every path become NoData.
        pGeoGreater = pConProcess.Con(pInletDistance, pGeoGreater)

        lCheckPT = 108
        pBoolGeoDS = pTemp.BooleanNot(pGeoGreater)
        lCheckPT = 109
        ' BooleanNot and SetNull together drop path cells whose accumulation is below the
        ' threshold. Con then stamps the survivors with their watershed zone value.
        pGeoGreater = pConProcess.SetNull(pBoolGeoDS, pGeoGreater)
        lCheckPT = 110
        pGeoGreater = pConProcess.Con(pGeoGreater, pGeoBigWatersheds)
        lCheckPT = 111
        Dim bErrorCon As Boolean
        bErrorCon = False
        ' The minority of flow accumulation is taken per zone among the qualifying path cells. If
        ' this fails, the message assumes the threshold exceeded the maximum accumulation, and the
        ' earlier candidates are kept unchanged.
        Try
          pGeoZonalStatisticDEM = pZonalOp.ZonalStatistics(pGeoGreater, pGeoTempFA, esriGeoAnalysisStatisticsEnum.esriGeoAnalysisStatsMinority, True)
        Catch einner As Exception
          sErrMsg = "Small stream threshold " & lSmallThreshold & " is greater than the maximum flow accumulation within the area considered. Using big watershed as small watershed."
          bErrorCon = True
        End Try
        If bErrorCon = False Then
          lCheckPT = 112
          pGeoCon = pTemp.NotEqual(pGeoZonalStatisticDEM, pGeoTempFA)
          lCheckPT = 113
          ' Cells whose accumulation equals the zone minority become pour points. Watershed
          ' delineates the area draining to them, and that area becomes the new mask.
          pGeoSetNull = pConProcess.SetNull(pGeoCon, pGeoTempFA)
          pGeoBigSlices = pHydroOp.Watershed(pGeoTempFD, pGeoSetNull)
          lCheckPT = 114
          pRasAnalysisEnv.Mask = pGeoBigSlices
          pRasAnalysisEnv.SetAsNewDefaultEnvironment()
          ' The operators are re-created so that they inherit the sub-basin mask just set as the
          ' default.
          pHydroOp = New RasterHydrologyOp
          pConProcess = New RasterConditionalOp
          pTemp = New RasterMathOps
          pRasMakerOP = New RasterMakerOp
          pSurfaceOP = New RasterSurfaceOp
          pNeighborOp = New RasterNeighborhoodOp
          pRasNeighborhood = New RasterNeighborhood
          pReclassOp = New RasterReclassOp
          '' Filter unwanted autocorrelation
          Dim pCurve As IGeoDataset = pSurfaceOP.Curvature(pGeoTempDEM, False)

          lCheckPT = 115
          Dim pGeoStandDev As IGeoDataset
          ' Curvature of the clipped DEM is smoothed with a focal median over a circle of radius 2
          ' in map units.
          pRasNeighborhood.SetCircle(2, esriGeoAnalysisUnitsEnum.esriUnitsMap)

          lCheckPT = 116
          pGeoStandDev = pNeighborOp.FocalStatistics(pCurve, esriGeoAnalysisStatisticsEnum.esriGeoAnalysisStatsMedian, pRasNeighborhood, True)
          lCheckPT = 117

          Dim MyRstStat As IRasterStatistics = DirectCast(pGeoStandDev, IRasterBandCollection).Item(0).Statistics
          ' dUBound is actually the lower limit, mean - 2σ, and dLowBound is the upper limit, mean
          ' + 2σ. For example, with a mean of 0.1 and σ of 0.5 the limits are -0.9 and 1.1.
          Dim dUBound As Double = MyRstStat.Mean() - (2 * MyRstStat.StandardDeviation())
          Dim dLowBound As Double = MyRstStat.Mean() + (2 * MyRstStat.StandardDeviation())
          Dim pUbound As IGeoDataset = pRasMakerOP.MakeConstant(dUBound, False)
          Dim pLbound As IGeoDataset = pRasMakerOP.MakeConstant(dLowBound, False)
          lCheckPT = 120
          Dim pLBoundGeo As IGeoDataset = pTemp.LessThanEqual(pGeoStandDev, pUbound)
          lCheckPT = 130
          Dim pUBoundGeo As IGeoDataset = pTemp.GreaterThanEqual(pGeoStandDev, pLbound)
          lCheckPT = 140
          ' The two Con calls clamp the smoothed curvature into the band between the two limits.
          ' Values at or below the lower limit become the lower limit, and values at or above the
          ' upper limit become the upper limit.
          pGeoZonalStatistic = pConProcess.Con(pLBoundGeo, pUbound, pGeoStandDev)
          lCheckPT = 150
          pGeoZonalStatistic = pConProcess.Con(pUBoundGeo, pLbound, pGeoZonalStatistic)

          lCheckPT = 160
          Try
            ' The clamped surface is split into 100 equal-interval classes. The class numbers then
            ' serve as weights for an upstream flow length over the sub-basin.
            pGeoTemp = pReclassOp.Slice(pGeoZonalStatistic, esriGeoAnalysisSliceEnum.esriGeoAnalysisSliceEqualInterval, 100)
            lCheckPT = 170
            pGeoFlowLength = pHydroOp.FlowLength(pGeoTempFD, True, pGeoTemp)
            lCheckPT = 180
            ' Reset clears the sub-basin mask. The new mask is the original zone raster, so the
            ' addition below covers the whole watershed.
            pRasAnalysisEnv.Reset()

            lCheckPT = 181
            pRasAnalysisEnv.Mask = pGeoT2

            lCheckPT = 182
            pRasAnalysisEnv.SetAsNewDefaultEnvironment()
            lCheckPT = 183
            Dim pMathGeoAdd As IMathOp = New RasterMathOps
            If Not pTmpWks Is Nothing Then
              pRasAnalysisEnv = pMathGeoAdd
              pRasAnalysisEnv.OutWorkspace = pTmpWks
            End If
            lCheckPT = 184
            ' Adding the sub-basin raster to pGeoT2 gives cells inside the sub-basin a zone value
            ' different from the rest. The zonal statistic below is therefore taken per combined
            ' zone.
            pGeoT2 = pMathGeoAdd.Plus(pGeoT2, pGeoBigSlices)
            lCheckPT = 185
            pZonalOp = New RasterZonalOp
            pTemp = New RasterMathOps
            pConProcess = New RasterConditionalOp
            lCheckPT = 190
            If Not pTmpWks Is Nothing Then
              pRasAnalysisEnv = pZonalOp
              pRasAnalysisEnv.OutWorkspace = pTmpWks
            End If
            pZons = pZonalOp.ZonalStatistics(pGeoT2, pGeoFlowLength, esriGeoAnalysisStatisticsEnum.esriGeoAnalysisStatsMinority, True)
            If Not pTmpWks Is Nothing Then
              pRasAnalysisEnv = pTemp
              pRasAnalysisEnv.OutWorkspace = pTmpWks
            End If
            pGeoNEQ = pTemp.NotEqual(pGeoFlowLength, pZons)
            If Not pTmpWks Is Nothing Then
              pRasAnalysisEnv = pConProcess
              pRasAnalysisEnv.OutWorkspace = pTmpWks
            End If
            ' Unlike the unweighted path, the kept cells carry the weighted flow length rather
            ' than the zone statistic. Only their location matters for the polygon step.
            pSmallWshdGeoDS = pConProcess.SetNull(pGeoNEQ, pGeoFlowLength)
            ' Masking to the clipped flow direction lets later outputs cover every cell that has a
            ' flow direction.
            pRasAnalysisEnv.Mask = pGeoTempFD
            pRasAnalysisEnv.SetAsNewDefaultEnvironment()
            pDistanceOP = New RasterDistanceOp
          Catch eFI As Exception
            lCheckPT = 150
            ' Fallback when slicing or weighted flow length fails: the unweighted flow-length
            ' maximum per zone is used, as in the earlier step.
            pGeoFlowLength = pHydroOp.FlowLength(pGeoTempFD, True)
            If Not pTmpWks Is Nothing Then
              pRasAnalysisEnv = pZonalOp
              pRasAnalysisEnv.OutWorkspace = pTmpWks
            End If
            pZons = pZonalOp.ZonalStatistics(pGeoT2, pGeoFlowLength, esriGeoAnalysisStatisticsEnum.esriGeoAnalysisStatsMaximum, True)
            If Not pTmpWks Is Nothing Then
              pRasAnalysisEnv = pTemp
              pRasAnalysisEnv.OutWorkspace = pTmpWks
            End If
            pGeoNEQ = pTemp.NotEqual(pGeoFlowLength, pZons)
            If Not pTmpWks Is Nothing Then
              pRasAnalysisEnv = pConProcess
              pRasAnalysisEnv.OutWorkspace = pTmpWks
            End If
            pSmallWshdGeoDS = pConProcess.SetNull(pGeoNEQ, pZons)
          End Try
        End If
      End If

      '' Generate Points
      lCheckPT = 300

      ' The polygon output is first attempted in pWS under a name that does not clash with
      ' existing feature classes there.
      sTempInlets = ApConfigWork.pApProgMgr.pUtils.GetUniqueFeatureClassName(pWS, "TempInlets")
      lCheckPT = 310
      If Not pTmpWks Is Nothing Then
        pRasAnalysisEnv = pRasConversionOP
        pRasAnalysisEnv.OutWorkspace = pTmpWks
      End If
      If pTmpWks Is Nothing Then
        sTempGrdWks = GetTempRasterWorkspace("")
      Else
        sTempGrdWks = pTmpWks.PathName
      End If
      ' Only the base name of a temp file is used, giving a grid name not yet taken in the temp
      ' folder.
      rasFileNameExtracted = RasterHelper.GetTempBaseName()

      ' The candidate raster is written out as a named grid so the geoprocessing tools can read it
      ' from disk by path.
      Call MakePermanentGrid(pSmallWshdGeoDS, sTempGrdWks, rasFileNameExtracted, True, sErrorCollect)


      rasFileName = RasterHelper.GetTempBaseName()

      pVariantArray = New VarArray
      pVariantArray.Add(IO.Path.Combine(sTempGrdWks, rasFileNameExtracted))
      pVariantArray.Add(IO.Path.Combine(sTempGrdWks, rasFileName))
      ' Int_sa makes an integer copy of the grid, because RasterToPolygon_conversion accepts only
      ' integer rasters.
      gp.Execute("Int_sa", pVariantArray, Nothing)
      ApConfigWork.s = ""
      ' If conversion into pWS fails, it is retried into a shapefile workspace in the temporary
      ' grid folder. A second failure returns Nothing with the error message.
      Try
        pVariantArray = New VarArray
        pVariantArray.Add(IO.Path.Combine(sTempGrdWks, rasFileName))
        pVariantArray.Add(pWS.PathName & "\" & sTempInlets)
        pVariantArray.Add("NO_SIMPLIFY")
        gp.Execute("RasterToPolygon_conversion", pVariantArray, Nothing)
        outFC = m_pApGPUtilities.OpenFeatureClassFromString(pWS.PathName & "\" & sTempInlets)

      Catch er As Exception
        Try
          Dim filewk1 As IWorkspace = ApConfigWork.pApProgMgr.pUtils.OpenShapeFileWorkSpace(sTempGrdWks, 0)
          sTempInlets = ApConfigWork.pApProgMgr.pUtils.GetUniqueFeatureClassName(filewk1, "TempInlets")
          pVariantArray = New VarArray
          pVariantArray.Add(IO.Path.Combine(sTempGrdWks, rasFileName))
          pVariantArray.Add(filewk1.PathName & "\" & sTempInlets)
          pVariantArray.Add("NO_SIMPLIFY")
          gp.Execute("RasterToPolygon_conversion", pVariantArray, Nothing)
          outFC = m_pApGPUtilities.OpenFeatureClassFromString(filewk1.PathName & "\" & sTempInlets)
        Catch ex3 As Exception
          sErrMsg = ex3.Message
          If Not messages Is Nothing Then
            messages.AddWarning("Computelfpugsmethod RasterToPolygon_conversion error " & ex3.ToString)
          End If
          outFC = Nothing
          Exit Function
        End Try

      End Try
      lCheckPT = 320

      ' Create a multipart centroid from all small watersheds.
      ' This approach will enhance speed of technique
      lCheckPT = 330
      ' Each polygon's centroid is added to one multipoint. A single CostPathAsPolyline call then
      ' traces every start point together instead of once per polygon.
      pFeatCursor = outFC.Search(Nothing, False)
      lCheckPT = 340
      outFeature = pFeatCursor.NextFeature
      lCheckPT = 350
      Dim multiPt As IPointCollection = New Multipoint
      lCheckPT = 360
      Do Until outFeature Is Nothing
        ' ShapeCopy gives an independent geometry, so taking the centroid does not touch the
        ' feature's stored shape.
        Dim ShpArea As IArea = outFeature.ShapeCopy
        multiPt.AddPoint(ShpArea.Centroid)
        outFeature = pFeatCursor.NextFeature
      Loop

      ' The cursor is released as soon as the loop ends, so it no longer locks the feature class
      ' before the delete below. Finally checks it again for exits before this point.
      If Not pFeatCursor Is Nothing Then
        Marshal.ReleaseComObject(pFeatCursor)
        pFeatCursor = Nothing
      End If
      lCheckPT = 370
      ' The mask is set to the full, unclipped flow-direction grid, so the traced paths are not
      ' cut off at the zone edge.
      pRasAnalysisEnv.Mask = pGeoFlowDir
      pRasAnalysisEnv.SetAsNewDefaultEnvironment()

      ' Every centroid is routed down the flow-direction grid, which serves as both cost and
      ' backlink, giving one polyline per start point. GetLongestGeometry chooses the geometry
      ' that is returned.
      Dim pMultiPointGeoColl As IGeometryCollection = pDistanceOP.CostPathAsPolyline(multiPt, pGeoFlowDir, pGeoFlowDir)
      lCheckPT = 380
      longestGeometry = GetLongestGeometry(pMultiPointGeoColl)

      ' Delete the temporary inlet feature class
      pDataset = outFC
      ' Only the temporary polygon feature class is deleted here.
      If pDataset.CanDelete Then
        pDataset.Delete()
      End If
      lCheckPT = 390

    Catch ex As Exception
      ' The checkpoint number in the message narrows down which raster step raised the error.
      sErrMsg = "ComputeLFPUSGSMethod " & ex.Message & " line position " & lCheckPT
      If Not messages Is Nothing Then
        messages.AddWarning("ComputeLFPUSGSMethod error:" & ex.ToString)
      End If
    Finally
      ' Restores the geoprocessor settings saved at the start, whichever way the function leaves.
      If Not gp Is Nothing Then
        gp.AddOutputsToMap = sAddOutToMap
        gp.OverwriteOutput = sOverWriteOut
      End If
      If Not pFeatDescriptor Is Nothing Then
        Marshal.ReleaseComObject(pFeatDescriptor)
        pFeatDescriptor = Nothing
      End If
      If Not pFeatCursor Is Nothing Then
        Marshal.ReleaseComObject(pFeatCursor)
        pFeatCursor = Nothing
      End If
    End Try

    ' Still Nothing when an exception was caught before the longest path was assigned.
    Return longestGeometry

  End Function
#End Region
End Class
