Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.WshpTools

' The length and point operators evaluated as ExtractParams does, on a small data folder in geographic
' NAD 1983: the watershed Wshed (the rectangle (0, 0)-(3, 2), HYDROID 1), the stream Stream (from (2.5, 0.5) to
' (0.5, 0.5), DRAINID 1), the meridian line Meridian (from (0, 0) to (0, 1)) and the grid Dem (3 x 2 cells of 1, the
' cell under the stream's start without data).
Public Class LengthAndPointOperatorsTests

    Private Shared Wshed, Stream, Meridian As IFeature
    Private Shared ReadOnly Folder As String = MakeData()

    Private Shared Function Op(name As String) As IWSHParamOp
        Return CType(ApConfigBasic.TryToCreateObject("ESRI.PRIREFEN.WSHPTools." & name), IWSHParamOp)
    End Function

    Private Shared Function Shape(Of T As New)(sr As ISpatialReference, ParamArray xy As Double()) As IGeometry
        Dim pc As IPointCollection = CType(New T, IPointCollection)
        For i As Integer = 0 To xy.Length - 1 Step 2
            pc.AddPoint(New PointClass With {.X = xy(i), .Y = xy(i + 1)})
        Next
        CType(pc, IGeometry).SpatialReference = sr
        Return CType(pc, IGeometry)
    End Function

    ' A shapefile in the shape's spatial reference with double fields, holding one feature with the values.
    Private Shared Function Add(ws As IFeatureWorkspace, name As String, type As esriGeometryType, geom As IGeometry, ParamArray values As Object()) As IFeature
        Dim flds As IFieldsEdit = New FieldsClass
        Dim gd As IGeometryDefEdit = New GeometryDefClass
        gd.GeometryType_2 = type
        gd.SpatialReference_2 = geom.SpatialReference
        flds.AddField(New FieldClass With {.Name_2 = "Shape", .Type_2 = esriFieldType.esriFieldTypeGeometry, .GeometryDef_2 = gd})
        For i As Integer = 0 To values.Length - 1 Step 2
            flds.AddField(New FieldClass With {.Name_2 = CStr(values(i)), .Type_2 = esriFieldType.esriFieldTypeDouble})
        Next
        Dim fc As IFeatureClass = ws.CreateFeatureClass(name, flds, Nothing, Nothing, esriFeatureType.esriFTSimple, "Shape", "")
        Dim feat As IFeature = fc.CreateFeature()
        feat.Shape = geom
        For i As Integer = 0 To values.Length - 1 Step 2
            feat.Value(fc.FindField(CStr(values(i)))) = values(i + 1)
        Next
        feat.Store()
        Return fc.GetFeature(feat.OID)
    End Function

    Private Shared Function MakeData() As String
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "lenpt008_" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(dir)
        Dim ws As IFeatureWorkspace = CType(New ShapefileWorkspaceFactoryClass().OpenFromFile(dir, 0), IFeatureWorkspace)
        Dim gcs As ISpatialReference = New SpatialReferenceEnvironmentClass().CreateGeographicCoordinateSystem(esriSRGeoType.esriSRGeo_NAD1983)
        Wshed = Add(ws, "Wshed", esriGeometryType.esriGeometryPolygon, Shape(Of PolygonClass)(gcs, 0, 0, 0, 2, 3, 2, 3, 0, 0, 0), "HYDROID", 1)
        Stream = Add(ws, "Stream", esriGeometryType.esriGeometryPolyline, Shape(Of PolylineClass)(gcs, 2.5, 0.5, 0.5, 0.5), "DRAINID", 1)
        Meridian = Add(ws, "Meridian", esriGeometryType.esriGeometryPolyline, Shape(Of PolylineClass)(gcs, 0, 0, 0, 1), "DRAINID", 1)
        IO.File.WriteAllText(IO.Path.Combine(dir, "Dem.asc"), "ncols 3" & vbLf & "nrows 2" & vbLf & "xllcorner 0" & vbLf & "yllcorner 0" & vbLf & "cellsize 1" & vbLf & "NODATA_value -9999" & vbLf & "10 20 30" & vbLf & "40 50 -9999" & vbLf)
        Return dir
    End Function

    ' The configuration's parameter (ArcHydroTools.xml, WshParams) with the extra settings, its layers found in the
    ' data folder.
    Private Shared Function Field(tag As String, extra As String) As ApField
        ApConfig.initConfig("ArcHydroTools.xml")
        Dim mgr As ApProgworkMgr = ApConfigWork.pApProgMgr
        Dim f As ApField = mgr.GetApFields(mgr.GetFunctionParamNode(ApConfigWork.GetConfigNodeName("ArcHydroTools.xml"), "WshParams", "ApFields[@TagName='ApFields']")).GetApFieldByTagName(tag)
        If f.ApLayers IsNot Nothing Then
            For Each l As ApLayer In f.ApLayers.Values
                ApConfig.FindpLayer4ApLayerWithoutMap(l, "", Folder)
            Next
        End If
        f.AdditionalParams &= extra
        Return f
    End Function

    Private Shared Function Data(msg As String, line As IFeature) As dCollection
        Dim d As New dCollection
        d.Add(msg, "MSG") : d.Add(ApConfigWork.pApProgMgr, "PROGMGR") : d.Add(Wshed, "LOCALFEATURE") : d.Add(Wshed, "MFEATURE") : d.Add(line, "LFEATURE")
        Return d
    End Function

    ' Lengths asked in kilometres of layers in degrees: the line's length is its geodesic length (one degree of
    ' meridian, 110.57 km), not degrees times radians per degree; the stream and perimeter operators, which have no
    ' metres for degrees, refuse with the reason instead of writing such a value.
    <Fact>
    Public Sub LengthsInKilometres_OfGeographicLayers_AreGeodesicOrRefused()
        Dim lineLen As ApField = Field("LINELEN", ";UNITS=KM")
        Dim d As dCollection = Data("", Meridian)
        Assert.Equal(0S, Op("LineLengthLineOp").Evaluate(lineLen, Nothing, Nothing, Nothing, d))
        Assert.InRange(CDbl(lineLen.Value), 110.56, 110.59)

        Dim streamLen As ApField = Field("STREAMLEN", ";UNITS=KM")
        d = Data("", Stream)
        Assert.Equal(1S, Op("LineLengthOp").Evaluate(streamLen, Nothing, Nothing, Nothing, d))
        Assert.Null(streamLen.Value)
        Assert.Equal("XY coordinate unit for the line layer is not set.", d.GetValueString("MSG", ""))

        Dim perimeter As ApField = Field("PERIMETER", ";UNITS=KM")
        d = Data("", Stream)
        Assert.Equal(1S, Op("PerimeterOp").Evaluate(perimeter, Nothing, Nothing, CType(Wshed.ShapeCopy, IPolygon), d))
        Assert.Null(perimeter.Value)
        Assert.Equal("XY coordinate unit for the line layer is not set.", d.GetValueString("MSG", ""))
    End Sub

    ' A unit the operators do not convert to: the length is written unconverted, as the message says.
    <Fact>
    Public Sub LengthInAnUnknownUnit_IsWrittenUnconverted()
        Dim utm As ISpatialReference = CType(New SpatialReferenceEnvironmentClass(), ISpatialReferenceFactory).CreateESRISpatialReferenceFromPRJ("PROJCS[""NAD_1983_UTM_Zone_17N"",GEOGCS[""GCS_North_American_1983"",DATUM[""D_North_American_1983"",SPHEROID[""GRS_1980"",6378137.0,298.257222101]],PRIMEM[""Greenwich"",0.0],UNIT[""Degree"",0.0174532925199433]],PROJECTION[""Transverse_Mercator""],UNIT[""Meter"",1.0]]")
        Dim perimeter As ApField = Field("PERIMETER", ";UNITS=YD")
        Dim d As dCollection = Data("", Stream)
        Assert.Equal(0S, Op("PerimeterOp").Evaluate(perimeter, Nothing, Nothing, CType(Shape(Of PolygonClass)(utm, 0, 0, 0, 2, 3, 2, 3, 0, 0, 0), IPolygon), d))
        Assert.Equal(10.0, CDbl(perimeter.Value))
        Assert.Equal("Conversion to unit ""YD"" is not handled by the program.  No unit conversion was performed for the parameter PERIMETER.", d.GetValueString("MSG", ""))

        Dim lineLen As ApField = Field("LINELEN", ";UNITS=YD")
        Dim ws As IFeatureWorkspace = CType(New ShapefileWorkspaceFactoryClass().OpenFromFile(Folder, 0), IFeatureWorkspace)
        d = Data("", Add(ws, "UtmLine", esriGeometryType.esriGeometryPolyline, Shape(Of PolylineClass)(utm, 0, 0, 3, 4), "DRAINID", 1))
        Assert.Equal(0S, Op("LineLengthLineOp").Evaluate(lineLen, Nothing, Nothing, Nothing, d))
        Assert.Equal(5.0, CDbl(lineLen.Value))
    End Sub

    ' The grid has no value under the stream's start: the field is failed, and the message goes on a line of its own
    ' after those already in MSG.
    <Fact>
    Public Sub PointValueWithoutData_FailsAndKeepsTheEarlierMessages()
        Dim elev As ApField = Field("ELEV2D", "")
        Dim d As dCollection = Data("Earlier message.", Stream)
        Assert.Equal(1S, Op("Point2DLineOp").Evaluate(elev, Nothing, Nothing, Nothing, d))
        Assert.Null(elev.Value)
        Assert.Equal("Earlier message." & vbCrLf & "No raster found under point for line with DrainID 1.", d.GetValueString("MSG", ""))
    End Sub
End Class
