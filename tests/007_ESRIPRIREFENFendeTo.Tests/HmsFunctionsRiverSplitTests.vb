Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework

' The river split and merge of HMSFunctions as Delineate Batch Points and River Merge reach them: each command run as
' the start clicks it, its layer form accepted, on data made here.
Public Class HmsFunctionsRiverSplitTests
    Implements IDisposable

    ' A 2 x 2 ESRI ASCII grid of cells of 500 from (0, 0) in the folder given, the values row by row from the north.
    Private Shared Function Grid(ByVal folder As String, ByVal name As String, ByVal values As String) As String
        Dim path As String = IO.Path.Combine(folder, name & ".asc")
        IO.File.WriteAllText(path, "ncols 2" & vbLf & "nrows 2" & vbLf & "xllcorner 0" & vbLf & "yllcorner 0" & vbLf & "cellsize 500" & vbLf & "NODATA_value -9999" & vbLf & values & vbLf)
        Return path
    End Function

    ' Delineate Batch Points: a batch point away from the river, in a cell that 3 cells drain into (fewer than the
    ' configured 10), is not split: it is not counted as processed and is marked failed (BATCHDONE -1), so it is not
    ' taken as done.
    <Fact>
    Public Sub BatchPointsDelineate_AtAPointWithTooFewDrainingCells_CountsItNotDone()
        Dim d As String = FendeToTests.NewFolder()
        Dim batch = FendeToTests.Shapes("BatchPoint", esriGeometryType.esriGeometryPoint, "HYDROID:I NAME:S DESCRIPT:S BATCHDONE:I SNAPON:I",
                                        {New Object() {New Double() {100, 900}, 1, "P1", "P1", 0, 0}}, d)
        Dim layers = {FendeToTests.Shapes("Subbasin", esriGeometryType.esriGeometryPolygon, "HYDROID:I", {New Object() {New Double() {0, 0, 0, 1000, 1000, 1000, 1000, 0, 0, 0}, 101}}, d),
                      FendeToTests.Shapes("River", esriGeometryType.esriGeometryPolyline, "HYDROID:I DRAINID:I NEXTDOWNID:I FROM_NODE:I TO_NODE:I",
                                          {New Object() {New Double() {600, 250, 950, 250}, 201, 101, -1, 1, 2}}, d),
                      FendeToTests.Shapes("ProjectPoint", esriGeometryType.esriGeometryPoint, "HYDROID:I", {New Object() {New Double() {950, 250}, 901}}, d),
                      batch,
                      Grid(d, "FlowDirGrid", "1 4" & vbLf & "1 1"), Grid(d, "FlowAccGrid", "3 0" & vbLf & "0 40"), Grid(d, "StreamLink", "-9999 -9999" & vbLf & "-9999 1")}
        Dim seen = FendeToTests.Run("BatchPointsDelineate", AddressOf HmsConfigJoinsTests.OK, layers)
        FendeToTests.AssertSeen(seen, "A minimum of 10 cells is required to flow into the selected point")
        FendeToTests.AssertSeen(seen, "0 batch point(s) processed from 1 point(s)")
        Assert.Equal(-1, CInt(FendeToTests.Values(batch, "BATCHDONE")(0)))
    End Sub

    ' River Merge of two connected rivers (shapefiles) while the user edits them: the merge leaves the user's edit
    ' session open.
    <Fact>
    Public Sub RiverMerge_InTheUsersEditSession_LeavesTheSessionOpen()
        Dim d As String = FendeToTests.NewFolder()
        Dim rivers = FendeToTests.Shapes("River", esriGeometryType.esriGeometryPolyline, "HYDROID:I NEXTDOWNID:I DRAINID:I FROM_NODE:I TO_NODE:I",
                                         {New Object() {New Double() {100, 500, 1000, 500}, 201, 202, 101, 1, 2},
                                          New Object() {New Double() {1000, 500, 1600, 500}, 202, -1, 102, 2, 3}}, d)
        Dim layers = {rivers,
                      FendeToTests.Shapes("ProjectPoint", esriGeometryType.esriGeometryPoint, "HYDROID:I TYPE:I", {New Object() {New Double() {1600, 500}, 901, 0}}, d),
                      FendeToTests.Shapes("Subbasin", esriGeometryType.esriGeometryPolygon, "HYDROID:I", {New Object() {New Double() {0, 0, 0, 1000, 2000, 1000, 2000, 0, 0, 0}, 101}}, d)}
        Dim state As esriEditState = esriEditState.esriStateNotEditing
        FendeToTests.Run("RiverMerge", Sub(f)
                                           If f.GetType().Name = "frmInputs" Then
                                               Dim m As IMap = Host.Session.Document.FocusMap
                                               Dim river = CType(Enumerable.Range(0, m.LayerCount).Select(Function(i) m.Layer(i)).First(Function(l) l.Name = "River"), IFeatureLayer)
                                               CType(river, IFeatureSelection).SelectFeatures(Nothing, esriSelectionResultEnum.esriSelectionResultNew, False)
                                               ApConfigWork.Editor.StartEditing(CType(river.FeatureClass, IDataset).Workspace)
                                           End If
                                           HmsConfigJoinsTests.OK(f)
                                       End Sub, layers)
        state = ApConfigWork.Editor.EditState
        If state = esriEditState.esriStateEditing Then ApConfigWork.Editor.StopEditing(False)
        Assert.Equal({"202"}, FendeToTests.Values(rivers, "HYDROID").Select(Function(v) CStr(v)))
        Assert.Equal(esriEditState.esriStateEditing, state)
    End Sub

    ' Check Data of a river, a subbasin, a centroid and a project point while the user edits them: the check, which
    ' edits nothing, leaves the user's edit session open.
    <Fact>
    Public Sub HMSCheckData_InTheUsersEditSession_LeavesTheSessionOpen()
        Dim d As String = FendeToTests.NewFolder()
        Dim layers = {FendeToTests.Shapes("River", esriGeometryType.esriGeometryPolyline, "NAME:S HYDROID:I DRAINID:I TO_NODE:I", {New Object() {New Double() {0, 8, 10, 5}, "R1", 201, 101, 2}}, d),
                      FendeToTests.Shapes("Subbasin", esriGeometryType.esriGeometryPolygon, "NAME:S HYDROID:I", {New Object() {New Double() {0, 0, 0, 10, 10, 10, 10, 0, 0, 0}, "W1", 101}}, d),
                      FendeToTests.Shapes("Centroid", esriGeometryType.esriGeometryPoint, "DRAINID:I", {New Object() {New Double() {5, 5}, 101}}, d),
                      FendeToTests.Shapes("ProjectPoint", esriGeometryType.esriGeometryPoint, "NAME:S HYDROID:I TYPE:I", {New Object() {New Double() {10, 5}, "P1", 901, 0}}, d)}
        Dim seen = FendeToTests.Run("HMSCheckData", Sub(f)
                                                        If f.GetType().Name = "frmInputs" AndAlso ApConfigWork.Editor.EditState <> esriEditState.esriStateEditing Then ApConfigWork.Editor.StartEditing(CType(New ESRI.ArcGIS.DataSourcesFile.ShapefileWorkspaceFactoryClass().OpenFromFile(d, 0), IWorkspace))
                                                        HmsConfigJoinsTests.OK(f)
                                                    End Sub, layers)
        Dim state As esriEditState = ApConfigWork.Editor.EditState
        If state = esriEditState.esriStateEditing Then ApConfigWork.Editor.StopEditing(False)
        FendeToTests.AssertSeen(seen, "LogFile=")
        Assert.Equal(esriEditState.esriStateEditing, state)
    End Sub

    ' A fresh session with the document open and an empty map after each test.
    Public Sub Dispose() Implements IDisposable.Dispose
        Host.Session.Start()
        Host.Session.OpenDocument(IO.Path.Combine(FendeToTests.Dir, "hms.mxd"))
    End Sub
End Class
