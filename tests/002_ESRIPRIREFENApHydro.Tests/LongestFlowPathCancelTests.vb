Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro

' LongestFlowPathforWatersheds as its tool calls it, with the tool's cancel tracker: one watershed of a 3 by 3 flow
' direction grid (an ASCII grid of 10 unit cells), in a folder of the test's own.
Public Class LongestFlowPathCancelTests
    Public Sub New()
        Assert.NotNull(ApHydroTests.App)
    End Sub

    ' The tool's layers: catchment 1 and watershed 1 of the shape given, the watershed points and drainage lines given.
    Private Shared Function ToolLayers(shape As Double(), points As Object()(), lines As Object()(), ByRef lfp As IFeatureClass) As ApLayers
        Dim src As String = Nothing, dir As String = Nothing
        Dim made As IFeatureWorkspace = TestData.ShapefileWorkspace(src)
        Dim ws As IFeatureWorkspace = TestData.ShapefileWorkspace(dir)
        IO.File.WriteAllText(IO.Path.Combine(dir, "Fdr.asc"), "ncols 3" & vbLf & "nrows 3" & vbLf & "xllcorner 0" & vbLf & "yllcorner 0" & vbLf &
                             "cellsize 10" & vbLf & "NODATA_value -9999" & vbLf & "1 1 4" & vbLf & "1 1 4" & vbLf & "1 1 4" & vbLf)
        Dim fdr As IRasterLayer = New RasterLayerClass
        fdr.CreateFromFilePath(IO.Path.Combine(dir, "Fdr.asc"))
        ' Each class written, then read from a copy of its files, as the tool opens a user's data (with the spatial
        ' reference a class read from a file has).
        Dim file = Function(name As String, kind As esriGeometryType, spec As String, rows As Object()()) As IFeatureClass
                       TestData.Shapefile(made, name, kind, spec, rows)
                       For Each f As String In IO.Directory.GetFiles(src, name & ".*")
                           IO.File.Copy(f, IO.Path.Combine(dir, IO.Path.GetFileName(f)))
                       Next
                       Return ws.OpenFeatureClass(name)
                   End Function
        lfp = file("Lfp", esriGeometryType.esriGeometryPolyline, "DRAINID:I", {})
        Dim layers As New ApLayers
        PointStructureLinkTests.AddLayer(layers, "Catchment", dir, file("Catchment", esriGeometryType.esriGeometryPolygon, "HYDROID:I GRIDID:I", {New Object() {shape, 1, 1}}), "HYDROID", "GRIDID")
        PointStructureLinkTests.AddLayer(layers, "AdjointCatchment", dir, file("AdjCat", esriGeometryType.esriGeometryPolygon, "HYDROID:I DRAINID:I", {}), "HYDROID", "DRAINID")
        PointStructureLinkTests.AddLayer(layers, "DrainageLine", dir, file("DrainageLine", esriGeometryType.esriGeometryPolyline, "DRAINID:I", lines), "DRAINID")
        PointStructureLinkTests.AddLayer(layers, "Watershed", dir, file("Watershed", esriGeometryType.esriGeometryPolygon, "HYDROID:I", {New Object() {shape, 1}}), "HYDROID")
        PointStructureLinkTests.AddLayer(layers, "WatershedPoint", dir, file("WatershedPoint", esriGeometryType.esriGeometryPoint, "DRAINID:I", points), "DRAINID")
        PointStructureLinkTests.AddLayer(layers, "LongestFlowPathAdjCat", dir, file("LfpAdj", esriGeometryType.esriGeometryPolyline, "DRAINID:I", {}), "DRAINID")
        PointStructureLinkTests.AddLayer(layers, "LongestFlowPath", dir, lfp, "DRAINID")
        Dim grid As ApLayer = layers.Create("FlowDirGrid", True)
        grid.pLayer = fdr
        grid.Name = "Fdr"
        grid.TargetLocation = dir
        layers.Add(grid, "FlowDirGrid")
        Return layers
    End Function

    <Fact>
    Public Sub LongestFlowPathForWatersheds_StopsWhenTheCallersTrackerIsCancelled()
        Dim lfp As IFeatureClass = Nothing
        Dim layers As ApLayers = ToolLayers(TestData.Square(0, 0), {}, {}, lfp)

        ' The user pressed cancel in the tool's progress dialog.
        Dim tracker As New CancelTracker
        tracker.Cancel()
        Dim exMessage As String = ""
        Assert.Equal(20000, ArcHydroOp.LongestFlowPathforWatersheds(layers, 0, tracker, Nothing, exMessage))
        Assert.Equal("Operation cancelled by the user!", exMessage)
        Assert.Equal(0, lfp.FeatureCount(Nothing))
    End Sub

    ' A watershed of two cells, its point and drainage line in its catchment: the path's raster steps fail here (no
    ' Spatial Analyst), and the run says so by its return value as well as by its message.
    <Fact>
    Public Sub LongestFlowPathForWatersheds_AnErrorIsNotReportedAsDone()
        Dim lfp As IFeatureClass = Nothing
        Dim layers As ApLayers = ToolLayers(New Double() {0, 0, 0, 10, 20, 10, 20, 0, 0, 0}, {New Object() {New Double() {15, 5}, 1}},
                                            {New Object() {New Double() {5, 5, 15, 5}, 1}}, lfp)
        Dim exMessage As String = ""
        Assert.Equal(20003, ArcHydroOp.LongestFlowPathforWatersheds(layers, 0, New CancelTracker, Nothing, exMessage))
        Assert.NotEqual("", exMessage)
    End Sub
End Class
