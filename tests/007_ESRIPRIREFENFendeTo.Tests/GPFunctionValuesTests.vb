Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.FendeTo

' The values the GeoHMS geoprocessing functions write, run by name as the start's geoprocessor runs them (its
' ParameterInfo, the values, Validate, Execute), on shapefiles and ASCII grids made in a new folder.
Public Class GPFunctionValuesTests

    ' Runs a function of the factory with these values; returns its messages and their lines.
    Private Shared Function RunGP(ByVal tool As String, ByRef lines As List(Of String), ByVal ParamArray values() As String) As IGPMessages
        Dim l As New List(Of String)
        lines = l
        Return Host.Geoprocessor.Run(tool & "_geohms", values.ToList(), Sub(s) l.Add(s))
    End Function

    ' Add Latitude Longitude: seconds that round up to 60 are carried into the minutes (29' 59.96" is 30' 0").
    <Fact>
    Public Sub AddLatLong_CarriesSixtySecondsIntoTheMinute()
        Dim points = FendeToTests.Shapes("Point", esriGeometryType.esriGeometryPoint, "HYDROID:I LATDMS:S LONGDMS:S", {New Object() {New Double() {-97.2, 30.49999}, 1}})
        Dim lines As List(Of String) = Nothing
        RunGP("AddLatitudeLongitude", lines, points)
        Assert.Equal("30_30_0", FendeToTests.Values(points, "LATDMS")(0))
        Assert.Equal("-97_12_0", FendeToTests.Values(points, "LONGDMS")(0))
    End Sub

    ' Centroid Elevation on a DEM that has no projection (the factor of 1 is used with a warning): the run succeeds, and a
    ' centroid off the grid gets no elevation of its own (0), not the elevation of the centroid before it.
    <Fact>
    Public Sub CentroidElevation_OffTheGrid_GetsNoElevation_AndTheRunSucceeds()
        Dim centroids = FendeToTests.Shapes("Centroid", esriGeometryType.esriGeometryPoint, "HYDROID:I ELEVATION:D",
                                            {New Object() {New Double() {5, 5}, 1}, New Object() {New Double() {50, 50}, 2}})
        Dim lines As List(Of String) = Nothing
        Dim msgs = RunGP("CentroidElevation", lines, FendeToTests.Grid("dem"), centroids)
        Assert.True(msgs.MaxSeverity <> esriGPMessageSeverity.esriGPMessageSeverityError, String.Join(" / ", lines))
        Assert.Equal({30.0, 0.0}, FendeToTests.Values(centroids, "ELEVATION").Select(Function(v) CDbl(v)))
    End Sub

    ' River Slope on a DEM that has no projection: the run succeeds, and a river whose downstream end is off the grid gets
    ' no elevation there (0), not the previous river's.
    <Fact>
    Public Sub RiverSlope_EndOffTheGrid_GetsNoElevation_AndTheRunSucceeds()
        Dim rivers = FendeToTests.Shapes("River", esriGeometryType.esriGeometryPolyline, "HYDROID:I ELEVUP:D ELEVDS:D SLP:D",
                                         {New Object() {New Double() {5, 15, 15, 15}, 1}, New Object() {New Double() {5, 5, 50, 5}, 2}})
        Dim lines As List(Of String) = Nothing
        Dim msgs = RunGP("RiverSlope", lines, FendeToTests.Grid("dem"), rivers)
        Assert.True(msgs.MaxSeverity <> esriGPMessageSeverity.esriGPMessageSeverityError, String.Join(" / ", lines))
        Assert.Equal({10.0, 30.0}, FendeToTests.Values(rivers, "ELEVUP").Select(Function(v) CDbl(v)))
        Assert.Equal({20.0, 0.0}, FendeToTests.Values(rivers, "ELEVDS").Select(Function(v) CDbl(v)))
    End Sub

    ' Centroidal Longest Flowpath on a subbasin (in the map) that has no longest flow path: the run stops at its message,
    ' and the edit session it opened on the subbasins' workspace is closed.
    <Fact>
    Public Sub CentroidalLongestFlowpath_SubbasinWithoutFlowPath_ClosesItsEditSession()
        Dim d As String = FendeToTests.NewFolder()
        Dim subbasins = FendeToTests.Shapes("Subbasin", esriGeometryType.esriGeometryPolygon, "HYDROID:I", {New Object() {Square(0, 0), 101}}, d)
        Dim centroids = FendeToTests.Shapes("Centroid", esriGeometryType.esriGeometryPoint, "HYDROID:I DRAINID:I", {New Object() {New Double() {5, 5}, 1, 101}}, d)
        Dim paths = FendeToTests.Shapes("LongestFlowPath", esriGeometryType.esriGeometryPolyline, "DRAINID:I", {}, d)
        Dim layer = CType(Host.LayerLoader.Add(FendeToTests.StartApp(), subbasins), ESRI.ArcGIS.Carto.IFeatureLayer)
        Dim lines As List(Of String) = Nothing
        Try
            RunGP("CentroidalLongestFlowpath", lines, layer.Name, centroids, paths, IO.Path.Combine(d, "CLFP.shp").Replace("/", "\"))
        Finally
            ' The framework manager the tool found in that document is let go, as StartApp does, for the tests after.
            GetType(ApConfigGP).GetField("m_apProgMgr", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, Nothing)
        End Try
        Assert.True(lines.Any(Function(l) l.Contains("Compute flow path for the drainage area")), String.Join(" / ", lines))
        Assert.False(CType(CType(layer.FeatureClass, IDataset).Workspace, IWorkspaceEdit).IsBeingEdited())
    End Sub

    ' Generate CN Grid: a polygon whose four soil group shares are all 0 has no weighted CN; it keeps the CN it holds
    ' (as a polygon with a land use missing from the lookup does) instead of getting 0 / 0.
    <Fact>
    Public Sub GenerateCNGrid_PolygonWithNoSoilShares_KeepsItsCN()
        Dim soils = FendeToTests.Shapes("SoilLUPoly", esriGeometryType.esriGeometryPolygon, "LANDUSE:I PCTA:D PCTB:D PCTC:D PCTD:D CN:D",
                                        {New Object() {Square(0, 0), 1, 50.0, 50.0, 0.0, 0.0, 0.0}, New Object() {Square(10, 0), 1, 0.0, 0.0, 0.0, 0.0, 55.0}})
        Dim lookup = FendeToTests.Shapes("CNLookUp", esriGeometryType.esriGeometryPolygon, "LUVALUE:I A:D B:D C:D D:D", {New Object() {Square(0, 0), 1, 60.0, 70.0, 80.0, 90.0}})
        Dim lines As List(Of String) = Nothing
        RunGP("GenerateCNGrid", lines, FendeToTests.Grid("dem"), soils, IO.Path.ChangeExtension(lookup, ".dbf"), IO.Path.Combine(FendeToTests.NewFolder(), "CNGrid").Replace("/", "\"))
        Assert.Equal({65.0, 55.0}, FendeToTests.Values(soils, "CN").Select(Function(v) CDbl(v)))
    End Sub

    ' Generate ASCII Grid where the regional settings write a decimal comma: the grid's numbers keep the point that
    ' an ASCII grid needs.
    <Fact>
    Public Sub GenerateASCIIGrid_WithDecimalCommaSettings_WritesDecimalPoints()
        Dim cells = FendeToTests.Shapes("GridCellIntersect", esriGeometryType.esriGeometryPolygon, "CELL_Area:D CELL_X:I CELL_Y:I CN:D",
                                        {New Object() {Square(0, 0), 100.0, 0, 0, 62.5}})
        Dim rasters As String = FendeToTests.NewFolder(), node As String = ""
        FendeToTests.StartApp()
        Dim mgr = ApConfigGP.GetProgMgrInMap(node, "BrinoDor.xml")
        Dim element As String = mgr.pUtils.GetMapElementName(mgr.pMxDoc, mgr.pMap.Name, mgr.pMap)
        mgr.SetRasterLocation(node, rasters)
        mgr.SetRasterLocation(node, rasters, element)
        IO.Directory.CreateDirectory(IO.Path.Combine(rasters, element))
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        Dim lines As List(Of String) = Nothing
        Try
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
            RunGP("GenerateASCIIGrid", lines, "CN", cells)
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
        Assert.Equal(" 62.5", IO.File.ReadAllLines(IO.Path.Combine(rasters, element, "cn.asc")).Last())
    End Sub
End Class
