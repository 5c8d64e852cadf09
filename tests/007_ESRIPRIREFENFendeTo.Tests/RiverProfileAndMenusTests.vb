Imports System.Windows.Forms
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.FendeTo

' Jobs of part 007 that leave their edit session when they stop early, run from their command as the start clicks it,
' their layer form accepted. Part of the class of the jobs whose layer form is accepted (its OK, and the fresh
' session it leaves after each test).
Partial Public Class HmsConfigJoinsTests

    ' Prepare Data for Model Export with a subbasin of the method whose HydroID is empty: the run stops at the code's
    ' message, and the edit session it opened on the model tables is closed, not left open with its edits.
    <Fact>
    Public Sub PrepareDataForModelExport_OnANullHydroID_StopsItsEditSession()
        Dim d As String = FendeToTests.NewFolder()
        Dim subbasins = FendeToTests.Shapes("Subbasin", esriGeometryType.esriGeometryPolygon, "HYDROID:I NAME:S LOSSMET:S TRANSMET:S BASEMET:S BASINCN:D",
                                            {New Object() {New Double() {0, 0, 0, 10, 10, 10, 10, 0, 0, 0}, Nothing, "W1", "SCS", "", "", 70.0}}, d)
        Dim rivers = FendeToTests.Shapes("River", esriGeometryType.esriGeometryPolyline, "HYDROID:I NAME:S ROUTEMET:S", {New Object() {New Double() {0, 5, 10, 5}, 201, "R1", ""}}, d)
        Dim ws As IFeatureWorkspace = CType(New ESRI.ArcGIS.DataSourcesFile.ShapefileWorkspaceFactoryClass().OpenFromFile(d, 0), IFeatureWorkspace)
        Layer(ws, "LossRate_SCS", Nothing, {"FEATUREID", "BasinCN"})
        FendeToTests.AssertSeen(FendeToTests.Run("PrepareDataForModelExport", AddressOf OK, {subbasins, rivers}), "Null HydroID found for Subbasin layer!")
        Assert.Equal(esriEditState.esriStateNotEditing, ESRI.PRIREFEN.ApFramework.ApConfigWork.Editor.EditState)
    End Sub

    ' Subbasin Divide by Maximum Area, its threshold form cancelled: nothing is split, and the edit session it opened
    ' on the subbasins before the form is closed.
    <Fact>
    Public Sub SubbasinDivideByMaxArea_Cancelled_StopsItsEditSession()
        Dim d As String = FendeToTests.NewFolder()
        Dim layers = {FendeToTests.Shapes("Subbasin", esriGeometryType.esriGeometryPolygon, "HYDROID:I", {New Object() {New Double() {0, 0, 0, 20, 20, 20, 20, 0, 0, 0}, 101}}, d),
                      FendeToTests.Shapes("ProjectPoint", esriGeometryType.esriGeometryPoint, "HYDROID:I", {New Object() {New Double() {20, 0}, 901}}, d),
                      FendeToTests.Shapes("River", esriGeometryType.esriGeometryPolyline, "HYDROID:I", {New Object() {New Double() {0, 20, 20, 0}, 201}}, d),
                      FendeToTests.Grid("FlowDirGrid"), AccumulationGrid(), FendeToTests.Grid("StreamLink")}
        Dim shown As Boolean = False
        FendeToTests.Run("SubbasinDivideByMaxArea", Sub(f)
                                                        OK(f)
                                                        If TypeOf f Is frmStreamThreshold Then
                                                            shown = True
                                                            CType(f.Controls.Find("btnCancel", True)(0), Button).PerformClick()
                                                        End If
                                                    End Sub, layers)
        Assert.True(shown)
        Assert.Equal(esriEditState.esriStateNotEditing, ESRI.PRIREFEN.ApFramework.ApConfigWork.Editor.EditState)
    End Sub

    ' Generate Project's DrainID step (HMSFunctions.PopulateDrainID) on a subbasin whose GRIDCODE is empty: it stops at
    ' its message, and the edit session it opened on the rivers is closed, not left open with its edits.
    <Fact>
    Public Sub PopulateDrainID_OnANullGridCode_StopsItsEditSession()
        Dim d As String = FendeToTests.NewFolder()
        FendeToTests.Shapes("Subbasin", esriGeometryType.esriGeometryPolygon, "HYDROID:I DRAINID:I GRIDCODE:I", {New Object() {New Double() {0, 0, 0, 10, 10, 10, 10, 0, 0, 0}, 101, 0, Nothing}}, d)
        FendeToTests.Shapes("River", esriGeometryType.esriGeometryPolyline, "DRAINID:I GRID_CODE:I", {New Object() {New Double() {0, 5, 10, 5}, 0, 1}}, d)
        Assert.Equal("Null value found for GRIDCODE", New HMSFunctions().PopulateDrainID(FendeToTests.StartApp(), ApLayerOf(d, "Subbasin"), ApLayerOf(d, "River")))
        Assert.Equal(esriEditState.esriStateNotEditing, ESRI.PRIREFEN.ApFramework.ApConfigWork.Editor.EditState)
    End Sub

    ' Generate Project's NextDownID step (HMSFunctions.FindNextDownstreamIDSameFCWk) on a river whose TO_NODE is empty:
    ' it stops at its message, and the edit session it opened on the rivers is closed.
    <Fact>
    Public Sub FindNextDownstreamID_OnANullNode_StopsItsEditSession()
        Dim d As String = FendeToTests.NewFolder()
        FendeToTests.Shapes("River", esriGeometryType.esriGeometryPolyline, "HYDROID:I NEXTDOWNID:I FROM_NODE:I TO_NODE:I", {New Object() {New Double() {0, 5, 10, 5}, 201, 0, 1, Nothing}}, d)
        Dim river = ApLayerOf(d, "River")
        river.Fields.Add(river.Fields.Create("HYDROID"))
        river.Fields.Add(river.Fields.Create("NEXTDOWNID"))
        Assert.Equal("Null value found,Operation cancelled!", New HMSFunctions().FindNextDownstreamIDSameFCWk(FendeToTests.StartApp(), river, "Generate Project"))
        Assert.Equal(esriEditState.esriStateNotEditing, ESRI.PRIREFEN.ApFramework.ApConfigWork.Editor.EditState)
    End Sub

    ' River Profile's draping (HMSFunctions.Get3DPolylinesIndex) given no table for the draped lines: it makes one and
    ' hands it back, the line's vertices with the DEM's elevations (cells of 10: 10 20 / 30 40).
    <Fact>
    Public Sub Get3DPolylinesIndex_GivenNoTable_HandsBackTheDrapedLines()
        Dim dem As New ESRI.ArcGIS.Carto.RasterLayer
        dem.CreateFromFilePath(FendeToTests.Grid("HydroDEM"))
        Dim line As IPointCollection = New Polyline, a As IPoint = New Point, b As IPoint = New Point
        a.PutCoords(5, 15)
        b.PutCoords(15, 5)
        line.AddPoint(a)
        line.AddPoint(b)
        Dim draped As Hashtable = Nothing
        Assert.True(HMSFunctions.Get3DPolylinesIndex(New Hashtable From {{0, line}}, draped, Nothing, dem, 1))
        Dim points = CType(draped(0), IPointCollection)
        Assert.Equal({10.0, 40.0}, {points.Point(0).Z, points.Point(1).Z})
    End Sub

    ' The layer of a shapefile of the folder, as the part's layer form binds it.
    Private Shared Function ApLayerOf(ByVal folder As String, ByVal name As String) As ESRI.PRIREFEN.ApFramework.ApLayer
        Dim ws As IFeatureWorkspace = CType(New ESRI.ArcGIS.DataSourcesFile.ShapefileWorkspaceFactoryClass().OpenFromFile(folder, 0), IFeatureWorkspace)
        Return New ESRI.PRIREFEN.ApFramework.ApLayer With {.Name = name, .pLayer = New ESRI.ArcGIS.Carto.FeatureLayer With {.FeatureClass = ws.OpenFeatureClass(name)}}
    End Function

    ' A 2 x 2 flow accumulation grid of cells of 10 from (0, 0) draining 100000 cells, so the form proposes 1000.
    Private Shared Function AccumulationGrid() As String
        Dim path As String = IO.Path.Combine(FendeToTests.NewFolder(), "FlowAccGrid.asc")
        IO.File.WriteAllText(path, "ncols 2" & vbLf & "nrows 2" & vbLf & "xllcorner 0" & vbLf & "yllcorner 0" & vbLf & "cellsize 10" & vbLf & "NODATA_value -9999" & vbLf & "0 1" & vbLf & "2 100000" & vbLf)
        Return path
    End Function

End Class
