Imports System.Windows.Forms
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

' Similar Gage Selection (its range form) and Remove User Selected Watershed (its second layer form), clicked as the
' start does, with the layers the configuration's NSSParams names.
Public Class NssGageSelectionAndRemoveWatershedTests

    ' A saved document in a new folder whose map holds the layers made by make(ws).
    Private Shared Function Start(ByVal make As Action(Of IFeatureWorkspace), ByVal ParamArray names As String()) As String
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "nssgage_" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(dir)
        Dim app = Host.Session.Start()
        Host.Session.OpenDocument(IO.Path.Combine(dir, "nss.mxd"))
        Dim ws As IFeatureWorkspace = CType(New ShapefileWorkspaceFactoryClass().OpenFromFile(dir, 0), IFeatureWorkspace)
        make(ws)
        For Each n As String In names
            Host.LayerLoader.Add(app, IO.Path.Combine(dir, n & ".shp"))
        Next
        Return dir
    End Function

    ' The OIDs selected in a layer of the map.
    Private Shared Function Selected(ByVal name As String) As List(Of Integer)
        Dim ids As New List(Of Integer)
        Dim e As IEnumIDs = CType(MapLayer(name), IFeatureSelection).SelectionSet.IDs
        Dim id As Integer = e.Next()
        While id <> -1
            ids.Add(id)
            id = e.Next()
        End While
        ids.Sort()
        Return ids
    End Function

    ' Clicks the command; the layer forms take the map layer of their inputs' names, other forms go to onForm (the
    ' watcher closes what is left open, as a user's close).
    Private Shared Function Click(ByVal id As String, ByVal onForm As Action(Of Form)) As IList(Of Host.DialogWatcher.Dialog)
        Using w As New Host.DialogWatcher
            AddHandler w.DialogSeen, Sub(d)
                                         Dim form As Form = Application.OpenForms.Cast(Of Form)().Last(Function(f) f.Visible AndAlso f.Modal)
                                         If TypeOf form Is ESRI.PRIREFEN.ApFramework.frmInputs Then
                                             For Each c As ComboBox In CType(form, ESRI.PRIREFEN.ApFramework.frmInputs).CboInputs
                                                 If c.Tag IsNot Nothing AndAlso c.Items.Contains(c.Tag.Name) Then c.SelectedItem = c.Tag.Name
                                             Next
                                         End If
                                         onForm(form)
                                     End Sub
            Host.Session.Commands.FindItem("ESRI.PRIREFEN.ArcHydroTools." & id).Click()
            Return w.Seen
        End Using
    End Function

    ' Watershed W1 (region 1, drainage area 10) selected; gages G1 (region 1, area 12) and G2 (region 1, area 50).
    Private Shared Sub GageData()
        Start(Sub(ws)
                  Shapefile(ws, "Watershed", esriGeometryType.esriGeometryPolygon, "HYDROID:I HYD_AREA:I DRNAREA:D", {New Object() {Square(0, 0), 401, 1, 10.0}})
                  Shapefile(ws, "STREAMGAGES", esriGeometryType.esriGeometryPoint, "NAME:S REGION:I DRNAREA:D",
                            {New Object() {New Double() {2, 2}, "G1", 1, 12.0}, New Object() {New Double() {5, 5}, "G2", 1, 50.0}})
              End Sub, "Watershed", "STREAMGAGES")
        CType(MapLayer("Watershed"), IFeatureSelection).SelectFeatures(Nothing, esriSelectionResultEnum.esriSelectionResultNew, False)
    End Sub

    ' Accepts the layer form with OK; the range form gets the range in its DRNAREA row and OK.
    Private Shared Sub AcceptWithRange(ByVal f As Form, ByVal range As String)
        If f.GetType().Name = "FormNSSSetFields" Then
            CType(f.Controls.Find("dgvFields", True)(0), DataGridView)(2, 0).Value = range
        End If
        If f.GetType().Name = "FormNSSSetFields" OrElse TypeOf f Is ESRI.PRIREFEN.ApFramework.frmInputs Then
            CType(f.Controls.Find("cmdOK", True)(0), Button).PerformClick()
        End If
    End Sub

    ' Where the decimal separator is a comma the range of 50 % around area 10 still reads 5 to 15: G1 is selected,
    ' G2 is not.
    <Fact>
    Public Sub GageSelection_WithACommaDecimalSeparator_SelectsTheGagesWithinTheRange()
        GageData()
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Dim seen = Click("CmdNSSGageSelection", Sub(f) AcceptWithRange(f, "50"))
            Assert.Contains(seen, Function(d) d.Text.Contains("1 stream gage(s) selected"))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
        Assert.Equal({0}, Selected("STREAMGAGES"))
    End Sub

    ' Closing the range form with its close box is a cancel: no gage is selected and no selection is reported.
    <Fact>
    Public Sub GageSelection_RangeFormClosed_SelectsNoGage()
        GageData()
        Dim seen = Click("CmdNSSGageSelection", Sub(f) If TypeOf f Is ESRI.PRIREFEN.ApFramework.frmInputs Then CType(f.Controls.Find("cmdOK", True)(0), Button).PerformClick())
        Assert.Contains(seen, Function(d) d.Title = "Enter Range Values (Percent)")
        Assert.DoesNotContain(seen, Function(d) d.Text.Contains("stream gage(s) selected"))
        Assert.Empty(Selected("STREAMGAGES"))
    End Sub

    ' Cancelling the second layer form (the related layers) ends the command quietly: no error, nothing deleted.
    <Fact>
    Public Sub RemoveWatershed_SecondFormCancelled_EndsWithoutErrorAndDeletesNothing()
        Dim dir As String = Start(Sub(ws)
                                      Shapefile(ws, "Watershed", esriGeometryType.esriGeometryPolygon, "HYDROID:I", {New Object() {Square(0, 0), 1}, New Object() {Square(20, 0), 2}})
                                      Shapefile(ws, "WatershedPoint", esriGeometryType.esriGeometryPoint, "DRAINID:I", {New Object() {New Double() {5, 5}, 1}})
                                  End Sub, "Watershed", "WatershedPoint")
        Dim wsh As IFeatureClass = MapLayer("Watershed").FeatureClass
        CType(MapLayer("Watershed"), IFeatureSelection).Add(wsh.GetFeature(0))
        Dim n As Integer = 0
        Dim seen = Click("CmdNSSRemoveWatershed", Sub(f)
                                                      If Not TypeOf f Is ESRI.PRIREFEN.ApFramework.frmInputs Then Return
                                                      n += 1
                                                      If n = 1 Then CType(f.Controls.Find("cmdOK", True)(0), Button).PerformClick()
                                                  End Sub)
        Assert.Equal(2, n)
        Assert.DoesNotContain(seen, Function(d) d.IsMessageBox)
        Assert.Equal(2, wsh.FeatureCount(Nothing))
    End Sub

End Class
