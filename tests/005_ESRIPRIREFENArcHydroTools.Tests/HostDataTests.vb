Imports System.Windows.Forms
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SystemUI

' Layers the start adds from a geodatabase folder (ah.gdb/Layers/X.shp) are classes of that geodatabase, as the
' host's are: Hydro Network Generation finds its inputs in its target workspace and runs to the geometric network.
Public Class HostDataTests

    <Fact>
    Public Sub HydroNetworkGeneration_OnLayersOfTheTargetGeodatabase_RunsToTheGeometricNetwork()
        Dim app As ESRI.ArcGIS.Framework.IApplication = Host.Session.Start()
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "hostdata005_" & Guid.NewGuid().ToString("N"))
        Dim layers As String = IO.Path.Combine(dir, "ah.gdb", "Layers")
        IO.Directory.CreateDirectory(layers)
        Host.Session.OpenDocument(IO.Path.Combine(dir, "ah.mxd"))
        ' The classes as shapefiles in the feature dataset's folder.
        Dim ws As IFeatureWorkspace = CType(New ESRI.ArcGIS.DataSourcesFile.ShapefileWorkspaceFactoryClass().OpenFromFile(layers, 0), IFeatureWorkspace)
        Shapefile(ws, "Catchment", esriGeometryType.esriGeometryPolygon, "HydroID:I GridID:I DrainID:I NextDownID:I",
                  {New Object() {Square(0, 10), 201, 1, 0, 203}, New Object() {Square(0, 0), 203, 3, 0, -1}})
        Shapefile(ws, "DrainageLine", esriGeometryType.esriGeometryPolyline, "HydroID:I GridID:I DrainID:I NextDownID:I",
                  {New Object() {New Double() {5, 15, 5, 10}, 101, 1, 201, 103}, New Object() {New Double() {5, 10, 5, 0}, 103, 3, 203, -1}})
        Shapefile(ws, "DrainagePoint", esriGeometryType.esriGeometryPoint, "HydroID:I GridID:I DrainID:I JunctionID:I",
                  {New Object() {New Double() {5, 11}, 601, 1, 201, -1}, New Object() {New Double() {5, 1}, 603, 3, 203, -1}})
        For Each n As String In {"DrainagePoint", "DrainageLine", "Catchment"}
            Host.LayerLoader.Add(app, IO.Path.Combine(layers, n & ".shp"))
        Next
        Dim answered As Boolean = False
        Using w As New Host.DialogWatcher()
            ' The layer form: its layers picked, OK (the message its OK opens is left to the watcher).
            AddHandler w.DialogSeen, Sub(d)
                                         If answered OrElse d.IsMessageBox Then Return
                                         answered = True
                                         Dim f As Form = Application.OpenForms.Cast(Of Form)().Last(Function(x) x.Visible AndAlso x.Modal)
                                         For Each pick As String() In {({"cboAPINPUT1", "DrainageLine"}), ({"cboAPINPUT2", "Catchment"}), ({"cboAPINPUT3", "DrainagePoint"})}
                                             CType(f.Controls.Find(pick(0), True)(0), ComboBox).SelectedItem = pick(1)
                                         Next
                                         CType(f.Controls.Find("cmdOK", True)(0), Button).PerformClick()
                                     End Sub
            Host.Session.Commands.FindItem("ESRI.PRIREFEN.ArcHydroTools.CmdHydroNetworkGeneration").Click()
            Assert.Equal("Building a geometric network is not available.", w.Seen.Last().Text)
        End Using
    End Sub
End Class
