' Builds a 100 by 100 square polygon layer and an empty point class in a new shapefile folder,
' then runs ConstructCirclesDXDY with the numeric arguments 10, 0, 0, 0. The test checks that the
' count passed back by reference equals the number of points actually stored.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApHydro

' The circle centres that the patch tools place over a polygon, and the count they report of them.
Public Class CircleConstructionTests

    <Fact>
    Public Sub ConstructCirclesDXDY_CountsTheCentresItStores()
        Dim dir As String = Nothing
        Dim ws As IFeatureWorkspace = TestData.ShapefileWorkspace(dir)
        Dim patch As IFeatureClass = TestData.Shapefile(ws, "Patch", esriGeometryType.esriGeometryPolygon, "HYDROID:I",
                                                        {New Object() {New Double() {0, 0, 0, 100, 100, 100, 100, 0, 0, 0}}})
        Dim layer As IFeatureLayer = New FeatureLayerClass With {.FeatureClass = patch, .Name = "Patch"}
        Dim centres As IFeatureClass = TestData.Shapefile(ws, "Centres", esriGeometryType.esriGeometryPoint, "FEATUREID:I", {})

        ' Starting at -1 means a call that never sets the count cannot match a real feature count,
        ' which the previous assert requires to be above zero.
        Dim nCircles As Integer = -1
        ApConfig.ConstructCirclesDXDY(layer, centres, 10, 0, 0, 0, IO.Path.Combine(dir, "Circles"), nCircles, 0)
        Assert.True(centres.FeatureCount(Nothing) > 0)
        Assert.Equal(centres.FeatureCount(Nothing), nCircles)
    End Sub

End Class
