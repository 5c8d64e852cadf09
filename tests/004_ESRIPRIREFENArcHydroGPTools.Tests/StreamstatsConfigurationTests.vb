Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

' The configuration class's own steps (ApConfigGPSS), run through the functions that call them.
Public Class StreamstatsConfigurationTests

    ' Pseudo nodes of a stream shapefile, which has no length field: the two streams meeting end to end with nothing
    ' else at the node still become one line.
    <Fact>
    Public Sub RemoveStreamPseudoNodes_OfAShapefileWithoutLengthField_MergesTheLines()
        Dim dir As String = ConfigurationTests.Data()
        Dim ws As IFeatureWorkspace = ArcHydroGPToolsTests.Open(dir)
        Layer(ws, "Stream", esriGeometryType.esriGeometryPolyline, {"HYDROID", "NEXTDOWNID", "FROMNODE", "TONODE"},
              {ConfigurationTests.Line(0, 2, 1, 1), 1, 2, 1, 2}, {ConfigurationTests.Line(1, 1, 2, 0), 2, -1, 2, 3})
        Assert.Null(CType(ws.OpenFeatureClass("Stream"), IFeatureClass).LengthField)
        Host.Session.Start()
        Dim lines As List(Of String) = ConfigurationTests.Run("RemoveStreamPseudoNodes", dir, "{0}\Stream.shp", "{0}\StreamNoPN.shp")
        Assert.Equal("Succeeded (RemoveStreamPseudoNodes).", lines.Last())
        Assert.Contains(lines, Function(l) l.StartsWith("2 lines of 2 processed with 1 pseudo nodes removed."))
        Dim r As Object() = ArcHydroGPToolsTests.Rows(dir, "StreamNoPN", "Shape").Single()
        Assert.Equal(2 * Math.Sqrt(2), CType(r(0), IPolyline).Length, 6)
    End Sub
End Class
