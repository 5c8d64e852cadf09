Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework

' The jobs of 004 that read their nodes, template layers and control files from 002's ArcHydroTools.xml, run as the
' host's geoprocessor runs them on small shapefiles, grids and workbooks each test makes.
Public Class ConfigurationTests

    ' Export to XML offers the applications of PRIREFENApps and takes its default, ArcHydro: it writes the modified
    ' control file and the exporter checks it (the exporter then looks for the workspace under the path the code
    ' upper-cases, which this file system keeps apart from the real one).
    <Fact>
    Public Sub ExportToXML_TakesItsDefaultApplication_AndPreparesTheControlFile()
        Dim dir As String = Data()
        Dim gdb As String = IO.Path.Combine(dir, "src.gdb")
        IO.Directory.CreateDirectory(gdb)
        TestData.Layer(ArcHydroGPToolsTests.Open(gdb), "Catchment", esriGeometryType.esriGeometryPolygon, {"HYDROID"}, {TestData.Square(0, 0, 10), 1})
        IO.File.WriteAllText(IO.Path.Combine(dir, "ctl.xml"), "<ROOT Name='GXDEDATA'><ELEMENT Name='FEATURECLASS' DataLocation='Workspace1' Identity='LayerName' DatasetName='Catchment'>" &
                             "<ELEMENT Name='RECORD'><ELEMENT Name='HYDROID' Origin='Data' DataSource='Value' DataProperty='Value' Identity='FieldName' IdentityValue='HYDROID'/></ELEMENT></ELEMENT></ROOT>")
        Host.Session.Start()
        Host.LayerLoader.Add(Host.Session.Application, IO.Path.Combine(gdb, "Catchment.shp"))
        Dim text As String = String.Join(vbLf, Run("ExportToXML", dir, "#", "{0}\ctl.xml", "{0}\exp.xml"))
        Assert.DoesNotContain("Value is not a member of the domain", text)
        Assert.Contains("GIS data exchange parameters are correctly configured.", text)
    End Sub

    ' Excel to Map reads the cells of the configured worksheet back into the map layer's fields and runs the model
    ' with the values of the cells its ModelParameters name (Assign HydroID on the dataset in cell 1, 1).
    <Fact>
    Public Sub ExcelToMap_WritesTheSheetsCellsToTheLayer_AndRunsTheModel()
        Dim dir As String = Data()
        TestData.Layer(ArcHydroGPToolsTests.Open(dir), "Catchment", esriGeometryType.esriGeometryPolygon, {"HYDROID", "NEXTDOWNID"}, {TestData.Square(0, 0, 10), 1, -1})
        Dim path As String = IO.Path.Combine(dir, "Catchment.shp")
        IO.File.WriteAllText(IO.Path.Combine(dir, "book.xls"), "[Sheet1]" & vbLf & "1" & vbTab & "1" & vbTab & path.Replace("/", "\") & vbLf &
                             "2" & vbTab & "1" & vbTab & "1" & vbLf & "2" & vbTab & "2" & vbTab & "7" & vbLf)
        Host.Session.Start()
        Host.LayerLoader.Add(Host.Session.Application, path)
        Dim lines As List(Of String) = Run("ExcelToMap", dir, "{0}\book.xls")
        Assert.Equal("Succeeded (ExcelToMap).", lines.Last())
        Assert.Contains("Running model using parameters from Excel...", lines)
        Assert.Equal(7, CInt(ArcHydroGPToolsTests.Rows(dir, "Catchment", "NEXTDOWNID").Single()(0)))
    End Sub

    ' A field still empty takes its cell's value, and a field whose cell is empty keeps its value.
    <Fact>
    Public Sub ExcelToMap_FillsEmptyFields_AndKeepsFieldsWhoseCellIsEmpty()
        Dim dir As String = Data()
        TestData.Layer(ArcHydroGPToolsTests.Open(dir), "Catchment", esriGeometryType.esriGeometryPolygon, {"HYDROID", "NEXTDOWNID"}, {TestData.Square(0, 0, 10), 1, DBNull.Value})
        Dim path As String = IO.Path.Combine(dir, "Catchment.shp")
        IO.File.WriteAllText(IO.Path.Combine(dir, "book.xls"), "[Sheet1]" & vbLf & "1" & vbTab & "1" & vbTab & path.Replace("/", "\") & vbLf &
                             "2" & vbTab & "2" & vbTab & "7" & vbLf)
        Host.Session.Start()
        Host.LayerLoader.Add(Host.Session.Application, path)
        Assert.Equal("Succeeded (ExcelToMap).", Run("ExcelToMap", dir, "{0}\book.xls").Last())
        Dim row As Object() = ArcHydroGPToolsTests.Rows(dir, "Catchment", "HYDROID", "NEXTDOWNID").Single()
        Assert.Equal({1, 7}, row.Select(Function(v) CInt(v)))
    End Sub

    ' Each worksheet is read with its own import flag: a second sheet that imports writes its cells to the layer
    ' while the first sheet, set not to import, leaves them.
    <Fact>
    Public Sub ExcelToMap_ReadsEachSheetWithItsOwnImportFlag()
        Dim dir As String = Data()
        TestData.Layer(ArcHydroGPToolsTests.Open(dir), "Catchment", esriGeometryType.esriGeometryPolygon, {"HYDROID", "NEXTDOWNID"}, {TestData.Square(0, 0, 10), 1, -1})
        Dim path As String = IO.Path.Combine(dir, "Catchment.shp")
        Dim cells As String = "1" & vbTab & "1" & vbTab & path.Replace("/", "\") & vbLf & "2" & vbTab & "1" & vbTab & "1" & vbLf
        IO.File.WriteAllText(IO.Path.Combine(dir, "book.xls"), "[Sheet1]" & vbLf & cells & "2" & vbTab & "2" & vbTab & "5" & vbLf &
                             "[Sheet2]" & vbLf & cells & "2" & vbTab & "2" & vbTab & "7" & vbLf)
        Host.Session.Start()
        Host.LayerLoader.Add(Host.Session.Application, path)
        Dim progMgr As ApProgworkMgr = ESRI.PRIREFEN.ArcHydroGPTools.ApConfigGP.ApProgMgrInMap
        Dim sheets As Xml.XmlNode = progMgr.GetFunctionParamNode(progMgr.ConfigNodeName, "MapToExcel", "WorkSheets", "", "")
        Dim sheet1 As Xml.XmlNode = sheets.SelectSingleNode("WorkSheet[@Name='Sheet1']")
        Dim sheet2 As Xml.XmlNode = sheet1.CloneNode(True)
        sheet2.Attributes.GetNamedItem("Name").Value = "Sheet2"
        sheets.AppendChild(sheet2)
        sheet1.SelectSingleNode("ImportExcelData").InnerText = "False"
        Try
            Dim lines As List(Of String) = Run("ExcelToMap", dir, "{0}\book.xls")
            Assert.Equal("Succeeded (ExcelToMap).", lines.Last())
            Assert.Equal(7, CInt(ArcHydroGPToolsTests.Rows(dir, "Catchment", "NEXTDOWNID").Single()(0)))
        Finally
            sheet1.SelectSingleNode("ImportExcelData").InnerText = "True"
            sheets.RemoveChild(sheet2)
        End Try
    End Sub

    ' The terrain profile of a line takes its elevations from the DEM TerrainProfile names, found in the data folder
    ' the user sets (GlobalPointDelineation DataPath), within the units of the global data (GlobalDataPath, HUCPoly),
    ' and writes them as the Z of the profile line; its chart picture goes to the path given (joined with backslashes).
    <Fact>
    Public Sub TerrainProfile_TakesTheElevationsFromTheConfiguredDem()
        Dim dir As String = Data()
        IO.File.WriteAllText(IO.Path.Combine(dir, "Dem.asc"), "ncols 6" & vbLf & "nrows 1" & vbLf & "xllcorner 0" & vbLf & "yllcorner 0" & vbLf &
                             "cellsize 5" & vbLf & "NODATA_value -9999" & vbLf & "15 13 11 9 7 5" & vbLf)
        IO.File.WriteAllText(IO.Path.Combine(dir, "Dem.prj"), Utm)
        Dim globalDir As String = IO.Path.Combine(dir, "Global")
        IO.Directory.CreateDirectory(globalDir)
        TestData.Layer(ArcHydroGPToolsTests.Open(globalDir), "HUCPoly", esriGeometryType.esriGeometryPolygon, {"Name$"}, {TestData.Square(0, 0, 30), "H1"})
        Dim profile As IGeometry = Line(1, 2, 29, 2)
        profile.SpatialReference = New SpatialReferenceEnvironmentClass().CreateESRISpatialReferenceFromPRJ(Utm)
        TestData.Layer(ArcHydroGPToolsTests.Open(dir), "ProfileLine", esriGeometryType.esriGeometryPolyline, {"HYDROID", "ISDONE"}, {profile, 1, 0})
        Host.Session.Start()
        ' The configuration as the function loads it, with the user's two folders set.
        If Not ESRI.PRIREFEN.ArcHydroGPTools.ApConfig.XMLLoaded("ArcHydroTools.xml") Then ESRI.PRIREFEN.ArcHydroGPTools.ApConfig.initConfig("ArcHydroTools.xml", False, "Ap", 0, "")
        ApConfigWork.apProgMgr.SetFunctionParam("ArcHydroTools", "GlobalPointDelineation", "DataPath", dir.Replace("/", "\"))
        ApConfigWork.apProgMgr.SetFunctionParam("ArcHydroTools", "GlobalPointDelineation", "GlobalDataPath", globalDir.Replace("/", "\"))
        Dim lines As List(Of String) = Run("TerrainProfile", dir, "{0}\ProfileLine.shp", "{0}\Profile.shp", "{0}\p.jpg", "{0}\p.xml")
        Assert.Equal("Succeeded (TerrainProfile).", lines.Last())
        Assert.True(IO.File.Exists(IO.Path.Combine(dir, "p.jpg")))
        Dim pc As IPointCollection = CType(ArcHydroGPToolsTests.Rows(dir, "Profile", "Shape").Single()(0), IPointCollection)
        Assert.Equal({15.0, 13.0, 11.0, 9.0, 7.0, 5.0}, Enumerable.Range(0, pc.PointCount).Select(Function(i) Math.Round(pc.Point(i).Z, 6)))
    End Sub

    ' Group terrain processing takes its group sink polygon and group flow direction outputs from the template layers:
    ' it makes the group sink polygons, then stops at their conversion to a grid, a Spatial Analyst tool.
    <Fact>
    Public Sub GroupTerrainProcessing_MakesTheGroupSinkPolygons_ThenStopsAtSpatialAnalyst()
        Host.Session.Start()
        Dim dir As String = Data()
        IO.File.WriteAllText(IO.Path.Combine(dir, "Dem.asc"), "ncols 2" & vbLf & "nrows 1" & vbLf & "xllcorner 0" & vbLf & "yllcorner 0" & vbLf &
                             "cellsize 10" & vbLf & "NODATA_value -9999" & vbLf & "3 2" & vbLf)
        Dim ws As IFeatureWorkspace = ArcHydroGPToolsTests.Open(dir)
        TestData.Layer(ws, "HydroJunction", esriGeometryType.esriGeometryPoint, {"HYDROID", "NEXTDOWNID", "FTYPE$"}, {New PointClass With {.X = 15, .Y = 5}, 301, -1, "Outlet"})
        TestData.Layer(ws, "GroupBasin", esriGeometryType.esriGeometryPolygon, {"HYDROID", "ISPITTED"}, {TestData.Square(0, 0, 10), 1401, 0}, {TestData.Square(10, 0, 10), 1402, 0})
        TestData.Layer(ws, "SinkPoly", esriGeometryType.esriGeometryPolygon, {"HYDROID", "GRIDID", "DRAINID", "ISSINK"}, {TestData.Square(1, 1, 3), 701, 1, 101, 0})
        Dim text As String = String.Join(vbLf, Run("GroupTerrainProcessing", dir, "{0}\Dem.asc", "{0}\HydroJunction.shp", "{0}\GroupBasin.shp", "{0}\SinkPoly.shp", "{0}\GroupSinkPoly.shp", "{0}\GroupFdr.asc"))
        Assert.Contains("Converting group sink polygons to raster...", text)
        Assert.Contains("The Spatial Analyst extension is not available", text)
        Assert.Equal(esriGeometryType.esriGeometryPolygon, ArcHydroGPToolsTests.Open(dir).OpenFeatureClass("GroupSinkPoly").ShapeType)
    End Sub

    ' Removing duplicate terminal sinks takes its boundary drainage lines from the template layer BoundaryDrainageLine
    ' (with LINKID): a group basin holding one terminal catchment needs no update.
    <Fact>
    Public Sub RemoveDuplicateTerminalSinks_FindsNoneInABasinWithOneTerminalCatchment()
        Host.Session.Start()
        Dim dir As String = Data()
        IO.File.WriteAllText(IO.Path.Combine(dir, "Dem.asc"), "ncols 2" & vbLf & "nrows 1" & vbLf & "xllcorner 0" & vbLf & "yllcorner 0" & vbLf &
                             "cellsize 10" & vbLf & "NODATA_value -9999" & vbLf & "3 2" & vbLf)
        IO.Directory.CreateDirectory(IO.Path.Combine(dir, "AH.gdb"))
        Dim ws As IFeatureWorkspace = ArcHydroGPToolsTests.Open(IO.Path.Combine(dir, "AH.gdb"))
        Dim pt As New PointClass With {.X = 5, .Y = 5}
        TestData.Layer(ws, "GroupBasin", esriGeometryType.esriGeometryPolygon, {"HYDROID", "NbTerminalSinks", "ISPITTED"}, {TestData.Square(0, 0, 10), 1401, 1, 0})
        TestData.Layer(ws, "Catchment", esriGeometryType.esriGeometryPolygon, {"HYDROID", "GRIDID", "NEXTDOWNID", "DRAINID", "JUNCTIONID", "GROUPID", "ISTERMINAL"}, {TestData.Square(0, 0, 10), 201, 1, -1, 101, 301, 1401, 1})
        TestData.Layer(ws, "SinkPoint", esriGeometryType.esriGeometryPoint, {"HYDROID", "ISTERMINAL", "DRAINID"}, {pt, 501, 1, 201})
        TestData.Layer(ws, "HydroEdge", esriGeometryType.esriGeometryPolyline, {"HYDROID", "FLOWDIR", "FTYPE$", "DRAINID", "ISPREFERRED", "FROMNODE", "TONODE", "NEXTDOWNID"}, {Line(1, 9, 5, 5), 601, 1, "Edge", 201, 0, 0, 301, -1})
        TestData.Layer(ws, "HydroJunction", esriGeometryType.esriGeometryPoint, {"HYDROID", "NEXTDOWNID", "DRAINID", "FTYPE$", "ELEV"}, {pt, 301, -1, 201, "Outlet", 2})
        TestData.Layer(ws, "DrainageBoundary", esriGeometryType.esriGeometryPolygon, {"HYDROID", "DRAINID"}, {TestData.Square(0, 0, 10), 801, 201})
        TestData.Layer(ws, "DrainageLine", esriGeometryType.esriGeometryPolyline, {"HYDROID", "GRIDID", "NEXTDOWNID", "DRAINID", "LINKID", "FTYPE$"}, {Line(1, 9, 5, 5), 101, 1, -1, 201, 0, "Boundary"})
        TestData.Layer(ws, "DrainConn", Nothing, {"FEATUREID", "FEATUREID1", "FEATUREID2", "CONNECTTYPE$"}, {801, 201, -1, "Outlet"})
        TestData.Layer(ws, "PrefNode", esriGeometryType.esriGeometryPoint, {"HYDROID", "SINKID", "DRAINID", "ISCONNECTED"})
        TestData.Layer(ws, "PrefLink", esriGeometryType.esriGeometryPolyline, {"HYDROID", "FNID", "TNID", "FEATUREID1", "FEATUREID2", "ISFLIPPED"})
        Dim lines As List(Of String) = Run("RemoveDuplicateTerminalSinksfromGroupBasin", dir, "{0}\AH.gdb\GroupBasin", "{0}\AH.gdb\Catchment", "{0}\AH.gdb\SinkPoint", "{0}\AH.gdb\HydroEdge",
                                           "{0}\AH.gdb\HydroJunction", "{0}\AH.gdb\DrainageBoundary", "{0}\AH.gdb\DrainageLine", "{0}\AH.gdb\DrainConn", "{0}\Dem.asc", "{0}\AH.gdb\PrefNode", "{0}\AH.gdb\PrefLink")
        Assert.Contains("There are no duplicate terminal catchments in any of the group basins. No updates are required.", lines)
        Assert.Equal("Succeeded (RemoveDuplicateTerminalSinksfromGroupBasin).", lines.Last())
    End Sub

    ' Import from DSS maps the variables by the configuration's AHVariables and makes the time series table it was
    ' given (reading the DSS file then needs the DSS library, a Windows DLL: no series here).
    <Fact>
    Public Sub ImportFromDSS_MakesTheTimeSeriesTable()
        Host.Session.Start()
        Dim dir As String = Data()
        TestData.Layer(ArcHydroGPToolsTests.Open(dir), "Gage", esriGeometryType.esriGeometryPoint, {"HYDROID", "NAME$"}, {New PointClass With {.X = 1, .Y = 1}, 1, "G1"})
        TestData.Layer(ArcHydroGPToolsTests.Open(dir), "VarDef", Nothing, {"HYDROID", "VARNAME$"}, {1, "FLOW"})
        Dim text As String = String.Join(vbLf, Run("ImportFromDSS", dir, "{0}\Gage.shp", "{0}\VarDef.dbf", "1", "{0}\flows.dss", "{0}\TS.dbf"))
        Assert.DoesNotContain("NullReferenceException", text)
        Dim t As ITable = ArcHydroGPToolsTests.Open(dir).OpenTable("TS")
        Assert.True({"FEATUREID", "VARID", "TSTIME", "TSVALUE"}.All(Function(f) t.FindField(f) >= 0))
    End Sub

    ' Export to ICPR (Green-Ampt excess rain) exports the subwatersheds through Export to XML with the control file the
    ' configuration names, shipped beside it, and transforms the export with its stylesheet.
    <Fact>
    Public Sub ExportToICPRGARainfallExcess_ExportsWithItsControlFile()
        Dim dir As String = Data()
        Dim gdb As String = IO.Path.Combine(dir, "AH.gdb")
        IO.Directory.CreateDirectory(gdb)
        TestData.Layer(ArcHydroGPToolsTests.Open(gdb), "Subwatershed", esriGeometryType.esriGeometryPolygon, {"HYDROID", "NAME$"}, {TestData.Square(0, 0, 10), 1, "B1"})
        Host.Session.Start()
        Host.LayerLoader.Add(Host.Session.Application, IO.Path.Combine(gdb, "Subwatershed.shp"))
        Dim text As String = String.Join(vbLf, Run("ExportToICPRGARainfallExcess", dir, "{0}\AH.gdb\Subwatershed", "{0}", "{0}\icpr.xml"))
        Assert.DoesNotContain("not found!", text)
        Assert.Contains("Exporting to XML...", text)
        Assert.Contains("Transforming XML...", text)
        Assert.EndsWith("Succeeded (ExportToICPRGARainfallExcess).", text)
    End Sub

    ' Export to ICPR (Green-Ampt parameters) checks the fields of its soil and land use inputs and exports them through
    ' Export to XML with its own control file, and transforms the export with its stylesheet.
    <Fact>
    Public Sub ExportToICPRGAParams_ExportsWithItsControlFile()
        Host.Session.Start()
        Dim dir As String = GreenAmptInMap()
        Dim text As String = String.Join(vbLf, Run("ExportToICPRGAParams", dir, "{0}\AH.gdb\Subwatershed", "{0}\AH.gdb\SoilLUPrecipPoly", "{0}\AH.gdb\SoilLookup", "{0}\AH.gdb\LandUseLookup", "{0}", "{0}\icprga.xml"))
        Assert.Contains("Exporting to XML...", text)
        Assert.Contains("Transforming XML...", text)
        Assert.EndsWith("Succeeded (ExportToICPRGAParams).", text)
    End Sub

    ' A new folder with AH.gdb holding a subwatershed, its soil and land use polygon and the soil and land use lookup
    ' tables, all put into the map.
    Friend Shared Function GreenAmptInMap() As String
        Dim dir As String = Data()
        Dim gdb As String = IO.Path.Combine(dir, "AH.gdb")
        IO.Directory.CreateDirectory(gdb)
        Dim ws As IFeatureWorkspace = ArcHydroGPToolsTests.Open(gdb)
        TestData.Layer(ws, "Subwatershed", esriGeometryType.esriGeometryPolygon, {"HYDROID", "NAME$"}, {TestData.Square(0, 0, 10), 1, "B1"})
        TestData.Layer(ws, "SoilLUPrecipPoly", esriGeometryType.esriGeometryPolygon, {"HYDROID", "KEYFROM", "SOILCODE$", "LANDUSECODE$"}, {TestData.Square(0, 0, 10), 11, 1, "A", "U"})
        TestData.Layer(ws, "SoilLookup", Nothing, {"SOILCODE$", "KSAT", "SOILSTORAGE", "SOILSUCTION", "POROSITY"}, {"A", 1, 0.2, 2, 0.4})
        TestData.Layer(ws, "LandUseLookup", Nothing, {"LANDUSECODE$", "PCTIMP", "DCIA"}, {"U", 50, 40})
        For Each f As String In {"Subwatershed.shp", "SoilLUPrecipPoly.shp", "SoilLookup.dbf", "LandUseLookup.dbf"}
            Host.LayerLoader.Add(Host.Session.Application, IO.Path.Combine(gdb, f))
        Next
        Return dir
    End Function

    ' Batch terrain preprocessing runs the model GlobalBatchTerrainProcessing names in each folder of the global data; it
    ' then looks for the host's toolboxes under its install folder in the registry, which has none here.
    <Fact>
    Public Sub BatchDendriticTerrainPrepro_TakesTheConfiguredModel()
        Host.Session.Start()
        Dim text As String = String.Join(vbLf, Run("BatchDendriticTerrainPrepro", Data(), "{0}"))
        Assert.Contains("Model used: FillSinks_archydro", text)
    End Sub

    ' The parameter functions offer as their data path the one the last run saved, GlobalPointDelineation's DataPath.
    <Theory>
    <InlineData("ComputeLineParameters")>
    <InlineData("ComputeLineSegmentParameters")>
    <InlineData("ComputePointParameters")>
    <InlineData("ComputeSubwatershedParameters")>
    Public Sub ParameterFunctions_OfferTheSavedDataPath(name As String)
        Dim dir As String = Data().Replace("/", "\")
        Host.Session.Start()
        Dim fn As ESRI.ArcGIS.Geoprocessing.IGPFunction = New ESRI.PRIREFEN.ArcHydroGPTools.AHGPFunctionFactory().GetFunction(name)
        Assert.True(fn.ParameterInfo IsNot Nothing)
        Dim progMgr As ApProgworkMgr = ESRI.PRIREFEN.ArcHydroGPTools.ApConfigGP.ApProgMgrInMap
        progMgr.SetFunctionParam(progMgr.ConfigNodeName, "GlobalPointDelineation", "DataPath", dir)
        Try
            Dim params As ESRI.ArcGIS.esriSystem.IArray = fn.ParameterInfo
            Dim datapath As ESRI.ArcGIS.Geoprocessing.IGPParameter = Enumerable.Range(0, params.Count).Select(Function(i) CType(params.Element(i), ESRI.ArcGIS.Geoprocessing.IGPParameter)).Single(Function(p) p.Name = "datapath")
            Assert.Equal(dir, datapath.Value.GetAsText())
        Finally
            progMgr.SetFunctionParam(progMgr.ConfigNodeName, "GlobalPointDelineation", "DataPath", "")
        End Try
    End Sub

    ' Runs the function as the host does ("{0}" stands for the data folder, written with backslashes as the host writes
    ' paths; "#" keeps the default) in the session the test started (with the layers it added to the map).
    Friend Shared Function Run(tool As String, dir As String, ParamArray values As String()) As List(Of String)
        Dim lines As New List(Of String)
        Host.Geoprocessor.Run(tool, values.Select(Function(v) String.Format(v, dir.Replace("/", "\"))).ToList(), AddressOf lines.Add)
        Return lines
    End Function

    ' A new empty folder for a test's data.
    Friend Shared Function Data() As String
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "archydrocfg_" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(dir)
        Return dir
    End Function

    ' A 2D line through the x, y pairs.
    Friend Shared Function Line(ParamArray c As Double()) As IGeometry
        Dim pl As IPointCollection = New PolylineClass
        For i As Integer = 0 To c.Length - 1 Step 2
            pl.AddPoint(New PointClass With {.X = c(i), .Y = c(i + 1)})
        Next
        Return CType(pl, IGeometry)
    End Function

    Private Const Utm As String = "PROJCS[""NAD_1983_UTM_Zone_15N"",GEOGCS[""GCS_North_American_1983"",DATUM[""D_North_American_1983"",SPHEROID[""GRS_1980"",6378137.0,298.257222101]],PRIMEM[""Greenwich"",0.0],UNIT[""Degree"",0.0174532925199433]],PROJECTION[""Transverse_Mercator""],PARAMETER[""False_Easting"",500000.0],PARAMETER[""False_Northing"",0.0],PARAMETER[""Central_Meridian"",-93.0],PARAMETER[""Scale_Factor"",0.9996],PARAMETER[""Latitude_Of_Origin"",0.0],UNIT[""Meter"",1.0]]"
End Class
