Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

' The Generate ICPR functions on classes that sit outside a feature dataset, and Mosaic Floodplains'
' failure reported as an error.
Partial Public Class GeoICPRTests

    ' Generate ICPR Basin as in GenerateICPRBasin_MakesABasinOfEachGroupBasinWithItsNode, with every class in the
    ' geodatabase itself: the node TYPE field's domain is taken from the geodatabase and the basins are made.
    <Fact>
    Public Sub GenerateICPRBasin_WithClassesOutsideAFeatureDataset_MakesTheBasins()
        Dim fd As IFeatureDataset = Nothing
        Dim gdb As String = Geodatabase(fd)
        Dim ws As IFeatureWorkspace = CType(fd.Workspace, IFeatureWorkspace)
        IO.File.WriteAllText(IO.Path.Combine(gdb, "FlowDir.asc"), "ncols 4" & vbLf & "nrows 2" & vbLf & "xllcorner 0" & vbLf & "yllcorner 0" & vbLf &
                             "cellsize 1" & vbLf & "NODATA_value -9999" & vbLf & "1 1 1 1" & vbLf & "1 1 1 1" & vbLf)
        Layer(ws, "ICPRNode", esriGeometryType.esriGeometryPoint, {"HYDROID", "NAME$", "TYPE"}, {Pt(1, 1), 41, "SA41", 1}, {Pt(3, 1), 42, "SA42", 1}, {Pt(5, 1), 43, "SA43", 1})
        Layer(ws, "ICPRLink", esriGeometryType.esriGeometryPolyline, {"HYDROID", "NAME$", "TYPE"}, {Line(1, 1, 3, 1), 51, "W51", 1})
        Layer(ws, "GroupBasin", esriGeometryType.esriGeometryPolygon, {"HYDROID"}, {Square(0, 0, 2), 1}, {Square(2, 0, 2), 2})
        Layer(ws, "Catchment", esriGeometryType.esriGeometryPolygon, {"HYDROID", "GROUPID", "ISTERMINAL"}, {Square(0, 0, 2), 61, 1, 1})
        Layer(ws, "PreferentialLink", esriGeometryType.esriGeometryPolyline, {"FEATUREID1", "FEATUREID2"}, {Line(1, 1, 3, 1), 61, 62})
        Layer(ws, "ICPRBasin", esriGeometryType.esriGeometryPolygon, {"HYDROID", "NAME$"}, {Square(9, 9, 1), 99, "OLD"})
        Dim lines As List(Of String) = Run("GenerateICPRBasin", IO.Path.Combine(gdb, "ICPRNode"), IO.Path.Combine(gdb, "ICPRLink"), IO.Path.Combine(gdb, "GroupBasin"),
                                           IO.Path.Combine(gdb, "Catchment"), IO.Path.Combine(gdb, "PreferentialLink"), IO.Path.Combine(gdb, "FlowDir.asc"), IO.Path.Combine(gdb, "ICPRBasin"))
        Assert.Equal("Succeeded (GenerateICPRBasin).", lines.Last())
        Assert.Equal({"BSA41", "BSA42"}, Values(fd, "ICPRBasin", "NAME").Select(Function(r) CStr(r(0))))
    End Sub

    ' Generate ICPR Node as in GenerateICPRNode_OnAFeatureDataset_MakesANodeForEachSeedButStructures, with both
    ' classes in the geodatabase itself.
    <Fact>
    Public Sub GenerateICPRNode_WithClassesOutsideAFeatureDataset_MakesTheNodes()
        Dim fd As IFeatureDataset = Nothing
        Dim gdb As String = Geodatabase(fd)
        Dim ws As IFeatureWorkspace = CType(fd.Workspace, IFeatureWorkspace)
        Layer(ws, "ICPRSeedPoint", esriGeometryType.esriGeometryPoint, {"TYPE$"}, {Pt(1, 1), "STAGE/AREA"}, {Pt(2, 2), "WEIR"}, {Pt(3, 3), "MANHOLE"})
        Layer(ws, "ICPRNode", esriGeometryType.esriGeometryPoint, {"HYDROID", "ISINCLUDED", "NAME$", "TYPE"}, {Pt(9, 9), 99, 1, "OLD", 1})
        Dim lines As List(Of String) = Run("GenerateICPRNode", IO.Path.Combine(gdb, "ICPRSeedPoint"), "", IO.Path.Combine(gdb, "ICPRNode"))
        Assert.Equal({"2 ICPR Node feature(s) created based on Seed Point features.", "Succeeded (GenerateICPRNode)."}, lines.Skip(lines.Count - 2))
        Assert.Equal({"SA", "MH"}, Values(fd, "ICPRNode", "NAME").Select(Function(r) CStr(r(0)).Substring(0, 2)))
    End Sub

    ' Mosaic Floodplains stops at the host's mosaic dataset tool (not in the stand-in): the run fails.
    <Fact>
    Public Sub MosaicFloodplains_StoppedAtTheMosaicDatasetTool_Fails()
        Dim dir As String = Data()
        Layer(Open(dir), "ICPRFloodPlain", esriGeometryType.esriGeometryPolygon, {"TSTYPEDESC$", "RASTERPATH$", "DEPTHRASTERPATH$"},
              {Square(0, 0, 2), "ELEVATION_100YR_3DAY_VAL", IO.Path.Combine(dir, "RawDEM.asc"), IO.Path.Combine(dir, "RawDEM.asc")})
        Dim lines As List(Of String) = Run("MosaicFloodplains", IO.Path.Combine(dir, "ICPRFloodPlain.shp"))
        Assert.Equal("Failed to execute (MosaicFloodplains).", lines.Last())
    End Sub
End Class
