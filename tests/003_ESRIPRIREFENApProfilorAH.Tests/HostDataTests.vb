Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.PRIREFEN.ApProfilorAH
Imports Steema.TeeChart

' The start's map as the host's: layers added by the start (a DEM RawDEM.asc, a line shapefile) are named as their
' datasets, which the tool's layer form looks for, and the map area shows their extent, so a click in it is a point of
' the map.
Public Class HostDataTests

    <Fact>
    Public Sub LineProfileS_OnLayersTheStartAdded_ProfilesTheLineClickedInTheMapArea()
        Host.Session.Start()
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "hostdata003_" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(dir)
        Host.Session.OpenDocument(IO.Path.Combine(dir, "river.mxd"))
        IO.File.WriteAllText(IO.Path.Combine(dir, "RawDEM.asc"), "ncols 5" & vbLf & "nrows 1" & vbLf & "xllcorner 0" & vbLf & "yllcorner 0" & vbLf &
                             "cellsize 10" & vbLf & "NODATA_value -9999" & vbLf & "10 11 12 13 14" & vbLf)
        Dim ws As IFeatureWorkspace = CType(New ESRI.ArcGIS.DataSourcesFile.ShapefileWorkspaceFactoryClass().OpenFromFile(dir, 0), IFeatureWorkspace)
        Shapefile(ws, "Line2Profile", esriGeometryType.esriGeometryPolyline, "HYDROID:I", {New Object() {New Double() {5, 5, 45, 5}, 1}})
        Host.LayerLoader.Add(Host.Session.Application, IO.Path.Combine(dir, "RawDEM.asc"))
        Host.LayerLoader.Add(Host.Session.Application, IO.Path.Combine(dir, "Line2Profile.shp"))

        Dim tool As Host.CommandItem = Host.Session.Commands.FindItem("ESRI.PRIREFEN.ApProfilorAH.ApToolLineProfileS")
        Using w As New Host.DialogWatcher
            ' The form offers the map's grid layers for the DEM it asks for; the user picks RawDEM and OK takes the layers.
            AddHandler w.DialogSeen, Sub(d)
                                         Dim f As Form = Application.OpenForms.Cast(Of Form)().Last(Function(x) x.Visible AndAlso x.Modal)
                                         CType(f.Controls.Find("CBOAPINPUT2", True)(0), ComboBox).SelectedItem = "RawDEM"
                                         CType(f.Controls.Find("cmdOK", True)(0), Button).PerformClick()
                                     End Sub
            tool.Click()
        End Using
        ' The map area (800 x 600 pixels) shows the layers' extent, 0..50 by 0..10: pixel (320, 300) is the map's (20, 5).
        CType(tool.Command, ITool).OnMouseUp(1, 0, 320, 300)

        Dim w2 As Host.DockableWindow = Host.Session.DockableWindows.Single(Function(d) d.Type Is GetType(ApLineProfileWinAH))
        Dim profile As Steema.TeeChart.Styles.Series = CType(CType(w2.UserData, Control).Controls.Find("TChart1", True)(0), TChart).Series(0)
        Assert.Equal({14.0, 10.0}, Enumerable.Range(0, profile.Count).Select(Function(i) profile(i).Y))
        w2.Show(False)
    End Sub
End Class
