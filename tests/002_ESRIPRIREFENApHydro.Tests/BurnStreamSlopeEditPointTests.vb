Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro

' The edit points BurnStreamSlope writes along two streams over a 20 by 20 DEM of 1 unit cells (an ASCII grid), in a
' folder of the test's own: a low stream crossing the cell of column 1, row 12, and a high one crossing column 11,
' row 2.
Public Class BurnStreamSlopeEditPointTests
    Private Shared Sub AddLayer(layers As ApLayers, tag As String, layer As ILayer, ParamArray fields As String())
        Dim apLayer As ApLayer = layers.Create(tag, True)
        apLayer.pLayer = layer
        apLayer.Name = layer.Name
        For Each f As String In fields
            apLayer.Fields.Add(apLayer.Fields.Create(f, ApField.ApFieldMustExist.E_Yes, esriFieldType.esriFieldTypeDouble, f), f)
        Next
        layers.Add(apLayer, tag)
    End Sub

    <Fact>
    Public Sub CellsOfOtherColumnsAndRows_KeepTheirOwnInterpolatedElevation()
        Dim dir As String = Nothing
        Dim ws As IFeatureWorkspace = TestData.ShapefileWorkspace(dir)
        Dim row As String = String.Join(" ", Enumerable.Repeat("200", 20))
        IO.File.WriteAllText(IO.Path.Combine(dir, "Dem.asc"), "ncols 20" & vbLf & "nrows 20" & vbLf & "xllcorner 0" & vbLf & "yllcorner 0" & vbLf &
                             "cellsize 1" & vbLf & "NODATA_value -9999" & vbLf & String.Join(vbLf, Enumerable.Repeat(row, 20)) & vbLf)
        Dim dem As IRasterLayer = New RasterLayerClass
        dem.CreateFromFilePath(IO.Path.Combine(dir, "Dem.asc"))
        ' Streams falling 3 over 4 units: the low one in row 12 from x 0, the high one in row 2 from x 10.
        Dim streams As IFeatureClass = TestData.Shapefile(ws, "Stream", esriGeometryType.esriGeometryPolyline, "FROMELEV:D TOELEV:D",
                                                          {New Object() {New Double() {0, 7.5, 4, 7.5}, 50.0, 47.0},
                                                           New Object() {New Double() {10, 17.5, 14, 17.5}, 100.0, 97.0}})
        Dim points As IFeatureClass = TestData.Shapefile(ws, "EditPoints", esriGeometryType.esriGeometryPoint, "ELEVOLD:D ELEVNEW:D", {})
        Dim layers As New ApLayers
        AddLayer(layers, "DEM", dem)
        AddLayer(layers, "Stream", New FeatureLayerClass With {.FeatureClass = streams, .Name = "Stream"}, "FROMELEV", "TOELEV")
        AddLayer(layers, "EditPoints", New FeatureLayerClass With {.FeatureClass = points, .Name = "EditPoints"}, "ELEVOLD", "ELEVNEW")

        ' The burn into the DEM that follows needs the host's raster analysis; the edit points are written before it.
        ArcHydroOp.BurnStreamSlope(layers, 1, 10000, Nothing, Nothing, "")

        Dim filter As ISpatialFilter = New SpatialFilterClass With {.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects}
        filter.Geometry = New PointClass With {.X = 11.5, .Y = 17.5}
        Dim point As IFeature = points.Search(filter, False).NextFeature()
        ' 1.5 units down the high stream: 100 - 1.5 * 3 / 4.
        Assert.Equal(98.875, CDbl(point.Value(points.FindField("ELEVNEW"))), 6)
    End Sub
End Class
