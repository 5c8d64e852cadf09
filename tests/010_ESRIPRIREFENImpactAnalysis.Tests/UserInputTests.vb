Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ImpactAnalysis

' The trace, export and report jobs on input a user gives them: a data or export folder whose name holds
' an ampersand, a layer form cancelled before a click in the map, a report layer with a join field and no joined
' layer.
Partial Public Class ImpactAnalysisTests

    ' The trace tool, its layer form cancelled, then a click in the map: nothing is traced and nothing escapes
    ' the mouse handler to the host.
    <Fact>
    Public Sub ImpactTrace_ClickAfterTheLayerFormIsCancelled_TracesNothing()
        Dim tool As New ImpactTrace
        Dim thrown As Exception = Nothing
        OnShipped(Function(d)
                      FillIn(d)
                      Try
                          Click(tool)
                          Using w As New Host.DialogWatcher()
                              thrown = Record.Exception(Sub() tool.OnMouseUp(1, 0, 10, 10))
                              Assert.Empty(w.Seen)
                          End Using
                          Return Nothing
                      Finally
                          Unfill()
                      End Try
                  End Function, CUPolygon)
        Assert.Null(thrown)
    End Sub

    ' The data folders set up in a folder named "R&D": Generate Impact Trace reads them as they were saved and goes
    ' on to the network units, without asking for the folders again.
    <Fact>
    Public Sub GenerateImpactTrace_UsesADataFolderWithAnAmpersand()
        Dim netPoly As Object() = {"NetworkPoly", esriGeometryType.esriGeometryPolygon, New String() {"NAME$"}, New Object()() {New Object() {TestData.Square(0, 0, 8), "CU1"}}}
        Dim seen = OnShipped(Function(d)
                                 FillIn(IO.Path.Combine(d, "R&D"))
                                 Try
                                     Return Click(New GenerateImpactTrace, Pick("ImpactPoint", "NetworkPoly", "CUPolygon"))
                                 Finally
                                     Unfill()
                                 End Try
                             End Function, ImpactPoint, CUPolygon, netPoly)
        Assert.DoesNotContain(seen, Function(x) x.Title = "Browse For Folder")
        Assert.Equal("Generate Impact Trace", seen(1).Title)
    End Sub

    ' The same folders for the Impact Trace tool: a click in the map is traced from them, without asking for them.
    <Fact>
    Public Sub ImpactTrace_UsesADataFolderWithAnAmpersand()
        Dim netPoly As Object() = {"NetworkPoly", esriGeometryType.esriGeometryPolygon, New String() {"NAME$"}, New Object()() {New Object() {TestData.Square(0, 0, 8), "CU1"}}}
        Dim tool As New ImpactTrace
        Dim seen = OnShipped(Function(d)
                                 FillIn(IO.Path.Combine(d, "R&D"))
                                 Try
                                     Click(tool, Pick("NetworkPoly", "CUPolygon"))
                                     Using w As New Host.DialogWatcher()
                                         tool.OnMouseDown(1, 0, 10, 10)
                                         Record.Exception(Sub() tool.OnMouseUp(1, 0, 10, 10))
                                         Return w.Seen.ToList()
                                     End Using
                                 Finally
                                     Unfill()
                                 End Try
                             End Function, CUPolygon, netPoly)
        Assert.NotEmpty(seen)
        Assert.DoesNotContain(seen, Function(x) x.Title = "Browse For Folder")
    End Sub

    ' Export Data into a folder named "R&D": the point and its watershed are written there, and the folder is kept
    ' in the configuration as typed.
    <Fact>
    Public Sub ExportData_WritesIntoAFolderWithAnAmpersand()
        Dim point As Object() = {"ImpactPoint", esriGeometryType.esriGeometryPoint, New String() {"NAME$", "HYDROID", "DRAINID"}, New Object()() {New Object() {New PointClass With {.X = 1.5, .Y = 0.5}, "Spill", 31, 1}}}
        Dim shed As Object() = {"ImpactWatershed", esriGeometryType.esriGeometryPolygon, New String() {"HYDROID", "NAME$"}, New Object()() {New Object() {TestData.Square(0, 0, 2), 1, "W1"}}}
        Dim out As String = Nothing
        Dim kept As String = Nothing
        Dim seen = OnShipped(Function(d)
                                 out = IO.Path.Combine(d, "R&D")
                                 IO.Directory.CreateDirectory(out)
                                 Dim r = Click(New ExportData,
                                     Sub(f)
                                         If TypeOf f Is frmExportData Then
                                             Ctl(Of TextBox)(f, "txtOutputPath").Text = out
                                             PressOK(f)
                                         Else
                                             Pick("ImpactPoint", "ImpactWatershed")(f)
                                         End If
                                     End Sub)
                                 kept = Cfg("/ApFunctionDataset[@TagName='ImpactAnalysis']/ApFunction[@TagName='ExportData']/ExportDir").InnerText
                                 Cfg("/ApFunctionDataset[@TagName='ImpactAnalysis']/ApFunction[@TagName='ExportData']/ExportDir").InnerText = ""
                                 Return r
                             End Function, point, shed)
        Assert.Equal("Export Analysis Data successfully completed!", seen.Last().Text)
        Assert.Equal(out, kept)
        Assert.Single(IO.Directory.GetFiles(out, "Spill_*_ImpactPoint.shp"))
        Assert.Single(IO.Directory.GetFiles(out, "Spill_*_ImpactWatershed.shp"))
    End Sub

    ' The report folder of the configuration cannot be made (a file has its name): the command says why and does not
    ' tell of a report made.
    <Fact>
    Public Sub GenerateReport_WhoseReportIsNotWritten_DoesNotSaySoWasMade()
        Dim location As Xml.XmlNode = Cfg("/ApFunctionDataset[@TagName='Test']/ApFunction[@TagName='GenerateReport']/ApReports/ApReport/ReportLocation")
        Dim was As String = location.InnerText
        Dim blocked As String = IO.Path.Combine(Folder, "blocked")
        IO.File.WriteAllText(blocked, "")
        location.InnerText = blocked
        SelectSites("NAME = 'Beta'")
        Try
            Dim seen = Click(New GenerateReport, AddressOf PressOK)
            Assert.Equal("Warning", seen.Last().Title)
            Assert.DoesNotContain(seen, Function(x) x.Text = "Generate Report successfully completed!")
        Finally
            location.InnerText = was
        End Try
    End Sub

    ' A report layer with a join field (FROMFIELD) and no joined layer configured: the report is made as
    ' without it, and the command comes back.
    <Fact>
    Public Sub GenerateReport_ReportLayerWithAJoinFieldAndNoJoinedLayer_IsMade()
        IO.File.WriteAllText(IO.Path.Combine(Folder, "impact.txt"), "[[TITLE]]" & vbLf & "Site: [[SITE]]" & vbLf)
        Dim fields As Xml.XmlNode = Cfg("/ApFunctionDataset[@TagName='Test']/ApFunction[@TagName='GenerateReport']/ApReports/ApReport/ApFields/ApField[@TagName='SITE']/ApLayers/ApLayer/ApFields")
        Dim join As Xml.XmlElement = fields.OwnerDocument.CreateElement("ApField")
        join.SetAttribute("TagName", "FROMFIELD") : join.SetAttribute("Name", "HYDROID")
        fields.AppendChild(join)
        SelectSites("NAME = 'Beta'")
        Dim reports As String = IO.Path.Combine(Folder, "out")
        IO.Directory.CreateDirectory(reports)
        Dim before As String() = IO.Directory.GetFiles(reports)
        Dim seen As List(Of Host.DialogWatcher.Dialog) = Nothing
        Dim job As New Threading.Thread(Sub() seen = Click(New GenerateReport, AddressOf PressOK)) With {.IsBackground = True}
        job.SetApartmentState(Threading.ApartmentState.STA)
        Try
            job.Start()
            Dim back As Boolean = job.Join(TimeSpan.FromSeconds(60))
            If Not back Then job.Abort() : job.Join(TimeSpan.FromSeconds(10))
            Assert.True(back, "Generate Report did not come back")
        Finally
            fields.RemoveChild(join)
            For Each f As String In IO.Directory.GetFiles(reports).Except(before) : IO.File.Delete(f) : Next
        End Try
        Assert.Equal("Generate Impact Report: Generate Report successfully completed!", seen.Last().ToString())
    End Sub
End Class
