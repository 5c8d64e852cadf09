Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

' 004's functions on what the start does as the host: it selects features (--select), keeps its install folder in the
' registry, and Excel's workbook saves.
Public Class HostDataTests

    Private Shared Function NewFolder() As String
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "hostdata004_" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(dir)
        Return dir
    End Function

    ' Catchment: three areas 101 -> 102 -> 103.
    Private Shared Sub Catchments(dir As String)
        Dim ws As IFeatureWorkspace = CType(New ESRI.ArcGIS.DataSourcesFile.ShapefileWorkspaceFactoryClass().OpenFromFile(dir, 0), IFeatureWorkspace)
        Shapefile(ws, "Catchment", esriGeometryType.esriGeometryPolygon, "HYDROID:I NEXTDOWNID:I",
                  {New Object() {Square(0, 0), 101, 102}, New Object() {Square(10, 0), 102, 103}, New Object() {Square(20, 0), 103, -1}})
    End Sub

    ' Runs the function on the layer (a shapefile) added by the start, with the configuration ArcHydroTools.xml beside
    ' the part given the ApFunction entry too. The configuration manager of the map outlives a session in this process
    ' (a static of the part) and keeps the configuration it read first under its root's name: the changed one goes
    ' under a root name of its own, then the shipped one is read again.
    Private Shared Function RunWithConfig(entry As String, layer As String, tool As String, ParamArray values As String()) As List(Of String)
        Dim cfg As String = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(ESRI.PRIREFEN.ArcHydroGPTools.AHMapToExcel).Assembly.Location), "ArcHydroTools.xml")
        Dim shipped As String = IO.File.ReadAllText(cfg)
        IO.File.WriteAllText(cfg, shipped.Replace("<ApFunctions>", "<ApFunctions>" & entry).Replace("<ArcHydroTools>", "<ArcHydroToolsTest>").Replace("</ArcHydroTools>", "</ArcHydroToolsTest>"))
        Try
            Host.Session.Start()
            Reload(cfg)
            Host.LayerLoader.Add(Host.Session.Application, layer)
            Dim lines As New List(Of String)
            Host.Geoprocessor.Run(tool, values.ToList(), AddressOf lines.Add)
            Return lines
        Finally
            IO.File.WriteAllText(cfg, shipped)
            Reload(cfg)
        End Try
    End Function

    Private Shared Sub Reload(cfg As String)
        Dim mgr As ESRI.PRIREFEN.ApFramework.ApProgworkMgr = ESRI.PRIREFEN.ArcHydroGPTools.ApConfigGP.ApProgMgrInMap
        If mgr IsNot Nothing Then mgr.LoadXml(cfg)
    End Sub

    ' What the start prints for its command line.
    Private Shared Function Start(ParamArray args As String()) As String
        Dim out As New IO.StringWriter
        Dim was As IO.TextWriter = Console.Out
        Console.SetOut(out)
        Try
            Host.Program.Main(args)
        Finally
            Console.SetOut(was)
        End Try
        Return out.ToString()
    End Function

    ' The link selected from the command line is the one flipped (the flip itself is the host's editing tool FlipLine).
    <Fact>
    Public Sub FlipPreferentialPath_TakesTheLinkSelectedByTheStart()
        Dim gdb As String = IO.Path.Combine(NewFolder(), "AH.gdb")
        IO.Directory.CreateDirectory(gdb)
        Dim ws As IFeatureWorkspace = CType(New ESRI.ArcGIS.DataSourcesGDB.FileGDBWorkspaceFactoryClass().OpenFromFile(gdb, 0), IFeatureWorkspace)
        Shapefile(ws, "PrefLink", esriGeometryType.esriGeometryPolyline, "HydroID:I FEATUREID1:I FEATUREID2:I FNID:I TNID:I ISFLIPPED:I",
                  {New Object() {New Double() {5, 5, 15, 5}, 201, 1, 3, 211, 213, 0}, New Object() {New Double() {5, 15, 15, 5}, 202, 2, 3, 212, 213, 0}})
        Shapefile(ws, "HydroEdge", esriGeometryType.esriGeometryPolyline, "HydroID:I FLOWDIR:I ISPREFERRED:I",
                  {New Object() {New Double() {0, 0, 20, 0}, 301, 1, 0}})
        Dim text As String = Start("--add", gdb & "/PrefLink.shp", "--add", gdb & "/HydroEdge.shp", "--select", "PrefLink", "HydroID = 201",
                                   "--gp", "FlipPreferentialPath", "PrefLink", "HydroEdge")
        Assert.Contains("[select] PrefLink: 1", text)
        Assert.True(text.Contains("Processing 1 preferential links..."), text)
    End Sub

    ' The batch looks for the host's toolbox under its install folder and goes through each subfolder of the global
    ' data; one without the DEM grid is passed over with a warning.
    <Fact>
    Public Sub BatchDendriticTerrainPrepro_PassesOverASubfolderWithoutTheDem()
        Dim dir As String = NewFolder()
        IO.Directory.CreateDirectory(IO.Path.Combine(dir, "area1"))
        Host.Session.Start()
        Dim lines As New List(Of String)
        Host.Geoprocessor.Run("BatchDendriticTerrainPrepro", {dir.Replace("/", "\")}.ToList(), AddressOf lines.Add)
        ' The grid it looks for is the one the configuration names for the batch (HydroDEM, or the model's own input).
        Assert.Contains(lines, Function(l) l.StartsWith("WARNING: ") AndAlso l.EndsWith(" does not exist in directory " & IO.Path.Combine(dir, "area1") & ". area1 was not processed."))
        ' Then it opens again the configuration file of the map's program manager.
        Assert.True("Succeeded (BatchDendriticTerrainPrepro)." = lines.Last(), String.Join(vbLf, lines))
    End Sub

    ' The map's layer goes into the workbook's sheet as configured; the workbook is saved to its file.
    <Fact>
    Public Sub MapToExcel_SavesTheLayersValuesInTheWorkbook()
        Dim dir As String = NewFolder()
        Catchments(dir)
        IO.File.WriteAllText(IO.Path.Combine(dir, "map.xls"), "[Sheet1]" & vbLf)
        Dim lines As List(Of String) = RunWithConfig("<ApFunction TagName=""MapToExcel""><WorkSheets><WorkSheet Name=""Sheet1""><ApLayers><ApLayer TagName=""Catchment"" Name=""Catchment"" LayerType=""0"" AdditionalParams=""R=1;C=1"">" &
            "<ApFields><ApField TagName=""HYDROID"" Name=""HYDROID"" Type=""1"" AdditionalParams=""R=2;C=1"" /><ApField TagName=""NEXTDOWNID"" Name=""NEXTDOWNID"" Type=""1"" AdditionalParams=""R=2;C=2"" /></ApFields>" &
            "</ApLayer></ApLayers></WorkSheet></WorkSheets></ApFunction>", IO.Path.Combine(dir, "Catchment.shp"), "MapToExcel", dir & "\map.xls")
        Assert.True("Succeeded (MapToExcel)." = lines.Last(), String.Join(vbLf, lines))
        ' The layer's name at its cell, then a row a feature from the fields' cells down.
        Assert.Equal({"[Sheet1]", "1" & vbTab & "1" & vbTab & dir & "\Catchment", "2" & vbTab & "1" & vbTab & "101", "2" & vbTab & "2" & vbTab & "102", "3" & vbTab & "1" & vbTab & "102", "3" & vbTab & "2" & vbTab & "103", "4" & vbTab & "1" & vbTab & "103", "4" & vbTab & "2" & vbTab & "-1"},
                     IO.File.ReadAllLines(IO.Path.Combine(dir, "map.xls")))
    End Sub
End Class
