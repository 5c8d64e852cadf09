Imports System.Windows.Forms
Imports ESRI.ArcGIS.Geometry

' A command that opens a toolbox tool shows the tool's dialog (the start's, through the tool command
' helper): its parameters filled with the values passed, else the tool's defaults; OK runs the tool as the
' geoprocessor does and shows its messages.
Public Class ToolDialogTests
    Implements IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        FendeToTests.StartApp()
    End Sub

    ' Basin Centroid: the dialog's input keeps its default (the map's Subbasin layer), the output is typed in; OK writes
    ' one centroid a subbasin, with its DRAINID.
    <Fact>
    Public Sub BasinCentroid_OKInTheToolDialog_RunsTheTool()
        Dim d As String = FendeToTests.NewFolder()
        Dim subbasins = FendeToTests.Shapes("Subbasin", esriGeometryType.esriGeometryPolygon, "HYDROID:I",
                                            {New Object() {New Double() {0, 0, 0, 1000, 1000, 1000, 1000, 0, 0, 0}, 101},
                                             New Object() {New Double() {1000, 0, 1000, 1000, 2000, 1000, 2000, 0, 1000, 0}, 102}}, d)
        Dim output As String = IO.Path.Combine(d, "Centroid2.shp"), input As String = Nothing
        Dim seen = FendeToTests.Run("BasinCentroid", Sub(f)
                                                         If f.Controls.Find("in_subbasin_features", True).Length = 0 Then Return
                                                         input = f.Controls.Find("in_subbasin_features", True)(0).Text
                                                         FendeToTests.Fill(f, "btnOK", "out_centroid_features", output.Replace("/", "\"))
                                                     End Sub, {subbasins})
        Assert.Equal("Subbasin", input)
        FendeToTests.AssertSeen(seen, "Succeeded (BasinCentroid_geohms).")
        Assert.Equal({"101", "102"}, FendeToTests.Values(output, "DRAINID").Select(Function(v) CStr(v)))
    End Sub

    ' Centroid Elevation with the dialog's defaults, the map's RawDEM grid and Centroid layer: OK writes the DEM's
    ' value at each centroid.
    <Fact>
    Public Sub CentroidElevation_OKWithTheMapsLayers_WritesTheElevations()
        Dim layers = HmsConfigJoinsTests.Projected(FendeToTests.Grid("RawDEM"), FendeToTests.Shapes("Centroid", esriGeometryType.esriGeometryPoint, "HYDROID:I ELEVATION:D",
                                            {New Object() {New Double() {5, 5}, 301, 0.0}, New Object() {New Double() {15, 15}, 302, 0.0}}))
        Dim seen = FendeToTests.Run("CentroidElevationUpdate", Sub(f) If f.Controls.Find("btnOK", True).Length > 0 Then CType(f.Controls.Find("btnOK", True)(0), Button).PerformClick(), layers)
        FendeToTests.AssertSeen(seen, "Succeeded (CentroidElevation_geohms).")
        Assert.Equal({30.0, 20.0}, FendeToTests.Values(layers(1), "ELEVATION").Select(Function(v) CDbl(v)))
    End Sub
End Class
