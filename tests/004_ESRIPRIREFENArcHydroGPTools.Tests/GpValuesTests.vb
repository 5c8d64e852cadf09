Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.PRIREFEN.ArcHydroGPTools

' Jobs of 004 given keywords of a boolean parameter, a linear unit, a raster layer, a list of values, or using the
' host's tools the stand-in's geoprocessor runs (feature dataset, spatial join, statistics on a joined layer, selection
' by location), run as the host's geoprocessor runs them on data each test makes.
Public Class GpValuesTests

    ' Overwrite (OVERWRITE_YES) gives the rows that had a HydroID new ones as well.
    <Fact>
    Public Sub AssignHydroID_WithOverwrite_GivesRowsWithAnIDNewOnes()
        Dim dir As String = NewFolder()
        Shapefile(ArcHydroGPToolsTests.Open(dir), "Cat", esriGeometryType.esriGeometryPolygon, "HYDROID:I", {New Object() {Square(0, 0), 7}, New Object() {Square(10, 0), 8}})
        Dim lines As List(Of String) = Run("AssignHydroID", dir, "{0}\Cat.shp", "OVERWRITE_YES")
        Assert.Equal("Succeeded (AssignHydroID).", lines.Last())
        Dim ids As List(Of Integer) = ArcHydroGPToolsTests.Rows(dir, "Cat", "HYDROID").Select(Function(r) CInt(r(0))).ToList()
        Assert.DoesNotContain(7, ids)
        Assert.DoesNotContain(8, ids)
        Assert.Equal(2, ids.Distinct().Count())
    End Sub

    ' A view whose where clause selects none of its rows (made by the host's MakeFeatureLayer) gives no row a new
    ' HydroID, not every row of its feature class.
    <Fact>
    Public Sub AssignHydroID_OnAViewSelectingNoRow_LeavesTheRowsOfItsClass()
        Dim dir As String = NewFolder()
        Shapefile(ArcHydroGPToolsTests.Open(dir), "Cat", esriGeometryType.esriGeometryPolygon, "HYDROID:I", {New Object() {Square(0, 0), 7}, New Object() {Square(10, 0), 8}})
        Dim lines As List(Of String) = Run("AssignHydroID", dir, View(dir, "Cat", "HYDROID = 9"), "OVERWRITE_YES")
        Assert.Equal({7, 8}, ArcHydroGPToolsTests.Rows(dir, "Cat", "HYDROID").Select(Function(r) CInt(r(0))))
        Assert.True(lines.Last() = "Succeeded (AssignHydroID).", String.Join(vbLf, lines))
    End Sub

    ' The same for Assign Unique ID: a view selecting none of its rows gives no row a new ID.
    <Fact>
    Public Sub AssignUniqueID_OnAViewSelectingNoRow_LeavesTheRowsOfItsClass()
        Dim dir As String = NewFolder()
        Shapefile(ArcHydroGPToolsTests.Open(dir), "Cat", esriGeometryType.esriGeometryPolygon, "UNIQUEID:I", {New Object() {Square(0, 0), 7}, New Object() {Square(10, 0), 8}})
        Dim lines As List(Of String) = Run("AssignUniqueID", dir, View(dir, "Cat", "UNIQUEID = 9"), "UNIQUEID", "true")
        Assert.Equal({7, 8}, ArcHydroGPToolsTests.Rows(dir, "Cat", "UNIQUEID").Select(Function(r) CInt(r(0))))
        Assert.True(lines.Last() = "Succeeded (AssignUniqueID).", String.Join(vbLf, lines))
    End Sub

    ' Overwrite groups catchments that already belong to a group into one new group.
    <Fact>
    Public Sub GroupSelectedCatchments_WithOverwrite_RegroupsGroupedCatchments()
        Dim dir As String = NewFolder()
        Shapefile(ArcHydroGPToolsTests.Open(dir), "Cat", esriGeometryType.esriGeometryPolygon, "HYDROID:I GROUPID:I", {New Object() {Square(0, 0), 1, 7}, New Object() {Square(10, 0), 2, 7}})
        Assert.Equal("Succeeded (GroupSelectedCatchments).", Run("GroupSelectedCatchments", dir, "{0}\Cat.shp", "OVERWRITE_YES").Last())
        Dim groups As List(Of Integer) = ArcHydroGPToolsTests.Rows(dir, "Cat", "GROUPID").Select(Function(r) CInt(r(0))).ToList()
        Assert.NotEqual(7, groups(0))
        Assert.Equal(groups(0), groups(1))
    End Sub

    ' Each area takes the junction nearest to its drainage point within the search tolerance ("1 Meters").
    <Fact>
    Public Sub StoreAreaOutletsbyDrainagePoint_StoresTheJunctionWithinTheTolerance()
        Dim dir As String = Outlets()
        Dim lines As List(Of String) = Run("StoreAreaOutletsbyDrainagePoint", dir, "{0}\Area.shp", "{0}\HydroJunction.shp", "{0}\DrainagePoint.shp", "1 Meters")
        Assert.True(lines.Last() = "Succeeded (StoreAreaOutletsbyDrainagePoint).", String.Join(vbLf, lines))
        Assert.Equal({301, 302}, ArcHydroGPToolsTests.Rows(dir, "Area", "JUNCTIONID").Select(Function(r) CInt(r(0))))
    End Sub

    ' The method's keywords are taken; it then needs the junctions in a geometric network, which the stand-in has not,
    ' and stops at its own message.
    <Fact>
    Public Sub StoreAreaOutletsbyJunctionIntersect_TakesItsKeywords_ThenNeedsAGeometricNetwork()
        Dim dir As String = Outlets()
        Dim lines As List(Of String) = Run("StoreAreaOutletsbyJunctionIntersect", dir, "{0}\Area.shp", "{0}\HydroJunction.shp", "OUTLETINAREA_YES", "OUTLETNEARBOUNDARY_YES", "1 Meters", "COMPAREUPDOWN_NO", "CHECKEDGESINAREA_NO")
        Assert.Equal({"ERROR 2: Could not get the selection set for Area.", "Failed to execute (StoreAreaOutletsbyJunctionIntersect)."}, lines.Skip(1))
    End Sub

    ' Five slices of the 3D line from its lowest to its highest point, and one more of the extrusion (1) above it.
    <Fact>
    Public Sub ElevationWidthAreaCharacterization_WritesTheSlicesOfTheLine()
        Dim dir As String = NewFolder()
        Line3D(dir, "L3D", 81, {5, 35, 9}, {15, 25, 6}, {15, 5, 2})
        Dim lines As List(Of String) = Run("ElevationWidthAreaCharacterization", dir, "{0}\L3D.shp", "{0}\EWA.dbf", "1", "5", "#", "1", "OVERWRITE_YES")
        Assert.Equal("Succeeded (ElevationWidthAreaCharacterization).", lines.Last())
        Dim r As List(Of Object()) = ArcHydroGPToolsTests.Rows(dir, "EWA", "FEATUREID", "BOTTOMELEV", "TOPELEV")
        Assert.Equal(7, r.Count)
        Assert.Equal({81.0, 2.0, 10.0}, {CDbl(r(0)(0)), CDbl(r(0)(1)), CDbl(r.Last()(2))})
    End Sub

    ' A line class given by its path is copied and each line extended at both ends by the distance.
    <Fact>
    Public Sub ExtendLines_ExtendsTheLinesOfAPathByTheDistance()
        Dim dir As String = NewFolder()
        Shapefile(ArcHydroGPToolsTests.Open(dir), "Extra", esriGeometryType.esriGeometryPolyline, "HydroID:I", {New Object() {New Double() {2, 2, 8, 8}, 161}})
        Assert.Equal("Succeeded (ExtendLines).", Run("ExtendLines", dir, "{0}\Extra.shp", "All", "5 Meters", "{0}\ExtLines.shp").Last())
        Dim line As IPolyline = CType(ArcHydroGPToolsTests.Rows(dir, "ExtLines", "Shape").Single()(0), IPolyline)
        Assert.Equal(Math.Sqrt(72) + 10, line.Length, 6)
    End Sub

    ' A copy that fails (the output's folder is not there) is the tool's error, not a success without output.
    <Fact>
    Public Sub ExtendLines_ReportsAFailedCopyAsAnError()
        Dim dir As String = NewFolder()
        Shapefile(ArcHydroGPToolsTests.Open(dir), "Extra", esriGeometryType.esriGeometryPolyline, "HydroID:I", {New Object() {New Double() {2, 2, 8, 8}, 161}})
        Dim lines As List(Of String) = Run("ExtendLines", dir, "{0}\Extra.shp", "All", "5 Meters", "{0}\NoSuch\ExtLines.shp")
        Assert.Matches("^ERROR 2: Copy to .*ExtLines\.shp failed\.$", lines(lines.Count - 2))
        Assert.Equal("Failed to execute (ExtendLines).", lines.Last())
    End Sub

    ' The suitability raster gives the spatial reference; the patches are then sized by the host's zonal statistics,
    ' a Spatial Analyst tool the stand-in refuses.
    <Fact>
    Public Sub CreateUnitPatchByNearNeighborMethod_EndsAtTheHostsZonalStatistics()
        Dim dir As String = NewFolder()
        Dim ws As IFeatureWorkspace = ArcHydroGPToolsTests.Open(dir)
        Shapefile(ws, "FPM", esriGeometryType.esriGeometryPolygon, "ZoneID:I ValueSum:D IsValid:I", {New Object() {Square(0, 0), 1, 5.0, 1}, New Object() {Square(10, 0), 2, 3.0, 1}})
        Shapefile(ws, "FP", esriGeometryType.esriGeometryPolygon, "ZoneID:I", {New Object() {Square(0, 0), 1}, New Object() {Square(10, 0), 2}})
        Shapefile(ws, "CPP", esriGeometryType.esriGeometryPoint, "ZoneID:I", {New Object() {New Double() {5, 5}, 1}, New Object() {New Double() {15, 5}, 2}})
        Dem(dir)
        Dim text As String = String.Join(vbLf, Run("CreateUnitPatchByNearNeighborMethod", dir, "{0}\FPM.shp", "{0}\FP.shp", "{0}\CPP.shp", "{0}\Dem.asc", "1", "{0}\UnitPatch.shp"))
        Assert.Contains("The geoprocessing tool ZonalStatisticsAsTable_sa is not available.", text)
    End Sub

    ' A threshold that is not above zero is refused before the patches are sized.
    <Fact>
    Public Sub CreateUnitPatchByNearNeighborMethod_StopsAtAThresholdOfZero()
        Dim dir As String = NewFolder()
        Dim ws As IFeatureWorkspace = ArcHydroGPToolsTests.Open(dir)
        Shapefile(ws, "FPM", esriGeometryType.esriGeometryPolygon, "ZoneID:I ValueSum:D IsValid:I", {New Object() {Square(0, 0), 1, 5.0, 1}})
        Shapefile(ws, "FP", esriGeometryType.esriGeometryPolygon, "ZoneID:I", {New Object() {Square(0, 0), 1}})
        Shapefile(ws, "CPP", esriGeometryType.esriGeometryPoint, "ZoneID:I", {New Object() {New Double() {5, 5}, 1}})
        Dem(dir)
        Dim lines As List(Of String) = Run("CreateUnitPatchByNearNeighborMethod", dir, "{0}\FPM.shp", "{0}\FP.shp", "{0}\CPP.shp", "{0}\Dem.asc", "0", "{0}\UnitPatch.shp")
        Assert.Equal({"ERROR -256: Invalid Threshold value 0. Threshold > 0", "Failed to execute (CreateUnitPatchByNearNeighborMethod)."}, lines.Skip(1))
    End Sub

    ' The patches go into a new feature dataset of the configuration's vector location (a geodatabase, set here as
    ' Set Target Locations sets it): the function makes it with the host's CreateFeatureDataset and writes the unit
    ' patch class there.
    <Fact>
    Public Sub CreateUnitPatchByStencilMethod_MakesItsFeatureDatasetInTheVectorLocation()
        Dim dir As String = NewFolder()
        Shapefile(ArcHydroGPToolsTests.Open(dir), "SinkPoly", esriGeometryType.esriGeometryPolygon, "HydroID:I ISSINK:I DEPTH:D", {New Object() {Square(10, 20), 101, 0, 2.0}})
        Dem(dir)
        Dim gdb As String = IO.Path.Combine(NewFolder(), "Work.gdb")
        IO.Directory.CreateDirectory(gdb)
        Host.Session.Start()
        Dim params As Object = New AHGPFunctionFactory().GetFunction("CreateUnitPatchByStencilMethod").ParameterInfo
        Dim progMgr As ESRI.PRIREFEN.ApFramework.ApProgworkMgr = ApConfigGP.ApProgMgrInMap
        progMgr.SetVectorLocation(progMgr.ConfigNodeName, gdb.Replace("/", "\"))
        Try
            Dim lines As List(Of String) = Run("CreateUnitPatchByStencilMethod", dir, "{0}\SinkPoly.shp", "{0}\Dem.asc", "{0}\UnitPatch.shp", "1", "10", "5", "2")
            Assert.True(lines.Last() = "Succeeded (CreateUnitPatchByStencilMethod).", String.Join(vbLf, lines))
            Assert.True(IO.Directory.Exists(IO.Path.Combine(gdb, "UnitPatch")))
        Finally
            progMgr.SetVectorLocation(progMgr.ConfigNodeName, "")
        End Try
    End Sub

    ' Several parameters ("AREA;PERIMETER") are each a member of the parameter list; the computation then needs the
    ' Spatial Analyst extension, which is not available.
    <Fact>
    Public Sub StreamstatsGlobalParameters_TakesSeveralParameters_ThenNeedsSpatialAnalyst()
        Dim dir As String = NewFolder()
        Shapefile(ArcHydroGPToolsTests.Open(dir), "Catchment", esriGeometryType.esriGeometryPolygon, "HYDROID:I", {New Object() {Square(0, 0), 1}})
        Shapefile(ArcHydroGPToolsTests.Open(dir), "BatchPoint", esriGeometryType.esriGeometryPoint, "HYDROID:I", {New Object() {New Double() {5, 5}, 2}})
        Dim lines As List(Of String) = Run("StreamstatsGlobalParameters", dir, "{0}\Catchment.shp", "{0}\BatchPoint.shp", "AREA;PERIMETER", "{0}\par.xml", "{0}\par.htm", "#", "#", "#")
        Assert.Equal({"ERROR 2: Please activate Spatial Analyst license and try again!", "Failed to execute (StreamstatsGlobalParameters)."}, lines.Skip(1))
    End Sub

    ' The group basin's preferential links from its new terminal catchment are found (selection within the basin,
    ' spatial join, identical lines) step by step until none is left; they are then to be flipped by the host's
    ' FlipLine, an editing tool the stand-in refuses.
    <Fact>
    Public Sub ModifyTerminalSinkinGroupBasin_FindsTheLinksToFlip_ThenEndsAtTheHostsFlipLine()
        Dim gdb As String = IO.Path.Combine(NewFolder(), "Hydro.gdb")
        IO.Directory.CreateDirectory(gdb)
        Dim fds As Object = ArcHydroGPToolsTests.Open(gdb).CreateFeatureDataset("Layers", New SpatialReferenceEnvironmentClass().CreateESRISpatialReferenceFromPRJ(Utm))
        Layer(fds, "Catchment", esriGeometryType.esriGeometryPolygon, {"HYDROID", "GRIDID", "NEXTDOWNID", "DRAINID", "JUNCTIONID", "GROUPID", "ISTERMINAL", "ISNEWTERMINAL"},
              {Square(0, 0, 10), 101, 1, 102, 101, 301, 0, 0, 1}, {Square(10, 0, 10), 102, 2, 103, 102, 302, 0, 1, 0}, {Square(20, 0, 10), 103, 3, -1, 103, 303, 0, 1, 0})
        Layer(fds, "SinkPoint", esriGeometryType.esriGeometryPoint, {"HYDROID", "ISTERMINAL", "DRAINID"}, {Pt(2.5, 2.5), 901, 1, 101}, {Pt(12.5, 2.5), 902, 0, 102})
        Layer(fds, "HydroEdge", esriGeometryType.esriGeometryPolyline, {"HYDROID", "FLOWDIR", "FTYPE$", "DRAINID", "ISPREFERRED"},
              {Ln(2, 5, 10, 5), 501, 1, "River", 101, 0}, {Ln(20, 5, 10, 5), 502, 1, "River", 102, 0}, {Ln(20, 5, 30, 5), 503, 1, "River", 103, 0})
        Layer(fds, "PreferentialLink", esriGeometryType.esriGeometryPolyline, {"HYDROID", "FNID", "TNID", "FEATUREID1", "FEATUREID2", "ISFLIPPED", "FEATUREID"},
              {Ln(2.5, 2.5, 10, 5), 1101, 1201, 1202, 101, 102, 0, 501}, {Ln(12.5, 2.5, 20, 5), 1102, 1203, 1204, 102, 103, 0, 503})
        Layer(fds, "GroupBasin", esriGeometryType.esriGeometryPolygon, {"HYDROID", "NbTerminalSinks", "ISPITTED"}, {Square(0, 0, 20), 1401, 1, 0}, {Square(20, 0, 10), 1402, 1, 0})
        Dim lines As List(Of String) = Run("ModifyTerminalSinkinGroupBasin", gdb, "{0}\Layers\GroupBasin", "{0}\Layers\Catchment", "{0}\Layers\SinkPoint", "{0}\Layers\HydroEdge", "{0}\Layers\PreferentialLink")
        Assert.Contains("Processing step 2...", lines)
        Assert.Contains(lines, Function(l) l.Contains("The geoprocessing tool FlipLine_edit is not available."))
        Assert.Equal("Failed to execute (ModifyTerminalSinkinGroupBasin).", lines.Last())
    End Sub

    ' The lowest boundary node of each catchment is found (spatial join of nodes and catchments sharing HydroID, the
    ' statistics of the joined layer, selections on the joins); keeping one of each is the host's Dissolve, which makes
    ' geometry and is refused.
    <Fact>
    Public Sub DefineOverlandPreferentialNodeLink_FindsTheLowestBoundaryNodes_ThenEndsAtTheHostsDissolve()
        Dim dir As String = NewFolder()
        Dim ws As IFeatureWorkspace = ArcHydroGPToolsTests.Open(dir)
        Shapefile(ws, "Catchment", esriGeometryType.esriGeometryPolygon, "HydroID:I GridID:I NextDownID:I DrainID:I JUNCTIONID:I ISPITTED:I ISTERMINAL:I",
                  {New Object() {Box(0, 20, 20, 40), 1, 1, 3, 1, 61, 0, 0}, New Object() {Box(20, 20, 40, 40), 2, 2, 3, 2, 63, 0, 0}, New Object() {Box(0, 0, 40, 20), 3, 3, -1, 3, 64, 1, 1}})
        Shapefile(ws, "SinkPoint", esriGeometryType.esriGeometryPoint, "HydroID:I DrainID:I ISSINK:I ISTERMINAL:I", {New Object() {New Double() {15, 25}, 111, 1, 1, 0}, New Object() {New Double() {25, 5}, 112, 3, 1, 1}})
        Shapefile(ws, "HydroJunction", esriGeometryType.esriGeometryPoint, "HydroID:I NextDownID:I DrainID:I HYDRAULIC_TYPE_DESC ELEV:D",
                  {New Object() {New Double() {20, 20}, 63, 64, 3, "Manhole", 5.0}, New Object() {New Double() {20, 30}, 71, -1, 0, "Boundary Node", 6.0},
                   New Object() {New Double() {10, 20}, 72, -1, 0, "Boundary Node", 4.0}, New Object() {New Double() {30, 20}, 73, -1, 0, "Boundary Node", 3.0}})
        Shapefile(ws, "HydroEdge", esriGeometryType.esriGeometryPolyline, "HydroID:I NextDownID:I FType FlowDir:I DRAINID:I ISPREFERRED:I HYDRAULIC_TYPE_DESC JUNCTIONID:I",
                  {New Object() {New Double() {20, 20, 20, 0}, 72, -1, "Stream", 1, 3, 0, "Channel", 64}})
        Dem(dir)
        Dim lines As List(Of String) = Run("DefineOverlandPreferentialNodeLink", dir, "{0}\Catchment.shp", "{0}\SinkPoint.shp", "{0}\HydroJunction.shp", "{0}\HydroEdge.shp", "{0}\Dem.asc", "{0}\PrefNode.shp", "{0}\PrefLink.shp")
        Assert.Contains("Select junctions with minimum elevation for Catchment...", lines)
        Assert.Contains(lines, Function(l) l.Contains("The geoprocessing tool Dissolve_management is not available."))
        Assert.Equal("Failed to execute (DefineOverlandPreferentialNodeLink).", lines.Last())
    End Sub

    ' Areas 101 and 102 (10 by 10, no outlet yet), their junctions 301 and 302 at their east edges and drainage points
    ' a tenth inside them, in a projected coordinate system (metres: made elsewhere, then given their .prj and copied).
    Private Shared Function Outlets() As String
        Dim made As String = NewFolder()
        Dim ws As IFeatureWorkspace = ArcHydroGPToolsTests.Open(made)
        Shapefile(ws, "Area", esriGeometryType.esriGeometryPolygon, "HYDROID:I JUNCTIONID:I", {New Object() {Square(0, 0), 101, -1}, New Object() {Square(10, 0), 102, -1}})
        Shapefile(ws, "HydroJunction", esriGeometryType.esriGeometryPoint, "HYDROID:I", {New Object() {New Double() {10, 5}, 301}, New Object() {New Double() {20, 5}, 302}})
        Shapefile(ws, "DrainagePoint", esriGeometryType.esriGeometryPoint, "HYDROID:I DRAINID:I", {New Object() {New Double() {9.9, 5}, 401, 101}, New Object() {New Double() {19.9, 5}, 402, 102}})
        Dim dir As String = NewFolder()
        For Each name As String In {"Area", "HydroJunction", "DrainagePoint"}
            IO.File.WriteAllText(IO.Path.Combine(made, name & ".prj"), Utm)
        Next
        For Each f As String In IO.Directory.GetFiles(made)
            IO.File.Copy(f, IO.Path.Combine(dir, IO.Path.GetFileName(f)))
        Next
        Return dir
    End Function

    ' A layer of the shapefile of that name in the folder, made by the host's MakeFeatureLayer with the where clause;
    ' gives its name.
    Private Shared Function View(dir As String, name As String, where As String) As String
        Host.Session.Start()
        Dim viewName As String = name & "_" & Guid.NewGuid().ToString("N")
        Dim args As ESRI.ArcGIS.esriSystem.IVariantArray = New ESRI.ArcGIS.esriSystem.VarArrayClass
        args.Add(dir.Replace("/", "\") & "\" & name & ".shp")
        args.Add(viewName)
        args.Add(where)
        Assert.Equal(0, CInt(New GeoProcessor().Execute("MakeFeatureLayer_management", args, Nothing).MaxSeverity))
        Return viewName
    End Function

    ' A 3D line feature class of one line with its HydroID, through the points (x, y, z).
    Private Shared Sub Line3D(dir As String, name As String, hydroID As Integer, ParamArray xyz As Double()())
        Dim flds As IFieldsEdit = New FieldsClass
        Dim gd As IGeometryDefEdit = New GeometryDefClass
        gd.GeometryType_2 = esriGeometryType.esriGeometryPolyline
        gd.HasZ_2 = True
        Dim shp As IFieldEdit = New FieldClass
        shp.Name_2 = "Shape" : shp.Type_2 = esriFieldType.esriFieldTypeGeometry : shp.GeometryDef_2 = CType(gd, IGeometryDef)
        flds.AddField(shp)
        Dim id As IFieldEdit = New FieldClass
        id.Name_2 = "HydroID" : id.Type_2 = esriFieldType.esriFieldTypeInteger
        flds.AddField(id)
        Dim fc As IFeatureClass = ArcHydroGPToolsTests.Open(dir).CreateFeatureClass(name, flds, Nothing, Nothing, esriFeatureType.esriFTSimple, "Shape", "")
        Dim pc As IPointCollection = New PolylineClass
        CType(pc, IZAware).ZAware = True
        For Each p As Double() In xyz
            pc.AddPoint(New PointClass With {.X = p(0), .Y = p(1), .Z = p(2), .ZAware = True})
        Next
        Dim f As IFeature = fc.CreateFeature()
        f.Shape = CType(pc, IGeometry)
        f.Value(fc.FindField("HydroID")) = hydroID
        f.Store()
    End Sub

    ' A 4 by 4 DEM of 10 m cells.
    Private Shared Sub Dem(dir As String)
        IO.File.WriteAllText(IO.Path.Combine(dir, "Dem.asc"), "ncols 4" & vbLf & "nrows 4" & vbLf & "xllcorner 0" & vbLf & "yllcorner 0" & vbLf & "cellsize 10" & vbLf &
                             "NODATA_value -9999" & vbLf & "9 8 8 9" & vbLf & "8 6 6 8" & vbLf & "7 5 4 7" & vbLf & "6 3 2 6" & vbLf)
        IO.File.WriteAllText(IO.Path.Combine(dir, "Dem.prj"), Utm)
    End Sub

    ' The corners of a rectangle as a closed ring of coordinates.
    Private Shared Function Box(x0 As Double, y0 As Double, x1 As Double, y1 As Double) As Double()
        Return {x0, y0, x0, y1, x1, y1, x1, y0, x0, y0}
    End Function

    Private Shared Function Pt(x As Double, y As Double) As IGeometry
        Return New PointClass With {.X = x, .Y = y}
    End Function

    Private Shared Function Ln(x1 As Double, y1 As Double, x2 As Double, y2 As Double) As IGeometry
        Dim pc As IPointCollection = New PolylineClass
        pc.AddPoint(New PointClass With {.X = x1, .Y = y1})
        pc.AddPoint(New PointClass With {.X = x2, .Y = y2})
        Return CType(pc, IGeometry)
    End Function

    ' Runs the function as the host does ("{0}" stands for the folder, written with backslashes; "#" keeps the
    ' default) and gives the lines of its messages.
    Private Shared Function Run(tool As String, dir As String, ParamArray values As String()) As List(Of String)
        Host.Session.Start()
        Dim lines As New List(Of String)
        Host.Geoprocessor.Run(tool, values.Select(Function(v) String.Format(v, dir.Replace("/", "\"))).ToList(), AddressOf lines.Add)
        Return lines
    End Function

    Private Shared Function NewFolder() As String
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "gpvalues_" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(dir)
        Return dir
    End Function

    Private Const Utm As String = "PROJCS[""NAD_1983_UTM_Zone_15N"",GEOGCS[""GCS_North_American_1983"",DATUM[""D_North_American_1983"",SPHEROID[""GRS_1980"",6378137.0,298.257222101]],PRIMEM[""Greenwich"",0.0],UNIT[""Degree"",0.0174532925199433]],PROJECTION[""Transverse_Mercator""],PARAMETER[""False_Easting"",500000.0],PARAMETER[""False_Northing"",0.0],PARAMETER[""Central_Meridian"",-93.0],PARAMETER[""Scale_Factor"",0.9996],PARAMETER[""Latitude_Of_Origin"",0.0],UNIT[""Meter"",1.0]]"
End Class
