Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.FendeTo

' The HRAP rain grid of Grid Cell Processing (HMSFunctions.ModClarkMakeHRAPGrid, as GridCellProcessing2 calls it),
' with the HRAP_Alb cells in the configured schema workspace (a folder of shapefiles made here).
Public Class ModClarkGridsTests
    Implements IDisposable

    ' Builds the rain grid of the HRAP cells given (HRAP_X, HRAP_Y, then x0, y0 of a 100 x 100 cell) over their extent;
    ' returns each subcell's "CELL_X CELL_Y" and the cell size it saved (the configuration's own is put back).
    Private Shared Function HrapGrid(ByVal cells As Integer()(), ByRef cellSize As String) As List(Of String)
        Dim app = FendeToTests.StartApp()
        Dim schema As String = FendeToTests.NewFolder()
        FendeToTests.Shapes("HRAP_Alb", esriGeometryType.esriGeometryPolygon, "HRAP_X:I HRAP_Y:I",
                            cells.Select(Function(c) New Object() {New Double() {c(2), c(3), c(2), c(3) + 100, c(2) + 100, c(3) + 100, c(2) + 100, c(3), c(2), c(3)}, c(0), c(1)}).ToArray(), schema)
        Dim mgr = ApConfigGP.GetProgMgrInMap("", "BrinoDor.xml")
        mgr.SetProgramParam(HMSConfig.HMSConfigNodeName, ApConfigWork.K_SchemaDatabaseLocation, schema, "", True)
        Dim grid As String = FendeToTests.Shapes("HRAPGrid", esriGeometryType.esriGeometryPolygon, "CELL_ID:I CELL_X:I CELL_Y:I CELL_Area:D", New Object()() {})
        Dim fc As IFeatureClass = CType(New ESRI.ArcGIS.DataSourcesFile.ShapefileWorkspaceFactoryClass().OpenFromFile(IO.Path.GetDirectoryName(grid), 0), IFeatureWorkspace).OpenFeatureClass("HRAPGrid")
        Dim layer As ApLayer = New ApLayers().Create("HRAPGrid", False, ApLayer.ApLayerType.FeatureLayer)
        For Each tag As String In {"CELL_ID", "CELL_X", "CELL_Y", "CELL_Area"}
            layer.Fields.Add(layer.Fields.Create(tag), tag)
        Next
        layer.pLayer = New FeatureLayer With {.FeatureClass = fc}
        layer.Fields.UpdateFieldsIndex(CType(fc, ITable))
        Dim extent As IEnvelope = New EnvelopeClass
        extent.PutCoords(cells.Min(Function(c) c(2)) + 10, cells.Min(Function(c) c(3)) + 10, cells.Max(Function(c) c(2)) + 90, cells.Max(Function(c) c(3)) + 90)
        Assert.NotNull(New HMSFunctions().GetHMSInstallWorkspace(app))
        Dim configured As String = ApConfigWork.apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, "GridCellProcess", "CellSize", "", "")
        Try
            Assert.NotNull(New HMSFunctions().ModClarkMakeHRAPGrid(extent, layer, app, CType(app.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument).FocusMap))
            cellSize = ApConfigWork.apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, "GridCellProcess", "CellSize", "", "")
        Finally
            ApConfigWork.apProgMgr.SetFunctionParam(HMSConfig.HMSConfigNodeName, "GridCellProcess", "CellSize", configured, "")
            Dim added = mgr.GetProgramParamNode(HMSConfig.HMSConfigNodeName, ApConfigWork.K_SchemaDatabaseLocation)
            added.ParentNode.RemoveChild(added)
        End Try
        Return FendeToTests.Values(grid, "CELL_X").Zip(FendeToTests.Values(grid, "CELL_Y"), Function(x, y) CStr(x) & " " & CStr(y)).ToList()
    End Function

    ' Two HRAP cells side by side: each of their 2 x 40 x 40 subcells has its own CELL_X and CELL_Y, and the cell
    ' size saved for the grid (CELL_X times it places a cell) is a subcell's, a 40th of the HRAP cell's 4762.5.
    <Fact>
    Public Sub ModClarkMakeHRAPGrid_SubcellsOfAdjacentHrapCells_HaveTheirOwnIndices()
        Dim cellSize As String = ""
        Dim xy = HrapGrid({New Integer() {10, 20, 0, 0}, New Integer() {11, 20, 100, 0}}, cellSize)
        Assert.Equal(3200, xy.Count)
        Assert.Equal(3200, xy.Distinct().Count())
        Assert.Contains("400 800", xy)
        Assert.Contains("479 839", xy)
        Assert.Equal(CStr(4762.5 / 40), cellSize)
    End Sub

    ' A fresh session with the document open and an empty map after each test.
    Public Sub Dispose() Implements IDisposable.Dispose
        Host.Session.Start()
        Host.Session.OpenDocument(IO.Path.Combine(FendeToTests.Dir, "hms.mxd"))
    End Sub
End Class
