' Two COM-visible classes define an ArcGIS toolbar and a menu, each answering item queries through
' ItemCount and GetItemInfo. The toolbar's first item is an ID ending in the menu class's name, so
' the menu sits on the toolbar ahead of five command IDs. On COM registration, both classes enrol
' in the ArcMap command bars category. The menu also adds and removes a per-user ArcCatalog
' PremierToolbars subkey.
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.SystemUI

<Guid("a8acbf63-df19-45de-96e5-89688e35ce01"), _
ClassInterface(ClassInterfaceType.None), _
ComClass("a8acbf63-df19-45de-96e5-89688e35ce01", "e45ed08b-1734-4e62-9884-f4d42b0ef9fb", "d7377483-aca2-432c-9f01-302bec65a65e")> _
Public Class ImpactTools
    Implements IToolBarDef

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' COM registration runs this with the class's registry key path. It enrols the toolbar in the
    ''' ArcMap command bars category so the host can list it.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        MxCommandBars.Register(regKey)
    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        MxCommandBars.Unregister(regKey)
    End Sub
#End Region

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' The host calls this once for each pos from 0 to ItemCount - 1. A pos outside 0–5 leaves
    ''' itemDef unchanged. Group = False puts no separator before any item, so the six items form
    ''' one unbroken row.
    ''' </summary>
    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements ESRI.ArcGIS.SystemUI.IToolBarDef.GetItemInfo
        Select Case pos
            Case 0
                ' This ID ends with the name of the menu class below, so that menu appears as the
                ' toolbar's first entry.
                itemDef.ID = "ESRI.PRIREFEN.ImpactAnalysis.MenuImpactAnalysis"
                itemDef.Group = False
            Case 1
                itemDef.ID = "ESRI.PRIREFEN.ImpactAnalysis.ImpactDelineation"
                itemDef.Group = False
            Case 2
                itemDef.ID = "ESRI.PRIREFEN.ImpactAnalysis.ImpactTrace"
                itemDef.Group = False
            Case 3
                itemDef.ID = "ESRI.PRIREFEN.ImpactAnalysis.GenerateReport"
                itemDef.Group = False
            Case 4
                itemDef.ID = "ESRI.PRIREFEN.ImpactAnalysis.ExportData"
                itemDef.Group = False
            Case 5
                itemDef.ID = "ESRI.PRIREFEN.ImpactAnalysis.Help"
                itemDef.Group = False
        End Select
    End Sub

    ReadOnly Property ItemCount() As Integer Implements ESRI.ArcGIS.SystemUI.IToolBarDef.ItemCount
        Get
            ' This must equal the number of Case branches in GetItemInfo. If it is larger, the
            ' host asks for positions that set nothing.
            Return 6
        End Get
    End Property

    ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.IToolBarDef.Name
        Get
            Return "Impact Analysis Tools"
        End Get
    End Property

    ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.IToolBarDef.Caption
        Get
            Return "Impact Analysis Tools"
        End Get
    End Property


End Class

<Guid("3c407b84-3d01-4f3c-9dbc-2da1da60343e"), ClassInterface(ClassInterfaceType.None)> _
<ComClass("3c407b84-3d01-4f3c-9dbc-2da1da60343e", "8e1fd6c8-dd45-4d0f-b9e3-029d6504e587", _
                                                "eebd2f83-aef9-40db-bf66-f02a368abc2e")> _
Public Class MenuImpactAnalysis
    Implements IMenuDef

    Public Sub New()
        MyBase.New()
    End Sub

#Region "COM Registration Function(s)"
    <ComRegisterFunction()> Public Shared Sub Reg(ByVal regKey As String)
        MxCommandBars.Register(regKey)

        ' This takes the text after the last backslash, the class's own key name. For example,
        ' "...\CLSID\{abc}" gives "{abc}".
        Dim command As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        Dim keyStr As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        ' The key is opened writable. If it is absent for this user, the PremierToolbars step is
        ' skipped silently.
        Dim catalogKey As RegistryKey = Registry.CurrentUser.OpenSubKey(keyStr, True)
        If (Not catalogKey Is Nothing) Then
            catalogKey.CreateSubKey(command)
            catalogKey.Close()
        End If
    End Sub

    <ComUnregisterFunction()> Public Shared Sub Unreg(ByVal regKey As String)
        MxCommandBars.Unregister(regKey)


        ' This derives the same subkey name as Reg, so Unreg removes exactly the entry Reg
        ' created.
        Dim command As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        Dim keyStr As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        Dim catalogKey As RegistryKey = Registry.CurrentUser.OpenSubKey(keyStr, True)
        If (Not catalogKey Is Nothing) Then
            ' False: no error when the named subkey does not exist.
            catalogKey.DeleteSubKey(command, False)
            catalogKey.Close()
        End If
    End Sub
#End Region

    ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Caption
        Get
            Return "Impact Analysis"
        End Get
    End Property

    ''' <summary>
    ''' Group = True at positions 0 and 1 starts a new group before each of them. Positions 2 and 3
    ''' stay in the group begun at 1.
    ''' </summary>
    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements ESRI.ArcGIS.SystemUI.IMenuDef.GetItemInfo
        Select Case pos
            Case 0
                itemDef.ID = "ESRI.PRIREFEN.ImpactAnalysis.DataManagement"
                itemDef.Group = True
            Case 1
                itemDef.ID = "ESRI.PRIREFEN.ImpactAnalysis.ComputePointParameter"
                itemDef.Group = True
            Case 2
                itemDef.ID = "ESRI.PRIREFEN.ImpactAnalysis.ComputeWshdParameter"
                itemDef.Group = False
            Case 3
                itemDef.ID = "ESRI.PRIREFEN.ImpactAnalysis.GenerateImpactTrace"
                itemDef.Group = False
        End Select
    End Sub

    ReadOnly Property ItemCount() As Integer Implements ESRI.ArcGIS.SystemUI.IMenuDef.ItemCount
        Get
            ' This count matches the four Case branches in GetItemInfo above. The two must change
            ' together.
            Return 4
        End Get
    End Property

    ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Name
        Get
            Return "ImpactAnalysis"
        End Get
    End Property

End Class
