Imports System.Windows.Forms
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SystemUI

' The tracing tools of part 005 (Main Flow Path Tracing, Trace By NextDownID Attribute) as
' the start runs them, each on a document and a folder of its own; the modal forms and messages they open are
' recorded and closed by the start's DialogWatcher.
Public Class TracingToolsTests

    ' A new document on a new folder, its map empty; returns the folder.
    Private Shared Function NewDocument(ByRef app As IApplication) As String
        app = Host.Session.Start()
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "tracing_" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(dir)
        Host.Session.OpenDocument(IO.Path.Combine(dir, "ah.mxd"))
        Host.Session.Document.FocusMap.ClearLayers()
        Return dir
    End Function

    ' Fills the named combo boxes and radio buttons of the open modal form of that type and presses its OK button.
    Private Shared Sub Fill(ByVal formType As String, ParamArray ByVal nameValues() As String)
        Dim f As Form = Application.OpenForms.Cast(Of Form)().Last(Function(x) x.Visible AndAlso x.Modal)
        If f.GetType().Name <> formType Then Return
        For i As Integer = 0 To nameValues.Length - 1 Step 2
            Dim c As Control = f.Controls.Find(nameValues(i), True)(0)
            If TypeOf c Is RadioButton Then
                CType(c, RadioButton).Checked = CBool(nameValues(i + 1))
            Else
                CType(c, ComboBox).SelectedItem = nameValues(i + 1)
            End If
        Next
        CType(f.Controls.Find("cmdOK", True)(0), Button).PerformClick()
    End Sub

    ' Lines meeting at (30, 30): 102 (area 5) and 101 (area 10, its FROMNODE empty) flow into the outlet 103
    ' (area 20); the view shows x 0..80, y 0..60 on its 800 x 600 pixels. Returns the tool, after its click on the
    ' toolbar; lines is the class.
    Private Shared Function MainPathLines(ByVal app As IApplication, ByVal dir As String, ByRef lines As IFeatureClass) As ITool
        Dim ws As IFeatureWorkspace = CType(New ShapefileWorkspaceFactoryClass().OpenFromFile(dir, 0), IFeatureWorkspace)
        lines = Shapefile(ws, "DrainageLine", esriGeometryType.esriGeometryPolyline, "HydroID:I FROMNODE:I TONODE:I DRAINAREA:D",
                  {New Object() {New Double() {50, 50, 30, 30}, 102, 3, 2, 5.0}, New Object() {New Double() {10, 50, 30, 30}, 101, Nothing, 2, 10.0},
                   New Object() {New Double() {30, 30, 30, 10}, 103, 2, 4, 20.0}})
        Host.LayerLoader.Add(app, IO.Path.Combine(dir, "DrainageLine.shp"))
        Dim env As New Envelope
        env.PutCoords(0, 0, 80, 60)
        CType(Host.Session.Document.FocusMap, IActiveView).ScreenDisplay.DisplayTransformation.VisibleBounds = env
        Dim item = Host.Session.Commands.FindItem("ESRI.PRIREFEN.ArcHydroTools.ToolMainPathTracing")
        item.Click()
        Return CType(item.Command, ITool)
    End Function

    ' Main Flow Path Tracing from the outlet: the main path goes up to 101, whose FROMNODE is empty; the user is told
    ' so, rather than the next search being made with no value.
    <Fact>
    Public Sub MainPathTracing_UpToALineWithoutFromNode_SaysSo()
        Dim app As IApplication = Nothing
        Dim dir As String = NewDocument(app)
        Dim lines As IFeatureClass = Nothing
        Dim seen As IList(Of Host.DialogWatcher.Dialog)
        Using w As New Host.DialogWatcher()
            AddHandler w.DialogSeen, Sub(d) Fill("frmInputs", "CBOAPINPUT1", "DrainageLine")
            Dim tool As ITool = MainPathLines(app, dir, lines)
            tool.OnMouseDown(1, 0, 300, 450)
            tool.OnMouseUp(1, 0, 300, 450)
            tool.Deactivate()
            seen = w.Seen
        End Using
        Dim c As IFeatureCursor = lines.Search(Nothing, False)
        c.NextFeature()
        Dim oid101 As Integer = c.NextFeature().OID
        Assert.True(seen.Any(Function(d) d.Text = "FROMNODE is not populated in the DrainageLine feature class for the feature with OID= " & oid101 & "."),
                    String.Join(" / ", seen.Select(Function(d) d.ToString())))
    End Sub

    ' Trace By NextDownID Attribute, downstream from line 102 whose NextDownID is empty: the trace stops there and the
    ' user is shown the report naming that line's ObjectID.
    <Fact>
    Public Sub TraceByNextDownID_FromALineWithoutNextDownID_ShowsTheReport()
        Dim app As IApplication = Nothing
        Dim dir As String = NewDocument(app)
        Dim ws As IFeatureWorkspace = CType(New ShapefileWorkspaceFactoryClass().OpenFromFile(dir, 0), IFeatureWorkspace)
        Dim lines = Shapefile(ws, "DrainageLine", esriGeometryType.esriGeometryPolyline, "HydroID:I NextDownID:I",
                              {New Object() {New Double() {10, 50, 30, 30}, 101, 103}, New Object() {New Double() {50, 50, 30, 30}, 102, Nothing},
                               New Object() {New Double() {30, 30, 30, 10}, 103, -1}})
        Host.LayerLoader.Add(app, IO.Path.Combine(dir, "DrainageLine.shp"))
        Dim env As New Envelope
        env.PutCoords(0, 0, 80, 60)
        CType(Host.Session.Document.FocusMap, IActiveView).ScreenDisplay.DisplayTransformation.VisibleBounds = env
        Dim c As IFeatureCursor = lines.Search(Nothing, False)
        c.NextFeature()
        Dim oid102 As Integer = c.NextFeature().OID
        Dim seen As IList(Of Host.DialogWatcher.Dialog)
        Using w As New Host.DialogWatcher()
            AddHandler w.DialogSeen, Sub(d) Fill("FormTraceByNextDownIDAttribute", "cboNextDownFC", "DrainageLine", "optDownstream", "True")
            Dim item = Host.Session.Commands.FindItem("ESRI.PRIREFEN.ArcHydroTools.ToolTraceByNextDownIDAttribute")
            item.Click()
            Dim tool As ITool = CType(item.Command, ITool)
            tool.OnMouseDown(1, 0, 400, 200)
            tool.OnMouseUp(1, 0, 400, 200)
            tool.Deactivate()
            seen = w.Seen
        End Using
        Assert.True(seen.Any(Function(d) d.Text = "The following ObjectIDs represent features whose HydroID/NextDownID values were <Null>" & vbCrLf & oid102 & " "),
                    String.Join(" / ", seen.Select(Function(d) d.ToString())))
    End Sub

End Class
