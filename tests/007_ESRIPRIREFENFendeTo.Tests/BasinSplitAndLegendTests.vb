Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.FendeTo

' Basin Split's point and the HMS legends' layer files: each run from its command as the start
' clicks it, its layer form accepted, on data made here.
Public Class BasinSplitAndLegendTests
    Implements IDisposable

    ' Basin Split: the selected subbasin is split at its confluence (river 202 into 201) by a point on river 202 alone,
    ' so the split goes on to the upstream watershed, which needs the Spatial Analyst extension, not licensed here.
    <Fact>
    Public Sub BasinSplit_SplitsAtAPointOnTheTributary_ThenNeedsSpatialAnalyst()
        Dim d As String = FendeToTests.NewFolder()
        Dim layers = {FendeToTests.Shapes("Subbasin", esriGeometryType.esriGeometryPolygon, "HYDROID:I", {New Object() {New Double() {0, 0, 0, 1000, 1000, 1000, 1000, 0, 0, 0}, 101}}, d),
                      FendeToTests.Shapes("River", esriGeometryType.esriGeometryPolyline, "HYDROID:I DRAINID:I NEXTDOWNID:I",
                                          {New Object() {New Double() {500, 500, 950, 500}, 201, 101, -1}, New Object() {New Double() {500, 900, 500, 500}, 202, 101, 201}}, d),
                      FendeToTests.Shapes("ProjectPoint", esriGeometryType.esriGeometryPoint, "HYDROID:I", {New Object() {New Double() {950, 500}, 901}}, d),
                      FendeToTests.Grid("FlowDirGrid"), FendeToTests.Grid("StreamLink")}
        ' The user selects the subbasin in the map, then accepts the layer form.
        Dim seen = FendeToTests.Run("BasinSplit", Sub(f)
                                                      Dim map As IMap = Host.Session.Document.FocusMap
                                                      Dim subbasin = Enumerable.Range(0, map.LayerCount).Select(Function(i) map.Layer(i)).OfType(Of IFeatureLayer)().First(Function(l) l.Name = "Subbasin")
                                                      CType(subbasin, IFeatureSelection).SelectFeatures(Nothing, esriSelectionResultEnum.esriSelectionResultNew, False)
                                                      HmsConfigJoinsTests.OK(f)
                                                  End Sub, layers)
        Assert.DoesNotContain(seen, Function(dlg) dlg.ToString().Contains("river lines"))
        FendeToTests.AssertSeen(seen, "The Spatial Analyst extension is not available")
    End Sub

    ' HMS Legend and Regular Legend: the HMSNode and HMSLink layers get the renderers of the layer files beside the dll
    ' (lyrfiles\HMSNode_HMS.lyr, HMSLink_HMS.lyr; the regular ones HMSNode.lyr, HMSLink.lyr).
    <Theory>
    <InlineData("HMSLegend")> <InlineData("HMSLegendRegular")>
    Public Sub HMSLegend_SetsTheRenderersOfTheLayerFiles(ByVal className As String)
        Dim d As String = FendeToTests.NewFolder()
        Dim layers = {FendeToTests.Shapes("HMSNode", esriGeometryType.esriGeometryPoint, "HYDROID:I", {New Object() {New Double() {5, 5}, 1}}, d),
                      FendeToTests.Shapes("HMSLink", esriGeometryType.esriGeometryPolyline, "HYDROID:I", {New Object() {New Double() {0, 5, 10, 5}, 2}}, d)}
        FendeToTests.Run(className, AddressOf HmsConfigJoinsTests.OK, layers)
        Dim map As IMap = Host.Session.Document.FocusMap
        Dim renderers = Enumerable.Range(0, map.LayerCount).Select(Function(i) CType(map.Layer(i), IGeoFeatureLayer).Renderer)
        Assert.Equal(2, renderers.OfType(Of SimpleRenderer)().Count())
    End Sub

    ' A fresh session with the document open and an empty map after each test.
    Public Sub Dispose() Implements IDisposable.Dispose
        Host.Session.Start()
        Host.Session.OpenDocument(IO.Path.Combine(FendeToTests.Dir, "hms.mxd"))
    End Sub
End Class
