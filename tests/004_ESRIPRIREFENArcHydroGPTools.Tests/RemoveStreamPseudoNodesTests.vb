Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

' Remove Stream Pseudo Nodes, run as the host's geoprocessor runs it on a small stream layer the test makes.
Public Class RemoveStreamPseudoNodesTests

    ' Remove Stream Pseudo Nodes follows the lines by HYDROID and NEXTDOWNID: a stream without NEXTDOWNID is refused
    ' with the field's name, not processed as no line and reported as succeeded.
    <Fact>
    Public Sub RemoveStreamPseudoNodes_RefusesAStreamWithoutNextDownID()
        Host.Session.Start()
        Dim gdb As String = IO.Path.Combine(ConfigurationTests.Data(), "Hydro.gdb")
        IO.Directory.CreateDirectory(gdb)
        TestData.Layer(ArcHydroGPToolsTests.Open(gdb), "Stream", esriGeometryType.esriGeometryPolyline, {"HYDROID", "FROMNODE", "TONODE"},
                       {ConfigurationTests.Line(0, 2, 1, 1), 1, 1, 2}, {ConfigurationTests.Line(1, 1, 2, 0), 2, 2, 3})
        Dim lines As List(Of String) = ConfigurationTests.Run("RemoveStreamPseudoNodes", gdb, "{0}\Stream", "{0}\StreamNoPN")
        Assert.Contains("ERROR 2: NEXTDOWNID does not exist for Stream!", lines)
        Assert.Equal("Failed to execute (RemoveStreamPseudoNodes).", lines.Last())
    End Sub
End Class
