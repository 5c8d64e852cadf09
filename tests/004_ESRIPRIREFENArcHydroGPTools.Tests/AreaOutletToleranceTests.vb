Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

' Store Area Outlets by Drainage Point on data whose unit is not the unit of the search tolerance the user gives.
Public Class AreaOutletToleranceTests

    Private Const Feet As String = "PROJCS[""Test_Feet"",GEOGCS[""GCS_North_American_1983"",DATUM[""D_North_American_1983"",SPHEROID[""GRS_1980"",6378137.0,298.257222101]],PRIMEM[""Greenwich"",0.0],UNIT[""Degree"",0.0174532925199433]],PROJECTION[""Transverse_Mercator""],PARAMETER[""False_Easting"",500000.0],PARAMETER[""False_Northing"",0.0],PARAMETER[""Central_Meridian"",-93.0],PARAMETER[""Scale_Factor"",0.9996],PARAMETER[""Latitude_Of_Origin"",0.0],UNIT[""Foot"",0.3048]]"

    ' Each drainage point lies 2 feet from its junction; a tolerance of 1 meter is 3.28 feet and reaches it.
    <Fact>
    Public Sub ToleranceInMeters_OnDataInFeet_ReachesTheJunctionsWithinIt()
        Dim made As String = IO.Path.Combine(IO.Path.GetTempPath(), "outletfeet_" & Guid.NewGuid().ToString("N"))
        Dim dir As String = made & "_run"
        IO.Directory.CreateDirectory(made)
        IO.Directory.CreateDirectory(dir)
        Dim ws As IFeatureWorkspace = ArcHydroGPToolsTests.Open(made)
        Shapefile(ws, "Area", esriGeometryType.esriGeometryPolygon, "HYDROID:I JUNCTIONID:I", {New Object() {Square(0, 0), 101, -1}, New Object() {Square(10, 0), 102, -1}})
        Shapefile(ws, "HydroJunction", esriGeometryType.esriGeometryPoint, "HYDROID:I", {New Object() {New Double() {10, 5}, 301}, New Object() {New Double() {20, 5}, 302}})
        Shapefile(ws, "DrainagePoint", esriGeometryType.esriGeometryPoint, "HYDROID:I DRAINID:I", {New Object() {New Double() {8, 5}, 401, 101}, New Object() {New Double() {18, 5}, 402, 102}})
        ' The classes are read from a copy with their .prj files, as the made ones keep the unit they were made with.
        Array.ForEach(IO.Directory.GetFiles(made), Sub(f) IO.File.Copy(f, IO.Path.Combine(dir, IO.Path.GetFileName(f))))
        Array.ForEach({"Area", "HydroJunction", "DrainagePoint"}, Sub(n) IO.File.WriteAllText(IO.Path.Combine(dir, n & ".prj"), Feet))
        Host.Session.Start()
        Dim lines As List(Of String) = ConfigurationTests.Run("StoreAreaOutletsbyDrainagePoint", dir, "{0}\Area.shp", "{0}\HydroJunction.shp", "{0}\DrainagePoint.shp", "1 Meters")
        Assert.True(lines.Last() = "Succeeded (StoreAreaOutletsbyDrainagePoint).", String.Join(vbLf, lines))
        Assert.Equal({301, 302}, ArcHydroGPToolsTests.Rows(dir, "Area", "JUNCTIONID").Select(Function(r) CInt(r(0))))
    End Sub

End Class
