Imports System.Windows.Forms
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.TimeSeriesMgr

' The jobs that read the framework's layer form by its result's key 0 (Transfer Value, Scale Design SCurve) and the
' Time Series menu's Accumulate SCurve, each from the start with the shipped configuration: the target table is
' TSTARGET of the document's geodatabase (ts.gdb beside ts.mxd).
Partial Public Class TimeSeriesMgrTests

    Private Shared Function StartSession(dir As String) As IApplication
        Host.Session.Start()
        Host.Session.OpenDocument(IO.Path.Combine(dir, "ts.mxd"))
        Return Host.Session.Application
    End Function

    ' Polygon shapefiles: fields as TestData.Layer takes them, the shape first in each row; added to the map.
    Private Shared Sub AddPolygons(app As IApplication, dir As String, name As String, fields As String(), ParamArray rows As Object()())
        Dim ws As IFeatureWorkspace = CType(New ShapefileWorkspaceFactoryClass().OpenFromFile(dir, 0), IFeatureWorkspace)
        TestData.Layer(ws, name, esriGeometryType.esriGeometryPolygon, fields, rows)
        CType(app.Document, IMxDocument).FocusMap.AddLayer(New FeatureLayerClass With {.Name = name, .FeatureClass = ws.OpenFeatureClass(name)})
    End Sub

    Private Shared ReadOnly TSFields As Object() = {"FEATUREID", esriFieldType.esriFieldTypeInteger, "VARID", esriFieldType.esriFieldTypeInteger,
                                                   "TSTIME", esriFieldType.esriFieldTypeDate, "TSVALUE", esriFieldType.esriFieldTypeDouble}

    ' Clicks the item as the host does. As a user: each input of the layer form is the map layer or table of its own
    ' name; on the job's own forms the controls named in answers get those texts (a list's item), then OK. A message
    ' box gets its default button, but No to opening a log file.
    Private Shared Function ClickItem(id As String, ParamArray answers As String()) As IList(Of Host.DialogWatcher.Dialog)
        Using w As New Host.DialogWatcher
            AddHandler w.DialogSeen,
                Sub(d)
                    Dim form As Form = Application.OpenForms.Cast(Of Form)().Last(Function(f) f.Visible AndAlso f.Modal)
                    If d.IsMessageBox Then
                        If d.Text.Contains("open the logfile") Then FindControls(form).OfType(Of Button)().First(Function(b) b.Text.Replace("&", "") = "No").PerformClick()
                        Return
                    End If
                    If TypeOf form Is ESRI.PRIREFEN.ApFramework.frmInputs Then
                        For Each c As ComboBox In CType(form, ESRI.PRIREFEN.ApFramework.frmInputs).CboInputs
                            If c.Tag IsNot Nothing AndAlso c.Items.Contains(c.Tag.Name) Then c.SelectedItem = c.Tag.Name
                        Next
                    Else
                        For i As Integer = 0 To answers.Length - 1 Step 2
                            Dim c As Control = FindControls(form).First(Function(x) x.Name = answers(i))
                            If TypeOf c Is ComboBox Then CType(c, ComboBox).SelectedItem = answers(i + 1) Else c.Text = answers(i + 1)
                        Next
                    End If
                    FindControls(form).OfType(Of Button)().First(Function(b) b.Name = "cmdOK" OrElse b.Name = "cmdTSTypeID").PerformClick()
                End Sub
            Host.Session.Commands.FindItem(id).Click()
            Return w.Seen
        End Using
    End Function

    ' The rows of TSTARGET in the document's geodatabase: "FEATUREID VARID day value", in table order.
    Private Shared Function TargetRows(dir As String) As List(Of String)
        Dim ws As IFeatureWorkspace = CType(New ShapefileWorkspaceFactoryClass().OpenFromFile(IO.Path.Combine(dir, "ts.gdb"), 0), IFeatureWorkspace)
        Dim t As ITable = ws.OpenTable("TSTARGET")
        Dim rows As New List(Of String)
        Dim cur As ICursor = t.Search(Nothing, False)
        Dim r As IRow = cur.NextRow()
        While r IsNot Nothing
            rows.Add(String.Format("{0} {1} {2:MM/dd} {3}", r.Value(t.FindField("FEATUREID")), r.Value(t.FindField("VARID")), r.Value(t.FindField("TSTIME")), r.Value(t.FindField("TSVALUE"))))
            r = cur.NextRow()
        End While
        Return rows
    End Function

    ' Two pieces of area 9 (a quarter of it each, from areas 7 and 8): each time step's value is the mean of the
    ' pieces' values weighted by their shares (day 1: 10 and 20 -> 15; day 2: only area 7's 30).
    <Fact>
    Public Sub TSValueTrans_FillsTheTargetTableWithTheWeightedValuesOfEachTimeStep()
        Dim dir As String = NewFolder()
        Dim app As IApplication = StartSession(dir)
        AddPolygons(app, dir, "TSTO", {"HYDROID"}, {TestData.Square(0, 0, 20), 9})
        AddPolygons(app, dir, "TSINT", {"KEYFROM", "KEYTO", "PCTFROM", "PCTTO"}, {TestData.Square(0, 0, 10), 7, 9, 1, 0.25}, {TestData.Square(10, 0, 10), 8, 9, 1, 0.25})
        AddTable(app, dir, "TSTABLE", TSFields, New Object() {7, 2, #1/1/2020#, 10.0}, New Object() {8, 2, #1/1/2020#, 20.0}, New Object() {7, 2, #1/2/2020#, 30.0})
        AddTable(app, dir, "VariableDefinition", {"HYDROID", esriFieldType.esriFieldTypeInteger, "VARNAME", esriFieldType.esriFieldTypeString}, New Object() {2, "Rain"})

        Dim seen = ClickItem("ESRI.PRIREFEN.TimeSeriesMgr.CmdTSValueTrans")

        Assert.Contains(seen, Function(d) d.Text.StartsWith("Transfer Value operation successfully completed."))
        Assert.Equal({"9 2 01/01 15", "9 2 01/02 30"}, TargetRows(dir))
    End Sub

    ' Area 5 lies in region 1, which has its own curve; area 6's region 9 has none, so it takes the default curve
    ' (FEATUREID 0). Each is scaled by the area's design value into type 4; the target's other row stays.
    <Fact>
    Public Sub SCurve_OpensItsFormAndWritesTheScaledCurveOfEachArea()
        Dim dir As String = NewFolder()
        Dim app As IApplication = StartSession(dir)
        AddPolygons(app, dir, "HydroResponseUnit", {"HYDROID", "DESIGNRAIN", "REGION"}, {TestData.Square(0, 0, 10), 5, 2.0, 1}, {TestData.Square(10, 0, 10), 6, 3.0, 9})
        AddTable(app, dir, "TSTABLE", TSFields, New Object() {1, 2, #1/1/2020#, 0.25}, New Object() {1, 2, #1/2/2020#, 0.5},
                 New Object() {0, 2, #1/1/2020#, 0.1}, New Object() {0, 2, #1/2/2020#, 1.0}, New Object() {1, 3, #1/1/2020#, 7.0})
        AddTable(app, dir, "VariableDefinition", {"HYDROID", esriFieldType.esriFieldTypeInteger, "VARNAME", esriFieldType.esriFieldTypeString},
                 New Object() {2, "Design rain"}, New Object() {3, "Stage"}, New Object() {4, "Scaled rain"})
        IO.Directory.CreateDirectory(IO.Path.Combine(dir, "ts.gdb"))
        Dim target As ITable = AddTable(app, IO.Path.Combine(dir, "ts.gdb"), "TSTARGET", TSFields, New Object() {99, 4, #12/31/2019#, 1.0})
        CType(CType(app.Document, IMxDocument).FocusMap, ITableCollection).RemoveTable(target)

        Dim seen = ClickItem("ESRI.PRIREFEN.TimeSeriesMgr.CmdSCurve", "cboTSTypeS", "2 [Design rain]", "cboTSTypeT", "4 [Scaled rain]",
                             "cboDesignFields", "DESIGNRAIN", "cboRegionID", "REGION")

        Assert.Contains(seen, Function(d) d.Title = "Scale Design Curve")
        Assert.StartsWith("Scale Design SCurve operation successfully completed.", seen.Last().Text)
        Assert.Equal({"99 4 12/31 1", "5 4 01/01 0.5", "5 4 01/02 1", "6 4 01/01 0.3", "6 4 01/02 3"}, TargetRows(dir))
    End Sub

    ' The menu's Accumulate SCurve item: the incremental rain (type 2) of each subwatershed between the dates is
    ' summed step by step into type 5, at that subwatershed's own days (12's series starts a day later); the day after
    ' the range and the other type are left out.
    <Fact>
    Public Sub AccumulateSCurveMenuItem_WritesTheRunningSumsOfEachSubwatershed()
        Dim dir As String = NewFolder()
        Dim app As IApplication = StartSession(dir)
        AddPolygons(app, dir, "Subwatershed", {"HYDROID"}, {TestData.Square(0, 0, 10), 11}, {TestData.Square(10, 0, 10), 12})
        AddTable(app, dir, "TSTABLE", TSFields.Concat({"TSTIME_DBL", esriFieldType.esriFieldTypeDouble}).ToArray(),
                 New Object() {11, 2, #1/1/2020#, 0.5, 43831.0}, New Object() {11, 2, #1/2/2020#, 0.7, 43832.0}, New Object() {11, 2, #1/9/2020#, 5.0, 43839.0},
                 New Object() {12, 2, #1/2/2020#, 0.4, 43832.0}, New Object() {12, 6, #1/1/2020#, 3.0, 43831.0})
        AddTable(app, dir, "VariableDefinition", {"HYDROID", esriFieldType.esriFieldTypeInteger, "VARNAME", esriFieldType.esriFieldTypeString, "TIMESTEP", esriFieldType.esriFieldTypeInteger,
                 "TIMEUNITS", esriFieldType.esriFieldTypeString, "DATATYPE", esriFieldType.esriFieldTypeInteger},
                 New Object() {2, "Rain", 1, "Day", 3}, New Object() {5, "Accumulated rain", 1, "Day", 2}, New Object() {6, "Stage", 1, "Day", 1})
        Dim item As String = TestData.Items(New MenuTS).Single(Function(id) id.EndsWith(".CmdSCurveAcc"))

        Dim seen = ClickItem(item, "cboTSTypeS", "2 [Rain]", "cboTSTypeT", "5 [Accumulated rain]", "txtStartDate", "01/01/2020", "txtEndDate", "01/02/2020")

        Assert.Contains(seen, Function(d) d.Title = "Accumulate SCurve" AndAlso d.Text.Contains("Source TS Type:"))
        Assert.Equal("Accumulate SCurve: Accumulate SCurve completed successfully!", seen.Last().ToString())
        Assert.Equal({"11 5 01/01 0.5", "11 5 01/02 1.2", "12 5 01/02 0.4"}, TargetRows(dir))
    End Sub

End Class
