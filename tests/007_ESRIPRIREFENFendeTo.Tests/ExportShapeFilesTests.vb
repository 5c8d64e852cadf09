Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.FendeTo

' The geoprocessor's FeatureClassToFeatureClass tool, which Export Shape Files runs.
Public Class ExportShapeFilesTests

    ' Export Shape Files (its layer form accepted): the Subbasin and River layers are copied into the map's raster
    ' location as shapefiles of their names, with their features and fields.
    <Fact>
    Public Sub ExportShapeFiles_CopiesSubbasinAndRiverIntoTheRasterLocation()
        Dim folder As String = FendeToTests.NewFolder()
        Dim layers = {FendeToTests.Shapes("Subbasin", esriGeometryType.esriGeometryPolygon, "HYDROID:I NAME:S", {New Object() {Square(0, 0), 101, "W1"}, New Object() {Square(10, 0), 102, "W2"}}, folder),
                      FendeToTests.Shapes("River", esriGeometryType.esriGeometryPolyline, "HYDROID:I", {New Object() {New Double() {5, 5, 15, 5}, 201}}, folder)}
        Dim rasters As String = FendeToTests.NewFolder()
        ' The map's raster location, set in the started session as the target locations tool sets it.
        Dim seen = FendeToTests.Run("ExportShapeFiles", Sub(f)
                                                            Dim map As String = CType(Host.Session.Application.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument).FocusMap.Name
                                                            ApConfigWork.apProgMgr.SetRasterLocation(HMSConfig.HMSConfigNodeName, rasters, map)
                                                            HmsConfigJoinsTests.OK(f)
                                                        End Sub, layers)
        FendeToTests.AssertSeen(seen, "Subbasin and River shape files successfully created!")
        Assert.Equal({"W1", "W2"}, FendeToTests.Values(IO.Path.Combine(rasters, "Subbasin.shp"), "NAME").Cast(Of String)())
        Assert.Equal({201}, FendeToTests.Values(IO.Path.Combine(rasters, "River.shp"), "HYDROID").Select(Function(v) CInt(v)))
    End Sub
End Class
