' Builds a two-by-two ASCII DEM with a projection file as the RawDEM layer, and a LongestFlowPath
' shapefile in the same folder holding two lines, one across the DEM and one far outside it. After
' ComputeLineElevandSlopefrom2DLine, the outside line must keep zero elevations and slope rather
' than values carried over from the line before it. The inside line gets its end elevations.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro

' The end elevations and slope of 2D flow paths taken from the DEM, for a path on the DEM and then one beside it.
Public Class LineElevationTests

    ' A new folder with a projected DEM of two by two cells of 10 (100 and 90 on the upper row, 80 and 70 on the
    ' lower one), put into the layers under RawDEM.
    Friend Shared Function DemFolder(layers As ApLayers) As String
        ' A GUID-named folder per call keeps the DEM and shapefiles of separate runs apart.
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "aphdem_" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(dir)
        ' ASCII grid rows run north to south, so from origin (0, 0) with cellsize 10 the cell at x
        ' 0 to 10, y 10 to 20 holds 100, and the cell at x 10 to 20, y 0 to 10 holds 70.
        IO.File.WriteAllText(IO.Path.Combine(dir, "Dem.asc"), "ncols 2" & vbLf & "nrows 2" & vbLf & "xllcorner 0" & vbLf & "yllcorner 0" & vbLf &
                             "cellsize 10" & vbLf & "NODATA_value -9999" & vbLf & "100 90" & vbLf & "80 70" & vbLf)
        IO.File.WriteAllText(IO.Path.Combine(dir, "Dem.prj"), "PROJCS[""UTM"",UNIT[""Meter"",1.0]]")
        Dim dem As New RasterLayerClass
        dem.CreateFromFilePath(IO.Path.Combine(dir, "Dem.asc"))
        Dim demLayer As ApLayer = layers.Create("RawDEM")
        demLayer.pLayer = dem
        layers.Add(demLayer, "RawDEM")
        Return dir
    End Function

    <Fact>
    Public Sub LineElevAndSlope_PathBesideTheDemAfterOneOnIt_GetsNoElevationOfTheFirst()
        Dim layers As New ApLayers
        Dim dir As String = DemFolder(layers)
        Dim ws As IFeatureWorkspace = CType(New ShapefileWorkspaceFactoryClass().OpenFromFile(dir, 0), IFeatureWorkspace)
        Dim fc As IFeatureClass = TestData.Shapefile(ws, "Lfp", esriGeometryType.esriGeometryPolyline, "DRAINID:I SLP:D ELEVUP:D ELEVDS:D",
                       {New Object() {New Double() {5, 15, 15, 5}, 1, 0.0, 0.0, 0.0}, New Object() {New Double() {100, 100, 120, 100}, 2, 0.0, 0.0, 0.0}})
        Dim lfpLayer As ApLayer = layers.Create("LongestFlowPath")
        lfpLayer.pLayer = New FeatureLayerClass With {.FeatureClass = fc}
        For Each t As String In {"DRAINID", "SLP", "ELEVUP", "ELEVDS"}
            lfpLayer.Fields.Add(lfpLayer.Fields.Create(t))
        Next
        layers.Add(lfpLayer, "LongestFlowPath")

        ArcHydroOp.ComputeLineElevandSlopefrom2DLine(layers)

        Dim cur As IFeatureCursor = fc.Search(New QueryFilterClass With {.WhereClause = "DRAINID = 2"}, False)
        Dim beside As IFeature = cur.NextFeature()
        Assert.Equal(0.0, CDbl(beside.Value(fc.FindField("ELEVUP"))))
        Assert.Equal(0.0, CDbl(beside.Value(fc.FindField("ELEVDS"))))
        Assert.Equal(0.0, CDbl(beside.Value(fc.FindField("SLP"))))
        Dim onDem As IFeature = fc.Search(New QueryFilterClass With {.WhereClause = "DRAINID = 1"}, False).NextFeature()
        Assert.Equal({100.0, 70.0}, {CDbl(onDem.Value(fc.FindField("ELEVUP"))), CDbl(onDem.Value(fc.FindField("ELEVDS")))})
    End Sub

End Class
