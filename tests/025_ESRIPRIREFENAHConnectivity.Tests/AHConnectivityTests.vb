Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.PRIREFEN.AHConnectivity

' The jobs of 025: the toolbar "LANVANEX - Connectivity Tools" with its menu "Connectivity", the commands and
' tools clicked as the host clicks them, the dockable window "HEP Editor" and the forms.
Public Class AHConnectivityTests

    Private Const P As String = "ESRI.PRIREFEN.AHConnectivity."

    ' The toolbar holds the menu and the HEP tools; the menu holds the connectivity commands. Every item is a
    ' command of this part.
    <Fact>
    Public Sub ToolbarAndMenu_AreRegistered_AndTheirItemsAreTheCommands()
        Host.Session.Start()
        Dim bar As New LANVANEXTools
        Assert.Equal({"MenuSurfaceConnectivity", "HEPList", "CreateHEP", "CreateHEPBridge", "HEPLayersList", "DeleteHEP", "Help"}.Select(Function(s) P & s), Items(bar))
        Dim menu As New MenuSurfaceConnectivity
        Dim ids As List(Of String) = Items(menu)
        Assert.Equal({"DataManagement", "HydraulicElementID", "SnapJunctions", "ConnectHydroJunctions", "CatJunctionConnectivity", "EdgeJunctionConnectivity"}.Select(Function(s) P & s), ids)
        For Each id As String In Items(bar).Skip(1).Concat(ids)
            Assert.NotNull(Host.Session.Commands.FindItem(id).AsCommand)
        Next
    End Sub

    ' Each connectivity command asks for its layers on the layer form (closed here, as a cancel); the one that
    ' builds on Spatial Analyst stops at its licence check.
    <Theory>
    <InlineData("CatJunctionConnectivity", "Drainage Area Junction Connectivity: HydroJunction | Drainage Area | DAJnConn | DAJnConn")>
    <InlineData("EdgeJunctionConnectivity", "Edge Junction Connectivity: HydroJunction | HydroEdge | EdgeJnConn | EdgeJnConn")>
    <InlineData("SnapJunctions", "Snap HydroJunctions: DrainageBoundary | HydroJunction")>
    <InlineData("ConnectHydroJunctions", "Connect HydroJunctions: Please activate Spatial Analyst license and try again!")>
    Public Sub ConnectivityCommands_AskForTheirLayers_OrStopAtTheLicence(cmd As String, dialog As String)
        Host.Session.Start()
        Using w As New Host.DialogWatcher
            Host.Session.Commands.FindItem(P & cmd).Click()
            Assert.Contains(dialog, w.Seen.Select(Function(d) d.ToString()))
        End Using
    End Sub

    ' The HEP tools work on the HEP picked in the "Select HEP" list: without the list the tool says so itself;
    ' with it the tool becomes active. The lists come from the configuration (ArcHydroTools.xml): the HEP types
    ' of HEPDataEntry and the layers of HEPDelete by their descriptions. Delete HEP looks up the listed layer in
    ' HEPDelete and asks for it on the layer form (closed here); a description the configuration lacks is named.
    <Fact>
    Public Sub HepTools_ListWhatTheConfigurationHolds_AndDeleteHepAsksForItsLayer()
        Host.Session.Start()
        ApConfigLANVANEX.FRM_HEPLIST = Nothing
        ApConfigLANVANEX.FRM_HEPLAYERSLIST = Nothing
        Using w As New Host.DialogWatcher
            Host.Session.Commands.FindItem(P & "CreateHEP").Click()
            Assert.StartsWith("Create HEP activation failure:", w.Seen.Single().Text)
        End Using
        Using w As New Host.DialogWatcher
            Host.Session.Commands.FindItem(P & "HEPList").Click()
            Host.Session.Commands.FindItem(P & "HEPLayersList").Click()
            Assert.Equal({"WEIR", "PIPE", "BRIDGE DECK"}, Combo(ApConfigLANVANEX.FRM_HEPLIST, "cboHEP").Items.Cast(Of String))
            Dim layers As System.Windows.Forms.ComboBox = Combo(ApConfigLANVANEX.FRM_HEPLAYERSLIST, "cboHEPLayers")
            Assert.Equal({"HEP Lines"}, layers.Items.Cast(Of String))
            Host.Session.Commands.FindItem(P & "CreateHEP").Click()
            Host.Session.Commands.FindItem(P & "DeleteHEP").Click()
            layers.Items.Clear()
            Host.Session.Commands.FindItem(P & "DeleteHEP").Click()
            Assert.Equal({"Delete HEPs: HEP Lines", "Delete HEPs: HEPDelete/ApLayers/ApLayer associated to Desc  is not defined in the configuration XML."},
                         w.Seen.Select(Function(d) d.ToString()))
        End Using
    End Sub

    ' Delete HEP on a HEP_LINE layer in the map: OK on the layer form lists the layer's selected lines in the HEP
    ' editor's grid (one row, its HydroCode) and shows the editor; without a selection the command says so itself.
    <Fact>
    Public Sub DeleteHep_ListsTheSelectedHepLines_OrSaysNoneIsSelected()
        Host.Session.Start()
        Dim dir As String = Folder()
        Dim fc As ESRI.ArcGIS.Geodatabase.IFeatureClass = Shapefile(dir, "HEP_LINE", 3, "HYDROCODE:4", "SUBELEMENTID:1")
        For i As Integer = 1 To 2
            Dim feat As ESRI.ArcGIS.Geodatabase.IFeature = fc.CreateFeature()
            feat.Shape = Line(i)
            feat.Value(fc.FindField("HYDROCODE")) = "HEP" & i
            feat.Value(fc.FindField("SUBELEMENTID")) = i
            feat.Store()
        Next
        Dim layer As ESRI.ArcGIS.Carto.IFeatureLayer = CType(Host.LayerLoader.Add(Host.Session.Application, IO.Path.Combine(dir, "HEP_LINE.shp")), ESRI.ArcGIS.Carto.IFeatureLayer)
        Dim editor As frmDeleteHEPs = CType(Host.Session.DockableWindows.Single(Function(d) d.Type Is GetType(DeleteHEPWin)).UserData, frmDeleteHEPs)
        Dim seen As IList(Of Host.DialogWatcher.Dialog)
        Using w As Host.DialogWatcher = AcceptingTheLayerForm()
            Host.Session.Commands.FindItem(P & "HEPLayersList").Click()
            Host.Session.Commands.FindItem(P & "DeleteHEP").Click()
            CType(layer, ESRI.ArcGIS.Carto.IFeatureSelection).SelectFeatures(New ESRI.ArcGIS.Geodatabase.QueryFilterClass With {.WhereClause = "HYDROCODE = 'HEP2'"}, ESRI.ArcGIS.Carto.esriSelectionResultEnum.esriSelectionResultNew, False)
            Host.Session.Commands.FindItem(P & "DeleteHEP").Click()
            seen = w.Seen
        End Using
        Assert.Equal({"There are no selected features in the active layer HEP_LINE."}, seen.Where(Function(d) d.IsMessageBox).Select(Function(d) d.Text))
        Dim grid As System.Windows.Forms.DataGridView = CType(editor.Controls.Find("DataGridViewSelLayer", True).Single(), System.Windows.Forms.DataGridView)
        Assert.Equal({"HEP2"}, grid.Rows.Cast(Of System.Windows.Forms.DataGridViewRow).Where(Function(r) Not r.IsNewRow).Select(Function(r) CStr(r.Cells(2).Value)))
        Assert.True(editor.Visible)
    End Sub

    ' Create HEP on a shapefile HEP point class: OK on the layer form with the HEP layers in the map, a click in the
    ' map ends at the code's own message, as a feature class without subtypes (a shapefile) has no HEP types.
    <Fact>
    Public Sub CreateHep_OnAShapefileSaysTheSubtypeFieldIsNotDefined()
        Host.Session.Start()
        ApConfigLANVANEX.FRM_HEPLIST = Nothing
        Dim dir As String = Folder()
        IO.File.WriteAllText(IO.Path.Combine(dir, "RawDEM.asc"), "ncols 2" & vbLf & "nrows 2" & vbLf & "xllcorner 0" & vbLf & "yllcorner 0" & vbLf & "cellsize 1" & vbLf & "NODATA_value -9999" & vbLf & "1 2" & vbLf & "3 4" & vbLf)
        Shapefile(dir, "HYDRAULIC_ELEMENT_POINT", 1, "HYDROCODE:4", "SUBELEMENT_TYPE:1", "POINT_TYPE_DESC:4", "SUBELEMENT_INDEX_CNT:1", "ELEMENTZ:3", "SUBELEMENTID:1")
        Shapefile(dir, "HydroJunction", 1, "HYDROID:1", "HYDROCODE:4")
        Shapefile(dir, "HydroEdge", 3, "HYDROID:1", "HYDROCODE:4")
        Shapefile(dir, "HEP_LINE", 3, "SUBELEMENTID:1", "HYDROCODE:4")
        For Each f As String In {"RawDEM.asc", "HydroJunction.shp", "HydroEdge.shp", "HEP_LINE.shp", "HYDRAULIC_ELEMENT_POINT.shp"}
            Host.LayerLoader.Add(Host.Session.Application, IO.Path.Combine(dir, f))
        Next
        Using w As Host.DialogWatcher = AcceptingTheLayerForm()
            Host.Session.Commands.FindItem(P & "HEPList").Click()
            Host.Session.Commands.FindItem(P & "CreateHEP").Click()
            CType(Host.Session.Commands.FindItem(P & "CreateHEP").Command, ITool).OnMouseDown(1, 0, 10, 10)
            Assert.Equal("Subtype field not defined for layer HYDRAULIC_ELEMENT_POINT.", w.Seen.Last().Text)
        End Using
    End Sub

    ' Create HEP of a PIPE on a geodatabase whose HEP point class has subtypes: two clicks in the map with a HydroEdge
    ' selected write the upstream and downstream points (subtype PIPE, the point type as the code of the subtype's
    ' domain, the DEM's elevation, the edge's HydroCode), the HEP line between them and the culvert row of the sub
    ' element table, whose HydroID links line and points.
    <Fact>
    Public Sub CreateHep_OfAPipeOnAGeodatabase_WritesItsPointsLineAndSubElement()
        Host.Session.Start()
        ApConfigLANVANEX.FRM_HEPLIST = Nothing
        Dim dir As String = Folder()
        Dim gdb As String = IO.Path.Combine(dir, "hep.gdb")
        IO.Directory.CreateDirectory(gdb)
        IO.File.WriteAllText(IO.Path.Combine(dir, "RawDEM.asc"), "ncols 2" & vbLf & "nrows 2" & vbLf & "xllcorner 0" & vbLf & "yllcorner 0" & vbLf & "cellsize 10" & vbLf & "NODATA_value -9999" & vbLf & "1 2" & vbLf & "3 4" & vbLf)
        Dim hep As ESRI.ArcGIS.Geodatabase.IFeatureClass = Shapefile(gdb, "HYDRAULIC_ELEMENT_POINT", 1, "HYDROCODE:4", "SUBELEMENT_TYPE:1", "POINT_TYPE_DESC:4", "SUBELEMENT_INDEX_CNT:1", "ELEMENTZ:3", "SUBELEMENTID:1")
        Dim subtypes As ESRI.ArcGIS.Geodatabase.ISubtypes = CType(hep, ESRI.ArcGIS.Geodatabase.ISubtypes)
        subtypes.SubtypeFieldName = "SUBELEMENT_TYPE"
        subtypes.AddSubtype(1, "WEIR") : subtypes.AddSubtype(2, "PIPE") : subtypes.DefaultSubtypeCode = 1
        Dim pointTypes As New ESRI.ArcGIS.Geodatabase.CodedValueDomainClass With {.Name = "dPOINTTYPE_PIPEBARREL", .FieldType = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString}
        pointTypes.AddCode("US", "Upstream Invert of Culvert") : pointTypes.AddCode("DS", "Downstream Invert of Culvert")
        CType(CType(hep, ESRI.ArcGIS.Geodatabase.IDataset).Workspace, ESRI.ArcGIS.Geodatabase.IWorkspaceDomains).AddDomain(pointTypes)
        Dim edges As ESRI.ArcGIS.Geodatabase.IFeatureClass = Shapefile(gdb, "HydroEdge", 3, "HYDROID:1", "HYDROCODE:4")
        Dim edge As ESRI.ArcGIS.Geodatabase.IFeature = edges.CreateFeature()
        edge.Shape = Line(5) : edge.Value(edges.FindField("HYDROCODE")) = "E1" : edge.Store()
        Shapefile(gdb, "HydroJunction", 1, "HYDROID:1", "HYDROCODE:4")
        Dim lines As ESRI.ArcGIS.Geodatabase.IFeatureClass = Shapefile(gdb, "HEP_LINE", 3, "SUBELEMENTID:1", "HYDROCODE:4")
        Dim culverts As ESRI.ArcGIS.Geodatabase.ITable = Table(gdb, "CULVERT", "HYDROID:1", "HYDROCODE:4", "SUBELEMENT_INDEX_CNT:1", "USINVERT:3", "DSINVERT:3")
        For Each f As String In {IO.Path.Combine(dir, "RawDEM.asc")}.Concat({"HydroJunction", "HydroEdge", "HEP_LINE", "HYDRAULIC_ELEMENT_POINT"}.Select(Function(n) IO.Path.Combine(gdb, n & ".shp")))
            Dim layer As ESRI.ArcGIS.Carto.ILayer = Host.LayerLoader.Add(Host.Session.Application, f)
            If layer.Name = "HydroEdge" Then CType(layer, ESRI.ArcGIS.Carto.IFeatureSelection).SelectFeatures(Nothing, ESRI.ArcGIS.Carto.esriSelectionResultEnum.esriSelectionResultNew, False)
        Next
        ' The map shows (0,0)-(20,20) on 800 x 600 pixels: the clicks fall on the DEM's cells of 3 and 4.
        Dim bounds As New ESRI.ArcGIS.Geometry.EnvelopeClass
        bounds.PutCoords(0, 0, 20, 20)
        CType(Host.Session.Application, ESRI.ArcGIS.ArcMapUI.IMxApplication).Display.FocusScreen.DisplayTransformation.VisibleBounds = bounds
        Using w As Host.DialogWatcher = AcceptingTheLayerForm()
            Host.Session.Commands.FindItem(P & "HEPList").Click()
            Combo(ApConfigLANVANEX.FRM_HEPLIST, "cboHEP").SelectedItem = "PIPE"
            Host.Session.Commands.FindItem(P & "CreateHEP").Click()
            Dim tool As ITool = CType(Host.Session.Commands.FindItem(P & "CreateHEP").Command, ITool)
            tool.OnMouseDown(1, 0, 200, 450)
            tool.OnMouseDown(1, 0, 600, 450)
            Assert.Equal({"Hydraulic Element Point - PIPE", "Hydraulic Element Point - PIPE", "SubElement Table - PIPE"}, w.Seen.Select(Function(d) d.Title).Where(Function(t) t.EndsWith(" - PIPE")))
        End Using
        Dim rows = Enumerable.Range(0, hep.FeatureCount(Nothing)).Select(Function(i) hep.GetFeature(i + 1)).ToList()
        Assert.Equal({"E1|2|US|1|3", "E1|2|DS|1|4"}, rows.Select(Function(r) String.Join("|", {"HYDROCODE", "SUBELEMENT_TYPE", "POINT_TYPE_DESC", "SUBELEMENT_INDEX_CNT", "ELEMENTZ"}.Select(Function(n) CStr(r.Value(hep.FindField(n)))))))
        Dim culvert As ESRI.ArcGIS.Geodatabase.IRow = culverts.GetRow(1)
        Assert.Equal("E1|1|3|4", String.Join("|", {"HYDROCODE", "SUBELEMENT_INDEX_CNT", "USINVERT", "DSINVERT"}.Select(Function(n) CStr(culvert.Value(culverts.FindField(n))))))
        Dim hepLine As ESRI.ArcGIS.Geodatabase.IFeature = lines.GetFeature(1)
        Assert.Equal("E1", hepLine.Value(lines.FindField("HYDROCODE")))
        Assert.Equal(15.0, CType(hepLine.Shape, ESRI.ArcGIS.Geometry.IPolyline).ToPoint.X)
        Dim hydroID As Object = culvert.Value(culverts.FindField("HYDROID"))
        Assert.All(rows.Select(Function(r) r.Value(hep.FindField("SUBELEMENTID"))).Append(hepLine.Value(lines.FindField("SUBELEMENTID"))), Sub(v) Assert.Equal(CInt(hydroID), CInt(v)))
    End Sub

    ' A dialog watcher that answers the layer form (frmInputs) with OK, each input the map layer of its name where there
    ' is one (else the form's first choice), and the attributes form with OK, its values as they come.
    Private Shared Function AcceptingTheLayerForm() As Host.DialogWatcher
        Dim w As New Host.DialogWatcher
        AddHandler w.DialogSeen, Sub(d)
                                     Dim form As System.Windows.Forms.Form = System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form)().Last(Function(f) f.Visible AndAlso f.Modal)
                                     If TypeOf form Is ESRI.PRIREFEN.ApFramework.frmInputs Then
                                         For Each c As System.Windows.Forms.ComboBox In CType(form, ESRI.PRIREFEN.ApFramework.frmInputs).CboInputs
                                             If c.Tag IsNot Nothing AndAlso c.Items.Contains(c.Tag.Name) Then c.SelectedItem = c.Tag.Name
                                         Next
                                         CType(form.Controls.Find("cmdOK", True)(0), System.Windows.Forms.Button).PerformClick()
                                     End If
                                     If TypeOf form Is frmEditAttributes Then CType(form.Controls.Find("btnOK", True)(0), System.Windows.Forms.Button).PerformClick()
                                 End Sub
        Return w
    End Function

    Private Shared Function Folder() As String
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "hep_" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(dir)
        Return dir
    End Function

    ' A shapefile (in a .gdb folder a geodatabase feature class) of the geometry type (1 point, 3 polyline) with the
    ' fields ("NAME:esriFieldType value").
    Private Shared Function Shapefile(dir As String, name As String, geometryType As Integer, ParamArray fields As String()) As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim gd As ESRI.ArcGIS.Geodatabase.IGeometryDefEdit = New ESRI.ArcGIS.Geodatabase.GeometryDefClass
        gd.GeometryType_2 = CType(geometryType, ESRI.ArcGIS.Geometry.esriGeometryType)
        Return Workspace(dir).CreateFeatureClass(name, FieldsOf({"Shape:7"}.Concat(fields), gd), Nothing, Nothing, ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTSimple, "Shape", "")
    End Function

    Private Shared Function Table(dir As String, name As String, ParamArray fields As String()) As ESRI.ArcGIS.Geodatabase.ITable
        Return Workspace(dir).CreateTable(name, FieldsOf(fields, Nothing), Nothing, Nothing, "")
    End Function

    Private Shared Function Workspace(dir As String) As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace
        Dim factory As ESRI.ArcGIS.Geodatabase.IWorkspaceFactory = If(dir.EndsWith(".gdb"), New ESRI.ArcGIS.DataSourcesGDB.FileGDBWorkspaceFactoryClass, CType(New ESRI.ArcGIS.DataSourcesFile.ShapefileWorkspaceFactoryClass, ESRI.ArcGIS.Geodatabase.IWorkspaceFactory))
        Return CType(factory.OpenFromFile(dir, 0), ESRI.ArcGIS.Geodatabase.IFeatureWorkspace)
    End Function

    Private Shared Function FieldsOf(names As IEnumerable(Of String), gd As ESRI.ArcGIS.Geodatabase.IGeometryDefEdit) As ESRI.ArcGIS.Geodatabase.IFields
        Dim flds As ESRI.ArcGIS.Geodatabase.IFieldsEdit = New ESRI.ArcGIS.Geodatabase.FieldsClass
        For Each f As String In names
            Dim fe As ESRI.ArcGIS.Geodatabase.IFieldEdit = New ESRI.ArcGIS.Geodatabase.FieldClass
            fe.Name_2 = f.Split(":"c)(0) : fe.Type_2 = CType(CInt(f.Split(":"c)(1)), ESRI.ArcGIS.Geodatabase.esriFieldType) : fe.Length_2 = 20
            If fe.Name_2 = "Shape" Then fe.GeometryDef_2 = CType(gd, ESRI.ArcGIS.Geodatabase.IGeometryDef)
            flds.AddField(fe)
        Next
        Return flds
    End Function

    Private Shared Function Line(x As Double) As ESRI.ArcGIS.Geometry.IGeometry
        Dim pl As ESRI.ArcGIS.Geometry.IPointCollection = New ESRI.ArcGIS.Geometry.PolylineClass
        pl.AddPoint(New ESRI.ArcGIS.Geometry.PointClass With {.X = x, .Y = 0})
        pl.AddPoint(New ESRI.ArcGIS.Geometry.PointClass With {.X = x, .Y = 1})
        Return CType(pl, ESRI.ArcGIS.Geometry.IGeometry)
    End Function

    Private Shared Function Combo(f As System.Windows.Forms.Form, name As String) As System.Windows.Forms.ComboBox
        Return CType(f.Controls.Find(name, True).Single(), System.Windows.Forms.ComboBox)
    End Function

    ' Cancel asks before the digitized bridge points go; Finish ends the bridge. Both set the flags the bridge
    ' tool reads.
    <Fact>
    Public Sub BridgeCancelAndFinish_SetTheBridgeToolsFlags()
        Host.Session.Start()
        Using w As New Host.DialogWatcher
            Host.Session.Commands.FindItem(P & "BridgeCancel").Click()
            Assert.Equal("Digitized HEPs will be deleted. Do you want to continue?", w.Seen.Single().Text)
        End Using
        Assert.True(ApConfigLANVANEX.BOOL_BRIDGE_CANCEL)
        Host.Session.Commands.FindItem(P & "BridgeFinish").Click()
        Assert.True(ApConfigLANVANEX.BOOL_BRIDGE_FINISH)
        Assert.False(ApConfigLANVANEX.BOOL_BRIDGE_CANCEL)
    End Sub

    ' Data Management loads the configuration (ArcHydroTools.xml, beside the library) and, as it names no
    ' control layers, ends there; Help reports the missing Windows help viewer itself.
    <Fact>
    Public Sub DataManagement_LoadsTheConfiguration_HelpReportsTheMissingViewer()
        Host.Session.Start()
        Using w As New Host.DialogWatcher
            Host.Session.Commands.FindItem(P & "DataManagement").Click()
            Assert.Empty(w.Seen)
            Assert.True(ESRI.PRIREFEN.ApHydro.ApConfig.XMLLoaded("ArcHydroTools.xml"))
            Host.Session.Commands.FindItem(P & "Help").Click()
            Assert.Equal("Help", w.Seen.Single().Title)
        End Using
    End Sub

    ' The dockable window is registered; made by the host, it holds the HEP editor form.
    <Fact>
    Public Sub DockableWindow_HoldsTheHepEditor()
        Host.Session.Start()
        Dim win As Host.DockableWindow = Host.Session.DockableWindows.Single(Function(d) d.Type Is GetType(DeleteHEPWin))
        Assert.Equal("HEP Editor", win.Caption)
        Assert.IsType(Of frmDeleteHEPs)(win.UserData)
    End Sub

    ' Every form builds with its controls and resources (the icons are blank placeholders).
    <Fact>
    Public Sub Forms_Build()
        Dim forms As New List(Of System.Windows.Forms.Form) From {New frmDeleteHEPs, New frmEditAttributes, New frmHEPLayersList, New frmHEPList,
            New frmHydraulicElementID(New ESRI.PRIREFEN.ApFramework.ApLayers), New frmSnap}
        Assert.Equal({"HEP Editor", "Edit Attributes", "HEP Layers List", "HEP List", "Assign SubElementID", "Snapping Tolerance"},
                     forms.Select(Function(f) f.Text))
        Assert.All(forms, Sub(f) Assert.NotEmpty(f.Controls))
        forms.ForEach(Sub(f) f.Dispose())
    End Sub
End Class
