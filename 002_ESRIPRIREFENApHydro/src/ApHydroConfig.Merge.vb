' Shared geodatabase helpers for the hydro configuration. They bind configured layers to map
' layers or opened datasets, merge a catchment-linked polygon with its aggregated watershed, copy
' rows between tables, clip rasters by polygon and create a simple polygon shapefile. Lookups,
' dataset opening and temp-file cleanup all go through apProgMgr.pUtils. Callers pass in
' workspaces or paths. Results come back as geometries, as layers set on ApLayer objects, as
' status codes or as output paths. Most methods catch their own errors and report them through
' return values, strMsg or messages, but shapefile creation lets exceptions propagate.
Imports ESRI.PRIREFEN.ApFramework

Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports System.IO
Imports System.Reflection

Partial Public Class ApHydroConfig
    Inherits ApConfig

    ''' <summary>
    ''' Finds the catchment in pWshFC that intersects pFeaturePnt's shape and reads its ID from
    ''' sWshIDFld. It then looks up the feature in pAggWshFC whose sAggWshIDFld equals that ID. If
    ''' that feature exists, the result is the union of pFeature's shape with it; otherwise the
    ''' result is a copy of pFeature's shape alone. The catchment only supplies the ID, and its
    ''' geometry is not part of the result. Returns Nothing when no catchment intersects the point,
    ''' when sWshIDFld is absent from pWshFC, or on an exception.
    ''' </summary>
    Public Shared Function MergePolyShape(ByVal pWshFC As IFeatureClass, ByVal pAggWshFC As IFeatureClass, _
                                          ByVal pFeature As IFeature, ByVal pFeaturePnt As IFeature, _
                                          ByVal sWshIDFld As String, _
                                          ByVal sAggWshIDFld As String, _
                                          ByRef strMsg As String) As IGeometry
        Dim pSFilter As ISpatialFilter
        Dim pFCursor As IFeatureCursor
        Dim pQFilter As IQueryFilter
        Dim pFeatureMerge As IFeature
        Dim pPolygon As IPolygon
        Dim lngWshID As Long

        Try
            pSFilter = New SpatialFilter
            pSFilter.Geometry = pFeaturePnt.Shape
            pSFilter.GeometryField = pWshFC.ShapeFieldName
            pSFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects

            pFCursor = pWshFC.Search(pSFilter, False)
            ' Only the first intersecting catchment is used, so when several intersect (for
            ' example a point on a shared boundary), the cursor order decides which one.
            Dim pFeatureTemp As IFeature = pFCursor.NextFeature 'get the watershed on junction
            If pFeatureTemp Is Nothing Then
                strMsg = "No catchment found."
                MergePolyShape = Nothing
                Exit Function
            End If
            ' The spatial cursor is released here because pFCursor is reused for the attribute
            ' query below; the Finally block releases whichever cursor is held last.
            If Not pFCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If
            Dim pFld As IField

            Dim intFldPos As Integer = pWshFC.FindField(sWshIDFld)
            Dim pSp As ISpatialReference
            If intFldPos >= 0 Then
                ' A non-numeric or null ID leaves lngWshID at 0, so the query then looks for
                ' aggregated ID 0.
                If IsNumeric(pFeatureTemp.Value(intFldPos)) Then
                    lngWshID = CLng(pFeatureTemp.Value(intFldPos))
                End If
                pQFilter = New QueryFilter
                ' Builds an unquoted comparison, e.g. field AGGID and ID 42 gives "AGGID = 42", so
                ' sAggWshIDFld must be a numeric field.
                pQFilter.WhereClause = sAggWshIDFld & " = " & lngWshID
                pFCursor = pAggWshFC.Search(pQFilter, False)
                Dim pFeature2 As IFeature = pFCursor.NextFeature
                If Not pFeature2 Is Nothing Then
                    ' A standalone feature class carries its own spatial reference, while one
                    ' inside a feature dataset uses the dataset's; the bag takes it so the union
                    ' is computed in that reference.
                    If pAggWshFC.FeatureDataset Is Nothing Then
                        pSp = CType(pAggWshFC, IGeoDataset).SpatialReference
                    Else
                        pSp = CType(pAggWshFC.FeatureDataset, IGeoDataset).SpatialReference
                    End If
                    Dim pGeometryBag As IGeometryBag = New GeometryBag
                    pGeometryBag.SpatialReference = pSp
                    Dim pGeometryCol As IGeometryCollection = pGeometryBag
                    Dim geometryColl As IGeometryCollection = CType(pGeometryBag, IGeometryCollection)
                    ' ShapeCopy gives the union copies to work on, leaving the source features'
                    ' geometries untouched.
                    geometryColl.AddGeometry(pFeature.ShapeCopy(), Missing.Value, Missing.Value)
                    geometryColl.AddGeometry(pFeature2.ShapeCopy(), Missing.Value, Missing.Value)

                    Dim pTopoOp As ITopologicalOperator2 = _
                    New PolygonClass
                    Dim enumGeom As IEnumGeometry
                    enumGeom = CType(pGeometryBag, IEnumGeometry)
                    ' ConstructUnion fills the empty polygon with the union of every geometry in
                    ' the bag, dissolving edges the two polygons share.
                    pTopoOp.ConstructUnion(enumGeom)
                    pPolygon = pTopoOp
                Else
                    pPolygon = pFeature.ShapeCopy
                End If
            End If
            Return pPolygon
        Catch ex As Exception
            ' Falling through this handler returns Nothing, because the function's return value
            ' was never set.
            Write2Log("MergePolyShape " & Err.Description)
            strMsg = ex.ToString
        Finally
            ' Cursors and filters are COM objects, so they are released explicitly on every exit
            ' rather than waiting for garbage collection.
            If Not pFCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If
            If Not pSFilter Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pSFilter)
                pSFilter = Nothing
            End If
            If Not pQFilter Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pQFilter)
                pQFilter = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Fills pLayer on each unbound ApLayer in cApLayers, skipping the K_WSHRELATEDPARAMS entry. It
    ''' searches the layers in pMap first, then opens datasets by name and alias from the local and
    ''' then the global workspaces. Unresolved output layers are created. Returns 0 when the loop
    ''' completes and -1 on an exception, which is logged and added to messages.
    ''' </summary>
    Public Shared Function SetpLayer4ApLayers(ByVal cApLayers As ApLayers, ByVal pMap As IMap, ByVal sRasterPathLocal As String, ByVal sRasterPathGlobal As String, ByVal sFeaturePathLocal As String, ByVal sFeaturePathGlobal As String, _
                                   Optional ByVal pRasterWKSLocal As IRasterWorkspace = Nothing, Optional ByVal pRasterWKSGlobal As IRasterWorkspace = Nothing, _
                                   Optional ByVal pFeatureWKSLocal As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace = Nothing, Optional ByVal pFeatureWKSGlobal As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace = Nothing, _
                                   Optional ByVal GlobalWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace = Nothing, Optional ByVal targetWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace = Nothing, _
                                   Optional ByVal htParams As Hashtable = Nothing, Optional ByRef messages As IGPMessages = Nothing, _
                                   Optional pspref As ESRI.ArcGIS.Geometry.ISpatialReference = Nothing, Optional inputAplayers As ApFramework.ApLayers = Nothing) As Integer

        Dim lStartTicks As Long = System.DateTime.Now.Ticks
        Dim intDebugLevel As Integer
        Try
            ' Bit 1 of the debug level turns on elapsed-time logging in the Finally block; e.g. 3
            ' And 1 = 1 logs, while 2 And 1 = 0 does not. An unreadable setting falls back to 0.
            intDebugLevel = ApFramework.ApConfigBasic.HashtableGetInteger(htParams, AK_DEBUG, 0)
        Catch ex As Exception
            intDebugLevel = 0
        End Try
        Try
            'seems OK with either local or global only at current workspace
            With apProgMgr.pUtils
                ' Caller-supplied workspaces take priority; the paths are used only to open the
                ' workspaces left as Nothing.
                If pRasterWKSLocal Is Nothing Then
                    pRasterWKSLocal = .OpenRasterWorkspace(sRasterPathLocal)
                End If

                If pRasterWKSGlobal Is Nothing Then
                    pRasterWKSGlobal = .OpenRasterWorkspace(sRasterPathGlobal)
                End If

                If pFeatureWKSLocal Is Nothing Then
                    pFeatureWKSLocal = .OpenFeatureWorkspace(sFeaturePathLocal)
                End If

                If pFeatureWKSGlobal Is Nothing Then
                    pFeatureWKSGlobal = .OpenFeatureWorkspace(sFeaturePathGlobal)
                End If
                For Each pApLayer As ApLayer In cApLayers.Values
                    If pApLayer.TagName = K_WSHRELATEDPARAMS Then
                        Continue For
                    End If
                    Dim pLayer As ILayer = Nothing
                    ' ApLayers that are already bound keep their layer; only unbound ones are
                    ' searched for.
                    If pApLayer.pLayer Is Nothing Then
                        If Not (pMap Is Nothing) Then
                            pLayer = .GetpLayerByDatasetName(pMap, pApLayer.Name)
                            If pLayer Is Nothing Then
                                pLayer = .GetpLayerByDatasetName(pMap, pApLayer.AliasName)
                            End If
                            If pLayer Is Nothing Then
                                ' Falls back to matching each map layer's display name against the
                                ' name or the alias, ignoring case and surrounding spaces, and
                                ' takes the first match in map order.
                                For i As Integer = 0 To pMap.LayerCount - 1
                                    s = pMap.Layer(i).Name
                                    If Trim(UCase(s)) = Trim(UCase(pApLayer.Name)) Or (Trim(UCase(s)) = Trim(UCase(pApLayer.AliasName))) Then
                                        pLayer = pMap.Layer(i)
                                        Exit For
                                    End If
                                Next
                            End If
                        End If

                        If pLayer Is Nothing Then
                            If pApLayer.LayerType = ApLayer.ApLayerType.ApRasterLayer Then
                                'check mapname first since that is more likely to avoid the file name error
                                Dim pDS As IRasterDataset = .OpenRasterDataset(Trim(pApLayer.Name), sRasterPathLocal, pRasterWKSLocal)
                                ' Raster lookup makes four attempts in fixed order: local by name,
                                ' local by alias, global by name, global by alias; the first
                                ' dataset found wins.
                                If pDS Is Nothing Then
                                    pDS = .OpenRasterDataset(Trim(pApLayer.AliasName), sRasterPathLocal, pRasterWKSLocal)
                                End If
                                If pDS Is Nothing Then
                                    pDS = .OpenRasterDataset(Trim(pApLayer.Name), sRasterPathGlobal, pRasterWKSGlobal)
                                End If
                                If pDS Is Nothing Then
                                    pDS = .OpenRasterDataset(Trim(pApLayer.AliasName), sRasterPathGlobal, pRasterWKSGlobal)
                                End If
                                If Not pDS Is Nothing Then
                                    ' The new raster layer is renamed to the configured Name so it
                                    ' matches the configuration rather than the dataset's own
                                    ' name.
                                    Dim pRasterLayer As New RasterLayer
                                    Dim pRaster As IRaster = pDS.CreateDefaultRaster
                                    pRasterLayer.CreateFromRaster(pRaster)
                                    pLayer = pRasterLayer
                                    pLayer.Name = pApLayer.Name
                                End If
                            Else
                                ' Watershed point layers are never opened from disk. Both the
                                ' global and the local point tags take the layer bound to
                                ' K_GLOBALWATERSHEDPOINT in inputAplayers, and stay unbound when
                                ' that entry is absent.
                                If Trim(UCase(pApLayer.TagName)) = Trim(UCase(K_GLOBALWATERSHEDPOINT)) Or (Trim(UCase(pApLayer.TagName)) = Trim(UCase(K_WATERSHEDPOINT))) Then
                                    If Not inputAplayers Is Nothing Then
                                        If Not inputAplayers.GetApLayerByTagName(K_GLOBALWATERSHEDPOINT) Is Nothing Then
                                            pLayer = inputAplayers.GetApLayerByTagName(K_GLOBALWATERSHEDPOINT).pLayer
                                        End If
                                    End If
                                Else

                                    ' Feature classes are tried by name and then alias in the
                                    ' local workspace, then the global one, and finally by alias
                                    ' only in GlobalWorkspace and then targetWorkspace.
                                    Dim pFc As IFeatureClass = .OpenFeatureClass(pFeatureWKSLocal, Trim(pApLayer.Name))
                                    If pFc Is Nothing Then
                                        pFc = .OpenFeatureClass(pFeatureWKSLocal, Trim(pApLayer.AliasName))
                                    End If
                                    If pFc Is Nothing Then
                                        pFc = .OpenFeatureClass(pFeatureWKSGlobal, Trim(pApLayer.Name))
                                    End If
                                    If pFc Is Nothing Then
                                        pFc = .OpenFeatureClass(pFeatureWKSGlobal, Trim(pApLayer.AliasName))
                                    End If

                                    If pFc Is Nothing Then
                                        pFc = .OpenFeatureClass(GlobalWorkspace, Trim(pApLayer.AliasName))
                                    End If

                                    If pFc Is Nothing Then
                                        pFc = .OpenFeatureClass(targetWorkspace, Trim(pApLayer.AliasName))
                                    End If
                                    If Not pFc Is Nothing Then
                                        Dim pFL As New FeatureLayer
                                        pFL.FeatureClass = pFc
                                        pLayer = pFL
                                        ' The layer takes the feature class's alias name, not the
                                        ' configured Name.
                                        pLayer.Name = pFc.AliasName
                                    End If
                                End If
                            End If
                        End If
                        ' An unresolved non-input layer is created in the local feature workspace
                        ' with OID and SHAPE fields in pspref; input layers are never created,
                        ' only reported.
                        If Not pLayer Is Nothing Then
                            pApLayer.pLayer = pLayer
                        ElseIf Not pApLayer.ForInput Then
                            'create if not input layer and not exist
                            .CreateFeatureLayerFromApLayer(pApLayer, pFeatureWKSLocal, "OID", "SHAPE", pspref)
                            If pApLayer.pLayer Is Nothing And Not messages Is Nothing Then
                                messages.AddWarning("Output " & pApLayer.Name & " could not be created for parameter.")
                            End If
                        End If
                        ' Every layer still unbound at this point, whether an input or a failed
                        ' creation, gets warnings listing the search paths, to show where it was
                        ' expected.
                        If Not messages Is Nothing Then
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
            Return 0
        Catch ex As Exception
            If Not messages Is Nothing Then
                messages.AddWarning("SetpLayer4ApLayers:" & ex.ToString())
            End If
            Write2Log("SetpLayer4ApLayers:" & ex.ToString())
            Return -1
        Finally
            If (intDebugLevel And 1) = 1 Then
                Write2Log("SetpLayer4ApLayers:", True, lStartTicks)
            End If
        End Try

    End Function

    ''' <summary>
    ''' Creates a new row in pTable, copies pRow's values into it by field name, then stores it.
    ''' Blob, geometry, OID and GlobalID fields of the target are never copied. Returns True once
    ''' stored and False on any exception.
    ''' </summary>
    Public Shared Function CopyRow2Table(ByVal pTable As ESRI.ArcGIS.Geodatabase.ITable, _
                                        ByVal pRow As ESRI.ArcGIS.Geodatabase.IRow, _
                                        Optional ByVal cApExcludedFields As ApFramework.ApFields = Nothing, _
                                        Optional ByVal htNames As Hashtable = Nothing) As Boolean
        Dim lngStartTicks As Long

        Dim pFeatClass As IFeatureClass
        Dim pRowNew As IRow
        Dim pFeatureNew As IFeature
        Dim pField As IField
        Dim pFields As IFields
        Dim intFldIdx As Integer
        Dim pFeature As IFeature
        Dim strLengthFieldName As String = ""
        Dim strAreaFieldName As String = ""
        Dim strFieldName2Insert As String
        Dim strFieldName As String
        Dim intOldFldIdx As Integer
        Dim blnInsert As Boolean

        lngStartTicks = System.DateTime.Now.Ticks
        Try
            ' A feature class target gets a new feature so its shape can be set; its area and
            ' length field names are recorded in upper case so the loop can skip them.
            If TypeOf pTable Is ESRI.ArcGIS.Geodatabase.IFeatureClass Then
                pFeatClass = pTable
                pFeatureNew = pFeatClass.CreateFeature
                pRowNew = pFeatureNew
                If TypeOf pRow Is ESRI.ArcGIS.Geodatabase.IFeature Then
                    pFeature = pRow
                End If
                If Not pFeatClass.AreaField Is Nothing Then
                    strAreaFieldName = UCase(pFeatClass.AreaField.Name)
                End If
                If Not pFeatClass.LengthField Is Nothing Then
                    strLengthFieldName = UCase(pFeatClass.LengthField.Name)

                End If
            Else
                pRowNew = pTable.CreateRow
            End If
            pFields = pRowNew.Fields
            For intFldIdx = 0 To pFields.FieldCount - 1
                pField = pFields.Field(intFldIdx)

                strFieldName2Insert = ""
                If Not (pField.Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeBlob) _
                        And Not (pField.Type = esriFieldType.esriFieldTypeGeometry) _
                            And Not (pField.Type = esriFieldType.esriFieldTypeOID) _
                                And Not (pField.Type = esriFieldType.esriFieldTypeGlobalID) Then

                    ' With htNames, each target field name maps to the source field to read from,
                    ' e.g. target AREA_KM mapped to SHAPE_Area reads SHAPE_Area. In this mode the
                    ' area, length and exclusion checks are bypassed, and a name that maps to an
                    ' empty string is skipped.
                    If Not htNames Is Nothing Then
                        strFieldName2Insert = ApFramework.ApConfigBasic.HashtableGetString(htNames, pField.Name)
                        blnInsert = True
                    Else
                        strFieldName2Insert = pField.Name
                        strFieldName = UCase(pField.Name)
                        ' Without a map, each field is read from the source field of the same
                        ' name. The target's area and length fields are skipped (compared in upper
                        ' case), as is any upper-cased name found in cApExcludedFields.
                        If Not ((strFieldName = strLengthFieldName) Or (strFieldName = strAreaFieldName)) _
                        Then

                            If Not cApExcludedFields Is Nothing Then
                                If cApExcludedFields.GetApFieldByName(strFieldName) Is Nothing Then
                                    blnInsert = True
                                Else
                                    blnInsert = False
                                End If
                            Else
                                blnInsert = True
                            End If
                        End If
                    End If
                    If blnInsert And Not strFieldName2Insert = "" Then
                        ' FindField on the source row returns a negative index when the name is
                        ' absent, so target fields with no counterpart in pRow keep their default
                        ' value.
                        intOldFldIdx = pRow.Fields.FindField(strFieldName2Insert)
                        If intOldFldIdx >= 0 Then
                            ' A value that cannot be written, such as one with a mismatched type
                            ' or length, is dropped and copying continues with the next field.
                            Try
                                If Not pFeatureNew Is Nothing Then
                                    pFeatureNew.Value(intFldIdx) = pRow.Value(intOldFldIdx)
                                Else
                                    pRowNew.Value(intFldIdx) = pRow.Value(intOldFldIdx)
                                End If
                            Catch ex As Exception
                                'ignore
                            End Try
                        End If
                    End If
                End If

            Next
            ' The shape is copied only when the target is a feature class and the source is a
            ' feature; a feature target fed a plain row is stored without a shape.
            If Not pFeatureNew Is Nothing Then
                If Not pFeature Is Nothing Then
                    pFeatureNew.Shape = pFeature.Shape
                    pFeatureNew.Store()
                Else
                    pRowNew.Store()
                End If
            Else
                pRowNew.Store()
            End If
            CopyRow2Table = True
        Catch ex As Exception
            'ignore
            CopyRow2Table = False
        End Try
    End Function

    ''' <summary>
    ''' Clips pRasterIn to a polygon and saves it as sName under sTargetPath. It returns sTargetPath
    ''' &amp; sName joined as is, so sTargetPath needs its own trailing separator. A non-polygon
    ''' shape returns Nothing; an exception returns the message and stack trace as text in place of
    ''' a path.
    ''' </summary>
    Public Shared Function ExtractRaster(ByVal pRasterIn As IRaster, ByVal pShape As IGeometry, ByVal sTargetPath As String, ByVal sName As String) As String
        Try
            Dim pRasterOut As IRaster
            If TypeOf pShape Is ESRI.ArcGIS.Geometry.Polygon Then
                Dim pPoly As IPolygon = pShape
                pRasterOut = apProgMgr.pUtils.ExtractByPolygon(pRasterIn, pPoly, 6, 0)
                apProgMgr.pUtils.MakePermanentGrid(pRasterOut, sTargetPath, sName, Nothing, "", Nothing, Nothing, False)
                Return sTargetPath & sName

            End If
        Catch ex As Exception
            Return ex.Message & ", " & ex.StackTrace
        Finally
            ' Temporary rasters and files left by the extraction are cleared on every exit,
            ' successful or not.
            apProgMgr.pUtils.Try2RemoveTempRasters(Nothing, "")
            apProgMgr.pUtils.Try2RemoveTempFiles("", "")
        End Try

    End Function
    ''' <summary>
    ''' Opens an existing folder as a shapefile workspace, returning Nothing instead of raising when
    ''' the folder cannot be opened.
    ''' </summary>
    Public Shared Function CreateShapeWorkspace(ByVal sPath As String) As IWorkspace
        Dim pWSF As IWorkspaceFactory
        Dim pWS As IFeatureWorkspace
        Try
            pWSF = New ESRI.ArcGIS.DataSourcesFile.ShapefileWorkspaceFactory
            pWS = pWSF.OpenFromFile(sPath, 0)
            Return pWS
        Catch ex As Exception
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Creates polygon shapefile sName in folder sPath with a Shape geometry field and a
    ''' 30-character MiscText text field. There is no handler here, so a failed workspace open or
    ''' class creation surfaces as an exception to the caller.
    ''' </summary>
    Public Shared Function CreateShapefile(ByVal sPath As String, ByVal sName As String) As IFeatureClass
        Dim pShapeWS As IFeatureWorkspace
        Dim pFeatureClass As IFeatureClass
        Dim pFields As IFields
        Dim pFieldsE As IFieldsEdit
        Dim pField As IField
        Dim pFieldE As IFieldEdit
        Dim pGeometryDef As IGeometryDef
        Dim pGeometryDefEdit As IGeometryDefEdit


        pShapeWS = CreateShapeWorkspace(sPath)
        pFields = New Fields
        pFieldsE = pFields
        pField = New ESRI.ArcGIS.Geodatabase.Field
        pFieldE = pField
        pFieldE.Name = "Shape"
        pFieldE.Type = esriFieldType.esriFieldTypeGeometry
        pGeometryDef = New ESRI.ArcGIS.Geodatabase.GeometryDef
        pGeometryDefEdit = pGeometryDef
        ' The class stores polygons in an unknown coordinate system.
        pGeometryDefEdit.GeometryType_2 = esriGeometryType.esriGeometryPolygon
        pGeometryDefEdit.SpatialReference_2 = New ESRI.ArcGIS.Geometry.UnknownCoordinateSystem
        pFieldE.GeometryDef_2 = pGeometryDef
        pFieldsE.AddField(pField)

        pField = New ESRI.ArcGIS.Geodatabase.Field
        pFieldE = pField
        pFieldE.Length_2 = 30
        pFieldE.Name = "MiscText"
        pFieldE.Type = esriFieldType.esriFieldTypeString
        pFieldsE.AddField(pField)


        ' esriFTSimple makes a plain feature class, and the "Shape" argument must match the
        ' geometry field name defined above.
        pFeatureClass = pShapeWS.CreateFeatureClass(sName, pFields, Nothing, Nothing, esriFeatureType.esriFTSimple, _
                                "Shape", "")
        Return pFeatureClass
    End Function

End Class
