#Region "Imports"
Option Strict Off
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Display
Imports ESRI.PRIREFEN.ApFramework
Imports System.Runtime.InteropServices
Imports System.Data.OleDb
Imports System.IO
Imports System.Math
Imports System.Runtime.InteropServices.Marshal
Imports ESRI.PRIREFEN.ApFramework.AddinPrecompileHeaders
Imports System.Windows.Forms
#End Region

Partial Public Class ArcHydroOp

#Region "Longest Flow Path"

    ''' <summary>
    ''' This version of the LongestFlowPathforWatershed is using 
    ''' the iteration of the pour points.
    ''' </summary>
    Public Shared Function LongestFlowPathforWatersheds(ByVal apLayers As ApLayers, ByVal debug As Integer, ByRef trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByRef messages As IGPMessages, ByRef exMessage As String) As Integer
        ' Returns 0 when done, 20000 on cancel, and 20003 when a selection, field or related
        ' feature is missing or an error ends the run. For the last two, exMessage says which.
        Dim pCatFCur As IFeatureCursor
        Dim nfeature As Long
        Dim cselset As ISelectionSet
        Dim m As Long = 0 'features processed since the last edit session cleanup
        Dim pStepProgressor As IStepProgressor
        Dim pInPointFCur As IFeatureCursor
        Dim pInPointFC As IFeatureClass
        Dim pFeature As IFeature
        Dim pWSFeature As IFeature
        Dim pCurve As ICurve
        Dim pGPUtil As IGPUtilities2
        Dim geoDataset As IGeoDataset
        Dim catchmentExtent As IGeometry
        Dim geoFlowDir As IGeoDataset
        Dim tDataset As IDataset
        Dim pFCurCat As IFeatureCursor
        Dim pFCurdl As IFeatureCursor
        Dim pCurPoint As IFeatureCursor
        Dim pFCData As IFeatureCursor
        Dim pFCAdj As IFeatureCursor
        Dim pCLinePath As ICurve
        Dim pGeoCollection As IGeometry
        Dim pHydrOp As IHydrologyOp
        Dim rasterName As String
        Dim pRasterEnv As IRasterAnalysisEnvironment

        'Set envrionments
        Dim gp As IGeoProcessor
        Dim isOldaddtomap, isOldoverwriteoutput As Boolean
        Dim oldSnapRaster, oldExtent As String
        Dim vArray As IVariantArray

        Try
            pGPUtil = New GPUtilities
            Dim pUtils As New ApUtilsGen

            'Set Environments
            gp = New GeoProcessor
            ' The geoprocessor settings are saved here so the Finally block can restore them
            ' on every exit path.
            isOldaddtomap = gp.AddOutputsToMap
            isOldoverwriteoutput = gp.OverwriteOutput
            oldSnapRaster = gp.GetEnvironmentValue("SnapRaster")
            oldExtent = gp.GetEnvironmentValue("Extent")

            ' Outputs are written without an overwrite prompt and are not added to the map
            ' until the settings are restored.
            gp.OverwriteOutput = True
            gp.AddOutputsToMap = False

            'Input layer
            Dim flowDirGrid As ApLayer = apLayers.GetApLayerByTagName("FlowDirGrid")
            geoFlowDir = CType(CType(flowDirGrid.pLayer, IRasterLayer).Raster, IGeoDataset)
            ' Snapping to the flow direction grid keeps the intermediate rasters aligned with
            ' its cells.
            gp.SetEnvironmentValue("SnapRaster", flowDirGrid.FullDataPathFC)
            Dim pCat As ApLayer = apLayers.GetApLayerByTagName("Catchment")
            Dim pCatFC As IFeatureClass = CType(pCat.pLayer, IFeatureLayer).FeatureClass
            pCat.Fields.UpdateFieldsIndex(pCatFC)

            Dim AdjointCat As ApLayer = apLayers.GetApLayerByTagName("AdjointCatchment")
            Dim AdjointCatFC As IFeatureClass = CType(AdjointCat.pLayer, IFeatureLayer).FeatureClass
            AdjointCat.Fields.UpdateFieldsIndex(AdjointCatFC)

            Dim pDL As ApLayer = apLayers.GetApLayerByTagName("DrainageLine")
            Dim pDLFC As IFeatureClass = CType(pDL.pLayer, IFeatureLayer).FeatureClass
            pDL.Fields.UpdateFieldsIndex(pDLFC)
            Dim pWS As ApLayer = apLayers.GetApLayerByTagName("Watershed")
            Dim pWSFL As IFeatureLayer = CType(pWS.pLayer, IFeatureLayer)
            Dim pWSFC As IFeatureClass = pWSFL.FeatureClass
            pWS.Fields.UpdateFieldsIndex(pWSFC)

            Dim pWSP As ApLayer = apLayers.GetApLayerByTagName("WatershedPoint")
            Dim pWSPC As IFeatureClass = CType(pWSP.pLayer, IFeatureLayer).FeatureClass
            pWSP.Fields.UpdateFieldsIndex(pWSPC)

            'Output layer
            Dim pLFPAdjCat As ApLayer = apLayers.GetApLayerByTagName("LongestFlowPathAdjCat")
            Dim pLFPAdjCatC As IFeatureClass = CType(pLFPAdjCat.pLayer, IFeatureLayer).FeatureClass
            pLFPAdjCat.Fields.UpdateFieldsIndex(pLFPAdjCatC)
            Dim pLFP As ApLayer = apLayers.GetApLayerByTagName("LongestFlowPath")
            Dim pLFPC As IFeatureClass = CType(pLFP.pLayer, IFeatureLayer).FeatureClass
            pLFP.Fields.UpdateFieldsIndex(pLFPC)

            'input Fields
            Dim pDRAINIDAdjCat As ApField = AdjointCat.Fields.GetApFieldByTagName("DRAINID")
            Dim pHydroIDAdjCat As ApField = pCat.Fields.GetApFieldByTagName("HYDROID")
            If pDRAINIDAdjCat Is Nothing Then
                pDRAINIDAdjCat = AdjointCat.Fields.GetApFieldByTagName("GRIDID")
                pHydroIDAdjCat = pCat.Fields.GetApFieldByTagName("GRIDID")
            Else
                If AdjointCatFC.FindField(pDRAINIDAdjCat.Name) < 0 Then
                    pDRAINIDAdjCat = AdjointCat.Fields.GetApFieldByTagName("GRIDID")
                    pHydroIDAdjCat = pCat.Fields.GetApFieldByTagName("GRIDID")
                End If
            End If
            If pDRAINIDAdjCat Is Nothing Then
                exMessage = "Required field GRIDID not found in " & AdjointCatFC.AliasName & "."
                Return 20003
            End If
            If AdjointCatFC.FindField(pDRAINIDAdjCat.Name) < 0 Then
                exMessage = "Required field " & pDRAINIDAdjCat.Name & " not found in " & AdjointCatFC.AliasName & "."
                Return 20003
            End If
            If pHydroIDAdjCat Is Nothing Then
                exMessage = "Required field GRIDID not found in " & pCatFC.AliasName & "."
                Return 20003
            End If
            If pCatFC.FindField(pHydroIDAdjCat.Name) < 0 Then
                exMessage = "Required field " & pHydroIDAdjCat.Name & " not found in " & pCatFC.AliasName & "."
                Return 20003
            End If

            Dim pHydroIDAdjCat2 = AdjointCat.Fields.GetApFieldByTagName("HYDROID")
            Dim pHydroIDCat = pCat.Fields.GetApFieldByTagName("HYDROID")
            Dim pHydroIDWS = pWS.Fields.GetApFieldByTagName("HYDROID")

            'output Field
            Dim pDrainIDLFPAdjCat = pLFPAdjCat.Fields.GetApFieldByTagName("DRAINID")
            Dim pDRAINIDLFP = pLFP.Fields.GetApFieldByTagName("DRAINID")
            Dim pDRAINIDWSP As ApField = pWSP.Fields.GetApFieldByTagName("DRAINID")
            Dim pDRAINIDDL As ApField = pDL.Fields.GetApFieldByTagName("DRAINID")

            ' A non-empty return means the selection could not be read. Otherwise the cursor
            ' walks the selected watersheds and nfeature holds their count.
            If GDBHelper.GetLayerSelection(pWSFL, pCatFCur, nfeature, exMessage, cselset, False) <> "" Then
                exMessage = "Could not get the selection set for " & pWS.Name & ",Operation cancelled!"
                Return 20003
            End If

            'set the cursor for current feature
            Try
                If Not (trackcancel Is Nothing) Then
                    '---use a ProgressDialog to show you the progress bar --
                    pStepProgressor = trackcancel
                End If
            Catch ex As Exception
            End Try

            'set up the feature position totoal numbers
            If nfeature > 1 Then
                If Not (pStepProgressor Is Nothing) Then
                    pStepProgressor.MinRange = 0
                    pStepProgressor.MaxRange = nfeature
                    pStepProgressor.StepValue = 1
                    pStepProgressor.Message = "Generating longest flow path for watersheds..."
                    pStepProgressor.Position = 0
                    pStepProgressor.Show()
                End If
            End If
            ' The output workspace of this environment holds the temporary geodatabase and
            ' every intermediate raster.
            pRasterEnv = RasterHelper.SetNewDefaultEnvironment(geoFlowDir, exMessage, Nothing)
            'create temp file gdb
            Dim pFileGdb As String
            Dim pWS3 As IWorkspace 'localgeodatabase for temp files
            Dim blnGDBnew As Boolean
            pFileGdb = pRasterEnv.OutWorkspace.PathName
            pWS3 = pUtils.Try2OpenOrCreateFileGDB(pFileGdb, "AHTemp.gdb", 0, blnGDBnew, , True)

            Dim pRaster As IRasterProps
            pRaster = geoFlowDir
            Dim pArea As Double
            ' Cell area from the mean cell size; a 30 by 30 cell gives 900.
            pArea = pRaster.MeanCellSize.X * pRaster.MeanCellSize.Y

            Dim currentFeature As Long = 0
            Dim pTrackCancel As ITrackCancel = If(trackcancel, New CancelTracker)
            pWSFeature = pCatFCur.NextFeature 'watershed feature
            While Not pWSFeature Is Nothing
                '---update for cancel button---
                currentFeature = currentFeature + 1
                ' Cancel is checked once per watershed and returns 20000.
                If Not pTrackCancel.Continue Then
                    exMessage = "Operation cancelled by the user!"
                    pGPUtil.CleanupEditSession(False)
                    Return 20000
                End If

                Dim curHydroID = pWSFeature.Value(pHydroIDWS.index)
                ' The watershed HydroID is the DrainID key for every lookup and output below,
                ' so a null value stops the run.
                If IsDBNull(curHydroID) = True Then
                    exMessage = "HydroID is not assigned to the drainage feature!"
                    pGPUtil.CleanupEditSession(True)
                    Return 20003
                End If

                'remove the previously calculated result from the output longest flow path
                'Note: AssignHydroID can go wrong if there are features with same DrainID in output
                Dim pQFlt As IQueryFilter
                pQFlt = New QueryFilter
                ' The HydroID is joined into the where clause without quotes, so it must be
                ' numeric.
                pQFlt.WhereClause = pDRAINIDLFP.Name & " = " & curHydroID & ""
                Dim pFCur1 As IFeatureCursor
                Dim pFeat1 As IFeature
                ' Earlier results with this DrainID are deleted first, so a rerun does not
                ' leave two paths for one watershed.
                pFCur1 = pLFPC.Search(pQFlt, False)
                pFeat1 = pFCur1.NextFeature
                Do Until pFeat1 Is Nothing
                    pFeat1.Delete()
                    pFeat1 = pFCur1.NextFeature
                Loop
                If Not pFCur1 Is Nothing Then ReleaseComObject(pFCur1) : pFCur1 = Nothing

                'if the watershed covers a single cell, only store a feature with its DrainID
                If Round(CType(pWSFeature.ShapeCopy, IArea).Area, 0) = Round(pArea, 0) Then
                    pFeature = pLFPC.CreateFeature
                    pFeature.Value(pDRAINIDLFP.index) = curHydroID
                    pFeature.Store()
                Else
                    pQFlt = New QueryFilter
                    ' The watershed point is matched on its DrainID equal to the watershed's
                    ' HydroID. Only the first match is used.
                    pQFlt.WhereClause = pDRAINIDWSP.Name & " = " & curHydroID & ""
                    Dim pPointFeat As IFeature
                    pCurPoint = pWSPC.Search(pQFlt, False)
                    pPointFeat = pCurPoint.NextFeature
                    If pPointFeat Is Nothing Then 'the function may be interupt because of non-found point
                        exMessage = "No corresponding watershed point found for watershed!"
                        pGPUtil.CleanupEditSession(True)
                        Return 20003
                    End If
                    If Not pCurPoint Is Nothing Then ReleaseComObject(pCurPoint) : pCurPoint = Nothing

                    '(for query to subset catchment
                    Dim pCFeat As IFeature
                    Dim pSFlt As ISpatialFilter
                    pSFlt = New SpatialFilter
                    pSFlt.Geometry = pPointFeat.ShapeCopy
                    pSFlt.GeometryField = "SHAPE"
                    pSFlt.SpatialRel = ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum.esriSpatialRelWithin
                    ' Only the first catchment containing the watershed point is used.
                    pFCurCat = pCatFC.Search(pSFlt, False) 'POSSIBLE CASE: 2 CATCHMENTS share 1 inlet point, points selected will be multiple
                    pCFeat = pFCurCat.NextFeature
                    If Not pFCurCat Is Nothing Then ReleaseComObject(pFCurCat) : pFCurCat = Nothing
                    If pCFeat Is Nothing Then 'the function may be interupt because of non-found catchment
                        exMessage = "No corresponding catchment found for watershed!"
                        pGPUtil.CleanupEditSession(True)
                        Return 20003
                    End If

                    'get the corresponding catchment of current pourpoint
                    '(need clip drain line by watershed
                    Dim pTopoOp As ITopologicalOperator2
                    pTopoOp = pWSFeature.ShapeCopy
                    ' The part of the catchment inside the watershed is used both to clip the
                    ' drainage line and as the raster extent.
                    catchmentExtent = pTopoOp.Intersect(pCFeat.ShapeCopy, esriGeometryDimension.esriGeometry2Dimension)
                    catchmentExtent = ApConfig.SimplifyGeometry(catchmentExtent)

                    ' Find the DrainLine within the watershed and catchment
                    ' Intersect with CatchmentExtent(the extent of watershed)
                    pQFlt = New QueryFilter
                    ' The drainage line is matched on its DrainID equal to the catchment's
                    ' HydroID. Only the first match is used.
                    pQFlt.WhereClause = pDRAINIDDL.Name & " = " & pCFeat.Value(pHydroIDCat.index) & ""
                    Dim pDlfeat As IFeature
                    pFCurdl = pDLFC.Search(pQFlt, False)
                    pDlfeat = pFCurdl.NextFeature
                    If Not pFCurdl Is Nothing Then ReleaseComObject(pFCurdl) : pFCurdl = Nothing
                    If pDlfeat Is Nothing Then 'the function may be interupt because of non-found watershed
                        exMessage = "No corresponding drainage line found for watershed!"
                        pGPUtil.CleanupEditSession(True)
                        Return 20003
                    End If

                    'find the outlet reach of the catchment
                    'from the last cell, get the outlet point of the catchment
                    Dim pDLpoint As IPoint
                    pCurve = pDlfeat.ShapeCopy
                    ' This start point is taken before clipping and is the reference for the
                    ' orientation check below.
                    pDLpoint = pCurve.FromPoint

                    'intersect in order to simplify the geometry, and just need that the catchment S value to extract
                    '03/19/209 change from .equals to within to account for when the drainageline actually goes throu the WS.
                    pTopoOp = pDlfeat.ShapeCopy
                    pGeoCollection = pTopoOp.Intersect(catchmentExtent, esriGeometryDimension.esriGeometry1Dimension)
                    If Not pGeoCollection Is Nothing Then   '(03/17/2009 if intersect is empty then
                        ' if the watershed fully encompasses the drainage line geocollection becomes empty and should instead be the 
                        ' entirety of the selected drainage line
                        If pGeoCollection.IsEmpty Then
                            ' An empty intersection is replaced by the whole drainage line
                            ' only when the line lies within the area. Otherwise the path
                            ' stays empty.
                            If CType(pDlfeat.ShapeCopy, IRelationalOperator).Within(catchmentExtent) Then
                                pGeoCollection = pDlfeat.ShapeCopy
                            End If
                        End If
                        '03/17/2009 end edit
                        If Not pGeoCollection.IsEmpty Then
                            Dim pRed As IRelationalOperator
                            pCurve = pGeoCollection
                            'Start--check for points errors in drain line
                            pRed = pDLpoint
                            ' The clipped line is reversed whenever its start differs from the
                            ' start of the unclipped drainage line.
                            If Not pRed.Equals(pCurve.FromPoint) Then  '03/17/23009 changed from if to Elseif pCurve.ToPoint then flip
                                pCurve.ReverseOrientation()
                                pGeoCollection = pCurve
                            End If

                            'Find AdjointCatchments within the Catchment
                            'Union with the outlet
                            Dim pFeatureData As IFeature
                            pQFlt = New QueryFilter
                            ' The adjoint catchment is matched on its DRAINID (or GRIDID)
                            ' equal to the catchment's HydroID (or GRIDID). Only the first
                            ' match is used.
                            pQFlt.WhereClause = pDRAINIDAdjCat.Name & " = " & pCFeat.Value(pHydroIDAdjCat.index) & ""
                            pFCData = AdjointCatFC.Search(pQFlt, False)
                            pFeatureData = pFCData.NextFeature
                            If Not pFCData Is Nothing Then ReleaseComObject(pFCData) : pFCData = Nothing

                            If Not pFeatureData Is Nothing Then
                                Dim pFeatureAdj As IFeature
                                pQFlt = New QueryFilter
                                ' The upstream path is the adjoint-catchment longest flow path
                                ' whose DrainID equals that adjoint catchment's HydroID. When
                                ' it is missing, the whole run stops with 20003.
                                pQFlt.WhereClause = pDrainIDLFPAdjCat.Name & " = " & pFeatureData.Value(pHydroIDAdjCat2.index) & ""
                                pFCAdj = pLFPAdjCatC.Search(pQFlt, False)
                                pFeatureAdj = pFCAdj.NextFeature
                                If Not pFCAdj Is Nothing Then ReleaseComObject(pFCAdj) : pFCAdj = Nothing

                                'get the LongestFlow path from the Adjointcatchment attribute
                                If pFeatureAdj Is Nothing Then  'the function may be interupt because of non-found feature
                                    exMessage = "No corresponding adjoint flow path found for watershed!"
                                    pGPUtil.CleanupEditSession(True)
                                    Return 20003
                                End If

                                '03/17/2009 start edit.****************************************************
                                'check for points errors in drain line
                                pCurve = pGeoCollection
                                ' If the upstream adjoint path does not end where the clipped
                                ' drainage line starts, that start point is appended to it.
                                ' This way the union gives one connected line. Simplify runs
                                ' before the union.
                                pDLpoint = pCurve.FromPoint
                                Dim pRelation As IRelationalOperator
                                Dim pPointCol As IPointCollection

                                pRelation = pDLpoint
                                pCurve = pFeatureAdj.ShapeCopy
                                If Not pRelation.Equals(pCurve.ToPoint) Then
                                    pPointCol = pCurve
                                    pPointCol.AddPoint(pDLpoint)
                                    pTopoOp = pPointCol
                                Else
                                    pTopoOp = pCurve
                                End If
                                pTopoOp.Simplify()
                                '03/17/2009 end edit.*****************************************************
                                pCLinePath = pTopoOp.Union(pGeoCollection)
                            Else
                                pCLinePath = pGeoCollection  'no corresponding adjointcatchment
                            End If
                        Else
                            ' With no clipped stream path, only the traced cost path can be
                            ' stored for this watershed.
                            pCLinePath = Nothing
                        End If
                    End If

                    'Set the extent and snap raster for the Shortest Flow path analysis
                    '---- after the intersect of the geometry, we reset the extent --------'
                    'Set the output extent to the input catFeature extent
                    'for raster data, extent is the maximum rectangle------ 
                    pRasterEnv.SetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, catchmentExtent.Envelope)
                    ' Making this the default environment means the raster operators created
                    ' below pick up the new extent. They have to be created after this call.
                    pRasterEnv.SetAsNewDefaultEnvironment()

                    pHydrOp = New RasterHydrologyOp
                    Dim pZonalOpr As IZonalOp
                    pZonalOpr = New RasterZonalOp
                    Dim pConOp As IConditionalOp
                    pConOp = New RasterConditionalOp
                    Dim pMathOps As ILogicalOp
                    pMathOps = New RasterMathOps
                    Dim pDisOp As IDistanceOp
                    pDisOp = New RasterDistanceOp
                    Dim pExtractOp As IExtractionOp
                    pExtractOp = New RasterExtractionOp
                    Dim pPolygon1 As IPolygon
                    pPolygon1 = pWSFeature.Shape
                    Dim pArea1 As IArea
                    pArea1 = pWSFeature.Shape
                    Dim pConvOp As IConversionOp
                    pConvOp = New RasterConversionOp

                    'raster of watershed
                    geoDataset = ApConfigWork.pApProgMgr.pUtils.ExtractByPolygon(geoFlowDir, catchmentExtent, 6, 0)

                    'get each single catchment
                    Dim geoZone As IGeoDataset
                    Dim pConstRast As IRasterMakerOp
                    pConstRast = New RasterMakerOp
                    ' Con with only a true value sets every cell with a non-zero flow
                    ' direction to 1 and all others to NoData. This makes the whole clipped
                    ' area one zone.
                    geoZone = pConstRast.MakeConstant(1, True)
                    rasterName = pUtils.GetUniqueName("geozone", pRasterEnv.OutWorkspace.PathName)

                    Dim pVariant As New VarArray
                    pVariant.Add(geoDataset)
                    pVariant.Add(geoZone)
                    pVariant.Add(pRasterEnv.OutWorkspace.PathName & rasterName)
                    gp.Execute("Con_sa", pVariant, Nothing)
                    geoZone = pGPUtil.OpenRasterDatasetFromString(pRasterEnv.OutWorkspace.PathName & rasterName).CreateDefaultRaster

                    'shrink catchment and get the boundary-- Focal statistics does not work. what happens if the raster
                    'has less than 4 cells or less than 4 cell in any direction....
                    Dim pShrinkOp As IGeneralizeOp
                    Dim geoDatasetBound As IGeoDataset
                    pShrinkOp = New RasterGeneralizeOp
                    Dim newNo(0) As Integer
                    newNo(0) = 1
                    Dim z As Object
                    z = newNo
                    ' Shrinking zone 1 by one cell drops the outer ring of the area. The next
                    ' Con keeps only the cells that are in the zone but null after the shrink,
                    ' which is that ring.
                    geoDatasetBound = pShrinkOp.Shrink(geoZone, 1, z)

                    Dim pBitwiseOp As IBitwiseOp
                    Dim geoZoneBound As IGeoDataset
                    pBitwiseOp = New RasterMathOps
                    rasterName = pUtils.GetUniqueName("geobnd", pRasterEnv.OutWorkspace.PathName)
                    pVariant = New VarArray
                    pVariant.Add(pBitwiseOp.And(pMathOps.IsNull(geoDatasetBound), geoZone))
                    pVariant.Add(geoZone)
                    pVariant.Add(pRasterEnv.OutWorkspace.PathName & rasterName)
                    gp.Execute("Con_sa", pVariant, Nothing)
                    geoZoneBound = pGPUtil.OpenRasterDatasetFromString(pRasterEnv.OutWorkspace.PathName & rasterName).CreateDefaultRaster

                    'setNULL all the areas where the flowlength at cell = flowlength at the cell drain to
                    ' changes to use points farther from the stream in areas with really big catchments.
                    ' I need to have only one value covering the inlet points areas. Long skinny
                    ' catchments will exibit sharp angles because the higer part of the long skinny catchment
                    ' will have higer flowlengths
                    Dim geoDStreamLength As IGeoDataset
                    ' Flow length runs downstream on the clipped flow direction grid. The
                    ' zonal maximum is taken over the one-cell boundary ring only. Every cell
                    ' whose length differs from that maximum is set to NoData, so only the
                    ' farthest boundary cell stays as the inlet. For example, ring lengths
                    ' 120, 480 and 950 leave just the 950 cell.
                    geoDStreamLength = pHydrOp.FlowLength(geoDataset, True, Nothing)
                    Dim geoDStreamLength1 As IGeoDataset
                    geoDStreamLength1 = pZonalOpr.ZonalStatistics(geoZoneBound, geoDStreamLength, esriGeoAnalysisStatisticsEnum.esriGeoAnalysisStatsMaximum, True)
                    Dim geoOutput As IGeoDataset
                    geoOutput = pMathOps.NotEqual(geoDStreamLength, geoDStreamLength1)
                    rasterName = pUtils.GetUniqueName("geoinpt", pRasterEnv.OutWorkspace.PathName)
                    pVariant = New VarArray
                    pVariant.Add(geoOutput)
                    pVariant.Add(geoDStreamLength1)
                    pVariant.Add(pRasterEnv.OutWorkspace.PathName & rasterName)
                    gp.Execute("SetNull_sa", pVariant, Nothing)
                    geoOutput = pGPUtil.OpenRasterDatasetFromString(pRasterEnv.OutWorkspace.PathName & rasterName).CreateDefaultRaster()

                    'Change output type to permanent raster
                    Dim outputFileName5 As String
                    outputFileName5 = pUtils.GetUniqueFeatureClassName(CType(pWS3, IFeatureWorkspace), "InPntTemp")

                    Dim pTmpOutName As String
                    pTmpOutName = System.IO.Path.GetFileNameWithoutExtension(IO.Path.GetTempFileName())
                    ' The inlet raster is stored permanently under a temp-file base name so
                    ' the conversion tool can read it by path.
                    RasterHelper.MakePermanentGrid(geoOutput, pFileGdb, pTmpOutName, True, exMessage)

                    s = ""
                    Dim extStrCatch As String
                    extStrCatch = catchmentExtent.Envelope.XMin & " " & catchmentExtent.Envelope.YMin & " " & catchmentExtent.Envelope.XMax & " " & catchmentExtent.Envelope.YMax
                    ' The geoprocessor extent is given as "xmin ymin xmax ymax" from the
                    ' clipped area's envelope.
                    gp.SetEnvironmentValue("Extent", extStrCatch)
                    Try
                        vArray = New VarArray
                        vArray.Add(pFileGdb & pTmpOutName)
                        vArray.Add(pWS3.PathName & "\" & outputFileName5)
                        gp.Execute("RasterToPoint_conversion", vArray, Nothing)
                        pInPointFC = pGPUtil.OpenFeatureClassFromString(pWS3.PathName & "\" & outputFileName5)

                    Catch ex As Exception
                        ' If the conversion fails, no new path is stored for this watershed.
                        ' Its earlier result has already been deleted.
                        s = ex.ToString
                        pInPointFC = Nothing
                    End Try
                    'repair area to top
                    'Polygon to point to minimize extra inlets from weird surfaces at edge of catchment
                    'Polygon to top....do we need a value to split into two?
                    'v2/14/2008 instead of nearest neighbor find the single inlet point.
                    If Not pInPointFC Is Nothing Then
                        Dim pInPointFeat As IFeature
                        pInPointFCur = pInPointFC.Search(Nothing, False)
                        ' Only the first point is read. If two boundary cells tie on the
                        ' maximum flow length, the others are ignored.
                        pInPointFeat = pInPointFCur.NextFeature 'assume only one point.

                        Dim premultipointcol As IMultipoint
                        Dim pPointColnn As IPointCollection
                        premultipointcol = New MultipointClass

                        pPointColnn = premultipointcol
                        pPointColnn.AddPoint(pInPointFeat.Shape)
                        ' The flow direction grid is given as both the cost and the back-link
                        ' raster. Only the first polyline of the result is used.
                        pGeoCollection = pDisOp.CostPathAsPolyline(premultipointcol, geoDataset, geoDataset).Geometry(0)
                        Dim pCPathLine As ICurve
                        pCPathLine = pGeoCollection
                        pFeature = pLFPC.CreateFeature

                        'quick check if the CPathline is longer than the CLinePath then use the CLinePath.
                        If pCLinePath Is Nothing Then
                            pFeature.Shape = pCPathLine
                        ElseIf pCLinePath.Length > pCPathLine.Length Then
                            pFeature.Shape = pCLinePath
                        Else
                            pFeature.Shape = pCPathLine
                        End If

                        pFeature.Value(pDRAINIDLFP.index) = curHydroID
                        pFeature.Store()
                        If Not pInPointFCur Is Nothing Then ReleaseComObject(pInPointFCur) : pInPointFCur = Nothing
                        ' The temporary point class is deleted once its point has been used.
                        tDataset = pInPointFC
                        If tDataset.CanDelete Then
                            tDataset.Delete()
                        End If
                        If Not pInPointFC Is Nothing Then ReleaseComObject(pInPointFC) : pInPointFC = Nothing
                    End If
                End If
                m = m + 1
                'call clean up the geodatabse every 5000 feature
                If m = 5000 Then
                    pGPUtil.CleanupEditSession(False)
                    pGPUtil.SetupEditSession(pLFPC)
                    m = 0
                End If
                pWSFeature = pCatFCur.NextFeature
                ' The progress step comes after the next feature is fetched and covers the
                ' watershed just finished.
                If nfeature > 1 Then
                    If Not (pStepProgressor Is Nothing) Then
                        pStepProgressor.Step()
                        pStepProgressor.Message = "Computing longest flow path for watersheds " & currentFeature
                    End If
                End If

            End While
            ' The final edit session is closed before the HydroID tool runs on the whole
            ' output class.
            pGPUtil.CleanupEditSession(False)
            Try
                vArray = New VarArray
                vArray.Add(pLFP.FullDataPathFC)
                vArray.Add("OVERWRITE_NO")
                gp.Execute("AssignHydroID_archydro", vArray, trackcancel)
            Catch ex As Exception
                exMessage = "Error when trying to assign the HydroID."
            End Try

        Catch ex As Exception
            exMessage = ex.ToString
            If Not pGPUtil Is Nothing Then
                pGPUtil.CleanupEditSession(True)
            End If
            Return 20003
        Finally
            ' The saved geoprocessor settings are restored on success, cancel, early return
            ' and error alike.
            If Not gp Is Nothing Then
                gp.OverwriteOutput = isOldoverwriteoutput
                gp.AddOutputsToMap = isOldaddtomap
                gp.SetEnvironmentValue("Extent", oldExtent)
                gp.SetEnvironmentValue("SnapRaster", oldSnapRaster)
            End If
            If Not pFCurdl Is Nothing Then ReleaseComObject(pFCurdl) : pFCurdl = Nothing
            If Not pFCurCat Is Nothing Then ReleaseComObject(pFCurCat) : pFCurCat = Nothing
            If Not pCatFCur Is Nothing Then ReleaseComObject(pCatFCur) : pCatFCur = Nothing
            If Not pCurPoint Is Nothing Then ReleaseComObject(pCurPoint) : pCurPoint = Nothing
            If Not pInPointFCur Is Nothing Then ReleaseComObject(pInPointFCur) : pInPointFCur = Nothing
            If Not pFCAdj Is Nothing Then ReleaseComObject(pFCAdj) : pFCAdj = Nothing
            If Not pFCData Is Nothing Then ReleaseComObject(pFCData) : pFCData = Nothing

            If Not pStepProgressor Is Nothing Then pStepProgressor.Hide()
            If Not pRasterEnv Is Nothing Then
                pRasterEnv.Reset()
            End If
            ' The temporary point class is deleted here too, in case the loop left before
            ' deleting it.
            If Not pInPointFC Is Nothing Then
                tDataset = pInPointFC
                If tDataset.CanDelete Then
                    tDataset.Delete()
                End If
            End If
        End Try
        Return 0
    End Function


#End Region

End Class
