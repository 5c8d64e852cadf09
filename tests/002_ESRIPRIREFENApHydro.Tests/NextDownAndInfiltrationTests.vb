Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro

' Find Next Downstream Line on a stream that splits, run again as a user reruns it; the Green-Ampt excess rain of
' a subwatershed, from a dry soil, written to its rain file; and an area's outlet found down its NextDownID.
Public Class NextDownAndInfiltrationTests
    ' ApHydroTests starts the application and loads the configuration that the operations' utilities need.
    Private Shared ReadOnly Started As New ApHydroTests

    <Fact>
    Public Sub UpdateNextDownID_RunAgain_ReplacesTheFlowSplitRows()
        Dim dir As String = Nothing
        Dim ws As IFeatureWorkspace = TestData.ShapefileWorkspace(dir)
        ' Stream 1 (nodes 1 to 2) splits into streams 2 and 3, which both start at node 2.
        Dim fc As IFeatureClass = TestData.Shapefile(ws, "Stream", esriGeometryType.esriGeometryPolyline, "HYDROID:D FROMNODE:D TONODE:D NEXTDOWNID:D",
                       {New Object() {New Double() {0, 10, 10, 10}, 1, 1, 2, 0}, New Object() {New Double() {10, 10, 0, 20}, 2, 2, 3, 0}, New Object() {New Double() {10, 10, 20, 20}, 3, 2, 4, 0}})
        Dim fsTable As ITable = Nothing
        For run As Integer = 1 To 2
            fsTable = Nothing
            Assert.True(ArcHydroOp.UpdateNextDownID(fc, fsTable, SplitValue:=1))
        Next
        ' The first branch is the stream's NextDownID; only the other one is a flow split row, once.
        Dim first As IFeature = fc.Search(New QueryFilterClass With {.WhereClause = "HYDROID = 1"}, False).NextFeature()
        Assert.Equal(2, CInt(first.Value(fc.FindField("NEXTDOWNID"))))
        Assert.Equal(1, fsTable.RowCount(Nothing))
        Dim row As IRow = fsTable.Search(Nothing, False).NextRow()
        Assert.Equal(1, CInt(row.Value(fsTable.FindField("FEATUREID"))))
        Assert.Equal(3, CInt(row.Value(fsTable.FindField("NEXTDOWNID"))))
    End Sub

    <Fact>
    Public Sub GreenAmpt_DrySoilStillInfiltratesOverTheStep()
        ' F = K*dt + phi*ln((F + phi)/phi) with phi = 1, K = 1, dt = 1 and nothing infiltrated yet.
        Dim f As Double = ArcHydroOp.GAndACumulativeInfiltrationNext(1, 1, 1, 0, 100)
        Assert.InRange(f - (1 + Math.Log(f + 1)), -0.001, 0.001)
        Assert.True(f > 1)
        ' A soil without suction (no storage left) takes K*dt.
        Assert.Equal(0.5, ArcHydroOp.GAndACumulativeInfiltrationNext(0, 0.5, 1, 0, 100))
    End Sub

    ' A layer or table of the excess rain computation under its tag, its fields named as their tags.
    Private Shared Sub Add(layers As ApLayers, ws As IFeatureWorkspace, tag As String, name As String, ParamArray fieldTags As String())
        Dim lyr As ApLayer = layers.Create(tag)
        If tag = "Subwatershed" OrElse tag = "SoilLUPrecipPoly" Then
            lyr.pLayer = New FeatureLayerClass With {.FeatureClass = ws.OpenFeatureClass(name)}
        Else
            lyr.pTable = ws.OpenTable(name)
        End If
        For Each t As String In fieldTags
            lyr.Fields.Add(lyr.Fields.Create(t))
        Next
        layers.Add(lyr, tag)
    End Sub

    <Fact>
    Public Sub GreenAmptExcessRain_EveryOtherStepInTheRainFile_TakesTheHoursItCovers()
        Dim dir As String = Nothing
        Dim ws As IFeatureWorkspace = TestData.ShapefileWorkspace(dir)
        TestData.Layer(ws, "Subwatershed", esriGeometryType.esriGeometryPolygon, {"HYDROID", "NAME$"}, {TestData.Square(0, 0, 10), 181, "S1"})
        TestData.Layer(ws, "SoilLU", esriGeometryType.esriGeometryPolygon, {"HYDROID", "KEYFROM", "PCTFROM", "SOILCODE$", "LANDUSECODE$", "PCTIMP", "DCIA", "KSAT", "SOILSTORAGE", "SOILSUCTION", "POROSITY"},
                       {TestData.Square(0, 0, 10), 171, 181, 100, "A", "U", 0, 0, 0, 0, 0, 0})
        TestData.Layer(ws, "SoilLookup", Nothing, {"SOILCODE$", "KSAT", "SOILSTORAGE", "SOILSUCTION", "POROSITY"}, {"A", 0.1, 1.0, 2.0, 0.4})
        TestData.Layer(ws, "LandUseLookup", Nothing, {"LANDUSECODE$", "PCTIMP", "DCIA"}, {"U", 0, 0})
        TestData.Layer(ws, "TimeSeries", Nothing, {"FEATUREID", "VARID", "TSTIME$", "TSVALUE", "TSTIME_DBL"},
                       {181, 1, "01/01/2020", 0.5, 43831}, {181, 1, "01/02/2020", 0.7, 43832}, {181, 1, "01/03/2020", 0.2, 43833})
        TestData.Layer(ws, "VariableDefinition", Nothing, {"HYDROID", "TIMESTEP", "TIMEUNITS$", "DATATYPE"}, {1, 1, "Day", 3})
        TestData.Layer(ws, "TSOut", Nothing, {"FEATUREID", "VARID", "TSTIME$", "TSVALUE"})
        Dim layers As New ApLayers
        Add(layers, ws, "Subwatershed", "Subwatershed", "HYDROID", "NAME")
        Add(layers, ws, "SoilLUPrecipPoly", "SoilLU", "HYDROID", "KEYFROM", "PCTFROM", "SOILCODE", "LANDUSECODE", "PCTIMP", "DCIA", "KSAT", "SOILSTORAGE", "SOILSUCTION", "POROSITY")
        Add(layers, ws, "SoilLookup", "SoilLookup", "SOILCODE", "KSAT", "SOILSTORAGE", "SOILSUCTION", "POROSITY")
        Add(layers, ws, "LandUseLookup", "LandUseLookup", "LANDUSECODE", "PCTIMP", "DCIA")
        Add(layers, ws, "TSTABLE", "TimeSeries", "FEATUREID", "VARID", "TSTIME", "TSVALUE", "TSTIME_DBL")
        Add(layers, ws, "VariableDefinition", "VariableDefinition", "HYDROID", "TIMESTEP", "TIMEUNITS", "DATATYPE")
        Add(layers, ws, "TSTARGET", "TSOut", "FEATUREID", "VARID", "TSTIME", "TSVALUE")
        Dim ex As String = ""
        ' Three daily steps, written every second step (aggregate time factor 2) to the rain file in dir.
        Assert.Equal("Green&Ampt excess rainfall computed successfully!",
                     ArcHydroOp.GreenAmptExcessRainCalc(layers, 1, 1, 0, "01/01/2020", "01/03/2020", 1, 2, False, 2, 1, 3, dir, 0, Nothing, Nothing, ex))
        Dim rai As String() = IO.File.ReadAllLines(IO.Path.Combine(dir, "S1.rai"))
        ' Header: the number of records that follow; then the start date and the records at hours 0 and 48.
        Assert.Equal(4, rai.Length)
        Assert.StartsWith("2 ", rai(0))
        Assert.StartsWith("0.000 ", rai(2))
        Assert.StartsWith("48.000 ", rai(3))
    End Sub

    ' An area whose NextDownID is its own HydroID and that has no outlet ends the walk down the areas with -1 (no outlet).
    <Fact>
    Public Sub OutletByNextDownID_AreaDrainingIntoItself_EndsWithoutAnOutlet()
        Dim fc As IFeatureClass = TestData.Shapefile(TestData.ShapefileWorkspace(), "Area", esriGeometryType.esriGeometryPolygon, "HYDROID:I NEXTDOWNID:I JUNCTIONID:I",
                       {New Object() {TestData.Square(0, 0), 101, 101, Nothing}})
        Dim area As IFeature = fc.Search(Nothing, False).NextFeature()
        Dim outlet As Long = 0
        Dim walk As Task(Of Long) = Task.Run(Function() GDBHelper.OutletByNextDownID(outlet, area, New FeatureLayerClass With {.FeatureClass = fc},
                                                                                    fc.FindField("NEXTDOWNID"), "HYDROID", fc.FindField("JUNCTIONID")))
        Assert.True(walk.Wait(30000), "The walk down the areas does not end.")
        Assert.Equal(-1L, walk.Result)
    End Sub
End Class
