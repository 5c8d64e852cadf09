' Runs each of two time-series commands from a freshly started session against a document in a new
' temporary folder, with shapefile layers and dBASE tables built there. AddLayer places polygon
' classes in the focus map as layers and the others as standalone tables, so the framework's input
' form can list each by name. A dialog watcher answers that form and presses OK. The test passes
' when no "Invalid path" dialog was seen and TSTARGET.dbf exists under ts.gdb.
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

' The commands that load the shared configuration (ArcHydroTools.xml, shipped beside the library) in a fresh session
' of the start: with it they make their target table TSTARGET in the saved document's work geodatabase.
Public Class TargetTableTests

    ''' <summary>
    ''' A geom without a value makes the class a table in the map's table collection; with one, it
    ''' becomes a feature layer named like the class.
    ''' </summary>
    Private Shared Sub AddLayer(ws As IFeatureWorkspace, name As String, geom As esriGeometryType?, fields As String(), ParamArray rows As Object()())
        TestData.Layer(ws, name, geom, fields, rows)
        If geom.HasValue Then
            Dim layer As IFeatureLayer = New FeatureLayerClass With {.Name = name}
            layer.FeatureClass = ws.OpenFeatureClass(name)
            Host.Session.Document.FocusMap.AddLayer(layer)
        Else
            CType(Host.Session.Document.FocusMap, ITableCollection).AddTable(ws.OpenTable(name))
        End If
    End Sub

    <Theory>
    <InlineData("CmdSCurve", "HydroResponseUnit")>
    <InlineData("CmdTSValueTrans", "TSTO")>
    Public Sub Command_MakesItsTargetTableInTheDocumentsGeodatabase(command As String, polygons As String)
        ' A new folder for each run, so a TSTARGET left by an earlier run cannot make the final
        ' file check pass.
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "cfg015_" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(dir)
        Host.Session.Start()
        Host.Session.OpenDocument(IO.Path.Combine(dir, "ts.mxd"))
        Dim ws As IFeatureWorkspace = CType(New ShapefileWorkspaceFactoryClass().OpenFromFile(dir, 0), IFeatureWorkspace)
        AddLayer(ws, polygons, esriGeometryType.esriGeometryPolygon, {"HYDROID"}, {Square(0, 0, 10), 5})
        AddLayer(ws, "TSINT", esriGeometryType.esriGeometryPolygon, {"KEYFROM", "KEYTO", "PCTFROM", "PCTTO"}, {Square(0, 0, 10), 7, 5, 1, 1})
        AddLayer(ws, "TSTABLE", Nothing, {"FEATUREID", "VARID", "TSVALUE"}, {7, 2, 10.0})
        AddLayer(ws, "VariableDefinition", Nothing, {"HYDROID", "VARNAME$"}, {2, "Design rain"})
        Using w As New Host.DialogWatcher
            ' Only the framework's input form is answered here; other dialogs are left to the
            ' watcher.
            AddHandler w.DialogSeen, Sub(d)
                                         Dim form As Form = Application.OpenForms.Cast(Of Form)().Last(Function(f) f.Visible AndAlso f.Modal)
                                         If TypeOf form Is ESRI.PRIREFEN.ApFramework.frmInputs Then
                                             For Each c As ComboBox In CType(form, ESRI.PRIREFEN.ApFramework.frmInputs).CboInputs
                                                 ' A combo keeps its current item when its tag is
                                                 ' empty or the tag's name is not among its items.
                                                 If c.Tag IsNot Nothing AndAlso c.Items.Contains(c.Tag.Name) Then c.SelectedItem = c.Tag.Name
                                             Next
                                             CType(form.Controls.Find("cmdOK", True)(0), Button).PerformClick()
                                         End If
                                     End Sub
            Host.Session.Commands.FindItem("ESRI.PRIREFEN.TimeSeriesMgr." & command).Click()
            Assert.DoesNotContain(w.Seen, Function(d) d.Text.Contains("Invalid path"))
        End Using
        Assert.True(IO.File.Exists(IO.Path.Combine(dir, "ts.gdb", "TSTARGET.dbf")))
    End Sub

End Class
