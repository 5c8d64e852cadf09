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
        Dim d As String = IO.Path.Combine(IO.Path.GetTempPath(), "aht005_" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(d)
        Return d
    End Function

    Private Shared Function StartApp() As IApplication
        Dim a As IApplication = Host.Session.Start()
        Host.Session.OpenDocument(IO.Path.Combine(Dir, "ah.mxd"))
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

    ' The others open their form (title: the layers and options it asks for) or stop at the code's own message.
    <Theory>
    <InlineData("ApEFMUnitPatch", "Unit Patch Input Layers.")>
    <InlineData("CmdAccumulateAttributes", "NetworkAnalysisExt is not loaded!")>
    <InlineData("CmdAccumulateShapes", "Accumulate Shapes")>
    <InlineData("CmdAdjointCatchmentProcessing", "Adjoint Catchment Processing")>
    <InlineData("CmdAssignHydroID", "Assign Hydro ID")>
    <InlineData("CmdAssignRelatedIdentifier", "No target feature found at given Location")>
    <InlineData("CmdAssignStreamSlope", "Assign Stream Slope")>
    <InlineData("CmdCalcDSLEdges", "NetworkAnalysisExt is not loaded!")>
    <InlineData("CmdCalcDSLJunctions", "NetworkAnalysisExt is not loaded!")>
    <InlineData("CmdComputeLineParameter", "LineParams node not defined under ApFunctions.")>
    <InlineData("CmdComputeSubwatershedParameter", "Spatial Analyst is required for this operation.")>
    <InlineData("CmdConsolidateAttributes", "Consolidate Attributes")>
    <InlineData("CmdConstruct3DLine", "Construct 3D Line")>
    <InlineData("CmdDataMgmtAttrib", "ApLayers[@TagName='DataMgmtAttrib'] does not exist")>
    <InlineData("CmdDataMgmtDEMManip", "ApLayers[@TagName='DataMgmtDEMManip'] does not exist")>
    <InlineData("CmdDataMgmtNet", "ApLayers[@TagName='DataMgmtNet'] does not exist")>
    <InlineData("CmdDataMgmtTerMorphology", "ApLayers[@TagName='DataMgmtTerrainMorphology'] does not exist")>
    <InlineData("CmdDataMgmtTerrain", "ApLayers[@TagName='DataMgmtTerrain'] does not exist")>
    <InlineData("CmdDataMgmtWshed", "ApLayers[@TagName='DataMgmtWshed'] does not exist")>
    <InlineData("CmdDataMgtWatershedChars", "ApLayers[@TagName='DataMgmtWshedChars'] does not exist")>
    <InlineData("CmdDrainageAreaCentroid", "Drainage Area Centroid")>
    <InlineData("CmdDrainageBoundaryCharacterization", "Drainage Boundary Characterization")>
    <InlineData("CmdDrainageBoundaryDefinition", "Drainage Boundary Definition")>
    <InlineData("CmdFindNextDownstreamJunction", "NetworkAnalysisExt is not loaded!")>
    <InlineData("CmdFindNextDownStreamLine", "Find Next Downstream Line")>
    <InlineData("CmdFlowPathParametersfrom2DLine", "Flow Path Parameters from 2D Line")>
    <InlineData("CmdFlowPathParametersfrom3DLine", "Flow Path Parameters from 3D Line")>
    <InlineData("CmdGenerateFNTN", "Generate From/To Node for Lines")>
    <InlineData("CmdHelp", "CmdHelp, hhctrl.ocx")>
    <InlineData("CmdHydroNetworkGeneration", "Hydro Network Generation")>
    <InlineData("CmdNodeLinkSchemaGeneration", "Node/Link Schema Generation")>
    <InlineData("CmdNSSBasinCompare", "Basin Comparison")>
    <InlineData("CmdNSSBatchRegression", "FindLayers,-192")>
    <InlineData("CmdNSSDataMgt", "CmdNSSDataMgt:")>
    <InlineData("CmdNSSFloodFrequency", "FindLayers,-192")>
    <InlineData("CmdNSSGageSelection", "Similar Gage Selection")>
    <InlineData("CmdNSSLPGageExtrapolation", "LP Gage Extrapolation")>
    <InlineData("CmdNSSRecalcSlope", "Recalculate 1085 Slope")>
    <InlineData("CmdNSSRemoveWatershed", "ApLayer[@TagName='FORUSERREMOVE'] is not found")>
    <InlineData("CmdPopulateDrainAreaforDL", "Populate DrainArea for Drainage Line")>
    <InlineData("CmdSetFlowDirection", "NetworkAnalysisExt is not loaded!")>
    <InlineData("CmdSinkSelection", "Sink Selection")>
    <InlineData("CmdSmooth3DLine", "Smooth 3D Line")>
    <InlineData("CmdStoreAreaOutletsByDrainagePointProximity", "Drainage Point Proximity Method")>
    <InlineData("CmdStoreAreaOutletsByJunctionIntersect", "Junction Intersect Method")>
    <InlineData("CmdStoreAreaOutletsByNextDownstreamArea", "Next Downstream Area Method")>
    <InlineData("CmdStoreFlowDirection", "NetworkAnalysisExt is not loaded!")>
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
    ' A polygon shapefile "DerangedPoly" with the sink fields: one square a feature, with the fill depths given and
    ' ISSINK 0; it is the only layer of the focus map.
    Private Shared Function DerangedPolygons(ByVal depths As Double()) As IFeatureClass
        Dim d As String = NewFolder()
        Dim ws As IFeatureWorkspace = CType(New ShapefileWorkspaceFactoryClass().OpenFromFile(d, 0), IFeatureWorkspace)
        Dim flds As IFieldsEdit = New FieldsClass
        Dim gd As IGeometryDefEdit = New GeometryDefClass
        gd.GeometryType_2 = esriGeometryType.esriGeometryPolygon
        Dim shp As IFieldEdit = New FieldClass
        shp.Name_2 = "Shape" : shp.Type_2 = esriFieldType.esriFieldTypeGeometry : shp.GeometryDef_2 = CType(gd, IGeometryDef)
        flds.AddField(shp)
        For Each n As String In {"ISSINK", "FILLDEPTH", "FILLAREA", "FILLVOLUME", "DRAINAREA"}
            Dim f As IFieldEdit = New FieldClass
            f.Name_2 = n : f.Type_2 = If(n = "ISSINK", esriFieldType.esriFieldTypeInteger, esriFieldType.esriFieldTypeDouble)
            flds.AddField(f)
        Next
        Dim fc As IFeatureClass = ws.CreateFeatureClass("DerangedPoly", flds, Nothing, Nothing, esriFeatureType.esriFTSimple, "Shape", "")
        For i As Integer = 0 To depths.Length - 1
            Dim pc As IPointCollection = New PolygonClass
            For Each xy In {New Double() {0, 0}, New Double() {0, 10}, New Double() {10, 10}, New Double() {10, 0}, New Double() {0, 0}}
                Dim p As IPoint = New PointClass
                p.PutCoords(xy(0) + 20 * i, xy(1))
                pc.AddPoint(p)
            Next
            Dim feat As IFeature = fc.CreateFeature()
            feat.Shape = CType(pc, IGeometry)
            feat.Value(fc.FindField("ISSINK")) = 0
            feat.Value(fc.FindField("FILLDEPTH")) = depths(i)
            feat.Store()
        Next
        Host.Session.Document.FocusMap.ClearLayers()
        Host.LayerLoader.Add(App, IO.Path.Combine(d, "DerangedPoly.shp"))
        Return fc
    End Function

    ' Sets controls of a form by name (a text, or True/False for a check box) and accepts it with its OK button.
    Private Shared Sub Accept(ByVal f As Form, ParamArray ByVal nameValues() As String)
        For i As Integer = 0 To nameValues.Length - 1 Step 2
            Dim c As Control = f.Controls.Find(nameValues(i), True)(0)
            If TypeOf c Is CheckBox Then CType(c, CheckBox).Checked = CBool(nameValues(i + 1)) Else c.Text = nameValues(i + 1)
        Next
        CType(f.Controls.Find("cmdOK", True)(0), Button).PerformClick()
    End Sub

    ' Behind its form: the limits typed in go to the sink selection, which marks the polygons through the host's
    ' geoprocessing tools (not part of the stand-in): the run ends at the code's own message naming the tool.
    <Fact>
    Public Sub SinkSelection_TakesTheFormsLimits_AndStopsAtTheHostsGeoprocessingTool()
        DerangedPolygons({1, 3, 5})
        Dim seen = Run("CmdSinkSelection", Sub(f) If f.GetType().Name = "FormSinkSelection" Then Accept(f, "txtMinDepth", "2", "chkOverwrite", "False"))
        Assert.Equal(2, seen.Count)
        AssertSeen(seen, "The geoprocessing tool MakeFeatureLayer_management is not available")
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

End Class
