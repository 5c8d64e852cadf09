' Defines the GARNEMEX-GeoHMS toolbar for ArcMap. COM registration adds the toolbar to the ArcMap
' command bars category and adds a matching subkey under the current user's premier toolbars.
' ArcMap then reads Itemcount and calls GetItemInfo for each position to fill the bar by ProgID.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.SystemUI
Imports Microsoft.Win32


''' <summary>
''' These GUIDs identify the toolbar class, its COM interface and its events; Reg receives a
''' registry key built from the class GUID.
''' </summary>
<ComClass("D3C7FE6A-5C87-4DD2-B034-294EA69A1777", "BF03CE60-508A-47DE-91CC-947F681C2CB0", "1DF60762-573C-4F2B-A982-8D6B3FF90206")> _
Public Class ToolbarGeoHMS
    Implements IToolBarDef

#Region "Component Category Registration"

    ''' <summary>
    ''' Runs during COM registration. The folder name is the text after the last backslash of
    ''' regKey, for example the braced CLSID at the end of a CLSID key path.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)

        'Register the toolbar in the ArcMap command bars category.
        ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Register(regKey)
        Dim folderName As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        Dim pathKey As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"

        ' The key is opened for writing; if it does not exist, no premier-toolbar entry is made
        ' and registration still succeeds.
        Dim regOptions As RegistryKey = _
            Registry.CurrentUser.OpenSubKey(pathKey, True)

        If Not (regOptions Is Nothing) Then
            regOptions.CreateSubKey(folderName)
            regOptions.Close()
        End If
    End Sub

    ''' <summary>
    ''' Reverses Reg, using the same category and the same subkey name derived from regKey.
    ''' </summary>
    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        'Unregister the toolbar from the ArcMap command bars category.
        ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Unregister(regKey)
        Dim folderName As String = regKey.Substring _
        (regKey.LastIndexOf("\") + 1)
        Dim pathKey As String = _
            "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"

        Dim regOptions As RegistryKey = Registry.CurrentUser.OpenSubKey _
    (pathKey, True)

        If Not (regOptions Is Nothing) Then
            ' The subkey Reg created under the same name; False: no error if it is absent.
            regOptions.DeleteSubKey(folderName, False)
            regOptions.Close()
        End If
    End Sub

#End Region


    ''' <summary>
    ''' A position outside 0 to 15 matches no Case, so itemDef is left unchanged.
    ''' </summary>
    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As _
    ESRI.ArcGIS.SystemUI.IItemDef) Implements _
    ESRI.ArcGIS.SystemUI.IToolBarDef.GetItemInfo

        ' The position sets toolbar order. Positions 0–6 are menus and later positions are tools.
        ' Each ID is a ProgID of the same form as ESRI.PRIREFEN.FendeTo.TerrainPreprocessing. Group =
        ' False means no separator is placed before the item.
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

                'Toolbar tools
                'Terrain pre-processing
            Case 7
                ' Tools begin at position 7, right after the seven menus.
                itemDef.ID = "ESRI.PRIREFEN.FendeTo.AddProjectPoints"
                itemDef.Group = False
            Case 8
                itemDef.ID = "ESRI.PRIREFEN.FendeTo.IdentifyContributingArea"
                itemDef.Group = False
                'Basin processing
            Case 9
                itemDef.ID = "ESRI.PRIREFEN.FendeTo.SubbasinDivideTool"
                itemDef.Group = False
            Case 10
                itemDef.ID = "ESRI.PRIREFEN.FendeTo.RiverProfileTool"
                itemDef.Group = False
                'Basin characteristics 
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

    ''' <summary>
    ''' This count must match the Case branches in GetItemInfo (0 to 15 gives 16). A higher count
    ''' would ask for positions that no Case fills.
    ''' </summary>
    Public ReadOnly Property Itemcount() As Integer Implements ESRI.ArcGIS.SystemUI.IToolBarDef.Itemcount
        Get
            Return 16
        End Get
    End Property

    ''' <summary>
    ''' The caption and the name return the same string.
    ''' </summary>
    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.IToolBarDef.Caption
        Get
            Return "GARNEMEX-GeoHMS"
        End Get
    End Property

    Public ReadOnly Property name() As String Implements ESRI.ArcGIS.SystemUI.IToolBarDef.name
        Get
            Return "GARNEMEX-GeoHMS"
        End Get
    End Property
End Class
