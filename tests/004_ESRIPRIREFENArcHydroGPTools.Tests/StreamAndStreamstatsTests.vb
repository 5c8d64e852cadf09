' Profiles a line over a small grid and checks that the line is then marked as done. The test
' writes a one-row grid with its projection file, a global data folder with a HUC polygon, the
' input line layer (ISDONE 0) and an empty output class. It then loads the configuration, points
' the function's data paths at those folders, and wraps both classes as tagged layers before
' calling the profiling step.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework

' Jobs of 004 (stream and Streamstats tools, terrain profile) run on small shapefiles and grids each test makes.
Public Class StreamAndStreamstatsTests

    ' The terrain profile marks each line it profiled as done (ISDONE 1), so that the next run, which reads only the
    ' lines not done, does not profile them again. (Its profiling step runs here on the two layers as the function
    ' resolves them.)
    <Fact>
    Public Sub TerrainProfile_MarksTheLinesItProfiledAsDone()
        Dim dir As String = ConfigurationTests.Data()
        ' Six cells of size 5 span x 0 to 30 in a single row from y 0 to 5, so the line from (1,
        ' 2) to (29, 2) lies over cells whose values fall from 15 to 5.
        IO.File.WriteAllText(IO.Path.Combine(dir, "Dem.asc"), "ncols 6" & vbLf & "nrows 1" & vbLf & "xllcorner 0" & vbLf & "yllcorner 0" & vbLf &
                             "cellsize 5" & vbLf & "NODATA_value -9999" & vbLf & "15 13 11 9 7 5" & vbLf)
        ' The grid's .prj holds the same projection as the line, so the grid and the line share
        ' one spatial reference.
        IO.File.WriteAllText(IO.Path.Combine(dir, "Dem.prj"), Utm)
        Dim globalDir As String = IO.Path.Combine(dir, "Global")
        IO.Directory.CreateDirectory(globalDir)
        TestData.Layer(ArcHydroGPToolsTests.Open(globalDir), "HUCPoly", esriGeometryType.esriGeometryPolygon, {"Name$"}, {TestData.Square(0, 0, 30), "H1"})
        Dim sr As ISpatialReference = New SpatialReferenceEnvironmentClass().CreateESRISpatialReferenceFromPRJ(Utm)
        Dim profile As IGeometry = ConfigurationTests.Line(1, 2, 29, 2)
        profile.SpatialReference = sr
        Dim ws As IFeatureWorkspace = ArcHydroGPToolsTests.Open(dir)
        TestData.Layer(ws, "ProfileLine", esriGeometryType.esriGeometryPolyline, {"HYDROID", "ISDONE"}, {profile, 1, 0})
        ' The output class has only a Shape field, with Z and M values in the line's spatial
        ' reference, so it can receive the profiled 3D line.
        Dim flds As IFieldsEdit = New FieldsClass
        Dim gd As IGeometryDefEdit = New GeometryDefClass
        gd.GeometryType_2 = esriGeometryType.esriGeometryPolyline
        gd.HasZ_2 = True
        gd.HasM_2 = True
        gd.SpatialReference_2 = sr
        Dim shp As IFieldEdit = New FieldClass
        shp.Name_2 = "Shape" : shp.Type_2 = esriFieldType.esriFieldTypeGeometry : shp.GeometryDef_2 = CType(gd, IGeometryDef)
        flds.AddField(shp)
        ws.CreateFeatureClass("Profile", flds, Nothing, Nothing, esriFeatureType.esriFTSimple, "Shape", "")
        Host.Session.Start()
        ' The configuration is initialised only if it has not been loaded already, so a session
        ' that loaded it earlier keeps what it has.
        If Not ESRI.PRIREFEN.ArcHydroGPTools.ApConfig.XMLLoaded("ArcHydroTools.xml") Then ESRI.PRIREFEN.ArcHydroGPTools.ApConfig.initConfig("ArcHydroTools.xml", False, "Ap", 0, "")
        ' The paths are passed with backslashes, as the other tests pass theirs.
        ApConfigWork.apProgMgr.SetFunctionParam("ArcHydroTools", "GlobalPointDelineation", "DataPath", dir.Replace("/", "\"))
        ApConfigWork.apProgMgr.SetFunctionParam("ArcHydroTools", "GlobalPointDelineation", "GlobalDataPath", globalDir.Replace("/", "\"))
        Dim layers As New ApLayers
        For Each tag As String In {"ProfileLineIn", "ProfileLineOut"}
            Dim l As ApLayer = layers.Create(tag, tag = "ProfileLineIn")
            l.pLayer = New FeatureLayerClass With {.FeatureClass = ws.OpenFeatureClass(If(tag = "ProfileLineIn", "ProfileLine", "Profile"))}
            layers.Add(l, l.TagName)
        Next
        Dim messages As New GPMessagesClass
        ESRI.PRIREFEN.ArcHydroGPTools.AHTerrainProfile.DoZProfileR(layers, "ArcHydroTools", True, IO.Path.Combine(dir, "p.jpg"), IO.Path.Combine(dir, "p.xml"), Nothing, messages)
        ' Exactly one profile row shows that the single undone line was profiled once.
        Assert.Single(ArcHydroGPToolsTests.Rows(dir, "Profile", "Shape"))
        Assert.Equal(1, CInt(ArcHydroGPToolsTests.Rows(dir, "ProfileLine", "ISDONE").Single()(0)))
    End Sub

    ''' <summary>
    ''' This projected system is used both for the grid's .prj file and for the profile line's
    ''' spatial reference.
    ''' </summary>
    Private Const Utm As String = "PROJCS[""NAD_1983_UTM_Zone_15N"",GEOGCS[""GCS_North_American_1983"",DATUM[""D_North_American_1983"",SPHEROID[""GRS_1980"",6378137.0,298.257222101]],PRIMEM[""Greenwich"",0.0],UNIT[""Degree"",0.0174532925199433]],PROJECTION[""Transverse_Mercator""],PARAMETER[""False_Easting"",500000.0],PARAMETER[""False_Northing"",0.0],PARAMETER[""Central_Meridian"",-93.0],PARAMETER[""Scale_Factor"",0.9996],PARAMETER[""Latitude_Of_Origin"",0.0],UNIT[""Meter"",1.0]]"
End Class
