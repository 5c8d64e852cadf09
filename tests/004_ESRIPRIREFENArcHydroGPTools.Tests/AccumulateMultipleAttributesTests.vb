Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

' Accumulate Multiple Attributes, run as the host's geoprocessor runs it, on shapefiles each test makes.
Public Class AccumulateMultipleAttributesTests

    ' A target field of the value table that the layer does not have yet is added (as a double) and filled; the first
    ' feature (object ID 0) is one the function leaves aside.
    <Fact>
    Public Sub AccumulateMultipleAttributes_AddsATargetFieldTheLayerLacks()
        Dim dir As String = Nothing
        Dim ws As IFeatureWorkspace = ShapefileWorkspace(dir)
        Layer(ws, "Cat", esriGeometryType.esriGeometryPolygon, {"HYDROID", "NEXTDOWNID", "AREA"}, {Square(5, 5, 1), 9, 0, 1}, {Square(0, 0, 1), 1, 2, 5}, {Square(1, 0, 1), 2, 0, 7})
        Dim lines As New List(Of String)
        Host.Session.Start()
        Host.Geoprocessor.Run("AccumulateMultipleAttributes", New List(Of String) From {dir.Replace("/", "\") & "\Cat.shp", "NEXTDOWNID", dir.Replace("/", "\") & "\Cat.shp", "Cat AREA SUM ACC #"}, AddressOf lines.Add)
        Assert.True(lines.Last() = "Succeeded (AccumulateMultipleAttributes).", String.Join(vbLf, lines))
        Assert.Equal({0, 5, 12}, ArcHydroGPToolsTests.Rows(dir, "Cat", "ACC").Select(Function(r) If(IsDBNull(r(0)), 0, CInt(r(0)))))
    End Sub

End Class
