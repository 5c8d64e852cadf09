Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

' Jobs of 004 that read the fields of joined and tool-made tables under the host's names.
Partial Public Class ArcHydroGPToolsTests

    ' Generate Group Link: the group links and nodes are copied and numbered, the lowest group junction on each group
    ' basin boundary is found (spatial joins, statistics of the joined view by GroupID, joins on the statistics, the
    ' JIDDRAINID of each); keeping one of each is the host's Dissolve, which makes geometry and is refused.
    <Fact>
    Public Sub GenerateGroupLink_FindsTheLowestGroupJunctions_ThenEndsAtTheHostsDissolve()
        Dim dir As String = Data()
        Dim ws As IFeatureWorkspace = Open(dir)
        TestData.Layer(ws, "Catchment", esriGeometryType.esriGeometryPolygon, {"HydroID", "GridID", "NextDownID", "DrainID", "GroupID", "ISTERMINAL", "JUNCTIONID", "ISPITTED"},
                       {Box(0, 20, 20), 1, 1, 3, 1, 221, 0, 61, 0}, {Box(0, 0, 20), 3, 3, -1, 3, 222, 1, 64, 1})
        TestData.Layer(ws, "GroupBasin", esriGeometryType.esriGeometryPolygon, {"HydroID", "GroupID", "ISPITTED", "ISTERMINAL", "NextDownID"},
                       {Box(0, 20, 20), 221, 1, 0, 0, 222}, {Box(0, 0, 20), 222, 2, 1, 1, -1})
        TestData.Layer(ws, "GroupJunction", esriGeometryType.esriGeometryPoint, {"HydroID", "DrainID", "HYDRAULIC_TYPE_DESC$", "ELEV", "ISPREFERRED", "FTYPE$", "JUNCTIONID"},
                       {New PointClass With {.X = 10, .Y = 35}, 61, 1, "Inlet", 8.0, 0, "Point Structure", 61},
                       {New PointClass With {.X = 10, .Y = 20}, 63, 3, "CULV", 5.0, 1, "NO", 63},
                       {New PointClass With {.X = 10, .Y = 0}, 64, 3, "Outfall", 2.0, 0, "Outlet", 64})
        TestData.Layer(ws, "HydroEdge", esriGeometryType.esriGeometryPolyline, {"HydroID", "FROM_NODE", "TO_NODE", "NextDownID", "FType$", "FlowDir", "DRAINID", "ISPREFERRED", "HYDRAULIC_TYPE_DESC$", "JUNCTIONID", "GROUPFDR", "GROUPLINK"},
                       {Line(10, 35, 10, 20), 71, 61, 63, 72, "Linear Structure", 1, 1, 1, "Pipe", 63, 0, 0}, {Line(10, 20, 10, 0), 72, 63, 64, -1, "Stream", 1, 3, 0, "Channel", 64, 0, 0})
        TestData.Layer(ws, "PrefLink", esriGeometryType.esriGeometryPolyline, {"HydroID", "FEATUREID1", "FEATUREID2", "FNID", "TNID", "GROUPFDR", "GROUPLINK", "ISPREFERRED", "LINKTYPE$", "ISFLIPPED"},
                       {Line(10, 30, 10, 10), 201, 1, 3, 211, 213, 0, 0, 1, "Overland", 0})
        Dim lines As List(Of String) = Run("GenerateGroupLink", dir, "{0}\GroupJunction.shp", "{0}\GroupBasin.shp", "{0}\GroupJunction.shp", "{0}\HydroEdge.shp",
                                           "{0}\Catchment.shp", "{0}\PrefLink.shp", "{0}\GroupNode.shp", "{0}\GroupLink.shp")
        Assert.Contains("Populating JIDDRAINID field...", lines)
        Assert.Contains(lines, Function(l) l.Contains("The geoprocessing tool Dissolve_management is not available."))
        Assert.Equal("Failed to execute (GenerateGroupLink).", lines.Last())
    End Sub

End Class
