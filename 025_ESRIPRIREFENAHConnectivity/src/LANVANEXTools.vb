Option Strict Off
Option Explicit On
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.SystemUI
Imports System
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.CATIDs
Imports System.Windows.Forms
''' <summary>
''' The COM class, interface and event GUIDs identify this toolbar in the registry and in saved
''' customizations, so they must stay fixed.
''' </summary>
<ComClass("39ABE269-B82B-439F-A8F6-E8FEF455C6F9", "3B7F8E04-66C0-4013-837C-C4DBB2F393E8", "0D443861-44C6-4036-9B9A-A8598EDA5AA3")> _
Public Class LANVANEXTools
    Implements IToolBarDef
    ''' <summary>
    ''' Registers only in the ArcMap command bar category. Unlike the menu class, it writes no
    ''' ArcCatalog PremierToolbars key.
    ''' </summary>
    <ComRegisterFunction()> Public Shared Sub Reg(ByVal regKey As String)
        'Register the class with ArcMap’s Toolbar control
        MxCommandBars.Register(regKey)
    End Sub

    <ComUnregisterFunction()> Public Shared Sub Unreg(ByVal regKey As String)
        'Unregister the class with ArcMap’s Toolbar control
        MxCommandBars.Unregister(regKey)
    End Sub

    ' The LANVANEXTools class controls properties and attributes that
    ' pertain to how the items in the Toolbar appear in popup menus.
    ' Name is the name of the toolbar that will appear in the Appearance Menu
    ' ItemCount is just the number of buttons in the toolbar.
    ' Name and Caption will appear in the Toolbar drop-down list.
    ' ItemInfo(int pos) allows control over the appearance and drop-down ordering  
    ' of the items that you will put into the toolbar

    ' There are two methods to configure a 
    ' Custom Toolbar so that the menus will work on a variety multiscreen
    ' configurations. This Membership/Requirements type of logic can be   
    ' completely bypassed by implementing the IToolbarDef interface directly  
    ' rather than deriving an IToolbarDef implementation from a               
    ' ESRI.ArcGIS.ADF.BaseClasses.BaseToolbar class.
    '
    ' This class is what informs the Application about how the Toolbar     
    ' appears in the small menu next to the toolbar that tells which       
    ' toolbars are visible and occurs when you right click the "Grey" part 
    ' of ArcMap's Menus or Toolbars.                                       
    Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As IItemDef) Implements IToolBarDef.GetItemInfo
        ' Positions 0 to 6 map to the seven entries. Every Group is False, so no separators are
        ' drawn between them.
        Select Case pos
            Case 0
                ' The first slot embeds the Connectivity menu as a drop-down, found through the
                ' ProgID of MenuSurfaceConnectivity.
                itemDef.ID = "ESRI.PRIREFEN.AHConnectivity.MenuSurfaceConnectivity"
                itemDef.Group = False
            Case 1
                itemDef.ID = "ESRI.PRIREFEN.AHConnectivity.HEPList"
                itemDef.Group = False
            Case 2
                itemDef.ID = "ESRI.PRIREFEN.AHConnectivity.CreateHEP"
                itemDef.Group = False
            Case 3
                itemDef.ID = "ESRI.PRIREFEN.AHConnectivity.CreateHEPBridge"
                itemDef.Group = False
            Case 4
                itemDef.ID = "ESRI.PRIREFEN.AHConnectivity.HEPLayersList"
                itemDef.Group = False
            Case 5
                itemDef.ID = "ESRI.PRIREFEN.AHConnectivity.DeleteHEP"
                itemDef.Group = False
            Case 6
                itemDef.ID = "ESRI.PRIREFEN.AHConnectivity.Help"
                itemDef.Group = False
        End Select
    End Sub
    ReadOnly Property ItemCount() As Integer Implements IToolBarDef.ItemCount
        Get
            ' Must equal the number of Case branches in GetItemInfo.
            ItemCount = 7
        End Get
    End Property
    ReadOnly Property Name() As String Implements IToolBarDef.Name
        Get
            ' Name identifies the toolbar and Caption is the text shown to users; both hold the
            ' same string here.
            Name = "LANVANEX - Connectivity Tools"
        End Get
    End Property

    ReadOnly Property Caption() As String Implements IToolBarDef.Caption
        Get
            Caption = "LANVANEX - Connectivity Tools"
        End Get
    End Property
End Class
