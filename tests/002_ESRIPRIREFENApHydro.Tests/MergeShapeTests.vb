Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro

' Accumulate Shapes (MergeShape) as its commands call it: each area's target shape is its own merged with those of
' the areas that drain into it through the next-down field the user picked.
Public Class MergeShapeTests

    <Fact>
    Public Sub ANextDownFieldOfAnotherName_IsTheOneTraced()
        Dim ws As IFeatureWorkspace = TestData.ShapefileWorkspace()
        Dim areas = TestData.Shapefile(ws, "Areas", esriGeometryType.esriGeometryPolygon, "HYDROID:I DOWNID:I",
                                       {New Object() {TestData.Square(0, 0), 1, 3}, New Object() {TestData.Square(20, 0), 2, 3}, New Object() {TestData.Square(10, 20), 3, -1}})
        Dim acc = TestData.Shapefile(ws, "Acc", esriGeometryType.esriGeometryPolygon, "FEATUREID:I", {})
        Dim keep As ApProgworkMgr = ApConfigWork.pApProgMgr
        Dim mgr As New ApProgworkMgr
        ApConfigWork.pApProgMgr = If(keep, mgr)
        Dim field As String = "DOWNID", loops As Integer = 0
        ApHydroConfig.MergeShape(mgr, areas, areas, acc, Nothing, field, loops, True, False, "FEATUREID", Nothing, Nothing, False)
        Dim area As New Dictionary(Of Integer, Double)
        Dim cur As IFeatureCursor = acc.Search(Nothing, False)
        Dim f As IFeature = cur.NextFeature()
        While f IsNot Nothing
            area(CInt(f.Value(acc.FindField("FEATUREID")))) = CType(f.Shape, IArea).Area
            f = cur.NextFeature()
        End While
        Assert.Equal({100.0, 100.0, 300.0}, {1, 2, 3}.Select(Function(id) If(area.ContainsKey(id), area(id), 0.0)))
    End Sub

    ' Source polygons of another class than the traced one, with no relationship class between them: the run stops
    ' with that error.
    <Fact>
    Public Sub ASourceNotRelatedToTheTracedClass_StopsTheRunWithThatError()
        ' The application and its framework manager, as the host starts them.
        Assert.NotNull(ApHydroTests.App)
        Dim ws As IFeatureWorkspace = TestData.ShapefileWorkspace()
        Dim reaches = TestData.Shapefile(ws, "Reaches", esriGeometryType.esriGeometryPolygon, "HYDROID:I NEXTDOWNID:I", {New Object() {TestData.Square(0, 0), 1, -1}})
        Dim areas = TestData.Shapefile(ws, "Areas", esriGeometryType.esriGeometryPolygon, "HYDROID:I", {New Object() {TestData.Square(0, 0), 1}})
        Dim acc = TestData.Shapefile(ws, "Acc", esriGeometryType.esriGeometryPolygon, "FEATUREID:I", {})
        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Sub() ApHydroConfig.MergeShape(ApConfigWork.pApProgMgr, reaches, areas, acc, Nothing, "NEXTDOWNID", 0, True, False, "FEATUREID", Nothing, Nothing, False))
        Assert.Equal("No relationship was found between Reaches and Areas.", ex.Message)
    End Sub

End Class
