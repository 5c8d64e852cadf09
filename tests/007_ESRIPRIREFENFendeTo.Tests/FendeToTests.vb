Imports System.Windows.Forms
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.PRIREFEN.FendeTo

' The jobs of part 007 as the start runs them: the session registers the parts and starts the application with
' 001's framework extension and the toolbox, a document is open, and each command gets OnCreate(application) and
' OnClick. The modal forms and messages the commands open are recorded and closed by the start's DialogWatcher.
Public Class FendeToTests
    Private Shared ReadOnly Dir As String = NewFolder()
    Private Shared ReadOnly App As IApplication = StartApp()
    Private Const NoLicence As String = "Please activate Spatial Analyst license and try again!"

    Private Shared Function NewFolder() As String
        Dim d As String = IO.Path.Combine(IO.Path.GetTempPath(), "hms007_" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(d)
        Return d
    End Function

    Private Shared Function StartApp() As IApplication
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
    Private Shared Function Run(ByVal className As String) As IList(Of Host.DialogWatcher.Dialog)
        Dim cmd As ICommand = CType(Activator.CreateInstance(Part.GetType("ESRI.PRIREFEN.FendeTo." & className, True)), ICommand)
        Using w As New Host.DialogWatcher()
            cmd.OnCreate(StartApp())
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

    Private Shared Sub AssertSeen(ByVal seen As IList(Of Host.DialogWatcher.Dialog), ByVal expected As String)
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

    ' The commands that open a toolbox tool find it among the functions of the registered factory (GeoHMS Tools),
    ' hand it to the tool helper and show nothing of their own.
    <Theory>
    <InlineData("AddLatLong")> <InlineData("BasinAutoName")> <InlineData("BasinCentroid")> <InlineData("BasinSlope")>
    <InlineData("CentroidalFlowPath")> <InlineData("CentroidElevationUpdate")> <InlineData("GageThiessenPolygon")>
    <InlineData("GenerateASCIIGrid")> <InlineData("GenerateCNGrid")> <InlineData("GenerateDSSFromASCIIGrid")>
    <InlineData("LongestFlowPath")> <InlineData("RiverAutoName")> <InlineData("RiverLength")> <InlineData("RiverSlope")>
    <InlineData("SelectHMSProcess")> <InlineData("SubbasinParamFromFeatures")> <InlineData("SubbasinParamFromRaster")>
    Public Sub ToolboxCommand_FindsItsGeoHMSTool(ByVal className As String)
        Assert.Empty(Run(className))
    End Sub

    ' AssignHydroID opens the Arc Hydro tool (part 004's, when built) and shows nothing of its own; without it, the
    ' code's own message.
    <Fact>
    Public Sub AssignHydroID_OpensTheArcHydroTool_OrSaysItIsNotFound()
        Dim seen = Run("AssignHydroID")
        If New ESRI.ArcGIS.GeoprocessingUI.ArcToolbox().GetToolbyNameString("AssignHydroID_archydro") Is Nothing Then
            AssertSeen(seen, "AssignHydroID tool not found. Please add ArcHydro Tools to the toolbox")
        Else
            Assert.Empty(seen)
        End If
    End Sub

    ' The others open their layer form (title: the layers it asks for) or stop at the code's own message.
    <Theory>
    <InlineData("AddCoordinates", "Add Coordinates: RawDEM | HMSNode | HMSLink")>
    <InlineData("BasinMerge", "Basin Merge: ProjectPoint | River | Subbasin")>
    <InlineData("BasinSplit", "Split Basin at Confluences: FlowDirGrid | ProjectPoint | River | Subbasin")>
    <InlineData("BatchPointsDelineate", "Delineate Batch Points: FlowDirGrid | FlowAccGrid | StreamLink")>
    <InlineData("BackgroundMap", "Map file location=")>
    <InlineData("CNLagMethod", "CN Lag: Subbasin | LongestFlowpath")>
    <InlineData("CreateHMSProject", "Create HMS Project: Select Gage File")>
    <InlineData("DistributedBasinModel", "Basin file location=")>
    <InlineData("ExportShapeFiles", "Background Shape File: Subbasin | River")>
    <InlineData("FeaturesToRaster", "SubbasinParams node under ApFunctions not defined correctly!")>
    <InlineData("GageWeights", "Gage Weights: Subbasin | GagePoly")>
    <InlineData("GenerateProject", "No new project defined, start a new project and try again!")>
    <InlineData("GridCellFile", "Gridcell file location=")>
    <InlineData("HMSCheckData", "Check Data: River | Subbasin | Centroid | ProjectPoint")>
    <InlineData("HMSLegend", "HMS Legend: HMSLink | HMSNode")>
    <InlineData("HMSLegendRegular", "Regular Legend: HMSLink | HMSNode")>
    <InlineData("HMSSchematicTopo", "HMS Schematic: ProjectPoint | Centroid | River | Subbasin")>
    <InlineData("IdentifyContributingArea", "Identify Contributing Area: FlowAccGrid")>
    <InlineData("ImportBasinFile", "Model export data preparation definition is not defined in the XML.")>
    <InlineData("ImportBatchPoints", "Import Batch Points: BatchPoint")>
    <InlineData("InverseDistance", "Inverse Distance: Subbasin | Centroid | GagePoint")>
    <InlineData("LumpedBasinModel", "Basin Model File: Control file")>
    <InlineData("MapToHMSUnits", "Map to HMS fields are not defined in the XML.")>
    <InlineData("MuskingumCunge", "Muskingum-Cunge and Kinematic Wave Parameters: River")>
    <InlineData("PrepareDataForModelExport", "Model export data preparation definition is not defined in the XML.")>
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

    ' The geoprocessing functions of the factory run as the geoprocessor runs them: without input values they stop at
    ' their validation (a required input, or a layer the configuration does not define).
    <Theory>
    <InlineData("RiverLength", "Input River: Value is required")>
    <InlineData("RiverSlope", "Input RawDEM not properly set.")>
    <InlineData("BasinSlope", "Configuration for in_slope_raster cannot be found in the configuration.")>
    <InlineData("LongestFlowpath", "Configuration for in_dem_raster cannot be found in the configuration.")>
    <InlineData("BasinCentroid", "Configuration for in_subbasin_features cannot be found in the configuration.")>
    <InlineData("CentroidElevation", "Input RawDEM: Value is required")>
    <InlineData("CentroidalLongestFlowpath", "Input LongestFlowPath: Value is required")>
    <InlineData("BasinAutoName", "Configuration for in_subbasin_features cannot be found in the configuration.")>
    <InlineData("SubbasinParametersFromRaster", "SubbasinParams node under ApFunctions not defined correctly!")>
    <InlineData("SubbasinParametersFromFeatures", "SubbasinParams node under ApFunctions not defined correctly!")>
    <InlineData("GenerateCNGrid", "Configuration for in_hydrodem_rasters cannot be found in the configuration.")>
    <InlineData("GageThiessenPolygon", "Configuration for in_gagepoint_features cannot be found in the configuration.")>
    <InlineData("AddLatitudeLongitude", "Configuration for in_point_features cannot be found in the configuration.")>
    <InlineData("FeatureToRaster", "SubbasinParams node under ApFunctions not defined correctly!")>
    Public Sub GPFunction_StopsAtItsValidation(ByVal tool As String, ByVal expected As String)
        Dim lines As New List(Of String)
        Dim msgs = Host.Geoprocessor.Run(tool & "_geohms", New List(Of String), Sub(s) lines.Add(s))
        Assert.Equal(ESRI.ArcGIS.Geodatabase.esriGPMessageSeverity.esriGPMessageSeverityError, msgs.MaxSeverity)
        Assert.True(lines.Any(Function(l) l.Contains(expected)), String.Join(" / ", lines))
    End Sub
End Class
