Imports System.Windows.Forms
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.PRIREFEN.GeoICPR

' The jobs of 017: the toolbar "GeoICPR Tools" with its menu, the list commands and their forms, the two tools,
' the floodplain commands, Data Management and Help clicked as the host clicks them, and the function factory
' with its geoprocessing functions run as the host's geoprocessor runs them.
Public Class GeoICPRTests

    Private Const P As String = "ESRI.PRIREFEN.GeoICPR."

    ' The toolbar holds the two type lists with their tools, the post-processing menu and Help; the menu holds the
    ' two floodplain commands. Every item is a command of this part.
    <Fact>
    Public Sub ToolbarAndMenu_AreRegistered_AndTheirItemsAreTheCommands()
        Host.Session.Start()
        Dim bar As New GeoICPRTools
        Assert.Equal("GeoICPR Tools", bar.Caption)
        Assert.Equal({"SeedPointList", "CreateICPRSeedPoint", "ICPRLinkList", "CreateICPRLink", "MenuPostProc", "Help"}.Select(Function(s) P & s), Items(bar))
        Dim ids As List(Of String) = Items(New MenuPostProc)
        Assert.Equal({"FloodPlainDelineationNode", "FloodPlainDelineationLink"}.Select(Function(s) P & s), ids)
        For Each id As String In Items(bar).Where(Function(s) s <> P & "MenuPostProc").Concat(ids)
            Assert.NotNull(Host.Session.Commands.FindItem(id).AsCommand)
        Next
    End Sub

    ' The factory registers itself and lists its seven functions; it makes each by its name and gives Nothing for
    ' a name it does not know.
    <Fact>
    Public Sub Factory_IsRegistered_AndMakesItsFunctions()
        Host.Session.Start()
        Dim tools As String() = {"GenerateICPRNode", "GenerateICPRLink", "GenerateICPRBasin", "ImportFromICPR", "MosaicFloodplains", "FloodplainDelineationNode", "FloodplainDelineationLink"}
        Assert.Equal(tools.Select(Function(t) "GeoICPR Tools: " & t), Host.Geoprocessor.ListFunctions().Where(Function(s) s.StartsWith("GeoICPR")))
        Dim f As IGPFunctionFactory = New GPFunctionFactoryGeoICPR
        Assert.All(tools, Sub(t) Assert.NotNull(f.GetFunction(t)))
        Assert.Equal("Floodplain Processing", f.GetFunctionName("MosaicFloodplains").Category)
        Assert.Null(f.GetFunction("NoSuchTool"))
        Assert.Null(f.GetFunctionName("NoSuchTool"))
    End Sub

    ' Each type list fills its form's combo box from the configuration (ArcHydroTools.xml, ICPR function) and the
    ' first type picked makes the list's tool the current tool.
    <Theory>
    <InlineData("SeedPointList", "cboICPRSeedPoint", "CreateICPRSeedPoint", "STAGE/AREA,STAGE/VOLUME,MANHOLE,WEIR,BARREL,BRIDGE,CHANNEL")>
    <InlineData("ICPRLinkList", "cboICPRLink", "CreateICPRLink", "CHANNEL,PIPE,WEIR,RATINGCURVE,BREACH")>
    Public Sub TypeLists_OfferTheConfiguredTypes_AndActivateTheirTool(cmd As String, combo As String, tool As String, types As String)
        Host.Session.Start()
        Using w As New Host.DialogWatcher
            Host.Session.Commands.FindItem(P & cmd).Click()
            Assert.Empty(w.Seen)
        End Using
        Dim form As Form = If(cmd = "SeedPointList", CType(ApConfigGeoICPR.FRM_ICPRSEEDPOINTLIST, Form), ApConfigGeoICPR.FRM_ICPRLINKLIST)
        Dim cbo As ComboBox = CType(form.Controls.Find(combo, True).Single(), ComboBox)
        Assert.Equal(types.Split(","c), cbo.Items.Cast(Of String)())
        Assert.Equal(types.Split(","c)(0), cbo.Text)
        Assert.Equal(P & tool, CType(Host.Session.Application.CurrentTool, Host.CommandItem).Type.FullName)
    End Sub

    ' The tools and the floodplain commands ask for their layers on the layer form (closed here, as a cancel).
    <Theory>
    <InlineData("CreateICPRSeedPoint", "Create ICPR Seed Points: HydroJunction | HydroEdge | ICPRSeedPoint")>
    <InlineData("CreateICPRLink", "Create ICPR Links: ICPRNode | ICPRLink")>
    <InlineData("FloodPlainDelineationNode", "Floodplain Delineation (Node): Raw DEM | ICPR Basin | ICPR Floodplain | VariableDefinition | ICPR Node Result Table")>
    <InlineData("FloodPlainDelineationLink", "Floodplain Delineation (Link): ICPR Link | ICPR Node | ICPR Node Result Table | VariableDefinition | ICPR Basin | Raw DEM")>
    Public Sub ToolsAndFloodplainCommands_AskForTheirLayers(cmd As String, dialog As String)
        Host.Session.Start()
        Using w As New Host.DialogWatcher
            Dim item As Host.CommandItem = Host.Session.Commands.FindItem(P & cmd)
            item.Click()
            If TypeOf item.AsCommand Is ITool Then CType(item.AsCommand, ITool).OnMouseDown(1, 0, 10, 10)
            Assert.StartsWith(dialog, w.Seen.First().ToString())
        End Using
    End Sub

    ' Data Management loads the configuration and asks for its control layers (DataMgtConnectivity, as for part 025)
    ' on the layer form (closed here); Help reports the missing Windows help viewer itself.
    <Fact>
    Public Sub DataManagement_AsksForTheControlLayers_HelpReportsTheMissingViewer()
        Host.Session.Start()
        Using w As New Host.DialogWatcher
            Host.Session.Commands.FindItem(P & "DataManagement").Click()
            Assert.Equal("Data Management Connectivity: HydroJunction | HydroEdge | Drainage Area | Drainage Boundary", w.Seen.Single().ToString())
            Host.Session.Commands.FindItem(P & "Help").Click()
            Assert.Equal("Help", w.Seen.Last().Title)
        End Using
    End Sub

    ' The functions check their inputs before they work: each input layer that is not set is named.
    <Theory>
    <InlineData("GenerateICPRNode", "Input ICPRSeedPoint not properly set.")>
    <InlineData("GenerateICPRLink", "Input HYDRAULIC_ELEMENT_POINT not properly set.")>
    <InlineData("GenerateICPRBasin", "Input PreferentialLink not properly set.")>
    Public Sub GenerateFunctions_NameTheInputsNotSet(tool As String, text As String)
        Dim lines As List(Of String) = Run(tool)
        Assert.Contains(text, String.Join(vbLf, lines))
        Assert.Equal("Failed to execute (" & tool & ").", lines.Last())
    End Sub

    ' Import from ICPR reads the variable definitions first: in a folder without them it says so; the floodplain
    ' functions stop at the Spatial Analyst licence; Mosaic Floodplains finds no floodplain layer there.
    <Theory>
    <InlineData("ImportFromICPR", "The table VariableDefinition was not found")>
    <InlineData("FloodplainDelineationNode", "Please activate Spatial Analyst license and try again!")>
    <InlineData("FloodplainDelineationLink", "Please activate Spatial Analyst license and try again!")>
    <InlineData("MosaicFloodplains", "not properly set.")>
    Public Sub OtherFunctions_StopAtTheirOwnChecks(tool As String, text As String)
        Dim lines As List(Of String) = Run(tool, Data())
        Assert.Contains(text, String.Join(vbLf, lines))
    End Sub

    ' Generate ICPR Node on a feature dataset of a geodatabase whose node TYPE field has no domain: the workspace's
    ' dICPR_NODETYPE is assigned to it, the old nodes go, and each seed but a WEIR, BARREL or BRIDGE one becomes a
    ' node with a new HydroID, its type's code and the type's prefix (configuration) and HydroID as its name.
    <Fact>
    Public Sub GenerateICPRNode_OnAFeatureDataset_MakesANodeForEachSeedButStructures()
        Dim fd As IFeatureDataset = Nothing
        Dim gdb As String = Geodatabase(fd)
        Layer(fd, "ICPRSeedPoint", esriGeometryType.esriGeometryPoint, {"TYPE$"}, {Pt(1, 1), "STAGE/AREA"}, {Pt(2, 2), "WEIR"}, {Pt(3, 3), "MANHOLE"})
        Layer(fd, "ICPRNode", esriGeometryType.esriGeometryPoint, {"HYDROID", "ISINCLUDED", "NAME$", "TYPE"}, {Pt(9, 9), 99, 1, "OLD", 1})
        Dim lines As List(Of String) = Run("GenerateICPRNode", InDataset(gdb, "ICPRSeedPoint"), "", InDataset(gdb, "ICPRNode"))
        Assert.Contains("WARNING: dICPR_NODETYPE domain has been assigned to the field TYPE. You may need to remove and readd the layer ICPRNode to unlock the attributes table and reset its source.", lines)
        Assert.Equal({"2 ICPR Node feature(s) created based on Seed Point features.", "Succeeded (GenerateICPRNode)."}, lines.Skip(lines.Count - 2))
        Dim rows As List(Of Object()) = Values(fd, "ICPRNode", "HYDROID", "NAME", "TYPE", "ISINCLUDED")
        Assert.Equal({"SA", "MH"}, rows.Select(Function(r) CStr(r(1)).Substring(0, 2)))
        Assert.All(rows, Sub(r) Assert.Equal(CStr(r(1)).Substring(2), CStr(r(0))))
        Assert.Equal({1.0, 3.0}, rows.Select(Function(r) CDbl(r(2))))
        Assert.All(rows, Sub(r) Assert.Equal(1.0, CDbl(r(3))))
    End Sub

    ' Generate ICPR Link: a WEIR seed on a group link makes a WEIR link of it; of the group links holding a
    ' structure edge (CON) that crosses a group basin's outline, the one touching a control structure junction
    ' (CS) becomes a DROP STRUCTURE link and the other a PIPE link, each with a HydroID (part 004's tool). (Without
    ' channel nodes the split pass takes all staged links, as the host takes a layer with no selection: they come twice.)
    <Fact>
    Public Sub GenerateICPRLink_MakesStructureLinks_DropWhereAControlStructureIs()
        Dim fd As IFeatureDataset = Nothing
        Dim gdb As String = Geodatabase(fd)
        Layer(fd, "GroupBasin", esriGeometryType.esriGeometryPolygon, {"HYDROID"}, {Square(0, 0, 2), 1})
        Layer(fd, "ICPRSeedPoint", esriGeometryType.esriGeometryPoint, {"TYPE$"}, {Pt(3, 1), "WEIR"})
        Layer(fd, "GroupLink", esriGeometryType.esriGeometryPolyline, {"HYDROID"}, {Line(1, 1, 5, 1), 1}, {Line(1, 1.5, 5, 1.5), 2})
        Layer(fd, "HydroEdge", esriGeometryType.esriGeometryPolyline, {"HYDROID", "FLOWDIR", "HYDROEDGE_HYDRAULIC_TYPE_DESC$"}, {Line(1, 1, 5, 1), 21, 1, "CON"}, {Line(1, 1.5, 5, 1.5), 22, 1, "CON"})
        Layer(fd, "HydroJunction", esriGeometryType.esriGeometryPoint, {"HYDROID", "JUNCTION_TYPE_DESC$", "HYDRAULIC_TYPE_DESC$"}, {Pt(1, 1), 31, "X", "CS"})
        Layer(fd, "GroupJunction", esriGeometryType.esriGeometryPoint, {"FTYPE$"}, {Pt(1, 1), "X"})
        Layer(fd, "ICPRNode", esriGeometryType.esriGeometryPoint, {"HYDROID", "ISINCLUDED", "NAME$", "TYPE"}, {Pt(1, 1), 41, 1, "SA41", 1}, {Pt(5, 1), 42, 1, "SA42", 1})
        Layer(fd, "HYDRAULIC_ELEMENT_POINT", esriGeometryType.esriGeometryPoint, {"SUBELEMENTID", "JUNCTIONID", "SUBELEMENT_TYPE"}, {Pt(3, 1), 1, 31, 1})
        Layer(fd, "ICPRLink", esriGeometryType.esriGeometryPolyline, {"HYDROID", "NAME$", "TYPE"})
        Dim lines As List(Of String) = Run("GenerateICPRLink", {"GroupBasin", "ICPRSeedPoint", "GroupLink", "HydroEdge", "HydroJunction", "GroupJunction", "ICPRNode", "HYDRAULIC_ELEMENT_POINT", "ICPRLink"}.Select(Function(n) InDataset(gdb, n)).ToArray())
        Assert.Contains("1 WEIR/PIPE/BRIDGE and CHANNEL types ICPR Link feature(s) created based on WEIR/BARREL/BRIDGE type Seed Point features.", lines)
        Assert.Contains("2 PIPE, DROP STRUCTURE and CHANNEL types ICPR Link feature(s) created based on linear structures.", lines)
        Assert.Equal("Succeeded (GenerateICPRLink).", lines.Last())
        Dim rows As List(Of Object()) = Values(fd, "ICPRLink", "TYPE", "HYDROID")
        Assert.Equal({1.0, 4.0, 3.0}, rows.Take(3).Select(Function(r) CDbl(r(0))))
        Assert.All(rows, Sub(r) Assert.NotEqual(DBNull.Value, r(1)))
    End Sub

    ' Generate ICPR Basin without channel links: each group basin holding a stage/area node becomes an ICPR basin
    ' named "B" and the node's name, with a new HydroID; the old basins go.
    <Fact>
    Public Sub GenerateICPRBasin_MakesABasinOfEachGroupBasinWithItsNode()
        Dim fd As IFeatureDataset = Nothing
        Dim gdb As String = Geodatabase(fd)
        IO.File.WriteAllText(IO.Path.Combine(gdb, "FlowDir.asc"), "ncols 4" & vbLf & "nrows 2" & vbLf & "xllcorner 0" & vbLf & "yllcorner 0" & vbLf &
                             "cellsize 1" & vbLf & "NODATA_value -9999" & vbLf & "1 1 1 1" & vbLf & "1 1 1 1" & vbLf)
        Layer(fd, "ICPRNode", esriGeometryType.esriGeometryPoint, {"HYDROID", "NAME$", "TYPE"}, {Pt(1, 1), 41, "SA41", 1}, {Pt(3, 1), 42, "SA42", 1}, {Pt(5, 1), 43, "SA43", 1})
        Layer(fd, "ICPRLink", esriGeometryType.esriGeometryPolyline, {"HYDROID", "NAME$", "TYPE"}, {Line(1, 1, 3, 1), 51, "W51", 1})
        Layer(fd, "GroupBasin", esriGeometryType.esriGeometryPolygon, {"HYDROID"}, {Square(0, 0, 2), 1}, {Square(2, 0, 2), 2})
        Layer(fd, "Catchment", esriGeometryType.esriGeometryPolygon, {"HYDROID", "GROUPID", "ISTERMINAL"}, {Square(0, 0, 2), 61, 1, 1})
        Layer(fd, "PreferentialLink", esriGeometryType.esriGeometryPolyline, {"FEATUREID1", "FEATUREID2"}, {Line(1, 1, 3, 1), 61, 62})
        Layer(fd, "ICPRBasin", esriGeometryType.esriGeometryPolygon, {"HYDROID", "NAME$"}, {Square(9, 9, 1), 99, "OLD"})
        Dim lines As List(Of String) = Run("GenerateICPRBasin", InDataset(gdb, "ICPRNode"), InDataset(gdb, "ICPRLink"), InDataset(gdb, "GroupBasin"),
                                           InDataset(gdb, "Catchment"), InDataset(gdb, "PreferentialLink"), IO.Path.Combine(gdb, "FlowDir.asc"), InDataset(gdb, "ICPRBasin"))
        Assert.Equal("Succeeded (GenerateICPRBasin).", lines.Last())
        Assert.Equal({"BSA41", "BSA42"}, Values(fd, "ICPRBasin", "NAME").Select(Function(r) CStr(r(0))))
    End Sub

    ' Mosaic Floodplains reads the floodplains' return periods and durations from their TSTYPEDESC and stops at the
    ' host's mosaic dataset tool (not in the stand-in), which it reports as a message.
    <Fact>
    Public Sub MosaicFloodplains_ReadsThePeriodsAndStopsAtTheMosaicDatasetTool()
        Dim dir As String = Data()
        Layer(Open(dir), "ICPRFloodPlain", esriGeometryType.esriGeometryPolygon, {"TSTYPEDESC$", "RASTERPATH$", "DEPTHRASTERPATH$"},
              {Square(0, 0, 2), "ELEVATION_100YR_3DAY_VAL", IO.Path.Combine(dir, "RawDEM.asc"), IO.Path.Combine(dir, "RawDEM.asc")})
        Dim lines As List(Of String) = Run("MosaicFloodplains", IO.Path.Combine(dir, "ICPRFloodPlain.shp"))
        Assert.Contains("ReturnPeriod=100,Duration=3, ELEVATION_100YR_3DAY_VAL", lines)
        Assert.Contains(lines, Function(l) l.Contains("CreateMosaicDataset_management is not available"))
    End Sub

    ' The floodplain commands with their layers in the map (the tables offered as standalone tables): OK on the layer
    ' form, all nodes taken, the Stage field picked; they stop at the Spatial Analyst licence.
    <Theory>
    <InlineData("FloodPlainDelineationNode", "ICPRNode,ICPRNodeResult,VariableDefinition,ICPRBasin,RawDEM")>
    <InlineData("FloodPlainDelineationLink", "ICPRLink,ICPRNode,ICPRNodeResult,VariableDefinition,ICPRBasin,RawDEM")>
    Public Sub FloodplainCommands_WithTheirLayers_StopAtTheSpatialAnalystLicence(cmd As String, picks As String)
        Host.Session.Start()
        Dim dir As String = Data()
        Layer(Open(dir), "ICPRLink", esriGeometryType.esriGeometryPolyline, {"HYDROID", "NAME$", "TYPE$"}, {Line(0.5, 0.5, 3.5, 0.5), 21, "L1", "CHANNEL"})
        For Each n As String In {"RawDEM.asc", "ICPRLink.shp", "ICPRNode.shp", "ICPRBasin.shp", "VariableDefinition.dbf", "ICPRNodeResult.dbf"}
            Host.LayerLoader.Add(Host.Session.Application, IO.Path.Combine(dir, n))
        Next
        Using w As New Host.DialogWatcher
            AddHandler w.DialogSeen, Sub(d)
                                         Dim f As Form = Application.OpenForms.Cast(Of Form)().Last(Function(x) x.Visible AndAlso x.Modal)
                                         If f.Controls.Find("cboApInput1", True).Any() Then
                                             Dim names As String() = picks.Split(","c)
                                             For i As Integer = 0 To names.Length - 1
                                                 CType(f.Controls.Find("cboApInput" & (i + 1), True)(0), ComboBox).SelectedItem = names(i)
                                             Next
                                             CType(f.Controls.Find("cmdOK", True)(0), Button).PerformClick()
                                         ElseIf f.Controls.Find("ListBox1", True).Any() Then
                                             CType(f.Controls.Find("ListBox1", True)(0), ListBox).SetSelected(0, True)
                                             CType(f.Controls.Find("cmdOK", True)(0), Button).PerformClick()
                                         End If
                                     End Sub
            Host.Session.Commands.FindItem(P & cmd).Click()
            Assert.Equal("Please activate Spatial Analyst license and try again!", w.Seen.Last().Text)
        End Using
    End Sub

    ' Runs the function with its values as the host's geoprocessor does; gives the lines it prints.
    Private Shared Function Run(tool As String, ParamArray values As String()) As List(Of String)
        Host.Session.Start()
        Dim lines As New List(Of String)
        Host.Geoprocessor.Run(tool, values, AddressOf lines.Add)
        Return lines
    End Function

    Private Shared Function Open(dir As String) As IFeatureWorkspace
        Return CType(New ShapefileWorkspaceFactoryClass().OpenFromFile(dir, 0), IFeatureWorkspace)
    End Function

    ' A new folder with the ICPR layers: ICPRNode (two points N1, N2 with HYDROID, NAME, TYPE), ICPRBasin (a square
    ' around N1), RawDEM.asc (a 4 x 2 grid), and the dBASE tables VariableDefinition (Stage, HYDROID 7) and
    ' ICPRNodeResult (the stage of each node by NAME).
    Private Shared Function Data() As String
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "geoicpr_" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(dir)
        IO.File.WriteAllText(IO.Path.Combine(dir, "RawDEM.asc"), "ncols 4" & vbLf & "nrows 2" & vbLf & "xllcorner 0" & vbLf & "yllcorner 0" & vbLf &
                             "cellsize 1" & vbLf & "NODATA_value -9999" & vbLf & "5 4 3 2" & vbLf & "4 3 2 1" & vbLf)
        Dim ws As IFeatureWorkspace = Open(dir)
        Layer(ws, "ICPRNode", esriGeometryType.esriGeometryPoint, {"HYDROID", "NAME$", "TYPE$"}, {Pt(0.5, 0.5), 1, "N1", "STAGE/AREA"}, {Pt(3.5, 0.5), 2, "N2", "STAGE/AREA"})
        Layer(ws, "ICPRBasin", esriGeometryType.esriGeometryPolygon, {"HYDROID", "NAME$"}, {Square(0, 0, 2), 11, "B1"})
        Layer(ws, "VariableDefinition", Nothing, {"HYDROID", "VARNAME$"}, {7, "Stage"})
        Layer(ws, "ICPRNodeResult", Nothing, {"NAME$", "Stage"}, {"N1", 3.5}, {"N2", 1.5})
        Return dir
    End Function

    ' A new geodatabase folder with the feature dataset ICPR and the coded value domains of the ICPR node and link
    ' types (codes from 1 in this order).
    Private Shared Function Geodatabase(ByRef fd As IFeatureDataset) As String
        Dim gdb As String = IO.Path.Combine(IO.Path.GetTempPath(), "geoicpr_" & Guid.NewGuid().ToString("N"), "icpr.gdb")
        IO.Directory.CreateDirectory(gdb)
        Dim ws As IFeatureWorkspace = CType(New FileGDBWorkspaceFactoryClass().OpenFromFile(gdb, 0), IFeatureWorkspace)
        fd = ws.CreateFeatureDataset("ICPR", New UnknownCoordinateSystemClass)
        For Each d As String() In {({"dICPR_NODETYPE", "STAGE/AREA", "CHANNEL", "MANHOLE"}), ({"dICPR_LINKTYPE", "WEIR", "CHANNEL", "PIPE", "DROP STRUCTURE"})}
            Dim cv As ICodedValueDomain = New CodedValueDomainClass
            CType(cv, IDomain).Name = d(0)
            For i As Integer = 1 To d.Length - 1
                cv.AddCode(i, d(i))
            Next
            CType(ws, IWorkspaceDomains).AddDomain(CType(cv, IDomain))
        Next
        Return gdb
    End Function

    Private Shared Function InDataset(gdb As String, name As String) As String
        Return IO.Path.Combine(gdb, "ICPR", name)
    End Function

    ' The values of the fields of each feature of a class of the feature dataset, in order.
    Private Shared Function Values(fd As IFeatureDataset, name As String, ParamArray fields As String()) As List(Of Object())
        Dim fc As IFeatureClass = CType(fd.Workspace, IFeatureWorkspace).OpenFeatureClass(name)
        Dim rows As New List(Of Object())
        Dim c As IFeatureCursor = fc.Search(Nothing, False)
        Dim f As IFeature = c.NextFeature()
        Do Until f Is Nothing
            rows.Add(fields.Select(Function(n) f.Value(fc.FindField(n))).ToArray())
            f = c.NextFeature()
        Loop
        Return rows
    End Function

    Private Shared Function Line(ParamArray xy As Double()) As IGeometry
        Dim pl As IPointCollection = New PolylineClass
        For i As Integer = 0 To xy.Length - 1 Step 2
            pl.AddPoint(New PointClass With {.X = xy(i), .Y = xy(i + 1)})
        Next
        Return CType(pl, IGeometry)
    End Function

    Private Shared Function Pt(x As Double, y As Double) As IGeometry
        Return New PointClass With {.X = x, .Y = y}
    End Function
End Class
