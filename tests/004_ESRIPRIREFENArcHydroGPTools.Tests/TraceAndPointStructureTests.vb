Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

' Trace From Outlet reports the trace's own message; Add Point Structure HydroEdges To Preferential Link
' writes the flow direction of a culvert's two preferred edges. Part of the class of 004's other tests (its helpers).
Partial Public Class ArcHydroGPToolsTests

    ' A network that the configuration (NHDTrace) does not hold: the trace says so in its result table (RETURNMSG),
    ' and the tool reports that as its error. Run by the start program in a session of its own, as the other trace.
    <Fact>
    Public Sub TraceFromOutlet_ReportsTheTracesMessage_ForANetworkNotConfigured()
        Dim dir As String = Data()
        Layer(Open(dir), "Outlet", {"HYDROID", "DRAINID"}, {New PointClass With {.X = 1.5, .Y = 0.5}, 1, 1})
        Dim w As String = dir.Replace("/", "\")
        Dim lines As List(Of String) = RunHost("--gp", "TraceFromOutlet", w & "\Unit.shp", w & "\Outlet.shp", "Elsewhere", "1")
        Assert.Equal({"ERROR 2: NetworkLayers node defining the configuration for the network Elsewhere is not found in the XML.",
                      "Failed to execute (TraceFromOutlet)."}, lines.Skip(lines.Count - 2))
    End Sub

    ' A culvert between catchments 1 and 2 (its upstream inlet point in 1, its downstream one in 2), with a preferred
    ' edge from it to the sink of each: the edge into the upstream catchment gets FLOWDIR 2 (against its digitized
    ' direction), the other 1, and the new link runs from catchment 1's sink node to catchment 2's.
    <Fact>
    Public Sub AddPointStructureHydroEdges_SetsTheFlowDirectionOfTheCulvertsTwoPreferredEdges()
        Dim dir As String = IO.Path.Combine(Data(), "AH.gdb")
        IO.Directory.CreateDirectory(dir)
        Dim ws As IFeatureWorkspace = Open(dir)
        Dim pt As Func(Of Double, Double, IGeometry) = Function(x, y) New PointClass With {.X = x, .Y = y}
        TestData.Layer(ws, "Junction", esriGeometryType.esriGeometryPoint, {"HYDROID", "HYDRAULIC_TYPE_DESC$", "FTYPE$", "ELEV", "ISPREFERRED"},
                       {pt(20, 10), 301, "CULV", "Point Structure", 5.0, 1})
        TestData.Layer(ws, "HEP", esriGeometryType.esriGeometryPoint, {"JUNCTIONID", "POINT_TYPE_DESC$"}, {pt(15, 10), 301, "UIC"}, {pt(25, 10), 301, "DIC"})
        TestData.Layer(ws, "HydroEdge", esriGeometryType.esriGeometryPolyline, {"HYDROID", "ISPREFERRED", "FTYPE$", "FLOWDIR"},
                       {Line(20, 10, 10, 10), 401, 1, "Pipe", 0}, {Line(20, 10, 30, 10), 402, 1, "Pipe", 0})
        TestData.Layer(ws, "SinkPoint", esriGeometryType.esriGeometryPoint, {"HYDROID"}, {pt(10, 10), 111}, {pt(30, 10), 112})
        TestData.Layer(ws, "Catchment", esriGeometryType.esriGeometryPolygon, {"HYDROID"}, {TestData.Square(0, 0, 20), 1}, {TestData.Square(20, 0, 20), 2})
        Dim lines As List(Of String) = Run("AddPointStructureHydroEdgesToPreferentialLink", dir, "{0}\Junction", "{0}\HydroEdge", "{0}\SinkPoint", "{0}\Catchment",
                                           "{0}\PrefNode", "{0}\PrefLink", "{0}\HEP")
        Assert.Equal("Succeeded (AddPointStructureHydroEdgesToPreferentialLink).", lines.Last())
        Assert.Equal({2, 1}, Rows(dir, "HydroEdge", "FLOWDIR").Select(Function(r) CInt(r(0))))
        Assert.Equal({1, 2}, Rows(dir, "PrefLink", "FEATUREID1", "FEATUREID2").Single().Select(Function(v) CInt(v)))
    End Sub
End Class
