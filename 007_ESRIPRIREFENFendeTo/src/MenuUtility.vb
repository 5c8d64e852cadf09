Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.SystemUI

''' <summary>
''' This menu is defined through IMenuDef rather than BaseMenu. ArcGIS reads ItemCount, then calls
''' GetItemInfo once for each position from 0 upward.
''' </summary>
<ComClass(MenuUtility.ClassId, MenuUtility.InterfaceId, MenuUtility.EventsId)>
Public Class MenuUtility
    Implements IMenuDef
    Public Const ClassId As String = "C00445E3-B39B-438A-AE11-275B598BFE48"
    Public Const InterfaceId As String = "ADD97E28-D879-49A7-8C94-B99B04B21681"
    Public Const EventsId As String = "C6CD0525-E195-4271-9770-D2846C3D7FAB"

#Region "Registration"
#Region "Control's COM Registration"
    '''-------------------------------------------------------------------------------
    '''' <summary>
    '''' Register the custom toolbar class with a premier toolbar location category ID.
    '''' //define this only if you plan to register the control to appear on premiere toolbars.
    '''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Register(regKey)

        ' Register with premier toolbar locations
        Dim sName As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        Dim sKeyName As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        ' The key is opened writable under the current user only. If the ArcCatalog settings key
        ' is absent, nothing is written and no error is raised.
        Dim rKey As RegistryKey = Registry.CurrentUser.OpenSubKey(sKeyName, True)

        If Not rKey Is Nothing Then
            rKey.CreateSubKey(sName)
            rKey.Close()
        End If

    End Sub

    '''-------------------------------------------------------------------------------
    '''' <summary>
    '''' Unregister the custom toolbar class from the premier toolbar location category ID.
    '''' //define this only if you plan to register the control to appear on premiere toolbars.
    '''' </summary>
    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Unregister(regKey)

        ' Unregister from premiere toolbar locations
        Dim sName As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        Dim sKeyName As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        Dim rKey As RegistryKey = Registry.CurrentUser.OpenSubKey(sKeyName, True)

        If Not rKey Is Nothing Then
            ' DeleteSubKey is told not to throw when the subkey is absent, so this does not rely on
            ' Reg having created it.
            rKey.DeleteSubKey(sName, False)
            rKey.Close()
        End If

    End Sub

#End Region
#End Region

    Public Sub New()


    End Sub

    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Caption
        Get
            Caption = "Utility"
        End Get
    End Property

    ''' <summary>
    ''' pos is zero-based, from 0 to ItemCount - 1, and a pos outside 0 to 6 leaves itemDef
    ''' untouched. Group = True starts a new group at that item. GenerateDSSFromASCIIGrid has Group
    ''' = False, so it shares a group with GenerateASCIIGrid.
    ''' </summary>
    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements ESRI.ArcGIS.SystemUI.IMenuDef.GetItemInfo
        Select Case pos
            Case 0
                itemDef.ID = "ESRI.PRIREFEN.FendeTo.AssignHydroID"
                itemDef.Group = True
            Case 1
                itemDef.ID = "ESRI.PRIREFEN.FendeTo.GenerateCNGrid"
                itemDef.Group = True
            Case 2
                itemDef.ID = "ESRI.PRIREFEN.FendeTo.FeaturesToRaster"
                itemDef.Group = True
            Case 3
                itemDef.ID = "ESRI.PRIREFEN.FendeTo.GenerateASCIIGrid"
                itemDef.Group = True
            Case 4
                itemDef.ID = "ESRI.PRIREFEN.FendeTo.GenerateDSSFromASCIIGrid"
                itemDef.Group = False
            Case 5
                itemDef.ID = "ESRI.PRIREFEN.FendeTo.GageThiessenPolygon"
                itemDef.Group = True
            Case 6
                itemDef.ID = "ESRI.PRIREFEN.FendeTo.AddLatLong"
                itemDef.Group = True
        End Select
    End Sub

    Public ReadOnly Property ItemCount() As Integer Implements ESRI.ArcGIS.SystemUI.IMenuDef.ItemCount
        Get
            ' Must equal the number of Case branches in GetItemInfo. Raising it without adding a
            ' Case leaves the extra positions undefined.
            ItemCount = 7
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Name
        Get
            Name = "Utility"
        End Get
    End Property
End Class
