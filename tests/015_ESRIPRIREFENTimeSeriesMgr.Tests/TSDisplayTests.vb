Imports System.Windows.Forms
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.PRIREFEN.TimeSeriesMgr

' Display Time Series past its layer form.
Partial Public Class TimeSeriesMgrTests

    ' With the display layer and its time series table in one workspace, OK on the layer form opens the time steps
    ' window on the first step of the variable.
    <Fact>
    Public Sub TSDisplay_OpensTheTimeStepsOfTheVariable()
        Dim dir As String = NewFolder()
        Dim app As IApplication = StartApp(dir)
        AddPolygonLayer(app, dir, "Subbasins", Square(0, 0, 10), "HYDROID", 5, "DISPFIELD", 0.0)
        AddTable(app, dir, "TIMESERIES", {"FEATUREID", esriFieldType.esriFieldTypeInteger, "VARID", esriFieldType.esriFieldTypeInteger, "TSTIME", esriFieldType.esriFieldTypeDate, "TSVALUE", esriFieldType.esriFieldTypeDouble},
                 New Object() {5, 2, #1/1/2020#, 0.25}, New Object() {5, 2, #1/2/2020#, 0.5})
        AddTable(app, dir, "VariableDefinition", {"HYDROID", esriFieldType.esriFieldTypeInteger, "VARNAME", esriFieldType.esriFieldTypeString}, New Object() {2, "Rain"})

        Click(New CmdTSDisplay, app, Sub(f) ChooseSameNamedLayers(f, "Target Layer", "Subbasins", "TSTABLE", "TIMESERIES"))

        Dim steps As Form = Application.OpenForms.Cast(Of Form)().Single(Function(f) f.GetType().Name = "frmTimeSteps")
        Assert.Equal("1 of 2 time steps. Rain", steps.Text)
        steps.Close()
    End Sub

    ' Data in a file geodatabase: Update on the time steps window writes each feature's value at the chosen step into
    ' its display field.
    <Fact>
    Public Sub TSDisplay_UpdateWritesTheValueOfTheChosenStepIntoTheDisplayField()
        Dim dir As String = NewFolder()
        Dim app As IApplication = StartApp(dir)
        Dim gdb As String = IO.Path.Combine(dir, "ts.gdb")
        IO.Directory.CreateDirectory(gdb)
        Dim fc As IFeatureClass = AddPolygonLayer(app, gdb, "Subbasins", Square(0, 0, 10), "HYDROID", 5, "DISPFIELD", 0.0)
        AddTable(app, gdb, "TIMESERIES", {"FEATUREID", esriFieldType.esriFieldTypeInteger, "VARID", esriFieldType.esriFieldTypeInteger, "TSTIME", esriFieldType.esriFieldTypeDate, "TSVALUE", esriFieldType.esriFieldTypeDouble},
                 New Object() {5, 2, #1/1/2020#, 0.25}, New Object() {5, 2, #1/2/2020#, 0.5})
        AddTable(app, gdb, "VariableDefinition", {"HYDROID", esriFieldType.esriFieldTypeInteger, "VARNAME", esriFieldType.esriFieldTypeString}, New Object() {2, "Rain"})
        Click(New CmdTSDisplay, app, Sub(f) ChooseSameNamedLayers(f, "Target Layer", "Subbasins", "TSTABLE", "TIMESERIES"))

        Dim steps As Form = Application.OpenForms.Cast(Of Form)().Single(Function(f) f.GetType().Name = "frmTimeSteps")
        CType(FindControls(steps).Single(Function(c) c.Name = "cboTSDateTime"), ComboBox).SelectedIndex = 1
        Using New Host.DialogWatcher
            CType(FindControls(steps).Single(Function(c) c.Name = "cmdUpdate"), Button).PerformClick()
        End Using
        steps.Close()
        Assert.Equal(0.5, CDbl(fc.Search(Nothing, False).NextFeature().Value(fc.FindField("DISPFIELD"))))
    End Sub

End Class
