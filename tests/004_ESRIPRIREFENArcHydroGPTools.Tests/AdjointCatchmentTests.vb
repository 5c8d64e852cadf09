Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

' Adjoint Catchment run by the start's geoprocessor with drainage lines that have no catchment: their DrainID
' comes from the line below them, two levels deep through the copy of a joined view.
Public Class AdjointCatchmentTests

    ' Catchments 21, 24, 26 drain to 25: 21's line 11 through line 13 (no catchment, level 1), 26's line 16 through
    ' lines 17 and 18 (no catchment, level 2), 24's line 14 directly; 25's adjoint catchment is the three of them.
    <Fact>
    Public Sub AdjointCatchment_TakesTheDrainIDOfLinesWithoutCatchmentTwoLevelsDown()
        Dim dir As String = ConfigurationTests.Data()
        Dim ws As IFeatureWorkspace = ArcHydroGPToolsTests.Open(dir)
        Shapefile(ws, "DrainageLine", esriGeometryType.esriGeometryPolyline, "GRIDID:I HYDROID:I NEXTDOWNID:I DRAINID:I",
                  {New Object() {New Double() {5, 25, 10, 20}, 1, 11, 13}, New Object() {New Double() {10, 20, 15, 10}, 3, 13, 15},
                   New Object() {New Double() {25, 15, 15, 10}, 4, 14, 15}, New Object() {New Double() {15, 10, 15, 0}, 5, 15, -1},
                   New Object() {New Double() {15, 25, 15, 22}, 6, 16, 17}, New Object() {New Double() {15, 22, 15, 18}, 7, 17, 18},
                   New Object() {New Double() {15, 18, 15, 10}, 8, 18, 15}})
        Shapefile(ws, "Catchment", esriGeometryType.esriGeometryPolygon, "GRIDID:I HYDROID:I NEXTDOWNID:I",
                  {New Object() {Square(0, 20), 1, 21}, New Object() {Square(20, 10), 4, 24}, New Object() {Square(10, 0), 5, 25}, New Object() {Square(10, 20), 6, 26}})
        Host.Session.Start()
        Dim text As String = String.Join(vbLf, ConfigurationTests.Run("AdjointCatchment", dir, "{0}\DrainageLine.shp", "{0}\Catchment.shp", "{0}\AdjCat.shp"))
        Assert.EndsWith("Succeeded (AdjointCatchment).", text)
        Dim adj As List(Of Object()) = ArcHydroGPToolsTests.Rows(dir, "AdjCat", "DRAINID", "Shape")
        Assert.Equal({"25"}, adj.Select(Function(r) CStr(r(0))))
        Assert.Equal(300.0, CType(adj.Single()(1), IArea).Area, 6)
    End Sub

End Class
