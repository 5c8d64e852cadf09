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
        For Each l As Object() In {New Object() {"Catchment", TestData.Shapefile(ws, "Catchment", esriGeometryType.esriGeometryPolygon, "HYDROID:I GRIDID:I", {New Object() {TestData.Square(0, 0), 1, 1}}), "HYDROID", "GRIDID"},
                                   New Object() {"AdjointCatchment", TestData.Shapefile(ws, "AdjCat", esriGeometryType.esriGeometryPolygon, "HYDROID:I DRAINID:I", {}), "HYDROID", "DRAINID"},
                                   New Object() {"DrainageLine", TestData.Shapefile(ws, "DrainageLine", esriGeometryType.esriGeometryPolyline, "DRAINID:I", {}), "DRAINID"},
                                   New Object() {"Watershed", TestData.Shapefile(ws, "Watershed", esriGeometryType.esriGeometryPolygon, "HYDROID:I", {New Object() {TestData.Square(0, 0), 1}}), "HYDROID"},
                                   New Object() {"WatershedPoint", TestData.Shapefile(ws, "WatershedPoint", esriGeometryType.esriGeometryPoint, "DRAINID:I", {}), "DRAINID"},
                                   New Object() {"LongestFlowPathAdjCat", TestData.Shapefile(ws, "LfpAdj", esriGeometryType.esriGeometryPolyline, "DRAINID:I", {}), "DRAINID"},
                                   New Object() {"LongestFlowPath", lfp, "DRAINID"},
                                   New Object() {"FlowDirGrid", Nothing}}
            Dim layer As ApLayer = layers.Create(CStr(l(0)), True)
            layer.pLayer = If(l(1) Is Nothing, CType(fdr, ILayer), New FeatureLayerClass With {.FeatureClass = CType(l(1), IFeatureClass)})
            layer.Name = If(l(1) Is Nothing, "Fdr", CType(l(1), IDataset).Name)
            layer.TargetLocation = dir
            For Each t As String In l.Skip(2)
                layer.Fields.Add(layer.Fields.Create(t, ApField.ApFieldMustExist.E_Yes, esriFieldType.esriFieldTypeInteger, t), t)
            Next
            layers.Add(layer, CStr(l(0)))
        Next

        ' The user pressed cancel in the tool's progress dialog.
        Dim tracker As New CancelTracker
        tracker.Cancel()
        Dim exMessage As String = ""
        Assert.Equal(20000, ArcHydroOp.LongestFlowPathforWatersheds(layers, 0, tracker, Nothing, exMessage))
        Assert.Equal("Operation cancelled by the user!", exMessage)
        Assert.Equal(0, lfp.FeatureCount(Nothing))
    End Sub
End Class
