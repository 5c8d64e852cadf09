Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ImpactAnalysis

' The jobs of the shipped Impact Analysis section (ApFunctionConfig 'ImpactAnalysis', dataset ImpactAnalysis) made
' active for the test, on layers named as that section names them.
Partial Public Class ImpactAnalysisTests
    Private Const Datasets As String = "FrameworkConfig/ArcHydroTools/ProgParams/ApFunctionConfigs/ApFunctionConfig[@Name='ImpactAnalysis']/ApFunctionDatasets"

    ' The loaded configuration's node of that path under the Impact Analysis datasets.
    Private Shared Function Cfg(path As String) As Xml.XmlNode
        Dim uid As New UID With {.Value = "ESRI.PRIREFEN.ApFramework.ApProgWorkMgr"}
        Dim full As String = Datasets & path
        Return CType(App.FindExtensionByCLSID(uid), ApProgworkMgr).XMLMgr.GetNodeByName(full, Nothing)
    End Function

    ' Runs the job with the shipped dataset active and these layers (TestData.Layer's arguments: geometry, fields,
    ' rows) in the map, in a folder of their own; then the test section is active again and the layers are gone.
    Private Shared Function OnShipped(job As Func(Of String, List(Of Host.DialogWatcher.Dialog)), ParamArray layers As Object()()) As List(Of Host.DialogWatcher.Dialog)
        Dim dir As String = IO.Path.Combine(Folder, Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(dir)
        Dim ws As IFeatureWorkspace = CType(New ShapefileWorkspaceFactoryClass().OpenFromFile(dir, 0), IFeatureWorkspace)
        Dim map As IMap = CType(App.Document, IMxDocument).FocusMap
        Dim added As New List(Of ILayer)
        For Each l As Object() In layers
            TestData.Layer(ws, CStr(l(0)), CType(l(1), esriGeometryType), CType(l(2), String()), CType(l(3), Object()()))
            ' in geographic NAD 83, as a user's data would be (the class is read again with its .prj)
            IO.File.WriteAllText(IO.Path.Combine(dir, CStr(l(0)) & ".prj"), Nad83)
            IO.File.SetLastWriteTimeUtc(IO.Path.Combine(dir, CStr(l(0)) & ".shp"), Date.UtcNow.AddMinutes(-1))
            Dim fl As IFeatureLayer = New FeatureLayerClass With {.FeatureClass = ws.OpenFeatureClass(CStr(l(0))), .Name = CStr(l(0))}
            map.AddLayer(fl) : added.Add(fl)
            CType(fl, IFeatureSelection).SelectFeatures(Nothing, esriSelectionResultEnum.esriSelectionResultNew, False)
        Next
        Cfg("").Attributes("ActiveNode").Value = "ImpactAnalysis"
        Try
            Return job(dir)
        Finally
            Cfg("").Attributes("ActiveNode").Value = "Test"
            Cfg("/ApFunctionDataset[@TagName='ImpactAnalysis']/ApFunction[@TagName='GlobalPointDelineation']/DataPath").InnerText = ""
            For Each l As ILayer In added : map.DeleteLayer(l) : Next
        End Try
    End Function

    ' Answers the layer form with these layers (by the order of its lists) and OK.
    Private Shared Function Pick(ParamArray layers As String()) As Action(Of Form)
        Return Sub(f)
                   For i As Integer = 0 To layers.Length - 1
                       Dim c As Control() = f.Controls.Find("CBOAPINPUT" & (i + 1), True)
                       If c.Length > 0 Then CType(c(0), ComboBox).SelectedIndex = CType(c(0), ComboBox).FindStringExact(layers(i))
                   Next
                   PressOK(f)
               End Sub
    End Function

    Private Const Nad83 As String = "GEOGCS[""GCS_North_American_1983"",DATUM[""D_North_American_1983"",SPHEROID[""GRS_1980"",6378137.0,298.257222101]],PRIMEM[""Greenwich"",0.0],UNIT[""Degree"",0.0174532925199433]]"
    Private Shared ReadOnly ImpactPoint As Object() = {"ImpactPoint", esriGeometryType.esriGeometryPoint, New String() {"NAME$", "HYDROID"}, New Object()() {New Object() {New PointClass With {.X = 1.5, .Y = 0.5}, "Spill", 31}}}
    Private Shared ReadOnly CUPolygon As Object() = {"CUPolygon", esriGeometryType.esriGeometryPolygon, New String() {"NAME$"}, New Object()() {New Object() {TestData.Square(0, 0, 8), "CU1"}}}

    ' Generate Report on the selected impact point: the shipped report has no template and no location, so the
    ' Word replacement writes a blank document with each bookmark as "AliasName: value" into Reports beside the map.
    <Fact>
    Public Sub Shipped_GenerateReport_WritesTheImpactPointsReportBesideTheMap()
        Dim seen = OnShipped(Function(d) Click(New GenerateReport, Pick("ImpactPoint")), ImpactPoint)
        Assert.Equal("Generate Impact Report", seen(0).Title)
        Assert.Equal("Generate Impact Report: Generate Report successfully completed!", seen.Last().ToString())
        Dim report As String = IO.File.ReadAllText(Assert.Single(IO.Directory.GetFiles(IO.Path.Combine(Folder, "Reports"), "ImpactAnalysisReport_*.doc")))
        Assert.Contains("Name: Spill", report)
        Assert.Contains("HydroID: 31", report)
    End Sub

    ' Characterize Impact Point: the shipped POINTLAT and POINTLON, by 008's operators, added to the point layer.
    <Fact>
    Public Sub Shipped_ComputePointParameter_WritesTheLatitudeAndLongitude()
        Dim values As Double() = Nothing
        Dim seen = OnShipped(Function(d)
                                 Dim r = Click(New ComputePointParameter, Pick("ImpactPoint"))
                                 Dim fc = CType(New ShapefileWorkspaceFactoryClass().OpenFromFile(d, 0), IFeatureWorkspace).OpenFeatureClass("ImpactPoint")
                                 values = {CDbl(fc.GetFeature(0).Value(fc.FindField("POINTLAT"))), CDbl(fc.GetFeature(0).Value(fc.FindField("POINTLON")))}
                                 Return r
                             End Function, ImpactPoint, CUPolygon)
        Assert.Equal("Characterize Impact Point: Characterize Impact Point successfully completed!", seen.Last().ToString())
        Assert.Equal({0.5, 1.5}, values)
    End Sub

    ' Characterize Impact Watershed, once the user has set the data path: the shipped AREA, PERIMETER, CENTROIDX
    ' and CENTROIDY of the selected watershed, each by its operator.
    <Fact>
    Public Sub Shipped_ComputeWshdParameter_WritesTheWatershedsParameters()
        Dim values As Double() = Nothing
        Dim seen = OnShipped(Function(d)
                                 Cfg("/ApFunctionDataset[@TagName='ImpactAnalysis']/ApFunction[@TagName='GlobalPointDelineation']/DataPath").InnerText = d & "/"
                                 Dim r = Click(New ComputeWshdParameter, Pick("ImpactWatershed", "CUPolygon"))
                                 Dim fc = CType(New ShapefileWorkspaceFactoryClass().OpenFromFile(d, 0), IFeatureWorkspace).OpenFeatureClass("ImpactWatershed")
                                 values = {"AREA", "PERIMETER", "CENTROIDX", "CENTROIDY"}.Select(Function(n) CDbl(fc.GetFeature(0).Value(fc.FindField(n)))).ToArray()
                                 Return r
                             End Function,
            New Object() {"ImpactWatershed", esriGeometryType.esriGeometryPolygon, New String() {"HYDROID", "NAME$"}, New Object()() {New Object() {TestData.Square(0, 0, 2), 1, "W1"}}}, CUPolygon)
        Assert.Equal("Characterize Impact Watershed: Characterize Impact Watershed successfully completed!", seen.Last().ToString())
        Assert.Equal({4.0, 8.0, 1.0, 1.0}, values)
    End Sub

    ' Data Management offers the shipped control layers (a trace layer shows the description it was first seen
    ' under in the session: another command's may stand for it).
    <Fact>
    Public Sub Shipped_DataManagement_ShowsItsControlLayers()
        Dim seen = Assert.Single(OnShipped(Function(d) Click(New DataManagement)))
        Assert.Equal("Data Management", seen.Title)
        Assert.StartsWith("Impact Point | Impact Watershed | ", seen.Text)
        Assert.Equal(4, seen.Text.Split("|"c).Length)
    End Sub

    ' Generate Impact Trace takes its layers, then asks for the data folder the shipped section leaves empty.
    <Fact>
    Public Sub Shipped_GenerateImpactTrace_AsksForTheDataFolder()
        Dim seen = OnShipped(Function(d) Click(New GenerateImpactTrace, Pick("ImpactPoint", "NetworkPoly", "CUPolygon")), ImpactPoint, CUPolygon,
            New Object() {"NetworkPoly", esriGeometryType.esriGeometryPolygon, New String() {"NAME$"}, New Object()() {New Object() {TestData.Square(0, 0, 8), "N1"}}})
        Assert.Equal({"Generate Impact Trace", "Browse For Folder: Select the data path to the preprocessed cataloging units"},
                     {seen(0).Title, seen(1).ToString()})
    End Sub
End Class
