Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro

' AddPointStructureToPreferentialLink as the tool calls it: a bridge junction between two catchments, its two
' preferred edges, a sink point at the junction, and empty preferential node and link classes, all shapefiles in a
' folder of the test's own.
Public Class PointStructureLinkTests
    Friend Shared Sub AddLayer(layers As ApLayers, tag As String, dir As String, fc As IFeatureClass, ParamArray tags As String())
        Dim layer As ApLayer = layers.Create(tag, True)
        Dim fl As IFeatureLayer = New FeatureLayerClass
        fl.FeatureClass = fc
        layer.pLayer = fl
        layer.Name = CType(fc, IDataset).Name
        layer.TargetLocation = dir
        ' A tag that names its field after "=" has a field of that name (shapefile names have ten characters).
        For Each t As String In tags
            Dim tn As String() = t.Split("="c)
            layer.Fields.Add(layer.Fields.Create(tn(0), ApField.ApFieldMustExist.E_Yes, esriFieldType.esriFieldTypeInteger, tn(tn.Length - 1)), tn(0))
        Next
        layers.Add(layer, tag)
    End Sub

    <Fact>
    Public Sub AnEdgeEndingOutsideEveryCatchment_IsLinked_AndKeepsItsFlowDirection()
        Dim dir As String = Nothing
        Dim ws As IFeatureWorkspace = TestData.ShapefileWorkspace(dir)
        Dim layers As New ApLayers
        ' The bridge junction at (10,10) on the border of catchments 101 and 102; its downstream edge runs on to
        ' (30,10), beyond both.
        AddLayer(layers, "HydroJunction", dir, TestData.Shapefile(ws, "HydroJunction", esriGeometryType.esriGeometryPoint,
            "HYDROID:I ISPREF:I HTYPE FTYPE ELEV:I", {New Object() {New Double() {10, 10}, 1, 1, "BRID", "Structure", 0}}),
            "HYDROID", "ISPREFERRED=ISPREF", "HYDRAULIC_TYPE_DESC=HTYPE", "FTYPE", "ELEV")
        Dim edges As IFeatureClass = TestData.Shapefile(ws, "HydroEdge", esriGeometryType.esriGeometryPolyline,
            "ISPREF:I FTYPE FLOWDIR:I", {New Object() {New Double() {0, 10, 10, 10}, 1, "Edge", 0}, New Object() {New Double() {10, 10, 30, 10}, 1, "Edge", 0}})
        AddLayer(layers, "HydroEdge", dir, edges, "ISPREFERRED=ISPREF", "FTYPE", "FLOWDIR")
        AddLayer(layers, "SinkPoint", dir, TestData.Shapefile(ws, "SinkPoint", esriGeometryType.esriGeometryPoint, "HYDROID:I", {New Object() {New Double() {10, 10}, 501}}), "HYDROID")
        AddLayer(layers, "Catchment", dir, TestData.Shapefile(ws, "Catchment", esriGeometryType.esriGeometryPolygon,
            "HYDROID:I", {New Object() {New Double() {0, 0, 0, 20, 10, 20, 10, 0, 0, 0}, 101}, New Object() {New Double() {10, 0, 10, 20, 20, 20, 20, 0, 10, 0}, 102}}), "HYDROID")
        AddLayer(layers, "PreferentialNode", dir, TestData.Shapefile(ws, "PrefNode", esriGeometryType.esriGeometryPoint, "HYDROID:I SINKID:I DRAINID:I", {}),
            "HYDROID", "SINKID", "DRAINID")
        Dim links As IFeatureClass = TestData.Shapefile(ws, "PrefLink", esriGeometryType.esriGeometryPolyline, "HYDROID:I FNID:I TNID:I FEATUREID1:I FEATUREID2:I ISFLIPPED:I", {})
        AddLayer(layers, "PreferentialLink", dir, links, "HYDROID", "FNID", "TNID", "FEATUREID1", "FEATUREID2", "ISFLIPPED")
        Dim types As New Hashtable From {{"BRID", "BridgeType"}}

        ' The HydroIDs of the new nodes and links come from the tool the host registers; here it succeeds and
        ' leaves them as they are.
        Dim registered As Func(Of String, IVariantArray, ITrackCancel, IGPMessages) = GeoProcessor.FunctionTools
        GeoProcessor.FunctionTools = Function(n As String, v As IVariantArray, t As ITrackCancel) CType(New GPMessagesClass, IGPMessages)
        Try
            Dim exMessage As String = ""
            Dim result As String = ArcHydroOp.AddPointStructureToPreferentialLink(layers, types, 0, Nothing, Nothing, exMessage)
            Assert.Equal("Adding point structure to preferential link completed successfully. 1 link(s) generated.", result)
            Assert.Equal("", exMessage)
        Finally
            GeoProcessor.FunctionTools = registered
        End Try
        Assert.Equal(1, links.FeatureCount(Nothing))
        Dim link As IFeature = links.GetFeature(0)
        Assert.Equal(101, CInt(link.Value(links.FindField("FEATUREID1"))))
        Assert.Equal(102, CInt(link.Value(links.FindField("FEATUREID2"))))
        ' The edge ending in no catchment has no flow direction to take from one.
        Assert.Equal(0, CInt(edges.GetFeature(1).Value(edges.FindField("FLOWDIR"))))
    End Sub

    ' A linear structure whose from point starts a pipe, on shapefiles (no geometric network to trace): the run ends
    ' with its warning and leaves no edit session open on the workspace.
    <Fact>
    Public Sub AddLinearStructure_WithNoGeometricNetwork_ClosesItsEditSession()
        Dim dir As String = Nothing
        Dim ws As IFeatureWorkspace = TestData.ShapefileWorkspace(dir)
        Dim layers As New ApLayers
        AddLayer(layers, "HydroEdge", dir, TestData.Shapefile(ws, "HydroEdge", esriGeometryType.esriGeometryPolyline, "DRAINID:I ISPREF:I FTYPE FLOWDIR:I",
            {New Object() {New Double() {20, 10, 10, 10}, 1, 1, "Linear Structure", 0}, New Object() {New Double() {20, 10, 25, 10}, 2, 0, "Pipe", 0}}),
            "DRAINID", "ISPREFERRED=ISPREF", "FTYPE", "FLOWDIR")
        AddLayer(layers, "SinkPoint", dir, TestData.Shapefile(ws, "SinkPoint", esriGeometryType.esriGeometryPoint, "HYDROID:I", {New Object() {New Double() {10, 10}, 111}}), "HYDROID")
        AddLayer(layers, "Catchment", dir, TestData.Shapefile(ws, "Catchment", esriGeometryType.esriGeometryPolygon, "HYDROID:I", {New Object() {TestData.Square(0, 0), 1}}), "HYDROID")
        AddLayer(layers, "PreferentialNode", dir, TestData.Shapefile(ws, "PrefNode", esriGeometryType.esriGeometryPoint, "HYDROID:I SINKID:I DRAINID:I", {}), "HYDROID", "SINKID", "DRAINID")
        Dim links As IFeatureClass = TestData.Shapefile(ws, "PrefLink", esriGeometryType.esriGeometryPolyline, "HYDROID:I FNID:I TNID:I FEATUREID1:I FEATUREID2:I ISFLIPPED:I", {})
        AddLayer(layers, "PreferentialLink", dir, links, "HYDROID", "FNID", "TNID", "FEATUREID1", "FEATUREID2", "ISFLIPPED")

        Dim exMessage As String = ""
        Assert.Equal("No geometric network found for tracing...", ArcHydroOp.AddLinearStructureToPreferentialLink(layers, 0, Nothing, Nothing, exMessage))
        Assert.False(CType(CType(links, IDataset).Workspace, IWorkspaceEdit).IsBeingEdited())
    End Sub
End Class
