' Defines a toolbar of sixteen commands and menus, each named by its ProgID. ArcGIS asks
' GetItemInfo for each position from 0 up to Itemcount - 1 and shows the items in that order.
' Registering for COM adds the class to the ArcMap command bar category. It also creates a key
' named after the CLSID under the current user's ArcCatalog PremierToolbars settings.
' Unregistering removes both.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.ADF.CATIDs
Imports Microsoft.Win32


<ComClass(ToolbarGeoHMS.ClassId, ToolbarGeoHMS.InterfaceId, ToolbarGeoHMS.EventsId)> _
Public Class ToolbarGeoHMS
    Implements ESRI.ArcGIS.SystemUI.IToolBarDef

#Region "COM GUIDs"
    Public Const ClassId As String = "D3C7FE6A-5C87-4DD2-B034-294EA69A1777"
    Public Const InterfaceId As String = "BF03CE60-508A-47DE-91CC-947F681C2CB0"
    Public Const EventsId As String = "1DF60762-573C-4F2B-A982-8D6B3FF90206"
#End Region

#Region "COM Registration Function(s)"

    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        MxCommandBars.Register(regKey)
        Dim subKey, name As String
        ' The registration key ends with the braced CLSID, so
        ' "HKEY_CLASSES_ROOT\CLSID\{D3C7FE6A-...}" yields "{D3C7FE6A-...}" as the subkey name.
        name = regKey.Substring(regKey.LastIndexOf("\") + 1)
        subKey = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        Dim regkey2 As RegistryKey = Registry.CurrentUser.OpenSubKey(subKey, True)
        ' OpenSubKey returns Nothing when the settings key does not exist for this user, and then
        ' nothing is written.
        If Not regkey2 Is Nothing Then
            regkey2.CreateSubKey(name)
            regkey2.Close()
        End If
    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        MxCommandBars.Unregister(regKey)
        Dim subKey, name As String
        ' Uses the same name derivation as Reg, so the subkey deleted is the one Reg created.
        name = regKey.Substring(regKey.LastIndexOf("\") + 1)
        subKey = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        Dim regkey2 As RegistryKey = Registry.CurrentUser.OpenSubKey(subKey, True)
        If Not regkey2 Is Nothing Then
            ' Passing False lets unregistering proceed when the key created at registration
            ' is absent.
            regkey2.DeleteSubKey(name, False)
            regkey2.Close()
        End If

    End Sub
#End Region

    ''' <summary>
    ''' An ID is set for each position from 0 to 15, and any other position leaves itemDef
    ''' untouched. With Group False, no group separator is placed before an item.
    ''' </summary>
    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements ESRI.ArcGIS.SystemUI.IToolBarDef.GetItemInfo
        Select Case pos
            Case 0
                itemDef.ID = "ESRI.PRIREFEN.FendeTo.MenuTerrainPreprocessing"
                itemDef.Group = False
            Case 1
                itemDef.ID = "ESRI.PRIREFEN.FendeTo.MenuHMSProjectSetup"
                itemDef.Group = False
            Case 2
                itemDef.ID = "ESRI.PRIREFEN.FendeTo.MenuBasinProcessing"
                itemDef.Group = False
            Case 3
                itemDef.ID = "ESRI.PRIREFEN.FendeTo.MenuBasinCharacteristics"
                itemDef.Group = False
            Case 4
                itemDef.ID = "ESRI.PRIREFEN.FendeTo.MenuHydrologicParam"
                itemDef.Group = False
            Case 5
                itemDef.ID = "ESRI.PRIREFEN.FendeTo.MenuHMS"
                itemDef.Group = False
            Case 6
                itemDef.ID = "ESRI.PRIREFEN.FendeTo.MenuUtility"
                itemDef.Group = False
            Case 7
                itemDef.ID = "ESRI.PRIREFEN.FendeTo.AddProjectPoints"
                itemDef.Group = False
            Case 8
                itemDef.ID = "ESRI.PRIREFEN.FendeTo.IdentifyContributingArea"
                itemDef.Group = False
            Case 9
                itemDef.ID = "ESRI.PRIREFEN.FendeTo.SubbasinDivideTool"
                itemDef.Group = False
            Case 10
                itemDef.ID = "ESRI.PRIREFEN.FendeTo.RiverProfileTool"
                itemDef.Group = False
            Case 11
                itemDef.ID = "ESRI.PRIREFEN.FendeTo.LongestFpInteractive"
                itemDef.Group = False
            Case 12
                itemDef.ID = "ESRI.PRIREFEN.FendeTo.RiverSplitTool"
                itemDef.Group = False
            Case 13
                itemDef.ID = "ESRI.PRIREFEN.FendeTo.HMSElementList"
                itemDef.Group = False

            Case 14
                itemDef.ID = "ESRI.PRIREFEN.FendeTo.AddHMSElements"
                itemDef.Group = False

            Case 15
                itemDef.ID = "ESRI.PRIREFEN.FendeTo.Help"
                itemDef.Group = False
        End Select
    End Sub


    Public ReadOnly Property Itemcount() As Integer Implements ESRI.ArcGIS.SystemUI.IToolBarDef.ItemCount
        Get
            ' Must equal the number of cases in GetItemInfo. Adding or removing an item there
            ' requires changing this count as well.
            Return 16
        End Get
    End Property

    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.IToolBarDef.Caption
        Get
            ' Caption and name return the same text.
            Return "GARNEMEX-GeoHMS"
        End Get
    End Property

    Public ReadOnly Property name() As String Implements ESRI.ArcGIS.SystemUI.IToolBarDef.Name
        Get
            Return "GARNEMEX-GeoHMS"
        End Get
    End Property
End Class
