' Drives the GRAIP Lite add-in through the test host: the toolbar's command list, the MainWin
' dockable window that holds the frmMain panel, the GLMain command that opens it, Create New Road,
' Help, and the AOI and attribute-group forms. Helpers start a fresh session on a map document in
' a new temp folder. They build the work geodatabase roads.gdb beside it, with one GLAlternatives
' row and a Roads layer, and click commands by their ID. Host.DialogWatcher captures the dialogs
' raised, so tests assert on the messages shown instead of stopping at them.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.PRIREFEN.GRAIPLite

' The jobs of 014 as the start program runs them: its toolbar, the GRAIP Lite panel (MainWin and the GLMain command
' that opens it on the saved map's work geodatabase), the Create New Road tool, Help, and the three forms.
Public Class GRAIPLiteTests
    ''' <summary>
    ''' UID of the MainWin dockable window, used to ask the application for that window.
    ''' </summary>
    Private Const MainWinId As String = "{c1f1d4f2-3e18-4bed-b9d9-f06c9b5b27b4}"

    ''' <summary>
    ''' Searches frm and all its child controls for the name and casts the first match; if no
    ''' control has that name, indexing the empty result throws, so a renamed control fails at the
    ''' lookup.
    ''' </summary>
    Private Shared Function Ctl(Of T As Control)(frm As Control, name As String) As T
        Return DirectCast(frm.Controls.Find(name, True)(0), T)
    End Function

    ' The start program's session with the map document roads.mxd in a new folder, as the host opens it; unsaved, the
    ' document has no map document file yet (its name is Untitled).
    Private Shared Function StartSession(saved As Boolean) As String
        Host.Session.Start()
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "graip014_" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(dir)
        ' A document opened under the name Untitled has no saved file; this is the case GLMain
        ' refuses with its save prompt.
        Host.Session.OpenDocument(IO.Path.Combine(dir, If(saved, "roads.mxd", "Untitled")))
        Return dir
    End Function

    ''' <summary>
    ''' Only the name and type are set; every other field property keeps the FieldClass default.
    ''' </summary>
    Private Shared Function NewField(name As String, type As esriFieldType) As IField
        Dim f As IFieldEdit = New FieldClass
        f.Name_2 = name : f.Type_2 = type
        Return f
    End Function

    ' The map's work geodatabase roads.gdb with its GLAlternatives table (one alternative named after the focus map,
    ' whose target layer is Roads) and the Roads polyline feature class, put into the focus map.
    Private Shared Function MakeWorkGeodatabase(dir As String) As IFeatureClass
        Dim gdb As String = IO.Path.Combine(dir, "roads.gdb")
        IO.Directory.CreateDirectory(gdb)
        Dim ws As IFeatureWorkspace = CType(New FileGDBWorkspaceFactoryClass().OpenFromFile(gdb, 0), IFeatureWorkspace)
        Dim flds As IFieldsEdit = New FieldsClass
        flds.AddField(NewField("AlternativeID", esriFieldType.esriFieldTypeInteger))
        For Each n As String In {"AlternativeName", "AlternativeDesc", "AlternativeTitle", "SourceLayer", "TargetLayer"}
            flds.AddField(NewField(n, esriFieldType.esriFieldTypeString))
        Next
        Dim table As ITable = ws.CreateTable("GLAlternatives", flds, Nothing, Nothing, "")
        Dim row As IRow = table.CreateRow()
        Dim map As IMap = Host.Session.Document.FocusMap
        row.Value(row.Fields.FindField("AlternativeID")) = 1
        ' Each pair is a field name and its value. AlternativeName takes the focus map's name,
        ' which is why the panel later lists the alternative as Layers.
        For Each kv In {({"AlternativeName", map.Name}), ({"AlternativeDesc", "d"}), ({"AlternativeTitle", "t"}), ({"SourceLayer", "Roads"}), ({"TargetLayer", "Roads"})}
            row.Value(row.Fields.FindField(kv(0))) = kv(1)
        Next
        row.Store()

        Dim shpFields As IFieldsEdit = New FieldsClass
        Dim gd As IGeometryDefEdit = New GeometryDefClass
        gd.GeometryType_2 = esriGeometryType.esriGeometryPolyline
        ' The Roads class gets only its geometry field, so a stored road carries nothing but its
        ' shape.
        Dim shp As IFieldEdit = CType(NewField("Shape", esriFieldType.esriFieldTypeGeometry), IFieldEdit)
        shp.GeometryDef_2 = CType(gd, IGeometryDef)
        shpFields.AddField(shp)
        Dim layer As IFeatureLayer = New FeatureLayerClass
        layer.FeatureClass = ws.CreateFeatureClass("Roads", shpFields, Nothing, Nothing, esriFeatureType.esriFTSimple, "Shape", "")
        ' Named Roads to match the TargetLayer value written above.
        layer.Name = "Roads"
        map.AddLayer(layer)
        Return layer.FeatureClass
    End Function

    ''' <summary>
    ''' Finds the command by ID, clicks it and returns the item so callers can reach its command
    ''' object.
    ''' </summary>
    Private Shared Function Click(id As String) As Host.CommandItem
        Dim item As Host.CommandItem = Host.Session.Commands.FindItem(id)
        item.Click()
        Return item
    End Function

    <Fact>
    Public Sub Toolbar_OffersTheThreeRegisteredCommands()
        Host.Session.Start()
        ' Every item the add-in's toolbar definition lists must resolve to a command in the
        ' session, and there must be exactly three.
        Dim bar As IToolBarDef = New toolbar
        For i As Integer = 0 To bar.ItemCount - 1
            Dim def As New Host.ItemDef
            bar.GetItemInfo(i, def)
            Assert.NotNull(Host.Session.Commands.FindItem(def.ID))
        Next
        Assert.Equal(3, bar.ItemCount)
    End Sub

    <Fact>
    Public Sub MainWin_MadeFromItsDefinition_ShowsTheGraipLitePanel()
        Host.Session.Start()
        ' The window is reached through the application's lookup by UID rather than by making
        ' MainWin directly.
        Dim w As ESRI.ArcGIS.Framework.IDockableWindow = New ESRI.ArcGIS.Framework.AppRef().GetDockableWindow(New ESRI.ArcGIS.esriSystem.UID With {.Value = MainWinId})
        w.Show(True)
        Assert.True(w.IsVisible())
        ' The host keeps the window's content in UserData, which for MainWin must be a frmMain.
        Assert.IsType(Of frmMain)(CType(w, Host.DockableWindow).UserData)
        w.Show(False)
    End Sub

    <Fact>
    Public Sub GLMain_OnAnUnsavedMap_AsksToSaveIt()
        StartSession(False)
        Using w As New Host.DialogWatcher
            Click("ESRI.PRIREFEN.GRAIPLite.GLMain")
            ' The whole list must be this one message: on an unsaved map the command shows the
            ' save prompt and nothing else.
            Assert.Equal({"Please save the ArcMap document before continuing."}, w.Seen.Select(Function(d) d.Text))
        End Using
    End Sub

    <Fact>
    Public Sub GLMain_OpensThePanelOnTheWorkGeodatabase_AndCreateRoadAddsTheDrawnRoadToTheTargetLayer()
        Dim dir As String = StartSession(True)
        Dim roads As IFeatureClass = MakeWorkGeodatabase(dir)
        Dim panel As frmMain
        ' The toolbar's tool is made first, as the host makes the toolbar's commands when it shows the toolbar.
        Dim tool As Host.CommandItem = Host.Session.Commands.FindItem("ESRI.PRIREFEN.GRAIPLite.GLCreateRoad")
        tool.EnsureCreated()
        Using w As New Host.DialogWatcher
            Click("ESRI.PRIREFEN.GRAIPLite.GLMain")
            ' Single fails if GLMain opened no MainWin window or more than one.
            Dim win As Host.DockableWindow = Host.Session.DockableWindows.Single(Function(d) d.Type Is GetType(MainWin))
            Assert.True(win.IsVisible())
            panel = CType(win.UserData, frmMain)
            ' The list shows the one GLAlternatives row by its name, which is the focus map's
            ' name, Layers.
            Assert.Equal({"Layers"}, Ctl(Of ListBox)(panel, "lstAlternatives").Items.Cast(Of String)())

            ' The tool resolves the alternative's target layer, takes the line the user draws and reruns the analysis.
            tool.Click()
            Dim line As IPointCollection = New PolylineClass
            line.AddPoint(New PointClass With {.X = 1, .Y = 1})
            line.AddPoint(New PointClass With {.X = 5, .Y = 3})
            RubberLine.Pending.Enqueue(CType(line, IPolyline))
            CType(tool.Command, ITool).OnMouseDown(1, 0, 10, 10)
            ' Only message boxes count here; other dialogs raised while the panel works are
            ' allowed.
            Assert.Empty(w.Seen.Where(Function(d) d.IsMessageBox))
        End Using
        Assert.Equal(1, roads.FeatureCount(Nothing))
        ' The label shows the panel reran its analysis after the road was stored: alternative
        ' Layers, 1 road, target Roads.
        Assert.Equal("Layers: 1 roads in Roads.", Ctl(Of Label)(panel, "lblAnalysis").Text)
    End Sub

    <Fact>
    Public Sub GLHelp_ShowsWhyTheHelpFileDidNotOpen()
        StartSession(True)
        Using w As New Host.DialogWatcher
            Click("ESRI.PRIREFEN.GRAIPLite.GLHelp")
            ' Exactly one dialog must appear, and its text starts with the command's name followed
            ' by the reason.
            Assert.StartsWith("GLHelp, ", w.Seen.Single().Text)
        End Using
    End Sub

    ''' <summary>
    ''' Counts SetComplete calls so the form test can check that each form signals completion
    ''' exactly once.
    ''' </summary>
    Private Class Completion
        Implements ICompletionNotify
        Public Count As Integer
        Public Sub SetComplete() Implements ICompletionNotify.SetComplete
            Count += 1
        End Sub
    End Class

    <Fact>
    Public Sub AoiForms_SelectTheirFirstEntry_AndNotifyCompletion()
        ' pComplete is set before init, which is where the form signals completion.
        Dim aoi As New frmAOIList With {.pComplete = New Completion}
        Dim props As New frmAOIPropertiesList With {.pComplete = New Completion}
        aoi.init()
        props.init()
        ' init selects the first entry of each combo: Michigan in the AOI list, All in the
        ' properties list.
        Assert.Equal("Michigan", Ctl(Of ComboBox)(aoi, "cboAOI").Text)
        Assert.Equal("All", Ctl(Of ComboBox)(props, "cboAOI").Text)
        Assert.Equal(1, CType(aoi.pComplete, Completion).Count)
        Assert.Equal(1, CType(props.pComplete, Completion).Count)
    End Sub

    <Fact>
    Public Sub NewAttributesGroup_NeedsAnIncludedPropertyAndAnUnusedName()
        Dim frm As New frmNewAttributesGroup
        ' Drainage already counts as a used group name, so the form must refuse it.
        Dim used As New Hashtable From {{"Drainage", "x"}}
        Assert.True(frm.init(Nothing, Nothing, New GLRoads, used, ""))
        ' Shown so that PerformClick acts; a WinForms button that cannot be selected ignores
        ' PerformClick.
        frm.Show()
        Dim grid = Ctl(Of DataGridView)(frm, "DGVRoads")
        Dim create = Ctl(Of Button)(frm, "bntCreate")
        Using w As New Host.DialogWatcher
            ' First create with an empty grid gives the message that no property is included.
            create.PerformClick()
            ' One included row (check True) is added, and then a used name gives the second
            ' message.
            grid.Rows.Add(True, "Drainage", "Length")
            Ctl(Of TextBox)(frm, "txtGroupName").Text = "Drainage"
            create.PerformClick()
            Assert.Equal({"You need to include at least one Property in the new group.",
                          "Group Name Drainage is already used. Please enter a different Group Name."}, w.Seen.Select(Function(d) d.Text))
        End Using
        ' Both refused creates leave bCancelled True.
        Assert.True(frm.bCancelled)
        Ctl(Of TextBox)(frm, "txtGroupName").Text = "Surface"
        ' With an unused name the create goes through: bCancelled turns False and the form is
        ' hidden, so it is closed explicitly.
        create.PerformClick()
        Assert.False(frm.bCancelled)
        Assert.False(frm.Visible)
        frm.Close()
    End Sub
End Class
