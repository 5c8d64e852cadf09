Imports System.Windows.Forms
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.PRIREFEN.FendeTo
Imports ESRI.ArcGIS.Geometry

' The jobs of part 007 that need a node of its configuration (BrinoDor.xml) or a join mended: each run from its
' command as the start clicks it, its layer form accepted, on data made here.
' Each test leaves a freshly started session with the document open and an empty map, as the others expect.
Public Class HmsConfigJoinsTests
    Implements IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        Host.Session.Start()
        Host.Session.OpenDocument(IO.Path.Combine(FendeToTests.Dir, "hms.mxd"))
    End Sub

    Private Shared ReadOnly Accepted As New HashSet(Of Form)

    ' Accepts the layer form (frmInputs) as a user does: each layer list set to the layer its label names; a form
    ' that comes back after its OK (it found a layer wanting) is cancelled.
    Friend Shared Sub OK(ByVal f As Form)
        If f.GetType().Name <> "frmInputs" Then Return
        If Not Accepted.Add(f) Then
            CType(f.Controls.Find("cmdCancel", True)(0), Button).PerformClick()
            Return
        End If
        For i As Integer = 1 To 20
            Dim cbo = f.Controls.Find("CBOAPINPUT" & i, True), lbl = f.Controls.Find("LBLAPINPUT" & i, True)
            If cbo.Length = 0 OrElse lbl.Length = 0 Then Continue For
            Dim c As ComboBox = CType(cbo(0), ComboBox)
            Dim ix As Integer = c.FindStringExact(lbl(0).Text.Trim())
            If ix < 0 Then ix = c.FindStringExact(lbl(0).Text.Trim() & ".asc")
            If ix >= 0 Then c.SelectedIndex = ix
        Next
        CType(f.Controls.Find("cmdOK", True)(0), Button).PerformClick()
    End Sub

    ' Copies each dataset (shapefile or grid) into a new folder with a projected coordinate system in meters (a .prj
    ' beside it); returns the copies' paths.
    Friend Shared Function Projected(ByVal ParamArray paths() As String) As String()
        Dim d As String = FendeToTests.NewFolder()
        For Each p As String In paths
            For Each f As String In IO.Directory.GetFiles(IO.Path.GetDirectoryName(p), IO.Path.GetFileNameWithoutExtension(p) & ".*")
                IO.File.Copy(f, IO.Path.Combine(d, IO.Path.GetFileName(f)))
            Next
            IO.File.WriteAllText(IO.Path.Combine(d, IO.Path.GetFileNameWithoutExtension(p) & ".prj"), "PROJCS[""NAD_1983_UTM_Zone_14N"",GEOGCS[""GCS_North_American_1983"",DATUM[""D_North_American_1983"",SPHEROID[""GRS_1980"",6378137.0,298.257222101]],PRIMEM[""Greenwich"",0.0],UNIT[""Degree"",0.0174532925199433]],PROJECTION[""Transverse_Mercator""],PARAMETER[""False_Easting"",500000.0],PARAMETER[""False_Northing"",0.0],PARAMETER[""Central_Meridian"",-99.0],PARAMETER[""Scale_Factor"",0.9996],PARAMETER[""Latitude_Of_Origin"",0.0],UNIT[""Meter"",1.0]]")
        Next
        Return paths.Select(Function(p) IO.Path.Combine(d, IO.Path.GetFileName(p))).ToArray()
    End Function

    ' A 2 x 2 ESRI ASCII grid of cells of 500 from (0, 0), falling to the south-east (a new folder).
    Private Shared Function Grid(ByVal name As String) As String
        Dim path As String = IO.Path.Combine(FendeToTests.NewFolder(), name & ".asc")
        IO.File.WriteAllText(path, "ncols 2" & vbLf & "nrows 2" & vbLf & "xllcorner 0" & vbLf & "yllcorner 0" & vbLf & "cellsize 500" & vbLf & "NODATA_value -9999" & vbLf & "100 90" & vbLf & "90 80" & vbLf)
        Return path
    End Function

    ' TR55 Flow Path Segments: its new FlowBreakPoints layer goes to the project's vector location (empty in the
    ' configuration: the document's geodatabase, Layers): two break points on the longest flow path.
    <Fact>
    Public Sub TR55Segments_WritesTheBreakPointsIntoTheVectorLocation()
        Dim d As String = FendeToTests.NewFolder()
        Dim layers = Projected(FendeToTests.Shapes("Subbasin", esriGeometryType.esriGeometryPolygon, "HYDROID:I", {New Object() {New Double() {0, 0, 0, 1000, 1000, 1000, 1000, 0, 0, 0}, 101}}, d),
                      FendeToTests.Shapes("River", esriGeometryType.esriGeometryPolyline, "HYDROID:I DRAINID:I", {New Object() {New Double() {100, 500, 400, 900}, 201, 101}}, d),
                      FendeToTests.Shapes("LongestFlowPath", esriGeometryType.esriGeometryPolyline, "HYDROID:I DRAINID:I", {New Object() {New Double() {50, 950, 500, 500, 950, 50}, 401, 101}}, d),
                      Grid("RawDEM"), Grid("FlowDirGrid"))
        Dim seen = FendeToTests.Run("TR55Segments", AddressOf OK, layers)
        FendeToTests.AssertSeen(seen, "TR55 Flow Path Segments successfully completed.")
        Dim out As String = IO.Path.Combine(FendeToTests.Dir, "hms.gdb", "Layers", "FlowBreakPoints999.shp")
        Assert.Equal({"AA", "BB"}, FendeToTests.Values(out, "NAME").Cast(Of String)())
    End Sub

    ' The document's geodatabase, opened as a workspace.
    Private Shared Function ProjectWorkspace() As IFeatureWorkspace
        Dim gdb As String = IO.Path.Combine(FendeToTests.Dir, "hms.gdb")
        IO.Directory.CreateDirectory(gdb)
        Return CType(New ESRI.ArcGIS.DataSourcesGDB.FileGDBWorkspaceFactoryClass().OpenFromFile(gdb, 0), IFeatureWorkspace)
    End Function

    ' Sets the project's vector location in the running session as its setup does (also the map's own, once the
    ' configuration holds a view of it) to the document's geodatabase, then accepts the layer form; the units form
    ' with its first units.
    Private Shared Sub InProjectOK(ByVal f As Form)
        If TypeOf f Is frmHMSUnitSelection Then CType(f.Controls.Find("btnOK", True)(0), Button).PerformClick()
        If f.GetType().Name <> "frmInputs" Then Return
        Dim mgr = ESRI.PRIREFEN.ApFramework.ApConfigWork.apProgMgr
        mgr.SetVectorLocation(HMSConfig.HMSConfigNodeName, IO.Path.Combine(FendeToTests.Dir, "hms.gdb"))
        mgr.SetVectorLocation(HMSConfig.HMSConfigNodeName, IO.Path.Combine(FendeToTests.Dir, "hms.gdb"), mgr.pMap.Name)
        OK(f)
    End Sub

    ' Map to HMS Units: the units are the coded values of the project's BasinHeader PROJUNIT (a domain of its
    ' workspace); with the first (English) chosen, each subbasin's Area_HMS is its AREA in square miles and the header
    ' keeps the units' code.
    <Fact>
    Public Sub MapToHMSUnits_WritesTheAreaInTheUnitsChosen()
        Dim ws = ProjectWorkspace()
        Dim units As ICodedValueDomain = New CodedValueDomainClass
        CType(units, IDomain).Name = "HMSUnits"
        units.AddCode("EN", "English")
        units.AddCode("SI", "Metric")
        If CType(ws, IWorkspaceDomains).DomainByName("HMSUnits") Is Nothing Then CType(ws, IWorkspaceDomains).AddDomain(CType(units, IDomain))
        If CType(ws, IWorkspace2).NameExists(esriDatasetType.esriDTTable, "BasinHeader") Then CType(ws.OpenTable("BasinHeader"), IDataset).Delete()
        Layer(ws, "BasinHeader", Nothing, {"PROJUNIT$"}, New Object() {""})
        Dim header As ITable = ws.OpenTable("BasinHeader")
        CType(header.Fields.Field(header.FindField("PROJUNIT")), IFieldEdit).Domain_2 = CType(units, IDomain)
        Dim layers = Projected(FendeToTests.Shapes("Subbasin", esriGeometryType.esriGeometryPolygon, "AREA:D Area_HMS:D", {New Object() {New Double() {0, 0, 0, 1609.344, 1609.344, 1609.344, 1609.344, 0, 0, 0}, 1609.344 * 1609.344 * 2, 0.0}}), Grid("RawDEM"))
        FendeToTests.AssertSeen(FendeToTests.Run("MapToHMSUnits", AddressOf InProjectOK, layers), "Map to HMS Units successfully completed.")
        Assert.Equal(2.0, CDbl(FendeToTests.Values(layers(0), "Area_HMS")(0)), 6)
        Dim row As IRow = ws.OpenTable("BasinHeader").Search(Nothing, False).NextRow()
        Assert.Equal("EN", CStr(row.Value(row.Fields.FindField("PROJUNIT"))))
    End Sub

    ' Prepare Data for Model Export: each model table in the subbasins' workspace is emptied and gets a row for each
    ' subbasin whose method field holds its method's code (the field's coded values name the methods), with the
    ' values its fields copy from the subbasin.
    <Fact>
    Public Sub PrepareDataForModelExport_FillsTheModelTableOfEachSubbasinsMethod()
        Dim d As String = FendeToTests.NewFolder()
        Dim subbasins = FendeToTests.Shapes("Subbasin", esriGeometryType.esriGeometryPolygon, "HYDROID:I NAME:S LOSSMET:S TRANSMET:S BASEMET:S BASINCN:D",
                                            {New Object() {New Double() {0, 0, 0, 10, 10, 10, 10, 0, 0, 0}, 101, "W1", "SCS", "", "", 70.0},
                                             New Object() {New Double() {10, 0, 10, 10, 20, 10, 20, 0, 10, 0}, 102, "W2", "", "", "", 80.0}}, d)
        Dim rivers = FendeToTests.Shapes("River", esriGeometryType.esriGeometryPolyline, "HYDROID:I NAME:S ROUTEMET:S", {New Object() {New Double() {0, 5, 10, 5}, 201, "R1", ""}}, d)
        Dim ws As IFeatureWorkspace = CType(New ESRI.ArcGIS.DataSourcesFile.ShapefileWorkspaceFactoryClass().OpenFromFile(d, 0), IFeatureWorkspace)
        Layer(ws, "LossRate_SCS", Nothing, {"FEATUREID", "BasinCN"}, New Object() {999.0, 1.0})
        Dim methods As ICodedValueDomain = New CodedValueDomainClass
        CType(methods, IDomain).Name = "LossMethods"
        methods.AddCode("SCS", "SCS")
        methods.AddCode("IC", "Initial+Constant")
        CType(ws, IWorkspaceDomains).AddDomain(CType(methods, IDomain))
        Dim fc As IFeatureClass = ws.OpenFeatureClass("Subbasin")
        CType(fc.Fields.Field(fc.FindField("LOSSMET")), IFieldEdit).Domain_2 = CType(methods, IDomain)
        FendeToTests.AssertSeen(FendeToTests.Run("PrepareDataForModelExport", AddressOf OK, {subbasins, rivers}), "Prepare Data for Model Export successfully completed.")
        Dim scs As ITable = ws.OpenTable("LossRate_SCS")
        Assert.Equal(1, scs.RowCount(Nothing))
        Dim row As IRow = scs.Search(Nothing, False).NextRow()
        Assert.Equal({101.0, 70.0}, {CDbl(row.Value(scs.FindField("FEATUREID"))), CDbl(row.Value(scs.FindField("BasinCN")))})
    End Sub

    ' Import Basin File: the subbasin named in the basin file gets its area, loss method and the method's values,
    ' and the loss method's model table a row for it (the file form's OK ends it through its DialogResult).
    <Fact>
    Public Sub ImportBasinFile_WritesTheSubbasinsMethodAndValues()
        Dim d As String = FendeToTests.NewFolder()
        Dim subbasins = FendeToTests.Shapes("Subbasin", esriGeometryType.esriGeometryPolygon, "HYDROID:I NAME:S LOSSMET:S TRANSMET:S BASEMET:S BASINCN:D PctImp:D Area_HMS:D",
                                            {New Object() {New Double() {0, 0, 0, 10, 10, 10, 10, 0, 0, 0}, 101, "W1", "", "", "", 0.0, 0.0, 0.0}}, d)
        Dim rivers = FendeToTests.Shapes("River", esriGeometryType.esriGeometryPolyline, "HYDROID:I NAME:S ROUTEMET:S", {New Object() {New Double() {0, 5, 10, 5}, 201, "R1", ""}}, d)
        Dim ws As IFeatureWorkspace = CType(New ESRI.ArcGIS.DataSourcesFile.ShapefileWorkspaceFactoryClass().OpenFromFile(d, 0), IFeatureWorkspace)
        Layer(ws, "LossRate_SCS", Nothing, {"FeatureID", "PctImp", "BasinCN"})
        Dim basin As String = IO.Path.Combine(FendeToTests.NewFolder(), "hms.basin")
        IO.File.WriteAllLines(basin, {"Subbasin: W1", "     Area: 2.5", "     LossRate: SCS", "     Percent Impervious Area: 5", "     Curve Number: 75", "End:"})
        Dim seen = FendeToTests.Run("ImportBasinFile", Sub(f)
                                                           OK(f)
                                                           If TypeOf f Is frmSelectFileLocation Then FendeToTests.Fill(f, "cmdOK", "txtLocation", basin)
                                                       End Sub, {subbasins, rivers})
        FendeToTests.AssertSeen(seen, "HMS file is successfully imported!")
        Assert.Equal({2.5, 5.0, 75.0}, {"Area_HMS", "PctImp", "BASINCN"}.Select(Function(n) CDbl(FendeToTests.Values(subbasins, n)(0))))
        Assert.Equal("SCS", FendeToTests.Values(subbasins, "LOSSMET")(0))
        Dim row As IRow = ws.OpenTable("LossRate_SCS").Search(Nothing, False).NextRow()
        Assert.Equal({101.0, 5.0, 75.0}, {"FeatureID", "PctImp", "BasinCN"}.Select(Function(n) CDbl(row.Value(row.Fields.FindField(n)))))
    End Sub

    ' TR55 Export to Excel: a workbook made from the template (TcV3.xls) in the document's XLSFiles folder holds a
    ' column a subbasin (its HydroID, name and its longest flow path's TR55 values) and the header cells; the
    ' workbook's own macro (TR55Copy), which the run then calls, is not in the Excel replacement.
    <Fact>
    Public Sub TR55ExportTt_WritesTheWorkbookOfTheSubbasins()
        Dim d As String = FendeToTests.NewFolder()
        Dim layers = {FendeToTests.Shapes("Subbasin", esriGeometryType.esriGeometryPolygon, "HYDROID:I NAME:S", {New Object() {New Double() {0, 0, 0, 10, 10, 10, 10, 0, 0, 0}, 101, "W1"}}, d),
                      FendeToTests.Shapes("LongestFlowPath", esriGeometryType.esriGeometryPolyline, "DRAINID:I SHLENGTHFT:D SHSLOPEFPF:D CONSHLENGTHFT:D CONSHSLOPEFPF:D CHLENGTHFT:D CHSLOPEFPF:D", {New Object() {New Double() {0, 5, 10, 5}, 101, 100.0, 0.02, 300.0, 0.01, 850.5, 0.005}}, d)}
        Dim folder As String = IO.Path.Combine(FendeToTests.Dir, "XLSFiles")
        Dim before As String() = If(IO.Directory.Exists(folder), IO.Directory.GetFiles(folder), New String() {})
        FendeToTests.AssertSeen(FendeToTests.Run("TR55ExportTt", AddressOf OK, layers), "Public member 'Run' on type 'ApplicationClass' not found.")
        Dim book As String = IO.Directory.GetFiles(folder, "Tc_*.xls").Except(before).Single()
        Dim cells As String() = IO.File.ReadAllLines(book)
        Assert.Equal("[Tc]", cells(0))
        For Each c As String In {"1" & vbTab & "2" & vbTab & "101", "2" & vbTab & "2" & vbTab & "1", "3" & vbTab & "2" & vbTab & "Subbasin",
                                 "6" & vbTab & "2" & vbTab & "W1", "7" & vbTab & "2" & vbTab & "100.00", "9" & vbTab & "2" & vbTab & "300.00", "11" & vbTab & "2" & vbTab & "850.50", "12" & vbTab & "2" & vbTab & "0.0050"}
            Assert.Contains(c, cells)
        Next
    End Sub

    ' TR55 Export to Excel failing (the configured sheet is not in the workbook) while the user edits the subbasins:
    ' the export, which edits nothing, leaves the user's edit session open.
    <Fact>
    Public Sub TR55ExportTt_FailingInTheUsersEditSession_LeavesTheSessionOpen()
        Dim d As String = FendeToTests.NewFolder()
        Dim layers = {FendeToTests.Shapes("Subbasin", esriGeometryType.esriGeometryPolygon, "HYDROID:I NAME:S", {New Object() {New Double() {0, 0, 0, 10, 10, 10, 10, 0, 0, 0}, 101, "W1"}}, d),
                      FendeToTests.Shapes("LongestFlowPath", esriGeometryType.esriGeometryPolyline, "DRAINID:I SHLENGTHFT:D SHSLOPEFPF:D CONSHLENGTHFT:D CONSHSLOPEFPF:D CHLENGTHFT:D CHSLOPEFPF:D", {New Object() {New Double() {0, 5, 10, 5}, 101, 100.0, 0.02, 300.0, 0.01, 850.5, 0.005}}, d)}
        Dim configured As String = Nothing
        Dim seen = FendeToTests.Run("TR55ExportTt", Sub(f)
                                                        Dim mgr = ESRI.PRIREFEN.ApFramework.ApConfigWork.apProgMgr
                                                        If f.GetType().Name = "frmInputs" AndAlso configured Is Nothing Then
                                                            configured = mgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, "TR55ExportTt", "XLSWorkSheet", "", "")
                                                            mgr.SetFunctionParam(HMSConfig.HMSConfigNodeName, "TR55ExportTt", "XLSWorkSheet", "NoSuchSheet", "")
                                                            ESRI.PRIREFEN.ApFramework.ApConfigWork.Editor.StartEditing(CType(New ESRI.ArcGIS.DataSourcesFile.ShapefileWorkspaceFactoryClass().OpenFromFile(d, 0), IWorkspace))
                                                        End If
                                                        OK(f)
                                                    End Sub, layers)
        ESRI.PRIREFEN.ApFramework.ApConfigWork.apProgMgr.SetFunctionParam(HMSConfig.HMSConfigNodeName, "TR55ExportTt", "XLSWorkSheet", configured, "")
        Dim state = ESRI.PRIREFEN.ApFramework.ApConfigWork.Editor.EditState
        If state = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing Then ESRI.PRIREFEN.ApFramework.ApConfigWork.Editor.StopEditing(False)
        FendeToTests.AssertSeen(seen, "Invalid index: NoSuchSheet")
        Assert.Equal(ESRI.ArcGIS.Editor.esriEditState.esriStateEditing, state)
    End Sub

    ' HMS Schematic: its new HMSNode and HMSLink layers (of the active project, 999 by default) are made in the vector
    ' location: a junction at the end of each river and a node at each centroid; a reach along each river and a link
    ' from each centroid to its subbasin's outlet.
    <Fact>
    Public Sub HMSSchematicTopo_MakesTheNodesAndLinks()
        Dim d As String = FendeToTests.NewFolder()
        Dim layers = {FendeToTests.Shapes("ProjectPoint", esriGeometryType.esriGeometryPoint, "HYDROID:I", {New Object() {New Double() {10, 5}, 901}}, d),
                      FendeToTests.Shapes("Centroid", esriGeometryType.esriGeometryPoint, "DRAINID:I", {New Object() {New Double() {5, 5}, 101}}, d),
                      FendeToTests.Shapes("River", esriGeometryType.esriGeometryPolyline, "HYDROID:I DRAINID:I", {New Object() {New Double() {0, 8, 10, 5}, 201, 101}}, d),
                      FendeToTests.Shapes("Subbasin", esriGeometryType.esriGeometryPolygon, "HYDROID:I", {New Object() {New Double() {0, 0, 0, 10, 10, 10, 10, 0, 0, 0}, 101}}, d)}
        FendeToTests.AssertSeen(FendeToTests.Run("HMSSchematicTopo", AddressOf OK, layers), "HMS Schematic is created.")
        Dim ws As IFeatureWorkspace = CType(New ESRI.ArcGIS.DataSourcesFile.ShapefileWorkspaceFactoryClass().OpenFromFile(IO.Path.Combine(FendeToTests.Dir, "hms.gdb", "Layers"), 0), IFeatureWorkspace)
        Assert.Equal(2, ws.OpenFeatureClass("HMSNode999").FeatureCount(Nothing))
        Assert.Equal(2, ws.OpenFeatureClass("HMSLink999").FeatureCount(Nothing))
        ' Each carries its river's or subbasin's HydroID (a basin link none) and its type.
        Dim nodes As String = IO.Path.Combine(FendeToTests.Dir, "hms.gdb", "Layers", "HMSNode999.shp"), links As String = nodes.Replace("HMSNode", "HMSLink")
        Assert.Equal({201, 101}, FendeToTests.Values(nodes, "HYDROID").Select(Function(v) CInt(v)))
        Assert.Equal({CInt(HMSConfig.HMSNodeType.JunctionNode), CInt(HMSConfig.HMSNodeType.BasinNode)}, FendeToTests.Values(nodes, "NODETYPE").Select(Function(v) CInt(v)))
        Assert.Equal(201, CInt(FendeToTests.Values(links, "HYDROID")(0)))
        Assert.Equal({CInt(HMSConfig.HMSLinkType.ReachLink), CInt(HMSConfig.HMSLinkType.BasinLink)}, FendeToTests.Values(links, "LINKTYPE").Select(Function(v) CInt(v)))
    End Sub

    ' Selects a tool of this part as the start does (the controls of its toolbar made first, as the host makes them
    ' when it shows the toolbar) in a freshly started session with the layers in the map, whose view shows 0..3200 by
    ' 0..2400, and clicks the map at x, y; returns the dialogs seen.
    Private Shared Function RunTool(ByVal className As String, ByVal onDialog As Action(Of Form), ByVal layers As String(), ByVal x As Double, ByVal y As Double) As IList(Of Host.DialogWatcher.Dialog)
        Using w As New Host.DialogWatcher()
            AddHandler w.DialogSeen, Sub(dlg) onDialog(Application.OpenForms.Cast(Of Form)().Last(Function(f) f.Visible AndAlso f.Modal))
            Dim a = Host.Session.Start()
            Host.Session.OpenDocument(IO.Path.Combine(FendeToTests.Dir, "hms.mxd"))
            For Each path As String In layers
                Host.LayerLoader.Add(a, path)
            Next
            Dim env As New Envelope
            env.PutCoords(0, 0, 3200, 2400)
            CType(Host.Session.Document.FocusMap, ESRI.ArcGIS.Carto.IActiveView).ScreenDisplay.DisplayTransformation.VisibleBounds = env
            For Each t As Type In Host.PartLoader.Category("MxCommands").Where(Function(c) GetType(ESRI.ArcGIS.SystemUI.IToolControl).IsAssignableFrom(c) AndAlso c.Assembly Is GetType(HMSConfig).Assembly)
                Dim control = Host.Session.Commands.ItemOf(t)
                control.EnsureCreated()
                Dim window As Integer = CType(control.Command, ESRI.ArcGIS.SystemUI.IToolControl).hWnd
            Next
            Dim item = Host.Session.Commands.FindItem("ESRI.PRIREFEN.FendeTo." & className)
            item.Click()
            Dim tool = CType(item.Command, ESRI.ArcGIS.SystemUI.ITool)
            tool.OnMouseDown(1, 0, CInt(x / 4), CInt((2400 - y) / 4))
            tool.OnMouseUp(1, 0, CInt(x / 4), CInt((2400 - y) / 4))
            Application.DoEvents()
            Return w.Seen
        End Using
    End Function

    ' Add HMS Elements: the project point clicked becomes an element of the type chosen on the toolbar's element list
    ' (its first, Source): its name, type, element type code (of its field's coded values) and marks.
    <Fact>
    Public Sub AddHMSElements_MakesTheClickedProjectPointAnElement()
        Dim d As String = FendeToTests.NewFolder()
        Dim points = FendeToTests.Shapes("ProjectPoint", esriGeometryType.esriGeometryPoint, "HYDROID:I PROJECTID:I NAME:S DESCRIPTION:S TYPE:I HYELEMTYPE:S ISDONE:I ISINTERACTIVE:I",
                                         {New Object() {New Double() {1000, 500}, 901, 1, "P1", "", 0, "", 0, 0}}, d)
        Dim ws As IFeatureWorkspace = CType(New ESRI.ArcGIS.DataSourcesFile.ShapefileWorkspaceFactoryClass().OpenFromFile(d, 0), IFeatureWorkspace)
        Dim types As ICodedValueDomain = New CodedValueDomainClass
        CType(types, IDomain).Name = "HMSElementTypes"
        types.AddCode("S", "Source")
        types.AddCode("J", "Junction")
        CType(ws, IWorkspaceDomains).AddDomain(CType(types, IDomain))
        Dim fc As IFeatureClass = ws.OpenFeatureClass("ProjectPoint")
        CType(fc.Fields.Field(fc.FindField("HYELEMTYPE")), IFieldEdit).Domain_2 = CType(types, IDomain)
        RunTool("AddHMSElements", Sub(f)
                                      OK(f)
                                      If TypeOf f Is frmProjectPoints Then CType(f.Controls.Find("btnOK", True)(0), Button).PerformClick()
                                  End Sub, {points}, 1000, 500)
        Assert.Equal({"Source0", "S"}, {"NAME", "HYELEMTYPE"}.Select(Function(n) CStr(FendeToTests.Values(points, n)(0))))
        Assert.Equal({CInt(HMSConfig.HMSPointType.Source), 1, 1}, {"TYPE", "ISDONE", "ISINTERACTIVE"}.Select(Function(n) CInt(FendeToTests.Values(points, n)(0))))
    End Sub

    ' River Profile: the line clicked is profiled along the DEM: its profile window's chart holds each vertex's
    ' distance along the line and its DEM elevation (the window of this session: the last opened).
    <Fact>
    Public Sub RiverProfileTool_ChartsTheProfileOfTheLineClicked()
        Dim d As String = FendeToTests.NewFolder()
        Dim layers = {FendeToTests.Shapes("Line2Profile", esriGeometryType.esriGeometryPolyline, "HYDROID:I", {New Object() {New Double() {100, 248, 900, 248}, 1201}}, d),
                      FendeToTests.Shapes("ProjectPoint", esriGeometryType.esriGeometryPoint, "HYDROID:I", {New Object() {New Double() {900, 248}, 901}}, d),
                      FendeToTests.Shapes("Subbasin", esriGeometryType.esriGeometryPolygon, "HYDROID:I", {New Object() {New Double() {0, 0, 0, 1000, 1000, 1000, 1000, 0, 0, 0}, 101}}, d),
                      Grid("HydroDEM"), Grid("FlowDirGrid"), Grid("FlowAccGrid")}
        RunTool("RiverProfileTool", AddressOf OK, layers, 500, 248)
        Dim chart = Application.OpenForms.OfType(Of frmProfileWin)().Last().Controls.Find("TChart1", True)(0)
        Dim points = CType(chart, Steema.TeeChart.TChart).Series(0)
        Assert.Equal({"0,90", "800,80"}, Enumerable.Range(0, points.Count).Select(Function(i) points.XValues(i) & "," & points.YValues(i)))
    End Sub

    ' Subbasin Divide: the point clicked on the subbasin's river is snapped to the river's nearest vertex; the upstream
    ' watershed of the snapped point then needs the Spatial Analyst extension, which the host does not have.
    <Fact>
    Public Sub SubbasinDivideTool_SnapsTheClickToTheRiverAndStopsAtSpatialAnalyst()
        Dim d As String = FendeToTests.NewFolder()
        Dim layers = {Grid("FlowDirGrid"), Grid("FlowAccGrid"),
                      FendeToTests.Shapes("ProjectPoint", esriGeometryType.esriGeometryPoint, "HYDROID:I", {New Object() {New Double() {1000, 500}, 901}}, d),
                      FendeToTests.Shapes("River", esriGeometryType.esriGeometryPolyline, "HYDROID:I DRAINID:I", {New Object() {New Double() {0, 500, 500, 500, 1000, 500}, 201, 101}}, d),
                      FendeToTests.Shapes("Subbasin", esriGeometryType.esriGeometryPolygon, "HYDROID:I", {New Object() {New Double() {0, 0, 0, 1000, 1000, 1000, 1000, 0, 0, 0}, 101}}, d)}
        Dim seen = RunTool("SubbasinDivideTool", AddressOf OK, layers, 500, 500)
        FendeToTests.AssertSeen(seen, "The Spatial Analyst extension is not available")
    End Sub

    ' Clicks an HMS export of this part in a freshly started session, with the layers in the map and the project's
    ' raster location (where the exports write) set to a new folder; returns that folder and the dialogs seen.
    Private Shared Function RunExport(ByVal className As String, ByVal layers As String(), ByRef seen As IList(Of Host.DialogWatcher.Dialog)) As String
        Dim rasters As String = FendeToTests.NewFolder()
        Using w As New Host.DialogWatcher()
            Dim a = Host.Session.Start()
            Host.Session.OpenDocument(IO.Path.Combine(FendeToTests.Dir, "hms.mxd"))
            For Each path As String In layers
                Host.LayerLoader.Add(a, path)
            Next
            Dim cmd = CType(Activator.CreateInstance(GetType(HMSConfig).Assembly.GetType("ESRI.PRIREFEN.FendeTo." & className, True)), ESRI.ArcGIS.SystemUI.ICommand)
            cmd.OnCreate(a)
            ESRI.PRIREFEN.ApFramework.ApConfigWork.apProgMgr.SetRasterLocation(HMSConfig.HMSConfigNodeName, rasters, Host.Session.Document.FocusMap.Name)
            cmd.OnClick()
            Application.DoEvents()
            seen = w.Seen
        End Using
        Return rasters
    End Function

    ' The basin model exports: the subbasins and rivers of the project's geodatabase go through the Arc Hydro export
    ' and the two stylesheets into the basin file (the map's element name, .basin) in the raster location.
    <Theory>
    <InlineData("LumpedBasinModel")> <InlineData("DistributedBasinModel")>
    Public Sub BasinModelExport_WritesTheBasinFile(ByVal className As String)
        Dim gdb As String = IO.Path.Combine(FendeToTests.NewFolder(), "hms.gdb", "Layers")
        IO.Directory.CreateDirectory(gdb)
        Dim layers = {FendeToTests.Shapes("Subbasin", esriGeometryType.esriGeometryPolygon, "NAME:S AREA:D LOSSMET:S TRANSMET:S BASEMET:S", {New Object() {New Double() {0, 0, 0, 10, 10, 10, 10, 0, 0, 0}, "W1", 2.5, "SCS", "Clark", "Recession"}}, gdb),
                      FendeToTests.Shapes("River", esriGeometryType.esriGeometryPolyline, "NAME:S ROUTEMET:S", {New Object() {New Double() {0, 5, 10, 5}, "R1", "Lag"}}, gdb)}
        Dim seen As IList(Of Host.DialogWatcher.Dialog) = Nothing
        Dim folder As String = RunExport(className, layers, seen)
        FendeToTests.AssertSeen(seen, "GIS data exported successfully")
        Dim basin As String = IO.Directory.GetFiles(folder, "*.basin").SingleOrDefault()
        Assert.True(basin IsNot Nothing, folder & ": " & String.Join(" / ", seen.Select(Function(d) d.ToString())))
        Assert.Equal({"Subbasin: W1", "     Area: 2.5", "     LossRate: SCS", "     Transform: Clark", "     Baseflow: Recession", "End:", "", "Reach: R1", "     Route: Lag", "End:"},
                     IO.File.ReadAllLines(basin).Take(10).ToArray())
    End Sub

    ' Grid Cell File: the cells of the grid cell intersect layer (its coordinates and area) into the grid cell file
    ' (the map's element name, .mod) in the raster location.
    <Fact>
    Public Sub GridCellFile_WritesEachCell()
        Dim gdb As String = IO.Path.Combine(FendeToTests.NewFolder(), "hms.gdb", "Layers")
        IO.Directory.CreateDirectory(gdb)
        Dim cells = FendeToTests.Shapes("GridCellIntersect", esriGeometryType.esriGeometryPolygon, "CELL_X:I CELL_Y:I CELL_Area:D", {New Object() {New Double() {0, 0, 0, 10, 10, 10, 10, 0, 0, 0}, 3, 4, 100.0}}, gdb)
        Dim seen As IList(Of Host.DialogWatcher.Dialog) = Nothing
        Dim folder As String = RunExport("GridCellFile", {cells}, seen)
        FendeToTests.AssertSeen(seen, "GIS data exported successfully")
        Assert.Equal({"Parameter Order: Xcoord Ycoord Area", "End:", "", "     Grid Cell: 3 4 100"}, IO.File.ReadAllLines(IO.Directory.GetFiles(folder, "*.mod").Single()))
    End Sub

    ' Terrain Preprocessing: the DEM and the method chosen (Dendritic), the geoprocessor runs the method's tool with the
    ' DEM's path and the stream threshold.
    <Fact>
    Public Sub TerrainPreprocessing_RunsTheMethodsToolOnTheDem()
        Dim seen = FendeToTests.Run("TerrainPreprocessing", Sub(f)
                                                                OK(f)
                                                                If TypeOf f Is frmTerrainPreProSelection Then CType(f.Controls.Find("btnOK", True)(0), Button).PerformClick()
                                                            End Sub, {Grid("RawDEM")})
        FendeToTests.AssertSeen(seen, "Failed to execute (StreamDefinition_archydro)")
    End Sub
End Class
