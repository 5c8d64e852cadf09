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
        Dim dir As String = ConfigurationTests.Data()
        Dim ws As IFeatureWorkspace = ArcHydroGPToolsTests.Open(dir)
        TestData.Layer(ws, "DrainageLine", esriGeometryType.esriGeometryPolyline, {"HydroID", "GridID", "NextDownID", "DrainID", "RiverOrder"},
                       {ConfigurationTests.Line(10, 35, 20, 20), 11, 1, 13, 1, 1}, {ConfigurationTests.Line(30, 35, 20, 20), 12, 2, 13, 2, 1},
                       {ConfigurationTests.Line(20, 20, 20, 0), 13, 3, -1, 3, 2})
        TestData.Layer(ws, "Catchment", esriGeometryType.esriGeometryPolygon, {"HydroID", "GridID", "NextDownID", "DrainID", "AREA", "RiverOrder"},
                       {TestData.Square(0, 20, 20), 1, 1, 3, 1, 400.0, 1}, {TestData.Square(20, 20, 20), 2, 2, 3, 2, 400.0, 1}, {TestData.Square(0, 0, 20), 3, 3, -1, 3, 400.0, 2})
        Dim lines As List(Of String) = ConfigurationTests.Run("GenerateProcessingUnits", dir, "{0}\DrainageLine.shp", "{0}\Catchment.shp", "RiverOrder", "0", "{0}\PURiver.shp", "{0}\PUArea.shp")
        Assert.Contains("ERROR 2: Invalid minimum Processing Unit Area Size 0.", lines)
        Assert.False(IO.File.Exists(IO.Path.Combine(dir, "PUArea.shp")))
        Assert.False(IO.File.Exists(IO.Path.Combine(dir, "PURiver.shp")))
    End Sub

    ' With the export to RAI on and no RAI folder given, the excess rain of each subwatershed goes to the RAI folder
    ' beside the configuration file of the application, also where the map's project holds the configuration.
    <Fact>
    Public Sub ComputeGreenAmptExcessRain_WithNoRaiFolder_ExportsBesideTheConfiguration()
        Host.Session.Start()
        Dim dir As String = IO.Path.Combine(ConfigurationTests.Data(), "TS.gdb")
        IO.Directory.CreateDirectory(dir)
        Dim ws As IFeatureWorkspace = ArcHydroGPToolsTests.Open(dir)
        Dim name As String = "S" & Guid.NewGuid().ToString("N").Substring(0, 8)
        TestData.Layer(ws, "Subwatershed", esriGeometryType.esriGeometryPolygon, {"HYDROID", "NAME$"}, {TestData.Square(0, 0, 10), 181, name})
        TestData.Layer(ws, "TimeSeries", Nothing, {"FEATUREID", "VARID", "TSTIME$", "TSVALUE", "TSTIME_DBL"}, {181, 1, "01/01/2020", 0.5, 43831}, {181, 1, "01/02/2020", 0.7, 43832})
        TestData.Layer(ws, "VariableDefinition", Nothing, {"HYDROID", "VARNAME$", "TIMESTEP", "TIMEUNITS$", "DATATYPE"}, {1, "Rain", 1, "Day", 3}, {2, "Excess", 1, "Day", 3})
        TestData.Layer(ws, "SoilLUPrecipPoly", esriGeometryType.esriGeometryPolygon, {"HYDROID", "KEYFROM", "PCTFROM", "SOILCODE$", "LANDUSECODE$", "PCTIMP", "DCIA", "KSAT", "SOILSTORAGE", "SOILSUCTION", "POROSITY"},
                       {TestData.Square(0, 0, 10), 171, 181, 100, "A", "U", 0, 0, 0, 0, 0, 0})
        TestData.Layer(ws, "SoilLookup", Nothing, {"SOILCODE$", "KSAT", "SOILSTORAGE", "SOILSUCTION", "POROSITY"}, {"A", 1.0, 0.1, 2.0, 0.4})
        TestData.Layer(ws, "LandUseLookup", Nothing, {"LANDUSECODE$", "PCTIMP", "DCIA"}, {"U", 50, 40})
        Dim lines As List(Of String) = ConfigurationTests.Run("ComputeGreenAmptExcessRain", dir, "{0}\Subwatershed", "{0}\SoilLUPrecipPoly", "{0}\SoilLookup", "{0}\LandUseLookup", "{0}\TimeSeries", "{0}\VariableDefinition",
                                           "1", "2", "01/01/2020", "01/03/2020", "1", "0.4", "1", "0.3", "{0}\TSOut", "#", "#", "true", "#")
        Assert.Equal("Succeeded (ComputeGreenAmptExcessRain).", lines.Last())
        Dim rai As String = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(ESRI.PRIREFEN.ArcHydroGPTools.AHGPFunctionFactory).Assembly.Location), "RAI", name & ".rai")
        Assert.True(IO.File.Exists(rai))
        IO.File.Delete(rai)
    End Sub
End Class
