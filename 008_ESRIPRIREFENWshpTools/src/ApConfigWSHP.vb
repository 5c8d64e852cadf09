' Delineates a watershed from a map point with Spatial Analyst raster hydrology and returns its
' polygon and outlet point in a dCollection. The point can first be moved onto the nearest stream
' cell within a snap distance. SnapToGrid reports through the ByRef iOnRiver whether that
' happened, and the caller then decides whether MergePolyFeature unions the result with a matching
' aggregated watershed polygon. Temporary feature classes written into the given workspace are
' deleted before each of these methods returns. The other helpers collect matching indices from an
' array of arrays, install a default raster analysis environment taken from a raster's properties,
' and write HydroID and GridID values inside an editor session.
Imports System.IO
Imports System.Collections.ObjectModel
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Framework
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApHydro.ApHyFeatureClass
Imports ESRI.PRIREFEN.ApHydro.Project
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Display
Imports System.Drawing
Imports ESRI.PRIREFEN.ApUniqueIDMgr

Partial Public Class ApConfigWSHP
    Inherits ApConfig

    ''' <summary>
    ''' Returns a dCollection holding the simplified watershed under "PourWSh" and the outlet point
    ''' geometry under "PourPnt". On any runtime error it shows a message box and returns Nothing,
    ''' and cleanup still runs.
    ''' </summary>
    Public Shared Function WshDelineateFromPointAndAggWsh(ByRef pWS As IWorkspace, _
        ByRef sDataset As String, _
        ByRef pGeoFlowDir As IGeoDataset, _
        ByRef pGeoStreamGrid As IGeoDataset, _
        ByRef m_pPoint As IPoint, _
        ByRef m_App As IMxApplication, _
        ByRef pWshFC As IFeatureClass, _
        ByRef pAggWshFC As IFeatureClass, _
        ByRef sWshIDFld As String, ByRef sAggWshIDFld As String, _
    ByRef dSnapDist As Double, ByRef iOnRiver As Short) As ApFramework.dCollection
        On Error GoTo errhand

        Dim pRasterExtractionOp As IExtractionOp = New RasterExtractionOp
        Dim pGeoLocation As IGeoDataset = Nothing
        Dim pGeoWatershed As IGeoDataset
        Dim pConversionOp As IConversionOp
        Dim pDataSet As IDataset, pDataSetPnt As IDataset
        Dim sTempName As String
        Dim pFCPoly As IFeatureClass, pFCPnt As IFeatureClass
        Dim pSnapPoint As IPoint = Nothing
        Dim pPointCollection As IPointCollection = Nothing

        Dim pFeatCursor As IFeatureCursor
        Dim pFeature As IFeature
        Dim pFeaturePnt As IFeature
        Dim pTopoOp As ITopologicalOperator2
        Dim pGeom As IGeometry = Nothing
        Dim pGeomPnt As IGeometry
        Dim dCol As ApFramework.dCollection
        Dim iFCCode As Short
        Dim pGeometry As IGeometry
        Dim iCount As Integer
        Dim iGridCode As Integer = 0
        Dim pQueryFilter As IQueryFilter
        Dim pCurGeometry As IGeometry = Nothing
        Dim pTopoWsh As ITopologicalOperator2
        Dim pGeometryTemp As IArea = Nothing
        Dim pGeometryWS As IGeometry = Nothing
        Dim pSpatialRef As ISpatialReference
        Dim lXoDouble As Double
        Dim lYoDouble As Double
        Dim lZFAcor As Double
        Dim dfactor As Double


        ' A snap distance of zero skips SnapToGrid. The raw point is used as is, and iOnRiver
        ' keeps whatever value the caller passed in.
        If dSnapDist = 0 Then
            pSnapPoint = m_pPoint
        Else
            pSnapPoint = SnapToGrid(m_pPoint, pGeoStreamGrid, dSnapDist, pWS, sDataset, m_App, iOnRiver)
        End If

        ' The extraction operator takes a point collection, so the single pour point is wrapped in
        ' a multipoint.
        pPointCollection = New Multipoint
        pPointCollection.AddPoint(pSnapPoint)

        'Delineate watershed for a point
        pGeoLocation = pRasterExtractionOp.Points(pGeoFlowDir, pPointCollection, True)

        'Create a layer for the watershed
        Dim pHydrlogyOp As IHydrologyOp = New RasterHydrologyOp
        ' The location raster extracted from the flow direction grid acts as the pour point
        ' source, so the watershed is built from the cell under the point.
        pGeoWatershed = pHydrlogyOp.Watershed(pGeoFlowDir, pGeoLocation)


        'Polygon shape for watershed
        pConversionOp = New RasterConversionOp
        ' The unique names keep the temporary polygon and point classes from colliding with
        ' existing layer names in the map.
        sTempName = ApConfigWork.apProgMgr.pUtils.GetUniqueLayerName("TempPoly", m_App)

        ' The False argument turns off weeding, so polygon edges follow the raster cell
        ' boundaries.
        pDataSet = pConversionOp.RasterDataToPolygonFeatureData(pGeoWatershed, pWS, sTempName, False)
        pFCPoly = pDataSet

        'Point shape for outlet
        sTempName = ApConfigWork.apProgMgr.pUtils.GetUniqueLayerName("TempPnt", m_App)
        ' The outlet raster becomes a point class whose GRID_CODE values are matched below against
        ' the polygon GRIDCODE.
        pDataSetPnt = pConversionOp.RasterDataToPointFeatureData(pGeoLocation, pWS, sTempName)

        pFCPnt = pDataSetPnt

        dCol = New ApFramework.dCollection

        'Add attribute values to shape
        iFCCode = pFCPoly.FindField("GRIDCODE")

        ' The watershed raster may convert to several polygon features. This loop unions them all:
        ' with features A, B and C, the accumulator becomes A, then A∪B, then (A∪B)∪C.
        pFeatCursor = pFCPoly.Search(Nothing, False)
        pFeature = pFeatCursor.NextFeature
        iCount = 1

        While Not pFeature Is Nothing

            If Not (pFeature Is Nothing) Then
                pTopoOp = pFeature.ShapeCopy
                pGeometry = pFeature.ShapeCopy
                ' The first feature seeds the accumulator. Later features are unioned into it.
                If iCount = 1 Then
                    pGeom = pGeometry
                    pCurGeometry = pGeom
                Else
                    pCurGeometry = CType(pGeom, ITopologicalOperator).Union(pGeometry)
                    pGeom = pCurGeometry
                End If
            End If
            iCount = iCount + 1
            ' Each feature's in-memory Shape is replaced by the running union without calling
            ' Store, so the feature class is not changed. After the loop, pFeaturePnt is the last
            ' feature, and its shape holds the union of all polygons.
            pFeature.Shape = pCurGeometry
            pFeaturePnt = pFeature
            pFeature = pFeatCursor.NextFeature

        End While

        pFeatCursor = Nothing

        'get gridcode field value for pour point
        pQueryFilter = New QueryFilter
        ' The GRIDCODE of that last polygon feature selects the outlet point with the same value.
        ' If the polygon class was empty, pFeaturePnt is Nothing, and this line raises an error
        ' that goes to errhand.
        iGridCode = pFeaturePnt.Value(iFCCode)
        pQueryFilter.WhereClause = "GRID_CODE" & " = " & iGridCode & ""

        pFeatCursor = pFCPnt.Search(pQueryFilter, False)
        pFeature = pFeatCursor.NextFeature

        ' When no outlet point matches, nothing is stored under "PourWSh", and the collection
        ' holds only the point entries.
        If Not pFeature Is Nothing Then
            'Only one feature should be found
            If iOnRiver = 1 Then
                ' The arguments are passed as polygon feature, then point feature, which matches
                ' MergePolyFeature's pFeature and pFeaturePnt roles even though the local names
                ' are swapped.
                pGeometryWS = MergePolyFeature(pWshFC, pAggWshFC, pFeaturePnt, pFeature, sWshIDFld, sAggWshIDFld)
            Else
                pGeometryWS = pFeaturePnt.ShapeCopy
            End If

            ' The XY units of the watershed's spatial reference are divided by 250, with a floor
            ' of 1, so Simplify runs at a coarser coordinate precision. For example, units of 1000
            ' give 4, and units of 100 give 0.4, which is raised to 1.
            pSpatialRef = pGeometryWS.SpatialReference

            pSpatialRef.GetFalseOriginAndUnits(lXoDouble, lYoDouble, lZFAcor)
            dfactor = lZFAcor / 250.0
            If dfactor < 1.0 Then
                dfactor = 1.0
            End If
            pSpatialRef.SetFalseOriginAndUnits(lXoDouble, lYoDouble, dfactor)

            pTopoWsh = pGeometryWS
            pGeometryTemp = pTopoWsh
            pTopoWsh.IsKnownSimple = False
            pTopoWsh.Simplify()
            ' The original units are written back after Simplify, so later use of this spatial
            ' reference sees its starting resolution.
            pSpatialRef.SetFalseOriginAndUnits(lXoDouble, lYoDouble, lZFAcor)

            If Not (pGeometryWS Is Nothing) Then
                ' pTopoWsh is the same geometry object as pGeometryWS, now simplified.
                dCol.SetValue(pTopoWsh, "PourWSh")
            End If
        End If
        pFeatCursor = Nothing

        ' Every outlet point feature is stored under the single key "PourPnt". The location raster
        ' came from one point, so one feature is expected.
        pFeatCursor = pFCPnt.Search(Nothing, False)
        pFeature = pFeatCursor.NextFeature

        While Not pFeature Is Nothing
            pGeomPnt = pFeature.ShapeCopy
            dCol.SetValue(pGeomPnt, "PourPnt")
            pFeature = pFeatCursor.NextFeature

        End While
        WshDelineateFromPointAndAggWsh = dCol

        GoTo exitout
' The error path sets the result to Nothing, shows the error, and falls through into exitout, so
' the temporary classes are deleted in both cases.
errhand:
        WshDelineateFromPointAndAggWsh = Nothing
        MsgBox(Err.Number & " " & Err.Description)
exitout:
        pFeatCursor = Nothing
        dCol = Nothing
        pFeature = Nothing
        pGeomPnt = Nothing
        pGeometryWS = Nothing
        ' DoEvents lets pending window messages run before the temporary datasets are deleted.
        System.Windows.Forms.Application.DoEvents()

        ' The two temporary classes are deleted only if they were created and report that they can
        ' be deleted.
        If Not pDataSet Is Nothing Then
            If pDataSet.CanDelete Then
                pDataSet.Delete()
            End If
        End If
        If Not pDataSetPnt Is Nothing Then
            If pDataSetPnt.CanDelete Then
                pDataSetPnt.Delete()
            End If
        End If

    End Function
    ''' <summary>
    ''' merges geometry of two polygons, one is assumed to be within another aggregated polygon
    ''' </summary>
    ''' <param name="pWshFC">unaggregated watershed featureclass</param>
    ''' <param name="pAggWshFC">aggregated wshed featureclass</param>
    ''' <param name="pFeature">unaggregated watershed feature</param>
    ''' <param name="pFeaturePnt">watershed outlet pour point feature</param>
    ''' <param name="sWshIDFld">watershed table ID field</param>
    ''' <param name="sAggWshIDFld">aggregated watershed table ID field</param>
    ''' <returns>union polygon geometry</returns>
    ''' <remarks></remarks>
    Public Shared Function MergePolyFeature(ByRef pWshFC As IFeatureClass, ByRef pAggWshFC As IFeatureClass, ByRef pFeature As IFeature, ByRef pFeaturePnt As IFeature, ByRef sWshIDFld As String, ByRef sAggWshIDFld As String) As IGeometry
        On Error GoTo ErrorHandler

        ' The spatial filter finds unaggregated watershed polygons that contain the outlet point.
        ' Only the first match is used.
        Dim pSF As ISpatialFilter = New SpatialFilter
        Dim pGeoTemp As IPoint = pFeaturePnt.ShapeCopy
        Dim pFeatCurUnAgg As IFeatureCursor
        Dim pFeatUnAgg As IFeature
        Dim pQF As IQueryFilter
        Dim pFeatCurAgg As IFeatureCursor
        Dim pFeatureAgg As IFeature
        Dim pTopoUnAgg As IGeometry
        Dim pTopoAgg As IGeometry
        Dim pToProc2 As ITopologicalOperator2
        Dim pFeatDS As IFeatureDataset
        Dim pGeoDS As IGeoDataset
        Dim pSpatialRef As ISpatialReference
        Dim pGeomWshSnapTo As IGeometry
        Dim iWshIDPnt As Integer
        Dim iWshFldIndex As Short
        Dim iWshAggFldIndex As Short

        With pSF
            .Geometry = pFeaturePnt.ShapeCopy
            .GeometryField = "SHAPE"
            .SpatialRel = esriSpatialRelEnum.esriSpatialRelWithin
        End With

        pFeatCurUnAgg = pWshFC.Search(pSF, False)
        pFeatUnAgg = pFeatCurUnAgg.NextFeature
        ' A Nothing result means the outlet lies in no unaggregated watershed.
        If pFeatUnAgg Is Nothing Then
            MergePolyFeature = Nothing
            Exit Function
        End If
        ' If the aggregated class has a DrainID field, the aggregated DrainID is matched against
        ' the unaggregated HydroID, and the ByRef sAggWshIDFld is overwritten with "DrainID" for
        ' the caller too. Otherwise the two passed-in field names are used.
        iWshAggFldIndex = pAggWshFC.FindField("DrainID") 'added in 4.2.11 to support standalone ids for aggr wshed
        If iWshAggFldIndex < 0 Then
            iWshAggFldIndex = pAggWshFC.FindField(sAggWshIDFld)
            iWshFldIndex = pWshFC.FindField(sWshIDFld)
        Else
            sAggWshIDFld = "DrainID"
            iWshFldIndex = pWshFC.FindField("HydroID")
        End If

        ' A null ID leaves iWshIDPnt at 0, and the query then asks for an ID of 0.
        If Not IsDBNull(pFeatUnAgg.Value(iWshFldIndex)) Then
            iWshIDPnt = pFeatUnAgg.Value(iWshFldIndex)
        End If

        pQF = New QueryFilter
        ' The ID is not quoted, so the field must be numeric. For example, HydroID 57 gives the
        ' clause "DrainID = 57".
        pQF.WhereClause = sAggWshIDFld & " = " & iWshIDPnt

        pFeatCurAgg = pAggWshFC.Search(pQF, False)
        pFeatureAgg = pFeatCurAgg.NextFeature
        If Not pFeatureAgg Is Nothing Then
            ' The spatial reference comes from the feature dataset when the aggregated class is
            ' inside one, and otherwise from the class itself.
            pFeatDS = pAggWshFC.FeatureDataset
            If pFeatDS Is Nothing Then
                pGeoDS = pAggWshFC
            Else
                pGeoDS = pFeatDS
            End If
            pSpatialRef = pGeoDS.SpatialReference

            'union
            pGeomWshSnapTo = pFeatureAgg.ShapeCopy
            pTopoUnAgg = pFeature.ShapeCopy
            pToProc2 = pTopoUnAgg
            ' Simplify failures are ignored. Both shapes are then given the same spatial reference
            ' and snapped to it, so the union works on one coordinate precision.
            On Error Resume Next
            pToProc2.IsKnownSimple = False
            pToProc2.Simplify()
            On Error GoTo ErrorHandler
            pTopoUnAgg.SpatialReference = pSpatialRef
            pTopoUnAgg.SnapToSpatialReference()
            pToProc2 = pGeomWshSnapTo
            On Error Resume Next
            pToProc2.IsKnownSimple = False
            pToProc2.Simplify()
            On Error GoTo ErrorHandler
            pGeomWshSnapTo.SpatialReference = pSpatialRef
            pGeomWshSnapTo.SnapToSpatialReference()
            ' pToProc2 now refers to the aggregated polygon, so the result is that polygon unioned
            ' with the delineated watershed.
            pTopoAgg = pToProc2.Union(pTopoUnAgg)

            MergePolyFeature = pTopoAgg
            Exit Function
        End If
        ' When no aggregated polygon carries the ID, the delineated polygon is returned unchanged.
        MergePolyFeature = pFeature.ShapeCopy
        Exit Function
' Any error shows a message and returns Nothing.
ErrorHandler:
        MsgBox("error" & Err.Description)
        MergePolyFeature = Nothing
        Exit Function
    End Function
    ''' <summary>
    ''' Snap point to river line grid based on distance, returns point on the grid if satisfies search distance criteria; if not returns
    ''' the same input point
    ''' </summary>
    ''' <param name="pInputPoint"></param>
    ''' <param name="pGridGeo">river line grid</param>
    ''' <param name="dSnapDistance">search distance</param>
    ''' <returns>snapped point if meets search distance criteria</returns>
    ''' <remarks></remarks>
    Public Shared Function SnapToGrid(ByRef pInputPoint As IPoint, ByRef pGridGeo As IGeoDataset, ByRef dSnapDistance As Double, ByRef pWS As IWorkspace, ByRef sDataset As String, ByRef pApp As IApplication, ByRef iOnRiver As Short) As IPoint
        On Error GoTo errorhandler

        Dim pConversionOp As IConversionOp = New RasterConversionOp
        Dim pRASAnaEnv As IRasterAnalysisEnvironment = pConversionOp
        ' Every stream grid cell is converted to a point feature in a temporary class named
        ' "StrPt" in pWS. The loop below then scans that class.
        Dim pGeoData As IGeoDataset = pConversionOp.RasterDataToPointFeatureData(pGridGeo, pWS, "StrPt")

        Dim pSnapPoint As IPoint = Nothing
        Dim pFC As IFeatureClass
        Dim pExistingPoint As IProximityOperator
        Dim pfeatCur As IFeatureCursor
        Dim pfeature As IFeature
        Dim pPoint As IPoint
        Dim pPointTmp As IPoint = New ESRI.ArcGIS.Geometry.Point
        Dim dDistance As Double
        Dim dDistanceToCheck As Double
        Dim dBaseDistance As Double
        Dim pDS As IDataset

        ' Get the output point of a conversion into a point feature class from a specified location. 
        dBaseDistance = dSnapDistance
        pExistingPoint = pInputPoint
        pFC = pGeoData
        pfeatCur = pFC.Search(Nothing, False)
        pfeature = pfeatCur.NextFeature
        ' dDistance starts at the snap distance, so only points strictly closer than it are kept,
        ' and each closer point replaces the previous one. With a distance of 100 and points at
        ' 120, 80 and 60, the point at 120 is rejected, 80 is taken, and then 60 replaces it. On
        ' ties, the first point found stays.
        dDistance = dSnapDistance
        While Not pfeature Is Nothing
            If Not pfeature.Shape.IsEmpty Then
                pPoint = pfeature.ShapeCopy
                ' Only X and Y are copied into one reused point before the distance is measured
                ' from the input point.
                pPointTmp.X = pPoint.X
                pPointTmp.Y = pPoint.Y
                dDistanceToCheck = pExistingPoint.ReturnDistance(pPointTmp)
                If dDistanceToCheck < dSnapDistance Then
                    If dDistanceToCheck < dDistance Then
                        dDistance = dDistanceToCheck
                        pSnapPoint = pfeature.ShapeCopy
                        'change to the found point
                    End If
                End If
            End If
            pfeature = pfeatCur.NextFeature
        End While
        ' The ByRef iOnRiver is set to 1 when a stream point was found within range and to 0 when
        ' the input point is returned unchanged.
        If pSnapPoint Is Nothing Then
            pSnapPoint = pInputPoint
            iOnRiver = 0
        Else
            iOnRiver = 1
        End If

        SnapToGrid = pSnapPoint
        pfeature = Nothing
        pSnapPoint = Nothing
        ' The cursor is released before the temporary class is deleted, so it no longer refers to
        ' that class.
        System.Runtime.InteropServices.Marshal.ReleaseComObject(pfeatCur)
        pfeatCur = Nothing
        pDS = pFC
        If pDS.CanDelete Then
            pDS.Delete()
        End If
        pfeatCur = Nothing
        pFC = Nothing
        Exit Function
' On error, the temporary class is deleted if it was created, a message is shown, and the result
' and iOnRiver are left unset.
errorhandler:
        If Not pFC Is Nothing Then
            pDS = pFC
            If pDS.CanDelete Then
                pDS.Delete()
            End If

        End If
        MsgBox(Err.Number & ", " & Err.Description)
    End Function

    ''' <summary>
    ''' Scans indices lRivmin to lRivmax of the array. Each entry that is not Nothing is itself
    ''' indexed, and its item 0 is compared with vId. The indices that match are returned, so if
    ''' entry 5 is {12, …} and vId is 12, then 5 is collected. An error falls through to the label
    ''' and returns Nothing.
    ''' </summary>
    Public Shared Function GetNextUp(ByRef vArrayNextDownNextUPIsDone() As Object, ByRef vId As Object, ByRef lRivmin As Integer, ByRef lRivmax As Integer) As Collection
        On Error GoTo errorhandler

        Dim iRivNo As Integer
        Dim cGetNextUp As New Collection

        For iRivNo = lRivmin To lRivmax
            If Not IsNothing(vArrayNextDownNextUPIsDone(iRivNo)) Then
                If vArrayNextDownNextUPIsDone(iRivNo)(0) = vId Then
                    cGetNextUp.Add(iRivNo)
                End If
            End If
        Next
        Return cGetNextUp
errorhandler:

    End Function

    ''' <summary>
    ''' Works only when the input is an IRaster. Any other input, or an error, reaches errorHandler
    ''' and returns Nothing.
    ''' </summary>
    Public Shared Function SetNewDefaultEnvironment(ByRef pGeoGrid As IGeoDataset) As IRasterAnalysisEnvironment
        'get cellsize and extent info for the processing environment
        On Error GoTo errorHandler

        Dim pWorkspace As IWorkspace = Nothing
        Dim pNewRasAnaEnv As IRasterAnalysisEnvironment
        Dim pRasPropGrid As IRasterProps
        Dim vCellSize As Object
        Dim pNewEnvelope As IEnvelope

        If TypeOf pGeoGrid Is IRaster Then

            pNewRasAnaEnv = New RasterAnalysis
            pRasPropGrid = pGeoGrid

            ' The mean X cell size is used, and a zero value leaves the cell size setting
            ' untouched.
            vCellSize = pRasPropGrid.MeanCellSize.X
            If vCellSize <> 0 Then
                pNewRasAnaEnv.SetCellSize(esriRasterEnvSettingEnum.esriRasterEnvValue, vCellSize)
            End If

            ' The output workspace is taken from the raster's first band.
            pWorkspace = DirectCast(DirectCast(pRasPropGrid, IRasterBandCollection).Item(0), IDataset).Workspace
            If Not pWorkspace Is Nothing Then
                pNewRasAnaEnv.OutWorkspace = pWorkspace
            End If

            'use the original extent
            If Not pRasPropGrid.Extent Is Nothing Then
                With pNewRasAnaEnv
                    .SetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, _
                    pRasPropGrid.Extent)
                End With
            End If
            If Not pRasPropGrid.SpatialReference Is Nothing Then
                pNewRasAnaEnv.OutSpatialReference = pRasPropGrid.SpatialReference
            End If

            ' Once this environment becomes the default, raster operators created afterwards pick
            ' up its cell size, extent, workspace and spatial reference.
            pNewRasAnaEnv.SetAsNewDefaultEnvironment()

            SetNewDefaultEnvironment = pNewRasAnaEnv
            Exit Function

        End If

errorHandler:
        SetNewDefaultEnvironment = Nothing

    End Function

    ''' <summary>
    ''' calls the populate gridid routine
    ''' </summary>
    ''' <param name="pApp"></param>
    ''' <param name="pEditor"></param>
    ''' <param name="oApLayer"></param>
    ''' <param name="pFeatureClassTo"></param>
    ''' <param name="sGridCode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CallPopulateHydroIDGridID(ByRef pApp As IApplication, ByRef pEditor As IEditor, ByRef oApLayer As ApLayer, ByRef pFeatureClassTo As IFeatureClass, ByRef sGridCode As String) As Integer

    End Function

    ''' <summary>
    ''' calls the populate gridid and drainid routine
    ''' </summary>
    ''' <param name="pApp"></param>
    ''' <param name="pEditor"></param>
    ''' <param name="oApLayer"></param>
    ''' <param name="pFeatureClassTo"></param>
    ''' <param name="sGridCode">resampled cells gridcode</param>
    ''' <returns> err.number</returns>
    ''' <remarks></remarks>
    Public Shared Function CallPopulateHydroIDGridIDDrainID(ByRef pApp As IApplication, ByRef pEditor As IEditor, ByRef oApLayer As ApLayer, ByRef pFeatureClassTo As IFeatureClass, ByRef sGridCode As String) As Integer
    End Function

    ''' <summary>
    ''' populates the HydroID field and gridID field
    ''' </summary>
    ''' <param name="pApp"></param>
    ''' <param name="pEditor"></param>
    ''' <param name="oLayer">the layer </param>
    ''' <param name="sGridCode">gridcode</param>
    ''' <param name="dArray">the unique ids </param>
    ''' <param name="lCount">the count of individual unique ids</param>
    ''' <returns>err.number</returns>
    ''' <remarks></remarks>
    Public Shared Function PopulateHydroIDGridID(ByRef pApp As IApplication, ByRef pEditor As IEditor, ByRef oLayer As ApLayer, ByRef sGridCode As String, ByRef dArray() As Double, ByRef lCount As Integer) As Integer

        Dim pFCTo As IFeatureClass
        Dim pWSTo As IWorkspace
        Dim pStepPro As IStepProgressor
        Dim IFeatureCursorTo As IFeatureCursor
        Dim pFeatureTo As IFeature
        Dim pApField As ApField
        Dim pApFields As ApFields
        Dim iIndexHydroID As Short
        Dim iIndexGridID As Short
        Dim iIndexGridCode As Short
        Dim pApFieldGridID As ApField
        Dim pApFieldHydroID As ApField
        Dim pMsgCollection As Collection
        Dim pTrackCancel As ITrackCancel
        Dim bStartedEdit As Boolean = False

        On Error GoTo errorhandler

        ' The target feature class and its workspace come from the layer, and the edit session
        ' below opens on that workspace.
        pFCTo = DirectCast(oLayer.pLayer, IFeatureLayer).FeatureClass
        pWSTo = DirectCast(pFCTo, IDataset).Workspace
        pStepPro = pApp.StatusBar.ProgressBar
        pStepPro.Show()
        ' The progress range is set only for a positive count. Otherwise the bar is shown with its
        ' existing range.
        If lCount > 0 Then
            pStepPro.MaxRange = lCount
            pStepPro.MinRange = 0
            pStepPro.StepValue = 1
            pStepPro.Position = 0
        End If
        pStepPro.Message = "Assigning HydroID and GridID for  " & pFCTo.AliasName

        Dim pMapCursor As IMouseCursor = New MouseCursor
        pMapCursor.SetCursor(2)
        pApp.StatusBar.Message(0) = "Assigning HydroID and GridID .."

        'see if field is populated based on featureclass field list not the apfieldlist
        pApFieldHydroID = oLayer.Fields.GetApFieldByTagName("HYDROID")
        ' A missing HydroID layer field is declared through ApFields, and AllFieldsOk is asked to
        ' add it. The index lookup further down confirms that the field exists.
        If pApFieldHydroID Is Nothing Then
            pApFields = New ApFields
            pApFieldHydroID = pApFields.Create("HYDROID", ApField.ApFieldMustExist.E_Check, esriFieldType.esriFieldTypeInteger, "HydroID", "HydroID", 8, 0, "HydroID", 0)
            pApFields.Add(pApFieldHydroID, pApFieldHydroID.Name)
            'refresh and see if the field was added
            Call ApConfigWork.apProgMgr.pUtils.AllFieldsOk(pApp, oLayer, pApFields, Nothing, "")
        End If

        ' GridID handling runs only when a grid code field name is given. An empty name leaves
        ' iIndexGridCode at 0, so no GridID values are copied.
        If sGridCode <> "" Then
            pApFieldGridID = oLayer.Fields.GetApFieldByTagName(FN_GRIDID)
            If pApFieldGridID Is Nothing Then
                pApFields = New ApFields
                pApFieldGridID = pApFields.Create(FN_GRIDID, ApField.ApFieldMustExist.E_Check, esriFieldType.esriFieldTypeInteger, "GridID", "GridID", 8, 0, "GridID", 0)
                pApFields.Add(pApFieldGridID, pApFieldGridID.Name)
                'refresh and see if the field was added
                Call ApConfigWork.apProgMgr.pUtils.AllFieldsOk(pApp, oLayer, pApFields, Nothing, "")
            End If
            iIndexGridID = pFCTo.FindField(pApFieldGridID.Name)
            If iIndexGridID < 0 Then
                pApFields = New ApFields
                pApFieldGridID = pApFields.Create(FN_GRIDID, ApField.ApFieldMustExist.E_Check, esriFieldType.esriFieldTypeInteger, "GridID", "GridID", 8, 0, "GridID", 0)
                pApFields.Add(pApFieldGridID, pApFieldGridID.Name)
                Call ApConfigWork.apProgMgr.pUtils.AllFieldsOk(pApp, oLayer, pApFields, Nothing, "")
            End If
            iIndexGridCode = pFCTo.FindField(sGridCode)
            'refresh and see if the field was added
            iIndexGridID = pFCTo.FindField(pApFieldGridID.Name)
            ' If GridID still cannot be found, the method shows a message, hides the progress bar
            ' and returns 0 without editing anything.
            If iIndexGridID < 0 Then
                MsgBox(pApFieldGridID.Name & " could not be found", , "Populate HydroID and GridID")
                pStepPro.Hide()
                Exit Function
            End If
        End If
        'recheck to make sure the fields exist
        iIndexHydroID = pFCTo.FindField(pApFieldHydroID.Name)
        If iIndexHydroID < 0 Then
            pApFields = New ApFields
            pApFieldHydroID = pApFields.Create("HYDROID", ApField.ApFieldMustExist.E_Check, esriFieldType.esriFieldTypeInteger, "HydroID", "HydroID", 8, 0, "HydroID", 0)
            pApFields.Add(pApFieldHydroID, pApFieldHydroID.Name)
            'refresh and see if the field was added
            Call ApConfigWork.apProgMgr.pUtils.AllFieldsOk(pApp, oLayer, pApFields, Nothing, "")
        End If
        iIndexHydroID = pFCTo.FindField(pApFieldHydroID.Name)
        ' A missing HydroID field goes to errorhandler with no runtime error, so the method
        ' returns -1.
        If iIndexHydroID < 0 Then GoTo errorhandler

        ' Editing starts only after both fields are confirmed. bStartedEdit tells the handler
        ' whether there is a session to abort.
        pEditor.StartEditing(pWSTo)
        pEditor.StartOperation()
        bStartedEdit = True

        IFeatureCursorTo = pFCTo.Search(Nothing, False)
        pFeatureTo = IFeatureCursorTo.NextFeature

        ' lCount is reset and reused as the index into dArray, so IDs are assigned in cursor
        ' order. With three features and dArray {101,102,103}, they get 101, 102 and 103. dArray
        ' needs at least one entry per feature, and on return the ByRef lCount holds the number of
        ' features written.
        lCount = 0
        pTrackCancel = New CancelTracker
        While Not pFeatureTo Is Nothing
            ' Each feature checks the cancel tracker. A cancel jumps to the handler with
            ' Err.Number 0, so the method returns -1 and the edits are discarded.
            If Not pTrackCancel.Continue Then GoTo errorhandler
            pFeatureTo.Value(iIndexHydroID) = dArray(lCount)
            ' GridID is copied from the grid code field only when that field's index is above 0.
            If iIndexGridCode > 0 Then
                pFeatureTo.Value(iIndexGridID) = pFeatureTo.Value(iIndexGridCode)
            End If
            pFeatureTo.Store()
            pFeatureTo = IFeatureCursorTo.NextFeature
            pStepPro.Step()
            lCount = lCount + 1
            pStepPro.Message = "Assigning HydroID and GridID " & lCount & ".. Hit Esc to Cancel"

        End While
        ' On success the operation is closed and the edits are saved. The return value is
        ' Err.Number, which is 0 on this path.
        pEditor.StopOperation("HydroIDGridID")
        pEditor.StopEditing(True)
        PopulateHydroIDGridID = Err.Number
        pStepPro.Hide()


        Exit Function
' The method returns the runtime error number, or -1 when it arrived here by GoTo without a
' runtime error.
errorhandler:
        PopulateHydroIDGridID = Err.Number
        If PopulateHydroIDGridID = 0 Then PopulateHydroIDGridID = -1

        If Not pStepPro Is Nothing Then pStepPro.Hide()
        ' The edit session is abandoned without saving only when this method started it and the
        ' editor is still editing.
        If bStartedEdit AndAlso pEditor.EditState = esriEditState.esriStateEditing Then
            pEditor.StopOperation("HydroIDGridID")
            pEditor.StopEditing(False)
        End If
    End Function

End Class
