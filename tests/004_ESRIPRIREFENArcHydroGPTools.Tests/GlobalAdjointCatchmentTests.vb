Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

' Global Adjoint Catchment Processing delineates each unit on the flow direction and stream grids that the
' shipped configuration names among the unit's local layers.
Partial Public Class ArcHydroGPToolsTests

    ' Units U1 (x 0-20) and U2 (x 20-40) beside the folder of the global layers, the edge of U2 (river order 2) below
    ' U1's: U2's delineation opens its Fdr and Str grids and goes on to the watershed, where the Spatial Analyst check
    ' stops it. Run by the start in a process of its own (the map's configuration manager outlives a session here).
    <Fact>
    Public Sub GlobalAdjointCatchmentProcessing_DelineatesOnTheUnitsGrids()
        Host.Session.Start()
        Dim dir As String = ConfigurationTests.Data()
        Dim pnt = esriGeometryType.esriGeometryPoint
        IO.Directory.CreateDirectory(IO.Path.Combine(dir, "global"))
        Dim ws As IFeatureWorkspace = Open(IO.Path.Combine(dir, "global"))
        TestData.Layer(ws, "CUPolygon", esriGeometryType.esriGeometryPolygon, {"HYDROID", "NAME$"}, {TestData.Square(0, 0, 20), 1, "U1"}, {TestData.Square(20, 0, 20), 2, "U2"})
        TestData.Layer(ws, "CUEdge", esriGeometryType.esriGeometryPolyline, {"HYDROID", "RIVERORDER", "NEXTDOWNID"},
                       {ConfigurationTests.Line(5, 5, 20, 5), 11, 1, 12}, {ConfigurationTests.Line(20, 5, 40, 5), 12, 2, -1})
        TestData.Layer(ws, "CUJunction", pnt, {"HYDROID", "NEXTDOWNID"}, {New PointClass With {.X = 20, .Y = 5}, 21, 22}, {New PointClass With {.X = 40, .Y = 5}, 22, -1})
        For Each u As Integer In {0, 1}
            Dim unit As String = IO.Path.Combine(dir, "U" & (u + 1))
            IO.Directory.CreateDirectory(IO.Path.Combine(unit, "U" & (u + 1) & ".gdb"))
            Dim local As IFeatureWorkspace = Open(IO.Path.Combine(unit, "U" & (u + 1) & ".gdb"))
            TestData.Layer(local, "Catchment", esriGeometryType.esriGeometryPolygon, {"HYDROID", "GRIDID"}, {TestData.Square(20 * u, 0, 10), 1, 1}, {TestData.Square(20 * u + 10, 0, 10), 2, 2})
            TestData.Layer(local, "AdjointCatchment", esriGeometryType.esriGeometryPolygon, {"GRIDID"})
            For Each g As String In {"Fdr", "Str"}
                IO.File.WriteAllText(IO.Path.Combine(unit, g & ".asc"), "ncols 2" & vbLf & "nrows 2" & vbLf & "xllcorner " & 20 * u & vbLf & "yllcorner 0" & vbLf &
                                     "cellsize 10" & vbLf & "NODATA_value -9999" & vbLf & "-9999 -9999" & vbLf & "1 1" & vbLf)
            Next
        Next
        Dim w As String = IO.Path.Combine(dir, "global").Replace("/", "\")
        Dim text As String = String.Join(vbLf, RunHost("--gp", "GlobalAdjointCatchmentProcessing", w & "\CUPolygon.shp", w & "\CUEdge.shp", w & "\CUJunction.shp"))
        Assert.Contains("The Spatial Analyst extension is not available", text)
    End Sub
End Class
