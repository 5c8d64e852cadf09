Imports System.Windows.Forms
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.TimeSeriesMgr

' The jobs of 015 run as the host runs them: the application with the framework's extension, the command's OnCreate
' and OnClick; the dialogs a job opens are noted and answered as a user would (or closed).
Partial Public Class TimeSeriesMgrTests

    Private Shared Function NewFolder() As String
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "ts015_" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(dir)
        Return dir
    End Function

    Private Shared Function Square(x0 As Double, y0 As Double, size As Double) As IPolygon
        Dim pc As IPointCollection = New PolygonClass
        For Each xy As Double() In {New Double() {x0, y0}, New Double() {x0, y0 + size}, New Double() {x0 + size, y0 + size}, New Double() {x0 + size, y0}, New Double() {x0, y0}}
            pc.AddPoint(New PointClass With {.X = xy(0), .Y = xy(1)})
        Next
        Return CType(pc, IPolygon)
    End Function

    ' A polygon shapefile in dir with the given numeric fields and one square feature; added to the focus map.
    Private Shared Function AddPolygonLayer(app As IApplication, dir As String, name As String, shape As IPolygon, ParamArray values As Object()) As IFeatureClass
        Dim ws As IFeatureWorkspace = CType(New ShapefileWorkspaceFactoryClass().OpenFromFile(dir, 0), IFeatureWorkspace)
        Dim flds As IFieldsEdit = New FieldsClass
        Dim gd As IGeometryDefEdit = New GeometryDefClass
        gd.GeometryType_2 = esriGeometryType.esriGeometryPolygon
        Dim shp As IFieldEdit = New FieldClass
        shp.Name_2 = "Shape" : shp.Type_2 = esriFieldType.esriFieldTypeGeometry : shp.GeometryDef_2 = CType(gd, IGeometryDef)
        flds.AddField(shp)
        For i As Integer = 0 To values.Length - 1 Step 2
            Dim f As IFieldEdit = New FieldClass
            f.Name_2 = CStr(values(i))
            f.Type_2 = If(TypeOf values(i + 1) Is Integer, esriFieldType.esriFieldTypeInteger, esriFieldType.esriFieldTypeDouble)
            flds.AddField(f)
        Next
        Dim fc As IFeatureClass = ws.CreateFeatureClass(name, flds, Nothing, Nothing, esriFeatureType.esriFTSimple, "Shape", "")
        Dim feat As IFeature = fc.CreateFeature()
        feat.Shape = shape
        For i As Integer = 0 To values.Length - 1 Step 2
            feat.Value(fc.FindField(CStr(values(i)))) = values(i + 1)
        Next
        feat.Store()
        Dim layer As IFeatureLayer = New FeatureLayerClass
        layer.FeatureClass = fc
        layer.Name = name
        CType(app.Document, IMxDocument).FocusMap.AddLayer(layer)
        Return fc
    End Function

    ' As the host: the application with its document in dir, the framework's extension started and found by its ProgID.
    ' A dBASE table in dir with the given fields (name, type pairs) and rows, added to the focus map's tables.
    Private Shared Function AddTable(app As IApplication, dir As String, name As String, fields As Object(), ParamArray rows As Object()()) As ITable
        Dim ws As IFeatureWorkspace = CType(New ShapefileWorkspaceFactoryClass().OpenFromFile(dir, 0), IFeatureWorkspace)
        Dim flds As IFieldsEdit = New FieldsClass
        For i As Integer = 0 To fields.Length - 1 Step 2
            Dim fe As IFieldEdit = New FieldClass
            fe.Name_2 = CStr(fields(i)) : fe.Type_2 = CType(fields(i + 1), esriFieldType)
            flds.AddField(fe)
        Next
        Dim t As ITable = ws.CreateTable(name, flds, Nothing, Nothing, "")
        For Each r As Object() In rows
            Dim row As IRow = t.CreateRow()
            For i As Integer = 0 To r.Length - 1
                row.Value(t.FindField(CStr(fields(2 * i)))) = r(i)
            Next
            row.Store()
        Next
        CType(CType(app.Document, IMxDocument).FocusMap, ITableCollection).AddTable(t)
        Return t
    End Function

    Private Shared Function StartApp(dir As String) As IApplication
        AppRef.Reset()
        Dim app As New AppRef
        AppRef.SetDocumentPath(IO.Path.Combine(dir, "ts.mxd"))
        Dim mgr As New ApProgworkMgr
        Dim init As Object = app
        mgr.Startup(init)
        AppRef.AddExtension(mgr, "ESRI.PRIREFEN.ApFramework.ApProgWorkMgr")
        CType(mgr, ESRI.ArcGIS.esriSystem.IPersistVariant).Load(Nothing)
        ApConfigWork.pApProgMgr = mgr
        ApConfigWork.pApp = app
        Return app
    End Function

    ' One dialog a job opened: its title and text (a message box's text, else its labels' and boxes' texts).
    Public Class Seen
        Public Title As String
        Public Text As String
        Public IsMessageBox As Boolean
        Public Overrides Function ToString() As String
            Return Title & ": " & Text
        End Function
    End Class

    ' Clicks the command as the host does. Each modal dialog the job opens is noted; onDialog may answer a form (as
    ' a user would), a message box gets its default button, any other form is cancelled. The answer is posted to the
    ' form so that a dialog it opens in turn is answered too.
    Private Shared Function Click(cmd As ESRI.ArcGIS.SystemUI.ICommand, app As IApplication, Optional onDialog As Action(Of Form) = Nothing) As List(Of Seen)
        cmd.OnCreate(app)
        Dim seen As New List(Of Seen)
        Dim handled As New HashSet(Of Form)(Application.OpenForms.Cast(Of Form)())
        Using t As New Timer With {.Interval = 100}
            AddHandler t.Tick,
                Sub()
                    For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
                        If handled.Contains(f) OrElse Not f.Visible OrElse Not f.Modal Then Continue For
                        handled.Add(f)
                        Dim fld = f.GetType().GetField("msgbox_text", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
                        Dim d As New Seen With {.Title = f.Text, .IsMessageBox = fld IsNot Nothing}
                        d.Text = If(d.IsMessageBox, CStr(fld.GetValue(f)), String.Join(" | ", FindControls(f).Where(Function(c) c.Visible AndAlso (TypeOf c Is Label OrElse TypeOf c Is TextBoxBase) AndAlso c.Text.Trim() <> "").Select(Function(c) c.Text)))
                        seen.Add(d)
                        f.BeginInvoke(New Action(Sub() Answer(f, d, onDialog)))
                    Next
                End Sub
            t.Start()
            cmd.OnClick()
        End Using
        Return seen
    End Function

    Private Shared Sub Answer(f As Form, d As Seen, onDialog As Action(Of Form))
        If Not d.IsMessageBox AndAlso onDialog IsNot Nothing Then onDialog(f)
        If f.IsDisposed OrElse Not f.Visible Then Return
        If d.IsMessageBox Then
            CType(f.AcceptButton, Button).PerformClick()
        Else
            f.DialogResult = DialogResult.Cancel
            f.Close()
        End If
    End Sub

    ' As a user: each input of the framework's layer form is set to the map layer or table named like the input (or as
    ' named in pick, by the input's label), then OK.
    Private Shared Sub ChooseSameNamedLayers(f As Form, ParamArray pick As String())
        For Each cbo As ComboBox In FindControls(f).OfType(Of ComboBox)()
            Dim lbl As Control = FindControls(f).First(Function(c) c.Name = cbo.Name.Replace(ApForm.K_CboApInput, ApForm.K_LBLAPINPUT))
            Dim i As Integer = Array.IndexOf(pick, lbl.Text)
            Dim want As String = If(i >= 0, pick(i + 1), lbl.Text)
            cbo.SelectedIndex = cbo.Items.Cast(Of Object)().ToList().FindIndex(Function(o) o.ToString() = want)
        Next
        PressButton(f, "&OK")
    End Sub

    Private Shared Sub PressButton(f As Form, text As String)
        Dim b As Button = FindControls(f).OfType(Of Button)().First(Function(x) x.Text = text)
        b.PerformClick()
    End Sub

    Private Shared Iterator Function FindControls(c As Control) As IEnumerable(Of Control)
        For Each child As Control In c.Controls
            Yield child
            For Each cc As Control In FindControls(child)
                Yield cc
            Next
        Next
    End Function

    <Fact>
    Public Sub IDTransfer_WritesTheKeysAndShareOfEachIntersectionPiece()
        Dim dir As String = NewFolder()
        Dim app As IApplication = StartApp(dir)
        AddPolygonLayer(app, dir, "TSFROM", Square(0, 0, 10), "HYDROID", 7)
        AddPolygonLayer(app, dir, "TSTO", Square(0, 0, 20), "HYDROID", 9)
        Dim inter As IFeatureClass = AddPolygonLayer(app, dir, "TSINT", Square(0, 0, 10), "KEYFROM", 0.0, "KEYTO", 0.0, "PCTFROM", 0.0, "PCTTO", 0.0)

        ' The user picks the layers in the framework's layer form and HYDROID as both keys.
        Dim seen = Click(New CmdIDTransfer, app,
            Sub(f)
                If f.Text = "Transfer ID" Then ChooseSameNamedLayers(f) : Return
                For Each cbo As ComboBox In FindControls(f).OfType(Of ComboBox)()
                    cbo.SelectedItem = "HYDROID"
                Next
                PressButton(f, "OK")
            End Sub)

        Assert.True(seen.Any(Function(d) d.Text = "Transfer ID operation successfully completed for 1 features."), String.Join("; ", seen))
        Dim row As IFeature = inter.Search(Nothing, False).NextFeature()
        Assert.Equal(7.0, CDbl(row.Value(inter.FindField("KEYFROM"))))
        Assert.Equal(9.0, CDbl(row.Value(inter.FindField("KEYTO"))))
        Assert.Equal(1.0, CDbl(row.Value(inter.FindField("PCTFROM"))), 6)
        Assert.Equal(0.25, CDbl(row.Value(inter.FindField("PCTTO"))), 6)
    End Sub

    ' Each command asks the framework's layer form for its layers (in the order its job names them); cancelling the
    ' form ends the job without a message. (The framework's own target check reports to the log box first when a job
    ' has an output table; that message is left aside.)
    <Theory>
    <InlineData(GetType(CmdSCurve), "Scale Design SCurve: HydroResponseUnit | Time Series Table | VariableDefinition | Target Time Series Table")>
    <InlineData(GetType(CmdTSDisplay), "Display Time Series: Target Layer | Time Series Table | VariableDefinition")>
    <InlineData(GetType(CmdTSValueTrans), "Transfer Value: TSTO | TSINT | Time Series Table | Target Time Series Table")>
    Public Sub Command_AsksForItsLayers_AndStopsQuietlyWhenCancelled(command As Type, layerForm As String)
        Dim app As IApplication = StartApp(NewFolder())
        Dim seen = Click(CType(Activator.CreateInstance(command), ESRI.ArcGIS.SystemUI.ICommand), app)
        Assert.Equal(layerForm, seen.Select(Function(d) d.ToString()).Last(Function(x) Not x.StartsWith("ESRIPRIREFENApXMLCtrl")).Substring(0, layerForm.Length))
        Assert.DoesNotContain(seen, Function(d) d.IsMessageBox AndAlso Not d.Title.StartsWith("ESRIPRIREFENApXMLCtrl"))
    End Sub

    <Fact>
    Public Sub ApCommand_SaysItIsToBeImplemented_AndShowsTheSettingsOnYes()
        Dim app As IApplication = StartApp(NewFolder())
        Dim seen = Click(New ApCommand, app)
        Assert.Equal("ApCommand.Click() is to be implemented." & vbCrLf & "More info?", seen(0).Text)
        Assert.StartsWith("ApFramework.AppPath=", seen(1).Text)
        Assert.Contains("ConfigFileName=ArcHydroTools.xml", seen(1).Text)
    End Sub

    ' The commands check that the framework's extension runs before anything else.
    <Fact>
    Public Sub IDTransfer_WithoutTheFramework_SaysSo()
        AppRef.Reset()
        Dim seen = Click(New CmdIDTransfer, New AppRef)
        Assert.Equal("Transfer ID: ApFramework is not loaded.", seen.Single().ToString())
    End Sub
    <Fact>
    Public Sub SCurveExport_WritesARaiFileOfTheChosenTypeForEachArea()
        Dim dir As String = NewFolder()
        Dim app As IApplication = StartApp(dir)
        AddPolygonLayer(app, dir, "HydroResponseUnit", Square(0, 0, 10), "HYDROID", 5, "NAME", 0)
        AddTable(app, dir, "SCurves", {"FEATUREID", esriFieldType.esriFieldTypeInteger, "VARID", esriFieldType.esriFieldTypeInteger, "TSTIME", esriFieldType.esriFieldTypeDate, "TSVALUE", esriFieldType.esriFieldTypeDouble},
                 New Object() {5, 2, #1/1/2020 6:00:00 AM#, 0.5}, New Object() {5, 2, #1/1/2020#, 0.25}, New Object() {5, 3, #1/1/2020#, 9.0})
        AddTable(app, dir, "VariableDefinition", {"HYDROID", esriFieldType.esriFieldTypeInteger, "VARNAME", esriFieldType.esriFieldTypeString},
                 New Object() {2, "Design rain"}, New Object() {3, "Other"})
        Dim outDir As String = IO.Path.Combine(dir, "rai")
        IO.Directory.CreateDirectory(outDir)
        ' Under Mono the part's folder test (Dir of the folder with a trailing separator) finds only a folder with entries.
        IO.File.WriteAllText(IO.Path.Combine(outDir, "old.txt"), "")

        ' The user picks the layers, then type 2 and the output folder.
        Dim seen = Click(New CmdSCurveExport, app,
            Sub(f)
                If f.Text = "Export SCurve to RAI" AndAlso FindControls(f).OfType(Of ComboBox)().Any(Function(c) c.Name.StartsWith(ApForm.K_CboApInput)) Then
                    ChooseSameNamedLayers(f, "Source TS Table:", "SCurves")
                    Return
                End If
                Dim types As ComboBox = FindControls(f).OfType(Of ComboBox)().First(Function(c) c.Name = "cboTSTypeS")
                types.SelectedItem = "2 [Design rain]"
                FindControls(f).OfType(Of TextBox)().First(Function(c) c.Name = "txtOutput").Text = outDir
                PressButton(f, "OK")
            End Sub)

        Assert.StartsWith("Export SCurve to RAI successfully completed.", seen.Last().Text)
        Dim rai As String() = IO.File.ReadAllLines(IO.Path.Combine(outDir, "0.RAI"))
        ' The count and kind, the first time, then hours from it and values, in time order; type 3 is left out.
        Assert.Equal({"2 1", "2020 1 1 0 0", "0.000 0.250", "6.000 0.500"}, rai)
    End Sub
    ' The display layer and its time series table in two workspaces (folders): the code's own check refuses.
    <Fact>
    Public Sub TSDisplay_WithTheTableInAnotherDatabase_SaysItMustBeInTheLayersOne()
        Dim dir As String = NewFolder()
        Dim other As String = IO.Path.Combine(dir, "other")
        IO.Directory.CreateDirectory(other)
        Dim app As IApplication = StartApp(dir)
        AddPolygonLayer(app, dir, "Subbasins", Square(0, 0, 10), "HYDROID", 5, "DISPFIELD", 0.0)
        AddTable(app, other, "TIMESERIES", {"FEATUREID", esriFieldType.esriFieldTypeInteger, "VARID", esriFieldType.esriFieldTypeInteger, "TSTIME", esriFieldType.esriFieldTypeDate, "TSVALUE", esriFieldType.esriFieldTypeDouble},
                 New Object() {5, 2, #1/1/2020#, 0.25})
        AddTable(app, dir, "VariableDefinition", {"HYDROID", esriFieldType.esriFieldTypeInteger, "VARNAME", esriFieldType.esriFieldTypeString}, New Object() {2, "Rain"})

        Dim seen = Click(New CmdTSDisplay, app, Sub(f) ChooseSameNamedLayers(f, "Target Layer", "Subbasins", "TSTABLE", "TIMESERIES"))

        Assert.Equal("Display Time Series: TimeSeries table TIMESERIES must be located in the same database as the input display layer.", seen.Last().ToString())
    End Sub

End Class
