Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro

' DefineTR55ZonesforLongestFlowpath on one longest flow path of 500 units, without HydroEdge channels: the path is cut
' into sheet flow (zone 1) up to the overland distance and shallow concentrated flow (zone 2) beyond it.
Public Class TR55ZoneTests
    ' ApHydroTests starts the application and loads the configuration that the operations' utilities need.
    Private Shared ReadOnly Started As New ApHydroTests

    ' The overland distance given as the name of the path's field OVERLAND, which holds 100.
    <Fact>
    Public Sub OverlandDistanceFromAField_CutsZone1AndZone2There()
        Dim dir As String = Nothing
        Dim ws As IFeatureWorkspace = TestData.ShapefileWorkspace(dir)
        Dim layers As New ApLayers
        Dim lfp As IFeatureClass = TestData.Shapefile(ws, "LongestFlowPath", esriGeometryType.esriGeometryPolyline, "DRAINID:I OVERLAND:D",
            {New Object() {New Double() {0, 0, 500, 0}, 101, 100.0}})
        PointStructureLinkTests.AddLayer(layers, "LongestFlowPath", dir, lfp, "DRAINID")
        Dim tr55 As IFeatureClass = TestData.Shapefile(ws, "LfpTR55", esriGeometryType.esriGeometryPolyline, "DRAINID:I TR55ZONE:I", {})
        PointStructureLinkTests.AddLayer(layers, "LongestFlowPathTR55", dir, tr55, "DRAINID", "TR55ZONE")

        Dim exMessage As String = ""
        Assert.Equal(0, ArcHydroOp.DefineTR55ZonesforLongestFlowpath(layers, IO.Path.Combine(dir, "LongestFlowPath.shp"), 0, Nothing, New GPMessagesClass, "OVERLAND", exMessage))
        Assert.Equal("", exMessage)
        Dim zones As New Dictionary(Of Integer, Double)
        Dim c As IFeatureCursor = tr55.Search(Nothing, False)
        Dim f As IFeature = c.NextFeature()
        While f IsNot Nothing
            zones.Add(CInt(f.Value(tr55.FindField("TR55ZONE"))), CType(f.Shape, ICurve).Length)
            f = c.NextFeature()
        End While
        Assert.Equal(2, zones.Count)
        Assert.Equal(100.0, zones(1), 6)
        Assert.Equal(400.0, zones(2), 6)
    End Sub
End Class
