Imports System.Windows.Forms
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SystemUI

' The NSS commands that take their settings and workbooks from the shared configuration (ArcHydroTools.xml,
' NSSParams) and from the workbooks beside it: Basin Comparison and Flood Frequency.
Public Class NssConfigurationTests

    ' A saved document in a new folder with the watershed W7 (HYDROID 7, region 1, drainage area 16, flows C_Q<n> and
    ' Q<n> = 10 n) and two gages G1 and G2 (areas 4 and 8, flows 5 n and 8 n) in the map, all selected.
    Private Shared Function Start() As String
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "cfg005_" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(dir)
        Host.Session.Start()
        Host.Session.OpenDocument(IO.Path.Combine(dir, "nss.mxd"))
        Dim ws As IFeatureWorkspace = CType(New ShapefileWorkspaceFactoryClass().OpenFromFile(dir, 0), IFeatureWorkspace)
        Dim q As Integer() = {2, 5, 10, 25, 50, 100}
        Dim fields As String() = {"HYDROID", "NAME$", "REGION", "DRNAREA"}.Concat(q.Select(Function(n) "C_Q" & n)).Concat(q.Select(Function(n) "Q" & n)).ToArray()
        Layer(ws, "Watershed", esriGeometryType.esriGeometryPolygon, fields, New Object()() {New Object() {Square(0, 0, 4), 7, "W7", 1, 16}.Concat(q.Concat(q).Select(Function(n) CObj(10 * n))).ToArray()})
        Layer(ws, "STREAMGAGES", esriGeometryType.esriGeometryPoint, fields,
              New Object() {New PointClass With {.X = 1, .Y = 1}, 1, "G1", 1, 4}.Concat(q.Concat(q).Select(Function(n) CObj(5 * n))).ToArray(),
              New Object() {New PointClass With {.X = 3, .Y = 3}, 2, "G2", 1, 8}.Concat(q.Concat(q).Select(Function(n) CObj(8 * n))).ToArray())
        For Each name As String In {"Watershed", "STREAMGAGES"}
            Dim layer As IFeatureLayer = New FeatureLayerClass With {.Name = name}
            layer.FeatureClass = ws.OpenFeatureClass(name)
            Host.Session.Document.FocusMap.AddLayer(layer)
            CType(layer, IFeatureSelection).SelectFeatures(Nothing, esriSelectionResultEnum.esriSelectionResultNew, False)
        Next
        Return dir
    End Function

    ' Clicks the command with the layer form answered by OK, each input the map layer of its name.
    Private Shared Function Click(id As String) As IList(Of Host.DialogWatcher.Dialog)
        Using w As New Host.DialogWatcher
            AddHandler w.DialogSeen, Sub(d)
                                         Dim form As Form = Application.OpenForms.Cast(Of Form)().Last(Function(f) f.Visible AndAlso f.Modal)
                                         If TypeOf form Is ESRI.PRIREFEN.ApFramework.frmInputs Then
                                             For Each c As ComboBox In CType(form, ESRI.PRIREFEN.ApFramework.frmInputs).CboInputs
                                                 If c.Tag IsNot Nothing AndAlso c.Items.Contains(c.Tag.Name) Then c.SelectedItem = c.Tag.Name
                                             Next
                                             CType(form.Controls.Find("cmdOK", True)(0), Button).PerformClick()
                                         End If
                                     End Sub
            Host.Session.Commands.FindItem("ESRI.PRIREFEN.ArcHydroTools." & id).Click()
            Return w.Seen
        End Using
    End Function

    ' Basin Comparison writes BComp_7 beside the watershed: a row of the watershed (ratios 1) and one of each gage, its
    ' ratio RQ<n> = (16 / gage area) ^ exponent of the regression workbook and QCA<n> = the gage's flow x RQ<n>.
    <Fact>
    Public Sub BasinCompare_WritesTheComparisonTableOfTheWatershedAndTheSelectedGages()
        Dim dir As String = Start()
        Click("CmdNSSBasinCompare")
        Dim t As ITable = CType(New ShapefileWorkspaceFactoryClass().OpenFromFile(dir, 0), IFeatureWorkspace).OpenTable("BComp_7")
        Dim rows As New List(Of IRow)
        Dim c As ICursor = t.Search(Nothing, False)
        Dim r As IRow = c.NextRow()
        While r IsNot Nothing : rows.Add(r) : r = c.NextRow() : End While
        Assert.Equal({"W7", "G1", "G2"}, rows.Select(Function(x) CStr(x.Value(t.FindField("NAME")))))
        Assert.Equal(1.0, CDbl(rows(0).Value(t.FindField("RQ2"))))
        Assert.Equal(Math.Pow(4, 0.7), CDbl(rows(1).Value(t.FindField("RQ2"))), 6)
        Assert.Equal(10 * Math.Pow(4, 0.7), CDbl(rows(1).Value(t.FindField("QCA2"))), 6)
        Assert.Equal(Math.Pow(2, 0.65), CDbl(rows(2).Value(t.FindField("RQ100"))), 6)
    End Sub

    ' Flood Frequency fills the FFLOW sheet of a copy of FF.xls (the workbook beside the configuration) with the selected
    ' watershed's flows Q2 to Q100 (rows 5 to 10 of column 3), saved as XLSFiles\FF_<HydroID>_<time>.xls beside the document.
    <Fact>
    Public Sub FloodFrequency_SavesTheWorkbookWithTheWatershedsFlows()
        Dim dir As String = Start()
        Dim seen = Click("CmdNSSFloodFrequency")
        Assert.DoesNotContain(seen, Function(d) d.IsMessageBox)
        Dim saved As String = IO.Directory.GetFiles(IO.Path.Combine(dir, "XLSFiles"), "FF_7_*.xls").Single()
        Dim cells As String() = IO.File.ReadAllLines(saved)
        Assert.Contains("5" & vbTab & "3" & vbTab & "20.0000", cells)
        Assert.Contains("10" & vbTab & "3" & vbTab & "1000.00", cells)
    End Sub

End Class
