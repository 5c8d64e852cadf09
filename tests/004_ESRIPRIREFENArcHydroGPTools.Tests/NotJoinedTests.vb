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
    ' registry key, which the start records.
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
        Assert.Equal("Succeeded (CreateArcHydroConfig).", lines.Last())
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
    ' dataset and the unique ID tables, and a document for it (through Create Arc Hydro Configuration). With no
    ' current document it records the DEM in the configuration beside the program, which is put back after.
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
        Assert.Equal("Succeeded (CreateTargetLocations).", lines.Last())
    End Sub

    ' Trace From Outlet traces the network named from the outlet point, on the network's line layer in the map
    ' (HydroEdge, configured under NHDTrace): geometric networks are not in the host stand-in, so the trace ends at the
    ' network not being found. Run by the start program in a session of its own (the part keeps the session's
    ' manager once found, which a test process starting several sessions would hand on).
    <Fact>
    Public Sub TraceFromOutlet_TracesTheNetworkFromTheOutletPoint()
        Dim dir As String = Data()
        Dim ws As IFeatureWorkspace = Open(dir)
        Layer(ws, "HydroEdge", {"HYDROID"}, {Line(0.5, 1.5, 1.5, 0.5), 1})
        Dim outlet As IPoint = New PointClass With {.X = 1.5, .Y = 0.5}
        outlet.SpatialReference = New SpatialReferenceEnvironmentClass().CreateESRISpatialReferenceFromPRJ(Utm)
        Layer(ws, "Outlet", {"HYDROID", "DRAINID"}, {outlet, 1, 1})
        Dim w As String = dir.Replace("/", "\")
        Dim lines As List(Of String) = RunHost("--add", IO.Path.Combine(dir, "HydroEdge.shp"), "--gp", "TraceFromOutlet", w & "\Unit.shp", w & "\Outlet.shp", "ArcHydro", "1")
        Assert.Contains("WARNING: Geometric network ArcHydro not found.", lines)
        Assert.Equal("Succeeded (TraceFromOutlet).", lines.Last())
    End Sub

    ' Run RAS has HEC-RAS's controller compute the project's current plan (the stand-in checks the plan and the
    ' files it names and records the run) and reports the computation's messages.
    <Fact>
    Public Sub RunRAS_ComputesTheCurrentPlanOfTheProject()
        Dim dir As String = Data()
        IO.File.WriteAllText(IO.Path.Combine(dir, "p.prj"), "Proj Title=p" & vbLf & "Current Plan=p01" & vbLf)
        IO.File.WriteAllText(IO.Path.Combine(dir, "p.p01"), "Plan Title=Plan 1" & vbLf & "Geom File=g01" & vbLf & "Flow File=f01" & vbLf)
        IO.File.WriteAllText(IO.Path.Combine(dir, "p.g01"), "Geom Title=g" & vbLf)
        IO.File.WriteAllText(IO.Path.Combine(dir, "p.f01"), "Flow Title=f" & vbLf)
        Dim lines As List(Of String) = Run("RunRAS", dir, "{0}\p.prj")
        Assert.StartsWith("Plan 'Plan 1' (p.p01): geometry g01, flow f01." & vbCrLf & "Run recorded at ", lines(1))
        Assert.Equal("Succeeded (RunRAS).", lines.Last())
        Assert.True(IO.File.Exists(IO.Path.Combine(dir, "p.p01.computeMsgs.txt")))
    End Sub

    ' Run HMS gives the run's control specifications the time window and interval asked for, then has HEC-HMS
    ' compute the run from a script (the stand-in records the run in the project folder).
    <Fact>
    Public Sub RunHMS_SetsTheRunsTimeWindowAndComputesIt()
        Dim dir As String = Data()
        IO.File.WriteAllText(IO.Path.Combine(dir, "p.hms"), "Project: p" & vbLf & "End:" & vbLf & vbLf & "Control: Run 1_control" & vbLf &
                             "     FileName: Run_1_control.control" & vbLf & "End:" & vbLf)
        IO.File.WriteAllText(IO.Path.Combine(dir, "p.run"), "Run: Run 1" & vbLf & "      Basin: p" & vbLf & "      Control: Run 1_control" & vbLf & "End:" & vbLf)
        Dim lines As List(Of String) = Run("RunHMS", dir, "{0}\p.hms", "01/01/2020 00:00:00", "01/02/2020 06:00:00", "15", "Run 1")
        Assert.Equal("Succeeded (RunHMS).", lines.Last())
        Dim control As String = IO.File.ReadAllText(IO.Path.Combine(dir, "Run_1_control.control"))
        Assert.Contains("     Start Date: 01 January 2020", control)
        Assert.Contains("     End Date: 02 January 2020" & Environment.NewLine & "     End Time: 6:0", control)
        Assert.Contains("     Time Interval: 15", control)
        Assert.True(IO.File.Exists(IO.Path.Combine(dir, "Run 1.log")), String.Join(vbLf, lines))
    End Sub

    ' Update RAS Flow takes the flows of the HMS run at the elements the cross sections name (NODENAME) from the run's
    ' results, a HEC-DSS file, for the flow file of the RAS project's current plan. HEC-DSS files are read through the
    ' HEC library heclib50.dll, a Windows library that is not here: the job ends there, the flow file untouched.
    <Fact>
    Public Sub UpdateRASFlow_ReadsTheRunsResultsThroughTheDSSLibrary()
        Dim dir As String = Data()
        IO.File.WriteAllText(IO.Path.Combine(dir, "p.prj"), "Proj Title=p" & vbLf & "Current Plan=p01" & vbLf)
        IO.File.WriteAllText(IO.Path.Combine(dir, "p.p01"), "Plan Title=Plan 1" & vbLf & "Geom File=g01" & vbLf & "Flow File=f01" & vbLf)
        IO.File.WriteAllText(IO.Path.Combine(dir, "p.f01"), "Flow Title=f" & vbLf)
        IO.File.WriteAllText(IO.Path.Combine(dir, "p.hms"), "Project: p" & vbLf & "End:" & vbLf)
        IO.File.WriteAllText(IO.Path.Combine(dir, "p.run"), "Run: Run 1" & vbLf & "      DSS File: p.dss" & vbLf & "End:" & vbLf)
        IO.File.WriteAllText(IO.Path.Combine(dir, "p.dss"), "")
        Layer(Open(dir), "XSCutLines", {"RIVERCODE", "REACHCODE", "STATION#", "NODENAME"}, {Line(0, 0, 1, 1), 1, 1, 25.0, 101})
        Dim lines As List(Of String) = Run("UpdateRASFlow", dir, "{0}\p.prj", "{0}\XSCutLines.shp", "{0}\p.hms", "Run 1", "Steady")
        Assert.Contains("heclib50.dll", String.Join(vbLf, lines))
        Assert.Equal("Failed to execute (UpdateRASFlow).", lines.Last())
        Assert.Equal("Flow Title=f" & vbLf, IO.File.ReadAllText(IO.Path.Combine(dir, "p.f01")))
    End Sub

    ' Once the function reads its configuration, its cross-section cut lines parameter takes line layers, as cut lines
    ' are, where the configuration names no such layer.
    <Fact>
    Public Sub UpdateRASFlow_TakesPolylineCutLines()
        Host.Session.Start()
        Dim fn As ESRI.ArcGIS.Geoprocessing.IGPFunction2 = New AHGPFunctionFactory().GetFunction("UpdateRASFlow")
        fn.UpdateParameters(fn.ParameterInfo, Nothing)
        Dim cutLines As ESRI.ArcGIS.Geoprocessing.IGPParameter = CType(fn.ParameterInfo.Element(1), ESRI.ArcGIS.Geoprocessing.IGPParameter)
        Assert.Equal(esriGeometryType.esriGeometryPolyline, CType(cutLines.Domain, GPFeatureClassDomainClass).Types.Single())
    End Sub

    ' Runs the start program as a user does, in a process of its own; gives the lines it prints.
    Private Shared Function RunHost(ParamArray args As String()) As List(Of String)
        Dim exe As String = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(Host.Session).Assembly.Location), "Host.exe")
        Dim psi As New ProcessStartInfo("mono", """" & exe & """ " & String.Join(" ", args.Select(Function(a) """" & a & """")))
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        Using p As Process = Process.Start(psi)
            Dim text As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return text.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Select(Function(l) l.TrimEnd(ChrW(13))).ToList()
        End Using
    End Function
End Class
