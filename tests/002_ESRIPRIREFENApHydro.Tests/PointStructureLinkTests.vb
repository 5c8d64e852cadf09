Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile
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
    Private Shared Function Pt(x As Double, y As Double) As IPoint
        Dim p As IPoint = New PointClass
        p.PutCoords(x, y)
        Return p
    End Function

    Private Shared Function Box(x0 As Double, y0 As Double, x1 As Double, y1 As Double) As IGeometry
        Dim pc As IPointCollection = New PolygonClass
        For Each c As Double() In {New Double() {x0, y0}, New Double() {x0, y1}, New Double() {x1, y1}, New Double() {x1, y0}, New Double() {x0, y0}}
            pc.AddPoint(Pt(c(0), c(1)))
        Next
        Return CType(pc, IGeometry)
    End Function

    ' A shapefile with integer fields (text fields where the name ends in $) and one feature per row: its shape,
    ' then its values.
    Private Shared Function Shapefile(dir As String, name As String, kind As esriGeometryType, fieldNames As String(), ParamArray rows As Object()()) As IFeatureClass
        Dim ws As IFeatureWorkspace = CType(New ShapefileWorkspaceFactoryClass().OpenFromFile(dir, 0), IFeatureWorkspace)
        Dim flds As IFieldsEdit = New FieldsClass
        Dim gd As IGeometryDefEdit = New GeometryDefClass
        gd.GeometryType_2 = kind
        flds.AddField(New FieldClass With {.Name_2 = "Shape", .Type_2 = esriFieldType.esriFieldTypeGeometry, .GeometryDef_2 = CType(gd, IGeometryDef)})
        For Each f As String In fieldNames
            If f.EndsWith("$") Then
                flds.AddField(New FieldClass With {.Name_2 = f.TrimEnd("$"c), .Type_2 = esriFieldType.esriFieldTypeString, .Length_2 = 20})
            Else
                flds.AddField(New FieldClass With {.Name_2 = f, .Type_2 = esriFieldType.esriFieldTypeInteger})
            End If
        Next
        Dim fc As IFeatureClass = ws.CreateFeatureClass(name, flds, Nothing, Nothing, esriFeatureType.esriFTSimple, "Shape", "")
        For Each row As Object() In rows
            Dim feat As IFeature = fc.CreateFeature()
            feat.Shape = CType(row(0), IGeometry)
            For i As Integer = 1 To row.Length - 1
                feat.Value(fc.FindField(fieldNames(i - 1).TrimEnd("$"c))) = row(i)
            Next
            feat.Store()
        Next
        Return fc
    End Function

    Private Shared Sub AddLayer(layers As ApLayers, tag As String, dir As String, fc As IFeatureClass, ParamArray tags As String())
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
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "psl002_" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(dir)
        Dim layers As New ApLayers
        ' The bridge junction at (10,10) on the border of catchments 101 and 102; its downstream edge runs on to
        ' (30,10), beyond both.
        AddLayer(layers, "HydroJunction", dir, Shapefile(dir, "HydroJunction", esriGeometryType.esriGeometryPoint,
            {"HYDROID", "ISPREF", "HTYPE$", "FTYPE$", "ELEV"}, New Object() {Pt(10, 10), 1, 1, "BRID", "Structure", 0}),
            "HYDROID", "ISPREFERRED=ISPREF", "HYDRAULIC_TYPE_DESC=HTYPE", "FTYPE", "ELEV")
        Dim edges As IFeatureClass = Shapefile(dir, "HydroEdge", esriGeometryType.esriGeometryPolyline,
            {"ISPREF", "FTYPE$", "FLOWDIR"}, New Object() {Line(0, 10, 10, 10), 1, "Edge", 0}, New Object() {Line(10, 10, 30, 10), 1, "Edge", 0})
        AddLayer(layers, "HydroEdge", dir, edges, "ISPREFERRED=ISPREF", "FTYPE", "FLOWDIR")
        AddLayer(layers, "SinkPoint", dir, Shapefile(dir, "SinkPoint", esriGeometryType.esriGeometryPoint, {"HYDROID"}, New Object() {Pt(10, 10), 501}), "HYDROID")
        AddLayer(layers, "Catchment", dir, Shapefile(dir, "Catchment", esriGeometryType.esriGeometryPolygon,
            {"HYDROID"}, New Object() {Box(0, 0, 10, 20), 101}, New Object() {Box(10, 0, 20, 20), 102}), "HYDROID")
        AddLayer(layers, "PreferentialNode", dir, Shapefile(dir, "PrefNode", esriGeometryType.esriGeometryPoint, {"HYDROID", "SINKID", "DRAINID"}),
            "HYDROID", "SINKID", "DRAINID")
        Dim links As IFeatureClass = Shapefile(dir, "PrefLink", esriGeometryType.esriGeometryPolyline, {"HYDROID", "FNID", "TNID", "FEATUREID1", "FEATUREID2", "ISFLIPPED"})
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
End Class
