Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro

' LongestFlowPathforWatersheds as its tool calls it, with the tool's cancel tracker: one watershed of one cell of a
' 3 by 3 flow direction grid (an ASCII grid of 10 unit cells), in a folder of the test's own.
Public Class LongestFlowPathCancelTests
    Public Sub New()
        Assert.NotNull(ApHydroTests.App)
    End Sub

    <Fact>
    Public Sub LongestFlowPathForWatersheds_StopsWhenTheCallersTrackerIsCancelled()
        Dim dir As String = Nothing
        Dim ws As IFeatureWorkspace = TestData.ShapefileWorkspace(dir)
        IO.File.WriteAllText(IO.Path.Combine(dir, "Fdr.asc"), "ncols 3" & vbLf & "nrows 3" & vbLf & "xllcorner 0" & vbLf & "yllcorner 0" & vbLf &
                             "cellsize 10" & vbLf & "NODATA_value -9999" & vbLf & "1 1 4" & vbLf & "1 1 4" & vbLf & "1 1 4" & vbLf)
        Dim fdr As IRasterLayer = New RasterLayerClass
        fdr.CreateFromFilePath(IO.Path.Combine(dir, "Fdr.asc"))
        Dim lfp As IFeatureClass = TestData.Shapefile(ws, "Lfp", esriGeometryType.esriGeometryPolyline, "DRAINID:I", {})
        Dim layers As New ApLayers
        PointStructureLinkTests.AddLayer(layers, "Catchment", dir, TestData.Shapefile(ws, "Catchment", esriGeometryType.esriGeometryPolygon, "HYDROID:I GRIDID:I", {New Object() {TestData.Square(0, 0), 1, 1}}), "HYDROID", "GRIDID")
        PointStructureLinkTests.AddLayer(layers, "AdjointCatchment", dir, TestData.Shapefile(ws, "AdjCat", esriGeometryType.esriGeometryPolygon, "HYDROID:I DRAINID:I", {}), "HYDROID", "DRAINID")
        PointStructureLinkTests.AddLayer(layers, "DrainageLine", dir, TestData.Shapefile(ws, "DrainageLine", esriGeometryType.esriGeometryPolyline, "DRAINID:I", {}), "DRAINID")
        PointStructureLinkTests.AddLayer(layers, "Watershed", dir, TestData.Shapefile(ws, "Watershed", esriGeometryType.esriGeometryPolygon, "HYDROID:I", {New Object() {TestData.Square(0, 0), 1}}), "HYDROID")
        PointStructureLinkTests.AddLayer(layers, "WatershedPoint", dir, TestData.Shapefile(ws, "WatershedPoint", esriGeometryType.esriGeometryPoint, "DRAINID:I", {}), "DRAINID")
        PointStructureLinkTests.AddLayer(layers, "LongestFlowPathAdjCat", dir, TestData.Shapefile(ws, "LfpAdj", esriGeometryType.esriGeometryPolyline, "DRAINID:I", {}), "DRAINID")
        PointStructureLinkTests.AddLayer(layers, "LongestFlowPath", dir, lfp, "DRAINID")
        Dim grid As ApLayer = layers.Create("FlowDirGrid", True)
        grid.pLayer = fdr
        grid.Name = "Fdr"
        grid.TargetLocation = dir
        layers.Add(grid, "FlowDirGrid")

        ' The user pressed cancel in the tool's progress dialog.
        Dim tracker As New CancelTracker
        tracker.Cancel()
        Dim exMessage As String = ""
        Assert.Equal(20000, ArcHydroOp.LongestFlowPathforWatersheds(layers, 0, tracker, Nothing, exMessage))
        Assert.Equal("Operation cancelled by the user!", exMessage)
        Assert.Equal(0, lfp.FeatureCount(Nothing))
    End Sub
End Class
