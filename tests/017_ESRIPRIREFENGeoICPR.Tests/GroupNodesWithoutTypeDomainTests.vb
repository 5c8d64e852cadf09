' Generate ICPR Node with group nodes where no node type domain is found anywhere.
Partial Public Class GeoICPRTests

    ' The group nodes and the seeds become nodes without TYPE, instead of the run failing after the old nodes went.
    <Fact>
    Public Sub GenerateICPRNode_WithGroupNodesAndNoTypeDomain_MakesTheNodes()
        Dim gdb As String = IO.Path.Combine(IO.Path.GetTempPath(), "geoicpr_" & Guid.NewGuid().ToString("N"), "icpr.gdb")
        IO.Directory.CreateDirectory(gdb)
        Dim ws = CType(New ESRI.ArcGIS.DataSourcesGDB.FileGDBWorkspaceFactoryClass().OpenFromFile(gdb, 0), ESRI.ArcGIS.Geodatabase.IFeatureWorkspace)
        Dim fd = ws.CreateFeatureDataset("ICPR", New ESRI.ArcGIS.Geometry.UnknownCoordinateSystemClass)
        Dim point = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint
        Layer(fd, "ICPRSeedPoint", point, {"TYPE$"}, {Pt(1, 1), "MANHOLE"})
        Layer(fd, "GroupNode", point, {"HYDROID"}, {Pt(5, 5), 7})
        Layer(fd, "ICPRNode", point, {"HYDROID", "ISINCLUDED", "NAME$", "TYPE"}, {Pt(9, 9), 99, 1, "OLD", 1})
        Dim lines As List(Of String) = Run("GenerateICPRNode", InDataset(gdb, "ICPRSeedPoint"), InDataset(gdb, "GroupNode"), InDataset(gdb, "ICPRNode"))
        Assert.Equal({"1 ICPR Node feature(s) created based on Seed Point features.", "Succeeded (GenerateICPRNode)."}, lines.Skip(lines.Count - 2))
        Assert.Equal({5.0, 1.0}, Values(fd, "ICPRNode", "Shape").Select(Function(r) CType(r(0), ESRI.ArcGIS.Geometry.IPoint).X))
    End Sub
End Class
