Imports System.Windows.Forms
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

' River Merge of connected rivers, run from its command as the start clicks it, its layer form accepted.
' Part of the class of the jobs whose layer form is accepted (its OK, and the fresh session it leaves after each test).
Partial Public Class HmsConfigJoinsTests

    ' Rivers 201 and 202 selected, 201 ending where 202 starts: the union of their lines is one path from 201's start
    ' to 202's end, which keeps 202's HydroID and its next river down, 203.
    <Fact>
    Public Sub RiverMerge_OfConnectedRivers_MakesOnePathThatFlowsOnDownstream()
        Dim d As String = FendeToTests.NewFolder()
        Dim rivers = FendeToTests.Shapes("River", esriGeometryType.esriGeometryPolyline, "HYDROID:I NEXTDOWNID:I DRAINID:I FROM_NODE:I TO_NODE:I",
                                         {New Object() {New Double() {100, 500, 400, 900, 1000, 500}, 201, 202, 101, 1, 2},
                                          New Object() {New Double() {1000, 500, 1600, 500, 1600, 900}, 202, 203, 102, 2, 3},
                                          New Object() {New Double() {2000, 500, 2600, 500}, 203, -1, 103, 3, 4}}, d)
        Dim layers = {rivers,
                      FendeToTests.Shapes("ProjectPoint", esriGeometryType.esriGeometryPoint, "HYDROID:I TYPE:I", {New Object() {New Double() {1600, 900}, 901, 0}}, d),
                      FendeToTests.Shapes("Subbasin", esriGeometryType.esriGeometryPolygon, "HYDROID:I", {New Object() {New Double() {0, 0, 0, 1000, 2000, 1000, 2000, 0, 0, 0}, 101}}, d)}
        FendeToTests.Run("RiverMerge", Sub(f)
                                           If f.GetType().Name = "frmInputs" Then
                                               Dim m As IMap = Host.Session.Document.FocusMap
                                               Dim river = Enumerable.Range(0, m.LayerCount).Select(Function(i) m.Layer(i)).First(Function(l) l.Name = "River")
                                               CType(river, IFeatureSelection).SelectFeatures(New QueryFilter With {.WhereClause = "HYDROID < 203"}, esriSelectionResultEnum.esriSelectionResultNew, False)
                                           End If
                                           OK(f)
                                       End Sub, layers)
        Assert.Equal({"202", "203"}, FendeToTests.Values(rivers, "HYDROID").Select(Function(v) CStr(v)).OrderBy(Function(v) v))
        Dim i202 As Integer = FendeToTests.Values(rivers, "HYDROID").FindIndex(Function(v) CInt(v) = 202)
        Assert.Equal(203, CInt(FendeToTests.Values(rivers, "NEXTDOWNID")(i202)))
        Dim merged As IPolyline = CType(FendeToTests.Values(rivers, "Shape")(i202), IPolyline)
        Assert.Equal(1, CType(merged, IGeometryCollection).GeometryCount)
        Assert.Equal({100.0, 500.0, 1600.0, 900.0}, {merged.FromPoint.X, merged.FromPoint.Y, merged.ToPoint.X, merged.ToPoint.Y})
    End Sub

End Class
