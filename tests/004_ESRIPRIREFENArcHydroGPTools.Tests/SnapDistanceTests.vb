' One test checks how Remove Duplicate Terminal Sinks treats boundary nodes lying just off a
' catchment edge. It builds a one-row DEM and a small Arc Hydro geodatabase of two group basins,
' each holding two terminal catchments. It runs the tool through the shared Run helper, then reads
' back the catchments' terminal flags and the edges' preferred flags. The DEM's cell size fixes
' the search distance, and the two nodes are placed on either side of it.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

' The search distance that Remove Duplicate Terminal Sinks passes to the geoprocessor's Spatial Join and
' Select Layer By Location (the DEM cell size / 100 "Feet", here 0.05 Feet = 0.01524 m on data in metres).
Public Class SnapDistanceTests

    ' Group basin 1401: the lower boundary node 301 of terminal catchment 101 lies 0.01 m off its edge (within the
    ' distance), so it is joined as if on the edge: 103 is the duplicate and the edge 602 to its neighbour becomes
    ' preferred. Group basin 1402: node 312 of terminal 203 lies 0.05 m off (beyond it): it is left out, 203 is set -1.
    <Fact>
    Public Sub RemoveDuplicateTerminalSinks_JoinsBoundaryNodesWithinTheSnapDistance()
        Host.Session.Start()
        Dim dir As String = ConfigurationTests.Data()
        ' The tool reads only the cell size of 5 here, giving 5 / 100 = 0.05 Feet; changing it
        ' moves the threshold that the nodes at x 10.01 and 59.95 are meant to straddle.
        IO.File.WriteAllText(IO.Path.Combine(dir, "Dem.asc"), "ncols 3" & vbLf & "nrows 1" & vbLf & "xllcorner 0" & vbLf & "yllcorner 0" & vbLf &
                             "cellsize 5" & vbLf & "NODATA_value -9999" & vbLf & "3 2 1" & vbLf)
        Dim gdb As String = IO.Path.Combine(dir, "AH.gdb")
        IO.Directory.CreateDirectory(gdb)
        Dim ws As IFeatureWorkspace = ArcHydroGPToolsTests.Open(gdb)
        Dim poly = esriGeometryType.esriGeometryPolygon, pnt = esriGeometryType.esriGeometryPoint, ln = esriGeometryType.esriGeometryPolyline
        ' Each group basin declares two terminal sinks, so each one has a duplicate for the tool
        ' to resolve.
        TestData.Layer(ws, "GroupBasin", poly, {"HYDROID", "NbTerminalSinks", "ISPITTED"}, {TestData.Square(0, 0, 30), 1401, 2, 0}, {TestData.Square(40, 0, 30), 1402, 2, 0})
        ' Ten-metre squares in a row: in 1401, 102 drains to terminal 101 beside terminal 103; in
        ' 1402, 202 drains to terminal 203 beside terminal 201.
        TestData.Layer(ws, "Catchment", poly, {"HYDROID", "GRIDID", "NEXTDOWNID", "DRAINID", "JUNCTIONID", "GROUPID", "ISTERMINAL"},
                       {TestData.Square(0, 0, 10), 101, 1, -1, 101, 301, 1401, 1}, {TestData.Square(10, 0, 10), 102, 2, 101, 102, 301, 1401, 0}, {TestData.Square(20, 0, 10), 103, 3, -1, 103, 302, 1401, 1},
                       {TestData.Square(40, 0, 10), 201, 4, -1, 201, 311, 1402, 1}, {TestData.Square(50, 0, 10), 202, 5, 203, 202, 312, 1402, 0}, {TestData.Square(60, 0, 10), 203, 6, -1, 203, 312, 1402, 1})
        TestData.Layer(ws, "SinkPoint", pnt, {"HYDROID", "ISTERMINAL", "DRAINID"}, {New PointClass With {.X = 5, .Y = 5}, 501, 1, 101}, {New PointClass With {.X = 25, .Y = 5}, 502, 1, 103},
                       {New PointClass With {.X = 45, .Y = 5}, 511, 1, 201}, {New PointClass With {.X = 65, .Y = 5}, 512, 1, 203})
        TestData.Layer(ws, "HydroEdge", ln, {"HYDROID", "FLOWDIR", "FTYPE$", "DRAINID", "ISPREFERRED", "FROMNODE", "TONODE", "NEXTDOWNID"},
                       {ConfigurationTests.Line(10, 0, 10, 10), 601, 1, "Boundary", 101, 0, 0, 0, -1}, {ConfigurationTests.Line(20, 0, 20, 10), 602, 1, "Boundary", 102, 0, 0, 0, -1},
                       {ConfigurationTests.Line(50, 0, 50, 10), 611, 1, "Boundary", 201, 0, 0, 0, -1}, {ConfigurationTests.Line(60, 0, 60, 10), 612, 1, "Boundary", 202, 0, 0, 0, -1})
        ' Node 301 is 0.01 m from the edge at x 10, under 0.01524 m; node 312 is 0.05 m from the
        ' edge at x 60, over it.
        TestData.Layer(ws, "HydroJunction", pnt, {"HYDROID", "NEXTDOWNID", "DRAINID", "FTYPE$", "ELEV"},
                       {New PointClass With {.X = 10.01, .Y = 5}, 301, -1, 101, "Boundary Node", 2}, {New PointClass With {.X = 20, .Y = 5}, 302, -1, 103, "Boundary Node", 5},
                       {New PointClass With {.X = 50, .Y = 5}, 311, -1, 201, "Boundary Node", 7}, {New PointClass With {.X = 59.95, .Y = 5}, 312, -1, 203, "Boundary Node", 3})
        TestData.Layer(ws, "DrainageBoundary", ln, {"HYDROID", "DRAINID"}, {ConfigurationTests.Line(10, 0, 10, 10), 801, 101}, {ConfigurationTests.Line(20, 0, 20, 10), 802, 102},
                       {ConfigurationTests.Line(50, 0, 50, 10), 811, 201}, {ConfigurationTests.Line(60, 0, 60, 10), 812, 202})
        ' Each boundary drainage line's LINKID is matched by a DrainConn row that pairs the two
        ' catchments it separates.
        TestData.Layer(ws, "BndDL", ln, {"HYDROID", "GRIDID", "NEXTDOWNID", "DRAINID", "LINKID", "FTYPE$"},
                       {ConfigurationTests.Line(10, 0, 10, 10), 2201, 1, -1, 101, 2101, "Boundary"}, {ConfigurationTests.Line(20, 0, 20, 10), 2202, 2, -1, 102, 2102, "Boundary"},
                       {ConfigurationTests.Line(50, 0, 50, 10), 2211, 4, -1, 201, 2111, "Boundary"}, {ConfigurationTests.Line(60, 0, 60, 10), 2212, 5, -1, 202, 2112, "Boundary"})
        TestData.Layer(ws, "DrainConn", Nothing, {"FEATUREID", "FEATUREID1", "FEATUREID2", "CONNECTTYPE$"}, {2101, 101, 102, "Boundary"}, {2102, 102, 103, "Boundary"},
                       {2111, 201, 202, "Boundary"}, {2112, 202, 203, "Boundary"})
        ' The preferential node and link layers start with fields but no rows, ready to receive
        ' the tool's output.
        TestData.Layer(ws, "PrefNode", pnt, {"HYDROID", "SINKID", "DRAINID", "ISCONNECTED"})
        TestData.Layer(ws, "PrefLink", ln, {"HYDROID", "FNID", "TNID", "FEATUREID1", "FEATUREID2", "ISFLIPPED"})
        ' GetFiles lists only the shapefiles made above, so the projection must be written after
        ' every layer exists.
        For Each shp As String In IO.Directory.GetFiles(gdb, "*.shp") ' in metres (a later stamp: the classes are read again)
            IO.File.WriteAllText(IO.Path.ChangeExtension(shp, ".prj"), "PROJCS[""UTM"",UNIT[""Meter"",1.0]]")
            IO.File.SetLastWriteTimeUtc(shp, Date.UtcNow.AddMinutes(1))
        Next
        ' The output lines are joined into one string so that Contains matches a substring within
        ' them.
        Dim text As String = String.Join(vbLf, ConfigurationTests.Run("RemoveDuplicateTerminalSinksfromGroupBasin", dir, "{0}\AH.gdb\GroupBasin", "{0}\AH.gdb\Catchment", "{0}\AH.gdb\SinkPoint",
                                           "{0}\AH.gdb\HydroEdge", "{0}\AH.gdb\HydroJunction", "{0}\AH.gdb\DrainageBoundary", "{0}\AH.gdb\BndDL", "{0}\AH.gdb\DrainConn", "{0}\Dem.asc", "{0}\AH.gdb\PrefNode", "{0}\AH.gdb\PrefLink"))
        Assert.Contains("1 edge(s) updated and set as preferred.", text)
        ' Zeros are dropped, leaving 101, 103, 201, 203 in that order: the duplicates 103 and 203
        ' become -1.
        Assert.Equal({1, -1, 1, -1}, ArcHydroGPToolsTests.Rows(gdb, "Catchment", "ISTERMINAL").Where(Function(r) CInt(r(0)) <> 0).Select(Function(r) CInt(r(0))))
        ' The rows are 601, 602, 611, 612; only 602, the edge toward 103's neighbour, turns
        ' preferred.
        Assert.Equal({0, 1, 0, 0}, ArcHydroGPToolsTests.Rows(gdb, "HydroEdge", "ISPREFERRED").Select(Function(r) CInt(r(0))))
    End Sub
End Class
