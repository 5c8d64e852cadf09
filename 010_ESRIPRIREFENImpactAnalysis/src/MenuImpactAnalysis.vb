' Defines an "Impact Analysis" menu as a COM class. ImpactTools lists an item ID ending in
' MenuImpactAnalysis at its position 0. Registration puts the class in ArcMap's command bar
' category and also creates a key for it under the current user's ArcCatalog PremierToolbars
' settings; unregistration removes both. The host reads ItemCount and then calls GetItemInfo for
' positions 0 to 3.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS

<ComClass("3c407b84-3d01-4f3c-9dbc-2da1da60343e", "8e1fd6c8-dd45-4d0f-b9e3-029d6504e587", "eebd2f83-aef9-40db-bf66-f02a368abc2e")> _
Public Class MenuImpactAnalysis
    Implements IMenuDef

#Region "COM Registration Function(s)"
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        MxCommandBars.Register(regKey)

        'Workaround to register in a non epsg defined arccatalog subkey, goes to the catalog main key.

        Dim esriCommonKey As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        Dim arccatalogkey As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        ' The key is opened writable under HKEY_CURRENT_USER. It is Nothing when the ArcCatalog
        ' settings key does not exist, and then the catalog step is skipped without error.
        Dim arcCatalogAdvSubKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(arccatalogkey, True)

        If arcCatalogAdvSubKey IsNot Nothing Then
            ' CreateSubKey opens the key if it already exists, so registering twice does not fail.
            arcCatalogAdvSubKey.CreateSubKey(esriCommonKey)
            arcCatalogAdvSubKey.Close()
        End If

    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        MxCommandBars.Unregister(regKey)

        'unregister from ArcCatalog
        Dim esriCommonKey As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        Dim arccatalogkey As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        Dim arcCatalogAdvSubKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(arccatalogkey, True)
        If arcCatalogAdvSubKey IsNot Nothing Then
            ' Passing False means a missing subkey is ignored instead of raising an exception.
            arcCatalogAdvSubKey.DeleteSubKey(esriCommonKey, False)
            arcCatalogAdvSubKey.Close()
        End If
    End Sub
#End Region
    Public Sub New()
    End Sub
    Public ReadOnly Property Caption() As String Implements IMenuDef.Caption
        Get
            Return "Impact Analysis"
        End Get
    End Property
    ''' <summary>
    ''' Group = True starts a new group before positions 0 and 1. Positions 2 and 3 stay in the
    ''' group begun at position 1.
    ''' </summary>
    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements IMenuDef.GetItemInfo
        Select Case pos
            Case 0 : itemDef.ID = "ESRI.PRIREFEN.ImpactAnalysis.DataManagement" : itemDef.Group = True
            Case 1 : itemDef.ID = "ESRI.PRIREFEN.ImpactAnalysis.ComputePointParameter" : itemDef.Group = True
            Case 2 : itemDef.ID = "ESRI.PRIREFEN.ImpactAnalysis.ComputeWshdParameter" : itemDef.Group = False
            Case 3 : itemDef.ID = "ESRI.PRIREFEN.ImpactAnalysis.GenerateImpactTrace" : itemDef.Group = False
        End Select
    End Sub
    Public ReadOnly Property ItemCount() As Integer Implements IMenuDef.ItemCount
        Get
            ' This must match the four Case branches in GetItemInfo.
            Return 4
        End Get
    End Property
    Public ReadOnly Property Name() As String Implements IMenuDef.Name
        Get
            Return "ImpactAnalysis"
        End Get
    End Property
End Class
