Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

' Adjoint Catchment run by the start's geoprocessor with its layers given by path: the catchment value
' the function reads its spatial reference from is a dataset of the data type its parameter takes.
Public Class AdjointCatchmentByPathTests

    ' Lines 1 and 2 meet at line 3: catchment 23's adjoint catchment is the area of the two upstream catchments.
    <Fact>
    Public Sub AdjointCatchment_GivesTheConfluenceItsUpstreamArea()
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "adjointpath_" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(dir)
        Dim ws As IFeatureWorkspace = ArcHydroGPToolsTests.Open(dir)
        Shapefile(ws, "DrainageLine", esriGeometryType.esriGeometryPolyline, "FROMNODE:I TONODE:I GRIDID:I HYDROID:I NEXTDOWNID:I DRAINID:I",
                  {New Object() {New Double() {5, 10, 15, 20}, 1, 3, 1, 11, 13}, New Object() {New Double() {25, 10, 15, 20}, 2, 3, 2, 12, 13},
                   New Object() {New Double() {15, 20, 15, 30}, 3, 4, 3, 13, -1}})
        Shapefile(ws, "Catchment", esriGeometryType.esriGeometryPolygon, "GRIDID:I HYDROID:I NEXTDOWNID:I DRAINID:I",
                  {New Object() {Square(0, 0), 1, 21}, New Object() {Square(20, 0), 2, 22}, New Object() {Square(10, 20), 3, 23}})
        Host.Session.Start()
        Dim lines As New List(Of String)
        Dim d As String = dir.Replace("/", "\")
        Host.Geoprocessor.Run("AdjointCatchment", New List(Of String) From {d & "\DrainageLine.shp", d & "\Catchment.shp", d & "\AdjCat.shp"}, AddressOf lines.Add)
        Assert.True(lines.Last() = "Succeeded (AdjointCatchment).", String.Join(vbLf, lines))
        Dim adj As List(Of Object()) = ArcHydroGPToolsTests.Rows(dir, "AdjCat", "DRAINID", "Shape")
        Assert.Equal({"23"}, adj.Select(Function(r) CStr(r(0))))
        Assert.Equal(200.0, CType(adj.Single()(1), IArea).Area, 6)
    End Sub

End Class
