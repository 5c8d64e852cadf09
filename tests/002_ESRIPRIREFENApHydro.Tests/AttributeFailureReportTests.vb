' Drives three ApHydro operations into a failing step and checks the code and message the caller
' gets back. The inputs are shapefiles that TestData makes in a folder of the test's own. They
' reach the operation either wrapped in ApLayers through PointStructureLinkTests.AddLayer, or as a
' feature class and a layer. The HydroID test swaps GeoProcessor.FunctionTools for a stub and
' restores the registered function in Finally, so later tests get the host's tool back.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro

' Operations that write attributes, on shapefiles in a folder of the test's own, when a step of theirs fails: the
' caller hears of it.
Public Class AttributeFailureReportTests
    <Fact>
    Public Sub DrainageAreaCentroid_WhoseHydroIDAssignmentFails_ReturnsTheError()
        Dim dir As String = Nothing
        Dim ws As IFeatureWorkspace = TestData.ShapefileWorkspace(dir)
        Dim layers As New ApLayers
        ' The drainage area is one square with HYDROID 7; the centroid class starts empty, with
        ' HYDROID and DRAINID fields.
        PointStructureLinkTests.AddLayer(layers, "DrainageArea", dir, TestData.Shapefile(ws, "DrainageArea", esriGeometryType.esriGeometryPolygon,
            "HYDROID:I", {New Object() {TestData.Square(0, 0), 7}}), "HYDROID")
        PointStructureLinkTests.AddLayer(layers, "Centroid", dir, TestData.Shapefile(ws, "Centroid", esriGeometryType.esriGeometryPoint, "HYDROID:I DRAINID:I", {}),
            "HYDROID", "DRAINID")

        ' The tool the host registers for the HydroIDs ends in an error.
        Dim registered As Func(Of String, IVariantArray, ITrackCancel, IGPMessages) = GeoProcessor.FunctionTools
        ' The stub ignores the tool name and arguments and always returns messages holding one
        ' error.
        GeoProcessor.FunctionTools = Function(n As String, v As IVariantArray, t As ITrackCancel)
                                         Dim m As IGPMessages = New GPMessagesClass
                                         m.AddError(2, "No unique ID table.")
                                         Return m
                                     End Function
        Try
            Dim exMessage As String = ""
            ' 20003 is the code expected here, and the stub's error text must be passed through in
            ' exMessage.
            Assert.Equal(20003, ArcHydroOp.DrainageAreaCentroid(layers, dir & "\DrainageArea.shp", 0, Nothing, Nothing, exMessage))
            Assert.Contains("No unique ID table.", exMessage)
        Finally
            GeoProcessor.FunctionTools = registered
        End Try
    End Sub

    <Fact>
    Public Sub ConsolidateAttributes_WithoutARelationshipToTheSource_ReturnsTheError()
        Dim dir As String = Nothing
        Dim ws As IFeatureWorkspace = TestData.ShapefileWorkspace(dir)
        ' Both classes hold the ID 201, in DRAINID and HYDROID, but no relationship class joins
        ' them.
        Dim source As IFeatureClass = TestData.Shapefile(ws, "DrainageLine", esriGeometryType.esriGeometryPolyline, "DRAINID:I VAL:D",
            {New Object() {New Double() {1, 1, 9, 9}, 201, 1.5}})
        Dim target As IFeatureClass = TestData.Shapefile(ws, "Catchment", esriGeometryType.esriGeometryPolygon, "HYDROID:I SUMVAL:D",
            {New Object() {TestData.Square(0, 0), 201, 0}})

        Dim exMessage As String = ""
        Dim result As String = ArcHydroOp.ConsolidateAttributes(Nothing, Nothing, source, "VAL", New FeatureLayerClass With {.FeatureClass = target}, "SUMVAL", "",
                                                                False, ApHydroConfig.ApSummarizeOperation.ApSum, Nothing, Nothing, exMessage)
        ' The result is returned as a string, so the same 20003 code is compared as text.
        Assert.Equal("20003", result)
        Assert.NotEqual("", exMessage)
        Assert.Equal("No relationship was found between Catchment and DrainageLine.", exMessage)
    End Sub

    ' A text field cannot be summed: Accumulate Attributes, which calls this, then says it could not accumulate.
    <Fact>
    Public Sub AccumulateFieldValues_OfATextField_ReturnsTheError()
        ' "NAME" carries no type suffix, and the test relies on it becoming a text field that
        ' holds "C1".
        Dim fc As IFeatureClass = TestData.Shapefile(TestData.ShapefileWorkspace(), "Catchment", esriGeometryType.esriGeometryPolygon, "NAME",
            {New Object() {TestData.Square(0, 0), "C1"}})
        Dim layer As IFeatureLayer = New FeatureLayerClass With {.FeatureClass = fc}
        ' A Nothing filter with a new selection selects every feature, so the one catchment is in
        ' the selection that gets summed.
        CType(layer, IFeatureSelection).SelectFeatures(Nothing, esriSelectionResultEnum.esriSelectionResultNew, False)
        Dim sum As Double = 0
        ' Any nonzero return counts as the error; the value of sum is not checked.
        Assert.NotEqual(0L, GDBHelper.AccumulateFieldValues(ApHydroConfig.ApSummarizeOperation.ApSum, layer, "NAME", sum))
    End Sub
End Class
