Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ArcHydroGPTools

' The functions of 004 that the factory did not offer (RiverLineCleanUp, CreateArcHydroConfig, OpenArcHydroConfig,
' CreateTargetLocations), TraceFromOutlet, and the HEC jobs (RunRAS, RunHMS, UpdateRASFlow), run by name as the host's
' geoprocessor runs them.
' Part of the class of 004's other tests (its helpers; its tests share the configuration beside the program, so they
' run one after another).
Partial Public Class ArcHydroGPToolsTests

    ' River Line Cleanup takes the stream lines and the drainage lines it cleans and resolves both.
    <Fact>
    Public Sub RiverLineCleanUp_RunsOnTheStreamAndDrainageLines()
        Dim lines As List(Of String) = Run("RiverLineCleanUp", Data(), "{0}\Stream.shp", "{0}\Line.shp", "90")
        Assert.Equal("Succeeded (RiverLineCleanUp).", lines.Last())
    End Sub

    ' Create Arc Hydro Configuration writes the document: the configuration with a view of the project holding the
    ' template layers and the raster and vector locations given. Then it reads the host's version from the host's
    ' registry key, which is not there.
    <Fact>
    Public Sub CreateArcHydroConfig_WritesTheDocumentWithTheProjectView()
        Dim dir As String = Data()
        IO.Directory.CreateDirectory(IO.Path.Combine(dir, "rast"))
        IO.Directory.CreateDirectory(IO.Path.Combine(dir, "Vec.gdb", "Layers"))
        Dim lines As List(Of String) = Run("CreateArcHydroConfig", dir, "ArcHydro", "{0}\rast", "{0}\Vec.gdb\Layers", "Proj1", "{0}\p1.ahd")
        Dim doc As New Xml.XmlDocument
        doc.Load(IO.Path.Combine(dir, "p1.ahd"))
        Assert.NotNull(doc.SelectSingleNode("//MapViews/Proj1/ApLayers/ApLayer[@TagName='DrainageLine']"))
        Dim view As Xml.XmlNode = doc.SelectSingleNode("//MapView[@TagName='Proj1']/ProgParams")
        Assert.EndsWith("\rast", view.SelectSingleNode("RasterLocation").InnerText)
        Assert.EndsWith("\Vec.gdb\Layers", view.SelectSingleNode("VectorLocation").InnerText)
        Assert.Equal("Failed to execute (CreateArcHydroConfig).", lines.Last())
    End Sub

    ' Open Arc Hydro Configuration loads a document and makes it and its project the current ones.
    <Fact>
    Public Sub OpenArcHydroConfig_OpensADocument()
        Dim dir As String = Data()
        IO.File.Copy(IO.Path.Combine(IO.Path.GetDirectoryName(GetType(AHGPFunctionFactory).Assembly.Location), "ArcHydroTools.xml"),
                     IO.Path.Combine(dir, "p1.ahd"))
        Dim lines As List(Of String) = Run("OpenArcHydroConfig", dir, "{0}\p1.ahd", "Proj1")
        Assert.Equal("Succeeded (OpenArcHydroConfig).", lines.Last())
    End Sub

    ' Create Target Locations makes, beside the DEM, a file geodatabase named for the DEM's folder with the Layers
    ' dataset and the unique ID tables, and a document for it (through Create Arc Hydro Configuration, which ends
    ' at the host's registry key). With no current document it records the DEM in the configuration beside the
    ' program, which is put back after.
    <Fact>
    Public Sub CreateTargetLocations_MakesTheGeodatabaseBesideTheDem()
        Dim dir As String = Data()
        Dim basin As String = IO.Path.Combine(dir, "basin")
        IO.Directory.CreateDirectory(basin)
        IO.File.Copy(IO.Path.Combine(dir, "Dem.asc"), IO.Path.Combine(basin, "Dem.asc"))
        Dim config As String = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(AHGPFunctionFactory).Assembly.Location), "ArcHydroTools.xml")
        Dim kept As String = IO.File.ReadAllText(config)
        Dim lines As List(Of String)
        Try
            lines = Run("CreateTargetLocations", dir, "{0}\basin\Dem.asc")
        Finally
            IO.File.WriteAllText(config, kept)
        End Try
        Assert.True(IO.Directory.Exists(IO.Path.Combine(basin, "basin.gdb", "Layers")), String.Join(vbLf, lines))
        Assert.True(IO.File.Exists(IO.Path.Combine(basin, "basin.gdb", "LAYERKEYTABLE.dbf")))
        Assert.True(IO.File.Exists(IO.Path.Combine(basin, "basin.ahd")))
        Assert.Contains("CreateArcHydroConfig_archydro", String.Join(vbLf, lines))
    End Sub
End Class
