' Provides helpers that open, inspect and create personal-geodatabase (Access) objects through
' ArcObjects and OLE DB, along with raster analysis setup and a small serializable point record.
' The module keeps no state, so each helper stands alone. Path-based helpers such as OpenTable,
' OpenFeatureClassInFeatureDataset and OpenRasterCatalog each open their own Access workspace from
' a file path. The create helpers instead take an already open workspace or feature dataset.
' CreateAccessFeatureClass builds its schema through CreateBasicFields, while createFeatureClass
' and createDatasetFeatureClass build a default schema when none is passed. Failures surface
' differently per method (a message box plus Nothing, a silent Nothing, a negative code, or a
' rethrown exception), so callers must check return values as well as catch.
Imports System.Data.OleDb
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoAnalyst

Module GenUtils


    'copied from ADBase, no change besides table delimeter
    Public Function TableExists(ByVal sTableName As String, ByVal sDBPath As String) As Boolean

        ' The check goes through the Jet OLE DB provider rather than ArcObjects, so sDBPath must
        ' be the full file path of an Access database that Jet can open; a failed Open throws
        ' straight to the caller.
        Dim myConnection As New OleDbConnection()
        myConnection.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + sDBPath + ";" & _
           "User ID=Admin;" + "Password="

        myConnection.Open()
        ' The restriction array follows the OLE DB Tables schema order (catalog, schema, table
        ' name, table type), and "TABLE" limits the result to user tables, leaving out views and
        ' system tables.
        Dim objDataTable As System.Data.DataTable = _
            myConnection.GetOleDbSchemaTable(System.Data.OleDb.OleDbSchemaGuid.Tables, _
                                             New Object() {Nothing, Nothing, Nothing, "TABLE"})
        ' The returned DataTable is disconnected, so the connection can be closed before the rows
        ' are scanned.
        myConnection.Close()

        For i As Integer = 0 To objDataTable.Rows.Count - 1
            ' Column 2 of the Tables schema rowset is TABLE_NAME, and the match must be exact; an
            ' empty schema table gives False.
            If objDataTable.Rows(i).Item(2) = sTableName Then
                Return True
            End If
        Next i
        Return False
    End Function

    ''' <summary>
    ''' An active selection takes priority over the whole layer. The cursor is non-recycling
    ''' (False), so each returned feature is a separate object. The function returns Nothing when
    ''' the layer's feature class is empty.
    ''' </summary>
    Public Function GetFeatureCursorFromLayer(ByVal pLayer As IFeatureLayer) As IFeatureCursor
        Dim pFCursor As IFeatureCursor = Nothing
        Dim pSelect As ISelectionSet = CType(pLayer, IFeatureSelection).SelectionSet
        If pSelect.Count > 0 Then
            ' Only the selected features are returned here, even if the layer holds many more.
            pSelect.Search(Nothing, False, pFCursor)
        Else
            pFCursor = pLayer.Search(Nothing, False)
            ' The count is taken from the feature class itself, not from the layer.
            Dim iFeatCnt As Long = pLayer.FeatureClass.FeatureCount(Nothing)
            If iFeatCnt = 0 Then
                ' The cursor is released before returning Nothing so the COM object is not left
                ' open for an empty class.
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCursor)
                MsgBox("No features are in " & pLayer.Name)
                Exit Function
            End If
        End If
        GetFeatureCursorFromLayer = pFCursor
    End Function

    Public Sub SplitCatalogPath(ByVal sCatalogPath As String, ByRef sGDBPath As String, _
                               ByRef sFDsName As String, ByRef sFeatClsName As String)

        Try
            'first assume sCatalogPath contains .mdb and finish the GDB name
            Dim lind As Long = sCatalogPath.IndexOf(".mdb", StringComparison.OrdinalIgnoreCase)
            ' Without ".mdb" the first dot of any kind is used, which still assumes a three-letter
            ' extension.
            If lind < 0 Then lind = sCatalogPath.IndexOf(".")
            ' The GDB name ends at the first ".mdb" in the path (else at its first dot), a three-letter
            ' extension. For "C:\data\hydro.mdb\Layers\Drain" the dot is at 13, the name is the first 17
            ' characters and the remainder "Layers\Drain" starts at 18.
            Dim sPathFDs As String = sCatalogPath.Substring(lind + 5)
            Dim sGDBName As String = sCatalogPath.Substring(0, lind + 4)

            Dim sDelim() As Char = {CChar("/"), CChar("\")}
            Dim sSplit() As String = sPathFDs.Split(sDelim)

            ' One part means a feature class directly in the geodatabase, and two parts mean
            ' feature dataset then feature class. Anything deeper, such as "DS\Sub\FC", lands in
            ' Case Else.
            Select Case sSplit.Length
                Case 0
                    sGDBPath = sGDBName
                    sFDsName = Nothing
                    sFeatClsName = Nothing
                Case 1
                    sGDBPath = sGDBName
                    sFDsName = Nothing
                    sFeatClsName = sSplit(0)
                Case 2
                    sGDBPath = sGDBName
                    sFDsName = sSplit(0)
                    sFeatClsName = sSplit(1)
                Case Else
                    Throw New Exception("More than 1 slash after .mdb")
            End Select

        Catch ex As Exception
            ' Every failure, including the depth error above, is rethrown as one parse error with
            ' the cause kept as the inner exception.
            Throw New Exception("Could not parse catalog path.", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Creates a feature dataset with given workspace and dataset Name
    ''' By default, it uses an unknown coordinate system.
    ''' </summary>
    ''' <param name="Name">Feature dataset Name</param>
    ''' <param name="workspace">Workspace that will contain created FeatureDataset</param>
    ''' <param name="pSR">Optional spatial reference system. If not specified, 
    ''' an unknown coordinate system will be used  </param>
    ''' <returns>IFeatureDataset or nothing</returns>
    Public Function createDataset(ByVal Name As String, ByVal workspace As ESRI.ArcGIS.Geodatabase.IWorkspace, Optional ByVal pSR As ISpatialReference = Nothing) As IFeatureDataset
        On Error GoTo ErrorHandler
        ' The result is preset so that the error handler, which only shows a message, leaves the
        ' caller with Nothing.
        createDataset = Nothing
        If workspace Is Nothing Then Return Nothing
        If pSR Is Nothing Then
            pSR = New UnknownCoordinateSystem
            ' The domain extent times the units fits within a 32-bit integer. For example,
            ' 21474.83645 × 100000 = 2147483645, which is just under 2147483647, so coordinates
            ' keep a resolution of 0.00001 over that range.
            pSR.SetDomain(0, 21474.83645, 0, 21474.83645)
            pSR.SetFalseOriginAndUnits(0, 0, 100000)
            ' M and Z get the same 0 to 21474.83645 range so that all three ordinates share one
            ' precision.
            pSR.SetMDomain(0, 21474.83645)
            pSR.SetZDomain(0, 21474.83645)
            pSR.SetZFalseOriginAndUnits(0, 100000)
        End If

        ' The workspace must also implement IFeatureWorkspace. Otherwise the cast fails and the
        ' handler shows the message and returns Nothing.
        createDataset = DirectCast(workspace, IFeatureWorkspace).CreateFeatureDataset(Name, pSR)
        Exit Function
ErrorHandler:
        MsgBox(Err.Description, MsgBoxStyle.Information, "createDataset")
    End Function

    Public Function OpenRasterCatalog(ByVal sPath As String, ByVal sCatalogName As String) As IRasterCatalog
        On Error GoTo ErrHandle
        ' Only personal (Access) geodatabases are opened here. A path that is not such a workspace
        ' returns Nothing without any message.
        Dim pWS_F As IWorkspaceFactory = New AccessWorkspaceFactoryClass
        Dim bIsWs As Boolean = pWS_F.IsWorkspace(sPath)
        If bIsWs = False Then
            Exit Function
        End If
        ' The workspace is reached through IRasterWorkspaceEx because raster catalogs are opened
        ' from that interface. The 0 is the window handle passed to OpenFromFile.
        Dim pHW As IRasterWorkspaceEx = pWS_F.OpenFromFile(sPath, 0)

        Return pHW.OpenRasterCatalog(sCatalogName)
Exit1:
        Exit Function
ErrHandle:
        ' On any failure the user sees the error text and the function falls through with Nothing.
        MsgBox("Failed in opening raster dataset. " & Err.Description)
        GoTo Exit1
    End Function

    Public Function OpenFeatureClassInFeatureDataset(ByVal strWorkspace As String, ByVal strFeatureDataset As String, ByVal strFeatureClass As String) As IFeatureClass
        On Error GoTo ErrHandle
        Dim pWSF As IWorkspaceFactory = New AccessWorkspaceFactoryClass
        Dim pFWS As IFeatureWorkspace = pWSF.OpenFromFile(strWorkspace, 0)
        ' The named feature dataset must exist, or the call fails and the handler returns Nothing.
        Dim pFDS As IFeatureDataset = pFWS.OpenFeatureDataset(strFeatureDataset)
        ' The dataset's members are searched one by one. Only feature classes are considered, and
        ' the first exact name match wins.
        Dim pEnumDS As IEnumDataset = pFDS.Subsets
        Dim pDS As IDataset = pEnumDS.Next
        Do Until pDS Is Nothing
            If pDS.Type = esriDatasetType.esriDTFeatureClass Then
                If pDS.Name = strFeatureClass Then
                    ' The matched IDataset is returned as the feature class through an implicit
                    ' conversion.
                    OpenFeatureClassInFeatureDataset = pDS
                    Exit Function
                End If
            End If
            pDS = pEnumDS.Next
        Loop
        OpenFeatureClassInFeatureDataset = Nothing
        Exit Function
ErrHandle:
        ' Errors are swallowed with no message, so Nothing means either a missing class or a
        ' failure to open the workspace or dataset.
        OpenFeatureClassInFeatureDataset = Nothing
    End Function

    Public Function OpenTable(ByVal strWorkspace As String, ByVal strTable As String) As ITable
        On Error GoTo ErrHandle
        Dim pWSF As IWorkspaceFactory = New AccessWorkspaceFactoryClass
        Dim pFWS As IFeatureWorkspace = pWSF.OpenFromFile(strWorkspace, 0)
        ' Any table name the workspace can open is accepted, including feature classes, since
        ' those are tables too.
        OpenTable = pFWS.OpenTable(strTable)
        Exit Function
ErrHandle:
        OpenTable = Nothing
    End Function

    ''' <summary>
    ''' Return codes are -1 when the field is missing, -2 when it exists with another type, -3 when
    ''' the lookup itself throws, and otherwise its index. For example, asking for "AREA" as Double
    ''' when AREA is an Integer field gives -2.
    ''' </summary>
    Public Function GetFieldIndex(ByVal pTable As ITable, ByVal FieldType As esriFieldType, ByVal strFieldName As String) As Long
        Try
            Dim lFieldId As Long
            lFieldId = pTable.Fields.FindField(strFieldName)
            If lFieldId = -1 Then
                GetFieldIndex = -1
                Exit Function
            ElseIf pTable.Fields.Field(lFieldId).Type <> FieldType Then
                GetFieldIndex = -2
                Exit Function
            Else
                GetFieldIndex = lFieldId
            End If
        Catch
            GetFieldIndex = -3
        End Try
    End Function

    ''' <summary>
    ''' Creates IRasterValue object for use creating and manipulating a raster
    ''' </summary>
    ''' <param name="pRasterDs">rasterds to create the raster value from</param>
    Public Function createRasterValue(ByVal pRasterDs As IRasterDataset) As IRasterValue
        On Error GoTo ErrHandler
        Dim pRasterStorageDef As IRasterStorageDef
        pRasterStorageDef = New RasterStorageDefClass
        ' The storage definition sets LZ77 compression and bilinear resampling for pyramids on the
        ' output that this raster value describes.
        pRasterStorageDef.CompressionType = esriRasterCompressionType.esriRasterCompressionLZ77
        pRasterStorageDef.PyramidResampleType = rstResamplingTypes.RSP_BilinearInterpolation
        pRasterStorageDef.PyramidLevel = (-1)

        Dim pRasterValue As RasterValueClass
        pRasterValue = New RasterValueClass
        ' The dataset and the storage settings travel together in the returned value, which
        ' raster-creating calls can take as a single argument.
        pRasterValue.RasterDataset = pRasterDs
        pRasterValue.RasterStorageDef = pRasterStorageDef
        createRasterValue = pRasterValue
        pRasterStorageDef = Nothing
        Exit Function
ErrHandler:
        ' After a failure the function returns Nothing once the message box is closed.
        MsgBox(Err.Description, MsgBoxStyle.OkOnly, "createRasterValue")
    End Function
    ''' <summary>
    ''' Creates a table with the given FeatureWorkspace and Name. 
    ''' The created table only has one oid field that is required for geodatabase tables
    ''' </summary>
    ''' <param name="pFWS">IFeatureWorkspace to place the table in</param>
    ''' <param name="strName">Name of table to create</param>
    ''' <returns>ITable that was created or nothing</returns>
    Public Function createTable(ByVal pFWS As IFeatureWorkspace, ByVal strName As String) As ITable
        Dim pUID As UID
        Dim pFields As IFields
        Dim pFieldsEdit As IFieldsEdit
        Dim pField As IField
        Dim pOIDFieldEdit As IFieldEdit
        Dim inputTable As ITable
        Try
            If pFWS Is Nothing Then Exit Function
            pUID = New UIDClass
            ' "esriGeoDatabase.Object" makes rows plain objects rather than features, which fits a
            ' table with no geometry.
            pUID.Value = "esriGeoDatabase.Object"
            pFieldsEdit = New FieldsClass
            pField = New FieldClass
            pOIDFieldEdit = pField
            pField = New FieldClass
            pOIDFieldEdit = pField
            ' OBJECTID is the only field. Callers add any attribute fields after creation through
            ' the returned table.
            pOIDFieldEdit.Name = "OBJECTID"
            pOIDFieldEdit.AliasName = "object identifier"
            pOIDFieldEdit.Type = esriFieldType.esriFieldTypeOID
            pFieldsEdit.AddField(pField)
            pFields = pFieldsEdit
            ' No class extension is given, and the empty configuration keyword takes the workspace
            ' defaults.
            inputTable = pFWS.CreateTable(strName, pFields, pUID, Nothing, "")
            createTable = inputTable
        Catch ex As Exception
            ' The caught failure is re-raised through Err with number -1, keeping only the source
            ' and description text.
            Err.Raise(-1, Err.Source, Err.Description)
        End Try
    End Function
    ''' <summary>
    ''' Creates an Access FeatureClass.    
    ''' Depending on whether the pFWrkSp object is nothing, this function will either
    ''' Create the source sFCName in the workspace pFWrkSp or in the pFDS dataset.
    ''' </summary>
    ''' <param name="pFWrkSp">Workspace in which to create the feature class</param>
    ''' <param name="pFDS">The feature dataset</param>
    ''' <param name="sFCName">Name of the featureclass to be created</param>
    ''' <param name="shapeType">esriGeometryTypes usually line or polygon</param>
    ''' <param name="hasM">bool</param>
    ''' <param name="hasZ">bool</param>
    ''' <param name="pDomain">Extent</param>
    ''' <returns>An access feature class</returns>
    Public Function CreateAccessFeatureClass(ByVal pFWrkSp As IFeatureWorkspace, ByVal pFDS As IFeatureDataset, _
                ByVal sFCName As String, ByVal shapeType As ESRI.ArcGIS.Geometry.esriGeometryType, _
                ByVal hasM As Boolean, ByVal hasZ As Boolean, ByVal pDomain As IEnvelope) As IFeatureClass

        ' The spatial reference comes from the envelope, so pDomain must not be Nothing. Its
        ' extent values themselves are not used here.
        Dim pFieldsEdit As IFields = CreateBasicFields(shapeType, hasM, hasZ, pDomain.SpatialReference)

        Dim pFeatClassCLSID As UID = New UIDClass()
        pFeatClassCLSID.Value = "esriGeoDatabase.Feature"

        ' If both a workspace and a feature dataset are passed, the workspace wins and the class
        ' is created at the geodatabase root.
        If Not pFWrkSp Is Nothing Then
            CreateAccessFeatureClass = pFWrkSp.CreateFeatureClass(sFCName, _
               pFieldsEdit, _
               pFeatClassCLSID, _
               Nothing, _
               esriFeatureType.esriFTSimple, _
               "Shape", _
               "")
        ElseIf Not pFDS Is Nothing Then
            CreateAccessFeatureClass = pFDS.CreateFeatureClass(sFCName, _
            pFieldsEdit, _
            pFeatClassCLSID, _
            Nothing, _
            esriFeatureType.esriFTSimple, _
            "Shape", _
            "")

        Else
            ' With neither target supplied nothing is created, and no message or exception is
            ' raised.
            CreateAccessFeatureClass = Nothing
            Exit Function

        End If
    End Function
    ''' <summary>
    ''' Creates basic shape and objectid fields needed for a feature class based on given input.
    ''' </summary>
    ''' <param name="shapeType">line, point, etc</param>
    ''' <param name="pSpaRef">Must be one of Esri's coordinate systems</param>
    ''' <param name="dGridSize">min size or tolerance of a grid cell. something like 10. </param>
    ''' <returns>IFields</returns>
    ''' <remarks>Called from: CreateAccessFeatureClass</remarks>
    Public Function CreateBasicFields(ByVal shapeType As ESRI.ArcGIS.Geometry.esriGeometryType, ByVal hasM As Boolean, _
                ByVal hasZ As Boolean, ByVal pSpaRef As ISpatialReference, Optional ByVal dGridSize As Double = 0) As IFields
        Try
            Dim pFieldsEdit As IFieldsEdit = New Fields()
            Dim pFieldEdit As IFieldEdit = New Field()
            Dim pGeomDefEdit As IGeometryDefEdit = New GeometryDef()

            ' A grid size of zero or less is replaced. With XY precision it is the square of one
            ' hundredth of the domain area, and without it the value is 1000. For example, a
            ' domain of 0 to 1000 on both axes gives (1000000 / 100)^2 = 100000000.
            If dGridSize <= 0 Then
                If pSpaRef.HasXYPrecision Then
                    Dim xMin As Double, xMax As Double, yMin As Double, yMax As Double
                    pSpaRef.GetDomain(xMin, xMax, yMin, yMax)
                    dGridSize = (Math.Pow(((xMax - xMin) * (yMax - yMin)) / 100, 2))
                Else
                    dGridSize = 1000.0
                End If
            End If

            ' Obtain a geometry definition
            pGeomDefEdit.GeometryType = shapeType
            pGeomDefEdit.HasM = hasM
            pGeomDefEdit.HasZ = hasZ
            pGeomDefEdit.SpatialReference = pSpaRef
            ' A single spatial-index grid level is used, and its size is set on index 0 just
            ' below.
            pGeomDefEdit.GridCount = 1 ' use a spatial index
            pGeomDefEdit.set_GridSize(0, dGridSize)

            pFieldEdit = New Field()
            pFieldEdit.Name = "OBJECTID"
            pFieldEdit.AliasName = "OBJECTID"
            pFieldEdit.Type = esriFieldType.esriFieldTypeOID
            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field()
            pFieldEdit.Name = "SHAPE"
            ' The field is both nullable and required, so it cannot be removed from the schema
            ' even though individual rows may hold no shape.
            pFieldEdit.IsNullable = True
            pFieldEdit.Type = esriFieldType.esriFieldTypeGeometry
            pFieldEdit.GeometryDef = pGeomDefEdit
            pFieldEdit.Required = True
            pFieldsEdit.AddField(pFieldEdit)

            CreateBasicFields = pFieldsEdit
        Catch ex As Exception
            ' Only the message text is kept, under the "CreateBasicFields_ERR: " prefix.
            Throw New Exception("CreateBasicFields_ERR: " & ex.Message)
        End Try

    End Function

    Public Function createFeatureClass(ByVal pFWS As IFeatureWorkspace, ByVal Name As String, _
                                     ByVal featType As esriFeatureType, _
                                     Optional ByVal geomType As esriGeometryType = esriGeometryType.esriGeometryPoint, _
                                     Optional ByVal pfields As IFields = Nothing, _
                                     Optional ByVal pCLSID As UID = Nothing, _
                                     Optional ByVal pCLSEXT As UID = Nothing, _
                                     Optional ByVal ConfigWord As String = "") As IFeatureClass
        Dim pField As IField
        Dim i As Integer
        Dim shpFieldName As String
        Try
            If pFWS Is Nothing Then Exit Function
            If Name = "" Then Exit Function
            ' The class ID is derived from featType only when the caller passes none. The junction
            ' and edge branches also force the geometry type, overriding geomType, because network
            ' features need points or polylines. A caller-supplied pCLSID skips these overrides.
            If pCLSID Is Nothing Or pCLSID Is Nothing Then
                pCLSID = New UIDClass
                Select Case featType
                    Case esriFeatureType.esriFTSimple
                        pCLSID.Value = "esriGeoDatabase.Feature"
                    Case esriFeatureType.esriFTSimpleJunction
                        geomType = esriGeometryType.esriGeometryPoint
                        pCLSID.Value = "esriGeoDatabase.SimpleJunctionFeature"
                    Case esriFeatureType.esriFTComplexJunction
                        pCLSID.Value = "esriGeoDatabase.ComplexJunctionFeature"
                    Case esriFeatureType.esriFTSimpleEdge
                        geomType = esriGeometryType.esriGeometryPolyline
                        pCLSID.Value = "esriGeoDatabase.SimpleEdgeFeature"
                    Case esriFeatureType.esriFTComplexEdge
                        geomType = esriGeometryType.esriGeometryPolyline
                        pCLSID.Value = "esriGeoDatabase.ComplexEdgeFeature"
                    Case esriFeatureType.esriFTAnnotation
                        ' Annotation classes are not built here, so the function returns Nothing.
                        Exit Function
                End Select
            End If
            ' The default schema holds a geometry field and then OBJECTID, with no M or Z and no
            ' spatial reference on the geometry definition.
            If pfields Is Nothing Then
                Dim pFldsEdit As IFieldsEdit = New Fields

                Dim pGeoDef As IGeometryDef = New GeometryDef
                Dim pGeoDefEdit As IGeometryDefEdit = pGeoDef
                pGeoDefEdit.GeometryType = geomType
                pGeoDefEdit.GridCount = 1
                pGeoDefEdit.AvgNumPoints = 2
                pGeoDefEdit.HasM = False
                pGeoDefEdit.HasZ = False

                pField = New Field
                Dim pFieldEdit As IFieldEdit = pField
                pFieldEdit.Name = "shape"
                pFieldEdit.AliasName = "geometry"
                pFieldEdit.Type = esriFieldType.esriFieldTypeGeometry
                pFieldEdit.GeometryDef = pGeoDef
                pFldsEdit.AddField(pField)

                pField = New Field
                pFieldEdit = pField
                pFieldEdit.Name = "OBJECTID"
                pFieldEdit.AliasName = "object identifier"
                pFieldEdit.Type = esriFieldType.esriFieldTypeOID
                pFldsEdit.AddField(pField)
                pfields = pFldsEdit
            End If
            If pCLSEXT Is Nothing Then
                pCLSEXT = Nothing
            End If

            ' The shape field name is taken from the field list, and if several geometry fields
            ' exist the last one found is used.
            For i = 0 To pfields.FieldCount - 1
                If pfields.Field(i).Type = esriFieldType.esriFieldTypeGeometry Then
                    shpFieldName = pfields.Field(i).Name
                End If
            Next i
            ' The first three guards exit before this call, so the result stays Nothing for a
            ' missing workspace, an empty name or an annotation type.
            createFeatureClass = pFWS.CreateFeatureClass(Name, pfields, pCLSID, pCLSEXT, featType, shpFieldName, ConfigWord)
        Catch ex As Exception
            ' Failures are rethrown as a new exception holding only the original message.
            Throw New Exception("Could not create feature class: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' This mirrors createFeatureClass, but it creates the class inside a feature dataset and
    ''' reports errors with a message box instead of throwing.
    ''' </summary>
    Public Function createDatasetFeatureClass(ByVal pFDS As IFeatureDataset, ByVal Name As String, _
                                              ByVal featType As esriFeatureType, _
                                              Optional ByVal geomType As esriGeometryType = esriGeometryType.esriGeometryPoint, _
                                              Optional ByVal pfields As IFields = Nothing, _
                                              Optional ByVal pCLSID As UID = Nothing, _
                                              Optional ByVal pCLSEXT As UID = Nothing, _
                                              Optional ByVal ConfigWord As String = "") As IFeatureClass
        On Error GoTo ErrHandler
        Dim pField As IField
        Dim i As Integer
        Dim shpFieldName As String
        ' Presetting Nothing means every early exit and the error handler return Nothing.
        createDatasetFeatureClass = Nothing
        If pFDS Is Nothing Then Exit Function
        If Name = "" Then Exit Function
        If pCLSID Is Nothing Or pCLSID Is Nothing Then
            pCLSID = New UIDClass
            Select Case featType
                Case esriFeatureType.esriFTSimple
                    pCLSID.Value = "esriGeoDatabase.Feature"
                Case esriFeatureType.esriFTSimpleJunction
                    geomType = esriGeometryType.esriGeometryPoint
                    pCLSID.Value = "esriGeoDatabase.SimpleJunctionFeature"
                Case esriFeatureType.esriFTComplexJunction
                    pCLSID.Value = "esriGeoDatabase.ComplexJunctionFeature"
                Case esriFeatureType.esriFTSimpleEdge
                    geomType = esriGeometryType.esriGeometryPolyline
                    pCLSID.Value = "esriGeoDatabase.SimpleEdgeFeature"
                Case esriFeatureType.esriFTComplexEdge
                    geomType = esriGeometryType.esriGeometryPolyline
                    pCLSID.Value = "esriGeoDatabase.ComplexEdgeFeature"
                Case esriFeatureType.esriFTAnnotation
                    Exit Function
            End Select
        End If
        If pfields Is Nothing Then
            Dim pFldsEdit As IFieldsEdit = New Fields
            Dim pGeoDef As IGeometryDef = New GeometryDef
            Dim pGeoDefEdit As IGeometryDefEdit = pGeoDef
            pGeoDefEdit.GeometryType = geomType
            pGeoDefEdit.GridCount = 1
            pGeoDefEdit.AvgNumPoints = 2
            pGeoDefEdit.HasM = False
            pGeoDefEdit.HasZ = False
            pField = New Field
            Dim pFieldEdit As IFieldEdit = pField
            pFieldEdit.Name = "shape"
            pFieldEdit.AliasName = "geometry"
            pFieldEdit.Type = esriFieldType.esriFieldTypeGeometry
            pFieldEdit.GeometryDef = pGeoDef
            pFldsEdit.AddField(pField)
            pField = New Field
            pFieldEdit = pField
            pFieldEdit.Name = "OBJECTID"
            pFieldEdit.AliasName = "object identifier"
            pFieldEdit.Type = esriFieldType.esriFieldTypeOID
            pFldsEdit.AddField(pField)
            pfields = pFldsEdit
        End If
        If pCLSEXT Is Nothing Then
            pCLSEXT = Nothing
        End If

        For i = 0 To pfields.FieldCount - 1
            If pfields.Field(i).Type = esriFieldType.esriFieldTypeGeometry Then
                shpFieldName = pfields.Field(i).Name
            End If
        Next i
        ' The class is created inside pFDS, so the caller's fields must suit that dataset.
        createDatasetFeatureClass = pFDS.CreateFeatureClass(Name, pfields, pCLSID, pCLSEXT, featType, shpFieldName, ConfigWord)
        Exit Function
ErrHandler:
        MsgBox(Err.Description, MsgBoxStyle.Information, "createDatasetFeatureClass")
    End Function

    Public Sub CheckSpatialAnalystLicense()
        Dim retValue As Object
        Dim pUID As UID
        Dim pExtensionManager As IExtensionManagerAdmin
        On Error GoTo ErrHandler
        pUID = New UID
        ' The Spatial Analyst extension is identified by its ProgID. It must be added to the
        ' extension manager before FindExtension can return it.
        pUID.Value = "esriGeoAnalyst.SAExtension.1"
        pExtensionManager = New ExtensionManager
        pExtensionManager.AddExtension(pUID, retValue)
        Dim pExtension As IExtension = CType(pExtensionManager, IExtensionManager).FindExtension(pUID)
        Dim pExtensionConfig As IExtensionConfig = pExtension
        ' Enabling the extension checks out its license. A failure only shows a message, and
        ' nothing tells the caller whether it succeeded.
        pExtensionConfig.State = esriExtensionState.esriESEnabled
        Exit Sub
ErrHandler:
        MsgBox("Failed in Spatial Analyst License Checking" & Err.Description)
    End Sub

    ''' <summary>
    ''' sets the spatial analysis environment based on the input raster
    ''' </summary>
    ''' <param name="pGeoGrid">Input raster</param>    
    Public Function SetNewDefaultEnvironment(ByVal pGeoGrid As IGeoDataset) As IRasterAnalysisEnvironment
        On Error GoTo ErrHandler
        ' Only IRaster inputs are handled. Other geodatasets return Nothing, and so does any
        ' error, since the handler label just falls out of the function.
        If TypeOf pGeoGrid Is IRaster Then
            Dim pRasterAnalysis As IRasterAnalysisEnvironment
            pRasterAnalysis = New RasterAnalysis
            Dim pRasterProps As IRasterProps = CType(pGeoGrid, IRasterProps)
            Dim varCellSize As Object = pRasterProps.MeanCellSize().X
            ' assign new cell size
            Dim pRasterWS As IWorkspace
            ' The mean X cell size is applied only when it is non-zero, so a zero size leaves the
            ' existing cell-size setting alone.
            If varCellSize <> 0 Then pRasterAnalysis.SetCellSize(esriRasterEnvSettingEnum.esriRasterEnvValue, varCellSize)
            ' The output workspace is the workspace of the dataset behind the first band, so
            ' analysis results are written beside the input raster.
            pRasterWS = CType(CType(pRasterProps, IRasterBandCollection).Item(0), IDataset).Workspace
            If Not pRasterWS Is Nothing Then
                pRasterAnalysis.OutWorkspace = pRasterWS
            End If

            ' extent setting
            If Not pRasterProps.Extent Is Nothing Then
                pRasterAnalysis.SetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, pRasterProps.Extent)
            End If

            ' spatial reference
            If Not pRasterProps.SpatialReference Is Nothing Then pRasterAnalysis.OutSpatialReference = pRasterProps.SpatialReference
            ' Making this the new default lets later raster analysis environments start from this
            ' cell size, extent, workspace and spatial reference.
            pRasterAnalysis.SetAsNewDefaultEnvironment()
            Return pRasterAnalysis
        Else
            Return Nothing
        End If
ErrHandler:
    End Function

End Module

''' <summary>
''' The class is marked Serializable, so all five private fields, including the user-point flag, are
''' saved and restored with each instance.
''' </summary>
<Serializable()> _
Public Class PointElev
    Private mX As Double
    Private mY As Double
    Private mS As Double
    Private mZ As Double
    Private bUserPoint As Boolean

    Public Sub New()
        ' A new point is not a user point until IsUserPoint is set. All coordinates start at 0.
        bUserPoint = False
    End Sub

    Public Property X() As Double
        Get
            Return mX
        End Get
        Set(ByVal value As Double)
            mX = value
        End Set
    End Property

    Public Property Y() As Double
        Get
            Return mY
        End Get
        Set(ByVal value As Double)
            mY = value
        End Set
    End Property

    Public Property Z() As Double
        Get
            Return mZ
        End Get
        Set(ByVal value As Double)
            mZ = value
        End Set
    End Property

    Public Property S() As Double
        Get
            Return mS
        End Get
        Set(ByVal value As Double)
            mS = value
        End Set
    End Property

    Public Property IsUserPoint() As Boolean
        Get
            Return bUserPoint
        End Get
        Set(ByVal value As Boolean)
            bUserPoint = value
        End Set
    End Property
End Class
