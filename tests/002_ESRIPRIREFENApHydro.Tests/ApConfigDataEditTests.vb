' Runs single ApConfig and GDBHelper routines on data that TestData builds in a shapefile
' workspace of the test's own. TestData.Shapefile takes a field list such as "FROM_NODE:I
' TO_NODE:I" and rows that begin with coordinates and go on with field values. Each test calls one
' routine and reads the result from its return value, a ByRef argument, or the features brought
' back with a search cursor. The shared Started field makes the ApHydroTests start run before
' these tests.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApHydro

' ApConfig's work on a user's data: shapefiles and a dBASE table, each test in a folder of its own.
Public Class ApConfigDataEditTests
    ' ApHydroTests starts the application and loads the configuration that ApConfig's messages need.
    Private Shared ReadOnly Started As New ApHydroTests

    <Fact>
    Public Sub SetFromToNode_JoinsReachesThatMeet_WhenOneReachHasNoLength()
        ' Three reaches: (0,0)-(10,0), then (10,0)-(20,0), then a zero-length one whose start and
        ' end are both (30,0).
        Dim fc As IFeatureClass = TestData.Shapefile(TestData.ShapefileWorkspace(), "Reach", esriGeometryType.esriGeometryPolyline, "FROM_NODE:I TO_NODE:I",
            {New Object() {New Double() {0, 0, 10, 0}}, New Object() {New Double() {10, 0, 20, 0}}, New Object() {New Double() {30, 0, 30, 0}}})
        ' The call returns 0 here even though the third reach has no length.
        Assert.Equal(0L, ApConfig.SetFromToNode(fc))
        Dim cur As IFeatureCursor = fc.Search(Nothing, False)
        Dim first As IFeature = cur.NextFeature()
        Dim second As IFeature = cur.NextFeature()
        ' The second reach starts where the first ends: one node.
        Assert.Equal(CInt(first.Value(fc.FindField("TO_NODE"))), CInt(second.Value(fc.FindField("FROM_NODE"))))
        ' A reach that has length gets two different node numbers, one at each end.
        Assert.NotEqual(CInt(second.Value(fc.FindField("FROM_NODE"))), CInt(second.Value(fc.FindField("TO_NODE"))))
    End Sub

    ' GDBHelper's SetFromToNode cancelled in its progress dialog closes the edit session it opened on the reaches.
    <Fact>
    Public Sub GDBHelperSetFromToNode_Cancelled_ClosesItsEditSession()
        Dim fc As IFeatureClass = TestData.Shapefile(TestData.ShapefileWorkspace(), "Reach", esriGeometryType.esriGeometryPolyline, "FROM_NODE:I TO_NODE:I",
            {New Object() {New Double() {0, 0, 10, 0}}})
        ' The tracker is already cancelled when it is handed to SetFromToNode.
        Dim tracker As New ESRI.ArcGIS.Display.CancelTracker
        tracker.Cancel()
        GDBHelper.SetFromToNode(fc, 0, tracker, Nothing, "")
        ' Once the call returns, the shapefile's workspace must no longer be in an edit session.
        Assert.False(CType(CType(fc, IDataset).Workspace, IWorkspaceEdit).IsBeingEdited())
    End Sub

    <Fact>
    Public Sub GetClosestFeature_GivesTheDistanceOfTheFeatureItReturns()
        ' Two horizontal rivers: one at y = 1 with HYDROID 1, one at y = 3 with HYDROID 3.
        Dim fc As IFeatureClass = TestData.Shapefile(TestData.ShapefileWorkspace(), "River", esriGeometryType.esriGeometryPolyline, "HYDROID:I",
            {New Object() {New Double() {0, 1, 10, 1}, 1}, New Object() {New Double() {0, 3, 10, 3}, 3}})
        Dim dAway As Double = -1
        ' From (5,0) the rivers lie 1 and 3 away, so HYDROID 1 is returned and dAway becomes 1.0,
        ' checked to six decimals.
        Dim nearest As IFeature = ApConfig.GetClosestFeature(New PointClass With {.X = 5, .Y = 0}, fc, 10, dAway)
        Assert.Equal(1, CInt(nearest.Value(fc.FindField("HYDROID"))))
        Assert.Equal(1.0, dAway, 6)
    End Sub

    <Fact>
    Public Sub GetFCFullPath_NamesTheClassByItsDatasetName_NotItsAlias()
        Dim fc As IFeatureClass = TestData.Shapefile(TestData.ShapefileWorkspace(), "Streams", esriGeometryType.esriGeometryPolyline, "HYDROID:I", {})
        ' Gives the class an alias, so a name taken from the alias would come out as "River lines"
        ' instead of "Streams".
        CType(fc, IClassSchemaEdit).AlterAliasName("River lines")
        Dim wks As String = ""
        ' wks goes in empty and is read after the call, so the expected value is the prefix
        ' GetFCFullPath leaves in it plus the dataset name.
        Dim full As String = ApConfig.GetFCFullPath(fc, wks)
        Assert.Equal(wks & "Streams", full)
    End Sub

    <Fact>
    Public Sub CopyTable2FC_CopiesAColumnWhoseNameDiffersOnlyInCase()
        Dim ws As IFeatureWorkspace = TestData.ShapefileWorkspace()
        Dim fc As IFeatureClass = TestData.Shapefile(ws, "Station", esriGeometryType.esriGeometryPoint, "HYDROID:I", {})
        ' The table's column is "HydroID" while the class's field is "HYDROID". It has one row: ID
        ' 42, X 5, Y 7.
        TestData.Layer(ws, "StationPts", Nothing, {"HydroID", "X", "Y"}, {42, 5.0, 7.0})
        Dim tbl As ITable = ws.OpenTable("StationPts")
        ' X and Y name the coordinate columns; the expected 1 matches the table's single row.
        Assert.Equal(1, ApConfig.CopyTable2FC(fc, tbl, True, "X", "Y", Nothing))
        Dim f As IFeature = fc.Search(Nothing, False).NextFeature()
        Assert.Equal(42, CInt(f.Value(fc.FindField("HYDROID"))))
        ' The new point's X is taken from the table's X column.
        Assert.Equal(5.0, CType(f.Shape, IPoint).X)
    End Sub
End Class
