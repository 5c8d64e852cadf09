' Shared helpers for hydrology geometry work in ArcObjects. They simplify polygons, cut exclusion
' areas out of them, find interior points and write raster min/max elevations into feature fields.
' They also delineate a pour-point watershed and merge it with an adjoint catchment, project with
' a datum-transformation table, drape lines on a DEM and smooth their Z, test exclusion zones,
' snap to the nearest line and trace a longest flow path. The class has no fields; methods share
' state only through the default raster analysis environment, which several replace with
' SetAsNewDefaultEnvironment.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.PRIREFEN.ApFramework

''' <summary>
''' Every member is Shared, so callers use the class as a function library without creating an
''' instance.
''' </summary>
Public Class GeometryHelper

    ''' <summary>
    ''' Simplifies inGeom in two stages: first on a coarsened coordinate grid, so vertices closer
    ''' than the coarse step merge, then twice more at the spatial reference's own resolution. The
    ''' xy units of inGeom's spatial reference are divided by precisionFactor and clamped at 1, then
    ''' restored afterwards, including on the error path. Example: units 1000 with factor 100 give
    ''' 10, so the grid step grows from 0.001 to 0.1 map units; units 50 give 0.5, which is raised
    ''' to 1. The simplified geometry object is returned, or inGeom itself if any step throws.
    ''' </summary>
    Public Shared Function SimplifyGeometry(ByVal inGeom As IGeometry, ByVal precisionFactor As Double) As IGeometry
        Dim srIn As ISpatialReference = Nothing
        Dim falseEasting, falseNorthing, unitsPerMeter, reso As Double
        Try
            ' A zero or negative factor would give an infinite or negative unit value, so it falls
            ' back to 100.
            If precisionFactor <= 0 Then
                precisionFactor = 100
            End If
            srIn = inGeom.SpatialReference 'set map units to meters or feet
            srIn.GetFalseOriginAndUnits(falseEasting, falseNorthing, unitsPerMeter)
            reso = unitsPerMeter / precisionFactor
            ' Units below 1 are raised to 1, so the coarse grid step never grows beyond one map
            ' unit.
            If reso < 1 Then reso = 1
            srIn.SetFalseOriginAndUnits(falseEasting, falseNorthing, reso) '  => 0.01 meter snap tolerance 

            ' Basic Topological operator. Use TopologicalOperator to test simplicity. 
            Dim topoOp As ITopologicalOperator2 = inGeom
            Dim area As IArea = topoOp 'for diagnostic only, put a break point here to watch
            topoOp.IsKnownSimple = False
            topoOp.Simplify() 'this tries to simplifies the input geometry
            ' The original units must come back after the first pass; otherwise the coarse grid
            ' would stay on the spatial reference and the later passes, and any later user of it,
            ' would work at the reduced precision.
            srIn.SetFalseOriginAndUnits(falseEasting, falseNorthing, unitsPerMeter) 'now geometry is more precise (1/100 meters) in math.
            topoOp.IsKnownSimple = False   ' force the topo operator recognize that input geometry is NOT known simple
            topoOp.Simplify()       ' this tries to simplify the input geometry 
            topoOp.IsKnownSimple = False   ' force the topo operator recognize that input geometry is NOT known simple
            topoOp.Simplify()       ' this tries to simplify the input geometry 
            Return topoOp

        Catch ex As Exception
            ' On any exception the original units are put back and the input geometry object is
            ' returned as it stands.
            If srIn IsNot Nothing AndAlso unitsPerMeter <> 0 Then srIn.SetFalseOriginAndUnits(falseEasting, falseNorthing, unitsPerMeter)
            Return inGeom
        End Try

    End Function

    ''' <summary>
    ''' Finds a point inside polyFeature's shape, shrunk inward by buffDist when the negative buffer
    ''' succeeds. It tries the centroid first, then the boundary point nearest that centroid, then
    ''' the label point, which is taken without a containment test. Any failure writes the exception
    ''' text and stack trace to exMessage and returns whatever point had been reached, possibly
    ''' Nothing.
    ''' </summary>
    Public Shared Function GetCentroidWithinPoly(ByVal polyFeature As IFeature, ByVal buffDist As Double, ByRef exMessage As String) As IPoint

        Dim HasM As Boolean
        Dim pLocation As Double
        Dim pOffset As Double
        Dim pRightSide As Boolean
        Dim pPnt, centerPoint As IPoint
        Dim pArea As IArea

        Dim ptopo2 As ITopologicalOperator
        Dim pGeom As IGeometry
        Dim pRelOp As IRelationalOperator

        Try
            ptopo2 = polyFeature.ShapeCopy
            Try
                ' A negative distance shrinks the polygon, so the chosen point keeps about
                ' buffDist from the edge; if buffering throws, an unshrunk copy is used instead.
                pGeom = ptopo2.Buffer(-buffDist)
            Catch ex As Exception
                pGeom = polyFeature.ShapeCopy()
            End Try

            pArea = pGeom 'cast geometry to IArea interface
            pPnt = pArea.Centroid 'centroid point is valid
            pRelOp = pGeom
            ' The centroid of a concave or multipart shape can lie outside it, hence the
            ' containment test before accepting it.
            If pRelOp.Contains(pPnt) = False Then 'centroid point is invalid
                Dim pCurve As ICurve = pGeom 'cast geometry to ICurve interface
                centerPoint = New PointClass()
                ' Seen as an ICurve, the polygon is measured along its boundary, so this returns
                ' the boundary point closest to the outside centroid.
                pCurve.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, _
                            pPnt, HasM, centerPoint, pLocation, pOffset, pRightSide)
                pPnt = centerPoint 'valid point on side of nearest edge
                pRelOp = pGeom
                ' Contains is false for a point lying only on the boundary, so a boundary point
                ' from the step above normally ends up replaced by the label point.
                If pRelOp.Contains(pPnt) = False Then 'point is still invalid
                    pPnt = pArea.LabelPoint 'label point is valid 
                End If
            End If
        Catch ex As Exception
            exMessage = ex.ToString + "," + ex.StackTrace
        Finally
            ' The point in pPnt is not released here, so the caller receives a live object.
            If Not ptopo2 Is Nothing Then
                Marshal.ReleaseComObject(ptopo2)
                ptopo2 = Nothing
            End If
            If Not pGeom Is Nothing Then
                Marshal.ReleaseComObject(pGeom)
                pGeom = Nothing
            End If
            If Not pRelOp Is Nothing Then
                Marshal.ReleaseComObject(pRelOp)
                pRelOp = Nothing
            End If
            If Not pArea Is Nothing Then
                Marshal.ReleaseComObject(pArea)
                pArea = Nothing
            End If

        End Try


        Return pPnt

    End Function

    ''' <summary>
    ''' Returns pPolygon minus every part of it that overlaps features of pExclusionFClass. The
    ''' simplified polygon is intersected with each overlapping feature, the non-empty results are
    ''' unioned, and Difference removes that union. With no overlapping features the input comes
    ''' back untouched; if nothing with area was gathered, the simplified polygon is returned; any
    ''' exception gives Nothing.
    ''' </summary>
    Public Shared Function GetIntersectedGeometry(ByVal pPolygon As ESRI.ArcGIS.Geometry.IGeometry, ByVal pExclusionFClass As ESRI.ArcGIS.Geodatabase.IFeatureClass) As ESRI.ArcGIS.Geometry.IGeometry

        Dim pTopoOp As ESRI.ArcGIS.Geometry.ITopologicalOperator2
        Dim pOutputGeom As ESRI.ArcGIS.Geometry.IGeometry
        Dim pFeat As ESRI.ArcGIS.Geodatabase.IFeature
        Dim pIntersectedGeom As ESRI.ArcGIS.Geometry.IGeometry
        Dim pSpatialFilter As ESRI.ArcGIS.Geodatabase.ISpatialFilter
        Dim pFeatCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor

        Try
            pOutputGeom = New ESRI.ArcGIS.Geometry.Polygon
            pSpatialFilter = New ESRI.ArcGIS.Geodatabase.SpatialFilter
            pSpatialFilter.Geometry = pPolygon
            ' The filter field is the literal name SHAPE, so the exclusion class must keep its
            ' geometry in a field of that name.
            pSpatialFilter.GeometryField = "SHAPE"
            pSpatialFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
            ' The cursor is opened before the count check; the Finally block releases it on every
            ' path, including the early Exit Function.
            pFeatCursor = pExclusionFClass.Search(pSpatialFilter, False)
            If pExclusionFClass.FeatureCount(pSpatialFilter) = 0 Then   ' if no intersected feature found,return original geometry
                GetIntersectedGeometry = pPolygon
                Exit Function
            End If

            ' Intersect and Difference then run on the simplified geometry, since pTopoOp is taken
            ' from the reassigned pPolygon.
            pPolygon = SimplifyGeometry(pPolygon, 100)
            pTopoOp = pPolygon
            pFeat = pFeatCursor.NextFeature
            Do Until pFeat Is Nothing
                pIntersectedGeom = pTopoOp.Intersect(pFeat.ShapeCopy, ESRI.ArcGIS.Geometry.esriGeometryDimension.esriGeometry2Dimension)
                ' Intersections with no area, such as features that only touch the polygon edge,
                ' are skipped so they do not enter the union.
                If Not pIntersectedGeom Is Nothing Then If pIntersectedGeom.IsEmpty = False Then pOutputGeom = CType(pOutputGeom, ESRI.ArcGIS.Geometry.ITopologicalOperator2).Union(pIntersectedGeom)
                pFeat = pFeatCursor.NextFeature
            Loop

            ' An empty union means no overlap had area, so the simplified polygon is returned as
            ' is.
            If Not pOutputGeom.IsEmpty Then pOutputGeom = pTopoOp.Difference(pOutputGeom) Else pOutputGeom = pPolygon
            GetIntersectedGeometry = pOutputGeom

        Catch ex As Exception
            GetIntersectedGeometry = Nothing
            Exit Function
        Finally
            If Not pFeatCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCursor)
                pFeatCursor = Nothing
            End If
        End Try

    End Function

    ''' <summary>
    ''' Clips pRaster to pSAFeature's polygon and writes the clip's band minimum into field
    ''' iMinElvInSA and maximum into iMaxElvInSA, each multiplied by zFactor, then stores the
    ''' feature. The raw values come back through dZMinZunits and dZMaxZunits, and the clip through
    ''' pRasterClip. Example: a raw minimum of 120.5 with zFactor 0.3048 stores 36.7284 while
    ''' dZMinZunits gets 120.5. A failed or empty extraction writes and stores DBNull in both
    ''' fields; after an exception they are set to DBNull but not stored here.
    ''' </summary>
    Public Shared Sub GetMinMaxElevation(ByVal pSAFeature As IFeature, _
                                         ByVal iMinElvInSA As Integer, _
                                         ByVal iMaxElvInSA As Integer, _
                                         ByVal pSurf As ISurface, _
                                         ByVal pTinLayer As ITinLayer, _
                                         ByVal pRaster As IRaster, _
                                         Optional ByVal zFactor As Double = 1, _
                                         Optional ByRef pRasterClip As IGeoDataset = Nothing, _
                                         Optional ByRef dZMinZunits As Double = 1, _
                                         Optional ByRef dZMaxZunits As Double = 1)

        Dim vMaxZ, vMinZ As Double
        Dim pPolygonGeom As IPolygon
        Dim pGeoDataset As IGeoDataset
        Dim bTryFlag As Boolean

        Try
            pRasterClip = Nothing
            pGeoDataset = pRaster

            ' The shape is assigned to an IPolygon, so pSAFeature must be a polygon feature.
            pPolygonGeom = pSAFeature.Shape
            Dim pEnvelope As IEnvelope = pPolygonGeom.Envelope

            'Note: the extent set here is saved as the new default setting,
            'so each call overwrites the extent using this feature.

            Dim pAnalysisEnvironment As IRasterAnalysisEnvironment
            pAnalysisEnvironment = New RasterAnalysis
            ' The extent is the polygon's envelope, with pRaster given as the snap raster, so the
            ' extraction is limited to that rectangle on pRaster's cell alignment.
            pAnalysisEnvironment.SetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, pEnvelope, pRaster)
            pAnalysisEnvironment.SetAsNewDefaultEnvironment()

            bTryFlag = TryToExtractPolygon(New ESRI.ArcGIS.SpatialAnalyst.RasterExtractionOp, pGeoDataset, pPolygonGeom, pRasterClip)

            ' A True result can still come with a Nothing clip, so both conditions are checked
            ' before statistics are read.
            If bTryFlag = False Or pRasterClip Is Nothing Then
                pSAFeature.Value(iMinElvInSA) = DBNull.Value
                pSAFeature.Value(iMaxElvInSA) = DBNull.Value
                pSAFeature.Store()
            Else
                ' Statistics of the first band give the minimum and maximum cell values of the
                ' clip inside the polygon.
                Dim pRasStats As IRasterStatistics = CType(pRasterClip, IRasterBandCollection).Item(0).Statistics
                dZMaxZunits = pRasStats.Maximum
                dZMinZunits = pRasStats.Minimum
                vMaxZ = pRasStats.Maximum * zFactor
                vMinZ = pRasStats.Minimum * zFactor
                pSAFeature.Value(iMinElvInSA) = vMinZ
                pSAFeature.Value(iMaxElvInSA) = vMaxZ
                pSAFeature.Store()
            End If
        Catch ex As Exception
            pSAFeature.Value(iMinElvInSA) = DBNull.Value
            pSAFeature.Value(iMaxElvInSA) = DBNull.Value
        End Try

    End Sub

    ''' <summary>
    ''' Runs the same steps as GetMinMaxElevation, but clips with pGeom instead of the feature's
    ''' shape, so the statistics describe that area while the results still go into pSAFeature's
    ''' fields. pGeom must be a polygon because it is assigned to an IPolygon. Anything else throws,
    ''' leaving both fields DBNull and unstored.
    ''' </summary>
    Public Shared Sub GetMinMaxZExcludeArea(ByVal pGeom As IGeometry, _
                                            ByVal pSAFeature As IFeature, _
                                            ByVal iMinElvInSA As Integer, _
                                            ByVal iMaxElvInSA As Integer, _
                                            ByVal pSurf As ISurface, _
                                            ByVal pTinLayer As ITinLayer, _
                                            ByVal pRaster As IRaster, _
                                            Optional ByVal zFactor As Double = 1, _
                                            Optional ByRef pRasterClip As IGeoDataset = Nothing, _
                                            Optional ByRef dZMinZunits As Double = 1, _
                                            Optional ByRef dZMaxZunits As Double = 1)

        Dim vMaxZ, vMinZ As Double
        Dim pPolygonGeom As IPolygon
        Dim pGeoDataset As IGeoDataset
        Dim bTryFlag As Boolean


        Try
            pRasterClip = Nothing
            pGeoDataset = pRaster

            pPolygonGeom = pGeom

            Dim pEnvelope As IEnvelope = pPolygonGeom.Envelope
            Dim pAnalysisEnvironment As IRasterAnalysisEnvironment
            pAnalysisEnvironment = New RasterAnalysis
            pAnalysisEnvironment.SetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, pEnvelope, pRaster)
            ' Like the other elevation method, this replaces the process-wide default environment,
            ' so later raster operations inherit this extent until it is set again.
            pAnalysisEnvironment.SetAsNewDefaultEnvironment()

            bTryFlag = TryToExtractPolygon(New ESRI.ArcGIS.SpatialAnalyst.RasterExtractionOp, pGeoDataset, pPolygonGeom, pRasterClip)

            If bTryFlag = False Or pRasterClip Is Nothing Then
                pSAFeature.Value(iMinElvInSA) = DBNull.Value
                pSAFeature.Value(iMaxElvInSA) = DBNull.Value
                pSAFeature.Store()
            Else
                Dim pRasStats As IRasterStatistics = CType(pRasterClip, IRasterBandCollection).Item(0).Statistics
                dZMaxZunits = pRasStats.Maximum
                dZMinZunits = pRasStats.Minimum
                vMaxZ = pRasStats.Maximum * zFactor
                vMinZ = pRasStats.Minimum * zFactor
                pSAFeature.Value(iMinElvInSA) = vMinZ
                pSAFeature.Value(iMaxElvInSA) = vMaxZ
                pSAFeature.Store()
            End If
        Catch ex As Exception
            pSAFeature.Value(iMinElvInSA) = DBNull.Value
            pSAFeature.Value(iMaxElvInSA) = DBNull.Value
        End Try

    End Sub

    ''' <summary>
    ''' Clips pRasGDS to pSAPoly through ApUtilsGen.ExtractByPolygon and hands the clip back in
    ''' pRasterClip. True only means no exception was raised; pRasterClip may still be Nothing,
    ''' which is why both callers test it as well.
    ''' </summary>
    Public Shared Function TryToExtractPolygon(ByVal pExtractionOp As ESRI.ArcGIS.SpatialAnalyst.IExtractionOp, _
                                               ByVal pRasGDS As IGeoDataset, _
                                               ByVal pSAPoly As IPolygon, _
                                               ByRef pRasterClip As IGeoDataset) As Boolean
        Try
            Dim pUtil As New ApFramework.ApUtilsGen
            pRasterClip = pUtil.ExtractByPolygon(pRasGDS, pSAPoly, 6, 0)
            TryToExtractPolygon = True
        Catch ex As Exception
            TryToExtractPolygon = False
            Exit Function
        End Try

    End Function
    'If this upstream watershed is to be an inflow to another subbasin, then tempwshgeofullpath
    'contains the path of the saved adjoint catchment watershed.
    'If this SubB is a closed area, then tempwshgeofullpath is set to "".
    ''' <summary>
    ''' Do watershed delination on flow direction grid, using a converted source point.
    ''' 1. One input is Point xy in Poly.
    ''' 2. Snap Point to GridCell center.
    ''' 3. If Point is in Stream Line area, buffer Polygon and if available, use the adjacent Polygon returned FeatureCursor
    ''' 4. Do Watershed delination of flow direction grid
    ''' 5. In GP, Watershed output, Build a Polygon set: the delination polygon(RasterToPolygon output), the buffer, and the adjacent polygon.
    ''' 6. Do union with the polygon with other method to account for pour point outside the watershed
    ''' 7.Return the unioned polygon and source point
    ''' </summary>
    ''' <param name="flowDirRasterLayer">Reference to flowdir raster gird layer</param>
    ''' <param name="flowDirFullPath">Full path of flowdir grid</param>
    ''' <param name="strRasterLayer">Stream direction grid layer</param>
    ''' <param name="pPoint">Source Point.</param>
    ''' <param name="catchmentFC">Reference for catchments</param>
    ''' <param name="adjointCatchmentFC">Reference for adjoint catchments</param>
    ''' <param name="sWshIDFld">Name of watershed ID field (in Catchment FC)</param>
    ''' <param name="sAggWshIDFld">Name of the home subbasin ID field (in Catchment FC)</param>
    ''' <param name="strMsg">Return result of the operation</param>
    ''' <param name="dAreaCleanupThreshold"></param>
    ''' <param name="messages"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function WshDelineationFromPointAndAdjointCatchment(ByVal flowDirRasterLayer As IRasterLayer, _
                                                                      ByVal flowDirFullPath As String, _
                                                                      ByVal strRasterLayer As IRasterLayer, _
                                                                      ByVal pPoint As IPoint, _
                                                                      ByVal catchmentFC As IFeatureClass, _
                                                                      ByVal adjointCatchmentFC As IFeatureClass, _
                                                                      ByVal sWshIDFld As String, _
                                                                      ByVal sAggWshIDFld As String, _
                                                                      ByRef strMsg As String, _
                                                                      ByVal dAreaCleanupThreshold As Double, _
                                                                      Optional ByRef messages As IGPMessages = Nothing, _
                                                                      Optional ByVal tempDir As String = "", _
                                                                      Optional ByVal tempwshgeofullpath As String = "") As dCollection

        ' Builds a dCollection with the snapped pour point under POURPNT and the watershed polygon
        ' under POURWSH. The steps: test the stream raster at pPoint, find the catchment
        ' containing it, and run Watershed from a temporary point class. The grid is then written,
        ' converted to polygons, unioned, optionally merged with the adjoint catchment through
        ' ApHydroConfig.MergePolyShape, and optionally cleared of small parts. After an exception
        ' the text goes to messages, the log and strMsg, and the collection comes back with
        ' whatever keys were set, or Nothing if it was never created.
        Dim pWsCollection As dCollection
        Dim pWshCur As IFeatureCursor
        Dim pWshGeom As IGeometry
        Dim pPntFC As IFeatureClass
        Dim pFDataset As IDataset
        Dim sTempPntName As String
        Dim pSpatFilt As ISpatialFilter
        Dim pFeat As IFeature
        Dim pApGen As ApFramework.ApUtilsGen
        Dim pInPnt As IPoint
        Dim pWorksp As IWorkspace
        Dim tempWshGeoFile As String
        Dim strWshRast As String
        Dim pNewWshRaster As IGeoDataset
        Dim pRaster2Wsh As IFeatureClass
        Dim strRaster2Wsh As String
        Dim pPntFeat, pWshFeature As IFeature
        Dim pNewWsh As IGeometry
        Dim pTopOp As ITopologicalOperator2
        Dim vArr As IVariantArray
        Dim pGP As Geoprocessor
        Dim pSpFCursor As IFeatureCursor
        Dim pAreaCursor As IFeatureCursor
        Dim pSpFeat As IFeature
        Dim pOrigGeo As IGeometry
        Dim pGeo As IGeometry
        Dim pNewGeo As IGeometry
        Dim bPrevAddOutputsToMap As Boolean
        Dim pGPUtilities As IGPUtilities
        ' ldt marks the start of each timed step and is reset after each debug message; ldt0 keeps
        ' the start of the whole call for the total time.
        Dim ldt As Long = DateTime.Now.Ticks
        Dim ldt0 As Long = DateTime.Now.Ticks
        Dim pWsPoly As IPolygon
        Dim strMsgTemp As String
        Dim pWsDataSet As IWorkspace
        Dim pRasEnv As IRasterAnalysisEnvironment

        Try
            pApGen = ApConfigWork.pApProgMgr.pUtils

            'Determine if Pnt is In Stream Line area
            Dim lIn As Integer = 0
            Dim pArrayOfRasterIdentObj As IArray
            ' lIn becomes 1 only when Identify returns a result whose map tip is something other
            ' than the text NoData, that is, when the point lies on a stream cell; a Nothing
            ' result leaves it 0.
            pArrayOfRasterIdentObj = CType(strRasterLayer, IIdentify).Identify(pPoint)
            If pArrayOfRasterIdentObj Is Nothing = False Then
                Dim pRasterIdent As IRasterIdentifyObj = pArrayOfRasterIdentObj.Element(0) 'cast IArray to IRasterIdentifyObj
                If pRasterIdent.MapTip <> "NoData" Then
                    lIn = 1
                End If
            End If

            'Determine the catchment polygon containing the point
            Dim pSpatFiltr As ISpatialFilter = New SpatialFilter
            pSpatFiltr.Geometry = pPoint
            pSpatFiltr.GeometryField = catchmentFC.ShapeFieldName
            ' Within picks a catchment whose polygon contains the point. Only the first match is
            ' read, and pFeat stays Nothing when no catchment contains the point, which later
            ' skips both the extent change and the adjoint merge.
            pSpatFiltr.SpatialRel = esriSpatialRelEnum.esriSpatialRelWithin

            pWshCur = catchmentFC.Search(pSpatFiltr, False)
            pFeat = pWshCur.NextFeature
            If Not pWshCur Is Nothing Then
                Marshal.ReleaseComObject(pWshCur)
                pWshCur = Nothing
            End If
            If Not pSpatFiltr Is Nothing Then
                Marshal.ReleaseComObject(pSpatFiltr)
                pSpatFiltr = Nothing
            End If

            If messages IsNot Nothing Then
                ' Bit 1 of ApConfigBasic.ProgDebugLevel switches on these timing messages, and
                ' only when a messages object was passed.
                If ((ApConfigBasic.ProgDebugLevel And 1) = 1) Then
                    strMsgTemp = "In Local Delineation, Done finding catchment polygon. ddt=" & ApConfigBasic.GetDSMsg(ldt, -1, 10000000, "0.00", "s")
                    messages.AddMessage(strMsgTemp)
                    ldt = DateTime.Now.Ticks
                End If
            End If

            Dim pFDGeo As IGeoDataset = flowDirRasterLayer.Raster

            If tempDir <> "" Then
                pWsDataSet = pApGen.OpenRasterWorkspace(tempDir)
            End If
            pRasEnv = RasterHelper.SetNewDefaultEnvironment(pFDGeo, strMsg, pWsDataSet)
            ' tempDir is read back from the environment's output workspace, so the temporary grids
            ' and AHTemp.gdb go wherever that workspace points, whether or not a tempDir was
            ' passed in.
            tempDir = pRasEnv.OutWorkspace.PathName
            ' A trailing backslash is added when missing, so file names can be appended directly
            ' to tempDir later.
            tempDir = IIf(Right(tempDir, 1) = "\", tempDir, tempDir & "\")

            If Not pFeat Is Nothing Then
                pOrigGeo = pFeat.ShapeCopy
                ' Restricting the extent to the catchment's envelope keeps Watershed to that
                ' rectangle instead of the whole flow direction grid.
                pRasEnv.SetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, pOrigGeo.Envelope, pFDGeo)
                pRasEnv.SetAsNewDefaultEnvironment()
            End If

            'Create TempGDB workspace for the  Local Delineation operation
            Dim bHasGDB As Boolean
            pWorksp = pApGen.Try2OpenOrCreateFileGDB(tempDir, "AHTemp.gdb", 0, bHasGDB, Nothing, True)

            ' GetTempFileName creates an empty temporary file; only its base name is kept, as a
            ' unique name for the point class.
            sTempPntName = System.IO.Path.GetFileNameWithoutExtension(System.IO.Path.GetTempFileName())
            pPntFC = ApConfigWork.pApProgMgr.pUtils.CreateWorkspaceFeatureClass2(pWorksp, sTempPntName, Nothing, _
                                                    Nothing, Nothing, esriGeometryType.esriGeometryPoint, _
                                                    esriFeatureType.esriFTSimple, "SHAPE", "", "OBJECTID", pPoint.SpatialReference, _
                                                    False, False, 0, "")
            ' The point is moved to the centre of its flow direction cell before it is stored, so
            ' POURPNT reports the snapped location rather than the input point.
            pInPnt = pApGen.SnapToCellCenter(pPoint, pFDGeo)
            sTempPntName = pWorksp.PathName & "\" & sTempPntName
            pPntFeat = pPntFC.CreateFeature
            pPntFeat.Shape = pInPnt
            pPntFeat.Store()

            pWsCollection = New dCollection
            pWshGeom = pPntFeat.ShapeCopy
            pWsCollection.SetValue(pWshGeom, "POURPNT")

            ' Watershed Delineation
            ' Create new temporary output raster
            strWshRast = System.IO.Path.GetFileNameWithoutExtension(System.IO.Path.GetTempFileName())
            strWshRast = tempDir & strWshRast
            ' Watershed takes the point class itself as the pour point source, so the single
            ' feature stored above defines the output zone.
            pNewWshRaster = CType(New ESRI.ArcGIS.SpatialAnalyst.RasterHydrologyOp, ESRI.ArcGIS.SpatialAnalyst.IHydrologyOp).Watershed(pFDGeo, pPntFC)
            ' With no tempwshgeofullpath, the grid is saved as WshGeo in the environment's output
            ' workspace and deleted after conversion. Otherwise it is saved to the given path and
            ' kept for the caller.
            If tempwshgeofullpath = "" Then
                RasterHelper.MakePermanentGrid(pNewWshRaster, pRasEnv.OutWorkspace.PathName, "WshGeo", True, tempWshGeoFile)
                strWshRast = pRasEnv.OutWorkspace.PathName & "\WshGeo"
            Else
                RasterHelper.MakePermanentGrid(pNewWshRaster, System.IO.Path.GetDirectoryName(tempwshgeofullpath), System.IO.Path.GetFileName(tempwshgeofullpath), True, tempWshGeoFile)
                strWshRast = tempwshgeofullpath
            End If

            ' DoEvents, Collect and WaitForPendingFinalizers let finalizers of unreferenced .NET
            ' wrappers run before the geoprocessor opens the grid just written.
            System.Windows.Forms.Application.DoEvents()
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()

            strRaster2Wsh = System.IO.Path.GetFileNameWithoutExtension(System.IO.Path.GetTempFileName())
            'Raster To Polygon conversion
            pGP = New Geoprocessor()
            ' AddOutputsToMap is saved and turned off for the conversion and the delete, then put
            ' back, so these temporary outputs are not added to a map.
            bPrevAddOutputsToMap = pGP.AddOutputsToMap
            pGP.AddOutputsToMap = False
            vArr = New VarArray
            vArr.Add(strWshRast)
            vArr.Add(pWorksp.PathName & "\" & strRaster2Wsh)
            ' NO_SIMPLIFY keeps polygon edges on cell boundaries, and VALUE carries the watershed
            ' cell value into the polygons.
            vArr.Add("NO_SIMPLIFY")
            vArr.Add("VALUE")
            pGP.Execute("RasterToPolygon_conversion", vArr, Nothing)

            'clean up temporary raster
            If tempwshgeofullpath = "" Then
                Try
                    vArr = New VarArray
                    vArr.Add(strWshRast)
                    pGP.Execute("Delete_management", vArr, Nothing)
                Catch ex As Exception
                    ' Ok to ignore error from Delete process.
                End Try
            End If
            pGP.AddOutputsToMap = bPrevAddOutputsToMap
            pGPUtilities = New GPUtilities()
            pRaster2Wsh = pGPUtilities.OpenFeatureClassFromString(pWorksp.PathName & "\" & strRaster2Wsh)

            If messages IsNot Nothing Then
                If ((ApConfigBasic.ProgDebugLevel And 1) = 1) Then
                    strMsgTemp = "In Local Delineation, Done. Raster2VectorPolygon ddt=" & ApConfigBasic.GetDSMsg(ldt, -1, 10000000, "0.00", "s")
                    messages.AddMessage(strMsgTemp)
                    ldt = DateTime.Now.Ticks
                End If
            End If
            ' bAreaExceedThreshold decides whether small parts are removed at the end. Example:
            ' with several polygons and threshold 1000, a pour-point polygon of 800 turns cleanup
            ' off and one of 5000 keeps it on. A single polygon always turns it off. Several
            ' polygons with threshold 0 leave it on, but polygonCleanUpWithThreshold then removes
            ' nothing, since no absolute area is below 0.
            Dim bAreaExceedThreshold As Boolean = True
            If pRaster2Wsh.FeatureCount(Nothing) > 1 Then
                If dAreaCleanupThreshold > 0 Then ' Use area of polygon containing the pour point
                    'Check the area of the polygon containing the pourpoint.
                    pSpatFilt = New SpatialFilter
                    pSpatFilt.GeometryField = pRaster2Wsh.ShapeFieldName
                    pSpatFilt.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                    pSpatFilt.Geometry = pInPnt
                    pAreaCursor = pRaster2Wsh.Search(pSpatFilt, False)
                    ' Only the first polygon touching the snapped point is measured, and Math.Abs
                    ' compares its size regardless of the sign of the area.
                    If Math.Abs(CType(pAreaCursor.NextFeature.ShapeCopy, IArea).Area) < dAreaCleanupThreshold Then
                        bAreaExceedThreshold = False
                    End If
                    If Not pAreaCursor Is Nothing Then
                        Marshal.ReleaseComObject(pAreaCursor)
                        pAreaCursor = Nothing
                    End If
                    If Not pSpatFilt Is Nothing Then
                        Marshal.ReleaseComObject(pSpatFilt)
                        pSpatFilt = Nothing
                    End If
                End If
            Else
                bAreaExceedThreshold = False
            End If
            'Merge polygons
            pSpFCursor = pRaster2Wsh.Search(Nothing, False)
            pSpFeat = pSpFCursor.NextFeature
            Dim idx As Integer = 1

            ' Each converted polygon is folded into a running union: polygons A, B and C give A,
            ' then A union B, then A union B union C. pSpFeat.Shape receives the running union but
            ' is never stored, so pWshFeature, the last feature, ends up holding the whole union
            ' in memory.
            Do Until pSpFeat Is Nothing
                Dim icurrwsh As ITopologicalOperator2 = pSpFeat.Shape
                Dim pTempPoly As IGeometry
                pTempPoly = pSpFeat.ShapeCopy
                If idx = 1 Then
                    pNewGeo = pTempPoly
                    pGeo = pNewGeo
                Else
                    ' Union the polygons
                    pNewGeo = CType(pGeo, ITopologicalOperator).Union(pTempPoly)
                    pGeo = pNewGeo
                End If
                idx = idx + 1
                pSpFeat.Shape = pNewGeo
                pWshFeature = pSpFeat 'save ptr to last feature processed
                pSpFeat = pSpFCursor.NextFeature
            Loop
            If Not pSpFCursor Is Nothing Then
                Marshal.ReleaseComObject(pSpFCursor)
                pSpFCursor = Nothing
            End If


            ' The adjoint merge needs both a containing catchment and a pour point on a stream
            ' cell; in every other case pNewWsh stays Nothing and the plain union is used below.
            If pFeat IsNot Nothing Then
                'only if lIn = 1 do we add the adjoint catchment to the 
                'local watershed polygon
                If lIn = 1 Then
                    Dim pRObj As IRelationalOperator = pWshFeature.ShapeCopy
                    pNewWsh = ApHydroConfig.MergePolyShape(catchmentFC, adjointCatchmentFC, pWshFeature, pPntFeat, sWshIDFld, sAggWshIDFld, strMsg)
                    pWsPoly = pNewWsh
                    ' When the merge changed the shape, the merged polygon is simplified on a grid
                    ' 250 times coarser, with the step capped at one map unit, and the units are
                    ' then restored. Example: units 1000 give 4, so the step goes from 0.001 to
                    ' 0.25 map units.
                    If Not pRObj.Equals(pNewWsh) Then
                        Dim srIn As ISpatialReference = pNewWsh.SpatialReference 'set map units to meters or feet
                        Dim falseEasting, falseNorthing, unitsPerMeter, reso As Double
                        srIn.GetFalseOriginAndUnits(falseEasting, falseNorthing, unitsPerMeter)
                        reso = unitsPerMeter / 250
                        If reso < 1 Then reso = 1
                        srIn.SetFalseOriginAndUnits(falseEasting, falseNorthing, reso)

                        pTopOp = pNewWsh
                        Dim area As IArea = pTopOp 'for diagnostic only, put a break point here to watch
                        pTopOp.IsKnownSimple = False
                        pTopOp.Simplify() 'this tries to simplifies the input geometry
                        srIn.SetFalseOriginAndUnits(falseEasting, falseNorthing, unitsPerMeter)

                    Else
                        pTopOp = pNewWsh
                    End If
                End If
            End If
            If messages IsNot Nothing Then
                If ((ApConfigBasic.ProgDebugLevel And 1) = 1) Then
                    strMsgTemp = "Done. Add Adjoint to local. ddt=" & ApConfigBasic.GetDSMsg(ldt, -1, 10000000, "0.00", "s")
                    messages.AddMessage(strMsgTemp)
                    ldt = DateTime.Now.Ticks
                End If
            End If

            ' Fallback when no merge result exists: the union held in the last converted feature's
            ' shape becomes the watershed.
            If pNewWsh Is Nothing Then
                pNewWsh = pWshFeature.Shape
                pTopOp = CType(pNewWsh, ITopologicalOperator2)
            End If
            ' pWsPoly is taken from pTopOp, so it is the simplified merge on the merged path and
            ' the raw union on the fallback path.
            pWsPoly = pTopOp
            If bAreaExceedThreshold Then
                pWsPoly = polygonCleanUpWithThreshold(pWsPoly, dAreaCleanupThreshold)
            End If

            pWsCollection.SetValue(pWsPoly, "POURWSH")

            If messages IsNot Nothing Then
                If ((ApConfigBasic.ProgDebugLevel And 1) = 1) Then
                    strMsgTemp = "In Local Delineation, Done with all local delineation operation. ddt=" & ApConfigBasic.GetDSMsg(ldt, -1, 10000000, "0.00", "s") & " dt=" & ApConfigBasic.GetDSMsg(ldt0, -1, 10000000, "0.00", "s")
                    messages.AddMessage(strMsgTemp)
                    ldt = DateTime.Now.Ticks
                End If
            End If

        Catch ex As Exception
            If messages IsNot Nothing Then messages.AddWarning("WshDelineationFromPointAndAdjointCatchment:" & ex.ToString)
            ApConfig.Write2Log("WshDelineationFromPointAndAdjointCatchment:" & ex.ToString, False, -1, True, "", Nothing)
            strMsg = ex.ToString
        Finally
            ' Reset returns the raster environment to its defaults before release, dropping the
            ' extent set for this run.
            If Not pRasEnv Is Nothing Then
                pRasEnv.Reset()
                Marshal.ReleaseComObject(pRasEnv)
                pRasEnv = Nothing
            End If
            If Not pSpFCursor Is Nothing Then
                Marshal.ReleaseComObject(pSpFCursor)
                pSpFCursor = Nothing
            End If
            If Not pWshCur Is Nothing Then
                Marshal.ReleaseComObject(pWshCur)
                pWshCur = Nothing
            End If
            If Not pAreaCursor Is Nothing Then
                Marshal.ReleaseComObject(pAreaCursor)
                pAreaCursor = Nothing
            End If
            If Not pSpFeat Is Nothing Then
                Marshal.ReleaseComObject(pSpFeat)
                pSpFeat = Nothing
            End If
            If Not pWsDataSet Is Nothing Then
                Marshal.ReleaseComObject(pWsDataSet)
                pWsDataSet = Nothing
            End If
            ' The polygon and point classes in AHTemp.gdb are deleted here when deletable; a grid
            ' written to tempwshgeofullpath is not touched.
            If Not pRaster2Wsh Is Nothing Then
                pFDataset = pRaster2Wsh
                If pFDataset.CanDelete Then pFDataset.Delete()
            End If
            If Not pPntFC Is Nothing Then
                pFDataset = pPntFC
                If pFDataset.CanDelete Then pFDataset.Delete()
            End If
            pApGen.Try2RemoveTempFiles("", "")
            pApGen.Try2RemoveTempFeatureClasses(Nothing, "", "")
        End Try

        Return pWsCollection

    End Function

    ' Use geoprocessing tools to get watershed from point, adjoint catchmentfc and raster flow direction layer
    Public Shared Function WshDelineationFromPointAndAdjointCatchmentWithGP(ByVal flowDirRasterLayer As IRasterLayer, _
                                                                      ByVal flowDirFullPath As String, _
                                                                      ByVal strRasterLayer As IRasterLayer, _
                                                                      ByVal pPoint As IPoint, _
                                                                      ByVal catchmentFC As IFeatureClass, _
                                                                      ByVal adjointCatchmentFC As IFeatureClass, _
                                                                      ByVal sWshIDFld As String, _
                                                                      ByVal sAggWshIDFld As String, _
                                                                      ByRef strMsg As String, _
                                                                      ByVal dAreaCleanupThreshold As Double, _
                                                                      Optional ByRef messages As IGPMessages = Nothing) As dCollection

        ' Geoprocessing version of the delineation above, returning the same keys. ExtractByPoints
        ' turns the point into a raster on the flow direction grid, Watershed_sa delineates from
        ' it, and RasterToPolygon plus Dissolve on Grid_Code give the local watershed. When the
        ' point is on a stream cell of a catchment with matching adjoint features,
        ' MakeFeatureLayer, Merge and Dissolve add them. POURPNT comes from RasterToPoint of the
        ' pour point raster. An invalid source point returns Nothing with diagnostics in strMsg;
        ' other errors are logged and leave the collection partly filled.
        Dim pWsCollection As dCollection
        Dim pWshCur As IFeatureCursor
        Dim pPntCursor As IFeatureCursor
        Dim pPntFeat As IFeature
        Dim pRaster2Pnt As IFeatureClass
        Dim pRaster2Wsh As IFeatureClass
        Dim pWshPoly As IPolygon
        Dim pPntGeom As IGeometry
        Dim pApGen As ApFramework.ApUtilsGen
        Dim bHasGDB As Boolean
        Dim pFeatCursor As IFeatureCursor
        Dim pAreaCursor As IFeatureCursor
        Dim pWsCurExtent As String
        Dim geoProc As Geoprocessor
        Dim bPrevAddOutputsToMap As Boolean
        Dim bPrevOverwriteOutput As Boolean
        Dim strPrevEnvExtent As String
        Dim strPrevEnvSnapRaster As String

        Try
            pApGen = New ApFramework.ApUtilsGen

            Dim pGPU As IGPUtilities2 = New GPUtilities()
            geoProc = New Geoprocessor
            ' AddOutputsToMap, OverwriteOutput, Extent and SnapRaster are remembered here and put
            ' back in Finally, so the caller's geoprocessor settings survive the call.
            bPrevAddOutputsToMap = geoProc.AddOutputsToMap
            bPrevOverwriteOutput = geoProc.OverwriteOutput
            geoProc.OverwriteOutput = True
            geoProc.AddOutputsToMap = False
            strPrevEnvExtent = geoProc.GetEnvironmentValue("Extent")
            strPrevEnvSnapRaster = geoProc.GetEnvironmentValue("SnapRaster")

            'Determine if Pnt is In Stream Line area
            Dim lIn As Integer = 0
            Dim pArrayOfRasterIdentObj As IArray
            Dim pRasterIdentObj As IRasterIdentifyObj
            pArrayOfRasterIdentObj = CType(strRasterLayer, IIdentify).Identify(pPoint)
            If pArrayOfRasterIdentObj Is Nothing = False Then
                pRasterIdentObj = pArrayOfRasterIdentObj.Element(0) 'cast IArray to IRasterIdentifyObj
                If pRasterIdentObj.MapTip <> "NoData" Then
                    lIn = 1
                End If
            End If

            'Determine the catchment polygon containing the point
            Dim pSpatFiltr As ISpatialFilter = New SpatialFilter
            pSpatFiltr.Geometry = pPoint
            pSpatFiltr.GeometryField = catchmentFC.ShapeFieldName
            pSpatFiltr.SpatialRel = esriSpatialRelEnum.esriSpatialRelWithin

            pWshCur = catchmentFC.Search(pSpatFiltr, False)
            Dim pSpFeat As IFeature = pWshCur.NextFeature
            If Not pWshCur Is Nothing Then
                Marshal.ReleaseComObject(pWshCur)
                pWshCur = Nothing
            End If
            If Not pSpatFiltr Is Nothing Then
                Marshal.ReleaseComObject(pSpatFiltr)
                pSpatFiltr = Nothing
            End If

            If pSpFeat IsNot Nothing Then
                ' The Extent value is the catchment envelope as XMin YMin XMax YMax, for example
                ' "1000 2000 1500 2600", which limits the tools to that rectangle.
                pWsCurExtent = pSpFeat.Extent.XMin & " " & pSpFeat.Extent.YMin & " " & pSpFeat.Extent.XMax & " " & pSpFeat.Extent.YMax
                geoProc.SetEnvironmentValue("Extent", pWsCurExtent)
            End If

            ' SnapRaster aligns every output grid to the flow direction cells, so the extracted
            ' pour point and the watershed share its cell layout.
            geoProc.SetEnvironmentValue("SnapRaster", flowDirFullPath)

            Dim tempDir As String = RasterHelper.GetTempRasterWorkspace("")
            Dim strPntRast As String = System.IO.Path.GetFileNameWithoutExtension(System.IO.Path.GetTempFileName())

            strPntRast = tempDir & strPntRast

            Try
                Dim varArr As New VarArray
                varArr.Add(flowDirFullPath)
                ' The point is passed as an "X Y" string; INSIDE keeps the flow direction value at
                ' that location, so the pour point raster has data only at that cell.
                varArr.Add(pPoint.X & " " & pPoint.Y)
                varArr.Add(strPntRast)
                varArr.Add("INSIDE")
                geoProc.Execute("ExtractByPoints_sa", varArr, Nothing)
            Catch ex As Exception
                ' A throw here is reported as an invalid source point. strMsg gathers the
                ' exception, flow direction path, coordinates, output name and extent, and Nothing
                ' is returned before any collection exists.
                strMsg = "Source point is not valid: " & ex.ToString
                If flowDirRasterLayer IsNot Nothing Then strMsg &= vbCrLf & "flowDirFullPath: " & flowDirFullPath
                If pPoint IsNot Nothing Then
                    strMsg &= vbCrLf & "pPoint: X: " & pPoint.X & " Y: " & pPoint.Y
                Else
                    strMsg &= vbCrLf & "pPoint is nothing"
                End If
                strMsg &= vbCrLf & strPntRast
                If pWsCurExtent <> "" Then strMsg &= vbCrLf & pWsCurExtent
                Return Nothing
            End Try
            Dim strWshRast As String = System.IO.Path.GetFileNameWithoutExtension(System.IO.Path.GetTempFileName())

            strWshRast = tempDir & strWshRast
            Dim varArr2 As New VarArray
            varArr2.Add(flowDirFullPath)
            varArr2.Add(strPntRast)
            varArr2.Add(strWshRast)
            varArr2.Add("VALUE")
            geoProc.Execute("Watershed_sa", varArr2, Nothing)
            Dim objWorkspace As IWorkspace
            objWorkspace = pApGen.Try2OpenOrCreateFileGDB(tempDir, "AHTemp.gdb", 0, bHasGDB, Nothing, True)
            Dim strWshPol As String = System.IO.Path.GetFileNameWithoutExtension(System.IO.Path.GetTempFileName())
            strWshPol = objWorkspace.PathName & "\" & strWshPol
            Dim varArr3 As New VarArray
            varArr3.Add(strWshRast)
            varArr3.Add(strWshPol)
            varArr3.Add("NO_SIMPLIFY")
            varArr3.Add("VALUE")
            geoProc.Execute("RasterToPolygon_conversion", varArr3, Nothing)
            ' The polygon class is opened so it can be counted, searched for the pour-point area
            ' and deleted in Finally.
            pRaster2Wsh = pGPU.OpenFeatureClassFromString(strWshPol)

            ' Raster To Point conversion
            Dim strPntPol As String = System.IO.Path.GetFileNameWithoutExtension(System.IO.Path.GetTempFileName())
            strPntPol = objWorkspace.PathName & "\" & strPntPol
            Dim varArr4 As New VarArray
            varArr4.Add(strPntRast)
            varArr4.Add(strPntPol)
            varArr4.Add("VALUE")

            geoProc.Execute("RasterToPoint_conversion", varArr4, Nothing)
            pRaster2Pnt = pGPU.OpenFeatureClassFromString(strPntPol)

            pWsCollection = New dCollection

            Dim pWSpFilt As ISpatialFilter
            Dim bAreaExceedThreshold As Boolean = False
            ' Unlike the other delineation method, cleanup starts off here. It is switched on only
            ' when there are several polygons, the threshold is positive, and the polygon touching
            ' the unsnapped input point has an area of at least the threshold. Example: threshold
            ' 1000 with a 5000 polygon switches it on; a single polygon or threshold 0 leaves it
            ' off.
            If pRaster2Wsh.FeatureCount(Nothing) > 1 AndAlso dAreaCleanupThreshold > 0 Then
                'Read the area of the polygon containing the pourpoint.
                pWSpFilt = New SpatialFilter
                pWSpFilt.GeometryField = pRaster2Wsh.ShapeFieldName
                pWSpFilt.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                pWSpFilt.Geometry = pPoint
                pAreaCursor = pRaster2Wsh.Search(pWSpFilt, False)
                Dim pAreaRS0 As IArea = pAreaCursor.NextFeature.ShapeCopy
                If Math.Abs(pAreaRS0.Area) >= dAreaCleanupThreshold Then bAreaExceedThreshold = True
                If Not pAreaCursor Is Nothing Then
                    Marshal.ReleaseComObject(pAreaCursor)
                    pAreaCursor = Nothing
                End If
                If Not pWSpFilt Is Nothing Then
                    Marshal.ReleaseComObject(pWSpFilt)
                    pWSpFilt = Nothing
                End If
            End If

            Dim dissoWsh2 As String = System.IO.Path.GetFileNameWithoutExtension(System.IO.Path.GetTempFileName())
            dissoWsh2 = objWorkspace.PathName & "\" & dissoWsh2
            Dim varArr7 As New VarArray
            varArr7.Add(strWshPol)
            varArr7.Add(dissoWsh2)
            ' Dissolving on Grid_Code turns all polygons with the same watershed value into one
            ' feature.
            varArr7.Add("Grid_Code")
            geoProc.Execute("Dissolve_management", varArr7, Nothing)

            ' reset raster environments
            If pSpFeat IsNot Nothing Then
                ' Extent and SnapRaster go back to the saved values before the merge tools run, so
                ' MakeFeatureLayer, Merge and Dissolve are not limited to the catchment rectangle;
                ' Finally restores them again on every path.
                geoProc.SetEnvironmentValue("Extent", strPrevEnvExtent)
            End If
            geoProc.SetEnvironmentValue("SnapRaster", strPrevEnvSnapRaster)

            Dim strMergedSelectPoly As String = dissoWsh2
            'if lIn=1, merge the local watershed with adjoint catchment
            If pSpFeat IsNot Nothing Then
                Dim strMergedSelectPoly2 As String = System.IO.Path.GetFileNameWithoutExtension(System.IO.Path.GetTempFileName())
                strMergedSelectPoly2 = objWorkspace.PathName & "\" & strMergedSelectPoly2
                ' The catchment's ID in sWshIDFld must be numeric. Adjoint features are selected
                ' where sAggWshIDFld equals it, e.g. "AggID = 42" for ID 42. If none match,
                ' strMergedSelectPoly stays the dissolved local watershed.
                If lIn = 1 AndAlso pSpFeat IsNot Nothing AndAlso IsNumeric(pSpFeat.Value(pSpFeat.Fields.FindField(sWshIDFld))) Then
                    Dim iSelectedFeatObjID As Integer = pSpFeat.Value(pSpFeat.Fields.FindField(sWshIDFld))
                    Dim pQFilter As IQueryFilter = New QueryFilter
                    pQFilter.WhereClause = sAggWshIDFld & " = " & iSelectedFeatObjID & ""
                    If adjointCatchmentFC.FeatureCount(pQFilter) > 0 Then
                        strMergedSelectPoly = System.IO.Path.GetFileNameWithoutExtension(System.IO.Path.GetTempFileName())
                        strMergedSelectPoly = objWorkspace.PathName & "\" & strMergedSelectPoly
                        Dim varArr8 As New VarArray
                        varArr8.Add(adjointCatchmentFC)
                        varArr8.Add(strMergedSelectPoly2)
                        varArr8.Add(pQFilter.WhereClause)
                        ' MakeFeatureLayer creates a temporary layer, named with the
                        ' strMergedSelectPoly2 path string, holding only the matching adjoint
                        ' features; Merge then reads it by that name.
                        geoProc.Execute("MakeFeatureLayer_management", varArr8, Nothing)
                        varArr8 = New VarArray
                        Dim mergedPolygon1 As String = System.IO.Path.GetFileNameWithoutExtension(System.IO.Path.GetTempFileName())
                        mergedPolygon1 = objWorkspace.PathName & "\" & mergedPolygon1
                        varArr8.Add(dissoWsh2 & ";" & strMergedSelectPoly2)
                        varArr8.Add(mergedPolygon1)
                        varArr8.Add("Grid_Code")
                        ' Merge combines the local watershed and the layer into one class, and the
                        ' following Dissolve, given no field, collapses everything into a single
                        ' feature.
                        geoProc.Execute("Merge_management", varArr8, Nothing)
                        varArr8 = New VarArray
                        varArr8.Add(mergedPolygon1)
                        varArr8.Add(strMergedSelectPoly)
                        geoProc.Execute("Dissolve_management", varArr8, Nothing)
                    End If
                End If
            End If
            ' Only the first feature is read as the watershed; an empty class leaves pWshPoly
            ' Nothing, and POURWSH then holds Nothing.
            pFeatCursor = pGPU.OpenFeatureClassFromString(strMergedSelectPoly).Search(Nothing, False)
            Dim pWshFeat As IFeature = pFeatCursor.NextFeature
            If pWshFeat IsNot Nothing Then
                pWshPoly = pWshFeat.ShapeCopy
            End If
            If Not pFeatCursor Is Nothing Then
                Marshal.ReleaseComObject(pFeatCursor)
                pFeatCursor = Nothing
            End If
            If bAreaExceedThreshold AndAlso pWshPoly IsNot Nothing Then pWshPoly = polygonCleanUpWithThreshold(pWshPoly, dAreaCleanupThreshold)
            pWsCollection.SetValue(pWshPoly, "POURWSH")

            pPntCursor = pRaster2Pnt.Search(Nothing, False)
            pPntFeat = pPntCursor.NextFeature
            ' Exit Do stops after the first point, so POURPNT is the first point produced from the
            ' pour point raster.
            Do While Not pPntFeat Is Nothing
                pPntGeom = pPntFeat.ShapeCopy
                pWsCollection.SetValue(pPntGeom, "POURPNT")
                pPntFeat = pPntCursor.NextFeature
                Exit Do
            Loop

        Catch ex As Exception
            ApConfig.Write2Log("WshDelineationFromPointAndAdjointCatchment:" & ex.ToString, False, -1, True, "", Nothing)
            strMsg = ex.ToString
        Finally
            If Not geoProc Is Nothing Then
                geoProc.AddOutputsToMap = bPrevAddOutputsToMap
                geoProc.OverwriteOutput = bPrevOverwriteOutput
                geoProc.SetEnvironmentValue("Extent", strPrevEnvExtent)
                geoProc.SetEnvironmentValue("SnapRaster", strPrevEnvSnapRaster)
            End If
            If Not pPntCursor Is Nothing Then
                Marshal.ReleaseComObject(pPntCursor)
                pPntCursor = Nothing
            End If
            If Not pWshCur Is Nothing Then
                Marshal.ReleaseComObject(pWshCur)
                pWshCur = Nothing
            End If
            If Not pFeatCursor Is Nothing Then
                Marshal.ReleaseComObject(pFeatCursor)
                pFeatCursor = Nothing
            End If
            If Not pAreaCursor Is Nothing Then
                Marshal.ReleaseComObject(pAreaCursor)
                pAreaCursor = Nothing
            End If
            If Not pPntFeat Is Nothing Then
                Marshal.ReleaseComObject(pPntFeat)
                pPntFeat = Nothing
            End If

            If Not pRaster2Wsh Is Nothing Then
                Dim pDataset As IDataset = pRaster2Wsh
                If pDataset.CanDelete Then pDataset.Delete()
            End If
            If Not pRaster2Pnt Is Nothing Then
                Dim pDataset As IDataset = pRaster2Pnt
                If pDataset.CanDelete Then pDataset.Delete()
            End If
            pApGen.Try2RemoveTempFiles("", "")
            pApGen.Try2RemoveTempFeatureClasses(Nothing, "", "")
        End Try

        Return pWsCollection

    End Function

    ''' <summary>
    ''' Unions pFeature's shape with the aggregated watershed feature whose sAggWshIDFld equals the
    ''' sWshIDFld value of the pWshFC feature containing pFeaturePnt. Returns Nothing when no
    ''' feature contains the point or the ID field is missing, and a copy of pFeature's shape when
    ''' no aggregated feature matches. Errors are swallowed, and the function then returns Nothing.
    ''' </summary>
    Public Shared Function MergePolyShape(ByVal pWshFC As IFeatureClass, _
                                          ByVal pAggWshFC As IFeatureClass, _
                                          ByVal pFeature As IFeature, _
                                          ByVal pFeaturePnt As IFeature, _
                                          ByVal sWshIDFld As String, _
                                          ByVal sAggWshIDFld As String, _
                                          ByVal strMsg As String) As IGeometry
        Dim pWSpFiltr As ISpatialFilter
        Dim pWshCursor As IFeatureCursor
        Dim pWshFeat As IFeature
        Dim pAggFeatDataset As IFeatureDataset

        Try
            'Find the home subbasin shape
            pWSpFiltr = New SpatialFilter
            Dim pSrcPnt As IPoint = pFeaturePnt.Shape
            pWSpFiltr.Geometry = pFeaturePnt.Shape
            pWSpFiltr.GeometryField = pWshFC.ShapeFieldName
            pWSpFiltr.SpatialRel = esriSpatialRelEnum.esriSpatialRelWithin
            pWshCursor = pWshFC.Search(pWSpFiltr, False)
            pWshFeat = pWshCursor.NextFeature
            ' Returning here still runs the Finally block, which releases this cursor.
            If pWshFeat Is Nothing Then Return Nothing
            If Not pWshCursor Is Nothing Then
                Marshal.ReleaseComObject(pWshCursor)
                pWshCursor = Nothing
            End If

            Dim pLocalGeom As IGeometry
            Dim pAggWshShape As IGeometry
            Dim iGridID As Long

            Dim iWshIDFldIndex As Integer = pWshFC.FindField(sWshIDFld)
            If iWshIDFldIndex < 0 Then Return Nothing
            Dim pQueryFilter As IQueryFilter
            ' A non-numeric or null ID leaves iGridID at 0, so the query below selects features
            ' whose sAggWshIDFld equals 0.
            If IsNumeric(pWshFeat.Value(iWshIDFldIndex)) Then
                iGridID = pWshFeat.Value(iWshIDFldIndex)
            End If
            pQueryFilter = New QueryFilter
            Dim pWshFeature As IFeature
            pQueryFilter.WhereClause = sAggWshIDFld & " = " & iGridID
            pWshCursor = pAggWshFC.Search(pQueryFilter, False)
            pWshFeature = pWshCursor.NextFeature
            If pWshFeature IsNot Nothing Then
                pAggFeatDataset = pAggWshFC.FeatureDataset

                Dim pCurrentWshGeoDataSet As IGeoDataset
                Dim pCurrentWshSpatRef As ISpatialReference
                ' The spatial reference comes from the feature dataset when the aggregated class
                ' sits in one, otherwise from the class. Both shapes are moved onto it, so Union
                ' works on one coordinate grid.
                If pAggFeatDataset Is Nothing Then
                    pCurrentWshGeoDataSet = pAggWshFC
                Else
                    pCurrentWshGeoDataSet = pAggFeatDataset
                End If
                pCurrentWshSpatRef = pCurrentWshGeoDataSet.SpatialReference

                pLocalGeom = pFeature.ShapeCopy()
                pAggWshShape = pWshFeature.ShapeCopy()

                Dim pTopoO As ITopologicalOperator = pLocalGeom
                Try
                    ' The flag is set late-bound through CObj; if that or Simplify throws, the
                    ' error is ignored and the shape is used as it is.
                    CObj(pTopoO).IsKnownSimple_2 = False
                    pTopoO.Simplify()
                Catch
                End Try
                ' SnapToSpatialReference rounds the vertices to the resolution of the spatial
                ' reference just assigned.
                pLocalGeom.SpatialReference = pCurrentWshSpatRef
                pLocalGeom.SnapToSpatialReference()

                pTopoO = pAggWshShape
                Try
                    CObj(pTopoO).IsKnownSimple_2 = False
                    pTopoO.Simplify()
                Catch
                End Try
                pAggWshShape.SpatialReference = pCurrentWshSpatRef
                pAggWshShape.SnapToSpatialReference()

                ' pTopoO now refers to the aggregated shape, so the result is the aggregated
                ' watershed unioned with the local polygon.
                Return pTopoO.Union(pLocalGeom)
            Else
                Return pFeature.ShapeCopy()
            End If

        Catch ex As Exception

        Finally
            If Not pWshCursor Is Nothing Then
                Marshal.ReleaseComObject(pWshCursor)
                pWshCursor = Nothing
            End If
        End Try

    End Function

    ''' <summary>
    ''' Removes from a multipart polygon every part whose absolute area is below dthresholdArea. It
    ''' does so only when the number of parts with signed area below the threshold is smaller than
    ''' the part count. Deletion runs from the last index down, so removals do not shift parts still
    ''' to be visited. Example: parts of 500, 20 and 30 with threshold 50 leave only 500, while
    ''' parts of 20 and 30 both stay. The passed geometry object itself is edited and returned;
    ''' after an exception pGeom is returned.
    ''' </summary>
    Public Shared Function polygonCleanUpWithThreshold(ByVal pGeom As IGeometry, Optional ByVal dthresholdArea As Double = 0) As IGeometry

        Dim lNumDelPolys As Long = 0
        Dim newpolygon1 As IPolygon
        Try
            newpolygon1 = pGeom
            Dim iNumberGeometries As Integer
            Dim iNumGeoms As IGeometryCollection = newpolygon1

            ' A single-part polygon is returned unchanged, whatever its area.
            If iNumGeoms.GeometryCount > 1 Then
                iNumberGeometries = iNumGeoms.GeometryCount - 1
                Do While (iNumberGeometries >= 0)
                    If CType(iNumGeoms.Geometry(iNumberGeometries), IArea).Area < dthresholdArea Then
                        lNumDelPolys = lNumDelPolys + 1
                    End If
                    iNumberGeometries = iNumberGeometries - 1
                Loop
                If lNumDelPolys < iNumGeoms.GeometryCount Then
                    iNumberGeometries = iNumGeoms.GeometryCount - 1
                    Do While (iNumberGeometries >= 0)
                        If Math.Abs(CType(iNumGeoms.Geometry(iNumberGeometries), IArea).Area) < dthresholdArea Then
                            iNumGeoms.RemoveGeometries(iNumberGeometries, 1)
                        End If
                        iNumberGeometries = iNumberGeometries - 1
                    Loop
                End If
            End If
        Catch ex As Exception
            newpolygon1 = pGeom
        End Try

        Return newpolygon1

    End Function

    ''' <summary>
    ''' Clones pGeom, labels the clone with ipFromSpRef without moving its coordinates, and projects
    ''' it to ipToSpRef through projectGeo, so the input is left untouched. Errors are swallowed;
    ''' the result is then the clone, or Nothing if cloning failed.
    ''' </summary>
    Public Shared Function doProjection(ByVal pGeom As IGeometry, ByVal ipToSpRef As ISpatialReference, ByVal ipFromSpRef As ISpatialReference2) As IGeometry

        Dim projectedGeom As IGeometry

        Try
            projectedGeom = CType(pGeom, IClone).Clone
            ' Assigning a spatial reference only declares what the coordinates mean; it does not
            ' convert them.
            projectedGeom.SpatialReference = ipFromSpRef

            projectedGeom = projectGeo(projectedGeom, ipToSpRef)

        Catch ex As Exception
        End Try

        Return projectedGeom

    End Function

    ''' <summary>
    ''' Projects the X and Y of ppoint into ipToSpRef. The source spatial reference is ipFromSpRef,
    ''' else PRJ text from FromProjText, else FromProjFileName, tried as given and then appended to
    ''' ApConfig.AppPath(). If none resolves, the error is logged and Nothing is returned. Z, M and
    ''' ppoint's own spatial reference are not carried over.
    ''' </summary>
    Public Shared Function doProjection1(ByVal ppoint As IPoint, ByVal ipToSpRef As ISpatialReference, Optional ByVal ipFromSpRef As ISpatialReference2 = Nothing, Optional ByVal FromProjText As String = "", Optional ByVal FromProjFileName As String = "", Optional ByRef messages As IGPMessages = Nothing) As IPoint

        Dim pGeomSR As ISpatialReferenceFactory
        Dim exists As Boolean
        Dim outGeom As ESRI.ArcGIS.Geometry.IGeometry
        Try
            If ipFromSpRef Is Nothing Then
                pGeomSR = New SpatialReferenceEnvironment
                If FromProjText <> "" Then
                    ipFromSpRef = pGeomSR.CreateESRISpatialReferenceFromPRJ(FromProjText)
                End If
                If ipFromSpRef Is Nothing Then

                    exists = False
                    If ApConfigBasic.fileExist(FromProjFileName, 0) = False Then
                        ' A name not found as given is retried as AppPath() followed by the same
                        ' name, so relative names resolve against the application folder.
                        FromProjFileName = ApConfig.AppPath() & FromProjFileName
                        If ApConfigBasic.fileExist(FromProjFileName, 0) = True Then exists = True
                    Else
                        exists = True
                    End If
                    If exists Then ipFromSpRef = pGeomSR.CreateESRISpatialReferenceFromPRJFile(FromProjFileName)
                End If
            End If
            If ipFromSpRef Is Nothing Then
                If messages IsNot Nothing Then
                    messages.AddMessage("FromProjection is not defined.")
                End If

                ' The exception lands in the local Catch, which logs it, so callers see only a
                ' Nothing result and the message.
                Throw New ApplicationException("FromProjection is not defined.")
            End If
            Dim pNewPoint As New ESRI.ArcGIS.Geometry.Point
            pNewPoint.PutCoords(ppoint.X, ppoint.Y)

            outGeom = pNewPoint
            outGeom.SpatialReference = ipFromSpRef

            ' outGeom and pNewPoint are the same object, so the spatial reference set just above
            ' goes into projectGeo with it.
            outGeom = projectGeo(pNewPoint, ipToSpRef)
            If Not messages Is Nothing Then
                messages.AddMessage("out of projection")
            End If
        Catch ex As Exception
            ApConfig.Write2Log("doProjection:" & ex.ToString, True, -1, True, "", Nothing)
            If Not messages Is Nothing Then
                messages.AddMessage("Projection error " & ex.ToString)
            End If
        End Try

        Return outGeom

    End Function

    ''' <summary>
    ''' Projects inPT into outSpatRef in place: the point returned is inPT itself, converted. A
    ''' datum transformation from getGeoTransformation is used when one is listed, otherwise plain
    ''' Project. A Nothing input or target gives Nothing, equal spatial reference names return inPT
    ''' unprojected, and an exception returns Nothing.
    ''' </summary>
    Public Shared Function projectPT(ByVal inPT As IPoint, ByVal outSpatRef As ISpatialReference, Optional ByVal StAbbr As String = "", Optional ByRef exmessage As String = "") As IPoint
        'Projects input point into outSpatRef
        Dim outPT As IPoint
        Dim outGeometry As IGeometry2
        Dim trans As IGeoTransformation
        Dim theTransDir As esriTransformDirection
        Dim inDatum As String
        Dim outDatum As String

        Try
            If inPT Is Nothing Then Return Nothing
            If outSpatRef Is Nothing Then Return Nothing
            ' Names are compared rather than full definitions, so two references with the same
            ' name but different parameters count as equal.
            If inPT.SpatialReference.Name.ToString = outSpatRef.Name.ToString Then Return inPT
            inDatum = GeometryHelper.getDatum(inPT.SpatialReference)
            outDatum = GeometryHelper.getDatum(outSpatRef)

            outGeometry = inPT
            outGeometry.SpatialReference = inPT.SpatialReference

            theTransDir = esriTransformDirection.esriTransformForward
            trans = GeometryHelper.getGeoTransformation(inDatum, outDatum, theTransDir, StAbbr, exmessage)
            If Not trans Is Nothing Then
                ' ProjectEx applies the transformation in theTransDir, which getGeoTransformation
                ' may have switched to reverse.
                outGeometry.ProjectEx(outSpatRef, theTransDir, trans, False, 0, 0)
            Else
                outGeometry.Project(outSpatRef)
            End If

            outPT = outGeometry

        Catch ex As Exception
        End Try
        Return outPT
    End Function

    ''' <summary>
    ''' If the spatial reference of input geometry doesn't match with output spatial reference, projects the input geometry into output spatial reference
    ''' </summary>
    ''' <param name="inGeom">input geometry</param>
    ''' <param name="outSpatRef">requested output spatial reference</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function projectGeo(ByVal inGeom As IGeometry2, _
                                      ByVal outSpatRef As ISpatialReference, _
                                      Optional ByVal StAbbr As String = "", _
                                      Optional ByRef exmessage As String = "") As IGeometry 'arcengine interface
        'Projects input geometry into outSpatRef

        Dim outGeometry As IGeometry2
        ' Unlike projectPT, this projects a clone, so inGeom keeps its coordinates and spatial
        ' reference; the name shortcut, datum lookup and ProjectEx or Project choice are the same.
        ' A Nothing spatial reference on inGeom throws at the name check, and Nothing is returned.
        Dim trans As IGeoTransformation
        Dim theTransDir As esriTransformDirection
        Dim inDatum As String
        Dim outDatum As String

        Try
            If inGeom Is Nothing Then Return Nothing
            If outSpatRef Is Nothing Then Return Nothing
            If inGeom.SpatialReference.Name.ToString = outSpatRef.Name.ToString Then Return inGeom
            inDatum = getDatum(inGeom.SpatialReference)
            outDatum = getDatum(outSpatRef)

            outGeometry = CType(inGeom, IClone).Clone
            outGeometry.SpatialReference = inGeom.SpatialReference

            theTransDir = esriTransformDirection.esriTransformForward
            trans = getGeoTransformation(inDatum, outDatum, theTransDir, StAbbr, exmessage)
            If Not trans Is Nothing Then
                outGeometry.ProjectEx(outSpatRef, theTransDir, trans, False, 0, 0)
            Else
                outGeometry.Project(outSpatRef)
            End If

        Catch ex As Exception
        End Try
        Return outGeometry
    End Function

    ''' <summary>
    ''' Returns datum name for input spatial reference
    ''' </summary>
    ''' <param name="theSpatRef"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function getDatum(ByVal theSpatRef As ISpatialReference) As String
        ' Returns the datum name of a projected system's geographic system, or of a geographic
        ' system directly, such as D_North_American_1983; anything else, including Nothing, gives
        ' "Unknown". Two "Unknown" results compare equal in getGeoTransformation, which then
        ' returns no transformation.
        Dim geoSystem As IGeographicCoordinateSystem = Nothing

        Try
            If TypeOf theSpatRef Is IProjectedCoordinateSystem Then
                'coordinate system given is PCS, so get GCS for this PCS
                geoSystem = DirectCast(theSpatRef, IProjectedCoordinateSystem).GeographicCoordinateSystem
            ElseIf (TypeOf theSpatRef Is IGeographicCoordinateSystem) Then
                'coordinate system given is GCS
                geoSystem = DirectCast(theSpatRef, IGeographicCoordinateSystem)
            Else
                'invalid spatialref was given, neither PCS nor GCS
                Throw New Exception("Invalid input Spatial Reference in getDatum(SpatialReference)")
            End If
            If geoSystem Is Nothing Then Throw New Exception("Spatial Reference is nothing in getDatum(SpatialReference)")
            Return geoSystem.Datum.Name

        Catch
            Err.Clear()
            Return "Unknown"
        End Try
    End Function

    ''' <summary>
    ''' Returns set of service geotransformations for input datum names
    ''' </summary>
    ''' <param name="inDatum"></param>
    ''' <param name="outDatum"></param>
    ''' <param name="theTransDir"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function getGeoTransformation(ByVal inDatum As String, ByVal outDatum As String, ByRef theTransDir As esriTransformDirection, Optional ByVal StAbbr As String = "", Optional ByRef exmessage As String = "") As IGeoTransformation

        ' Looks up a factory code for the datum pair in a fixed table keyed first by outDatum,
        ' sets theTransDir, and builds the transformation from the code. Pairs listed from both
        ' sides share a code with opposite directions: D_North_American_1927 to
        ' D_North_American_1983 is 1241 forward, and the reverse pairing is 1241 reverse. Equal
        ' datums return Nothing quietly; unlisted pairs return Nothing with exmessage set, and
        ' callers then fall back to Project.
        Dim theFactoryCode As Long
        Dim pSpatRefEnv As ISpatialReferenceFactory

        Try
            If inDatum.Equals(outDatum) Then
                Return Nothing
            End If
            Select Case outDatum
                Case "D_North_American_1983"
                    Select Case inDatum
                        Case "D_North_American_1927"
                            theFactoryCode = 1241
                            theTransDir = esriTransformDirection.esriTransformForward
                        Case "D_Old_Hawaiian"
                            theFactoryCode = 1454
                            theTransDir = esriTransformDirection.esriTransformForward
                        Case "D_WGS_1984"
                            'if hawaii
                            If Trim(UCase(StAbbr)) = "HI" Then
                                theFactoryCode = 1252
                                theTransDir = esriTransformDirection.esriTransformReverse
                            Else
                                theFactoryCode = 1188
                                theTransDir = esriTransformDirection.esriTransformReverse
                            End If
                        Case Else
                            exmessage = "Transformation not found between " & inDatum & " and " & outDatum & "."
                            Return Nothing
                    End Select
                Case "D_North_American_1927"
                    Select Case inDatum
                        Case "D_North_American_1983"
                            theFactoryCode = 1241
                            theTransDir = esriTransformDirection.esriTransformReverse
                        Case "D_WGS_1984"
                            theFactoryCode = 1173
                            theTransDir = esriTransformDirection.esriTransformReverse
                        Case Else
                            exmessage = "Transformation not found between " & inDatum & " and " & outDatum & "."
                            Return Nothing
                    End Select
                Case "D_WGS_1984"
                    Select Case inDatum
                        Case "D_North_American_1983"
                            'if hawaii
                            If Trim(UCase(StAbbr)) = "HI" Then
                                theFactoryCode = 1252
                                theTransDir = esriTransformDirection.esriTransformForward
                            Else
                                theFactoryCode = 1188
                                theTransDir = esriTransformDirection.esriTransformForward
                            End If
                        Case "D_North_American_1927"
                            theFactoryCode = 1173
                            theTransDir = esriTransformDirection.esriTransformForward
                        Case Else
                            exmessage = "Transformation not found between " & inDatum & " and " & outDatum & "."
                            Return Nothing
                    End Select
                Case "D_Old_Hawaiian"
                    Select Case inDatum
                        Case "D_North_American_1983"
                            theFactoryCode = 1454
                            theTransDir = esriTransformDirection.esriTransformReverse
                        Case "D_WGS_1984"
                            theFactoryCode = 15824
                            theTransDir = esriTransformDirection.esriTransformReverse
                        Case Else
                            exmessage = "Transformation not found between " & inDatum & " and " & outDatum & "."
                            Return Nothing
                    End Select
                Case Else
                    exmessage = "Transformation not found between " & inDatum & " and " & outDatum & "."
                    Return Nothing
            End Select

            pSpatRefEnv = New SpatialReferenceEnvironment
            Return pSpatRefEnv.CreateGeoTransformation(theFactoryCode)

        Catch
            ' An error in the lookup or in creating the transformation yields Nothing, which
            ' callers treat like an unlisted pair.
            Err.Clear()
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Assigns Z values from a DEM raster layer to the vertices of a 2D curve.
    ''' </summary>
    ''' <param name="p2DCurve"></param>
    ''' <param name="pDEMRasterLayer"></param>
    ''' <param name="pZCurve"></param>
    ''' <param name="strMsg"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CreateZCurve4(ByVal p2DCurve As ICurve, _
                              ByVal pDEMRasterLayer As IRasterLayer, _
                              ByRef pZCurve As ICurve, _
                              Optional ByRef strMsg As String = "") As Boolean

        ' Abstract:  Project each vertex of p2DCurve onto the DEM and assign Z-values
        '            of each vertex.
        ' Parameters:
        '     pZCurve returns a ZAware polyline.

        Dim pCurveG As ICurve
        ' Builds a Z-aware polyline with one path per part of p2DCurve. It samples the DEM through
        ' Identify at each part's start, at points spaced one cell apart along every segment, and
        ' at every segment end. Z is the map tip value times the Z unit factor from
        ' GDBHelper.ReturnZUnitFactorGP. A non-numeric end value borrows the value half a cell
        ' inward when possible, otherwise it becomes 0, as do interior samples. strMsg keeps only
        ' the last such note. Returns True with pZCurve set, or False with an error message.
        Dim pX_Left, pX_Right, pY_Bottom, pY_Top As Double
        Dim pPointCol As IPointCollection
        Dim dCellSize, dLocation As Double
        Dim sMapTip As String
        Dim pTempPoint1 As IPoint
        Dim pTempPoint2 As IPoint
        Dim pTempPoint3 As IPoint
        Dim dMaxZ1 As Double
        Dim pArray As IArray
        Dim pIdentify As IIdentify
        Dim bSameCellBool As Boolean
        Dim dTempDist As Double
        Dim pSegment As ICurve
        Dim pLineColl As ISegmentCollection
        Dim pTCurve As ICurve
        Dim dCount As Double
        Dim geo As IGeometryCollection
        Dim lIDcu As Integer
        Dim pGeoCollection As IGeometryCollection
        Dim strZUnitMsg As String

        Dim dDistAway As Double
        Dim dTempCellSize As Double

        Try
            dMaxZ1 = 1
            strMsg = ""
            dDistAway = 0
            lIDcu = 0
            Dim geoDataset As IGeoDataset = pDEMRasterLayer.Raster
            ' The left and top edges of the raster extent are the origin CheckSameCell uses to
            ' number columns and rows.
            geoDataset.Extent.QueryCoords(pX_Left, pY_Bottom, pX_Right, pY_Top)

            ' Only the X cell size is read, so cells are treated as square both for the sampling
            ' step and for the cell tests.
            dCellSize = CType(geoDataset, IRasterProps).MeanCellSize.X
            dTempCellSize = dCellSize
            dMaxZ1 = GDBHelper.ReturnZUnitFactorGP(geoDataset, Nothing, strZUnitMsg)

            pTempPoint1 = New Point
            pTempPoint2 = New Point
            pTempPoint3 = New Point

            pIdentify = pDEMRasterLayer
            pGeoCollection = p2DCurve
            Dim lIDCollCount As Long = pGeoCollection.GeometryCount
            Dim pGeometry As IGeometry
            pGeometry = New Polyline
            CType(pGeometry, IZAware).ZAware = True
            geo = CType(pGeometry, IGeometryCollection)

            For lIDGeom As Long = 0 To lIDCollCount - 1
                pCurveG = CType(pGeoCollection.Geometry(CInt(lIDGeom)), ICurve)
                pPointCol = New Polyline
                CType(pPointCol, IZAware).ZAware = True

                ' Start testing at vertex
                pTempPoint1 = pCurveG.FromPoint
                pTempPoint2 = pCurveG.ToPoint

                pLineColl = pCurveG
                For dCount = 0 To pLineColl.SegmentCount - 1
                    pTCurve = pLineColl.Segment(CInt(dCount))
                    dLocation = pTCurve.Length
                    pTempPoint1 = pTCurve.FromPoint
                    pTempPoint2 = pTCurve.ToPoint

                    ' The start vertex is sampled only for the first segment; each later segment
                    ' starts at the previous segment's end, which was already added.
                    If dCount = 0 Then
                        'Check very start
                        pArray = pIdentify.Identify(pTempPoint1)
                        If pArray Is Nothing = False Then
                            'cast IArray to IRasterIdentifyObj
                            sMapTip = CType(pArray.Element(0), IRasterIdentifyObj).MapTip

                            If IsNumeric(sMapTip) Then 'Value is good
                                pTempPoint1.Z = CDbl(sMapTip) * dMaxZ1
                                pPointCol.AddPoint(pTempPoint1)
                            Else
                                ' The value at a point half a cell further along the part is used
                                ' for the start vertex; if that Identify returns nothing, no start
                                ' vertex is added.
                                pCurveG.QueryPoint(esriSegmentExtension.esriNoExtension, dCellSize / 2, False, pTempPoint3)
                                pArray = pIdentify.Identify(pTempPoint3)
                                If pArray Is Nothing = False Then
                                    'cast IArray to IRasterIdentifyObj
                                    sMapTip = CType(pArray.Element(0), IRasterIdentifyObj).MapTip
                                    If IsNumeric(sMapTip) Then
                                        pTempPoint1.Z = CDbl(sMapTip) * dMaxZ1
                                        pPointCol.AddPoint(pTempPoint1)
                                        strMsg = "Null elevation value found for the From Point (blue). Elevation from the next downstream point was used (green)."
                                    Else
                                        strMsg = "Null elevation value found for FromPoint. Elevation was set to 0 at corresponding red point."
                                        pTempPoint1.Z = 0
                                        pPointCol.AddPoint(pTempPoint1)
                                    End If
                                End If
                            End If
                        End If
                    End If

                    ' Samples start half a cell in and advance one cell at a time while still
                    ' short of the segment length. Example: a 75-unit segment with 30-unit cells
                    ' is sampled at 15 and 45. A sample in the same cell as either end vertex is
                    ' skipped, since the ends are added separately.
                    dTempDist = dTempCellSize / 2
                    ' GetSubcurve from 0 to dTempDist returns the leading piece of the segment,
                    ' and its ToPoint is the sample location.
                    pTCurve.GetSubcurve(0, dTempDist, False, pSegment)

                    Do While dTempDist < dLocation
                        bSameCellBool = CheckSameCell(pX_Left, pY_Top, pTempPoint1, pSegment.ToPoint, _
                                                     dCellSize)

                        If bSameCellBool = False Then
                            bSameCellBool = CheckSameCell(pX_Left, pY_Top, pTempPoint2, pSegment.ToPoint, _
                                                     dCellSize)
                        End If
                        If bSameCellBool = False Then
                            pTempPoint3 = New Point
                            pTempPoint3 = pSegment.ToPoint
                            pArray = pIdentify.Identify(pTempPoint3)

                            If pArray Is Nothing = False Then
                                sMapTip = CType(pArray.Element(0), IRasterIdentifyObj).MapTip
                                If IsNumeric(sMapTip) Then
                                    pTempPoint3.Z = CDbl(sMapTip) * dMaxZ1
                                    pPointCol.AddPoint(pTempPoint3)
                                Else
                                    strMsg = "Null elevation value found along the line. Elevation was set to 0 at corresponding red point."
                                    pTempPoint3.Z = 0
                                    pPointCol.AddPoint(pTempPoint3)
                                End If
                            End If
                        End If
                        dTempDist = dTempDist + dTempCellSize
                        pTCurve.GetSubcurve(0, dTempDist, False, pSegment)
                    Loop

                    pArray = pIdentify.Identify(pTempPoint2)
                    If pArray Is Nothing = False Then
                        'cast IArray to IRasterIdentifyObj
                        sMapTip = CType(pArray.Element(0), IRasterIdentifyObj).MapTip
                        If IsNumeric(sMapTip) Then
                            'Value is good
                            pTempPoint2.Z = CDbl(sMapTip) * dMaxZ1
                            pPointCol.AddPoint(pTempPoint2)
                        Else
                            ' Only the last segment's end borrows the value half a cell back from
                            ' the part's end; a non-numeric value at an inner vertex gets 0
                            ' directly.
                            If dCount = pLineColl.SegmentCount - 1 Then
                                pCurveG.QueryPoint(esriSegmentExtension.esriNoExtension, pCurveG.Length - dCellSize / 2, False, pTempPoint3)
                                pArray = pIdentify.Identify(pTempPoint3)
                                If pArray Is Nothing = False Then
                                    'cast IArray to IRasterIdentifyObj
                                    sMapTip = CType(pArray.Element(0), IRasterIdentifyObj).MapTip
                                    If IsNumeric(sMapTip) Then
                                        'Value is good
                                        pTempPoint2.Z = CDbl(sMapTip) * dMaxZ1
                                        pPointCol.AddPoint(pTempPoint2)
                                        strMsg = "Null elevation value found for the To Point (blue). Elevation from the next upstream point was used (green)."
                                    Else
                                        strMsg = "Null elevation value found for ToPoint. Elevation was set to 0 at corresponding red point."
                                        pTempPoint2.Z = 0
                                        pPointCol.AddPoint(pTempPoint2)
                                    End If
                                End If
                            Else
                                strMsg = "Null elevation value found for ToPoint. Elevation was set to 0 at corresponding red point."
                                pTempPoint2.Z = 0
                                pPointCol.AddPoint(pTempPoint2)
                            End If
                        End If
                    End If


                Next 'Check very end

                ' AddGeometryCollection appends the paths of the per-part polyline to the output,
                ' keeping input parts as separate paths.
                geo.AddGeometryCollection(CType(pPointCol, IGeometryCollection))
            Next
            pZCurve = CType(pGeometry, ICurve)
            CreateZCurve4 = True

        Catch ex As Exception
            CreateZCurve4 = False
            If lIDcu = 0 Then
                strMsg = "CreateZCurve4 error " & ex.Message
            End If
            Exit Function
        End Try
        Return CreateZCurve4
    End Function

    ''' <summary>
    ''' Tells whether two points fall in the same raster cell, numbering columns from dXMin and rows
    ''' downward from dYMax. Example: origin (1000, 5000) and cell 30 put (1045, 4990) and (1059,
    ''' 4971) both at column 1, row 0, so the result is True. Math.Abs folds points left of or above
    ''' the origin onto positive indices. An exception returns False.
    ''' </summary>
    Public Shared Function CheckSameCell(ByVal dXMin As Double, ByVal dYMax As Double, _
                             ByVal pPoint1 As IPoint, _
                             ByVal pPoint2 As IPoint, _
                             ByVal dCellSize As Double) As Boolean
        Dim lCol1, lCol2, lRow1, lRow2 As Long
        Try
            lCol1 = CLng(Math.Truncate(Math.Abs((pPoint1.X - dXMin) / dCellSize)))
            lRow1 = CLng(Math.Truncate(Math.Abs((pPoint1.Y - dYMax) / dCellSize)))
            lCol2 = CLng(Math.Truncate(Math.Abs((pPoint2.X - dXMin) / dCellSize)))
            lRow2 = CLng(Math.Truncate(Math.Abs((pPoint2.Y - dYMax) / dCellSize)))

            If lCol1 = lCol2 And lRow1 = lRow2 Then
                CheckSameCell = True
            Else
                CheckSameCell = False
            End If

        Catch ex As Exception
            Exit Function
        End Try

    End Function

    ''' <summary>
    ''' Copies pCurve's vertices into a new Z-aware polyline, lowering stretches that climb above a
    ''' start vertex. When the next vertex is higher, it looks ahead for the first vertex lower than
    ''' the start. The climbing stretch is flattened to the start Z if none is found; otherwise it
    ''' is interpolated down toward that lower vertex, where the walk resumes. Returns True with
    ''' pSmoothCurve set, or False with the error appended to strMsg.
    ''' </summary>
    Public Shared Function SmoothZCurve(ByVal pCurve As ICurve, ByRef pSmoothCurve As ICurve, Optional ByRef strMsg As String = "") As Boolean
        ' Abstract:  Smooth Z values along segments with elevated segments.

        Try
            Dim pStartPnt, pNextPnt, pNewPnt As IPoint
            Dim pPntCol As IPointCollection
            Dim pNewPtColl As IPointCollection
            Dim dcount, dcount1, dcount2 As Double
            Dim dTotalLength, dLength As Double
            Dim dNewZ As Double
            Dim pPtCollection As dCollection
            Dim pNewPolyline As IPolyline
            Dim VKEY As String

            pNewPolyline = New Polyline
            CType(pNewPolyline, IZAware).ZAware = True
            pPntCol = CType(pCurve, IPointCollection)
            dcount = 0
            Dim dPtCount As Double
            dPtCount = pPntCol.PointCount
            strMsg = ""

            With pPntCol
                For dcount = 0 To dPtCount - 1
                    pStartPnt = pPntCol.Point(dcount)
                    pNewPtColl = pNewPolyline
                    pNewPtColl.AddPoint(pStartPnt)

                    If dcount < dPtCount - 1 Then
                        pNextPnt = pPntCol.Point(dcount + 1)
                        ' The look-ahead starts two vertices on. If no lower vertex is found, the
                        ' For loop ends with dcount1 one past the last index, so the flattening
                        ' below runs to the end of the line.
                        If pNextPnt.Z > pStartPnt.Z Then
                            dcount2 = dcount + 2
                            dcount1 = dcount2
                            If dcount2 <= dPtCount - 1 Then
                                For dcount1 = dcount2 To dPtCount - 1
                                    pNextPnt = pPntCol.Point(dcount1)
                                    If pNextPnt.Z < pStartPnt.Z Then Exit For
                                Next
                            End If
                            If pNextPnt.Z > pStartPnt.Z Then
                                'Give it same value as the start point
                                For dcount2 = dcount + 1 To dcount1 - 1
                                    pNewPnt = pPntCol.Point(dcount2)
                                    pNewPnt.Z = pStartPnt.Z
                                    pNewPtColl.AddPoint(pNewPnt)
                                Next
                            Else
                                ' Z is interpolated by planar distance accumulated from the start
                                ' vertex, divided by the distance to the last intermediate vertex,
                                ' so that vertex takes the lower vertex's Z. Example: start Z 100,
                                ' lower vertex Z 90, intermediates at 10 and 20 units give 95 and
                                ' 90.
                                pPtCollection = New dCollection
                                dTotalLength = 0
                                For dcount2 = dcount + 1 To dcount1 - 1
                                    dLength = Math.Sqrt((pPntCol.Point(dcount2).X - pPntCol.Point(dcount2 - 1).X) ^ 2 _
                                     + (pPntCol.Point(dcount2).Y - pPntCol.Point(dcount2 - 1).Y) ^ 2)
                                    dTotalLength = dTotalLength + dLength
                                    ' Str puts a leading space before positive numbers; the same
                                    ' call builds the key on lookup, so the keys match.
                                    VKEY = Str(dcount2)
                                    pPtCollection.Add(dTotalLength, VKEY)
                                Next

                                For dcount2 = dcount + 1 To dcount1 - 1
                                    pNewPnt = pPntCol.Point(dcount2)
                                    dLength = pPtCollection.GetValue(Str(dcount2))
                                    ' A vertex whose accumulated distance from the start is still
                                    ' zero is left out of the output.
                                    If dLength <> 0 Then
                                        dNewZ = pStartPnt.Z - ((pStartPnt.Z - pNextPnt.Z) / dTotalLength * dLength)
                                        pNewPnt.Z = dNewZ
                                        pNewPtColl.AddPoint(pNewPnt)
                                    End If
                                Next
                            End If

                            ' Setting the counter to dcount1 - 1 makes Next resume at the lower
                            ' vertex, which becomes the next start; in the flattened case it ends
                            ' the loop.
                            dcount = dcount1 - 1

                        End If
                    End If
                Next

            End With

            pSmoothCurve = pNewPolyline

            SmoothZCurve = True
        Catch ex As Exception
            SmoothZCurve = False
            strMsg = strMsg & " " & vbCrLf & "SmoothZCurve error " & ex.Message
            Exit Function

        End Try

    End Function

    ''' <summary>
    ''' Reads every exclusion polygon intersecting pPoint. Reasons are joined with ";" starting from
    ''' the first non-null one, the code returned is the last non-null code, and any code equal to 1
    ''' turns bDelineate off. Example: reasons Lake and Dam with codes 2 and 1, in cursor order,
    ''' give "Lake;Dam", iExcludeCode 1 and bDelineate False. Without a numeric code, iExcludeCode
    ''' keeps its incoming value; errors give "" and 0.
    ''' </summary>
    Public Shared Function CheckExcludeZone(ByVal pPoint As IPoint, _
                                            ByVal pExcludePolyFC As IFeatureClass, _
                                            ByVal ExcludeReasonFieldIndex As Integer, _
                                            ByVal ExcludeCodeFieldIndex As Integer, _
                                            ByRef bDelineate As Boolean, _
                                            ByRef iExcludeCode As Integer) As String

        Dim pSpatFilter As ISpatialFilter
        Dim pFeatCursor As IFeatureCursor
        Dim pFeature As IFeature
        Dim strReason As String = ""
        Dim sCode As String = ""
        Dim sExcludeReason As String = ""
        Dim ldt0 As Long = DateTime.Now.Ticks

        Try
            bDelineate = True
            pSpatFilter = New SpatialFilter
            pSpatFilter.Geometry = pPoint
            pSpatFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
            pSpatFilter.GeometryField = pExcludePolyFC.ShapeFieldName
            pFeatCursor = pExcludePolyFC.Search(pSpatFilter, False)
            pFeature = pFeatCursor.NextFeature
            Do Until pFeature Is Nothing
                If sExcludeReason <> "" Then
                    sExcludeReason = sExcludeReason & ";" & pFeature.Value(ExcludeReasonFieldIndex)
                Else
                    If Not IsDBNull(pFeature.Value(ExcludeReasonFieldIndex)) Then sExcludeReason = pFeature.Value(ExcludeReasonFieldIndex)
                End If

                If Not IsDBNull(pFeature.Value(ExcludeCodeFieldIndex)) Then sCode = pFeature.Value(ExcludeCodeFieldIndex)
                If Not IsDBNull(pFeature.Value(ExcludeCodeFieldIndex)) AndAlso pFeature.Value(ExcludeCodeFieldIndex) = 1 Then bDelineate = False
                pFeature = pFeatCursor.NextFeature

            Loop
            strReason = sExcludeReason
            If IsNumeric(sCode) Then iExcludeCode = CInt(sCode)
        Catch ex As Exception
            strReason = ""
            iExcludeCode = 0
        Finally
            If Not pFeature Is Nothing Then
                Marshal.ReleaseComObject(pFeature)
                pFeature = Nothing
            End If
            If Not pFeatCursor Is Nothing Then
                Marshal.ReleaseComObject(pFeatCursor)
                pFeatCursor = Nothing
            End If
            ' Bit 1 of ApConfigBasic.WebDebug turns on a timing log entry measured from ldt0.
            If (ApConfigBasic.WebDebug And 1) = 1 Then
                ApConfig.Write2Log("CheckExcludeZone: ", False, ldt0, True, "", Nothing)
            End If
        End Try

        Return strReason
    End Function

    ''' <summary>
    ''' Returns the fcLine feature nearest to pPoint among those crossing a buffer of nSearchDist
    ''' around it. Its distance goes to dAway and the nearest point on it to pClosestPoint.
    ''' Candidates are compared by the offset from QueryPointAndDistance, and the loop stops at an
    ''' exact 0. With no candidate the result is Nothing and the ByRef values keep their incoming
    ''' contents; an error is logged and the best feature found so far is returned.
    ''' </summary>
    Public Shared Function GetLinearReference(ByVal pPoint As IPoint, ByVal fcLine As IFeatureClass, ByVal nSearchDist As Double, _
                                              ByRef dAway As Double, ByRef pClosestPoint As IPoint) As IFeature
        Dim pSpatFilter As ISpatialFilter
        Dim pFeatCursor As IFeatureCursor
        Dim pFeature As IFeature
        Dim pBufferGeom As IGeometry
        '       Create buffer around the outfall point location
        Dim pTopo As ITopologicalOperator
        Dim pCurve As ICurve
        Dim dist, Sdist, dAwayFeature As Double
        Dim ispointon As Boolean
        Dim mShape As IFeature
        Dim pPnt As IPoint
        Dim pPoint1 As IPoint
        Dim sM As String
        Dim ldt0 As Long
        ldt0 = DateTime.Now.Ticks
        Try
            ' The buffer is built around a new point with only X and Y copied, so it carries no
            ' spatial reference of its own.
            pPoint1 = New Point
            pPoint1.X = pPoint.X
            pPoint1.Y = pPoint.Y

            pTopo = pPoint1
            pBufferGeom = pTopo.Buffer(nSearchDist)
            pSpatFilter = New SpatialFilter
            pSpatFilter.Geometry = pBufferGeom
            pSpatFilter.GeometryField = fcLine.ShapeFieldName
            pSpatFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects

            Sdist = Double.MaxValue
            sM = "GetLinearReference before next feature: "

            pFeatCursor = fcLine.Search(pSpatFilter, False)
            If (ApConfigBasic.WebDebug And 1) = 1 Then
                ApConfig.Write2Log(sM, False, ldt0, True, "", Nothing)
            End If

            pFeature = pFeatCursor.NextFeature
            If (ApConfigBasic.WebDebug And 1) = 1 Then

                sM = "GetLinearReference after next feature: "

                ApConfig.Write2Log(sM, False, ldt0, True, "", Nothing)
            End If
            Do While Not pFeature Is Nothing
                pCurve = pFeature.Shape
                pPnt = New Point
                pCurve.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, _
                                pPoint, False, pPnt, dist, dAwayFeature, ispointon)
                ' Only strictly smaller offsets replace the best one, so among equally distant
                ' lines the first from the cursor wins: offsets 12.5, 3.0 and 3.0 pick the second
                ' feature.
                If dAwayFeature < Sdist Then
                    Sdist = dAwayFeature
                    dAway = dAwayFeature
                    mShape = pFeature
                    pClosestPoint = pPnt
                    If Sdist = 0 Then Exit Do
                End If

                pFeature = pFeatCursor.NextFeature

            Loop

        Catch ex As Exception
            ApConfig.Write2Log("GetLinearReference: " & ex.ToString, True, -1, True, "", Nothing)
        Finally
            If Not pFeatCursor Is Nothing Then
                Marshal.ReleaseComObject(pFeatCursor)
                pFeatCursor = Nothing
            End If
            If Not pSpatFilter Is Nothing Then
                Marshal.ReleaseComObject(pSpatFilter)
                pSpatFilter = Nothing
            End If
            If Not pPoint1 Is Nothing Then
                Marshal.ReleaseComObject(pPoint1)
                pPoint1 = Nothing
            End If
            If Not pTopo Is Nothing Then
                Marshal.ReleaseComObject(pTopo)
                pTopo = Nothing
            End If
            If Not pBufferGeom Is Nothing Then
                Marshal.ReleaseComObject(pBufferGeom)
                pBufferGeom = Nothing
            End If
            If Not pCurve Is Nothing Then
                Marshal.ReleaseComObject(pCurve)
                pCurve = Nothing
            End If
            If (ApConfigBasic.WebDebug And 1) = 1 Then
                ApConfig.Write2Log("GetLinearReference: ", False, ldt0, True, "", Nothing)
            End If

        End Try
        Return mShape
    End Function

    ''' <summary>
    ''' Compute local flow path from the subbasin boundary to the stream cells. The least costly path.
    ''' Tool "Costpath" is used.
    ''' </summary>
    ''' <param name="pGeoBigWatersheds">The large watersheds derived from stream network (elevation based, or flow acc and flow dir grids from flow cond dem).</param>
    ''' <param name="pPolygon">Watershed polygon; It is the "subbasin".</param>
    ''' <param name="BoundaryLineFC">Line featureclass, used to store the converted feature</param>
    ''' <param name="pGeoRawDEM">Elevation grid</param>
    ''' <param name="pGeoFlowDir">flow direction grid</param>
    ''' <param name="pGeoFlowAcc">Flow accum grid</param>
    ''' <param name="lSmallThreshold"></param>
    ''' <param name="pws">workspace</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ComputeLFPUSGSMethodOld(ByVal pGeoBigWatersheds As IGeoDataset, _
                       ByVal pPolygon As IPolygon, _
                       ByVal BoundaryLineFC As IFeatureClass, _
                       ByVal pGeoRawDEM As IGeoDataset, _
                       ByVal pGeoFlowDir As IGeoDataset, _
                       ByVal pGeoFlowAcc As IGeoDataset, _
                       ByVal lSmallThreshold As Long, _
                       ByVal pws As IWorkspace, _
                       Optional ByVal bHasBigNode As Boolean = False) As IGeometry

        ' Traces a longest flow path for pPolygon's boundary and returns the longest of the
        ' resulting cost-path polylines. The boundary is stored in BoundaryLineFC and rasterized
        ' to a temporary BL grid. Source cells are boundary cells where downstream flow length
        ' hits its zonal maximum. With bHasBigNode, they instead come from a curvature-weighted
        ' flow length inside local watersheds around stream pour points. The sources become points
        ' in a temporary class in pws and are traced with the flow direction grid. Errors are
        ' swallowed and give Nothing.
        Dim pLFPGeom As IGeometry
        Dim pFCursor As IFeatureCursor
        Dim pFeatureClassDescriptor As IFeatureClassDescriptor
        Dim pBLWorkspace As IWorkspace

        Try
            Dim strInletsName As String
            Dim pInletsDataset As IDataset
            Dim pBLRaster As IGeoDataset
            Dim dLowCurvature, dHighCurvature As Double
            Dim pLowCurvRaster, pHighCurvRaster, pIsLowCurv, pIsHighCurv, pSliceRaster As IGeoDataset
            Dim pInletPoints As IPointCollection
            Dim pInletsFC As IFeatureClass
            Dim pInletFeat As IFeature
            ' The mask limits every following operator to cells of pGeoBigWatersheds until it is
            ' changed, and the environment is also saved as the process default.
            Dim pAnaEnvironment As IRasterAnalysisEnvironment = ApConfigWork.apProgMgr.pUtils.SetAnalysisEnvironment(pGeoBigWatersheds, Nothing)
            pAnaEnvironment.Mask = pGeoBigWatersheds
            pAnaEnvironment.SetAsNewDefaultEnvironment()

            Dim pFlowLength As IGeoDataset
            Dim pHydroOp As IHydrologyOp = New RasterHydrologyOp
            Dim pZonalOp As IZonalOp = New RasterZonalOp
            Dim pZonalMax, pZonalStat, pSourceRaster As IGeoDataset
            Dim pRasConOp As IConditionalOp = New RasterConditionalOp
            Dim pLogicalOp As ILogicalOp = New RasterMathOps
            Dim pTestRaster As IGeoDataset
            Dim pConversionOp As IConversionOp = New RasterConversionOp
            Dim pDistanceOp As IDistanceOp = New RasterDistanceOp
            Dim pRasMakerOp As IRasterMakerOp = New RasterMakerOp
            Dim pSurfaceOp As ISurfaceOp = New RasterSurfaceOp
            Dim pNeighborhood As IRasterNeighborhood
            Dim pReclassOp As IReclassOp = New RasterReclassOp
            Dim pMathOp As IMathOp = New RasterMathOps
            Dim pCostPath, pDEMZone, pFlowDirZone, pFlowAccZone, pZonalAcc, pNewThresholdRaster, pLocalWsh, pPourPoints, pStreamCells, pCurveRaster, pFocalCurv As IGeoDataset
            Dim pFocalStats As IRasterStatistics
            Dim pQueryFilter2 As IQueryFilter
            Dim pFeatForBoundaryLine As IFeature
            Dim strRasBLPath, strBLPathName As String

            ' Zone rasters within the big watersheds
            Dim pZeroRaster As IGeoDataset = pMathOp.Minus(pGeoBigWatersheds, pGeoBigWatersheds)
            ' pZeroRaster is 0 inside the big watersheds and NoData elsewhere, so adding it keeps
            ' only those cells of the DEM, flow direction and accumulation.
            pDEMZone = pMathOp.Plus(pZeroRaster, pGeoRawDEM)
            pFlowDirZone = pMathOp.Plus(pZeroRaster, pGeoFlowDir)
            pFlowAccZone = pMathOp.Plus(pZeroRaster, pGeoFlowAcc)

            ' Converts the polygon boundary to a temporary polyline feature in BoundaryLineFC
            Dim pPolyline As IPolyline = CType(pPolygon, ITopologicalOperator).Boundary
            pFeatureClassDescriptor = New FeatureClassDescriptor
            pFeatForBoundaryLine = BoundaryLineFC.CreateFeature
            pFeatForBoundaryLine.Shape = pPolyline
            pFeatForBoundaryLine.Store()
            pQueryFilter2 = New QueryFilter
            ' Sets a query on the BoundaryLineFC to only select this polyline
            pQueryFilter2.WhereClause = BoundaryLineFC.OIDFieldName & "=" & pFeatForBoundaryLine.OID
            pFeatureClassDescriptor = New FeatureClassDescriptor
            ' Creates an feature class description for the selected query line feature
            pFeatureClassDescriptor.Create(BoundaryLineFC, pQueryFilter2, BoundaryLineFC.OIDFieldName)

            ' Converts the query feature from BoundaryLineFC into a temporary raster
            strRasBLPath = RasterHelper.GetTempRasterWorkspace("")
            pBLWorkspace = ApConfigWork.pApUtilsGen.OpenRasterWorkspace(strRasBLPath)
            Dim pFileConversionOp As IConversionOp = New RasterConversionOp
            ApConfigWork.apProgMgr.pUtils.Try2RemoveTempRasters(pBLWorkspace, "BL")
            ' Leftover BL rasters are removed before a unique BL name is taken in the temporary
            ' raster workspace; Finally removes them again.
            strBLPathName = ApConfigWork.apProgMgr.pUtils.GetUniqueName("BL", strRasBLPath)
            pBLRaster = pFileConversionOp.ToRasterDataset(pFeatureClassDescriptor, "GRID", pBLWorkspace, strBLPathName)

            pRasMakerOp = New RasterMakerOp
            pRasConOp = New RasterConditionalOp
            Dim pNeighborhoodOp As INeighborhoodOp = New RasterNeighborhoodOp
            pLogicalOp = New RasterMathOps
            pNeighborhood = New RasterNeighborhood

            If bHasBigNode Then
                pFlowLength = pHydroOp.FlowLength(pFlowDirZone, True, Nothing)
                ' The zonal maximum over the boundary zone, then NotEqual and SetNull, keep only
                ' boundary cells whose downstream flow length equals that maximum. Example:
                ' boundary cells with lengths 800, 1250 and 1250 leave the two 1250 cells as
                ' sources.
                pZonalMax = pZonalOp.ZonalStatistics(pBLRaster, pFlowLength, esriGeoAnalysisStatisticsEnum.esriGeoAnalysisStatsMaximum, True)
                pTestRaster = pLogicalOp.NotEqual(pFlowLength, pZonalMax)
                pSourceRaster = pRasConOp.SetNull(pTestRaster, pZonalMax)
                ' CostPath from those sources, with the flow direction grid given as both distance
                ' and backlink input, marks the cells the downstream paths pass through.
                pCostPath = pDistanceOp.CostPath(pSourceRaster, pFlowDirZone, pFlowDirZone, esriGeoAnalysisPathEnum.esriGeoAnalysisPathForEachCell)

                ' Stream cells reached by the cost paths
                pNewThresholdRaster = pRasMakerOp.MakeConstant(CDbl(lSmallThreshold), True)
                ' Cells with accumulation at or above lSmallThreshold count as stream. Con with
                ' the path raster keeps that flag only on path cells, SetNull of its negation
                ' drops non-stream cells, and the last Con labels the remaining cells with their
                ' big-watershed value.
                pStreamCells = pLogicalOp.GreaterThanEqual(pFlowAccZone, pNewThresholdRaster)
                pStreamCells = pRasConOp.Con(pCostPath, pStreamCells)
                pTestRaster = pLogicalOp.BooleanNot(pStreamCells)
                pStreamCells = pRasConOp.SetNull(pTestRaster, pStreamCells)
                pStreamCells = pRasConOp.Con(pStreamCells, pGeoBigWatersheds)
                ' Per big watershed, the least frequent accumulation value among those stream
                ' cells is found, and the cells holding it become pour points; their Watershed
                ' result becomes the new mask.
                pZonalAcc = pZonalOp.ZonalStatistics(pStreamCells, pFlowAccZone, esriGeoAnalysisStatisticsEnum.esriGeoAnalysisStatsMinority, True)
                pTestRaster = pLogicalOp.NotEqual(pZonalAcc, pFlowAccZone)
                pPourPoints = pRasConOp.SetNull(pTestRaster, pFlowAccZone)
                pLocalWsh = pHydroOp.Watershed(pFlowDirZone, pPourPoints)
                pAnaEnvironment.Mask = pLocalWsh
                pAnaEnvironment.SetAsNewDefaultEnvironment()

                pHydroOp = New RasterHydrologyOp
                pRasConOp = New RasterConditionalOp
                pLogicalOp = New RasterMathOps
                pRasMakerOp = New RasterMakerOp
                pSurfaceOp = New RasterSurfaceOp
                pNeighborhoodOp = New RasterNeighborhoodOp
                pNeighborhood = New RasterNeighborhood
                pReclassOp = New RasterReclassOp

                ' Curvature within the local watershed, limited to mean +/- 2 std dev
                pCurveRaster = pSurfaceOp.Curvature(pDEMZone, False, False)
                ' The focal median uses a circle of radius 2 in map units, not cells.
                pNeighborhood.SetCircle(2, esriGeoAnalysisUnitsEnum.esriUnitsMap)
                pFocalCurv = pNeighborhoodOp.FocalStatistics(pCurveRaster, esriGeoAnalysisStatisticsEnum.esriGeoAnalysisStatsMedian, pNeighborhood, True)
                pFocalStats = CType(pFocalCurv, IRasterBandCollection).Item(0).Statistics
                ' Example: a focal curvature mean of 0.1 with standard deviation 0.5 gives limits
                ' -0.9 and 1.1, and the two Con calls replace values beyond them with the limits.
                dLowCurvature = pFocalStats.Mean - 2 * pFocalStats.StandardDeviation
                dHighCurvature = pFocalStats.Mean + 2 * pFocalStats.StandardDeviation
                pLowCurvRaster = pRasMakerOp.MakeConstant(dLowCurvature, False)
                pHighCurvRaster = pRasMakerOp.MakeConstant(dHighCurvature, False)
                pIsLowCurv = pLogicalOp.LessThanEqual(pFocalCurv, pLowCurvRaster)
                pIsHighCurv = pLogicalOp.GreaterThanEqual(pFocalCurv, pHighCurvRaster)
                pTestRaster = pRasConOp.Con(pIsLowCurv, pLowCurvRaster, pFocalCurv)
                pTestRaster = pRasConOp.Con(pIsHighCurv, pHighCurvRaster, pTestRaster)

                Try
                    ' Curvature weighted flow length
                    pSliceRaster = pReclassOp.Slice(pTestRaster, esriGeoAnalysisSliceEnum.esriGeoAnalysisSliceEqualArea, 100)
                    pFlowLength = pHydroOp.FlowLength(pFlowDirZone, True, pSliceRaster)
                    pAnaEnvironment.Reset()
                    pAnaEnvironment.Mask = pBLRaster
                    pAnaEnvironment.SetAsNewDefaultEnvironment()
                    ' Adding the local watershed raster keeps zones only where both rasters have
                    ' data, with the summed values as zone IDs.
                    pBLRaster = CType(New RasterMathOps, IMathOp).Plus(pBLRaster, pLocalWsh)
                    pZonalOp = New RasterZonalOp
                    pLogicalOp = New RasterMathOps
                    pRasConOp = New RasterConditionalOp
                    ' Here the least frequent weighted flow length per zone marks the sources,
                    ' instead of the maximum used in the other branches.
                    pZonalStat = pZonalOp.ZonalStatistics(pBLRaster, pFlowLength, esriGeoAnalysisStatisticsEnum.esriGeoAnalysisStatsMinority, True)
                    pTestRaster = pLogicalOp.NotEqual(pFlowLength, pZonalStat)
                    pSourceRaster = pRasConOp.SetNull(pTestRaster, pFlowLength)
                    pAnaEnvironment.Mask = pFlowDirZone
                    pAnaEnvironment.SetAsNewDefaultEnvironment()
                    pDistanceOp = New RasterDistanceOp
                Catch ex As Exception
                    pFlowLength = pHydroOp.FlowLength(pFlowDirZone, True, Nothing)
                    pZonalMax = pZonalOp.ZonalStatistics(pBLRaster, pFlowLength, esriGeoAnalysisStatisticsEnum.esriGeoAnalysisStatsMaximum, True)
                    pTestRaster = pLogicalOp.NotEqual(pFlowLength, pZonalMax)
                    pSourceRaster = pRasConOp.SetNull(pTestRaster, pZonalMax)
                End Try
            Else
                ' Without a big node, only the boundary cells with the longest downstream flow
                ' length become sources, as in the first step of the branch above.
                pFlowLength = pHydroOp.FlowLength(pFlowDirZone, True, Nothing)
                pZonalMax = pZonalOp.ZonalStatistics(pBLRaster, pFlowLength, esriGeoAnalysisStatisticsEnum.esriGeoAnalysisStatsMaximum, True)
                pTestRaster = pLogicalOp.NotEqual(pFlowLength, pZonalMax)
                pSourceRaster = pRasConOp.SetNull(pTestRaster, pZonalMax)
            End If

            ' Collect the start points of the flow paths
            strInletsName = ApConfigWork.apProgMgr.pUtils.GetUniqueFeatureClassName(pws, "TempInlets")
            ' One point is written per source cell into a uniquely named class in pws, and all
            ' points are gathered into one multipoint for a single cost path call.
            pInletsFC = pConversionOp.RasterDataToPointFeatureData(pSourceRaster, pws, strInletsName)
            pFCursor = pInletsFC.Search(Nothing, False)
            pInletFeat = pFCursor.NextFeature
            pInletPoints = New Multipoint
            Do While Not pInletFeat Is Nothing
                pInletPoints.AddPoint(pInletFeat.ShapeCopy)
                pInletFeat = pFCursor.NextFeature
            Loop
            If Not pFCursor Is Nothing Then
                Marshal.ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If

            pAnaEnvironment.Mask = pGeoFlowDir
            pAnaEnvironment.SetAsNewDefaultEnvironment()
            ' The mask switches to the full flow direction grid, so paths are not cut at the
            ' watershed edge; CostPathAsPolyline returns a collection of path polylines.
            pLFPGeom = GetLongestGeometry(pDistanceOp.CostPathAsPolyline(pInletPoints, pGeoFlowDir, pGeoFlowDir))

            pInletsDataset = pInletsFC
            If pInletsDataset.CanDelete Then
                pInletsDataset.Delete()
            End If

        Catch ex As Exception

        Finally
            If Not pFeatureClassDescriptor Is Nothing Then
                Marshal.ReleaseComObject(pFeatureClassDescriptor)
                pFeatureClassDescriptor = Nothing
            End If
            If Not pFCursor Is Nothing Then
                Marshal.ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If
            If Not pBLWorkspace Is Nothing Then
                ApConfigWork.apProgMgr.pUtils.Try2RemoveTempRasters(pBLWorkspace, "BL")
            End If
        End Try

        Return pLFPGeom

    End Function

    ''' <summary>
    ''' Returns the longest curve of a geometry collection.
    ''' </summary>
    Public Shared Function GetLongestGeometry(ByVal pGeomCol As IGeometryCollection) As IGeometry

        ' Returns the collection member with the greatest curve length. Only a strictly longer
        ' member replaces the current one, so lengths 120, 340 and 340 return the second. An empty
        ' collection returns Nothing, and a member that is not a curve throws and also gives
        ' Nothing.
        Dim pLongest As IGeometry
        Dim lMaxLength As Double

        Try
            Dim i As Integer
            Dim pGeom As IGeometry
            Dim pPointColl As IPointCollection
            Dim pCurve As ICurve
            For i = 0 To pGeomCol.GeometryCount - 1
                pGeom = pGeomCol.Geometry(i)
                pPointColl = New Polyline
                pPointColl = pGeom
                pCurve = pPointColl
                If i = 0 Then
                    pLongest = pGeom
                    lMaxLength = pCurve.Length
                ElseIf pCurve.Length > lMaxLength Then
                    lMaxLength = pCurve.Length
                    pLongest = pGeom
                End If
            Next
            GetLongestGeometry = pLongest
        Catch ex As Exception
            GetLongestGeometry = Nothing
        End Try

    End Function


    ''' <summary>
    ''' Finds the Spatial Analyst extension through the extension manager and enables it when it is
    ''' neither enabled nor unavailable. When it is unavailable, exMessage asks the user to activate
    ''' the license. On an exception the text goes to exMessage and is also returned.
    ''' </summary>
    Public Shared Function CheckSpatialAnalystLicense(ByRef exMessage As String) As String

        Try
            Dim pExtensionManager As IExtensionManager = CType(Activator.CreateInstance( _
                     Type.GetTypeFromProgID("esriSystem.ExtensionManager")), _
                     IExtensionManager)
            Dim pExUID As IUID = New UID

            pExUID.Value = "esriSpatialAnalystUI.SAExtension"

            Dim pExConfig As IExtensionConfig = CType(pExtensionManager.FindExtension( _
                                                       pExUID), IExtensionConfig)

            ' Only the unavailable state stops enabling; an extension that is already enabled is
            ' left as it is.
            If Not pExConfig.State = esriExtensionState.esriESRIExtensionStateEnabled Then
                If Not pExConfig.State = esriExtensionState.esriESRIExtensionStateUnavailable Then
                    pExConfig.State = esriExtensionState.esriESRIExtensionStateEnabled
                Else
                    exMessage = "Please activate Spatial Analyst license and try again!"
                End If
            End If

        Catch ex As Exception
            exMessage = ex.ToString
            Return exMessage
        End Try

    End Function

End Class
