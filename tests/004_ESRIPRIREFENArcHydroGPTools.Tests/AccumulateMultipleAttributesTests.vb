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

    ' Through catchments related to the lines: line 1 splits (Line_FS) into lines 2 and 3, line 4 also flows into line
    ' 3. Catchment 3 takes its own area, all of catchment 4's and half of catchment 1's (1 + 10 + 50); the catchment
    ' with object ID 0 belongs to no line.
    <Fact>
    Public Sub AccumulateMultipleAttributes_GivesEachLinkOfASplitItsShare()
        Dim dir As String = Nothing
        Dim ws As IFeatureWorkspace = ShapefileWorkspace(dir)
        Dim ln As esriGeometryType? = esriGeometryType.esriGeometryPolyline
        Layer(ws, "Line", ln, {"HYDROID", "NEXTDOWNID"}, {ConfigurationTests.Line(0, 2, 0, 1), 1, 2}, {ConfigurationTests.Line(1, 1, 1, 0), 2, -1}, {ConfigurationTests.Line(2, 1, 2, 0), 3, -1}, {ConfigurationTests.Line(3, 2, 3, 1), 4, 3})
        Layer(ws, "Line_FS", Nothing, {"FEATUREID", "NEXTDOWNID"}, {1, 2}, {1, 3})
        Layer(ws, "Cat", esriGeometryType.esriGeometryPolygon, {"HYDROID", "DRAINID", "AREA"},
              {Square(9, 9, 1), 99, 99, 0}, {Square(3, 0, 1), 4, 4, 10}, {Square(1, 0, 1), 2, 2, 1}, {Square(2, 0, 1), 3, 3, 1}, {Square(0, 0, 1), 1, 1, 100})
        CType(ws, IRelationshipClassContainer).CreateRelationshipClass("LineCat", CType(ws.OpenFeatureClass("Line"), IObjectClass), CType(ws.OpenFeatureClass("Cat"), IObjectClass), "Cat", "Line",
            esriRelCardinality.esriRelCardinalityOneToMany, esriRelNotification.esriRelNotificationNone, False, False, Nothing, "HYDROID", "", "DRAINID", "")
        Dim lines As New List(Of String)
        Host.Session.Start()
        Host.Geoprocessor.Run("AccumulateMultipleAttributes", New List(Of String) From {dir.Replace("/", "\") & "\Line.shp", "NEXTDOWNID", dir.Replace("/", "\") & "\Cat.shp", "Cat AREA SUM ACC #"}, AddressOf lines.Add)
        Assert.True(lines.Last() = "Succeeded (AccumulateMultipleAttributes).", String.Join(vbLf, lines))
        Assert.Equal(61.0, CDbl(ArcHydroGPToolsTests.Rows(dir, "Cat", "ACC")(3)(0)))
    End Sub
End Class
