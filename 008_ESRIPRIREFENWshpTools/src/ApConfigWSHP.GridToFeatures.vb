' Wraps ArcGIS Spatial Analyst and geoprocessing calls for the watershed tools: turning rasters
' into polygon, line or stream features, dissolving a layer into a new feature class, finding and
' naming graphic elements, and delineating a watershed from a point. Apart from the help file name
' set once in the shared constructor, the functions share no state, and each one creates its own
' operator objects. Delineation snaps the point, extracts it from the flow direction raster,
' builds the watershed raster, turns it into polygons and unions them, then converts the pour
' point to features. It returns the geometries in a dCollection and deletes its temporary
' datasets. Some functions return Nothing without a message on failure, while others show a
' message box.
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
Partial Public Class ApConfigWSHP
    Inherits ApConfig

    ''' <summary>
    ''' The name of the help file.
    ''' </summary>

    Shared Sub New()
        ' Runs once before any shared member of the class is used, so the help file name is
        ' already set when other code reads it.
        mHelpFileName = "ARCHYDRO.chm"
    End Sub


    Public Shared Function GridToPolygon(ByRef pGeoIn As IGeoDataset, ByRef pWS As IWorkspace, ByRef sName As String, ByRef sWeeding As Boolean) As IGeoDataset
        Try
            'Start by creating a raster conversion object
            Dim pRasConv As IConversionOp
            Dim pFeatGeo As IGeoDataset

            pRasConv = New RasterConversionOp
            ' Writes a polygon feature class named sName into pWS, with sWeeding passed as the
            ' weeding flag; the returned dataset is that new feature class.
            pFeatGeo = pRasConv.RasterDataToPolygonFeatureData(pGeoIn, pWS, sName, sWeeding)
            Return pFeatGeo
        Catch ex As Exception
            ' Failures print only to debug output and return Nothing, so callers must test the
            ' result before using it.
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
            ' Writes polyline features named sName into pWS through the general conversion call.
            pFeatGeo = pRasConv.ToFeatureData(pGeoIn, esriGeometryType.esriGeometryPolyline, pWS, sName)

            Return pFeatGeo
        Catch ex As Exception
            ' Any exception gives Nothing with no message.
            Return Nothing
        End Try
    End Function


    Public Shared Function StreamToFeature(ByRef pGeoIn As IGeoDataset, ByRef pGeoFD As IGeoDataset, ByRef sWeeding As Boolean) As IGeoDataset
        Try
            Dim pHydOp As IHydrologyOp
            pHydOp = New RasterHydrologyOp
            Dim pStreamFeat As IGeoDataset
            ' Traces stream cells of pGeoIn along the flow directions in pGeoFD to build linear
            ' features; failures return Nothing silently.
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

        ' The output name describes a simple feature class whose shape field is "Shape" and whose
        ' geometry type matches the input, so polygons dissolve into polygons.
        pFCName = New FeatureClassName
        With pFCName
            .FeatureType = esriFeatureType.esriFTSimple
            .ShapeFieldName = "Shape"
            .ShapeType = pInFC.ShapeType

        End With
        pWSName = New WorkspaceName
        ' The factory ProgID follows the workspace type: local database uses the file geodatabase
        ' factory for a .gdb path and Access otherwise, file system uses shapefile, remote uses SDE.
        ' The output is written at the input workspace's path.
        If (pWS.WorkspaceFactory.WorkspaceType = esriWorkspaceType.esriLocalDatabaseWorkspace) Then
            pWSName.WorkspaceFactoryProgID = If(LCase(pWS.PathName).EndsWith(".gdb"), "esriDataSourcesGDB.FileGDBWorkspaceFactory.1", "esriDataSourcesGDB.AccessWorkspaceFactory.1")
        End If
        If (pWS.WorkspaceFactory.WorkspaceType = esriWorkspaceType.esriFileSystemWorkspace) Then
            pWSName.WorkspaceFactoryProgID = "esriDataSourcesFile.ShapefileWorkspaceFactory.1"
        End If
        If (pWS.WorkspaceFactory.WorkspaceType = esriWorkspaceType.esriRemoteDatabaseWorkspace) Then
            pWSName.WorkspaceFactoryProgID = "esriDataSourcesGDB.SdeWorkspaceFactory.1"
        End If
        pWSName.PathName = pWS.PathName
        pOutDstName = pFCName
        ' The dissolved output is named sOutputName and created in the same workspace the caller
        ' passed in.
        pOutDstName.Name = sOutputName
        pOutDstName.WorkspaceName = pWSName

        pBasicGP = New BasicGeoprocessor
        ' Merges input features that share a dissolveField value into single features, and
        ' SummaryFields lists the attributes carried into the output table.
        pOutTable = pBasicGP.Dissolve(pInTable, False, dissolveField, SummaryFields, pOutDstName)
        pOutFC = CType(pOutTable, IFeatureClass)
        If pOutFC Is Nothing Then
            MsgBox("IFeatureClass QI Failed")
            ' Exit Function here returns the function's default value, Nothing, just as the error
            ' path does.
            Exit Function
        End If

        ' The new layer is only created and returned, not added to any map; it is named after the
        ' output class alias.
        pFeatLayer = New FeatureLayer
        pFeatLayer.FeatureClass = pOutFC
        pFeatLayer.Name = pOutFC.AliasName

        Return pFeatLayer
errorhandler:
        MsgBox("error" & Err.Description)
        Return Nothing
    End Function

    Public Shared Function DeleteElementsByName(ByRef pGraphContainer As IGraphicsContainer, ByRef sName As String)
        On Error GoTo errorhandler
        Dim pElement As IElement
        ' Starts enumeration at the first element so the scan covers the whole container.
        pGraphContainer.Reset()
        pElement = pGraphContainer.Next
        Dim pEleProp As IElementProperties
        Do Until pElement Is Nothing
            pEleProp = CType(pElement, IElementProperties)

            ' UCase on both sides makes the name match case-insensitive.
            If UCase(pEleProp.Name) = UCase(sName) Then
                pGraphContainer.DeleteElement(pElement)
                ' Deleting changes the container during enumeration, so the scan restarts from the
                ' top; this keeps going until every element with the name is removed.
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
        ' Sets the name that DeleteElementsByName later compares against.
        pEleProp.Name = sName
        Exit Function

errorhandler:
        MsgBox("error" & Err().Description)
    End Function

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
        ' All later steps use the point returned by SnapToGrid, which receives the stream grid and
        ' dSnapDist, and not the original point.
        Dim newPnt As IPoint = SnapToGrid(m_pPoint, pGeoStreamGrid, dSnapDist, pWS, sDataset, m_App, 0)
        Dim iPnts As IPoint = newPnt
        Dim pMPnt As IPointCollection
        'build an output name
        Dim sOutputName As String

        pMPnt = New Multipoint
        pMPnt.AddPoint(iPnts)
        ' Keeps the flow direction values only at the pour point's cell, and that raster becomes
        ' the source for the watershed.
        pAccumLayer = pRasterExtractOp.Points(pGeoFlowDir, pMPnt)

        Dim pHydOp As IHydrologyOp
        pHydOp = New RasterHydrologyOp
        Dim pWshGridGeoDataset As IGeoDataset

        ' Marks every cell whose flow drains to the source cell, which gives the upstream area as
        ' a raster.
        pWshGridGeoDataset = pHydOp.Watershed(pGeoFlowDir, pAccumLayer)

        Dim pRasConv As IConversionOp
        Dim pWshFeatDS As IDataset
        pRasConv = New RasterConversionOp
        ' A unique layer name stops the temporary dataset from clashing with existing layers.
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
        ' The loop keeps a running union of every polygon part. With parts A, B and C, iUnion
        ' becomes A, then A∪B, then A∪B∪C, and pPoly ends on C, whose in-memory Shape holds the
        ' full union.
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
        ' If the conversion produced no features, pPoly is Nothing, this line raises an error, and
        ' control goes to errorhandler.
        pPointOut = pPoly.ShapeCopy
        dColl1.SetValue(pPointOut, "PourWsh")

        Dim pFeatPntDS As IDataset
        Dim pPointFC As IFeatureClass

        sOutputName = ApConfigWork.apProgMgr.pUtils.GetUniqueLayerName("PourPntTemp", m_App)
        ' Turns the pour-point raster into point features so its location can be returned as
        ' geometry.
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
            ' Each point geometry goes into dColl1 under the key "PourPnt", next to "PourWsh".
            dColl1.SetValue(pPointGeom, "PourPnt")
            pFeatPoint = pFcur2.NextFeature
        Loop

        ' The return value is set first and the error handler is skipped, so cleanup below runs on
        ' both the success and the error path.
        WshDelineateFromPoint = dColl1
        GoTo Outta_Here
errorhandler:
        WshDelineateFromPoint = Nothing
        MsgBox(Err.Number & " " & Err.Description)
Outta_Here:
        pFcur2 = Nothing
        pFCur = Nothing
        ' Clearing dColl1 releases only the local reference, because the return value already
        ' holds the collection.
        dColl1 = Nothing
        pFeat = Nothing
        pPointOut = Nothing
        pPointGeom = Nothing
        ' Handles pending messages before the temporary datasets are deleted.
        System.Windows.Forms.Application.DoEvents()

        ' The temporary outputs are deleted here, and the returned geometries survive because they
        ' were taken with ShapeCopy.
        If Not pWshFeatDS Is Nothing Then
            If pWshFeatDS.CanDelete Then pWshFeatDS.Delete()
        End If
        If Not pFeatPntDS Is Nothing Then
            If pFeatPntDS.CanDelete Then pFeatPntDS.Delete()
        End If
    End Function

End Class
