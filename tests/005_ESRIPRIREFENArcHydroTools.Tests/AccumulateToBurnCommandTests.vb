Imports System.Windows.Forms
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SystemUI

' Commands of part 005 clicked as the start clicks them, on a document of their own; the modal forms and messages they
' open are recorded and closed by the start's DialogWatcher.
Public Class AccumulateToBurnCommandTests

    ' Accumulate Attributes on a layer renamed in the map ("Streams" shows the class "Lines"): the form offers the source by
    ' its class's name, and each line gets the sum of its own and its upstream lines' values.
    <Fact>
    Public Sub AccumulateAttributes_OnARenamedLayer_SumsTheUpstreamValues()
        Dim app As IApplication = Host.Session.Start()
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "accumulate_" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(dir)
        Host.Session.OpenDocument(IO.Path.Combine(dir, "ah.mxd"))
        Host.Session.Document.FocusMap.ClearLayers()
        Dim ws As IFeatureWorkspace = CType(New ShapefileWorkspaceFactoryClass().OpenFromFile(dir, 0), IFeatureWorkspace)
        Dim fc As IFeatureClass = Shapefile(ws, "Lines", esriGeometryType.esriGeometryPolyline, "HydroID:I NextDownID:I Area:D AccArea:D",
                                            {New Object() {New Double() {0, 0, 1, 1}, 1, 3, 1.5}, New Object() {New Double() {2, 0, 1, 1}, 2, 3, 2.0},
                                             New Object() {New Double() {1, 1, 1, 2}, 3, -1, 4.0}})
        Host.LayerLoader.Add(app, IO.Path.Combine(dir, "Lines.shp"))
        Host.Session.Document.FocusMap.Layer(0).Name = "Streams"
        Dim cmd As ICommand = New ESRI.PRIREFEN.ArcHydroTools.CmdAccumulateAttributes()
        Dim seen As IList(Of Host.DialogWatcher.Dialog)
        Using w As New Host.DialogWatcher()
            AddHandler w.DialogSeen, Sub(d)
                                         Dim f As Form = Application.OpenForms.Cast(Of Form)().Last(Function(x) x.Visible AndAlso x.Modal)
                                         If f.GetType().Name <> "FormAccumulateAttributes" Then Return
                                         CType(f.Controls.Find("radNextDownID", True)(0), RadioButton).Checked = True
                                         CType(f.Controls.Find("optSum", True)(0), RadioButton).Checked = True
                                         For Each pick As String() In {({"cboNextDownFC", "Streams"}), ({"cboNextDownField", "NextDownID"}), ({"cboSourceField", "Area"}), ({"cboTargetFC", "Streams"}), ({"cboTargetField", "AccArea"})}
                                             CType(f.Controls.Find(pick(0), True)(0), ComboBox).SelectedItem = pick(1)
                                         Next
                                         CType(f.Controls.Find("cmdOK", True)(0), Button).PerformClick()
                                     End Sub
            cmd.OnCreate(app)
            cmd.OnClick()
            seen = w.Seen
        End Using
        Assert.True(seen.Any(Function(d) d.Text = "Accumulate Attributes successfully completed."),
                    String.Join(" / ", seen.Select(Function(d) d.ToString())))
        Dim c As IFeatureCursor = fc.Search(Nothing, False)
        For Each expected As Double In {1.5, 2.0, 7.5}
            Assert.Equal(expected, CDbl(c.NextFeature().Value(fc.FindField("AccArea"))))
        Next
    End Sub

End Class
