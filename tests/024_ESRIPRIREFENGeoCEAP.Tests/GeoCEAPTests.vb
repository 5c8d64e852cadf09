Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.PRIREFEN.GeoCEAP

' The jobs of 024: the function factory with its ten GeoCEAP functions, run as the host's geoprocessor runs them
' (ParameterInfo from the layers of the configuration ArcHydroTools.xml, the values, Validate, Execute) on small
' shapefiles, dBASE tables and ASCII grids, and the Help command.
Public Class GeoCEAPTests

    Private Shared ReadOnly Tools As String() = {"GenerateReach", "ReachInletOutletArea", "StructureManagement",
        "ReservoirPondChar", "SHRUExpansion", "PctAreaReduction", "MaxAreaReduction", "LookupReduction",
        "ConsolidateRows", "HydricSoilExclusion"}

    ' The factory registers itself, lists the ten functions under the GeoCEAP category and makes each by its name;
    ' a name it does not know gives Nothing.
    <Fact>
    Public Sub Factory_IsRegistered_AndMakesItsTenFunctions()
        Host.Session.Start()
        Assert.Equal(Tools.Select(Function(t) "GeoCEAP Tools: " & t), Host.Geoprocessor.ListFunctions().Where(Function(s) s.StartsWith("GeoCEAP")))
        Dim f As IGPFunctionFactory = New GPFunctionFactoryGeoCEAP
        Dim names As IEnumGPName = f.GetFunctionNames()
        Dim n As IGPName = names.Next()
        While n IsNot Nothing
            Assert.Equal("GeoCEAP", n.Category)
            Assert.Equal(n.Name, f.GetFunction(n.Name).Name)
            n = names.Next()
        End While
        Assert.Null(f.GetFunction("NoSuchTool"))
        Assert.Null(f.GetFunctionName("NoSuchTool"))
    End Sub

    ' Each function builds its layer parameters from the configuration: the first one is labelled after the
    ' configured layer's description and takes the layer's data type (its value, the configured dataset name, is
    ' the last one used in the session).
    <Theory>
    <InlineData("GenerateReach", "Input Subwatershed", "GPFeatureLayerType", 5)>
    <InlineData("ReachInletOutletArea", "Input Reach", "GPFeatureLayerType", 3)>
    <InlineData("StructureManagement", "Input Reach", "GPFeatureLayerType", 3)>
    <InlineData("ReservoirPondChar", "Input Subwatershed", "GPFeatureLayerType", 7)>
    <InlineData("SHRUExpansion", "Input SHRU Table", "GPTableViewType", 7)>
    <InlineData("PctAreaReduction", "Input SHRU Table", "GPTableViewType", 7)>
    <InlineData("MaxAreaReduction", "Input SHRU Table", "GPTableViewType", 5)>
    <InlineData("LookupReduction", "Input SHRU Table", "GPTableViewType", 8)>
    <InlineData("ConsolidateRows", "Input SHRU Table", "GPTableViewType", 4)>
    <InlineData("HydricSoilExclusion", "Input SHRU Table", "GPTableViewType", 7)>
    Public Sub Function_TakesItsLayersFromTheConfiguration(tool As String, label As String, dataType As String, parameterCount As Integer)
        Host.Session.Start()
        Dim fn As IGPFunction = Host.Geoprocessor.Find(tool)
        Assert.True(fn.IsLicensed())
        Dim params As ESRI.ArcGIS.esriSystem.IArray = fn.ParameterInfo
        Assert.Equal(parameterCount, params.Count)
        Dim first As IGPParameter = CType(params.Element(0), IGPParameter)
        Assert.Equal({label, dataType}, {first.DisplayName, first.DataType.Name})
        Assert.False(first.Value.IsEmpty())
    End Sub

    ' Inlet/outlet areas: each reach takes the flow accumulation under its first and last point times the cell
    ' area; structures: a reach touching a structure point gets HASSTRUCTURE 1, the others 0. Both fill the
    ' fields they add to the input reaches.
    <Fact>
    Public Sub ReachInletOutletArea_AndStructureManagement_FillTheReachFields()
        Dim dir As String = Data()
        Assert.Equal("Succeeded (ReachInletOutletArea).", Run("ReachInletOutletArea", dir, "{0}\Reach.shp", "{0}\Fac.asc").Last())
        Assert.Equal("Succeeded (StructureManagement).", Run("StructureManagement", dir, "{0}\Reach.shp", "{0}\Structure.shp").Last())
        Dim reach As ITable = Open(dir).OpenTable("Reach")
        Dim rows As New List(Of Double())
        Dim c As ICursor = reach.Search(Nothing, False)
        Dim r As IRow = c.NextRow()
        While r IsNot Nothing
            rows.Add({"INLETAREA", "OUTLETAREA", "HASSTRUCTURE"}.Select(Function(f) CDbl(r.Value(reach.FindField(f)))).ToArray())
            r = c.NextRow()
        End While
        Assert.Equal({New Double() {0, 2, 1}, New Double() {0, 4, 0}}, rows)
    End Sub

    ' The functions that write a new dataset, run with the tables in the map as the tool dialog's table views: each
    ' writes its output through the host's data management tools (rows listed as "field field ..|..").
    ' Expansion: each SHRU row of a REDU the expansion table holds splits by EXPPCT; percentage reduction: rows under
    ' MINPCT go and their share is spread over the others; maximum reduction and consolidation: a REDU group keeps
    ' its largest row with the group's sum; lookup: A folds into B; hydric exclusion: the hydric soil rows of the
    ' largest PCT; reaches: one for the subwatershed, a new HYDROID, DRAINID the subwatershed's HYDROID.
    <Theory>
    <InlineData("SHRUExpansion", "SHRUMod", "REDU NEWREDU PCT", "A A1 30|A A2 20|A A1 18|A A2 12", "{0}\SHRU.dbf", "PCT", "{0}\SHRUExp.dbf", "EXPPCT", "REDU", "{0}\SHRUMod.dbf")>
    <InlineData("PctAreaReduction", "SHRUMod", "REDU PCT", "A 60|A 40", "{0}\SHRU.dbf", "PCT", "{0}\SHRURedu.dbf", "MINPCT", "REDU", "{0}\SHRUMod.dbf")>
    <InlineData("MaxAreaReduction", "SHRUMod", "REDU PCT", "A 80|B 20", "{0}\SHRU.dbf", "PCT", "REDU", "{0}\SHRUMod.dbf")>
    <InlineData("LookupReduction", "SHRUMod", "REDU PCT", "B 100", "{0}\SHRU.dbf", "REDU", "PCT", "{0}\SHRURedu.dbf", "TOVAL", "{0}\SHRUMod.dbf")>
    <InlineData("ConsolidateRows", "SHRUMod", "REDU PCT", "A 80|B 20", "{0}\SHRU.dbf", "PCT", "REDU", "{0}\SHRUMod.dbf")>
    <InlineData("HydricSoilExclusion", "HydricEx", "SOILCODE PCT", "S1 50", "{0}\SHRU.dbf", "SOILCODE", "PCT", "{0}\SoilComponent.dbf", "HYDRIC", "{0}\HydricEx.dbf")>
    <InlineData("GenerateReach", "NewReach", "HYDROID DRAINID", "1 1", "{0}\Subwatershed.shp", "{0}\Reach.shp", "{0}\Fac.asc", "{0}\Fac.asc", "{0}\NewReach.shp")>
    Public Sub WritingFunctions_WriteTheirOutput(tool As String, output As String, fields As String, rows As String, ParamArray values As String())
        Dim dir As String = Data()
        Assert.Equal("Succeeded (" & tool & ").", Run(tool, dir, values).Last())
        Dim t As ITable = Open(dir).OpenTable(output)
        Dim found As New List(Of String)
        Dim c As ICursor = t.Search(Nothing, False)
        Dim r As IRow = c.NextRow()
        While r IsNot Nothing
            found.Add(String.Join(" ", fields.Split(" "c).Select(Function(f) CStr(r.Value(t.FindField(f))))))
            r = c.NextRow()
        End While
        Assert.Equal(rows, String.Join("|", found))
    End Sub

    ' Reservoir/pond characterization stops at the Spatial Analyst licence.
    <Fact>
    Public Sub ReservoirPondChar_StopsAtTheLicence()
        Dim lines As List(Of String) = Run("ReservoirPondChar", Data(), "{0}\Subwatershed.shp", "{0}\Fac.asc", "{0}\Fac.asc", "{0}\Reservoir.shp", "{0}\Reservoir.shp")
        Assert.Contains("The Spatial Analyst extension is not available", String.Join(vbLf, lines))
        Assert.Equal("Failed to execute (ReservoirPondChar).", lines.Last())
    End Sub

    ' A table input the map does not hold by its name is not found by the host's tools the function runs on it.
    <Fact>
    Public Sub SHRUExpansion_ReportsATableNotInTheMap()
        Dim dir As String = Data()
        Dim lines As List(Of String) = RunMapped("SHRUExpansion", dir, {"SHRU"}, "{0}\SHRU.dbf", "PCT", "{0}\SHRUExp.dbf", "EXPPCT", "REDU", "{0}\SHRUMod.dbf")
        Assert.Contains("Failed to execute (MakeQueryTable_management). The input SHRU does not exist.", String.Join(vbLf, lines))
    End Sub

    ' The inputs are checked before anything is written: a feature class that does not open and a field the
    ' function needs that the input lacks (here a subwatershed layer without HYDROID) are both reported.
    <Fact>
    Public Sub GenerateReach_ReportsAMissingInputAndAMissingField()
        Dim text As String = String.Join(vbLf, Run("GenerateReach", Data(), "{0}\Reservoir.shp", "{0}\NoSuch.shp", "{0}\Fac.asc", "{0}\Fac.asc", "{0}\NewReach.shp"))
        Assert.Contains("\NoSuch.shp not properly set.", text)
        Assert.Contains("HYDROID does not exist for Subwatershed!", text)
    End Sub

    ' Help opens the help file through the Windows help viewer, which is not here: the command says so itself.
    <Fact>
    Public Sub Help_ReportsTheMissingHelpViewer()
        Host.Session.Start()
        Using w As New Host.DialogWatcher
            Host.Session.Commands.FindItem("ESRI.PRIREFEN.GeoCEAP.Help").Click()
            Assert.Equal("Help", w.Seen.Single().Title)
        End Using
    End Sub

    ' Runs the function with its values ("{0}" stands for the data folder, written with backslashes as the host
    ' writes paths); gives the lines the geoprocessor prints.
    Private Shared Function Run(tool As String, dir As String, ParamArray values As String()) As List(Of String)
        Return RunMapped(tool, dir, {}, values)
    End Function

    ' The same with the folder's dBASE tables in the focus map (but those named in notInMap), as the user picks them
    ' in the tool dialog.
    Private Shared Function RunMapped(tool As String, dir As String, notInMap As String(), ParamArray values As String()) As List(Of String)
        Host.Session.Start()
        For Each f As String In IO.Directory.GetFiles(dir, "*.dbf").Where(Function(x) Not IO.File.Exists(IO.Path.ChangeExtension(x, ".shp")))
            If notInMap.Contains(IO.Path.GetFileNameWithoutExtension(f)) Then Continue For
            CType(Host.Session.Document.FocusMap, ESRI.ArcGIS.Carto.IStandaloneTableCollection).AddStandaloneTable(
                New ESRI.ArcGIS.Carto.StandaloneTable With {.Table = Open(dir).OpenTable(IO.Path.GetFileNameWithoutExtension(f))})
        Next
        Dim lines As New List(Of String)
        Host.Geoprocessor.Run(tool, values.Select(Function(v) String.Format(v, dir.Replace("/", "\"))).ToArray(), AddressOf lines.Add)
        Return lines
    End Function

    Private Shared Function Open(dir As String) As IFeatureWorkspace
        Return CType(New ShapefileWorkspaceFactoryClass().OpenFromFile(dir, 0), IFeatureWorkspace)
    End Function

    ' A new folder with: Reach (two lines west to east across a 4 x 2 grid, HYDROID), Subwatershed (a square), Structure (a point on the end of the first reach), Reservoir (a square with its depths and the
    ' fields the characterization fills), Fac.asc (flow
    ' accumulation 0 in the upper row, 1 to 4 in the lower), and the dBASE tables SHRU, SHRUExp, SHRURedu and
    ' SoilComponent.
    Private Shared Function Data() As String
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "geoceap_" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(dir)
        IO.File.WriteAllText(IO.Path.Combine(dir, "Fac.asc"), "ncols 4" & vbLf & "nrows 2" & vbLf & "xllcorner 0" & vbLf & "yllcorner 0" & vbLf &
                             "cellsize 1" & vbLf & "NODATA_value -9999" & vbLf & "0 0 0 0" & vbLf & "1 2 3 4" & vbLf)
        Dim ws As IFeatureWorkspace = Open(dir)
        Layer(ws, "Reach", esriGeometryType.esriGeometryPolyline, {"HYDROID"}, {Line(0.5, 1.5, 1.5, 0.5), 21}, {Line(2.5, 1.5, 3.5, 0.5), 22})
        Layer(ws, "Subwatershed", esriGeometryType.esriGeometryPolygon, {"HYDROID", "PNDDAFRA", "RESDAFRA"}, {Square(0, 0, 2), 1, 0, 0})
        Layer(ws, "Structure", esriGeometryType.esriGeometryPoint, {"HYDROID"}, {New PointClass With {.X = 1.5, .Y = 0.5}, 31})
        Layer(ws, "Reservoir", esriGeometryType.esriGeometryPolygon, {"ESD", "PSD", "ESA", "PSA", "EVOL", "PVOL"}, {Square(0.2, 0.2, 0.6), 1, 2, 0, 0, 0, 0})
        Layer(ws, "SHRU", Nothing, {"PCT", "REDU$", "SOILCODE$"}, {50, "A", "S1"}, {30, "A", "S2"}, {20, "B", "S1"})
        Layer(ws, "SHRUExp", Nothing, {"REDU$", "EXPPCT", "NEWREDU$"}, {"A", 60, "A1"}, {"A", 40, "A2"})
        Layer(ws, "SHRURedu", Nothing, {"REDU$", "MINPCT", "TOVAL$"}, {"A", 25, "B"}, {"B", 25, "B"})
        Layer(ws, "SoilComponent", Nothing, {"SOILCODE$", "HYDRIC"}, {"S1", 1}, {"S2", 0})
        Return dir
    End Function

    Private Shared Function Line(x1 As Double, y1 As Double, x2 As Double, y2 As Double) As IGeometry
        Dim pl As IPointCollection = New PolylineClass
        pl.AddPoint(New PointClass With {.X = x1, .Y = y1})
        pl.AddPoint(New PointClass With {.X = x2, .Y = y2})
        Return CType(pl, IGeometry)
    End Function
End Class
