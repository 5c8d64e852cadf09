Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Analyst3D
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.ArcCatalog
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.PRIREFEN.ApFramework

<CLSCompliant(False)> _
Public Class ApConfigWSHP
    Inherits ApConfig

    ''' <summary>
    ''' The name of the help file.
    ''' </summary>

    Shared Sub New()
        mHelpFileName = "ARCHYDRO.chm"
    End Sub


    Public Shared Function GridToPolygon(ByRef pGeoIn As IGeoDataset, ByRef pWS As IWorkspace, ByRef sName As String, ByRef sWeeding As Boolean) As IGeoDataset
        Try
            'Start by creating a raster conversion object
            Dim pRasConv As IConversionOp
            Dim pFeatGeo As IGeoDataset

            pRasConv = New RasterConversionOp
            pFeatGeo = pRasConv.RasterDataToPolygonFeatureData(pGeoIn, pWS, sName, sWeeding)
            Return pFeatGeo
        Catch ex As Exception
            ' Any failure only prints to debug output and returns Nothing.
            Debug.Print(ex.Message)
            Return Nothing
        End Try
    End Function

    Public Shared Function GridToLine(ByRef pGeoIn As IGeoDataset, ByRef pWS As IWorkspace, ByRef sName As String, ByRef sZeroAsBackground As Boolean, ByRef sWeeding As Boolean, ByRef sMinDangle As Object) As IGeoDataset
        Try
            'Start by creating a raster conversion object
            Dim pRasConv As IConversionOp
            Dim pFeatGeo As IGeoDataset

            pRasConv = New RasterConversionOp
            pFeatGeo = pRasConv.ToFeatureData(pGeoIn, esriGeometryType.esriGeometryPolyline, pWS, sName)

            Return pFeatGeo
        Catch ex As Exception
            ' Any failure returns Nothing without reporting it.
            Return Nothing
        End Try
    End Function


    Public Shared Function StreamToFeature(ByRef pGeoIn As IGeoDataset, ByRef pGeoFD As IGeoDataset, ByRef sWeeding As Boolean) As IGeoDataset
        Try
            Dim pHydOp As IHydrologyOp
            pHydOp = New RasterHydrologyOp
            Dim pStreamFeat As IGeoDataset
            ' False asks for stream lines without simplification.
            pStreamFeat = pHydOp.StreamToFeature(pGeoIn, pGeoFD, False)
            Return pStreamFeat
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Shared Function DissolveFeatures( _
        ByRef pLayer As IFeatureLayer, _
        ByRef pWS As IWorkspace, _
        ByRef dissolveField As String, _
        ByRef SummaryFields As String, _
        ByRef sOutputName As String) As IFeatureLayer
        On Error GoTo errorhandler
        Dim pOutFC As IFeatureClass
        Dim pInFC As IFeatureClass
        Dim pInTable As ITable
        Dim pBasicGP As IBasicGeoprocessor
        Dim pOutTable As ITable
        Dim pOutDstName As IDatasetName
        Dim pFCName As IFeatureClassName
        Dim pWSName As IWorkspaceName
        'sets up a featurelayer variable
        Dim pFeatLayer As IFeatureLayer

        'set up a query table
        pInTable = CType(pLayer, ITable)

        pInFC = pLayer.FeatureClass
        If pInTable Is Nothing Then
            Return Nothing
        End If

        pFCName = New FeatureClassName
        With pFCName
            .FeatureType = esriFeatureType.esriFTSimple
            .ShapeFieldName = "Shape"
            .ShapeType = pInFC.ShapeType

        End With
        pWSName = New WorkspaceName
        ' The factory ProgID follows the workspace type: local database uses Access, file system
        ' uses shapefile, remote uses SDE. The output is written at the input workspace's path.
        If (pWS.WorkspaceFactory.WorkspaceType = esriWorkspaceType.esriLocalDatabaseWorkspace) Then
            pWSName.WorkspaceFactoryProgID = "esriDataSourcesGDB.AccessWorkspaceFactory.1"
        End If
        If (pWS.WorkspaceFactory.WorkspaceType = esriWorkspaceType.esriFileSystemWorkspace) Then
            pWSName.WorkspaceFactoryProgID = "esriDataSourcesFile.ShapefileWorkspaceFactory.1"
        End If
        If (pWS.WorkspaceFactory.WorkspaceType = esriWorkspaceType.esriRemoteDatabaseWorkspace) Then
            pWSName.WorkspaceFactoryProgID = "esriDataSourcesGDB.SdeWorkspaceFactory.1"
        End If
        pWSName.PathName = pWS.PathName
        pOutDstName = pFCName
        pOutDstName.Name = sOutputName
        pOutDstName.WorkspaceName = pWSName

        pBasicGP = New BasicGeoprocessor
        ' False dissolves all features of the layer, not only the selected ones.
        pOutTable = pBasicGP.Dissolve(pInTable, False, dissolveField, SummaryFields, pOutDstName)
        pOutFC = CType(pOutTable, IFeatureClass)
        If pOutFC Is Nothing Then
            MsgBox("IFeatureClass QI Failed")
            ' Leaving here returns Nothing after the message.
            Exit Function
        End If

        pFeatLayer = New FeatureLayer
        pFeatLayer.FeatureClass = pOutFC
        ' The layer takes the alias of the output class as its name.
        pFeatLayer.Name = pOutFC.AliasName

        Return pFeatLayer
' Any error shows a message and returns Nothing; the success path returns before reaching this
' label.
errorhandler:
        MsgBox("error" & Err.Description)
        Return Nothing
    End Function

    ''' <summary>
    ''' Errors are shown in a message box and not raised to the caller.
    ''' </summary>
    Public Shared Function DeleteElementsByName(ByRef pGraphContainer As IGraphicsContainer, ByRef sName As String)
        On Error GoTo errorhandler
        Dim pElement As IElement
        pGraphContainer.Reset()
        pElement = pGraphContainer.Next
        Dim pEleProp As IElementProperties
        Do Until pElement Is Nothing
            pEleProp = CType(pElement, IElementProperties)

            ' The name comparison ignores case.
            If UCase(pEleProp.Name) = UCase(sName) Then
                pGraphContainer.DeleteElement(pElement)
                ' Restarts enumeration from the first element after each deletion, so every
                ' element whose name matches is removed.
                pGraphContainer.Reset()
            End If

            pElement = pGraphContainer.Next
        Loop
        Exit Function
errorhandler:
        MsgBox("error" & Err().Description)
    End Function


    Public Shared Function SetElementName(ByRef pElement As IElement, ByRef sName As String)
        On Error GoTo errorhandler
        Dim pEleProp As IElementProperties
        pEleProp = CType(pElement, IElementProperties)
        pEleProp.Name = sName
        Exit Function

errorhandler:
        MsgBox("error" & Err().Description)
    End Function

    ''' <summary>
    ''' Returns a collection holding the watershed polygon under "PourWsh" and the pour point under
    ''' "PourPnt". On error it returns Nothing after a message.
    ''' </summary>
    Public Shared Function WshDelineateFromPoint( _
    ByRef pWS As IWorkspace, _
    ByRef sDataset As String, _
    ByRef pGeoFlowDir As IGeoDataset, _
    ByRef pGeoStreamGrid As IGeoDataset, _
    ByRef m_pPoint As IPoint, _
    ByRef m_App As IMxApplication, _
    ByRef dSnapDist As Double) As dCollection
        'Watershed Delineation
        On Error GoTo errorhandler

        Dim pAccumLayer As IGeoDataset

        'delineate watershed

        Dim pRasterExtractOp As IExtractionOp
        pRasterExtractOp = New RasterExtractionOp
        ' Snapping is always called here, with 0 as the last argument, even when dSnapDist is 0.
        Dim newPnt As IPoint = SnapToGrid(m_pPoint, pGeoStreamGrid, dSnapDist, pWS, sDataset, m_App, 0)
        Dim iPnts As IPoint = newPnt
        Dim pMPnt As IPointCollection
        'build an output name
        Dim sOutputName As String

        pMPnt = New Multipoint
        pMPnt.AddPoint(iPnts)
        ' The extracted raster has a value only at the single point cell and serves as the pour
        ' point for Watershed.
        pAccumLayer = pRasterExtractOp.Points(pGeoFlowDir, pMPnt)

        Dim pHydOp As IHydrologyOp
        pHydOp = New RasterHydrologyOp
        Dim pWshGridGeoDataset As IGeoDataset

        pWshGridGeoDataset = pHydOp.Watershed(pGeoFlowDir, pAccumLayer)

        Dim pRasConv As IConversionOp
        Dim pWshFeatDS As IDataset
        pRasConv = New RasterConversionOp
        ' Unique names keep the temporary outputs from clashing with layers already in the map.
        sOutputName = ApConfigWork.apProgMgr.pUtils.GetUniqueLayerName("PourWshTemp", m_App)
        pWshFeatDS = pRasConv.RasterDataToPolygonFeatureData(pWshGridGeoDataset, pWS, sOutputName, False)

        Dim pWshFC As IFeatureClass = CType(pWshFeatDS, IFeatureClass)
        Dim pFCur As IFeatureCursor = pWshFC.Search(Nothing, False)


        'make watershed polygon
        Dim pFeat As IFeature
        Dim pPoly As IFeature
        Dim iFeatCnt As Integer
        Dim pFeatPoly As IGeometry
        Dim iUnion, iBndUnion As IGeometry
        ' Each feature's in-memory Shape is replaced by the running union and never stored. After
        ' the loop, pPoly is the last feature and holds the union of all polygons, e.g. A, then
        ' A∪B, then A∪B∪C. With no features, pPoly stays Nothing and ShapeCopy below raises an
        ' error.
        iFeatCnt = 1
        pFeat = pFCur.NextFeature
        Do Until pFeat Is Nothing
            If pFeat Is Nothing Then Exit Do
            pFeatPoly = pFeat.ShapeCopy
            If iFeatCnt = 1 Then
                iBndUnion = pFeatPoly
                iUnion = iBndUnion
            Else
                iUnion = CType(iBndUnion, ITopologicalOperator).Union(pFeatPoly)
                iBndUnion = iUnion
            End If
            iFeatCnt = iFeatCnt + 1
            pFeat.Shape = iUnion
            pPoly = pFeat
            pFeat = pFCur.NextFeature
        Loop


        Dim dColl1 As dCollection = New dCollection()

        Dim pPointOut As IGeometry
        pPointOut = pPoly.ShapeCopy
        dColl1.SetValue(pPointOut, "PourWsh")

        Dim pFeatPntDS As IDataset
        Dim pPointFC As IFeatureClass

        sOutputName = ApConfigWork.apProgMgr.pUtils.GetUniqueLayerName("PourPntTemp", m_App)
        pFeatPntDS = pRasConv.RasterDataToPointFeatureData(pAccumLayer, pWS, sOutputName)
        pPointFC = CType(pFeatPntDS, IFeatureClass)
        Dim pFcur2 As IFeatureCursor = pPointFC.Search(Nothing, False)

        Dim pFeatPoint As IFeature

        Dim dColl2 As dCollection
        Dim pPointGeom As IGeometry

        dColl2 = New dCollection()
        pFeatPoint = pFcur2.NextFeature
        Do Until pFeatPoint Is Nothing
            pPointGeom = pFeatPoint.ShapeCopy
            ' Every pour point is written under the same key "PourPnt".
            dColl1.SetValue(pPointGeom, "PourPnt")
            pFeatPoint = pFcur2.NextFeature
        Loop

        WshDelineateFromPoint = dColl1
        GoTo Outta_Here
errorhandler:
        WshDelineateFromPoint = Nothing
        MsgBox(Err.Number & " " & Err.Description)
Outta_Here:
        pFcur2 = Nothing
        pFCur = Nothing
        ' Clearing dColl1 here does not affect the caller, because the return value was already
        ' assigned.
        dColl1 = Nothing
        pFeat = Nothing
        pPointOut = Nothing
        pPointGeom = Nothing
        System.Windows.Forms.Application.DoEvents()

        ' Temporary polygon and point classes are deleted on both the success and the error path.
        If Not pWshFeatDS Is Nothing Then
            If pWshFeatDS.CanDelete Then pWshFeatDS.Delete()
        End If
        If Not pFeatPntDS Is Nothing Then
            If pFeatPntDS.CanDelete Then pFeatPntDS.Delete()
        End If
    End Function
    ''' <summary>
    ''' Like WshDelineateFromPoint, with optional snapping and an optional merge into the aggregate
    ''' watershed. Returns Nothing on error.
    ''' </summary>
    Public Shared Function WshDelineateFromPointAndAggWsh( _
 ByRef pWS As IWorkspace, _
 ByRef sDataset As String, _
 ByRef pGeoFlowDir As IGeoDataset, _
 ByRef pGeoStreamGrid As IGeoDataset, _
 ByRef m_pPoint As IPoint, _
 ByRef m_App As IMxApplication, _
 ByRef pWshFC As IFeatureClass, _
 ByRef pAggWshFC As IFeatureClass, _
 ByRef sWshIDFld As String, _
 ByRef sAggWshIDFld As String, _
 ByRef dSnapDist As Double, _
 ByRef iOnRiver As Short) As dCollection

        'Watershed Delineation with Point Snap and aggregate under Agg wsh layer
        On Error GoTo errorhandler

        Dim pAccumLayer As IGeoDataset

        'delineate watershed
        Dim pRasterExtractOp As IExtractionOp
        pRasterExtractOp = New RasterExtractionOp
        Dim iPnts As IPoint

        ' A snap distance of 0 uses the clicked point as given and skips SnapToGrid.
        If dSnapDist = 0 Then
            iPnts = m_pPoint
        Else
            Dim newPnt As IPoint = SnapToGrid(m_pPoint, pGeoStreamGrid, dSnapDist, pWS, sDataset, m_App, iOnRiver)
            iPnts = newPnt
        End If

        Dim pMPnt As IPointCollection
        pMPnt = New Multipoint
        pMPnt.AddPoint(iPnts)
        pAccumLayer = pRasterExtractOp.Points(pGeoFlowDir, pMPnt)

        Dim pHydOp As IHydrologyOp
        pHydOp = New RasterHydrologyOp
        Dim pWshGridGeoDataset As IGeoDataset
        pWshGridGeoDataset = pHydOp.Watershed(pGeoFlowDir, pAccumLayer)

        '
        'Convert the watershed grid to a feature.  Polygon to Raster looses the
        'precision of the grid cell to cell boudaries, while the
        'raster to polygon conversion does not.
        '

        Dim sOutputName As String
        Dim pRasConv As IConversionOp
        Dim pWshFeatDS As IDataset

        'send the grid layer to polygon, then to a feature class
        pRasConv = New RasterConversionOp
        sOutputName = ApConfigWork.apProgMgr.pUtils.GetUniqueLayerName("TempPoly", m_App)
        pWshFeatDS = pRasConv.RasterDataToPolygonFeatureData(pWshGridGeoDataset, pWS, sOutputName, False)

        Dim pWshTempFC As IFeatureClass = CType(pWshFeatDS, IFeatureClass)
        Dim pFeatPntDS As IDataset
        Dim pPointFC As IFeatureClass

        Dim sPntOutput As String
        sPntOutput = ApConfigWork.apProgMgr.pUtils.GetUniqueLayerName("TempPnt", m_App)
        pFeatPntDS = pRasConv.RasterDataToPointFeatureData(pAccumLayer, pWS, sPntOutput)
        pPointFC = CType(pFeatPntDS, IFeatureClass)

        Dim dColl17 As dCollection = New dCollection()
        'Get the field for the grid code
        Dim iGridCodeIdx As Short
        iGridCodeIdx = pWshTempFC.FindField("GRIDCODE")

        Dim pFCur As IFeatureCursor
        Dim pFeat As IFeature
        Dim pPOly As IFeature
        pFCur = pWshTempFC.Search(Nothing, False)
        pFeat = pFCur.NextFeature
        'Create a new watershed polygon base on the Snaped point
        Dim pFeatPoly As IGeometry, pUnionPoly As IGeometry
        Dim iFeatCnt As Integer
        ' Same running union as in WshDelineateFromPoint: pPOly ends as the last feature, holding
        ' every polygon merged.
        iFeatCnt = 1
        While Not pFeat Is Nothing
            Dim pTopoOp2 As ITopologicalOperator2
            If Not pFeat Is Nothing Then
                pTopoOp2 = CType(pFeat.ShapeCopy, ITopologicalOperator2)
                pFeatPoly = pFeat.ShapeCopy
                If iFeatCnt = 1 Then
                    pUnionPoly = pFeatPoly
                    pFeatPoly = pUnionPoly
                Else
                    pUnionPoly = CType(pUnionPoly, ITopologicalOperator).Union(pFeatPoly)
                    pFeatPoly = pUnionPoly
                End If
            End If
            iFeatCnt = iFeatCnt + 1
            pFeat.Shape = pFeatPoly
            pPOly = pFeat
            pFeat = pFCur.NextFeature
        End While
        pFCur = Nothing

        'query the pour point by its grid code
        Dim pQFilt2 As IQueryFilter

        pQFilt2 = New QueryFilter
        Dim iGridCode As Integer
        ' GRIDCODE of the last polygon feature read is matched against GRID_CODE in the point
        ' class. If no point matches, no "PourWSh" entry is added and only the pour points are
        ' returned.
        iGridCode = pPOly(iGridCodeIdx)
        pQFilt2.WhereClause = "GRID_CODE = " & iGridCode & ""

        Dim pFCur2 As IFeatureCursor
        pFCur2 = pPointFC.Search(pQFilt2, False)
        Dim pFeatPoint As IFeature
        Dim pPointGeom As IGeometry
        Dim pMergedFeatPoly As IGeometry
        pFeatPoint = pFCur2.NextFeature
        If Not pFeatPoint Is Nothing Then
            'Merge the polygon to the related watershed
            If iOnRiver = 1 Then
                'merge to the polygon feature acoording to the branching grid
                pMergedFeatPoly = MergePolyFeature(pWshFC, pAggWshFC, pPOly, pFeatPoint, sWshIDFld, sAggWshIDFld)
            Else
                pMergedFeatPoly = pPOly.ShapeCopy
            End If


            'Simplify the merged polygon
            Dim pSFD As ISpatialReference = pMergedFeatPoly.SpatialReference
            ' This changes the spatial reference object itself: the XY resolution becomes 250
            ' times coarser before Simplify, and the original units are put back right after it.
            ' For example, units of 10000 give 40, and units of 100 give 0.4, which is raised to
            ' 1.
            Dim dXora, dYora, dXYScale As Double
            pSFD.GetFalseOriginAndUnits(dXora, dYora, dXYScale)
            Dim pArea As IArea
            Dim dScale As Double = dXYScale / 250

            If dScale < 1 Then dScale = 1
            pSFD.SetFalseOriginAndUnits(dXora, dYora, dScale)
            Dim pFeaPolyTopo As ITopologicalOperator2 = CType(pMergedFeatPoly, ITopologicalOperator2)
            pArea = CType(pFeaPolyTopo, IArea)
            pFeaPolyTopo.IsKnownSimple_2 = False
            pFeaPolyTopo.Simplify()
            ' This must run before the polygon is used anywhere else, so that later geometries
            ' keep the original resolution.
            pSFD.SetFalseOriginAndUnits(dXora, dYora, dXYScale)


            If Not pMergedFeatPoly Is Nothing Then
                ' Stores the same geometry object as pMergedFeatPoly. The key is spelled "PourWSh"
                ' here, unlike "PourWsh" in WshDelineateFromPoint.
                dColl17.SetValue(pFeaPolyTopo, "PourWSh")

            End If
        End If
        pFCur = Nothing
        ' All pour points are added under "PourPnt", not only the one matched by grid code.
        pFCur2 = pPointFC.Search(Nothing, False)
        pFeatPoint = pFCur2.NextFeature
        Do Until pFeatPoint Is Nothing
            pPointGeom = pFeatPoint.ShapeCopy
            dColl17.SetValue(pPointGeom, "PourPnt")
            pFeatPoint = pFCur2.NextFeature
        Loop

        WshDelineateFromPointAndAggWsh = dColl17
        GoTo Outta_Here

errorhandler:
        WshDelineateFromPointAndAggWsh = Nothing
        MsgBox(Err.Number & " " & Err.Description)
Outta_Here:
        pFCur2 = Nothing
        pFCur = Nothing
        dColl17 = Nothing
        pFeat = Nothing
        pPointGeom = Nothing
        pMergedFeatPoly = Nothing
        System.Windows.Forms.Application.DoEvents()

        If Not pWshFeatDS Is Nothing Then
            If pWshFeatDS.CanDelete Then pWshFeatDS.Delete()
        End If
        If Not pFeatPntDS Is Nothing Then
            If pFeatPntDS.CanDelete Then pFeatPntDS.Delete()
        End If
    End Function

End Class
