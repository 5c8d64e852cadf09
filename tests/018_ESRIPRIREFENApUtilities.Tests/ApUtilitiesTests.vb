Imports System.Windows.Forms
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApUtilities

' The jobs of 018 run as the host runs them: the application with the framework's extension, the command's OnCreate
' and OnClick, the dialogs closed (or answered) by the start program's DialogWatcher. The commands load
' ApUtilitiesConfig.xml from beside the part's dll.
Partial Public Class ApUtilitiesTests

    Private Shared Function NewFolder() As String
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "apu018_" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(dir)
        Return dir
    End Function

    ' As the host: the application with its document in dir, the framework's extension started and found by its ProgID.
    Private Shared Function StartApp(dir As String) As IApplication
        AppRef.Reset()
        Dim app As New AppRef
        AppRef.SetDocumentPath(IO.Path.Combine(dir, "utils.mxd"))
        Dim mgr As New ApProgworkMgr
        Dim init As Object = app
        mgr.Startup(init)
        AppRef.AddExtension(mgr, "ESRI.PRIREFEN.ApFramework.ApProgWorkMgr")
        CType(mgr, ESRI.ArcGIS.esriSystem.IPersistVariant).Load(Nothing)
        ApConfigWork.pApProgMgr = mgr
        ApConfigWork.pApp = app
        Return app
    End Function

    ' Clicks the command with the watcher on; onDialog may answer a form (not a message box) before the watcher closes it.
    ' A message box an earlier job closed can stay listed under Mono: the watcher's record of it is left out.
    Private Shared Function Click(cmd As ICommand, app As IApplication, Optional onDialog As Action(Of Form) = Nothing, Optional pressDefault As Boolean = True) As List(Of Host.DialogWatcher.Dialog)
        cmd.OnCreate(app)
        Dim before As New HashSet(Of Form)(Application.OpenForms.Cast(Of Form)())
        Dim leftOver As List(Of Form) = before.Where(Function(x) x.Visible AndAlso x.Modal).ToList()
        Dim stale As New List(Of Host.DialogWatcher.Dialog)
        Using w As New Host.DialogWatcher() With {.PressDefaultButton = pressDefault}
            AddHandler w.DialogSeen,
                Sub(d)
                    Dim old As Form = leftOver.FirstOrDefault(Function(x) x.Text = d.Title)
                    Dim f As Form = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(x) x.Visible AndAlso x.Modal AndAlso Not before.Contains(x))
                    If old IsNot Nothing Then
                        leftOver.Remove(old)
                        stale.Add(d)
                    ElseIf onDialog IsNot Nothing AndAlso Not d.IsMessageBox Then
                        onDialog(f)
                    End If
                End Sub
            cmd.OnClick()
            Return w.Seen.Except(stale).ToList()
        End Using
    End Function

    Private Shared Iterator Function FindControls(c As Control) As IEnumerable(Of Control)
        For Each child As Control In c.Controls
            Yield child
            For Each cc As Control In FindControls(child)
                Yield cc
            Next
        Next
    End Function

    ' As in the host's document: the focus map has its frame on the page.
    Private Shared Sub AddFrameOfFocusMap(doc As IMxDocument)
        doc.FocusMap.Name = "Layers"
        CType(doc.PageLayout, IGraphicsContainer).AddElement(New MapFrame With {.Map = doc.FocusMap, .Name = "Layers frame"}, 0)
    End Sub

    Private Shared Function OpenWindow(title As String) As Form
        Return Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.Visible AndAlso f.Text = title)
    End Function

    ' The map name box is answered OK (the watcher would cancel it): a timer presses the OK of each dialog and notes
    ' the message boxes' texts.
    Private Shared Function ClickAnsweringOK(cmd As ICommand, app As IApplication) As List(Of String)
        cmd.OnCreate(app)
        Dim texts As New List(Of String)
        Dim before As New HashSet(Of Form)(Application.OpenForms.Cast(Of Form)())
        Using t As New Timer With {.Interval = 100}
            AddHandler t.Tick,
                Sub()
                    For Each f As Form In Application.OpenForms.Cast(Of Form)().Where(Function(x) x.Visible AndAlso x.Modal AndAlso Not before.Contains(x)).ToList()
                        before.Add(f)
                        Dim fld = f.GetType().GetField("msgbox_text", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
                        If fld IsNot Nothing Then texts.Add(CStr(fld.GetValue(f)))
                        FindControls(f).OfType(Of Button)().First(Function(b) b.Text = "OK").PerformClick()
                    Next
                End Sub
            t.Start()
            cmd.OnClick()
        End Using
        Return texts
    End Function

    <Fact>
    Public Sub AddNewMap_AddsTheNamedMap_AndRefusesANameThatExists()
        Dim app As IApplication = StartApp(NewFolder())
        Dim doc As IMxDocument = CType(app.Document, IMxDocument)
        AddFrameOfFocusMap(doc)

        ClickAnsweringOK(New ApAddNewMap, app)
        Assert.Contains("MapName", Enumerable.Range(0, doc.Maps.Count).Select(Function(i) doc.Maps.Item(i).Name))

        Assert.StartsWith("MapName already exists.", ClickAnsweringOK(New ApAddNewMap, app).Single())
    End Sub

    <Fact>
    Public Sub CleanUserTemp_AsksFirst_AndDeletesNothingWhenNotConfirmed()
        Dim app As IApplication = StartApp(NewFolder())
        Dim marker As String = IO.Path.Combine(IO.Path.GetTempPath(), "apu018_keep_" & Guid.NewGuid().ToString("N"))
        IO.File.WriteAllText(marker, "kept")

        Dim seen = Click(New ApCleanUserTemp, app, pressDefault:=False)

        Assert.Equal("Please confirm to delete all files in " & IO.Path.GetTempPath(), seen.Single().Text)
        Assert.True(IO.File.Exists(marker))
        IO.File.Delete(marker)
    End Sub

    <Fact>
    Public Sub ExportDataToXML_LoadsTheConfigShippedBesideTheDll()
        Dim app As IApplication = StartApp(NewFolder())
        Dim seen = Click(New ApExportDataToXML, app)
        Assert.Contains(seen, Function(d) d.Text.Contains("ConfigNodeName(ApConfigUtils.ConfigNodeName(""ApUtilitiesConfig.xml"")=ApUtilities"))
    End Sub

    <Fact>
    Public Sub XMLEditor_ShowsTheFrameworkXmlWithTheLoadedConfig()
        Dim app As IApplication = StartApp(NewFolder())
        Click(New ApXMLEditor, app)
        Dim f As Form = OpenWindow("XMLViewer - ApUtilities")
        Assert.NotNull(f)
        Dim tree As TreeView = FindControls(f).OfType(Of TreeView)().Single()
        Dim names = tree.Nodes.Cast(Of TreeNode)().SelectMany(Function(n) n.Nodes.Cast(Of TreeNode)()).Select(Function(n) n.Text)
        Assert.Contains(names, Function(t) t.StartsWith("ApUtilities"))
        f.Close()
    End Sub

    <Fact>
    Public Sub ListMaps_ListsEachMapWithItsFrame()
        Dim app As IApplication = StartApp(NewFolder())
        Dim doc As IMxDocument = CType(app.Document, IMxDocument)
        AddFrameOfFocusMap(doc)

        Dim seen = Click(New ApListMaps, app)
        Assert.Empty(seen)
        Dim f As Form = OpenWindow("List Maps")
        Dim item As ListViewItem = FindControls(f).OfType(Of ListView)().Single().Items(0)
        Assert.Equal({"Layers", "Layers frame"}, item.SubItems.Cast(Of ListViewItem.ListViewSubItem)().Select(Function(s) s.Text).ToArray())
        f.Close()
    End Sub

    <Fact>
    Public Sub UniqueIDSwitch_TurnsTheEditorsUniqueIDManagerOff_AndSaysWhenThereIsNoEditor()
        Dim app As IApplication = StartApp(NewFolder())
        Assert.Equal("Assign UniqueID: Could not find the editor.", Click(New ApUniqueIDSwitch, app).Single().ToString())

        ESRI.PRIREFEN.ApUniqueIDMgrExt.UniqueIDMgr.RegisterFunction(GetType(ESRI.PRIREFEN.ApUniqueIDMgrExt.UniqueIDMgr))
        Dim editor As New ESRI.ArcGIS.Editor.Editor
        Dim init As Object = app
        editor.Startup(init)
        AppRef.AddExtension(editor, "esriEditor.Editor")
        Dim mgr = editor.Extensions.OfType(Of ESRI.PRIREFEN.ApUniqueIDMgrExt.UniqueIDMgr)().Single()

        Dim seen = Click(New ApUniqueIDSwitch, app)
        Assert.Equal("UniqueID manager is currently enabled.: Would you like to DISABLE the UniqueID manager ?", seen.Single().ToString())
        Assert.True(mgr.EventDisabled)
    End Sub

    ' The other jobs open their own form (or the framework's layer form) first; closing it ends the job quietly.
    <Theory>
    <InlineData(GetType(ApAssignUniqueID), "Assign HYDROID")>
    <InlineData(GetType(ApFunctionConfig), "Function Configurations")>
    <InlineData(GetType(ApMergeConfigXML), "Open an XML file.")>
    <InlineData(GetType(ApSetTargetLocations), "Select a Node to set target location.")>
    <InlineData(GetType(ApSyncLayerTags), "Select a Node to set target location.")>
    Public Sub Command_OpensItsForm(command As Type, title As String)
        Dim app As IApplication = StartApp(NewFolder())
        ' As after any other command of the part: its config is loaded.
        ApConfig.initConfig("ApUtilitiesConfig.xml")
        Dim seen = Click(CType(Activator.CreateInstance(command), ICommand), app)
        Assert.Equal(title, seen.Last().Title)
    End Sub

    <Fact>
    Public Sub UniqueIDTableMgr_OpensTheTablesManager()
        Dim app As IApplication = StartApp(NewFolder())
        Click(New ApUniqueIDTableMgr, app)
        Dim f As Form = OpenWindow("UniqueID Tables Manager")
        Assert.NotNull(f)
        f.Close()
    End Sub

    ' With two application configs loaded, they are offered to choose from.
    <Fact>
    Public Sub ResetTargets_WithTwoApplications_OffersThem()
        Dim app As IApplication = StartApp(NewFolder())
        Assert.Equal("Select an application to reset target locations", Click(New ApResetTargets, app).Single().Title)
    End Sub

    ' Merging a file into a map whose configuration's base node has no child yet adds the file's root under it.
    <Fact>
    Public Sub MergeConfigXML_AddsTheRootToAnEmptyBaseNode()
        Dim app As IApplication = StartApp(NewFolder())
        Dim mgr As ApProgworkMgr = ApConfigWork.pApProgMgr
        mgr.XMLInMXD = New Xml.XmlDocument
        mgr.XMLInMXD.LoadXml("<FrameworkConfig />")
        Dim cmd As New ApMergeConfigXML
        cmd.OnCreate(app)
        Dim file As New Xml.XmlDocument
        file.LoadXml("<MergedApp><ProgParams /></MergedApp>")
        Using w As New Host.DialogWatcher()
            GetType(ApMergeConfigXML).GetMethod("MergeXML", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(cmd, {file})
            Assert.Equal("ConfigNode: MergedApp is added to the Configuration XML.", w.Seen.Single().Text)
        End Using
        Assert.NotNull(mgr.XMLInMXD.SelectSingleNode("FrameworkConfig/MergedApp/ProgParams"))
    End Sub

    ' A key handler that calls VerifyDigit drops the key it zeroes: a letter is zeroed, a digit kept.
    <Fact>
    Public Sub VerifyDigit_ZeroesALetterForTheKeyHandler()
        Dim letter As Integer = Asc("a"c), digit As Integer = Asc("5"c)
        ApConfigUtils.VerifyDigit(letter)
        ApConfigUtils.VerifyDigit(digit)
        Assert.Equal({0, Asc("5"c)}, {letter, digit})
    End Sub

    ' The menus and the toolbar name the part's commands and menus by ProgID.
    <Fact>
    Public Sub MenusAndToolbar_NameThePartsCommands()
        Dim progIds = GetType(ApAddNewMap).Assembly.GetTypes().
            Select(Function(t) CType(Attribute.GetCustomAttribute(t, GetType(Runtime.InteropServices.ProgIdAttribute)), Runtime.InteropServices.ProgIdAttribute)).
            Where(Function(a) a IsNot Nothing).Select(Function(a) a.Value).ToList()
        Dim items As New List(Of String)
        For Each bar As Object In {New ApUtilityTools(), New ApUtilityToolsCon(), New ApUtilsMenu()}
            Dim count As Integer = If(TypeOf bar Is IMenuDef, CType(bar, IMenuDef).ItemCount, CType(bar, IToolBarDef).ItemCount)
            For i As Integer = 0 To count - 1
                Dim def As New Host.ItemDef
                If TypeOf bar Is IMenuDef Then CType(bar, IMenuDef).GetItemInfo(i, def) Else CType(bar, IToolBarDef).GetItemInfo(i, def)
                items.Add(def.ID)
            Next
        Next
        Assert.Equal(15, items.Count)
        Assert.Empty(items.Where(Function(id) Not progIds.Contains(id)))
    End Sub
    ' Without its function in the config, the export asks whether to go on unconfigured; on Yes it asks for the layer.
    <Fact>
    Public Sub ExportDataToExcel_AsksToGoOnUnconfigured_ThenForTheLayer()
        Dim app As IApplication = StartApp(NewFolder())
        Dim seen = Click(New ApExportDataToExcel, app)
        Assert.Equal({"Export Dataset To Excel.: Export to Excel without configuration control?", "Export To Excel: Layer to export"},
                     seen.Select(Function(d) d.ToString()).ToArray())
    End Sub
End Class
