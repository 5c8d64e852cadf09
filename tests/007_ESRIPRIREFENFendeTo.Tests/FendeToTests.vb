Imports System.Windows.Forms
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.PRIREFEN.FendeTo

' The jobs of part 007 as the start runs them: the session registers the parts and starts the application with
' 001's framework extension and the toolbox, a document is open, and each command gets OnCreate(application) and
' OnClick. The modal forms and messages the commands open are recorded and closed by the start's DialogWatcher.
Public Class FendeToTests
    Friend Shared ReadOnly Dir As String = NewFolder()
    Private Shared ReadOnly App As IApplication = StartApp()
    Private Const NoLicence As String = "Please activate Spatial Analyst license and try again!"

    Friend Shared Function NewFolder() As String
        Dim d As String = IO.Path.Combine(IO.Path.GetTempPath(), "hms007_" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(d)
        Return d
    End Function

    Friend Shared Function StartApp() As IApplication
        ' The part keeps the framework extension its tools found first (ApConfigGP's ApProgMgrInMap), as for the one
        ' session of a host process: a session started anew here is a new process's, so that is let go.
        GetType(ApConfigGP).GetField("m_apProgMgr", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, Nothing)
        Dim a As IApplication = Host.Session.Start()
        Host.Session.OpenDocument(IO.Path.Combine(Dir, "hms.mxd"))
        Return a
    End Function

    Private Shared ReadOnly Property Part As Reflection.Assembly
        Get
            Return GetType(HMSConfig).Assembly
        End Get
    End Property

    ' Clicks a command of this part as the start does, in a freshly started application with the document open (the
    ' commands keep their layers and settings in shared state); returns the dialogs seen.
    ' onDialog may fill in and accept a form before the watcher closes it; layers (paths) go into the focus map first.
    Friend Shared Function Run(ByVal className As String, Optional ByVal onDialog As Action(Of Form) = Nothing, Optional ByVal layers As String() = Nothing) As IList(Of Host.DialogWatcher.Dialog)
        Dim cmd As ICommand = CType(Activator.CreateInstance(Part.GetType("ESRI.PRIREFEN.FendeTo." & className, True)), ICommand)
        Using w As New Host.DialogWatcher()
            If onDialog IsNot Nothing Then AddHandler w.DialogSeen, Sub(d) onDialog(Application.OpenForms.Cast(Of Form)().Last(Function(f) f.Visible AndAlso f.Modal))
            Dim a As IApplication = StartApp()
            For Each path As String In If(layers, New String() {})
                Host.LayerLoader.Add(a, path)
            Next
            cmd.OnCreate(a)
            cmd.OnClick()
            ' Some messages are shown modeless (ApConfigBasic.ShowMsg): let them open and be recorded here.
            Dim idle As Integer = 0, last As Integer = -1
            For i As Integer = 1 To 30
                Application.DoEvents()
                Threading.Thread.Sleep(100)
                If w.Seen.Count = last Then idle += 1 Else idle = 0
                last = w.Seen.Count
                If idle >= 4 AndAlso last > 0 Then Exit For
            Next
            Return w.Seen
        End Using
    End Function

    Friend Shared Sub AssertSeen(ByVal seen As IList(Of Host.DialogWatcher.Dialog), ByVal expected As String)
        Assert.True(seen.Any(Function(d) d.ToString().Contains(expected)),
                    "expected '" & expected & "' in: " & String.Join(" / ", seen.Select(Function(d) d.ToString())))
    End Sub

    ' The classes a category of the start holds, by name.
    Private Shared Function Registered(ByVal category As String) As IList(Of String)
        Return Host.PartLoader.Category(category).Select(Function(t) t.FullName).ToList()
    End Function

    <Fact>
    Public Sub EveryJob_IsRegistered_AndTheToolbarAndMenusReachTheirCommands()
        Dim mine = Part.GetTypes().Where(Function(t) t.IsClass AndAlso Not t.IsAbstract).ToList()
        Dim cmds = mine.Where(Function(t) GetType(ICommand).IsAssignableFrom(t)).ToList()
        Assert.Equal(80, cmds.Count)
        Assert.All(cmds, Sub(t) Assert.Contains(t.FullName, Registered("MxCommands")))
        Dim defs = mine.Where(Function(t) GetType(IMenuDef).IsAssignableFrom(t) OrElse GetType(IToolBarDef).IsAssignableFrom(t)).ToList()
        Assert.Equal(11, defs.Count)
        Assert.All(defs, Sub(t) Assert.Contains(t.FullName, Registered("MxCommandBars")))
        Assert.Contains(GetType(RiverProfileWin).FullName, Registered("MxDockableWindows"))
        Assert.Contains(GetType(GPFunctionFactoryGeoHMS).FullName, Registered("GPFunctionFactories"))
        ' Each item of the toolbar and the menus names a registered command or menu of this part.
        For Each t In defs
            Dim def As Object = Activator.CreateInstance(t)
            Dim n As Integer = If(TypeOf def Is IMenuDef, CType(def, IMenuDef).ItemCount, CType(def, IToolBarDef).ItemCount)
            For i As Integer = 0 To n - 1
                Dim item As New Host.ItemDef
                If TypeOf def Is IMenuDef Then CType(def, IMenuDef).GetItemInfo(i, item) Else CType(def, IToolBarDef).GetItemInfo(i, item)
                If item.ID IsNot Nothing Then Assert.True(Host.PartLoader.FindType(item.ID) IsNot Nothing, t.Name & " item " & item.ID)
            Next
        Next
    End Sub

    ' The terrain and project commands that need the Spatial Analyst extension stop at the code's own message.
    <Theory>
    <InlineData("AdjointCatchmentProcessing")> <InlineData("BuildWalls")> <InlineData("CatchmentGridDelineation")>
    <InlineData("CatchmentPolygonProcessing")> <InlineData("DEMReconditioning")> <InlineData("DrainageLineProcessing")>
    <InlineData("FillSinks")> <InlineData("FlowAccumulation")> <InlineData("FlowDirection")> <InlineData("StartNewProject")>
    <InlineData("StreamDefinition")> <InlineData("StreamSegmentation")>
    Public Sub LicensedCommand_StopsAtTheSpatialAnalystMessage(ByVal className As String)
        Assert.Contains(NoLicence, Run(className).Select(Function(d) d.Text))
    End Sub

    ' The commands that open a toolbox tool find it among the functions of the registered factory (GeoHMS Tools)
    ' and hand it to the tool helper: its dialog (cancelled here) is all they show.
    <Theory>
    <InlineData("AddLatLong")> <InlineData("BasinAutoName")> <InlineData("BasinCentroid")> <InlineData("BasinSlope")>
    <InlineData("CentroidalFlowPath")> <InlineData("CentroidElevationUpdate")> <InlineData("GageThiessenPolygon")>
    <InlineData("GenerateASCIIGrid")> <InlineData("GenerateCNGrid")> <InlineData("GenerateDSSFromASCIIGrid")>
    <InlineData("LongestFlowPath")> <InlineData("RiverAutoName")> <InlineData("RiverLength")> <InlineData("RiverSlope")>
    <InlineData("SelectHMSProcess")> <InlineData("SubbasinParamFromFeatures")> <InlineData("SubbasinParamFromRaster")>
    Public Sub ToolboxCommand_FindsItsGeoHMSTool(ByVal className As String)
        Assert.False(Run(className).Single().IsMessageBox)
    End Sub

    ' AssignHydroID opens the Arc Hydro tool's dialog (part 004's, when built); without it, the code's own message.
    <Fact>
    Public Sub AssignHydroID_OpensTheArcHydroTool_OrSaysItIsNotFound()
        Dim seen = Run("AssignHydroID")
        If New ESRI.ArcGIS.GeoprocessingUI.ArcToolbox().GetToolbyNameString("AssignHydroID_archydro") Is Nothing Then
            AssertSeen(seen, "AssignHydroID tool not found. Please add ArcHydro Tools to the toolbox")
        Else
            Assert.False(seen.Single().IsMessageBox)
        End If
    End Sub

    ' The others open their layer form (title: the layers it asks for) or stop at the code's own message.
    <Theory>
    <InlineData("AddCoordinates", "Add Coordinates: RawDEM | HMSNode | HMSLink")>
    <InlineData("BasinMerge", "Basin Merge: ProjectPoint | River | Subbasin")>
    <InlineData("BasinSplit", "Split Basin at Confluences: FlowDirGrid | StreamLink | ProjectPoint | River | Subbasin")>
    <InlineData("BatchPointsDelineate", "Delineate Batch Points: FlowDirGrid | FlowAccGrid | StreamLink")>
    <InlineData("BackgroundMap", "Map file location=")>
    <InlineData("CNLagMethod", "CN Lag: Subbasin | LongestFlowPath")>
    <InlineData("CreateHMSProject", "Create HMS Project: Select Gage File")>
    <InlineData("DistributedBasinModel", "Basin file location=")>
    <InlineData("ExportShapeFiles", "Background Shape File: Subbasin | River")>
    <InlineData("FeaturesToRaster", "Select features for converting to raster: Cell Size in Data Units | Select a dataset for setting extent")>
    <InlineData("GageWeights", "Gage Weights: Subbasin | GagePoly")>
    <InlineData("GenerateProject", "No new project defined, start a new project and try again!")>
    <InlineData("GridCellFile", "Gridcell file location=")>
    <InlineData("HMSCheckData", "Check Data: River | Subbasin | Centroid | ProjectPoint")>
    <InlineData("HMSLegend", "HMS Legend: HMSLink | HMSNode")>
    <InlineData("HMSLegendRegular", "Regular Legend: HMSLink | HMSNode")>
    <InlineData("HMSSchematicTopo", "HMS Schematic: ProjectPoint | Centroid | River | Subbasin")>
    <InlineData("IdentifyContributingArea", "Identify Contributing Area: FlowAccGrid")>
    <InlineData("ImportBasinFile", "Import: Subbasin | River")>
    <InlineData("ImportBatchPoints", "Import Batch Points: BatchPoint")>
    <InlineData("InverseDistance", "Inverse Distance: Subbasin | Centroid | GagePoint")>
    <InlineData("LayerSetup", "Data Management.: Subbasin | River | ProjectPoint")>
    <InlineData("LumpedBasinModel", "Basin file location=")>
    <InlineData("MapToHMSUnits", "Map to HMS Units: RawDEM | Subbasin")>
    <InlineData("MuskingumCunge", "Muskingum-Cunge and Kinematic Wave Parameters: River")>
    <InlineData("PrepareDataForModelExport", "Prepare Data for Model Export: Subbasin | River")>
    <InlineData("RemoveProject", "Remove Project: ProjectPoint | ProjectArea")>
    <InlineData("RiverMerge", "River Merge: ProjectPoint | River | Subbasin")>
    <InlineData("RiverProfileTool", "River Profile: Line2Profile | HydroDEM | FlowDirGrid")>
    <InlineData("SpecifiedHyetograph", "Specified Hyetograph: Subbasin")>
    <InlineData("SubbasinDivideByMaxArea", "Subbasin Divide by Maximum Area: Subbasin | FlowDirGrid")>
    <InlineData("TerrainPreprocessing", "You are about a run a model that may take long time to complete.")>
    <InlineData("TR55ExportTt", "TR55 Export to Excel: Subbasin | LongestFlowPath")>
    <InlineData("TR55Segments", "TR55 Flow Path Segments: RawDEM | FlowDirGrid | Subbasin | River")>
    <InlineData("TR55SegmentsParam", "TR55 Flow Path Parameters: RawDEM | Subbasin | FlowBreakPoints")>
    Public Sub Command_RunsToItsFormOrMessage(ByVal className As String, ByVal expected As String)
        AssertSeen(Run(className), expected)
    End Sub

    ' The geoprocessing functions of the factory run as the geoprocessor runs them: without input values (each input
    ' then names its configured default, no dataset here) they stop at the code's own check of their inputs or at a
    ' node the configuration does not define; the DSS one runs on to the converter asc2dssGrid.exe beside the dll,
    ' which is not here.
    <Theory>
    <InlineData("RiverLength", "Input River not properly set.")>
    <InlineData("RiverSlope", "Input River not properly set.")>
    <InlineData("BasinSlope", "Input Subbasin not properly set.")>
    <InlineData("LongestFlowpath", "Input Subbasin not properly set.")>
    <InlineData("BasinCentroid", "Input Subbasin not properly set.")>
    <InlineData("CentroidElevation", "Input Centroid not properly set.")>
    <InlineData("CentroidalLongestFlowpath", "Input LongestFlowPath not properly set.")>
    <InlineData("BasinAutoName", "Input Subbasin not properly set.")>
    <InlineData("SubbasinParametersFromRaster", "Input Subbasin not properly set.")>
    <InlineData("SubbasinParametersFromFeatures", "Parameter Tag: Value is required")>
    <InlineData("GenerateCNGrid", "Input SoilLUPoly not properly set.")>
    <InlineData("GageThiessenPolygon", "Input GagePoint not properly set.")>
    <InlineData("AddLatitudeLongitude", "Input Point not properly set.")>
    <InlineData("FeatureToRaster", "Input ParamLayer not properly set.")>
    <InlineData("SelectHMSProcesses", "Input Subbasin not properly set.")>
    <InlineData("RiverAutoName", "Input River not properly set.")>
    <InlineData("GenerateASCIIGrid", "Input GridCellIntersect not properly set.")>
    <InlineData("GenerateDSSfromASCIIGrid", "Win32Exception")>
    Public Sub GPFunction_StopsAtItsValidation(ByVal tool As String, ByVal expected As String)
        Dim lines As New List(Of String)
        Dim msgs = Host.Geoprocessor.Run(tool & "_geohms", New List(Of String), Sub(s) lines.Add(s))
        Assert.Equal(ESRI.ArcGIS.Geodatabase.esriGPMessageSeverity.esriGPMessageSeverityError, msgs.MaxSeverity)
        Assert.True(lines.Any(Function(l) l.Contains(expected)), String.Join(" / ", lines))
    End Sub

    ' A shapefile made in a new folder (returned): fields as "NAME:I NAME:D NAME:S" (integer, double, text); each row
    ' holds the coordinates (x, y, x, y, ...) and then the values.
    Friend Shared Function Shapes(ByVal name As String, ByVal kind As esriGeometryType, ByVal fieldSpec As String, ByVal rows As Object()(), Optional ByVal folder As String = Nothing) As String
        If folder Is Nothing Then folder = NewFolder()
        IO.Directory.CreateDirectory(folder)
        Dim ws As IFeatureWorkspace = CType(New ESRI.ArcGIS.DataSourcesFile.ShapefileWorkspaceFactoryClass().OpenFromFile(folder, 0), IFeatureWorkspace)
        Shapefile(ws, name, kind, fieldSpec, rows)
        Return IO.Path.Combine(folder, name & ".shp")
    End Function

    ' Sets text boxes of a form by name and clicks its button of that name.
    Friend Shared Sub Fill(ByVal f As Form, ByVal button As String, ParamArray ByVal nameValues() As String)
        For i As Integer = 0 To nameValues.Length - 1 Step 2
            f.Controls.Find(nameValues(i), True)(0).Text = nameValues(i + 1)
        Next
        CType(f.Controls.Find(button, True)(0), Button).PerformClick()
    End Sub

    ' Specified Hyetograph: the layer form's OK, then the met file form's OK (it hides itself, and the run goes on):
    ' the met file holds each named subbasin with its gage, the gage file each gage once.
    <Fact>
    Public Sub SpecifiedHyetograph_WritesTheMetAndGageFiles()
        Dim subbasins = Shapes("Subbasin", esriGeometryType.esriGeometryPolygon, "NAME:S PRECIPGAGE:S TOTSTORMPRECIP:D",
                               {New Object() {Square(0, 0), "W1", "G1", 2.5}, New Object() {Square(10, 0), "W2", "G1"}})
        Dim met As String = IO.Path.Combine(NewFolder(), "storm.met")
        Run("SpecifiedHyetograph", Sub(f)
                                       HmsConfigJoinsTests.OK(f)
                                       If TypeOf f Is frmMetFileSelection Then Fill(f, "btnOK", "txtMetFile", met)
                                   End Sub, {subbasins})
        Dim metLines As String() = IO.File.ReadAllLines(met)
        Assert.Contains("Precip Method Parameters: Specified Average", metLines)
        Dim at As Integer = Array.IndexOf(metLines, "Subbasin: W1")
        Assert.Equal({"   Gage: G1", "   Total Storm Precipitation: 2.5"}, metLines.Skip(at + 1).Take(2))
        Assert.Contains("Subbasin: W2", metLines)
        Dim gage As String = IO.File.ReadAllText(IO.Path.ChangeExtension(met, ".gage"))
        Assert.Equal(1, gage.Split({"Gage: G1"}, StringSplitOptions.None).Length - 1)
    End Sub

    ' Create HMS Project: with the met, basin and gage files and a run name on its form, the run file names the run's
    ' basin, precipitation and control, and the control file the interval chosen.
    <Fact>
    Public Sub CreateHMSProject_WritesTheRunFile()
        Dim src As String = NewFolder(), hms As String = NewFolder()
        For Each f As String In {"storm.met", "hms.basin", "storm.gage"}
            IO.File.WriteAllText(IO.Path.Combine(src, f), "End:" & vbCrLf)
        Next
        Dim seen = Run("CreateHMSProject", Sub(f) If TypeOf f Is frmCreateHMSProject Then Fill(f, "btnOK", "txtHMSLocation", hms,
                           "txtMetFile", IO.Path.Combine(src, "storm.met"), "txtBasinFile", IO.Path.Combine(src, "hms.basin"),
                           "txtGageFile", IO.Path.Combine(src, "storm.gage"), "txtRunName", "Run1", "cboInterval", "60"))
        AssertSeen(seen, "Layers.run successfully copied")
        Dim runFile As String() = IO.File.ReadAllLines(IO.Path.Combine(hms, "Layers.run"))
        Assert.Equal({"Run: Run1", "      Default Description: Yes", "      Basin: Layers", "      Precip: storm", "      Control: Run1_control", "End:"}, runFile)
        Assert.Contains("     Time Interval: 60", IO.File.ReadAllText(IO.Path.Combine(hms, "Run1_control.control")))
    End Sub

    ' Generate ASCII Grid (the configured CN grid): the grid cell intersect's CN, area-weighted a cell, written as an
    ' ESRI ASCII grid into the project's raster location.
    <Fact>
    Public Sub GenerateASCIIGrid_WritesTheGridOfTheCells()
        Dim cells = Shapes("GridCellIntersect", esriGeometryType.esriGeometryPolygon, "CELL_Area:D CELL_X:I CELL_Y:I CN:D",
                           {New Object() {Square(0, 0), 100.0, 0, 0, 70.0}, New Object() {Square(10, 0), 100.0, 1, 0, 80.0},
                            New Object() {Square(0, 10), 100.0, 0, 1, 60.0}})
        ' The project's raster location (set as the target locations tool sets it): the grid goes there.
        ' Once the map has its own view in the configuration (a run that records its layers makes it), the grid goes
        ' into the raster location's folder of the map's element name, which the project's setup makes.
        Dim rasters As String = NewFolder(), node As String = ""
        Dim mgr = ApConfigGP.GetProgMgrInMap(node, "BrinoDor.xml")
        Dim element As String = mgr.pUtils.GetMapElementName(mgr.pMxDoc, mgr.pMap.Name, mgr.pMap)
        mgr.SetRasterLocation(node, rasters)
        mgr.SetRasterLocation(node, rasters, element)
        Dim folder As String = IO.Path.Combine(rasters, element)
        IO.Directory.CreateDirectory(folder)
        Dim lines As New List(Of String)
        Dim msgs = Host.Geoprocessor.Run("GenerateASCIIGrid_geohms", New List(Of String) From {"CN", cells}, Sub(l) lines.Add(l))
        Assert.True(msgs.MaxSeverity <> ESRI.ArcGIS.Geodatabase.esriGPMessageSeverity.esriGPMessageSeverityError, String.Join(" / ", lines))
        ' Rows from the north; the cell missing at (1, 1) is no data; the cell size is the configured GridCellProcess one.
        Assert.Equal({"ncols         2", "nrows         2", "xllcorner     0", "yllcorner     0", "cellsize      2000",
                      "NODATA_value  -9999", " 60 -9999", " 70 80"}, IO.File.ReadAllLines(IO.Path.Combine(folder, "cn.asc")))
    End Sub

    ' Inverse Distance: behind the layer form and the met file form, the gage file holds each gage with its place in
    ' degrees from its "deg_min_sec" latitude and longitude.
    <Fact>
    Public Sub InverseDistance_WritesTheGageFileWithEachGagesPlace()
        Dim layers = {Shapes("Subbasin", esriGeometryType.esriGeometryPolygon, "NAME:S HYDROID:I", {New Object() {Square(0, 0), "W1", 1}}),
                      Shapes("Centroid", esriGeometryType.esriGeometryPoint, "DRAINID:I LATDMS:S LONGDMS:S", {New Object() {New Double() {5, 5}, 1, "30_0_0", "-97_0_0"}}),
                      Shapes("GagePoint", esriGeometryType.esriGeometryPoint, "NAME:S LATDMS:S LONGDMS:S", {New Object() {New Double() {2, 2}, "G1", "30_30_0", "-97_30_36"}})}
        Dim met As String = IO.Path.Combine(NewFolder(), "idw.met")
        Run("InverseDistance", Sub(f)
                                   HmsConfigJoinsTests.OK(f)
                                   If TypeOf f Is frmMetFileSelection Then Fill(f, "btnOK", "txtMetFile", met)
                               End Sub, layers)
        Dim gage As String() = IO.File.ReadAllLines(IO.Path.ChangeExtension(met, ".gage"))
        Dim at As Integer = Array.IndexOf(gage, "Gage: G1")
        Assert.True(at > 0, String.Join(" / ", gage))
        Assert.Equal({"     Latitude Degrees: 30.5", "     Longitude Degrees: -97.51", "End:"}, gage.Skip(at + 6).Take(3).ToArray())
        Dim metLines As String() = IO.File.ReadAllLines(met)
        Assert.Contains("   Precipitation Method: Inverse Distance Squared", metLines)
        ' The met file: each subbasin's node at its centroid's place, from the centroid table joined to the subbasins.
        at = Array.IndexOf(metLines, "Subbasin: W1")
        Assert.True(at > 0, String.Join(" / ", metLines))
        Assert.Equal({"Node: W1", "Node Latitude Degrees: 30", "Node Longitude Degrees: -97"}, metLines.Skip(at + 1).Take(3).ToArray())
    End Sub

    ' River Auto Name: each river's NAME becomes "R" and ten times its HydroID.
    <Fact>
    Public Sub RiverAutoName_NamesEachRiverFromItsHydroID()
        Dim rivers = Shapes("River", esriGeometryType.esriGeometryPolyline, "HydroID:I NAME:S", {New Object() {New Double() {0, 5, 10, 5}, 25}, New Object() {New Double() {10, 5, 20, 5}, 7}})
        Host.Geoprocessor.Run("RiverAutoName_geohms", New List(Of String) From {rivers}, Sub(l) Return)
        Assert.Equal({"R250", "R70"}, Values(rivers, "NAME").Cast(Of String)())
    End Sub

    ' The values of a field of a shapefile, in the order of its features.
    Friend Shared Function Values(ByVal shp As String, ByVal field As String) As List(Of Object)
        Dim fc As IFeatureClass = CType(New ESRI.ArcGIS.DataSourcesFile.ShapefileWorkspaceFactoryClass().OpenFromFile(IO.Path.GetDirectoryName(shp), 0), IFeatureWorkspace).OpenFeatureClass(IO.Path.GetFileNameWithoutExtension(shp))
        Dim l As New List(Of Object)
        Dim c As IFeatureCursor = fc.Search(Nothing, False)
        Dim f As IFeature = c.NextFeature()
        While f IsNot Nothing
            l.Add(f.Value(fc.FindField(field)))
            f = c.NextFeature()
        End While
        Return l
    End Function

    ' Select HMS Processes: the methods chosen (from the configured method tables) go into the subbasins' LOSSMET,
    ' TRANSMET and BASEMET and the rivers' ROUTEMET; "None" clears a method.
    <Fact>
    Public Sub SelectHMSProcesses_WritesTheChosenMethods()
        Dim subbasins = Shapes("Subbasin", esriGeometryType.esriGeometryPolygon, "LOSSMET:S TRANSMET:S BASEMET:S", {New Object() {Square(0, 0), "x", "x", "x"}})
        Dim rivers = Shapes("River", esriGeometryType.esriGeometryPolyline, "ROUTEMET:S", {New Object() {New Double() {0, 5, 10, 5}, "x"}})
        Host.Geoprocessor.Run("SelectHMSProcesses_geohms", New List(Of String) From {subbasins, rivers, "SCS", "Clark", "None", "Muskingum"}, Sub(l) Return)
        Assert.Equal({"SCS", "Clark", "", "Muskingum"}, {Values(subbasins, "LOSSMET")(0), Values(subbasins, "TRANSMET")(0), Values(subbasins, "BASEMET")(0), Values(rivers, "ROUTEMET")(0)}.Select(Function(v) If(IsDBNull(v), "", CStr(v))))
    End Sub

    ' Gage Weights: behind the layer form and the met file form (which it no longer cancels), the gage polygons are
    ' intersected with the subbasins by the host's Intersect tool, which the stand-in does not have: the run ends at
    ' the code's message naming it, with the gage file's header written.
    <Fact>
    Public Sub GageWeights_StopsAtTheHostsIntersectTool()
        Dim layers = {Shapes("Subbasin", esriGeometryType.esriGeometryPolygon, "NAME:S HYDROID:I", {New Object() {Square(0, 0), "W1", 1}}),
                      Shapes("GagePoly", esriGeometryType.esriGeometryPolygon, "NAME:S HYDROID:I", {New Object() {Square(0, 0), "G1", 11}})}
        Dim met As String = IO.Path.Combine(NewFolder(), "weights.met")
        Dim seen = Run("GageWeights", Sub(f)
                                          HmsConfigJoinsTests.OK(f)
                                          If TypeOf f Is frmMetFileSelection Then Fill(f, "btnOK", "txtMetFile", met)
                                      End Sub, layers)
        AssertSeen(seen, "Intersect_analysis")
        Assert.Equal("Gage Manager: weights", IO.File.ReadAllLines(IO.Path.ChangeExtension(met, ".gage"))(0))
    End Sub

    ' Runs a function of the factory with these values; returns its messages' lines.
    Private Shared Function RunGP(ByVal tool As String, ByVal ParamArray values() As String) As List(Of String)
        Dim lines As New List(Of String)
        Host.Geoprocessor.Run(tool & "_geohms", values.ToList(), Sub(l) lines.Add(l))
        Return lines
    End Function

    ' A 2 x 2 ESRI ASCII grid of cells of 10 from (0, 0) (a new folder).
    Friend Shared Function Grid(ByVal name As String) As String
        Dim path As String = IO.Path.Combine(NewFolder(), name & ".asc")
        IO.File.WriteAllText(path, "ncols 2" & vbLf & "nrows 2" & vbLf & "xllcorner 0" & vbLf & "yllcorner 0" & vbLf & "cellsize 10" & vbLf & "NODATA_value -9999" & vbLf & "10 20" & vbLf & "30 40" & vbLf)
        Return path
    End Function

    ' Subbasin Parameters from Raster (the configured SubbasinParams: the common PCTIMP and the current SCS loss
    ' method's CN, one raster each): the mean of each raster a subbasin by its HYDROID is the Spatial Analyst's zonal
    ' statistics tool, which is not licensed here.
    <Fact>
    Public Sub SubbasinParametersFromRaster_StopsAtTheZonalStatisticsOfTheFirstRaster()
        Dim subbasins = Shapes("Subbasin", esriGeometryType.esriGeometryPolygon, "HydroID:I", {New Object() {Square(0, 0), 1}})
        Dim lines = RunGP("SubbasinParametersFromRaster", subbasins, Grid("ImpGrid"), Grid("CNGrid"))
        Assert.True(lines.Any(Function(l) l.StartsWith("Computing Zonal Statistics for")), String.Join(" / ", lines))
        Assert.True(lines.Any(Function(l) l.Contains("ZonalStatisticsAsTable_sa")), String.Join(" / ", lines))
    End Sub

    ' Subbasin Parameters from Features: a parameter layer in a geodatabase is intersected with the subbasins by the
    ' host's Intersect tool, which the stand-in does not have.
    <Fact>
    Public Sub SubbasinParametersFromFeatures_IntersectsTheParameterLayerWithTheSubbasins()
        Dim gdb As String = IO.Path.Combine(NewFolder(), "hms.gdb")
        Dim subbasins = Shapes("Subbasin", esriGeometryType.esriGeometryPolygon, "HydroID:I", {New Object() {Square(0, 0), 1}}, gdb)
        Dim soils = Shapes("ParamLayer", esriGeometryType.esriGeometryPolygon, "CN:D", {New Object() {Square(0, 0), 70.0}}, gdb)
        Dim lines = RunGP("SubbasinParametersFromFeatures", subbasins.Replace(".shp", ""), soils.Replace(".shp", ""), "CN", "CN")
        Assert.Contains("Intersecting ParamLayer with Subbasin...", lines)
        Assert.True(lines.Any(Function(l) l.Contains("Intersect_analysis")), String.Join(" / ", lines))
    End Sub

    ' Generate CN Grid: each soil and land use polygon's CN is its soil groups' curve numbers of its land use (from the
    ' lookup table) weighted by their percentages; the grid of them is the Spatial Analyst's, not licensed here.
    <Fact>
    Public Sub GenerateCNGrid_WeighsEachPolygonsCN_ThenStopsAtTheGrid()
        Dim soils = Shapes("SoilLUPoly", esriGeometryType.esriGeometryPolygon, "LANDUSE:I PCTA:D PCTB:D PCTC:D PCTD:D CN:D", {New Object() {Square(0, 0), 1, 50.0, 50.0, 0.0, 0.0, 0.0}})
        Dim lookup = Shapes("CNLookUp", esriGeometryType.esriGeometryPolygon, "LUVALUE:I A:D B:D C:D D:D", {New Object() {Square(0, 0), 1, 60.0, 70.0, 80.0, 90.0}})
        Dim lines = RunGP("GenerateCNGrid", Grid("dem"), soils, IO.Path.ChangeExtension(lookup, ".dbf"), IO.Path.Combine(NewFolder(), "CNGrid").Replace("/", "\"))
        Assert.Equal(65.0, CDbl(Values(soils, "CN")(0)))
        Assert.True(lines.Any(Function(l) l.Contains("The Spatial Analyst extension is not available")), String.Join(" / ", lines))
    End Sub
End Class
