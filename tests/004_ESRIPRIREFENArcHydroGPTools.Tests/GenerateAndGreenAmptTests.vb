Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

' Runs of Generate Processing Units and of Green-Ampt excess rain on inputs a user gives: a minimum area the tool
' refuses, and an RAI export with no folder given.
Public Class GenerateAndGreenAmptTests

    ' A minimum processing unit area of 0 is refused, and the run stops there: no output is copied or merged.
    <Fact>
    Public Sub GenerateProcessingUnits_WithAZeroMinimumArea_StopsBeforeAnyOutput()
        Host.Session.Start()
        Dim dir As String = Data()
        Dim ws As IFeatureWorkspace = ArcHydroGPToolsTests.Open(dir)
        TestData.Layer(ws, "DrainageLine", esriGeometryType.esriGeometryPolyline, {"HydroID", "GridID", "NextDownID", "DrainID", "RiverOrder"},
                       {ConfigurationTests.Line(10, 35, 20, 20), 11, 1, 13, 1, 1}, {ConfigurationTests.Line(30, 35, 20, 20), 12, 2, 13, 2, 1},
                       {ConfigurationTests.Line(20, 20, 20, 0), 13, 3, -1, 3, 2})
        TestData.Layer(ws, "Catchment", esriGeometryType.esriGeometryPolygon, {"HydroID", "GridID", "NextDownID", "DrainID", "AREA", "RiverOrder"},
                       {TestData.Square(0, 20, 20), 1, 1, 3, 1, 400.0, 1}, {TestData.Square(20, 20, 20), 2, 2, 3, 2, 400.0, 1}, {TestData.Square(0, 0, 20), 3, 3, -1, 3, 400.0, 2})
        Dim lines As List(Of String) = Run("GenerateProcessingUnits", dir, "{0}\DrainageLine.shp", "{0}\Catchment.shp", "RiverOrder", "0", "{0}\PURiver.shp", "{0}\PUArea.shp")
        Assert.Contains("ERROR 2: Invalid minimum Processing Unit Area Size 0.", lines)
        Assert.False(IO.File.Exists(IO.Path.Combine(dir, "PUArea.shp")))
        Assert.False(IO.File.Exists(IO.Path.Combine(dir, "PURiver.shp")))
    End Sub

    Private Shared Function Run(tool As String, dir As String, ParamArray values As String()) As List(Of String)
        Dim lines As New List(Of String)
        Host.Geoprocessor.Run(tool, values.Select(Function(v) String.Format(v, dir.Replace("/", "\"))).ToList(), AddressOf lines.Add)
        Return lines
    End Function

    ' A new empty folder for a test's data.
    Private Shared Function Data() As String
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "archydrogen_" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(dir)
        Return dir
    End Function

End Class
