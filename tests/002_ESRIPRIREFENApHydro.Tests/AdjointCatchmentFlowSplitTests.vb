Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro

' AdjointCatchmentProcessing with a flow-split table beside the drainage lines, as the command calls it (the
' catchments' flow-split table given as a table): the rows are copied into the catchments' table with the drainage
' line HydroIDs turned into catchment HydroIDs.
Public Class AdjointCatchmentFlowSplitTests

    ' Lines 11 and 12 (catchments 21, 22) meet at line 13 (catchment 23); line 11 also splits into line 12, and line 12
    ' into line 14, which is not among the drainage lines: that row keeps its next line rather than losing it.
    <Fact>
    Public Sub AFlowSplitWhoseNextLineIsNotADrainageLine_KeepsIt()
        Dim dir As String = Nothing
        Dim ws As IFeatureWorkspace = TestData.ShapefileWorkspace(dir)
        Dim lines As IFeatureClass = TestData.Shapefile(ws, "DrainageLine", esriGeometryType.esriGeometryPolyline, "GRIDID:I HYDROID:I NEXTDOWNID:I DRAINID:I",
            {New Object() {New Double() {5, 10, 15, 20}, 1, 11, 13}, New Object() {New Double() {25, 10, 15, 20}, 2, 12, 13}, New Object() {New Double() {15, 20, 15, 30}, 3, 13, -1}})
        Dim catchments As IFeatureClass = TestData.Shapefile(ws, "Catchment", esriGeometryType.esriGeometryPolygon, "GRIDID:I HYDROID:I NEXTDOWNID:I",
            {New Object() {TestData.Square(0, 0), 1, 21}, New Object() {TestData.Square(20, 0), 2, 22}, New Object() {TestData.Square(10, 20), 3, 23}})
        Dim adjoint As IFeatureClass = TestData.Shapefile(ws, "AdjCat", esriGeometryType.esriGeometryPolygon, "HYDROID:I DRAINID:I GRIDID:I", {})
        TestData.Layer(ws, "DrainageLine_FS", Nothing, {"FEATUREID", "NEXTDOWNID"}, {11, 12}, {12, 14})
        TestData.Layer(ws, "Catchment_FS", Nothing, {"FEATUREID", "NEXTDOWNID"})
        Dim split As ITable = ws.OpenTable("Catchment_FS")

        Dim layers As New ApLayers
        For Each l As Object() In {New Object() {"DrainageLine", lines, "GRIDID", "DRAINID", "NEXTDOWNID", "HYDROID"},
                                   New Object() {"Catchment", catchments, "GRIDID", "HYDROID", "NEXTDOWNID"},
                                   New Object() {"AdjointCatchment", adjoint, "HYDROID", "DRAINID", "GRIDID"},
                                   New Object() {"Catchment_FS", split, "FEATUREID", "NEXTDOWNID"}, New Object() {"DrainageLine_FS", Nothing, "FEATUREID", "NEXTDOWNID"}}
            Dim layer As ApLayer = layers.Create(CStr(l(0)), True)
            If TypeOf l(1) Is IFeatureClass Then
                layer.pLayer = New FeatureLayerClass With {.FeatureClass = CType(l(1), IFeatureClass)}
            Else
                layer.pTable = CType(l(1), ITable)
            End If
            layer.Name = If(l(1) Is Nothing, CStr(l(0)), CType(l(1), IDataset).Name)
            layer.TargetLocation = dir
            For Each t As String In l.Skip(2)
                layer.Fields.Add(layer.Fields.Create(t, ApField.ApFieldMustExist.E_Yes, esriFieldType.esriFieldTypeInteger, t), t)
            Next
            layers.Add(layer, CStr(l(0)))
        Next
        If ApConfigWork.pApProgMgr Is Nothing Then ApConfigWork.pApProgMgr = New ApProgworkMgr

        ' The HydroIDs of the adjoint catchments come from the tool the host registers; here it succeeds and leaves
        ' them as they are.
        Dim registered As Func(Of String, IVariantArray, ITrackCancel, IGPMessages) = GeoProcessor.FunctionTools
        GeoProcessor.FunctionTools = Function(n As String, v As IVariantArray, t As ITrackCancel) CType(New GPMessagesClass, IGPMessages)
        Dim exMessage As String = ""
        Try
            ArcHydroOp.AdjointCatchmentProcessing(layers, 0, Nothing, Nothing, exMessage, dir)
        Finally
            GeoProcessor.FunctionTools = registered
        End Try
        Assert.Equal("", exMessage)
        Dim rows As New List(Of String)
        Dim cur As ICursor = split.Search(Nothing, False)
        Dim r As IRow = cur.NextRow()
        While r IsNot Nothing
            rows.Add(r.Value(split.FindField("FEATUREID")) & " " & r.Value(split.FindField("NEXTDOWNID")))
            r = cur.NextRow()
        End While
        Assert.Equal({"21 22", "22 14"}, rows)
    End Sub
End Class
