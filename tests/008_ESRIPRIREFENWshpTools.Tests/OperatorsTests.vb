Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.WshpTools

' Each parameter of the configuration (ArcHydroTools.xml, WshParams) evaluated by the operator its CUSTOPNAME names,
' its datasets found by name in a small data folder (as ExtractParams finds them): the watershed Wshed (the 3 x 2
' rectangle, HYDROID 1, REGION 4), the 3D stream Stream (drawn downstream from (2.5, 0.5, 60) to (0.5, 0.5, 40),
' DRAINID 1), the gage Gage (the point (1.5, 0.5), DRAINID 1, STAID 7, REGION 4), the grid Dem (3 x 2 cells of 1, rows
' 10 20 30 / 40 50 60) and the rest the configuration names. The scratch geodatabase AHNetTemp.gdb is made beforehand:
' creating it calls the Windows-only MakeSureDirectoryPathExists (IMAGEHLP.DLL).
Public Class OperatorsTests

    Private Shared ReadOnly Folder As String = MakeData()

    ' A shapefile (geographic NAD 1983) with double fields, holding one feature with the given values where a shape is given;
    ' without a type, a dBASE table.
    Private Shared Function Add(ws As IFeatureWorkspace, name As String, type As esriGeometryType, shape As IGeometry, ParamArray values As Object()) As IFeature
        Dim flds As IFieldsEdit = New FieldsClass
        If type <> esriGeometryType.esriGeometryNull Then
            Dim gd As IGeometryDefEdit = New GeometryDefClass
            gd.GeometryType_2 = type
            gd.HasZ_2 = TypeOf shape Is IZAware
            gd.SpatialReference_2 = New SpatialReferenceEnvironmentClass().CreateGeographicCoordinateSystem(esriSRGeoType.esriSRGeo_NAD1983)
            Dim shp As IFieldEdit = New FieldClass
            shp.Name_2 = "Shape" : shp.Type_2 = esriFieldType.esriFieldTypeGeometry : shp.GeometryDef_2 = CType(gd, IGeometryDef)
            flds.AddField(shp)
        End If
        For i As Integer = 0 To values.Length - 1 Step 2
            Dim f As IFieldEdit = New FieldClass
            f.Name_2 = CStr(values(i)) : f.Type_2 = esriFieldType.esriFieldTypeDouble
            flds.AddField(f)
        Next
        If type = esriGeometryType.esriGeometryNull Then
            ws.CreateTable(name, flds, Nothing, Nothing, "")
            Return Nothing
        End If
        Dim fc As IFeatureClass = ws.CreateFeatureClass(name, flds, Nothing, Nothing, esriFeatureType.esriFTSimple, "Shape", "")
        If shape Is Nothing Then Return Nothing
        Dim feat As IFeature = fc.CreateFeature()
        shape.SpatialReference = CType(fc, IGeoDataset).SpatialReference
        feat.Shape = shape
        For i As Integer = 0 To values.Length - 1 Step 2
            feat.Value(fc.FindField(CStr(values(i)))) = values(i + 1)
        Next
        feat.Store()
        Return fc.GetFeature(feat.OID)
    End Function

    Private Shared Function Points(Of T As New)(ParamArray xyz As Double()) As T
        Dim pc As IPointCollection = CType(New T, IPointCollection)
        Dim n As Integer = If(TypeOf pc Is IPolygon, 2, 3)
        If n = 3 Then CType(pc, IZAware).ZAware = True
        For i As Integer = 0 To xyz.Length - 1 Step n
            pc.AddPoint(New PointClass With {.X = xyz(i), .Y = xyz(i + 1), .Z = If(n = 3, xyz(i + 2), 0)})
        Next
        Return CType(pc, T)
    End Function

    Private Shared Wshed, Stream, Gage As IFeature

    Private Shared Sub Grid(dir As String, name As String, rows As String)
        IO.File.WriteAllText(IO.Path.Combine(dir, name & ".asc"), "ncols 3" & vbLf & "nrows 2" & vbLf & "xllcorner 0" & vbLf & "yllcorner 0" & vbLf & "cellsize 1" & vbLf & "NODATA_value -9999" & vbLf & rows & vbLf)
    End Sub

    Private Shared Function MakeData() As String
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "wshpop008_" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(dir)
        Dim ws As IFeatureWorkspace = CType(New ShapefileWorkspaceFactoryClass().OpenFromFile(dir, 0), IFeatureWorkspace)
        Wshed = Add(ws, "Wshed", esriGeometryType.esriGeometryPolygon, Points(Of PolygonClass)(0, 0, 0, 2, 3, 2, 3, 0, 0, 0), "HYDROID", 1, "DRAINID", 1, "REGION", 4)
        Stream = Add(ws, "Stream", esriGeometryType.esriGeometryPolyline, Points(Of PolylineClass)(2.5, 0.5, 60, 0.5, 0.5, 40), "HYDROID", 11, "DRAINID", 1, "FROMNODE", 2, "TONODE", 1, "DRAINAREA", 6)
        Gage = Add(ws, "Gage", esriGeometryType.esriGeometryPoint, New PointClass With {.X = 1.5, .Y = 0.5}, "HYDROID", 21, "DRAINID", 1, "STAID", 7, "REGION", 4)
        Add(ws, "BasinLengthPoint", esriGeometryType.esriGeometryPoint, Nothing, "DRAINID", 0, "SRCTYPE", 0)
        Add(ws, "BasinLength", esriGeometryType.esriGeometryPolyline, Nothing, "DRAINID", 0)
        Add(ws, "GageWshed", esriGeometryType.esriGeometryNull, Nothing, "DRAINID", 0, "STAID", 0)
        Add(ws, "GageRegion", esriGeometryType.esriGeometryNull, Nothing, "FEATUREID", 0, "REGION", 0)
        IO.Directory.CreateDirectory(IO.Path.Combine(dir, "AHNetTemp.gdb"))
        Grid(dir, "Dem", "10 20 30" & vbLf & "40 50 60")
        Grid(dir, "Fdr", "16 16 16" & vbLf & "16 16 16")
        Grid(dir, "Fac", "0 1 2" & vbLf & "0 1 2")
        Return dir
    End Function

    ' The parameter as the configuration defines it, its datasets found in the data folder the way ExtractParams
    ' finds them (and the watershed layer where one is given), evaluated by its operator: the value, or the message when the
    ' operator gives one.
    Private Shared Function Compute(tag As String, Optional watershedLayer As Object = Nothing) As String
        ApConfig.initConfig("ArcHydroTools.xml")
        Dim mgr As ApProgworkMgr = ApConfigWork.pApProgMgr
        Dim node As Xml.XmlNode = mgr.GetFunctionParamNode(ApConfigWork.GetConfigNodeName("ArcHydroTools.xml"), "WshParams", "ApFields[@TagName='ApFields']")
        Dim fields As ApFields = mgr.GetApFields(node)
        Dim field As ApField = fields.GetApFieldByTagName(tag)
        If field.ApLayers IsNot Nothing Then
            For Each l As ApLayer In field.ApLayers.Values
                If l.TagName <> "RelatedParams" Then ApConfig.FindpLayer4ApLayerWithoutMap(l, "", Folder)
            Next
        End If
        Dim data As New dCollection
        data.Add("", "MSG") : data.Add(mgr, "PROGMGR") : data.Add(fields, "CAPFIELDS") : data.Add("%", "PARAMDELIMITER")
        data.Add("1", "OID") : data.Add("1", "MOID") : data.Add(Folder, "TempLocation") : data.Add(Folder, "DATAPATH")
        data.Add(Wshed, "LOCALFEATURE") : data.Add(Wshed, "MFEATURE") : data.Add(Stream, "LFEATURE") : data.Add(Gage, "PFEATURE")
        fields.GetApFieldByTagName("AREA").Value = 6
        If watershedLayer IsNot Nothing Then data.Add(watershedLayer, "WATERSHEDFLAYER")
        Dim op As IWSHParamOp = CType(ApConfigBasic.TryToCreateObject(field.GetAdditionalParams().GetValueString("CUSTOPNAME")), IWSHParamOp)
        Dim status As Short = op.Evaluate(field, Nothing, Nothing, CType(Wshed.ShapeCopy, IPolygon), data)
        Return status & "|" & CStr(field.Value) & "|" & data.GetValueString("MSG", "")
    End Function

    ' The operators that compute a value, with the configuration's settings (UNITS=DD, POINT, DOWNSTREAMPOINT=0 /
    ' UPSTREAMPOINT=1: the outlet is the stream's end, (0.5, 0.5), at 40 on the grid; its start, (2.5, 0.5), at 60).
    <Theory>
    <InlineData("AREA", "6")> <InlineData("PERIMETER", "10")> <InlineData("CENTROIDX", "1.5")> <InlineData("CENTROIDY", "1")>
    <InlineData("DERIVED", "12")> <InlineData("REGION", "4")> <InlineData("STREAMLEN", "2")> <InlineData("RELSTREAMLEN", "2")>
    <InlineData("GAGEX", "1.5")> <InlineData("GAGEY", "0.5")> <InlineData("GAGEELEV", "50")> <InlineData("GAGEREGION", "4")>
    <InlineData("POLYREGION", "4")> <InlineData("LINESTAID", "7")> <InlineData("LINELEN", "2")> <InlineData("SINUOSITY", "1")>
    <InlineData("LINELAT", "0.5")> <InlineData("LINELON", "0.5")> <InlineData("POINTLAT", "0.5")> <InlineData("POINTLON", "1.5")>
    <InlineData("SLOPELINE", "10")> <InlineData("SLOPE2D", "10")> <InlineData("SLOPE3D", "10")> <InlineData("ELEVDIFF", "20")>
    <InlineData("ELEV2D", "60")> <InlineData("ELEV3D", "60")>
    Public Sub Operator_ComputesItsParameter(tag As String, value As String)
        Assert.Equal("0|" & value & "|", Compute(tag))
    End Sub

    ' Two operators write what lies in the watershed (or under its point) into an output table, keyed by the
    ' watershed's HydroID (DRAINID) or the point's (FEATUREID).
    <Theory>
    <InlineData("STAID", "GageWshed", "DRAINID=1;STAID=7")>
    <InlineData("POLYREGIONS", "GageRegion", "FEATUREID=21;REGION=4")>
    Public Sub Operator_WritesTheFeaturesItFindsIntoItsOutputTable(tag As String, table As String, row As String)
        Assert.Equal("0||", Compute(tag))
        Dim t As ITable = CType(New ShapefileWorkspaceFactoryClass().OpenFromFile(Folder, 0), IFeatureWorkspace).OpenTable(table)
        Dim r As IRow = t.Search(Nothing, False).NextRow()
        Assert.Equal(row, String.Join(";", row.Split(";"c).Select(Function(kv) kv.Split("="c)(0) & "=" & CStr(r.Value(t.FindField(kv.Split("="c)(0)))))))
    End Sub

    ' The flow path operators need Spatial Analyst (not available here) or the host's geoprocessing tools (refused by
    ' the stand-in): they end with the code's own message; the geoprocessing operator's ends at its Buffer tool.
    <Theory>
    <InlineData("BASINLEN", "-1||Error when computing local parameter BASINLEN: The Spatial Analyst extension is not available: no licence for it here. lineposition 64.")>
    <InlineData("LFP", "0||Error when computing parameter LFP for the local watershed: The Spatial Analyst extension is not available: no licence for it here. line= 20.")>
    <InlineData("LFPPREPRO", "1||Error when computing parameter LFPPREPRO for the local watershed: The Spatial Analyst extension is not available: no licence for it here. line= 50.")>
    <InlineData("MAINFLOWPATH", "1||Error when computing parameter MAINFLOWPATH for the local watershed: The Spatial Analyst extension is not available: no licence for it here. line= 220.")>
    <InlineData("GPRESULT", "0||Error when computing parameter GPRESULT for the local watershed: .")>
    Public Sub Operator_WithoutSpatialAnalystOrGeoprocessing_EndsWithTheCodesMessage(tag As String, result As String)
        Assert.Equal(result, Compute(tag).Split(ChrW(13), ChrW(10))(0))
    End Sub

    ' The geoprocessing operator's tool fails (Buffer): its one-feature layer wshed_ML1 is deleted all the same, so
    ' the next run can make it again; deleting it once more finds nothing.
    <Fact>
    Public Sub GeoprocessingOperator_WhoseToolFails_DeletesItsLayer()
        Compute("GPRESULT")
        Dim args As ESRI.ArcGIS.esriSystem.IVariantArray = New ESRI.ArcGIS.esriSystem.VarArray
        args.Add("wshed_ML1")
        Assert.ThrowsAny(Of Exception)(Function() New ESRI.ArcGIS.Geoprocessing.GeoProcessor().Execute("Delete_management", args, Nothing))
    End Sub

    ' The geoprocessing operator's one-feature layer cannot be made (the watershed layer given has lost its data): the
    ' run says so in its message instead of ending as if it had succeeded.
    <Fact>
    Public Sub GeoprocessingOperator_WhoseLayerCannotBeMade_SaysSo()
        Assert.StartsWith("0||Error when computing parameter GPRESULT for the local watershed:", Compute("GPRESULT", New ESRI.ArcGIS.Carto.FeatureLayerClass))
    End Sub
End Class
