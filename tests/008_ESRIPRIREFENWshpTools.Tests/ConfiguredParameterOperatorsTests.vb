Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.WshpTools

' Parameters of the configuration (ArcHydroTools.xml, WshParams) evaluated by the operators their CUSTOPNAME names, on
' a small data folder in geographic NAD 1983: the watershed Wshed (the 3 x 2 rectangle, HYDROID 1, REGION 4), a second
' watershed Other (HYDROID 2, DRAINID 2) that no gage or stream belongs to, the 3D stream Stream (drawn downstream from
' (2.5, 0.5, 60) to (0.5, 0.5, 40), DRAINID 1), the gage Gage ((1.5, 0.5), DRAINID 1) and the grid Dem (rows 10 20 30 /
' 40 50 60).
Public Class ConfiguredParameterOperatorsTests

    Private Shared ReadOnly Folder As String = MakeData()
    Private Shared Wshed, Other, Stream, Gage As IFeature

    ' A shapefile with double fields holding one feature with the given values.
    Private Shared Function Add(ws As IFeatureWorkspace, name As String, type As esriGeometryType, shape As IGeometry, ParamArray values As Object()) As IFeature
        Dim flds As IFieldsEdit = New FieldsClass
        Dim gd As IGeometryDefEdit = New GeometryDefClass
        gd.GeometryType_2 = type
        gd.HasZ_2 = TypeOf shape Is IZAware AndAlso CType(shape, IZAware).ZAware
        gd.SpatialReference_2 = New SpatialReferenceEnvironmentClass().CreateGeographicCoordinateSystem(esriSRGeoType.esriSRGeo_NAD1983)
        flds.AddField(New FieldClass With {.Name_2 = "Shape", .Type_2 = esriFieldType.esriFieldTypeGeometry, .GeometryDef_2 = CType(gd, IGeometryDef)})
        For i As Integer = 0 To values.Length - 1 Step 2
            flds.AddField(New FieldClass With {.Name_2 = CStr(values(i)), .Type_2 = esriFieldType.esriFieldTypeDouble})
        Next
        Dim fc As IFeatureClass = ws.CreateFeatureClass(name, flds, Nothing, Nothing, esriFeatureType.esriFTSimple, "Shape", "")
        Dim feat As IFeature = fc.CreateFeature()
        shape.SpatialReference = CType(fc, IGeoDataset).SpatialReference
        feat.Shape = shape
        For i As Integer = 0 To values.Length - 1 Step 2
            feat.Value(fc.FindField(CStr(values(i)))) = values(i + 1)
        Next
        feat.Store()
        Return fc.GetFeature(feat.OID)
    End Function

    Private Shared Function Shape(Of T As New)(hasZ As Boolean, ParamArray xyz As Double()) As IGeometry
        Dim pc As IPointCollection = CType(New T, IPointCollection)
        Dim n As Integer = If(hasZ, 3, 2)
        If hasZ Then CType(pc, IZAware).ZAware = True
        For i As Integer = 0 To xyz.Length - 1 Step n
            pc.AddPoint(New PointClass With {.X = xyz(i), .Y = xyz(i + 1), .Z = If(hasZ, xyz(i + 2), 0)})
        Next
        Return CType(pc, IGeometry)
    End Function

    Private Shared Function MakeData() As String
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "cfgops008_" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(dir)
        Dim ws As IFeatureWorkspace = CType(New ShapefileWorkspaceFactoryClass().OpenFromFile(dir, 0), IFeatureWorkspace)
        Wshed = Add(ws, "Wshed", esriGeometryType.esriGeometryPolygon, Shape(Of PolygonClass)(False, 0, 0, 0, 2, 3, 2, 3, 0, 0, 0), "HYDROID", 1, "DRAINID", 1, "REGION", 4)
        Other = Add(ws, "Other", esriGeometryType.esriGeometryPolygon, Shape(Of PolygonClass)(False, 3, 0, 3, 2, 5, 2, 5, 0, 3, 0), "HYDROID", 2, "DRAINID", 2, "REGION", 5)
        Stream = Add(ws, "Stream", esriGeometryType.esriGeometryPolyline, Shape(Of PolylineClass)(True, 2.5, 0.5, 60, 0.5, 0.5, 40), "HYDROID", 11, "DRAINID", 1)
        Gage = Add(ws, "Gage", esriGeometryType.esriGeometryPoint, New PointClass With {.X = 1.5, .Y = 0.5}, "HYDROID", 21, "DRAINID", 1, "STAID", 7)
        IO.File.WriteAllText(IO.Path.Combine(dir, "Dem.asc"), "ncols 3" & vbLf & "nrows 2" & vbLf & "xllcorner 0" & vbLf & "yllcorner 0" & vbLf & "cellsize 1" & vbLf & "NODATA_value -9999" & vbLf & "10 20 30" & vbLf & "40 50 60" & vbLf)
        Return dir
    End Function

    ' The parameter as the configuration defines it, with the given settings put in its AdditionalParams (replacing
    ' the configuration's value of the same key), evaluated for the watershed (local, or global) by its operator:
    ' status|value|MSG, where MSG held msg before. With related, its layers also hold a RelatedParams layer.
    Private Shared Function Compute(tag As String, settings As String, wsh As IFeature, Optional isGlobal As Boolean = False, Optional withPolygon As Boolean = True, Optional msg As String = "", Optional related As Boolean = False) As String
        ApConfig.initConfig("ArcHydroTools.xml")
        Dim mgr As ApProgworkMgr = ApConfigWork.pApProgMgr
        Dim fields As ApFields = mgr.GetApFields(mgr.GetFunctionParamNode(ApConfigWork.GetConfigNodeName("ArcHydroTools.xml"), "WshParams", "ApFields[@TagName='ApFields']"))
        Dim field As ApField = fields.GetApFieldByTagName(tag)
        Dim pairs As List(Of String) = field.AdditionalParams.Split(";"c).ToList()
        For Each kv As String In settings.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
            pairs.RemoveAll(Function(p) p.Split("="c)(0) = kv.Split("="c)(0))
            pairs.Add(kv)
        Next
        field.AdditionalParams = String.Join(";", pairs)
        If field.ApLayers IsNot Nothing Then
            For Each l As ApLayer In field.ApLayers.Values
                ApConfig.FindpLayer4ApLayerWithoutMap(l, "", Folder)
            Next
        End If
        If related Then field.ApLayers.Add(New ApLayer With {.TagName = "RelatedParams", .Name = "RelatedParams"}, "RelatedParams")
        Dim data As New dCollection
        data.Add(msg, "MSG") : data.Add(mgr, "PROGMGR") : data.Add(fields, "CAPFIELDS") : data.Add("%", "PARAMDELIMITER")
        data.Add("1", "OID") : data.Add("1", "MOID") : data.Add(Folder, "TempLocation") : data.Add(Folder, "DATAPATH")
        data.Add(wsh, "LOCALFEATURE") : data.Add(wsh, "MFEATURE") : data.Add(Stream, "LFEATURE") : data.Add(Gage, "PFEATURE")
        Dim op As IWSHParamOp = CType(ApConfigBasic.TryToCreateObject(field.GetAdditionalParams().GetValueString("CUSTOPNAME")), IWSHParamOp)
        Dim status As Short
        If isGlobal Then
            status = op.GetGlobalParameter(field, Nothing, Nothing, If(withPolygon, CType(wsh.ShapeCopy, IPolygon), Nothing), data)
        Else
            status = op.Evaluate(field, Nothing, Nothing, If(withPolygon, CType(wsh.ShapeCopy, IPolygon), Nothing), data)
        End If
        Return status & "|" & CStr(field.Value) & "|" & data.GetValueString("MSG", "")
    End Function

    ' A ratio outside 0..1 is refused: no value, and the failure is the status the caller reads (not 0, success).
    <Theory>
    <InlineData("SLOPE3D", "DOWNSTREAMPOINT=2")> <InlineData("SLOPELINE", "UPSTREAMPOINT=2")> <InlineData("SLOPE2D", "DOWNSTREAMPOINT=2")>
    <InlineData("SINUOSITY", "DOWNSTREAMPOINT=2")> <InlineData("ELEV3D", "POINT=2")>
    Public Sub Operator_WithARatioOutOfRange_FailsWithoutAValue(tag As String, settings As String)
        Dim result As String() = Compute(tag, settings, Wshed).Split("|"c)
        Assert.Equal("1", result(0))
        Assert.Equal("", result(1))
        Assert.Contains("should be defined a value between 0 and 1.", result(2))
    End Sub

    ' For a watershed without a gage the point operators fail, and the messages of the parameters computed before stay
    ' in MSG ahead of theirs.
    <Theory>
    <InlineData("GAGEX", False)> <InlineData("GAGEY", False)> <InlineData("GAGEELEV", False)> <InlineData("GAGEREGION", False)>
    <InlineData("GAGEX", True)> <InlineData("GAGEY", True)> <InlineData("GAGEELEV", True)>
    Public Sub PointOperator_ForAWatershedWithoutItsPoint_FailsAndKeepsEarlierMessages(tag As String, isGlobal As Boolean)
        Dim result As String() = Compute(tag, "", Other, isGlobal, msg:="Earlier message.").Split("|"c)
        Assert.Equal("1", result(0))
        Assert.Equal("", result(1))
        Assert.StartsWith("Earlier message." & vbCrLf, result(2))
        Assert.Contains("found for watershed 2.", result(2))
    End Sub

    ' A point parameter configured with its point layer and a RelatedParams layer is computed for the global watershed
    ' as for the local one, not refused for having two layers.
    <Theory>
    <InlineData("GAGEX", "1.5")> <InlineData("GAGEY", "0.5")>
    Public Sub PointOperator_WithARelatedParamsLayer_ComputesTheGlobalValue(tag As String, value As String)
        Assert.Equal("0|" & value & "|", Compute(tag, "", Wshed, isGlobal:=True, related:=True))
    End Sub

    ' The elevation at the gage is read also when the caller gives no polygon (as the line and point computations do).
    <Fact>
    Public Sub GageElevation_WithoutAPolygon_IsRead()
        Assert.Equal("0|50|", Compute("GAGEELEV", "", Wshed, withPolygon:=False))
    End Sub

    ' A stream in degrees asked in metres: its geodesic length (2 degrees of longitude at 0.5 N, about 222.6 km), both
    ' for the local and the global watershed; not the degrees times radians per degree (0.035).
    <Theory>
    <InlineData(False)> <InlineData(True)>
    Public Sub RelativeStreamLength_OfAStreamInDegreesInMetres_IsItsGeodesicLength(isGlobal As Boolean)
        Dim result As String() = Compute("RELSTREAMLEN", "UNITS=M", Wshed, isGlobal).Split("|"c)
        Assert.Equal("0", result(0))
        Assert.InRange(CDbl(result(1)), 222000.0, 223000.0)
    End Sub

    ' The elevation of a 3D stream in degrees asked in metres: its Z has no unit known (no vertical system), so it is
    ' refused instead of being multiplied by radians per degree (60 -> 1.047).
    <Fact>
    Public Sub Elevation3D_OfAStreamInDegreesWithoutAVerticalUnit_IsRefused()
        Assert.Equal("1||XY coordinate unit for the line layer is not set.", Compute("ELEV3D", "UNITS=M", Wshed))
    End Sub

    ' The upstream point given below the downstream point measures the same stretch: a sinuosity of 1 for the straight
    ' stream, not -1.
    <Fact>
    Public Sub Sinuosity_WithTheUpstreamPointBelowTheDownstreamPoint_IsPositive()
        Assert.Equal("0|1|", Compute("SINUOSITY", "DOWNSTREAMPOINT=1;UPSTREAMPOINT=0", Wshed))
    End Sub
End Class
