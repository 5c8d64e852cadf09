Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApHydro

' RemoveZeroLengthLines, the clean-up that drainage line processing runs on its lines, on a file geodatabase class
' (which has Shape_Length) made in a folder of the test's own.
Public Class ZeroLengthLineTests
    <Fact>
    Public Sub AZeroLengthLineWithoutNextDownID_LeavesNoLineFlowingIntoARemovedOne()
        Dim gdb As String = IO.Path.Combine(IO.Path.GetTempPath(), "zll002_" & Guid.NewGuid().ToString("N"), "AH.gdb")
        IO.Directory.CreateDirectory(gdb)
        Dim ws As IFeatureWorkspace = CType(New FileGDBWorkspaceFactoryClass().OpenFromFile(gdb, 0), IFeatureWorkspace)
        ' An outlet's zero-length line with no NEXTDOWNID yet (2), then line 1 flowing through the zero-length line 3
        ' into line 4.
        Dim fc As IFeatureClass = TestData.Shapefile(ws, "DrainageLine", esriGeometryType.esriGeometryPolyline, "HYDROID:I NEXTDOWNID:I FROM_NODE:I TO_NODE:I",
                                                     {New Object() {New Double() {50, 50, 50, 50}, 2, DBNull.Value, 9, 9},
                                                      New Object() {New Double() {0, 0, 10, 0}, 1, 3, 1, 2},
                                                      New Object() {New Double() {10, 0, 10, 0}, 3, 4, 2, 4},
                                                      New Object() {New Double() {10, 0, 20, 0}, 4, -1, 4, 5}})

        ArcHydroOp.RemoveZeroLengthLines(fc, 0.000000000001)

        Dim qf As IQueryFilter = New QueryFilterClass With {.WhereClause = "HYDROID = 1"}
        Dim upstream As IFeature = fc.Search(qf, False).NextFeature()
        Dim nextDown As Integer = CInt(upstream.Value(fc.FindField("NEXTDOWNID")))
        qf.WhereClause = "HYDROID = " & nextDown
        Assert.Equal(1, fc.FeatureCount(qf))
    End Sub
End Class
