' Provides shared hydrology helpers: merging a feature's polygon with an aggregated catchment
' found through a point, giving ApLayer entries a layer from the map or from workspaces, copying
' one row into another table, clipping a raster by a polygon, and creating a polygon shapefile.
' MergePolyShape runs a spatial query, then an attribute query on the matching ID, and unions the
' two polygons. SetpLayer4ApLayers walks an ApLayers collection and gives each unresolved entry a
' layer: from the map first, then the local workspaces, then the global ones. CreateShapefile gets
' its workspace from CreateShapeWorkspace. MergePolyShape releases its COM cursors and filters in
' a Finally block, and ExtractRaster clears temporary data in one.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesFile

Partial Public Class ApHydroConfig
    Inherits ApConfig

    ''' <summary>
    ''' Returns pFeature's polygon, unioned with the aggregated catchment whose ID matches the
    ''' catchment that contains pFeaturePnt. If no catchment contains the point, or an exception
    ''' occurs, strMsg is set and the result is Nothing. If sWshIDFld is not a field of pWshFC, no
    ''' branch assigns the result, so Nothing comes back with strMsg untouched.
    ''' </summary>
    Public Shared Function MergePolyShape(ByVal pWshFC As IFeatureClass, _
                                        ByVal pAggWshFC As IFeatureClass, _
                                          ByVal pFeature As IFeature, _
                                          ByVal pFeaturePnt As IFeature, _
                                          ByVal sWshIDFld As String, ByVal sAggWshIDFld As String, _
                                          ByRef strMsg As String) As IGeometry
        ' One cursor variable serves both searches, and the Finally block releases whichever
        ' cursor it holds last.
        Dim pFCursor As IFeatureCursor
        Dim pSpFilter As ESRI.ArcGIS.Geodatabase.ISpatialFilter
        Dim pQFilter As IQueryFilter
        Try
            'Find the Inc Watershed Polygon
            'only ONE feature should satisfy
            'Find all wsheds that intersects 
            pSpFilter = New ESRI.ArcGIS.Geodatabase.SpatialFilter
            With pSpFilter
                ' The point's shape is the query geometry, so with Contains a catchment polygon
                ' matches when it contains the point.
                .Geometry = pFeaturePnt.Shape
                .GeometryField = pWshFC.ShapeFieldName
                .SpatialRel = ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum.esriSpatialRelContains
            End With
            pFCursor = pWshFC.Search(pSpFilter, False)
            Dim pFeatChk As IFeature
            ' Only the first matching catchment is read; any further matches are ignored.
            pFeatChk = pFCursor.NextFeature
            If pFeatChk Is Nothing Then
                strMsg = "No catchment found."
                Return Nothing
            End If
            'added 7/29/09
            If Not pFCursor Is Nothing Then
                ' Released here because pFCursor is reassigned to the aggregate search below;
                ' otherwise this first cursor would never reach the release in Finally.
                Marshal.ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If
            Dim idx As Integer = pWshFC.FindField(sWshIDFld)
            Dim lWSHID As Long
            If idx >= 0 Then
                ' A null or non-numeric ID leaves lWSHID at its default 0, so the aggregate query
                ' then looks for ID 0.
                If IsNumeric(pFeatChk.Value(idx)) Then
                    lWSHID = pFeatChk.Value(idx)
                End If
                pQFilter = New QueryFilter
                ' The ID is concatenated without quotes, so sAggWshIDFld must be numeric; for
                ' example, catchment ID 42 with field AGGID gives the clause AGGID = 42.
                pQFilter.WhereClause = sAggWshIDFld & " = " & lWSHID
                pFCursor = pAggWshFC.Search(pQFilter, False)
                ' Only the first aggregate row with that ID is used.
                Dim pAggFeat As IFeature = pFCursor.NextFeature
                If Not pAggFeat Is Nothing Then
                    'they share IDs, so use polygons and not areas.
                    Dim fds As IFeatureDataset = pAggWshFC.FeatureDataset
                    Dim ds As IGeoDataset
                    ' A class inside a feature dataset takes the dataset's spatial reference; a
                    ' standalone class is read as its own geo dataset.
                    If Not fds Is Nothing Then
                        ds = fds
                    Else
                        ds = pAggWshFC
                    End If
                    Dim spref As ISpatialReference = ds.SpatialReference
                    Dim geoCol As IGeometryCollection
                    Dim GeoBag As IGeometryBag
                    GeoBag = New GeometryBag
                    ' Both shapes are gathered in a bag that carries the aggregate class's spatial
                    ' reference before the union.
                    GeoBag.SpatialReference = spref
                    geoCol = GeoBag
                    'mutiple aggrgator catchments.
                    geoCol.AddGeometry(pFeature.ShapeCopy)
                    geoCol.AddGeometry(pAggFeat.ShapeCopy)
                    'create our output, currently a polygon class for array union

                    Dim pTmpPolygon2 As ITopologicalOperator2
                    pTmpPolygon2 = New Polygon
                    Dim enumGeoms As IEnumGeometry = GeoBag
                    ' ConstructUnion fills the empty polygon with the union of every geometry in
                    ' the bag, here the two copied shapes.
                    Call pTmpPolygon2.ConstructUnion(enumGeoms)
                    Dim pGeom As IGeometry = pTmpPolygon2
                    Dim pPoly As IPolygon = pGeom
                    MergePolyShape = pPoly
                Else 'aggregator with no upstream wsheds/catchments. 
                    Dim pPoly As IPolygon = pFeature.ShapeCopy
                    MergePolyShape = pPoly
                End If
            End If


        Catch e As Exception
            ' The log receives Err.Description while strMsg receives the full exception text; the
            ' function then returns Nothing.
            Write2Log("MergePolyShape " & Err.Description, False, -1, True, "", Nothing)
            strMsg = e.ToString
        Finally
            If Not pFCursor Is Nothing Then
                Marshal.ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If
            If Not pSpFilter Is Nothing Then
                Marshal.ReleaseComObject(pSpFilter)
                pSpFilter = Nothing
            End If
            If Not pQFilter Is Nothing Then
                Marshal.ReleaseComObject(pQFilter)
                pQFilter = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Set pLayer for entire AppLayers object
    ''' </summary>
    ''' <param name="cApLayers"></param>
    ''' <param name="pMap"></param>
    ''' <param name="sRasterPathLocal"></param>
    ''' <param name="sRasterPathGlobal"></param>
    ''' <param name="sFeaturePathLocal"></param>
    ''' <param name="sFeaturePathGlobal"></param>
    ''' <param name="pRasterWKSLocal"></param>
    ''' <param name="pRasterWKSGlobal"></param>
    ''' <param name="pFeatureWKSLocal"></param>
    ''' <param name="pFeatureWKSGlobal"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function SetpLayer4ApLayers(ByVal cApLayers As ApLayers, ByVal pMap As IMap, _
                                         ByVal sRasterPathLocal As String, ByVal sRasterPathGlobal As String, _
                                         ByVal sFeaturePathLocal As String, ByVal sFeaturePathGlobal As String, _
                                         Optional ByVal pRasterWKSLocal As IRasterWorkspace = Nothing, Optional ByVal pRasterWKSGlobal As IRasterWorkspace = Nothing, _
                                         Optional ByVal pFeatureWKSLocal As IFeatureWorkspace = Nothing, Optional ByVal pFeatureWKSGlobal As IFeatureWorkspace = Nothing, _
                                         Optional ByVal GlobalWorkspace As IWorkspace = Nothing, _
                                         Optional ByVal targetWorkspace As IWorkspace = Nothing, _
                                         Optional ByVal htParams As Hashtable = Nothing, Optional ByRef messages As IGPMessages = Nothing, _
                                         Optional ByVal pspref As ISpatialReference = Nothing, _
                                         Optional ByVal inputAplayers As ApLayers = Nothing) As Integer

        Const cstrFxName As String = "SetpLayer4ApLayers"
        ' These start ticks are passed to the final log call when debug bit 1 is set.
        Dim time As Long = DateTime.Now.Ticks
        Dim iDebug As Integer

        Try
            Try
                ' A missing or unreadable AK_DEBUG entry falls back to 0, which turns the timing
                ' log off.
                iDebug = HashtableGetInteger(htParams, AK_DEBUG, 0)
            Catch ex As Exception
                iDebug = 0
            End Try

            With apProgMgr.pUtils
                ' A workspace is opened from its path only when the caller passed none, so callers
                ' can reuse workspaces they already hold.
                If pRasterWKSLocal Is Nothing Then pRasterWKSLocal = .OpenRasterWorkspace(sRasterPathLocal)
                If pRasterWKSGlobal Is Nothing Then pRasterWKSGlobal = .OpenRasterWorkspace(sRasterPathGlobal)
                If pFeatureWKSLocal Is Nothing Then pFeatureWKSLocal = .OpenFeatureWorkspace(sFeaturePathLocal)
                If pFeatureWKSGlobal Is Nothing Then pFeatureWKSGlobal = .OpenFeatureWorkspace(sFeaturePathGlobal)

                'Loop here
                For Each pApLayer As ApLayer In cApLayers.Values

                    'Are we skipping this?
                    If pApLayer.TagName = K_WSHRELATEDPARAMS Then Continue For

                    'get pLayer
                    Dim pLayer As ILayer
                    pLayer = Nothing
                    ' Entries that already hold a pLayer are left untouched and produce no
                    ' warnings; everything below runs only for unresolved entries.
                    If pApLayer.pLayer Is Nothing Then
                        If Not pMap Is Nothing Then
                            ' The map is searched by dataset name, then by alias, then by each
                            ' top-level layer's display name, compared trimmed and
                            ' case-insensitively with both the name and the alias.
                            pLayer = .GetpLayerByDatasetName(pMap, pApLayer.Name, "")
                            If pLayer Is Nothing Then pLayer = .GetpLayerByDatasetName(pMap, pApLayer.AliasName, "")
                            If pLayer Is Nothing Then
                                Dim i As Integer = 0
                                Do Until i >= pMap.LayerCount
                                    s = "" & pMap.Layer(i).Name
                                    If Trim$(UCase$(s)) = Trim$(UCase$(pApLayer.Name)) _
                                    Or Trim$(UCase$(s)) = Trim$(UCase$(pApLayer.AliasName)) Then
                                        pLayer = pMap.Layer(i)
                                        Exit Do
                                    End If
                                    i += 1
                                Loop
                            End If
                        End If

                        If pLayer Is Nothing Then

                            If pApLayer.LayerType = ApLayer.ApLayerType.ApRasterLayerType Then

                                'Try local first
                                Dim pRasterDataset As IRasterDataset
                                ' Rasters are tried in this order: local name, local alias, global
                                ' name, global alias. The first that opens is used.
                                pRasterDataset = .OpenRasterDataset(Trim$(pApLayer.Name), sRasterPathLocal, pRasterWKSLocal)
                                If pRasterDataset Is Nothing Then pRasterDataset = .OpenRasterDataset(Trim$(pApLayer.AliasName), sRasterPathLocal, pRasterWKSLocal)

                                If pRasterDataset Is Nothing Then pRasterDataset = .OpenRasterDataset(Trim$(pApLayer.Name), sRasterPathGlobal, pRasterWKSGlobal)
                                If pRasterDataset Is Nothing Then pRasterDataset = .OpenRasterDataset(Trim$(pApLayer.AliasName), sRasterPathGlobal, pRasterWKSGlobal)

                                If Not pRasterDataset Is Nothing Then
                                    Dim pRasterLayer As IRasterLayer
                                    pRasterLayer = New RasterLayer
                                    Dim pRaster As IRaster
                                    ' The dataset's default raster backs a new raster layer, which
                                    ' takes the ApLayer's name rather than the dataset's.
                                    pRaster = pRasterDataset.CreateDefaultRaster

                                    pRasterLayer.CreateFromRaster(pRaster)
                                    pLayer = pRasterLayer
                                    pLayer.Name = pApLayer.Name
                                End If

                            ElseIf pApLayer.LayerType = ApLayer.ApLayerType.ApFeatureLayerType Then 'Shapefiles for now

                                'Are we setting the global watershed? See if you could find it in inputalyers if it is provided
                                If (Trim$(UCase$(pApLayer.TagName)) = Trim$(UCase$(LN_GLOBALWATERSHEDPOINT))) Or _
                                  (Trim$(UCase$(pApLayer.TagName)) = Trim$(UCase$(LN_WATERSHEDPOINT))) Then
                                    ' Both watershed point tags take the layer stored under
                                    ' LN_GLOBALWATERSHEDPOINT in inputAplayers. Without
                                    ' inputAplayers or that entry, pLayer stays Nothing and no
                                    ' workspace is searched.
                                    If Not inputAplayers Is Nothing Then
                                        If Not inputAplayers.GetApLayerByTagName(LN_GLOBALWATERSHEDPOINT) Is Nothing Then
                                            pLayer = inputAplayers.GetApLayerByTagName(LN_GLOBALWATERSHEDPOINT).pLayer
                                        End If
                                    End If
                                Else

                                    Dim pFC As IFeatureClass

                                    'Try local first
                                    pFC = .OpenFeatureClass(pFeatureWKSLocal, Trim$(pApLayer.Name))
                                    ' Feature classes are tried by name, then alias, in the local
                                    ' workspace, then the same way in the global one. The last two
                                    ' attempts use only the alias, against GlobalWorkspace and
                                    ' then targetWorkspace.
                                    If pFC Is Nothing Then pFC = .OpenFeatureClass(pFeatureWKSLocal, Trim$(pApLayer.AliasName))

                                    'Now the Global
                                    If pFC Is Nothing Then pFC = .OpenFeatureClass(pFeatureWKSGlobal, Trim$(pApLayer.Name))
                                    If pFC Is Nothing Then pFC = .OpenFeatureClass(pFeatureWKSGlobal, Trim$(pApLayer.AliasName))

                                    If pFC Is Nothing Then pFC = .OpenFeatureClass(GlobalWorkspace, Trim$(pApLayer.AliasName))
                                    If pFC Is Nothing Then pFC = .OpenFeatureClass(targetWorkspace, Trim$(pApLayer.AliasName))
                                    'At this point we could have a valid pFC

                                    If Not pFC Is Nothing Then
                                        Dim pFL As IFeatureLayer
                                        pFL = New FeatureLayer
                                        pFL.FeatureClass = pFC

                                        pLayer = pFL
                                        ' Feature layers are named after the class alias, unlike
                                        ' raster layers, which take the ApLayer's name.
                                        pLayer.Name = pFC.AliasName

                                    End If
                                End If
                            End If
                        End If

                        If Not pLayer Is Nothing Then
                            pApLayer.pLayer = pLayer
                        ElseIf pApLayer.ForInput = False Then
                            'make this feature layer just in case.
                            apProgMgr.pUtils.CreateFeatureLayerFromApLayer(pApLayer, targetWorkspace, "OID", "SHAPE", pspref, Nothing, Nothing, Nothing, "", 0, False)
                            ' Only outputs (ForInput False) get a layer created in
                            ' targetWorkspace. Success is judged by whether pApLayer.pLayer is set
                            ' after that call.
                            If pApLayer.pLayer Is Nothing Then
                                If Not messages Is Nothing Then
                                    messages.AddWarning("Output " & pApLayer.Name & " could not be created for parameter.")
                                End If
                            End If
                        End If

                        'We should always send a warning for each ApLayer we dont find instead of continuing
                        If Not messages Is Nothing Then
                            ' Each entry still without a layer gets a warning listing the four
                            ' search paths and the target path, so a missing dataset can be
                            ' traced; the loop then moves to the next entry.
                            If pApLayer.pLayer Is Nothing Then
                                messages.AddWarning("SetpLayer4ApLayers: " & pApLayer.Name & " - pLayer not found.")
                                messages.AddWarning("sRasterPathLocal " & sRasterPathLocal)
                                messages.AddWarning("sRasterPathGlobal" & sRasterPathGlobal)
                                messages.AddWarning("sFeaturePathLocal " & sFeaturePathLocal)
                                messages.AddWarning("sFeaturePathGlobal " & sFeaturePathGlobal)
                                If Not targetWorkspace Is Nothing Then
                                    messages.AddWarning("targetWorkspace " & targetWorkspace.PathName)
                                End If
                            End If
                        End If
                    End If
                Next
            End With

            ' 0 is returned even when some entries stay unresolved. -1 signals only an exception,
            ' which also stops the loop at the failing entry.
            SetpLayer4ApLayers = 0 'success.
        Catch ex As Exception
            If Not messages Is Nothing Then
                messages.AddWarning("SetpLayer4ApLayers:" & ex.ToString)
            End If
            Write2Log("SetpLayer4ApLayers:" & ex.ToString, True, -1, True, "", Nothing)
            SetpLayer4ApLayers = -1 'error.
        Finally
            ' iDebug is tested as a bit mask; bit 1 logs the time elapsed since the start ticks.
            If iDebug And 1 Then Write2Log("SetpLayer4ApLayers:", True, time, True, "", Nothing) 'elapse in seconds
        End Try
    End Function
    ''' <summary>
    ''' Creates one new row in pTable and fills it from pRow by field name. Returns True after Store
    ''' and False on any exception.
    ''' </summary>
    Public Shared Function CopyRow2Table(ByVal pTable As ITable, _
                                         ByVal pRow As IRow, _
                                         Optional ByVal cApExcludedFields As ApFields = Nothing, _
                                         Optional ByVal htNames As Hashtable = Nothing) As Boolean

        Const cFxName As String = "CopyRow2Table"

        Try

            Dim bCopy As Boolean, i As Integer, nFields As Integer, itheadx As Integer, _
                sExcFields As String = "", sArea As String = ""
            Dim pFld As IField, pFields As IFields, pFeature As IFeature
            Dim pRow2 As IRow
            Dim pSrcFeature As IFeature
            Dim sname As String

            If TypeOf pTable Is IFeatureClass Then
                Dim pFC As IFeatureClass = pTable
                pFeature = pFC.CreateFeature
                pRow2 = pFeature
                If TypeOf pRow Is IFeature Then
                    pSrcFeature = pRow
                End If
                ' For a feature class, the area and length field names are kept in upper case so
                ' that, without a name map, those fields are never copied from the source.
                If Not pFC.AreaField Is Nothing Then
                    sArea = UCase$(pFC.AreaField.Name)
                End If
                If Not pFC.LengthField Is Nothing Then
                    sExcFields = UCase$(pFC.LengthField.Name)
                End If
            Else
                pRow2 = pTable.CreateRow
            End If
            pFields = pRow2.Fields
            nFields = pFields.FieldCount
            For i = 0 To nFields - 1
                pFld = pFields.Field(i)
                sname = ""
                ' Blob, geometry, ObjectID and GlobalID fields are never copied by value; the
                ' shape is handled after the loop.
                If pFld.Type <> esriFieldType.esriFieldTypeBlob And pFld.Type <> esriFieldType.esriFieldTypeGeometry And _
                    pFld.Type <> esriFieldType.esriFieldTypeOID And pFld.Type <> esriFieldType.esriFieldTypeGlobalID Then
                    'this table has mapping names enabled
                    If Not htNames Is Nothing Then
                        ' With a name map, the target field name looks up the source field name.
                        ' An unmapped field gets an empty name and is skipped, and the area,
                        ' length and excluded-field checks do not apply.
                        sname = HashtableGetString(htNames, pFld.Name, "")
                        bCopy = True
                    Else
                        sname = pFld.Name
                        Dim sFldName As String = UCase$(pFld.Name)
                        ' Without a map, names match one to one, but the area and length fields
                        ' and any field found in cApExcludedFields are skipped. For example, with
                        ' target fields Name and Shape_Area, where Shape_Area is the area field,
                        ' only Name is looked up in pRow.
                        If sFldName = sExcFields Or sFldName = sArea Then
                            bCopy = False
                        ElseIf Not cApExcludedFields Is Nothing Then
                            Dim pApFld As ApField
                            pApFld = cApExcludedFields.GetApFieldByName(sFldName)
                            If Not pApFld Is Nothing Then
                                bCopy = False
                            Else
                                bCopy = True
                            End If
                        Else
                            bCopy = True
                        End If
                    End If
                    If bCopy = True And Not sname = "" Then
                        ' A source without that field leaves the target value unset. A value the
                        ' target field rejects is dropped silently, and the loop goes on.
                        itheadx = pRow.Fields.FindField(sname)

                        If itheadx >= 0 Then
                            Try
                                If Not pFeature Is Nothing Then
                                    pFeature.Value(i) = pRow.Value(itheadx)
                                Else
                                    pRow2.Value(i) = pRow.Value(itheadx)
                                End If
                            Catch ex As Exception

                            End Try
                        End If
                    End If
                End If
            Next i
            ' The shape is copied only when the source is itself a feature; otherwise the new
            ' feature is stored with no shape. pRow2 and pFeature point to the same new object, so
            ' either Store saves it.
            If Not pFeature Is Nothing Then
                If Not pSrcFeature Is Nothing Then
                    pFeature.Shape = pSrcFeature.Shape
                    pFeature.Store()
                Else
                    pRow2.Store()

                End If
            Else

                pRow2.Store()
            End If
            Return True

        Catch ex As Exception
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Extract the raster from the shape.
    ''' </summary>
    ''' <param name="pRasterIn"></param>
    ''' <param name="pShape"></param>
    ''' <param name="sTargetPath"></param>
    ''' <param name="sName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ExtractRaster(ByVal pRasterIn As IRaster, ByVal pShape As IGeometry, _
                                   ByVal sTargetPath As String, ByVal sName As String) As String


        Try
            Dim pOutExtractRaster As IRaster = Nothing
            Dim pExtentPoly As IPolygon = Nothing

            ' Only Polygon shapes are clipped; any other geometry skips the block, and the
            ' function returns Nothing.
            If TypeOf pShape Is Polygon Then
                pExtentPoly = pShape
                pOutExtractRaster = apProgMgr.pUtils.ExtractByPolygon(pRasterIn, pExtentPoly, 6, 0)
                ' The clipped raster is saved as a permanent grid named sName under sTargetPath.
                apProgMgr.pUtils.MakePermanentGrid(pOutExtractRaster, sTargetPath, sName, Nothing, "", Nothing, Nothing, False)

                ' The path is joined with no separator, so sTargetPath needs its trailing one; for
                ' example, D:\grids\ and wsh1 give D:\grids\wsh1.
                Return sTargetPath & sName
            End If
        Catch ex As Exception
            ' On failure, the message and stack trace come back in the same String type as a path,
            ' so callers cannot tell them apart by type.
            Return ex.Message & ", " & ex.StackTrace
        Finally
            ' Temporary rasters and files are cleared on every exit, after both success and
            ' failure.
            apProgMgr.pUtils.Try2RemoveTempRasters(Nothing, "")
            apProgMgr.pUtils.Try2RemoveTempFiles("", "")
        End Try
    End Function
    Public Shared Function CreateShapeWorkspace(ByVal sPath As String) As IWorkspace
        Try

            Dim pWsFact As IWorkspaceFactory = New ShapefileWorkspaceFactory
            ' Opens an existing folder as a shapefile workspace; any error gives Nothing.
            CreateShapeWorkspace = pWsFact.OpenFromFile(sPath, 0)
        Catch ex As Exception
            CreateShapeWorkspace = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Creates a polygon shapefile sName in the folder sPath, with a Shape field in an unknown
    ''' coordinate system and one 30-character text field, MiscText. There is no Try, so a folder
    ''' that cannot be opened or a class that cannot be created raises an error to the caller.
    ''' </summary>
    Public Shared Function CreateShapefile(ByVal sPath As String, ByVal sName As String) As IFeatureClass

        Dim pFldsEdit As IFieldsEdit, pFieldEdit As IFieldEdit
        Dim pFieldsO As IFields, pFieldO As IField, pGeoDef As IGeometryDef, pGeoDefEdit As IGeometryDefEdit

        ' The IWorkspace returned is used through IFeatureWorkspace, which a shapefile workspace
        ' implements.
        Dim pWsF As IFeatureWorkspace = CreateShapeWorkspace(sPath)
        pFieldsO = New Fields : pFldsEdit = pFieldsO
        pFieldO = New Field : pFieldEdit = pFieldO
        pFieldEdit.Name = "Shape" : pFieldEdit.Type = esriFieldType.esriFieldTypeGeometry
        pGeoDef = New GeometryDef : pGeoDefEdit = pGeoDef
        With pGeoDefEdit
            .GeometryType = esriGeometryType.esriGeometryPolygon
            .SpatialReference = New UnknownCoordinateSystem
        End With
        pFieldEdit.GeometryDef = pGeoDef
        pFldsEdit.AddField(pFieldO)
        pFieldO = New Field : pFieldEdit = pFieldO
        With pFieldEdit
            .Length = 30 : .Name = "MiscText" : .Type = esriFieldType.esriFieldTypeString
        End With
        pFldsEdit.AddField(pFieldO)
        ' The shape field name passed here must match the geometry field named above.
        CreateShapefile = pWsF.CreateFeatureClass(sName, pFieldsO, Nothing, Nothing, esriFeatureType.esriFTSimple, _
                                      "Shape", "")
    End Function
End Class
