' Drives the MiviBex toolbar, menu, commands and forms through one application built in shared
' fields. NewFolder runs first and makes a temp folder for the run. StartApp then writes the
' config, points the document at a saved path in that folder and installs the framework extension.
' Tests run commands through Click, which creates the command against that application, clicks it
' under a DialogWatcher and returns the dialogs seen; a callback can read or confirm the topmost
' modal form first. SetQueries builds the schema query table and AddGridLayer builds a one-cell
' grid layer. The application, document path, config and schema database are shared, so a test
' that changes one of them restores or rebuilds it.
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.MiviBex

' The jobs of 021 run as the host runs them: the application with its framework extension and the suite's config
' ArcHydroTools.xml beside the part, the command's OnCreate and OnClick, the dialogs closed (or answered) by the start
' program's DialogWatcher. No OLE DB provider can open the deposition database here, so each database job is followed
' to the point where the code meets the refused connection.
Public Class MiviBexTests
    ''' <summary>
    ''' This is the value written into the config's ConnectionString, and the tests compare dialog
    ''' text and the saved config against it.
    ''' </summary>
    Private Const ConnString As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=deposition.mdb"
    Private Const ConnTitle As String = "Set Connection String"
    ''' <summary>
    ''' Shared fields initialise in declaration order, so Folder must stay above App because
    ''' StartApp builds the document path from it.
    ''' </summary>
    Private Shared ReadOnly Folder As String = NewFolder()
    Private Shared ReadOnly App As IApplication = StartApp()

    Private Shared Function NewFolder() As String
        ' A GUID in the name keeps each run's shapefiles and document apart from earlier runs in
        ' the temp folder.
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "mvb021_" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(dir)
        Return dir
    End Function

    ' As the host with the suite's tools: a saved document, the framework's extension, and ArcHydroTools.xml whose
    ' MiviBex section holds the database connection and the control layers; its schema database is Schema021.mdb beside
    ' the part.
    Private Shared Function StartApp() As IApplication
        ' The config is written before the extension loads so that loading can find it; its schema
        ' database path is relative, and SetQueries creates that database under
        ' ApConfig.AppPath().
        IO.File.WriteAllText(ApConfig.AppPath() & "ArcHydroTools.xml",
            "<MiviBexTest><ProgParams><SchemaDatabaseLocation>Schema021.mdb</SchemaDatabaseLocation><ApFunctions>" &
            "<ApFunction TagName=""MiviBex""><ConnectionString>" & ConnString & "</ConnectionString><Header>Deposition</Header>" &
            "<ApLayers TagName=""ControlLayers""><ApLayer TagName=""StudyArea"" Name=""StudyArea"" LayerType=""0"" ShapeType=""4""/></ApLayers>" &
            "</ApFunction></ApFunctions></ProgParams></MiviBexTest>")
        AppRef.Reset()
        Dim app As New AppRef
        AppRef.SetDocumentPath(IO.Path.Combine(Folder, "dep.mxd"))
        Dim mgr As New ApProgworkMgr
        Dim init As Object = app
        ' The order is: reset AppRef, set the document path, start the manager with the
        ' application, register it as an extension, load it, and only then publish it and the
        ' application to ApConfigWork.
        mgr.Startup(init)
        AppRef.AddExtension(mgr, "ESRI.PRIREFEN.ApFramework.ApProgWorkMgr")
        CType(mgr, IPersistVariant).Load(Nothing)
        ApConfigWork.pApProgMgr = mgr
        ApConfigWork.pApp = app
        Return app
    End Function

    ' Clicks the command with the watcher on; onDialog may answer a dialog (the form) before the watcher closes it.
    Private Shared Function Click(cmd As ESRI.ArcGIS.SystemUI.ICommand, Optional onDialog As Action(Of Form) = Nothing) As List(Of Host.DialogWatcher.Dialog)
        ' OnCreate runs with the shared application before the watcher exists, so only dialogs
        ' raised by OnClick are recorded.
        cmd.OnCreate(App)
        Using w As New Host.DialogWatcher()
            If onDialog IsNot Nothing Then
                ' The handler ignores its Dialog argument and passes the last visible modal open
                ' form to the callback, which acts before the watcher closes that form.
                AddHandler w.DialogSeen, Sub(d) onDialog(Application.OpenForms.Cast(Of Form)().Last(Function(f) f.Visible AndAlso f.Modal))
            End If
            cmd.OnClick()
            Return w.Seen.ToList()
        End Using
    End Function

    Private Shared Function Ctl(Of T As Control)(frm As Form, name As String) As T
        ' The search includes nested controls. If nothing matches, the (0) index throws, and a
        ' control of another type makes DirectCast throw; either way the test fails.
        Return DirectCast(frm.Controls.Find(name, True)(0), T)
    End Function

    ' The schema database's EPASQLString table holding the given tag/query pairs; without pairs, no schema database.
    Private Shared Sub SetQueries(ParamArray tagsAndQueries As String())
        ' The private shared field on ApConfigIXDEZO is set to Nothing by reflection before the
        ' table is rebuilt, so the next command does not reuse what an earlier test left there.
        GetType(ApConfigIXDEZO).GetField("m_sqlQueryStringTable", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, Nothing)
        Dim db As String = ApConfig.AppPath() & "Schema021.mdb"
        ' Schema021.mdb is handled as a directory, so an old one is deleted recursively; with no
        ' pairs the test is left with no schema database at all.
        If IO.Directory.Exists(db) Then IO.Directory.Delete(db, True)
        If tagsAndQueries.Length = 0 Then Return
        IO.Directory.CreateDirectory(db)
        Dim flds As IFieldsEdit = New FieldsClass
        For Each name As String In {"OBJECTID", "QueryTag", "QueryString"}
            Dim f As IFieldEdit = New FieldClass
            f.Name_2 = name
            f.Type_2 = If(name = "OBJECTID", esriFieldType.esriFieldTypeOID, esriFieldType.esriFieldTypeString)
            f.Length_2 = 250
            flds.AddField(f)
        Next
        Dim ws As IFeatureWorkspace = CType(New AccessWorkspaceFactoryClass().OpenFromFile(db, 0), IFeatureWorkspace)
        Dim tbl As ITable = ws.CreateTable("EPASQLString", flds, Nothing, Nothing, "")
        ' Arguments are read in pairs of tag then query, so ("A","x","B","y") makes two rows; an
        ' odd count makes the (i + 1) index run past the array.
        For i As Integer = 0 To tagsAndQueries.Length - 1 Step 2
            Dim row As IRow = tbl.CreateRow()
            row.Value(tbl.FindField("QueryTag")) = tagsAndQueries(i)
            row.Value(tbl.FindField("QueryString")) = tagsAndQueries(i + 1)
            row.Store()
        Next
    End Sub

    ' A polygon shapefile layer with an integer CELL_ID field and one square, added to the focus map.
    Private Shared Function AddGridLayer(name As String) As IFeatureLayer
        ' Every grid shapefile goes into the one shared Folder, so callers pass distinct names
        ' such as ModelGrid and ZeroGrid.
        Dim ws As IFeatureWorkspace = CType(New ShapefileWorkspaceFactoryClass().OpenFromFile(Folder, 0), IFeatureWorkspace)
        Dim flds As IFieldsEdit = New FieldsClass
        Dim gd As IGeometryDefEdit = New GeometryDefClass
        gd.GeometryType_2 = esriGeometryType.esriGeometryPolygon
        Dim shp As IFieldEdit = New FieldClass
        shp.Name_2 = "Shape" : shp.Type_2 = esriFieldType.esriFieldTypeGeometry : shp.GeometryDef_2 = CType(gd, IGeometryDef)
        flds.AddField(shp)
        Dim id As IFieldEdit = New FieldClass
        id.Name_2 = "CELL_ID" : id.Type_2 = esriFieldType.esriFieldTypeInteger
        flds.AddField(id)
        Dim fc As IFeatureClass = ws.CreateFeatureClass(name, flds, Nothing, Nothing, esriFeatureType.esriFTSimple, "Shape", "")
        Dim pc As IPointCollection = New PolygonClass
        ' Five points, the last repeating the first, close the ring of a 10 by 10 square.
        For Each xy As Double() In {New Double() {0, 0}, New Double() {0, 10}, New Double() {10, 10}, New Double() {10, 0}, New Double() {0, 0}}
            pc.AddPoint(New PointClass With {.X = xy(0), .Y = xy(1)})
        Next
        Dim feat As IFeature = fc.CreateFeature()
        feat.Shape = CType(pc, IGeometry)
        feat.Value(fc.FindField("CELL_ID")) = 1
        feat.Store()
        Dim layer As IFeatureLayer = New FeatureLayerClass With {.FeatureClass = fc, .Name = name}
        CType(App.Document, IMxDocument).FocusMap.AddLayer(layer)
        Return layer
    End Function

    ' ---- the toolbar and the menu ----

    <Fact>
    Public Sub Toolbar_RegistersAndHoldsThePartsMenuAndCommands()
        ' The toolbar registers itself as the host would, and its own GUID must then appear among
        ' the MxCommandBars registrations.
        IXDEZODepositionTools.RegisterFunction(GetType(IXDEZODepositionTools))
        Assert.Contains(GetType(IXDEZODepositionTools).GUID, Registrations.Get("MxCommandBars"))
        Dim bar As New IXDEZODepositionTools
        Dim ids As New List(Of String)
        For i As Integer = 0 To bar.ItemCount - 1
            Dim item As New Host.ItemDef
            bar.GetItemInfo(i, item)
            ids.Add(item.ID)
        Next
        Assert.Equal(6, ids.Count)
        ' Each of the six item IDs must name a type in the part's own assembly.
        Assert.All(ids, Sub(id) Assert.NotNull(GetType(IXDEZODepositionTools).Assembly.GetType(id)))
    End Sub

    <Fact>
    Public Sub Menu_RegistersAndHoldsTheFourDataPreparationCommands()
        ' Reg takes the registry key of the menu's CLSID, and the same GUID must then be
        ' registered under MxCommandBars.
        MenuDeposition.Reg("HKEY_CLASSES_ROOT\CLSID\{896FE07A-D232-4927-9124-C6DA8BE2CECF}")
        Assert.Contains(New Guid("896FE07A-D232-4927-9124-C6DA8BE2CECF"), Registrations.Get("MxCommandBars"))
        Dim menu As New MenuDeposition
        Dim items As New List(Of Host.ItemDef)
        For i As Integer = 0 To menu.ItemCount - 1
            Dim item As New Host.ItemDef
            menu.GetItemInfo(i, item)
            items.Add(item)
        Next
        Assert.Equal({"DataManagement", "PreprocessDeposition", "StudyAreaIntersect", "GroupUngroup"}, items.Select(Function(d) GetType(MenuDeposition).Assembly.GetType(d.ID).Name))
        ' In ArcObjects item definitions, Group True starts a new group, so the menu is split
        ' before PreprocessDeposition and before GroupUngroup.
        Assert.Equal({False, True, False, True}, items.Select(Function(d) d.Group))
    End Sub

    ' ---- the commands ----

    <Fact>
    Public Sub ClearDisplay_RemovesTheJoinOfTheModelGrid()
        Dim grid As IFeatureLayer = AddGridLayer("ModelGrid")
        Dim values As ITable = CType(grid.FeatureClass, ITable)
        ' The grid is joined to its own table on CELL_ID, one to one, so there is a relationship
        ' class for Clear Display to remove.
        Assert.NotNull(ApConfigIXDEZO.JoinLayerAndTable(grid, CType(values, IObjectClass), esriRelCardinality.esriRelCardinalityOneToOne, "CELL_ID", "CELL_ID"))
        Assert.NotNull(CType(grid, IDisplayRelationshipClass).RelationshipClass)

        ' The framework's layer form finds ModelGrid in the map and is confirmed.
        Dim seen = Click(New ClearDisplay, Sub(f) If f.Text = "Clear Display" Then Ctl(Of Button)(f, "cmdOK").PerformClick())

        Assert.Equal({"Clear Display"}, seen.Select(Function(d) d.Title))
        Assert.Null(CType(grid, IDisplayRelationshipClass).RelationshipClass)
    End Sub

    <Fact>
    Public Sub DBSetup_OffersTheConfiguredConnectionString()
        Dim shown As String = Nothing
        ' The callback reads the combo box while the connection dialog is still open.
        Dim seen = Click(New DBSetup, Sub(f) shown = Ctl(Of ComboBox)(f, "cboConnString").Text)
        Assert.Equal({ConnTitle}, seen.Select(Function(d) d.Title))
        Assert.Equal(ConnString, shown)
        Assert.Null(ApConfigIXDEZO.frmConnection)
    End Sub

    <Fact>
    Public Sub DatabaseCommands_AskForAnotherConnectionWhenTheConfiguredOneCannotOpen_AndStopOnCancel()
        ' Display Deposition, Batch Deposition and Group/Ungroup ask once; cancelling ends the command there.
        For Each cmd As ESRI.ArcGIS.SystemUI.ICommand In {New GenerateDepositionChart, New BatchDeposition, New GroupUngroup}
            ' No callback is given, so the watcher closes the connection dialog unanswered, and
            ' that is the only dialog each command shows.
            Dim seen = Click(cmd)
            Assert.Equal({ConnTitle}, seen.Select(Function(d) d.Title))
            Assert.Null(ApConfigIXDEZO.frmConnection)
        Next
    End Sub

    <Fact>
    Public Sub StudyAreaIntersect_ReportsTheRefusedConnection()
        Dim seen = Click(New StudyAreaIntersect)
        Assert.Equal("Intersect Study Area", seen.Single().Title)
        Assert.Contains("'Microsoft.Jet.OLEDB.4.0' provider is not registered", seen.Single().Text)
    End Sub

    <Fact>
    Public Sub CommandsOnTheDeposition_RefuseAnUnsavedDocument()
        ' A path without the .mxd extension counts as an unsaved document; the saved path is
        ' restored in Finally because the application is shared.
        AppRef.SetDocumentPath(IO.Path.Combine(Folder, "unsaved"))
        Try
            For Each cmd As ESRI.ArcGIS.SystemUI.ICommand In {New DataManagement, New StudyAreaIntersect, New GenerateDepositionChart, New BatchDeposition}
                Dim seen = Click(cmd)
                Assert.Equal("Please save the ArcMap document before continuing.", seen.Single().Text)
            Next
        Finally
            AppRef.SetDocumentPath(IO.Path.Combine(Folder, "dep.mxd"))
        End Try
    End Sub

    <Fact>
    Public Sub DataManagement_OffersTheControlLayersOfTheConfig()
        ' The dialog lists the config's control layers, here the single StudyArea that StartApp
        ' wrote.
        Dim seen = Click(New DataManagement)
        Assert.Equal("Data Management", seen.Single().Title)
        Assert.Contains("StudyArea", seen.Single().Text)
    End Sub

    <Fact>
    Public Sub Help_EndsInTheCodesOwnMessageWhereNoHelpViewerRuns()
        Dim seen = Click(New Help)
        Assert.Equal("Help", seen.Single().Title)
    End Sub

    <Fact>
    Public Sub PreprocessDeposition_NeedsTheQueryTable_AndEachQuery_BeforeItConnects()
        SetQueries()
        ' The expected message is the last dialog rather than the only one, so other dialogs may
        ' come before it.
        Assert.Equal("Configuration table EPASQLString not found.", Click(New PreprocessDeposition).Last().Text)

        SetQueries("DropFraction", "DROP TABLE DepositionFraction")
        ' Only DropFraction exists, and the message names the drop-total query, so that query is
        ' checked first.
        Assert.Equal("SQL query string to drop deposition total table is not defined in EPASQLString table in ArcHydro Schema Database!", Click(New PreprocessDeposition).Single().Text)

        SetQueries("DropTotal", "DROP TABLE DepositionTotal", "DropFraction", "DROP TABLE DepositionFraction",
                   "ComputeTotal", "SELECT 1", "ComputeFraction1", "SELECT", "ComputeFraction2", "2", "SelectBoundaries", "SELECT 3")
        ' With all six tags present, the command gets past its query checks to the connection,
        ' which fails, so it asks for another connection.
        Dim seen = Click(New PreprocessDeposition)
        Assert.Equal({ConnTitle}, seen.Select(Function(d) d.Title))
    End Sub

    ' ---- the forms ----

    <Fact>
    Public Sub frmConnection_KeepsAStringThatCannotOpenOutOfTheConfig()
        Using frm As New frmConnection
            frm.Show()
            ' The provider of this string cannot open, so OK shows the message and leaves the form
            ' visible with m_cancel still True.
            Ctl(Of ComboBox)(frm, "cboConnString").Text = "Provider=SQLOLEDB;Data Source=nowhere"
            Ctl(Of Button)(frm, "btnOK").PerformClick()
            Assert.Equal("Invalid connection string", Ctl(Of Label)(frm, "txtMessage").Text)
            Assert.True(frm.m_cancel)
            Assert.True(frm.Visible)
        End Using
        ' The rejected string is not saved: the config still holds the value StartApp wrote.
        Assert.Equal(ConnString, ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "MiviBex", "ConnectionString", "", ""))
    End Sub

    <Fact>
    Public Sub frmBatchDeposition_AcceptsOnlyAnExistingOutputFolder()
        Using frm As New frmBatchDeposition
            frm.Show()
            Dim path = Ctl(Of TextBox)(frm, "txtOutputPath")
            ' One watcher collects both messages, because each OK with a bad path shows a message
            ' and keeps the form open.
            Using w As New Host.DialogWatcher()
                path.Text = ""
                Ctl(Of Button)(frm, "btnOK").PerformClick()
                path.Text = IO.Path.Combine(Folder, "missing")
                Ctl(Of Button)(frm, "btnOK").PerformClick()
                Assert.Equal({"You need to specify an Output Directory.", "The specified Output Directory does not exist. Please select a valid export location."}, w.Seen.Select(Function(d) d.Text))
            End Using
            Assert.True(frm.m_cancel)
            path.Text = Folder
            Ctl(Of Button)(frm, "btnOK").PerformClick()
            Assert.False(frm.m_cancel)
            Assert.False(frm.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub frmTeeChartPro3_ChartsTheValuesLargestFirst()
        Using frm As New frmTeeChartPro3
            ' Values arrive as strings, with labels in a parallel list, and each pair stays
            ' together through the sort: 5.50 with b, 3.00 with c, 2.00 with a.
            frm.SetValues(New ArrayList From {"2.00", "5.50", "3.00"}, New ArrayList From {"a", "b", "c"}, "Deposition", "Total mercury = 10.5 g.", "")
            Dim chart = Ctl(Of Steema.TeeChart.TChart)(frm, "TChartDeposition")
            Dim pie = chart.Series(0)
            Assert.Equal({5.5, 3.0, 2.0}, Enumerable.Range(0, pie.Count).Select(Function(i) pie(i).Y))
            Assert.Equal({"b", "c", "a"}, Enumerable.Range(0, pie.Count).Select(Function(i) pie(i).Label))
            Assert.Equal("Deposition", chart.Header.Text)
            Assert.Equal("Total mercury = 10.5 g.", chart.SubHeader.Text)
        End Using
    End Sub
End Class
