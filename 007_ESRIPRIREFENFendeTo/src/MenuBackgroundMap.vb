' Defines a "Background Map" menu with two commands, given by ProgID through GetItemInfo and
' ItemCount. COM registration adds the class to the ArcMap command bars category. It also adds,
' under the current user's ArcCatalog PremierToolbars settings key, a subkey named after the last
' segment of the registration key; unregistration removes both.
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.CATIDs
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
<ComClass(MenuBackgroundMap.ClassId, MenuBackgroundMap.InterfaceId, MenuBackgroundMap.EventsId)>
Public Class MenuBackgroundMap
    Implements IMenuDef

#Region "COM GUIDs"
    Public Const ClassId As String = "eaca5cc5-ee84-49fb-814c-868771f9ffd0"
    Public Const InterfaceId As String = "61b33c45-334d-49a0-8e79-19374f52daf4"
    Public Const EventsId As String = "9bbf3678-3723-4f0e-971e-75e1475c462e"
#End Region

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs during COM registration; regKey ends with the class's own key, whose last segment names
    ''' the subkey created below.
    ''' </summary>
    <ComRegisterFunction()> Public Shared Sub Reg(ByVal regKey As String)

        MxCommandBars.Register(regKey)
        'ArcCatalog
        'Modify the application string to add the Toolbar or color
        Dim apCat As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        Dim registryBase As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"

        ' The subkey is created only when the PremierToolbars key already exists for the current
        ' user; otherwise that step is skipped.
        Dim registryKey As RegistryKey = Registry.CurrentUser.OpenSubKey(registryBase, True)
        If Not registryKey Is Nothing Then
            registryKey.CreateSubKey(apCat)
            registryKey.Close()
        End If
    End Sub

    <ComUnregisterFunction()> Public Shared Sub Unreg(ByVal regKey As String)
        MxCommandBars.Unregister(regKey)
        'ArcCatalog
        'Modify the application string to add the Toolbar or color
        Dim apCat As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        Dim registryBase As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"

        Dim registryKey As RegistryKey = Registry.CurrentUser.OpenSubKey(registryBase, True)
        If Not registryKey Is Nothing Then
            ' Passing False means a missing subkey raises no error.
            registryKey.DeleteSubKey(apCat, False)
            registryKey.Close()
        End If
    End Sub
#End Region

    Public Sub New()

    End Sub

    ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Caption
        Get
            Return "Background Map"
        End Get
    End Property

    ''' <summary>
    ''' Positions 0 and 1 map to the Background Map and Export Shape Files commands, neither
    ''' starting a group; any other position leaves itemDef unchanged.
    ''' </summary>
    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements ESRI.ArcGIS.SystemUI.IMenuDef.GetItemInfo

        Select Case pos
            Case 0
                itemDef.ID = "ESRI.PRIREFEN.FendeTo.BackgroundMap" 'ArcHydro Tools  Background Map
                itemDef.Group = False
            Case 1
                itemDef.ID = "ESRI.PRIREFEN.FendeTo.ExportShapeFiles" 'ArcHydro Tools  Export Shape Files
                itemDef.Group = False
        End Select
    End Sub

    ReadOnly Property ItemCount() As Integer Implements ESRI.ArcGIS.SystemUI.IMenuDef.ItemCount
        Get
            ' This count must match the positions handled in GetItemInfo.
            Return 2
        End Get
    End Property

    ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Name
        Get
            Return "Background Map"
        End Get
    End Property
End Class
