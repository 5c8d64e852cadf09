Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports System
Imports System.Windows.Forms
Imports System.Runtime.InteropServices.ComTypes
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.CATIDs
Imports Microsoft.Win32
Imports System.Runtime.InteropServices

''' <summary>
''' The three GUIDs are the COM class, interface and event IDs. Changing them orphans the existing
''' registrations and any saved customizations that refer to this menu.
''' </summary>
<ComClass("AA965CC7-E1C2-44A0-AEE1-D59D4B334168", "307A22ED-E45B-4205-99B3-075ACE33EBE0", "C1BA50F4-A83A-4294-BBF1-B8464C167DC3")> _
Public Class MenuSurfaceConnectivity
    Implements IMenuDef
    ''' <summary>
    ''' Runs at COM registration. It also lists the menu under the current user's ArcCatalog
    ''' PremierToolbars key, not only in the ArcMap command bar category.
    ''' </summary>
    <ComRegisterFunction()> Public Shared Sub Reg(ByVal regKey As String)
        'Register the class with ArcMap’s Toolbar control
        MxCommandBars.Register(regKey)

        ' Keeps the text after the last backslash, so "HKEY_CLASSES_ROOT\CLSID\{guid}" gives
        ' "{guid}". With no backslash, LastIndexOf returns -1 and the whole string is kept.
        Dim keyName As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        Dim subKey As String = _
            "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        Dim regkey1 As RegistryKey = _
            Registry.CurrentUser.OpenSubKey(subKey, True)
        ' OpenSubKey returns Nothing when the settings key is absent; registration then writes
        ' nothing there and does not fail.
        If (regkey1 IsNot Nothing) Then
            ' CreateSubKey opens an existing key instead of failing, so registering again does not
            ' throw.
            regkey1.CreateSubKey(keyName)
            regkey1.Close()
        End If

    End Sub

    <ComUnregisterFunction()> Public Shared Sub Unreg(ByVal regKey As String)
        'Unregister the class with ArcMap’s Toolbar control
        MxCommandBars.Unregister(regKey)

        Dim keyName As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        Dim subKey As String = _
            "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        Dim regkey1 As RegistryKey = _
            Registry.CurrentUser.OpenSubKey(subKey, True)
        If (regkey1 IsNot Nothing) Then
            regkey1.DeleteSubKey(keyName, False)
            regkey1.Close()
        End If

    End Sub

    ' The MenuSurfaceConnectivity class controls properties and attributes that
    ' pertain to how the items in the Toolbar appear in popup menus.
    ' Name is the name of the toolbar that will appear in the Appearance Menu
    ' ItemCount is just the number of buttons in the toolbar.
    ' Name and Caption will appear in the Toolbar drop-down list.
    ' ItemInfo(int pos) allows control over the appearance and drop-down ordering  
    ' of the items that you will put into the toolbar

    ' There are two methods to configure a 
    ' Custom Toolbar so that the menus will work on a variety multiscreen
    ' configurations. This Membership/Requirements type of logic can be   
    ' completely bypassed by implementing the IMenuDef interface directly  
    ' rather than deriving an IMenuDef implementation from a               
    ' ESRI.ArcGIS.ADF.BaseClasses.BaseMenu class.
    '
    ' This class is what informs the Application about how the Toolbar     
    ' appears in the small menu next to the toolbar that tells which       
    ' toolbars are visible and occurs when you right click the "Grey" part 
    ' of ArcMap's Menus or Toolbars.                                       

    ReadOnly Property Caption() As String Implements IMenuDef.Caption
        Get
            Caption = "Connectivity"
        End Get
    End Property
    ''' <summary>
    ''' Positions run from 0 to ItemCount - 1; any other pos leaves itemDef untouched. Group = True
    ''' starts a new group, so a separator appears before that item.
    ''' </summary>
    Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As IItemDef) Implements IMenuDef.GetItemInfo
        Select Case pos
            Case 0
                ' Each ID must match the ProgID of a registered command class, or the slot shows
                ' no working command.
                itemDef.ID = "ESRI.PRIREFEN.AHConnectivity.DataManagement"
                itemDef.Group = False
            Case 1
                itemDef.ID = "ESRI.PRIREFEN.AHConnectivity.HydraulicElementID"
                itemDef.Group = True
            Case 2
                itemDef.ID = "ESRI.PRIREFEN.AHConnectivity.SnapJunctions"
                itemDef.Group = False
            Case 3
                itemDef.ID = "ESRI.PRIREFEN.AHConnectivity.ConnectHydroJunctions"
                itemDef.Group = True
            Case 4
                itemDef.ID = "ESRI.PRIREFEN.AHConnectivity.CatJunctionConnectivity"
                itemDef.Group = False
            Case 5
                itemDef.ID = "ESRI.PRIREFEN.AHConnectivity.EdgeJunctionConnectivity"
                itemDef.Group = False
        End Select
    End Sub
    ReadOnly Property ItemCount() As Integer Implements IMenuDef.ItemCount
        Get
            ' Must equal the number of Case branches in GetItemInfo.
            ItemCount = 6
        End Get
    End Property
    ReadOnly Property Name() As String Implements IMenuDef.Name
        Get
            Name = "Connectivity"
        End Get
    End Property
End Class
