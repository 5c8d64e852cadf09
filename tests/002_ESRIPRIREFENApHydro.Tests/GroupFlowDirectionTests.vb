Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro

' SetFlowDirectionUsingPreferentialLink for groups (GROUPLINK 1 links only, GROUPFDR set as well), shapefiles in a
' folder of the test's own.
Public Class GroupFlowDirectionTests
    ' ApHydroTests starts the application and loads the configuration that the operations' utilities need.
    Private Shared ReadOnly Started As New ApHydroTests

    ' Edge 501 of drainage area 102 lies within two group links, 101 -> 102 and 103 -> 102, both with group direction
    ' 1: whichever it is paired with, its DrainID is the link's FeatureID2, so it runs with the link as drawn
    ' (FLOWDIR 1) and keeps the link's group direction, as an edge within one such link does.
    <Fact>
    Public Sub EdgeWithinSeveralLinks_OfTheirSecondArea_KeepsTheGroupDirection()
        Dim dir As String = Nothing
        Dim ws As IFeatureWorkspace = TestData.ShapefileWorkspace(dir)
        Dim layers As New ApLayers
        Dim edges As IFeatureClass = TestData.Shapefile(ws, "HydroEdge", esriGeometryType.esriGeometryPolyline, "HYDROID:I DRAINID:I FLOWDIR:I GROUPFDR:I GROUPLINK:I",
            {New Object() {New Double() {0, 0, 10, 0}, 501, 102, 0, 0, 0}})
        PointStructureLinkTests.AddLayer(layers, "HydroEdge", dir, edges, "FLOWDIR", "GROUPFDR", "GROUPLINK")
        Dim links As IFeatureClass = TestData.Shapefile(ws, "PrefLink", esriGeometryType.esriGeometryPolyline, "HYDROID:I FEATUREID1:I FEATUREID2:I GROUPFDR:I GROUPLINK:I",
            {New Object() {New Double() {0, 0, 20, 0}, 1101, 101, 102, 1, 1}, New Object() {New Double() {0, 0, 10, 0}, 1102, 103, 102, 1, 1}})
        PointStructureLinkTests.AddLayer(layers, "PreferentialLink", dir, links, "GROUPFDR", "GROUPLINK")

        Dim exMessage As String = ""
        ArcHydroOp.SetFlowDirectionUsingPreferentialLink(layers, True, 0, Nothing, New GPMessagesClass, exMessage)
        Assert.True(exMessage = "", exMessage)
        Dim edge As IFeature = edges.GetFeature(0)
        Assert.Equal(1, CInt(edge.Value(edges.FindField("FLOWDIR"))))
        Assert.Equal(1, CInt(edge.Value(edges.FindField("GROUPFDR"))))
        Assert.Equal(1, CInt(edge.Value(edges.FindField("GROUPLINK"))))
    End Sub
End Class
