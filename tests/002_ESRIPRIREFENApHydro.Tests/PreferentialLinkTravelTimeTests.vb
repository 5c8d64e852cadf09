Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro

' ComputeTtForPreferentialLink on a DEM in metres of one row of 10 m cells, 8, 6 and 4 from west to east (and no data
' in a fourth cell where a test says so); no sink polygons.
Public Class PreferentialLinkTravelTimeTests

    ' The link runs over two channel edges (n 0.05, area 10 ft2, wetted perimeter 10 ft): the first falls from 8 to 6
    ' over 10 m; the second ends on the cell without data, so it has no slope of its own and adds no time.
    <Fact>
    Public Sub AChannelEdgeEndingWhereTheDemHasNoData_AddsNoTime()
        Dim dir As String = Nothing
        Dim ws As IFeatureWorkspace = TestData.ShapefileWorkspace(dir)
        Dim links As IFeatureClass = TestData.Shapefile(ws, "PrefLink", esriGeometryType.esriGeometryPolyline, "TT_PIPE:D TT_CHANNEL:D TT_CONC:D",
            {New Object() {New Double() {2, 5, 32, 5}, 0.0, 0.0, 0.0}})
        Dim edges As IFeatureClass = TestData.Shapefile(ws, "HydroEdge", esriGeometryType.esriGeometryPolyline, "HTYPE VEL:D AREA:D WP:D N:D PAVED:I",
            {New Object() {New Double() {2, 5, 12, 5}, "CHAN", Nothing, 10.0, 10.0, 0.05}, New Object() {New Double() {12, 5, 32, 5}, "CHAN", Nothing, 10.0, 10.0, 0.05}})
        Dim layers As ApLayers = TravelTimeLayers(dir, ws, "8 6 4 -9999", links, edges)

        Dim messages As New GPMessagesClass
        Dim exMessage As String = ""
        Dim result As String = ArcHydroOp.ComputeTtForPreferentialLink(layers, 0, Nothing, messages, exMessage)
        Assert.Equal("Computing travel time for preferential links completed successfully!", result)
        ' Manning: V = 1.49 / 0.05 * 1 ^ (2/3) * 0.2 ^ 0.5 ft/s over the first edge's 10 m only.
        Dim hours As Double = 10 * 3.280839895 / (1.49 / 0.05 * Math.Sqrt(0.2) * 3600)
        Assert.Equal(hours, CDbl(links.GetFeature(0).Value(links.FindField("TT_CHANNEL"))), 9)
        Assert.Contains(Enumerable.Range(0, messages.Count).Select(Function(i) messages.GetMessage(i).Description), Function(m) m.StartsWith("DEM elevation not found for channel"))
    End Sub

    ' Two links of one edge each, falling 2 m over 10 m (slope 0.2) on the DEM 8, 6, 4: the first edge is paved (PAVED 1),
    ' the second unpaved (PAVED 0). Shallow concentrated flow runs at 20.3282 * s ^ 0.5 ft/s paved, 16.1345 * s ^ 0.5
    ' unpaved.
    <Fact>
    Public Sub PavedAndUnpavedEdges_TakeTheirOwnVelocities()
        Dim dir As String = Nothing
        Dim ws As IFeatureWorkspace = TestData.ShapefileWorkspace(dir)
        Dim links As IFeatureClass = TestData.Shapefile(ws, "PrefLink", esriGeometryType.esriGeometryPolyline, "TT_PIPE:D TT_CHANNEL:D TT_CONC:D",
            {New Object() {New Double() {2, 5, 12, 5}, 0.0, 0.0, 0.0}, New Object() {New Double() {12, 5, 22, 5}, 0.0, 0.0, 0.0}})
        Dim edges As IFeatureClass = TestData.Shapefile(ws, "HydroEdge", esriGeometryType.esriGeometryPolyline, "HTYPE VEL:D AREA:D WP:D N:D PAVED:I",
            {New Object() {New Double() {2, 5, 12, 5}, "SC", Nothing, Nothing, Nothing, Nothing, 1}, New Object() {New Double() {12, 5, 22, 5}, "SC", Nothing, Nothing, Nothing, Nothing, 0}})
        Dim layers As ApLayers = TravelTimeLayers(dir, ws, "8 6 4", links, edges)

        Dim exMessage As String = ""
        Dim result As String = ArcHydroOp.ComputeTtForPreferentialLink(layers, 0, Nothing, New GPMessagesClass, exMessage)
        Assert.Equal("Computing travel time for preferential links completed successfully!", result)
        Dim feet As Double = 10 * 3.280839895
        Dim conc As Integer = links.FindField("TT_CONC")
        Assert.Equal(feet / (20.3282 * Math.Sqrt(0.2) * 3600), CDbl(links.GetFeature(0).Value(conc)), 9)
        Assert.Equal(feet / (16.1345 * Math.Sqrt(0.2) * 3600), CDbl(links.GetFeature(1).Value(conc)), 9)
    End Sub

    ' The layers ComputeTtForPreferentialLink reads, with a DEM in metres of one row of 10 m cells (demRow, west to
    ' east) and no sink polygons.
    Private Shared Function TravelTimeLayers(ByVal dir As String, ByVal ws As IFeatureWorkspace, ByVal demRow As String,
                                             ByVal links As IFeatureClass, ByVal edges As IFeatureClass) As ApLayers
        IO.File.WriteAllText(IO.Path.Combine(dir, "dem.asc"), "ncols " & demRow.Split(" "c).Length & vbLf & "nrows 1" & vbLf & "xllcorner 0" & vbLf &
            "yllcorner 0" & vbLf & "cellsize 10" & vbLf & "NODATA_value -9999" & vbLf & demRow & vbLf)
        IO.File.WriteAllText(IO.Path.Combine(dir, "dem.prj"), "PROJCS[""UTM"",PROJECTION[""Transverse_Mercator""],UNIT[""Meter"",1.0]]")
        Dim sinks As IFeatureClass = TestData.Shapefile(ws, "SinkPoly", esriGeometryType.esriGeometryPolygon, "HYDROID:I", {})
        Dim dem As New RasterLayerClass
        dem.CreateFromFilePath(IO.Path.Combine(dir, "dem.asc"))

        Dim layers As New ApLayers
        For Each l As Object() In {New Object() {"PreferentialLink", links, "TT_PIPE", "TT_CHANNEL", "TT_CONCENTRATED=TT_CONC"},
                                   New Object() {"HydroEdge", edges, "HYDROEDGE_HYDRAULIC_TYPE_DESC=HTYPE", "VEL_FPS=VEL", "CSAREAFT2=AREA", "WETPERIFT=WP", "MANNINGSN=N", "PAVED"},
                                   New Object() {"SinkPoly", sinks}, New Object() {"DEM", Nothing}}
            Dim layer As ApLayer = layers.Create(CStr(l(0)), True)
            If l(1) Is Nothing Then
                layer.pLayer = dem
            Else
                layer.pLayer = New FeatureLayerClass With {.FeatureClass = CType(l(1), IFeatureClass)}
            End If
            ' A tag that names its field after "=" has a field of that name (shapefile names have ten characters).
            For Each t As String In l.Skip(2)
                Dim tn As String() = t.Split("="c)
                layer.Fields.Add(layer.Fields.Create(tn(0), ApField.ApFieldMustExist.E_Yes, esriFieldType.esriFieldTypeDouble, tn(tn.Length - 1)), tn(0))
            Next
            layers.Add(layer, CStr(l(0)))
        Next
        Return layers
    End Function
End Class
