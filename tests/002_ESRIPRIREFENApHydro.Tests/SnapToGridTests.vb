Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro

' The snaps of a point to a stream grid (a 3 by 3 ASCII grid of 10 unit cells) tell their caller whether the point
' came onto a stream cell. Here the cells are not turned into points (the host's conversion, not in the stand-in),
' so no stream cell is found: the point comes back as it was, not on the river.
Public Class SnapToGridTests
    Public Sub New()
        Assert.NotNull(ApHydroTests.App)
    End Sub

    <Fact>
    Public Sub SnapToGrid_AndSnapToGridGP_SayThePointIsNotOnTheRiver()
        Dim dir As String = Nothing
        Dim ws As IWorkspace = CType(TestData.ShapefileWorkspace(dir), IWorkspace)
        IO.File.WriteAllText(IO.Path.Combine(dir, "Str.asc"), "ncols 3" & vbLf & "nrows 3" & vbLf & "xllcorner 0" & vbLf & "yllcorner 0" & vbLf &
                             "cellsize 10" & vbLf & "NODATA_value -9999" & vbLf & "-9999 1 -9999" & vbLf & "-9999 1 -9999" & vbLf & "-9999 1 -9999" & vbLf)
        Dim msg As String = ""
        Dim grid As IGeoDataset = CType(RasterHelper.OpenGridDataset(dir & "\", "Str.asc", msg).CreateDefaultRaster(), IGeoDataset)
        Dim point As IPoint = New PointClass With {.X = 5, .Y = 15}
        Dim iOnRiver As Integer = 1
        Assert.Same(point, ApHydroConfig.SnapToGrid(ApConfigWork.apProgMgr, point, grid, 20, ws, iOnRiver))
        Assert.Equal(0, iOnRiver)
        iOnRiver = 1
        Assert.Same(point, RasterHelper.SnapToGridGP(point, grid, 0, ws, iOnRiver))
        Assert.Equal(0, iOnRiver)
    End Sub
End Class
