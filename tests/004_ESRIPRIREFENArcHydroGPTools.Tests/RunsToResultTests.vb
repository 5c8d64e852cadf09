Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

' Jobs of 004 that stopped before their result (a field the tool never declared, a host tool the stand-in lacked), run
' as the host's geoprocessor runs them on small shapefiles and tables each test makes.
Public Class RunsToResultTests

    ' Group basin Tc walks each catchment of the group (by its GROUPID) down the preferential links to the terminal
    ' one: the longest time becomes the basin's TC and that of its new group longest flow path.
    <Fact>
    Public Sub ComputeTcGroupBasin_WritesTheLongestTimeOfTheGroupsCatchments()
        Host.Session.Start()
        Dim dir As String = Data()
        Dim ws As IFeatureWorkspace = ArcHydroGPToolsTests.Open(dir)
        TestData.Layer(ws, "GroupBasin", esriGeometryType.esriGeometryPolygon, {"HYDROID", "TC"}, {TestData.Square(0, 0, 20), 222, 0})
        TestData.Layer(ws, "Catchment", esriGeometryType.esriGeometryPolygon, {"HYDROID", "TC", "ISTERMINAL", "GROUPID"},
                       {TestData.Square(0, 10, 10), 1, 0.5, 0, 222}, {TestData.Square(0, 0, 10), 3, 0.7, 1, 222})
        TestData.Layer(ws, "PrefLink", esriGeometryType.esriGeometryPolyline, {"FEATUREID1", "FEATUREID2", "TT_CONCENTRATED", "TT_PIPE", "TT_CHANNEL"}, {Line(5, 15, 5, 5), 1, 3, 1.0, 0, 0})
        TestData.Layer(ws, "LongestFlowPath", esriGeometryType.esriGeometryPolyline, {"DRAINID"}, {Line(2, 18, 5, 15), 1})
        Dim lines As List(Of String) = Run("ComputeTcGroupBasin", dir, "{0}\GroupBasin.shp", "{0}\Catchment.shp", "{0}\PrefLink.shp", "{0}\LongestFlowPath.shp", "{0}\GroupLfp.shp")
        Assert.Equal("Succeeded (ComputeTcGroupBasin).", lines.Last())
        Assert.Equal(1.5, CDbl(ArcHydroGPToolsTests.Rows(dir, "GroupBasin", "TC").Single()(0)), 6)
        Dim lfp As Object() = ArcHydroGPToolsTests.Rows(dir, "GroupLfp", "DRAINID", "TC").Single()
        Assert.Equal(222, CInt(lfp(0)))
        Assert.Equal(1.5, CDbl(lfp(1)), 6)
    End Sub

    ' Update Vector Data copies the original workspace to the updated one with the host's Copy tool, then refills its
    ' HydroID table from the new workspace's.
    <Fact>
    Public Sub UpdateVectorData_CopiesTheOriginalWorkspace_AndTakesTheNewHydroIDTable()
        Host.Session.Start()
        Dim dir As String = Data()
        For Each g As String In {"orig.gdb", "newer.gdb"}
            IO.Directory.CreateDirectory(IO.Path.Combine(dir, g))
            TestData.Layer(ArcHydroGPToolsTests.Open(IO.Path.Combine(dir, g)), "Catchment", esriGeometryType.esriGeometryPolygon, {"HYDROID"}, {TestData.Square(0, 0, 10), 1})
            TestData.Layer(ArcHydroGPToolsTests.Open(IO.Path.Combine(dir, g)), "APUNIQUEID", Nothing, {"LAYERKEY$", "UNIQUEID"}, {"Catchment", If(g = "orig.gdb", 3, 5)})
        Next
        Dim lines As List(Of String) = Run("UpdateVectorData", dir, "{0}\orig.gdb", "{0}\newer.gdb", "{0}\upd.gdb")
        Assert.Equal("Succeeded (UpdateVectorData).", lines.Last())
        Dim upd As String = IO.Path.Combine(dir, "upd.gdb")
        Assert.Equal(1, CInt(ArcHydroGPToolsTests.Rows(upd, "Catchment", "HYDROID").Single()(0)))
        Assert.Equal(5, CInt(ArcHydroGPToolsTests.Rows(upd, "APUNIQUEID", "UNIQUEID").Single()(0)))
    End Sub

    ' A culvert junction with a preferred edge upstream gets a preferential link from the catchment of the structure's
    ' upstream point (its POINT_TYPE_DESC UIC in the hydraulic element points) to that of the culvert.
    <Fact>
    Public Sub AddPointStructureHydroEdges_AddsAPreferentialLinkAtTheCulvert()
        Host.Session.Start()
        Dim dir As String = IO.Path.Combine(Data(), "AH.gdb")
        IO.Directory.CreateDirectory(dir)
        Dim ws As IFeatureWorkspace = ArcHydroGPToolsTests.Open(dir)
        Dim jct As Object()() = {New Object() {Pt(10, 35), 61, "Inlet", "Point Structure", 8.0, 0, 61, "UIC"},
                                 New Object() {Pt(20, 20), 63, "CULV", "Point Structure", 5.0, 1, 63, ""},
                                 New Object() {Pt(20, 0), 64, "Outfall", "Outlet", 2.0, 0, 64, ""}}
        TestData.Layer(ws, "Junction", esriGeometryType.esriGeometryPoint, {"HYDROID", "HYDRAULIC_TYPE_DESC$", "FTYPE$", "ELEV", "ISPREFERRED", "JUNCTIONID", "POINT_TYPE_DESC$"}, jct)
        TestData.Layer(ws, "HydroEdge", esriGeometryType.esriGeometryPolyline, {"HYDROID", "ISPREFERRED", "FTYPE$", "FLOWDIR"},
                       {Line(10, 35, 20, 20), 71, 1, "Linear Structure", 0}, {Line(20, 20, 20, 0), 72, 0, "Stream", 0})
        TestData.Layer(ws, "SinkPoint", esriGeometryType.esriGeometryPoint, {"HYDROID"}, {Pt(15, 25), 111}, {Pt(25, 5), 112})
        TestData.Layer(ws, "Catchment", esriGeometryType.esriGeometryPolygon, {"HYDROID"},
                       {TestData.Square(0, 20, 20), 1}, {TestData.Square(20, 20, 20), 2}, {Square2(0, 0, 40, 20), 3})
        TestData.Layer(ws, "PrefNode", esriGeometryType.esriGeometryPoint, {"HYDROID", "SINKID", "DRAINID"}, {Pt(10, 30), 211, 0, 1}, {Pt(20, 10), 213, 0, 3})
        TestData.Layer(ws, "PrefLink", esriGeometryType.esriGeometryPolyline, {"HYDROID", "FNID", "TNID", "FEATUREID1", "FEATUREID2", "ISFLIPPED"}, {Line(10, 30, 20, 10), 201, 211, 213, 1, 3, 0})
        Dim lines As List(Of String) = Run("AddPointStructureHydroEdgesToPreferentialLink", dir, "{0}\Junction", "{0}\HydroEdge", "{0}\SinkPoint", "{0}\Catchment",
                                           "{0}\PrefNode", "{0}\PrefLink", "{0}\Junction")
        Assert.Contains("1 new preferential link(s) generated.", lines)
        Assert.Equal("Succeeded (AddPointStructureHydroEdgesToPreferentialLink).", lines.Last())
        Assert.Equal(2, ArcHydroGPToolsTests.Rows(dir, "PrefLink", "HYDROID").Count)
    End Sub

    ' Accumulate Incremental Time Series sums each subwatershed's incremental series (of the selected ones, all where
    ' the layer has no selection) into its S-curve, written to the target table.
    <Fact>
    Public Sub AccumulateIncrementalTimeSeries_WritesEachSubwatershedsSCurve()
        Host.Session.Start()
        Dim dir As String = TimeSeriesData()
        Dim lines As List(Of String) = Run("AccumulateIncrementalTimeSeries", dir, "{0}\Subwatershed", "{0}\TimeSeries", "{0}\VariableDefinition", "1", "2", "01/01/2020", "01/03/2020", "{0}\TSOut")
        Assert.Equal("Succeeded (AccumulateIncrementalTimeSeries).", lines.Last())
        Assert.Equal({0.5, 1.2}, ArcHydroGPToolsTests.Rows(dir, "TSOut", "FEATUREID", "TSVALUE").Where(Function(r) CInt(r(0)) = 181).Select(Function(r) Math.Round(CDbl(r(1)), 6)))
    End Sub

    ' Green-Ampt excess rain joins the soil and land use lookup tables to the SLURP polygons (read through the layer's
    ' display table), writes their values into the polygons and the excess rain series of each subwatershed.
    <Fact>
    Public Sub ComputeGreenAmptExcessRain_TakesTheJoinedLookupValues_AndWritesTheExcessRain()
        Host.Session.Start()
        Dim dir As String = TimeSeriesData()
        Dim ws As IFeatureWorkspace = ArcHydroGPToolsTests.Open(dir)
        TestData.Layer(ws, "SoilLUPrecipPoly", esriGeometryType.esriGeometryPolygon, {"HYDROID", "KEYFROM", "PCTFROM", "SOILCODE$", "LANDUSECODE$", "PCTIMP", "DCIA", "KSAT", "SOILSTORAGE", "SOILSUCTION", "POROSITY"},
                       {TestData.Square(0, 10, 10), 171, 181, 100, "A", "U", 0, 0, 0, 0, 0, 0}, {TestData.Square(0, 0, 10), 172, 182, 100, "B", "F", 0, 0, 0, 0, 0, 0})
        TestData.Layer(ws, "SoilLookup", Nothing, {"SOILCODE$", "KSAT", "SOILSTORAGE", "SOILSUCTION", "POROSITY"}, {"A", 1.0, 0.1, 2.0, 0.4}, {"B", 0.5, 0.2, 4.0, 0.3})
        TestData.Layer(ws, "LandUseLookup", Nothing, {"LANDUSECODE$", "PCTIMP", "DCIA"}, {"U", 50, 40}, {"F", 5, 2})
        Dim lines As List(Of String) = Run("ComputeGreenAmptExcessRain", dir, "{0}\Subwatershed", "{0}\SoilLUPrecipPoly", "{0}\SoilLookup", "{0}\LandUseLookup", "{0}\TimeSeries", "{0}\VariableDefinition",
                                           "1", "2", "01/01/2020", "01/03/2020", "1", "0.4", "1", "0.3", "{0}\TSOut")
        Assert.Equal("Succeeded (ComputeGreenAmptExcessRain).", lines.Last())
        Assert.Equal({New Object() {40.0, 1.0}, New Object() {2.0, 0.5}}, ArcHydroGPToolsTests.Rows(dir, "SoilLUPrecipPoly", "DCIA", "KSAT").Select(Function(r) New Object() {CDbl(r(0)), CDbl(r(1))}))
        Assert.Equal(4, ArcHydroGPToolsTests.Rows(dir, "TSOut", "TSVALUE").Count)
    End Sub

    ' A geodatabase folder with two subwatersheds, their incremental rain (variable 1) of two days and the variable
    ' definitions (1 rain, 2 excess, both incremental).
    Private Shared Function TimeSeriesData() As String
        Dim dir As String = IO.Path.Combine(Data(), "TS.gdb")
        IO.Directory.CreateDirectory(dir)
        Dim ws As IFeatureWorkspace = ArcHydroGPToolsTests.Open(dir)
        TestData.Layer(ws, "Subwatershed", esriGeometryType.esriGeometryPolygon, {"HYDROID", "NAME$"}, {TestData.Square(0, 10, 10), 181, "S1"}, {TestData.Square(0, 0, 10), 182, "S2"})
        TestData.Layer(ws, "TimeSeries", Nothing, {"FEATUREID", "VARID", "TSTIME$", "TSVALUE", "TSTIME_DBL"},
                       {181, 1, "01/01/2020", 0.5, 43831}, {181, 1, "01/02/2020", 0.7, 43832}, {182, 1, "01/01/2020", 0.2, 43831}, {182, 1, "01/02/2020", 0.4, 43832})
        TestData.Layer(ws, "VariableDefinition", Nothing, {"HYDROID", "VARNAME$", "TIMESTEP", "TIMEUNITS$", "DATATYPE"}, {1, "Rain", 1, "Day", 3}, {2, "Excess", 1, "Day", 3})
        Return dir
    End Function

    Private Shared Function Run(tool As String, dir As String, ParamArray values As String()) As List(Of String)
        Dim lines As New List(Of String)
        Host.Geoprocessor.Run(tool, values.Select(Function(v) String.Format(v, dir.Replace("/", "\"))).ToList(), AddressOf lines.Add)
        Return lines
    End Function

    ' A new empty folder for a test's data.
    Private Shared Function Data() As String
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "archydrofollow_" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(dir)
        Return dir
    End Function

    Private Shared Function Pt(x As Double, y As Double) As IGeometry
        Return New PointClass With {.X = x, .Y = y}
    End Function

    ' The rectangle from x0, y0 to x1, y1.
    Private Shared Function Square2(x0 As Double, y0 As Double, x1 As Double, y1 As Double) As IGeometry
        Dim pg As IPointCollection = New PolygonClass
        For Each c As Double() In {New Double() {x0, y0}, New Double() {x0, y1}, New Double() {x1, y1}, New Double() {x1, y0}, New Double() {x0, y0}}
            pg.AddPoint(New PointClass With {.X = c(0), .Y = c(1)})
        Next
        Return CType(pg, IGeometry)
    End Function

    ' A 2D line through the x, y pairs.
    Private Shared Function Line(ParamArray c As Double()) As IGeometry
        Dim pl As IPointCollection = New PolylineClass
        For i As Integer = 0 To c.Length - 1 Step 2
            pl.AddPoint(New PointClass With {.X = c(i), .Y = c(i + 1)})
        Next
        Return CType(pl, IGeometry)
    End Function
End Class
