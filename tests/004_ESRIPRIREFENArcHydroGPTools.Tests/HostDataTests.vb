Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

' 004's functions on what the start does as the host: it selects features (--select) and keeps its install folder in
' the registry.
Public Class HostDataTests

    Private Shared Function NewFolder() As String
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "hostdata004_" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(dir)
        Return dir
    End Function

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
        Assert.Contains("WARNING: HydroDEM does not exist in directory " & IO.Path.Combine(dir, "area1") & ". area1 was not processed.", lines)
    End Sub

End Class
