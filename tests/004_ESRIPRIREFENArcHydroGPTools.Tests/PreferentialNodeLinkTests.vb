Imports ESRI.ArcGIS.Geodatabase

' Update Overland Preferential Node Link on catchments that are not all numbered.
Partial Public Class ArcHydroGPToolsTests

    ' Catchments 1 (west) and 2 (east) share a drainage boundary, with a boundary link from its point (20, 10) into
    ' each; a third catchment has no HydroID yet. It gets no links, and the other two still get theirs.
    <Fact>
    Public Sub UpdateOverlandPreferentialNodeLink_LinksTheNumberedCatchments_BesideOneWithoutHydroID()
        Dim dir As String = Data()
        Dim gdb As String = IO.Path.Combine(dir, "uo.gdb")
        IO.Directory.CreateDirectory(gdb)
        Dim ws As IFeatureWorkspace = Open(gdb)
        Layer(ws, "Catchment", {"HYDROID"}, {Box(0, 0, 20), 1}, {Box(20, 0, 20), 2}, {Box(40, 0, 20), DBNull.Value})
        Layer(ws, "SinkPoint", {"HYDROID"}, {New ESRI.ArcGIS.Geometry.PointClass With {.X = 10, .Y = 10}, 111}, {New ESRI.ArcGIS.Geometry.PointClass With {.X = 30, .Y = 10}, 112})
        Layer(ws, "DrainageBoundary", {"HYDROID"}, {Line(20, 0, 5, 20, 20, 5), 701})
        TestData.Layer(ws, "HydroEdge", ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline, {"HYDROID", "DRAINID", "FLOWDIR", "ISPREFERRED", "FTYPE$"},
                       {Line(20, 10, 10, 10), 801, 1, 0, 1, "Boundary Link"}, {Line(20, 10, 30, 10), 802, 2, 0, 1, "Boundary Link"})
        Dim lines As List(Of String) = Run("UpdatePreferentialNodeLink", dir, "{0}\uo.gdb\Catchment", "{0}\uo.gdb\SinkPoint", "{0}\uo.gdb\HydroEdge",
                                           "{0}\uo.gdb\DrainageBoundary", "{0}\Dem.asc", "{0}\uo.gdb\PrefNode", "{0}\uo.gdb\PrefLink")
        Assert.Contains("1 overland preferential links generated.", lines)
        Assert.Equal("Succeeded (UpdatePreferentialNodeLink).", lines.Last())
        Assert.Single(Rows(gdb, "PrefLink", "FEATUREID1"))
    End Sub

End Class
