Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

' The jobs of 004 that run the geoprocessor's Spatial Join (its names of repeated fields) and Frequency
' tools, and look for the map's standalone tables by name.
Public Class SpatialJoinAndFrequencyTests

    ' Remove Duplicate Terminal Sinks: group basin 1401 holds terminal catchments 101 and 103 (102 between them); the
    ' boundary node 301 of 101 is the lower one, so 103 is the duplicate. Its boundary node 302 joins it and 102 (a
    ' second spatial join: the catchments' HydroIDs read as HYDROID_1 and HYDROID_12), the drain connection 2102
    ' between them names the boundary drainage line 2202, and the HydroEdge on that line becomes preferred.
    <Fact>
    Public Sub RemoveDuplicateTerminalSinks_SetsTheEdgeBetweenTheDuplicateAndItsNeighbourPreferred()
        Host.Session.Start()
        Dim dir As String = ConfigurationTests.Data()
        IO.File.WriteAllText(IO.Path.Combine(dir, "Dem.asc"), "ncols 3" & vbLf & "nrows 1" & vbLf & "xllcorner 0" & vbLf & "yllcorner 0" & vbLf &
                             "cellsize 10" & vbLf & "NODATA_value -9999" & vbLf & "3 2 1" & vbLf)
        Dim gdb As String = IO.Path.Combine(dir, "AH.gdb")
        IO.Directory.CreateDirectory(gdb)
        Dim ws As IFeatureWorkspace = ArcHydroGPToolsTests.Open(gdb)
        Dim poly = esriGeometryType.esriGeometryPolygon, pnt = esriGeometryType.esriGeometryPoint, ln = esriGeometryType.esriGeometryPolyline
        TestData.Layer(ws, "GroupBasin", poly, {"HYDROID", "NbTerminalSinks", "ISPITTED"}, {TestData.Square(0, 0, 30), 1401, 2, 0})
        TestData.Layer(ws, "Catchment", poly, {"HYDROID", "GRIDID", "NEXTDOWNID", "DRAINID", "JUNCTIONID", "GROUPID", "ISTERMINAL"},
                       {TestData.Square(0, 0, 10), 101, 1, -1, 101, 301, 1401, 1}, {TestData.Square(10, 0, 10), 102, 2, 101, 102, 301, 1401, 0}, {TestData.Square(20, 0, 10), 103, 3, -1, 103, 302, 1401, 1})
        TestData.Layer(ws, "SinkPoint", pnt, {"HYDROID", "ISTERMINAL", "DRAINID"}, {New PointClass With {.X = 5, .Y = 5}, 501, 1, 101}, {New PointClass With {.X = 25, .Y = 5}, 502, 1, 103})
        TestData.Layer(ws, "HydroEdge", ln, {"HYDROID", "FLOWDIR", "FTYPE$", "DRAINID", "ISPREFERRED", "FROMNODE", "TONODE", "NEXTDOWNID"},
                       {ConfigurationTests.Line(10, 0, 10, 10), 601, 1, "Boundary", 101, 0, 0, 0, -1}, {ConfigurationTests.Line(20, 0, 20, 10), 602, 1, "Boundary", 102, 0, 0, 0, -1})
        TestData.Layer(ws, "HydroJunction", pnt, {"HYDROID", "NEXTDOWNID", "DRAINID", "FTYPE$", "ELEV"},
                       {New PointClass With {.X = 10, .Y = 5}, 301, -1, 101, "Boundary Node", 2}, {New PointClass With {.X = 20, .Y = 5}, 302, -1, 103, "Boundary Node", 5})
        TestData.Layer(ws, "DrainageBoundary", ln, {"HYDROID", "DRAINID"}, {ConfigurationTests.Line(10, 0, 10, 10), 801, 101}, {ConfigurationTests.Line(20, 0, 20, 10), 802, 102})
        TestData.Layer(ws, "BndDL", ln, {"HYDROID", "GRIDID", "NEXTDOWNID", "DRAINID", "LINKID", "FTYPE$"},
                       {ConfigurationTests.Line(10, 0, 10, 10), 2201, 1, -1, 101, 2101, "Boundary"}, {ConfigurationTests.Line(20, 0, 20, 10), 2202, 2, -1, 102, 2102, "Boundary"})
        TestData.Layer(ws, "DrainConn", Nothing, {"FEATUREID", "FEATUREID1", "FEATUREID2", "CONNECTTYPE$"}, {2101, 101, 102, "Boundary"}, {2102, 102, 103, "Boundary"})
        TestData.Layer(ws, "PrefNode", pnt, {"HYDROID", "SINKID", "DRAINID", "ISCONNECTED"})
        TestData.Layer(ws, "PrefLink", ln, {"HYDROID", "FNID", "TNID", "FEATUREID1", "FEATUREID2", "ISFLIPPED"})
        Dim lines As List(Of String) = ConfigurationTests.Run("RemoveDuplicateTerminalSinksfromGroupBasin", dir, "{0}\AH.gdb\GroupBasin", "{0}\AH.gdb\Catchment", "{0}\AH.gdb\SinkPoint", "{0}\AH.gdb\HydroEdge",
                                           "{0}\AH.gdb\HydroJunction", "{0}\AH.gdb\DrainageBoundary", "{0}\AH.gdb\BndDL", "{0}\AH.gdb\DrainConn", "{0}\Dem.asc", "{0}\AH.gdb\PrefNode", "{0}\AH.gdb\PrefLink")
        Dim text As String = String.Join(vbLf, lines)
        Assert.Contains("1 edge(s) updated and set as preferred.", text)
        Assert.EndsWith("Succeeded (RemoveDuplicateTerminalSinksfromGroupBasin).", text)
        Assert.Equal({0, 1}, ArcHydroGPToolsTests.Rows(gdb, "HydroEdge", "ISPREFERRED").Select(Function(r) CInt(r(0))))
    End Sub

    ' Set Flow Direction Using Preferential Link: the link from catchment 101 to 102 covers edge 501 of 101 (drawn
    ' against it: FLOWDIR 2) and edge 502 of 102 (drawn with it: 1); the count of links an edge lies in comes from
    ' the geoprocessor's Frequency tool.
    <Fact>
    Public Sub SetFlowDirectionUsingPreferentialLink_SetsEachEdgeAlongItsLink()
        Host.Session.Start()
        Dim dir As String = ConfigurationTests.Data()
        Dim ws As IFeatureWorkspace = ArcHydroGPToolsTests.Open(dir)
        TestData.Layer(ws, "HydroEdge", esriGeometryType.esriGeometryPolyline, {"HYDROID", "FLOWDIR", "FTYPE$", "DRAINID", "ISPREFERRED"},
                       {ConfigurationTests.Line(0, 0, 10, 0), 501, 0, "Link", 101, 1}, {ConfigurationTests.Line(10, 0, 20, 0), 502, 0, "Link", 102, 1})
        TestData.Layer(ws, "PreferentialLink", esriGeometryType.esriGeometryPolyline, {"HYDROID", "FNID", "TNID", "FEATUREID1", "FEATUREID2", "ISFLIPPED", "FEATUREID"},
                       {ConfigurationTests.Line(0, 0, 20, 0), 1101, 1201, 1202, 101, 102, 0, 501})
        Dim text As String = String.Join(vbLf, ConfigurationTests.Run("SetFlowDirectionUsingPreferentialLink", dir, "{0}\HydroEdge.shp", "{0}\PreferentialLink.shp"))
        Assert.EndsWith("Succeeded (SetFlowDirectionUsingPreferentialLink).", text)
        Assert.Equal({2, 1}, ArcHydroGPToolsTests.Rows(dir, "HydroEdge", "FLOWDIR").Select(Function(r) CInt(r(0))))
    End Sub

    ' Export to ICPR (Green-Ampt parameters) with the soil and land use lookup tables named as the map's standalone
    ' tables: the export finds them there and writes their zones.
    <Fact>
    Public Sub ExportToICPRGAParams_FindsTheLookupTablesOfTheMapByName()
        Host.Session.Start()
        Dim dir As String = ConfigurationTests.GreenAmptInMap()
        Dim text As String = String.Join(vbLf, ConfigurationTests.Run("ExportToICPRGAParams", dir, "Subwatershed", "SoilLUPrecipPoly", "SoilLookup", "LandUseLookup", "{0}", "{0}\icprga.xml"))
        Assert.EndsWith("Succeeded (ExportToICPRGAParams).", text)
        Dim xml As String = IO.File.ReadAllText(IO.Path.Combine(dir, "icprga.xml"))
        Assert.Contains("<SoilZone Name=""A"" KSat=""1""", xml)
        Assert.Contains("<LandUseZone Name=""U"" PctImpervious=""50"" DCIA=""40""", xml)
    End Sub
End Class
