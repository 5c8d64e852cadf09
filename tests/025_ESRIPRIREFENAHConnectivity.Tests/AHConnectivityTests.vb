Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.PRIREFEN.AHConnectivity

' The jobs of 025: the toolbar "LANVANEX - Connectivity Tools" with its menu "Connectivity", the commands and
' tools clicked as the host clicks them, the dockable window "HEP Editor" and the forms.
Public Class AHConnectivityTests

    Private Const P As String = "ESRI.PRIREFEN.AHConnectivity."

    Private Shared Function Items(def As Object) As List(Of String)
        Dim ids As New List(Of String)
        Dim count As Integer = If(TypeOf def Is IToolBarDef, CType(def, IToolBarDef).ItemCount, CType(def, IMenuDef).ItemCount)
        For i As Integer = 0 To count - 1
            Dim d As New Host.ItemDef
            If TypeOf def Is IToolBarDef Then CType(def, IToolBarDef).GetItemInfo(i, d) Else CType(def, IMenuDef).GetItemInfo(i, d)
            ids.Add(d.ID)
        Next
        Return ids
    End Function

    ' The toolbar holds the menu and the HEP tools; the menu holds the connectivity commands. Every item is a
    ' command of this part, but for HydraulicElementID, which the menu names and no class of the part is.
    <Fact>
    Public Sub ToolbarAndMenu_AreRegistered_AndTheirItemsAreTheCommands()
        Host.Session.Start()
        Dim bar As New LANVANEXTools
        Assert.Equal({"MenuSurfaceConnectivity", "HEPList", "CreateHEP", "CreateHEPBridge", "HEPLayersList", "DeleteHEP", "Help"}.Select(Function(s) P & s), Items(bar))
        Dim menu As New MenuSurfaceConnectivity
        Dim ids As List(Of String) = Items(menu)
        Assert.Equal({"DataManagement", "HydraulicElementID", "SnapJunctions", "ConnectHydroJunctions", "CatJunctionConnectivity", "EdgeJunctionConnectivity"}.Select(Function(s) P & s), ids)
        For Each id As String In Items(bar).Skip(1).Concat(ids.Where(Function(s) s <> P & "HydraulicElementID"))
            Assert.NotNull(Host.Session.Commands.FindItem(id).AsCommand)
        Next
    End Sub

    ' Each connectivity command asks for its layers on the layer form (closed here, as a cancel); the one that
    ' builds on Spatial Analyst stops at its licence check.
    <Theory>
    <InlineData("CatJunctionConnectivity", "Drainage Area Junction Connectivity: HydroJunction | DrainageArea | DAJnConn | DAJnConn")>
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
