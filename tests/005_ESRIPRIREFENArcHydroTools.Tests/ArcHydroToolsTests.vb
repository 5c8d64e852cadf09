Imports System.Windows.Forms
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.PRIREFEN.ArcHydroTools

' The jobs of part 005 as the start runs them: the session registers the parts and starts the application with
' 001's framework extension, a document is open, and each command gets OnCreate(application) and OnClick. The
' modal forms and messages the commands open are recorded and closed by the start's DialogWatcher.
Public Class ArcHydroToolsTests
    Private Shared ReadOnly Dir As String = NewFolder()
    Private Shared ReadOnly App As IApplication = StartApp()
    Private Const NoLicence As String = "Please activate Spatial Analyst license and try again!"

    Private Shared Function NewFolder() As String
        Dim d As String = IO.Path.Combine(IO.Path.GetTempPath(), "t005_" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(d)
        Return d
    End Function

    Private Shared Function StartApp() As IApplication
        Dim a As IApplication = Host.Session.Start()
        Host.Session.OpenDocument(IO.Path.Combine(Dir, "ah.mxd"))
        ' The document's geodatabase, the default target of the layers the commands create, is there (001 makes it
        ' through a Windows DLL call that fails here).
        IO.Directory.CreateDirectory(IO.Path.Combine(Dir, "ah.gdb"))
        Return a
    End Function

    Private Shared ReadOnly Property Tools As Reflection.Assembly
        Get
            Return GetType(ApConfigAHT).Assembly
        End Get
    End Property

    ' Clicks a command of this part as the start does; onDialog may fill in and accept a form before the watcher
    ' closes it. Returns the dialogs seen.
    Private Shared Function Run(ByVal className As String, Optional ByVal onDialog As Action(Of Form) = Nothing) As IList(Of Host.DialogWatcher.Dialog)
        Dim cmd As ICommand = CType(Activator.CreateInstance(Tools.GetType("ESRI.PRIREFEN.ArcHydroTools." & className, True)), ICommand)
        Using w As New Host.DialogWatcher()
            If onDialog IsNot Nothing Then
                AddHandler w.DialogSeen, Sub(d) onDialog(Application.OpenForms.Cast(Of Form)().Last(Function(f) f.Visible AndAlso f.Modal))
            End If
            cmd.OnCreate(App)
            Assert.True(cmd.Enabled)
            cmd.OnClick()
            Return w.Seen
        End Using
    End Function

    Private Shared Sub AssertSeen(ByVal seen As IList(Of Host.DialogWatcher.Dialog), ByVal expected As String)
        Assert.True(seen.Any(Function(d) d.Title.Contains(expected) OrElse d.Text.Contains(expected)),
                    "expected '" & expected & "' in: " & String.Join(" / ", seen.Select(Function(d) d.ToString())))
    End Sub

    <Fact>
    Public Sub EveryCommandToolMenuAndToolbar_IsRegistered_AndTheBarsReachTheirCommands()
        Dim commands = Host.PartLoader.Category("MxCommands")
        Dim bars = Host.PartLoader.Category("MxCommandBars")
        Dim mine = Tools.GetTypes().Where(Function(t) t.IsClass AndAlso Not t.IsAbstract).ToList()
        Dim cmds = mine.Where(Function(t) GetType(ICommand).IsAssignableFrom(t)).ToList()
        Assert.Equal(104, cmds.Count)
        Assert.All(cmds, Sub(t) Assert.Contains(t, commands))
        Dim defs = mine.Where(Function(t) GetType(IMenuDef).IsAssignableFrom(t) OrElse GetType(IToolBarDef).IsAssignableFrom(t)).ToList()
        Assert.Equal(11, defs.Count)
        Assert.All(defs, Sub(t) Assert.Contains(t, bars))
        ' Each item of this part's toolbars and menus names a class of this part that the start finds.
        For Each t In defs
            Dim def As Object = Activator.CreateInstance(t)
            Dim n As Integer = If(TypeOf def Is IMenuDef, CType(def, IMenuDef).ItemCount, CType(def, IToolBarDef).ItemCount)
            For i As Integer = 0 To n - 1
                Dim item As New Host.ItemDef
                If TypeOf def Is IMenuDef Then CType(def, IMenuDef).GetItemInfo(i, item) Else CType(def, IToolBarDef).GetItemInfo(i, item)
                If item.ID.StartsWith("ESRI.PRIREFEN.ArcHydroTools.", StringComparison.OrdinalIgnoreCase) Then
                    Assert.True(Host.PartLoader.FindType(item.ID) IsNot Nothing, t.Name & " item " & item.ID)
                End If
            Next
        Next
    End Sub

    ' The commands that need the Spatial Analyst extension stop at the code's own message: the licence is not
    ' available here.
    <Theory>
    <InlineData("CmdAdjustFlowDirectionInLakes")> <InlineData("CmdAdjustFlowDirectioninSinks")>
    <InlineData("CmdAdjustFlowDirectioninStreams")> <InlineData("cmdBasinLength")> <InlineData("cmdBasinLengthPoints")>
    <InlineData("CmdBatchGlobalDelineation")> <InlineData("CmdBatchSubWshDelineation")>
    <InlineData("CmdBatchWatershedDelineationforPolygons")> <InlineData("CmdBatchWshDelineation")>
    <InlineData("CmdBuildWalls")> <InlineData("CmdBurnStreamSlope")> <InlineData("CmdCalculateRegression")>
    <InlineData("CmdCatchmentGridDelineation")> <InlineData("CmdCatchmentPolygonProcessing")>
    <InlineData("CmdCombineStreamLinkandSinkLink")> <InlineData("CmdComputeGlobalParameters")>
    <InlineData("CmdComputeNSSParameters")> <InlineData("CmdCreateDrainageLineStructures")>
    <InlineData("CmdCreateSinkStructures")> <InlineData("CmdDelineatefromMultipleInletsandOutlets")>
    <InlineData("CmdDEMReconditioning")> <InlineData("CmdDepressionEvaluation")>
    <InlineData("CmdDrainageAreaCharacterization")> <InlineData("CmdDrainageConnectivityCharacterization")>
    <InlineData("CmdDrainageLineProcessing")> <InlineData("CmdDrainagePointProcessing")> <InlineData("CmdFillSinks")>
    <InlineData("CmdFlowAccumulation")> <InlineData("CmdFlowDirection")> <InlineData("CmdFlowDirectionwithSinks")>
    <InlineData("CmdFlowDirectionwithStreams")> <InlineData("CmdLevelDEM")> <InlineData("CmdLongestFlowPath")>
    <InlineData("CmdLongestFlowPathforAdjointCatchments")> <InlineData("CmdLongestFlowPathforCatchments")>
    <InlineData("CmdLongestFlowPathforSubwatersheds")> <InlineData("CmdLongestFlowPathforWatersheds")>
    <InlineData("CmdLongestFlowPathVELVATECMethod")> <InlineData("CmdMainFlowPath")> <InlineData("CmdSinkEvaluation")>
    <InlineData("CmdSinkPrescreening")> <InlineData("CmdSlope")> <InlineData("CmdSlopeGE30")> <InlineData("CmdSlopeGE30N")>
    <InlineData("CmdStreamDefinition")> <InlineData("CmdStreamSegmentation")> <InlineData("ToolFlowPathtracing")>
    <InlineData("ToolGlobalDelineation")> <InlineData("ToolPntDelineate")> <InlineData("ToolWshFPInteractive")>
    Public Sub LicensedCommand_StopsAtTheSpatialAnalystMessage(ByVal className As String)
        Dim seen = Run(className)
        Assert.Single(seen)
        Assert.Equal(NoLicence, seen(0).Text)
    End Sub

    ' The others open their form (title: the layers and options it asks for) or stop at the code's own message (the
    ' network commands: the map holds no geometric network).
    <Theory>
    <InlineData("ApEFMUnitPatch", "Unit Patch Input Layers.")>
    <InlineData("CmdAccumulateAttributes", "Accumulate Attributes")>
    <InlineData("CmdAccumulateShapes", "Accumulate Shapes")>
    <InlineData("CmdAdjointCatchmentProcessing", "Adjoint Catchment Processing")>
    <InlineData("CmdAssignHydroID", "Assign Hydro ID")>
    <InlineData("CmdAssignRelatedIdentifier", "No target feature found at given Location")>
    <InlineData("CmdAssignStreamSlope", "Assign Stream Slope")>
    <InlineData("CmdCalcDSLEdges", "No current network found, please add a network and try again!!")>
    <InlineData("CmdCalcDSLJunctions", "No current network found, please add a network and try again!!")>
    <InlineData("CmdComputeLineParameter", "Select Parameters")>
    <InlineData("CmdComputeSubwatershedParameter", "Spatial Analyst is required for this operation.")>
    <InlineData("CmdConsolidateAttributes", "Consolidate Attributes")>
    <InlineData("CmdConstruct3DLine", "Construct 3D Line")>
    <InlineData("CmdDataMgmtAttrib", "Catchment")>
    <InlineData("CmdDataMgmtDEMManip", "AGREE")>
    <InlineData("CmdDataMgmtNet", "HydroJunction")>
    <InlineData("CmdDataMgmtTerMorphology", "Drainage")>
    <InlineData("CmdDataMgmtTerrain", "Adjoint")>
    <InlineData("CmdDataMgmtWshed", "Batch")>
    <InlineData("CmdDataMgtWatershedChars", "Longest")>
    <InlineData("CmdDrainageAreaCentroid", "Drainage Area Centroid")>
    <InlineData("CmdDrainageBoundaryCharacterization", "Drainage Boundary Characterization")>
    <InlineData("CmdDrainageBoundaryDefinition", "Drainage Boundary Definition")>
    <InlineData("CmdFindNextDownstreamJunction", "No current network found, please add a network and try again!!")>
    <InlineData("CmdFindNextDownStreamLine", "Find Next Downstream Line")>
    <InlineData("CmdFlowPathParametersfrom2DLine", "Flow Path Parameters from 2D Line")>
    <InlineData("CmdFlowPathParametersfrom3DLine", "Flow Path Parameters from 3D Line")>
    <InlineData("CmdGenerateFNTN", "Generate From/To Node for Lines")>
    <InlineData("CmdHelp", "CmdHelp, hhctrl.ocx")>
    <InlineData("CmdHydroNetworkGeneration", "Hydro Network Generation")>
    <InlineData("CmdNodeLinkSchemaGeneration", "Node/Link Schema Generation")>
    <InlineData("CmdNSSBasinCompare", "Basin Comparison")>
    <InlineData("CmdNSSBatchRegression", "GIS")>
    <InlineData("CmdNSSDataMgt", "GIS")>
    <InlineData("CmdNSSFloodFrequency", "Watershed")>
    <InlineData("CmdNSSGageSelection", "Similar Gage Selection")>
    <InlineData("CmdNSSLPGageExtrapolation", "LP Gage Extrapolation")>
    <InlineData("CmdNSSRecalcSlope", "Recalculate 1085 Slope")>
    <InlineData("CmdPopulateDrainAreaforDL", "Populate DrainArea for Drainage Line")>
    <InlineData("CmdSetFlowDirection", "No current network found, please add a network and try again!!")>
    <InlineData("CmdSinkSelection", "Sink Selection")>
    <InlineData("CmdSmooth3DLine", "Smooth 3D Line")>
    <InlineData("CmdStoreAreaOutletsByDrainagePointProximity", "Drainage Point Proximity Method")>
    <InlineData("CmdStoreAreaOutletsByJunctionIntersect", "Junction Intersect Method")>
    <InlineData("CmdStoreAreaOutletsByNextDownstreamArea", "Next Downstream Area Method")>
    <InlineData("CmdStoreFlowDirection", "No current network found, please add a network and try again!!")>
    <InlineData("CmdStreamSegmentLinePro", "CmdStreamSegmentLinePro.Click() is to be implemented.")>
    <InlineData("CmdWeightFac", "CmdWeightFac.Click() is to be implemented.")>
    <InlineData("CmdWshCentroid", "CmdWshCentroid.Click() is to be implemented.")>
    <InlineData("ToolAssignRelatedIdentifier", "Assign Related Identifier")>
    <InlineData("ToolBatchPointGeneration", "Batch Point Generation")>
    <InlineData("ToolMainPathTracing", "Main Flow Path Tracing")>
    <InlineData("ToolTraceByNextDownIDAttribute", "Trace By NextDownID Attribute")>
    Public Sub Command_RunsToItsFormOrMessage(ByVal className As String, ByVal expected As String)
        AssertSeen(Run(className), expected)
    End Sub
    ' A shapefile made in a new folder and put into the focus map (the map's only layer unless keep): fields as
    ' "NAME:I NAME:D NAME:S" (integer, double, text); each row holds the coordinates (x, y, x, y, ...) and the values.
    Private Shared Function Shapes(ByVal name As String, ByVal kind As esriGeometryType, ByVal fieldSpec As String, ByVal rows As Object()(), Optional ByVal keep As Boolean = False, Optional ByVal dir As String = Nothing) As IFeatureClass
        If dir Is Nothing Then dir = NewFolder()
        Dim ws As IFeatureWorkspace = CType(New ShapefileWorkspaceFactoryClass().OpenFromFile(dir, 0), IFeatureWorkspace)
        Dim fc As IFeatureClass = Shapefile(ws, name, kind, fieldSpec, rows)
        If Not keep Then Host.Session.Document.FocusMap.ClearLayers()
        Host.LayerLoader.Add(App, IO.Path.Combine(dir, name & ".shp"))
        Return fc
    End Function

    ' A polygon shapefile "DerangedPoly" with the sink fields: one square a feature, with the fill depths given and
    ' ISSINK 0; it is the only layer of the focus map.
    Private Shared Function DerangedPolygons(ByVal depths As Double()) As IFeatureClass
        Return Shapes("DerangedPoly", esriGeometryType.esriGeometryPolygon, "ISSINK:I FILLDEPTH:D FILLAREA:D FILLVOLUME:D DRAINAREA:D",
                      depths.Select(Function(d, i) New Object() {Square(20 * i, 0), 0, d}).ToArray())
    End Function

    ' The values of a field, in the order of the rows.
    Private Shared Function Values(ByVal fc As IFeatureClass, ByVal field As String) As List(Of Object)
        Dim l As New List(Of Object)
        Dim c As IFeatureCursor = fc.Search(Nothing, False)
        Dim f As IFeature = c.NextFeature()
        While f IsNot Nothing
            l.Add(f.Value(fc.FindField(field)))
            f = c.NextFeature()
        End While
        Return l
    End Function

    ' Sets controls of a form by name (a text, or True/False for a check box) and accepts it with its OK button.
    Private Shared Sub Accept(ByVal f As Form, ParamArray ByVal nameValues() As String)
        For i As Integer = 0 To nameValues.Length - 1 Step 2
            Dim c As Control = f.Controls.Find(nameValues(i), True)(0)
            If TypeOf c Is CheckBox Then
                CType(c, CheckBox).Checked = CBool(nameValues(i + 1))
            ElseIf TypeOf c Is RadioButton Then
                CType(c, RadioButton).Checked = CBool(nameValues(i + 1))
            ElseIf TypeOf c Is ComboBox AndAlso CType(c, ComboBox).Items.Contains(nameValues(i + 1)) Then
                CType(c, ComboBox).SelectedItem = nameValues(i + 1)
            Else
                c.Text = nameValues(i + 1)
            End If
        Next
        CType(f.Controls.Find("cmdOK", True)(0), Button).PerformClick()
    End Sub

    ' Behind its form: the limits typed in go to the sink selection, which marks (ISSINK 1) the polygons deeper than
    ' the minimum depth through the host's feature layer and field calculation tools.
    <Fact>
    Public Sub SinkSelection_MarksThePolygonsBeyondTheFormsLimits()
        Dim fc = DerangedPolygons({1, 3, 5})
        Dim seen = Run("CmdSinkSelection", Sub(f) If f.GetType().Name = "FormSinkSelection" Then Accept(f, "txtMinDepth", "2", "chkOverwrite", "False"))
        AssertSeen(seen, "Sink Selection successfully completed.")
        Assert.Equal({0, 1, 1}, Values(fc, "ISSINK").Select(Function(v) CInt(v)))
    End Sub

    ' Populate DrainArea: each catchment's DRAINAREA is its area plus that of the adjoint catchment of its GRIDID (a
    ' join), and each drainage line takes its catchment's (a join by DRAINID).
    <Fact>
    Public Sub PopulateDrainArea_AddsTheAdjointAreaAndPassesItToTheLines()
        Dim d As String = NewFolder()
        Dim lines = Shapes("DrainageLine", esriGeometryType.esriGeometryPolyline, "HYDROID:I DRAINID:I DRAINAREA:D",
                           {New Object() {New Double() {0, 0, 1, 1}, 11, 1}, New Object() {New Double() {20, 0, 21, 1}, 12, 2}}, dir:=d)
        Dim cats = Shapes("Catchment", esriGeometryType.esriGeometryPolygon, "HYDROID:I GRIDID:I DRAINAREA:D",
                          {New Object() {Square(0, 0), 1, 1}, New Object() {Square(20, 0), 2, 2}}, True, d)
        Shapes("AdjointCatchment", esriGeometryType.esriGeometryPolygon, "GRIDID:I", {New Object() {New Double() {20, 10, 20, 40, 30, 40, 30, 10, 20, 10}, 2}}, True, d)
        Dim seen = Run("CmdPopulateDrainAreaforDL", Sub(f) If f.GetType().Name = "frmInputs" Then Accept(f, "CBOAPINPUT1", "DrainageLine", "CBOAPINPUT2", "Catchment", "CBOAPINPUT3", "AdjointCatchment"))
        AssertSeen(seen, "Populate DrainArea for Drainage Line successfully completed.")
        Assert.Equal({100.0, 400.0}, Values(cats, "DRAINAREA").Select(Function(v) CDbl(v)))
        Assert.Equal({100.0, 400.0}, Values(lines, "DRAINAREA").Select(Function(v) CDbl(v)))
    End Sub

    ' Store Area Outlets by Next Downstream Area: a selected area without an outlet takes the JUNCTIONID of the first
    ' area downstream (by NEXTDOWNID) that has one, whether that one is selected or not; the others stay.
    <Fact>
    Public Sub StoreAreaOutletsByNextDownstreamArea_TakesTheOutletDownstream_AlsoBeyondTheSelection()
        Dim fc = Shapes("Area", esriGeometryType.esriGeometryPolygon, "HYDROID:I NEXTDOWNID:I JUNCTIONID:I",
                        {New Object() {Square(0, 0), 1, 2}, New Object() {Square(20, 0), 2, 3, -1}, New Object() {Square(40, 0), 3, -1, 100}})
        CType(MapLayer("Area"), IFeatureSelection).Add(fc.GetFeature(0))
        Dim seen = Run("CmdStoreAreaOutletsByNextDownstreamArea", Sub(f) If f.GetType().Name = "frmInputs" Then CType(f.Controls.Find("cmdOK", True)(0), Button).PerformClick())
        AssertSeen(seen, "Next Downstream Area Method successfully completed.")
        Assert.Equal({100, -1, 100}, Values(fc, "JUNCTIONID").Select(Function(v) CInt(v)))
    End Sub

    ' Node/Link Schema Generation: each schema polygon chosen on the form (an optional layer, Null unless chosen) gets
    ' a node (source type 1) and a link (type 1) to its junction's node; the junctions with a next one downstream
    ' (NEXTDOWNID) and a schema role get a node each (source type 2) and a link (type 2) to the next one.
    <Fact>
    Public Sub NodeLinkSchema_LinksEachJunctionToTheNextOne()
        Dim d As String = NewFolder()
        Shapes("SchemaPoly", esriGeometryType.esriGeometryPolygon, "HYDROID:I JUNCTIONID:I", {New Object() {Square(0, 0), 1, 11}, New Object() {Square(20, 0), 2, 12}}, dir:=d)
        Shapes("SchemaJunction", esriGeometryType.esriGeometryPoint, "HYDROID:I NEXTDOWNID:I SCHEMAROLE:I", {New Object() {New Double() {5, 0}, 11, 12, 1}, New Object() {New Double() {25, 0}, 12, -1, 1}}, True, d)
        Dim seen = Run("CmdNodeLinkSchemaGeneration", Sub(f) If f.GetType().Name = "frmInputs" Then Accept(f, "CBOAPINPUT1", "SchemaPoly"))
        AssertSeen(seen, "Node/Link Schema Generation successfully completed.")
        Assert.Equal({"1", "2", "1", "2"}, Values(MapLayer("SchemaNode").FeatureClass, "SRCTYPE").Select(Function(v) CStr(v)))
        Assert.Equal({"1", "1", "2"}, Values(MapLayer("SchemaLink").FeatureClass, "LINKTYPE").Select(Function(v) CStr(v)))
    End Sub

    ' Smooth 3D Line: each 3D line gets a smoothed copy in the SmoothLine3D class it creates, keyed by its HydroID.
    <Fact>
    Public Sub Smooth3DLine_WritesASmoothedCopyOfEachLine()
        Shapes("Line3D", esriGeometryType.esriGeometryPolyline, "HYDROID:I", {New Object() {New Double() {0, 0, 1, 1, 2, 0, 3, 1}, 7}})
        Dim seen = Run("CmdSmooth3DLine", Sub(f) If f.GetType().Name = "frmInputs" Then CType(f.Controls.Find("cmdOK", True)(0), Button).PerformClick())
        AssertSeen(seen, "Smooth 3D Line successfully completed.")
        Assert.Equal({"7"}, Values(MapLayer("SmoothLine3D").FeatureClass, "LINE3DID").Select(Function(v) CStr(v)))
    End Sub
    ' Remove User Selected Watershed: the selected watershed goes, with the watershed points whose DRAINID is its
    ' HYDROID (the layers the configuration's FORUSERREMOVE node names); the others stay.
    <Fact>
    Public Sub NSSRemoveWatershed_DeletesTheSelectedWatershedAndItsPoints()
        Dim d As String = NewFolder()
        Dim wsh = Shapes("Watershed", esriGeometryType.esriGeometryPolygon, "HYDROID:I", {New Object() {Square(0, 0), 1}, New Object() {Square(20, 0), 2}}, dir:=d)
        Dim pts = Shapes("WatershedPoint", esriGeometryType.esriGeometryPoint, "DRAINID:I", {New Object() {New Double() {5, 5}, 1}, New Object() {New Double() {25, 5}, 2}}, True, d)
        CType(MapLayer("Watershed"), IFeatureSelection).Add(wsh.GetFeature(0))
        Dim n As Integer = 0
        Dim seen = Run("CmdNSSRemoveWatershed", Sub(f)
                                                    If f.GetType().Name <> "frmInputs" Then Return
                                                    n += 1
                                                    Accept(f, "CBOAPINPUT1", If(n = 1, "Watershed", "WatershedPoint"))
                                                End Sub)
        AssertSeen(seen, "Please confirm to delete 1 feature(s) in Watershed layer")
        Assert.Equal({"2"}, Values(wsh, "HYDROID").Select(Function(v) CStr(v)))
        Assert.Equal({"2"}, Values(pts, "DRAINID").Select(Function(v) CStr(v)))
    End Sub

    ' Compute Line Parameters: the LENGTH parameter the configuration offers goes into each line's LENGTH field.
    <Fact>
    Public Sub ComputeLineParameters_WritesEachLinesLength()
        Dim fc = Shapes("Lines", esriGeometryType.esriGeometryPolyline, "LENGTH:D", {New Object() {New Double() {0, 0, 3, 4}}, New Object() {New Double() {0, 0, 0, 2}}})
        Dim seen = Run("CmdComputeLineParameter", Sub(f)
                                                      If f.GetType().Name = "frmInputs" Then CType(f.Controls.Find("cmdOK", True)(0), Button).PerformClick()
                                                      If f.GetType().Name = "FormSelectParameters" Then Accept(f)
                                                  End Sub)
        AssertSeen(seen, "Compute Line Parameters successfully completed!")
        Assert.Equal({5.0, 2.0}, Values(fc, "LENGTH").Select(Function(v) CDbl(v)))
    End Sub

    ' Error path: when every area already has its outlet there is nothing to store, and the command says so.
    <Fact>
    Public Sub StoreAreaOutletsByNextDownstreamArea_WithEveryOutletStored_SaysSo()
        Shapes("Area", esriGeometryType.esriGeometryPolygon, "HYDROID:I NEXTDOWNID:I JUNCTIONID:I", {New Object() {Square(0, 0), 1, -1, 100}})
        Dim seen = Run("CmdStoreAreaOutletsByNextDownstreamArea", Sub(f) If f.GetType().Name = "frmInputs" Then CType(f.Controls.Find("cmdOK", True)(0), Button).PerformClick())
        AssertSeen(seen, "There are no features in the input Area layer with JUNCTIONID null or equal to -1.")
    End Sub

    ' Error path: OK on the layer form when no line layer is in the map is refused; the command ends with the form
    ' and runs no operation.
    <Fact>
    Public Sub FindNextDownStreamLine_WithNoLineLayerInTheMap_GoesNoFurther()
        Host.Session.Document.FocusMap.ClearLayers()
        Dim seen = Run("CmdFindNextDownStreamLine", Sub(f) If f.GetType().Name = "frmInputs" Then CType(f.Controls.Find("cmdOK", True)(0), Button).PerformClick())
        Assert.Single(seen)
        Assert.Equal("Find Next Downstream Line", seen(0).Title)
    End Sub

    ' Assign HydroID: the layers chosen on the form get HydroIDs from the unique-ID tables of their workspace.
    <Fact>
    Public Sub AssignHydroID_GivesEachFeatureAHydroID()
        ' The map holds just the layer (the tables earlier tests left in it are taken out).
        Dim tables As IStandaloneTableCollection = CType(CType(App.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument).FocusMap, IStandaloneTableCollection)
        While tables.StandaloneTableCount > 0
            tables.RemoveStandaloneTable(tables.StandaloneTable(0))
        End While
        Dim fc = Shapes("Pts", esriGeometryType.esriGeometryPoint, "HydroID:I", {New Object() {New Double() {1, 1}}, New Object() {New Double() {2, 2}}})
        Dim seen = Run("CmdAssignHydroID", Sub(f)
                                                If f.GetType().Name <> "FormAssignHydroID" Then Return
                                                Dim ws As ComboBox = CType(f.Controls.Find("cboWorkspace", True)(0), ComboBox)
                                                ws.SelectedIndex = ws.FindStringExact(CType(fc, IDataset).Workspace.PathName)
                                                CType(f.Controls.Find("lstLayers", True)(0), ListBox).SelectedItems.Add("Pts")
                                                CType(f.Controls.Find("cmdOK", True)(0), Button).PerformClick()
                                            End Sub)
        AssertSeen(seen, "HydroIDs were successfully assigned")
        Dim ids = Values(fc, "HydroID")
        Assert.True(ids.All(Function(v) CInt(v) > 0) AndAlso ids.Distinct().Count() = 2, String.Join(",", ids))
    End Sub

    ' Drainage Area Centroid: a point a drainage area, inside it, its DRAINID the area's HydroID, in the Centroid
    ' feature class it creates beside the areas.
    <Fact>
    Public Sub DrainageAreaCentroid_PutsAPointInEachArea()
        Shapes("DrainageArea", esriGeometryType.esriGeometryPolygon, "HydroID:I", {New Object() {Square(0, 0), 7}, New Object() {Square(20, 0), 8}})
        Dim seen = Run("CmdDrainageAreaCentroid", Sub(f) If f.GetType().Name = "frmInputs" Then CType(f.Controls.Find("cmdOK", True)(0), Button).PerformClick())
        AssertSeen(seen, "Drainage Area Centroid successfully completed.")
        Dim centroids As IFeatureClass = MapLayer("Centroid").FeatureClass
        Assert.Equal({"7", "8"}, Values(centroids, "DRAINID").Select(Function(v) CStr(v)))
        Assert.Equal({5.0, 25.0}, Values(centroids, "Shape").Select(Function(g) CType(g, IPoint).X))
    End Sub

    ' Accumulate Attributes, traced by NextDownID: each line gets the sum of its own and its upstream lines' values.
    <Fact>
    Public Sub AccumulateAttributes_ByNextDownID_SumsTheUpstreamValues()
        Dim fc = Shapes("Lines", esriGeometryType.esriGeometryPolyline, "HydroID:I NextDownID:I Area:D AccArea:D",
                        {New Object() {New Double() {0, 0, 1, 1}, 1, 3, 1.5}, New Object() {New Double() {2, 0, 1, 1}, 2, 3, 2.0},
                         New Object() {New Double() {1, 1, 1, 2}, 3, -1, 4.0}})
        Dim seen = Run("CmdAccumulateAttributes", Sub(f) If f.GetType().Name = "FormAccumulateAttributes" Then _
            Accept(f, "radNextDownID", "True", "cboNextDownFC", "Lines", "cboNextDownField", "NextDownID", "cboSourceFC", "Lines",
                   "cboSourceField", "Area", "cboTargetFC", "Lines", "cboTargetField", "AccArea", "optSum", "True"))
        AssertSeen(seen, "Accumulate Attributes successfully completed.")
        Assert.Equal({1.5, 2.0, 7.5}, Values(fc, "AccArea").Select(Function(v) CDbl(v)))
    End Sub

    ' Error path: tracing by NextDownID needs the HydroID field on the traced layer.
    <Fact>
    Public Sub AccumulateAttributes_ByNextDownID_WithoutHydroID_SaysSo()
        Shapes("Lines", esriGeometryType.esriGeometryPolyline, "NextDownID:I Area:D AccArea:D", {New Object() {New Double() {0, 0, 1, 1}, -1, 1.5}})
        Dim seen = Run("CmdAccumulateAttributes", Sub(f) If f.GetType().Name = "FormAccumulateAttributes" Then _
            Accept(f, "radNextDownID", "True", "cboNextDownFC", "Lines", "cboNextDownField", "NextDownID", "cboSourceFC", "Lines",
                   "cboSourceField", "Area", "cboTargetFC", "Lines", "cboTargetField", "AccArea", "optSum", "True"))
        AssertSeen(seen, "HydroID field not found!")
    End Sub

    ' Consolidate Attributes: each area gets the sum of the values of the points related to it (by the relationship
    ' class of the workspace: area HydroID, point AreaID).
    <Fact>
    Public Sub ConsolidateAttributes_SumsTheRelatedValues()
        Dim d As String = NewFolder()
        Dim areas = Shapes("Areas", esriGeometryType.esriGeometryPolygon, "HydroID:I Total:D", {New Object() {Square(0, 0), 1}, New Object() {Square(20, 0), 2}}, dir:=d)
        Dim pts = Shapes("Pts", esriGeometryType.esriGeometryPoint, "AreaID:I Val:D",
                         {New Object() {New Double() {1, 1}, 1, 2.5}, New Object() {New Double() {2, 2}, 1, 1.0}, New Object() {New Double() {21, 1}, 2, 4.0}}, True, d)
        Dim ws As IRelationshipClassContainer = CType(CType(areas, IDataset).Workspace, IRelationshipClassContainer)
        ws.CreateRelationshipClass("AreasHasPts", CType(areas, IObjectClass), CType(pts, IObjectClass), "Pts", "Areas", esriRelCardinality.esriRelCardinalityOneToMany,
                                   esriRelNotification.esriRelNotificationNone, False, False, Nothing, "HydroID", "", "AreaID", "")
        Dim seen = Run("CmdConsolidateAttributes", Sub(f) If f.GetType().Name = "FormConsolidateAttributes" Then _
            Accept(f, "cboSourceFC", "Pts", "cboSourceField", "Val", "cboTargetLayer", "Areas", "cboTargetField", "Total", "optSum", "True"))
        AssertSeen(seen, "Consolidate Attributes successfully completed.")
        Assert.Equal({3.5, 4.0}, Values(areas, "Total").Select(Function(v) CDbl(v)))
    End Sub

    ' Find Next Downstream Line runs the tool of the part's geoprocessing functions (004) through the host's
    ' geoprocessor: each line's NextDownID is the HydroID of the line starting at its end node.
    <Fact>
    Public Sub FindNextDownStreamLine_LinksEachLineToTheNextOne()
        Dim fc = Shapes("DrainageLine", esriGeometryType.esriGeometryPolyline, "HydroID:I FROMNODE:I TONODE:I NextDownID:I",
                        {New Object() {New Double() {0, 0, 1, 1}, 1, 1, 3}, New Object() {New Double() {2, 0, 1, 1}, 2, 2, 3},
                         New Object() {New Double() {1, 1, 1, 2}, 3, 3, 4}})
        Dim seen = Run("CmdFindNextDownStreamLine", Sub(f) If f.GetType().Name = "frmInputs" Then CType(f.Controls.Find("cmdOK", True)(0), Button).PerformClick())
        AssertSeen(seen, "Find Next Downstream Line successfully completed.")
        Assert.Equal({"3", "3", "-1"}, Values(fc, "NextDownID").Select(Function(v) CStr(v)))
    End Sub

    ' Generate From/To Node for Lines: each line's end points get node numbers, the same where lines meet (the
    ' attribute indexes of the two fields are the host's index tools).
    <Fact>
    Public Sub GenerateFNTN_NumbersTheNodes_LinesThatMeetShareOne()
        Dim fc = Shapes("DrainageLine", esriGeometryType.esriGeometryPolyline, "HydroID:I FROMNODE:I TONODE:I",
                        {New Object() {New Double() {0, 0, 1, 1}, 1}, New Object() {New Double() {2, 0, 1, 1}, 2}, New Object() {New Double() {1, 1, 1, 2}, 3}})
        Dim seen = Run("CmdGenerateFNTN", Sub(f) If f.GetType().Name = "frmInputs" Then CType(f.Controls.Find("cmdOK", True)(0), Button).PerformClick())
        AssertSeen(seen, "Generate From/To Node for Lines successfully completed.")
        Assert.Equal({"1", "3", "2"}, Values(fc, "FROMNODE").Select(Function(v) CStr(v)))
        Assert.Equal({"2", "2", "4"}, Values(fc, "TONODE").Select(Function(v) CStr(v)))
    End Sub

    ' Clicks OK on a layer form under a watcher of its own and adds the dialogs the click opens to seen: they open
    ' inside the outer watcher's timer tick, where that watcher gets no tick (the form itself is left to the outer).
    Private Shared Sub ClickOK(ByVal f As Form, ByVal seen As List(Of Host.DialogWatcher.Dialog))
        Using w As New Host.DialogWatcher()
            w.Leave(f)
            CType(f.Controls.Find("cmdOK", True)(0), Button).PerformClick()
            seen.AddRange(w.Seen)
        End Using
    End Sub

    ' An empty polygon class in the feature dataset of the document's geodatabase named after the map (where the
    ' layer form puts its outputs), not in the map.
    Private Shared Function Target(ByVal name As String, ByVal fieldSpec As String) As IFeatureClass
        Dim fds As String = IO.Path.Combine(Dir, "ah.gdb", "Layers")
        IO.Directory.CreateDirectory(fds)
        Dim fc = Shapes(name, esriGeometryType.esriGeometryPolygon, fieldSpec, {}, True, fds)
        Host.Session.Document.FocusMap.DeleteLayer(MapLayer(name))
        Return fc
    End Function

    ' Accumulate Shapes, traced by NextDownID: each area's target shape is its own merged with its upstream ones'.
    <Fact>
    Public Sub AccumulateShapes_ByNextDownID_MergesEachAreaWithItsUpstreamOnes()
        Shapes("Areas", esriGeometryType.esriGeometryPolygon, "HYDROID:I NEXTDOWNID:I",
               {New Object() {Square(0, 0), 1, 3}, New Object() {Square(20, 0), 2, 3}, New Object() {Square(10, 20), 3, -1}})
        Dim acc = Target("ShapeAcc", "FEATUREID:I")
        Dim inner As New List(Of Host.DialogWatcher.Dialog)
        Dim seen = Run("CmdAccumulateShapes", Sub(f)
                                                  If f.GetType().Name = "frmAccumulateShape" Then Accept(f, "cboNextDownFC", "Areas", "cboSourceFC", "Areas")
                                                  If f.GetType().Name = "frmInputs" Then ClickOK(f, inner)
                                              End Sub)
        AssertSeen(seen, "Accumulate shapes completed successfully.")
        Assert.Equal({"1", "2", "3"}, Values(acc, "FEATUREID").Select(Function(v) CStr(v)))
        Assert.Equal({100.0, 100.0, 300.0}, Values(acc, "Shape").Select(Function(g) CType(g, IArea).Area))
    End Sub

    ' Adjoint Catchment Processing (layers in the document's geodatabase, which the layer form offers first): the
    ' lines take their catchment's HydroID (by GRIDID), the catchments the next one down, and the catchment where
    ' two meet gets an adjoint catchment of its upstream area.
    <Fact>
    Public Sub AdjointCatchmentProcessing_GivesTheConfluenceItsUpstreamArea()
        Dim gdb As String = IO.Path.Combine(Dir, "ah.gdb")
        Dim lines = Shapes("DrainageLine", esriGeometryType.esriGeometryPolyline, "FROMNODE:I TONODE:I GRIDID:I HYDROID:I NEXTDOWNID:I DRAINID:I",
                           {New Object() {New Double() {5, 10, 15, 20}, 1, 3, 1, 11, 13}, New Object() {New Double() {25, 10, 15, 20}, 2, 3, 2, 12, 13},
                            New Object() {New Double() {15, 20, 15, 30}, 3, 4, 3, 13, -1}}, dir:=gdb)
        Dim cats = Shapes("Catchment", esriGeometryType.esriGeometryPolygon, "GRIDID:I HYDROID:I NEXTDOWNID:I",
                          {New Object() {Square(0, 0), 1, 21}, New Object() {Square(20, 0), 2, 22}, New Object() {Square(10, 20), 3, 23}}, True, gdb)
        Dim adj = Target("AdjointCatchment", "GRIDID:I HYDROID:I DRAINID:I")
        Dim inner As New List(Of Host.DialogWatcher.Dialog)
        Dim seen = Run("CmdAdjointCatchmentProcessing", Sub(f) If f.GetType().Name = "frmInputs" Then ClickOK(f, inner))
        AssertSeen(seen, "Accumulate shapes completed successfully.")
        Assert.Equal({"21", "22", "23"}, Values(lines, "DRAINID").Select(Function(v) CStr(v)))
        Assert.Equal({"23", "23", "-1"}, Values(cats, "NEXTDOWNID").Select(Function(v) CStr(v)))
        Assert.Equal({"23"}, Values(adj, "DRAINID").Select(Function(v) CStr(v)))
        Assert.Equal({200.0}, Values(adj, "Shape").Select(Function(g) CType(g, IArea).Area))
    End Sub

End Class

' Outside ArcHydroToolsTests, so that other test classes can call it without starting that class's session.
Friend Module MapLayers
    ' The feature layer of the focus map with that name.
    Friend Function MapLayer(ByVal name As String) As IFeatureLayer
        Dim m As IMap = Host.Session.Document.FocusMap
        For i As Integer = 0 To m.LayerCount - 1
            If m.Layer(i).Name = name Then Return CType(m.Layer(i), IFeatureLayer)
        Next
        Throw New Xunit.Sdk.XunitException("no layer " & name)
    End Function
End Module
