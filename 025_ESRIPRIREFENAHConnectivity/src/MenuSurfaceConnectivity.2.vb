' Defines a "Connectivity" menu of six commands, identified by ProgID strings, with separators
' before positions 1 and 3. Registration adds the menu to ArcMap's command bars and creates a
' subkey for it under ArcCatalog's PremierToolbars key for the current user. Unregistration
' reverses both steps.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.ADF.CATIDs

<Guid("AA965CC7-E1C2-44A0-AEE1-D59D4B334168"), _
ClassInterface(ClassInterfaceType.None), _
ComClass("AA965CC7-E1C2-44A0-AEE1-D59D4B334168", "307A22ED-E45B-4205-99B3-075ACE33EBE0", "C1BA50F4-A83A-4294-BBF1-B8464C167DC3")> _
Public Class MenuSurfaceConnectivity
    Implements IMenuDef

#Region "COM Registration Function(s)"
  <ComRegisterFunction()> Public Shared Sub Reg(ByVal regKey As String)
    MxCommandBars.Register(regKey)

    '' Add the menu into ArcCatalog default toolbars
    Dim CatalogToolbarsRegKey As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"

    ' The registration key ends with the class's CLSID segment, so the text after the last
    ' backslash is the braced GUID. If there is no backslash, LastIndexOf returns -1 and the whole
    ' string is used.
    Dim strMenuID As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
    ' The key is opened writable. If it is absent, OpenSubKey returns Nothing and the ArcCatalog
    ' step is skipped.
    Dim rkCatToolbars As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(CatalogToolbarsRegKey, True)

    If (rkCatToolbars IsNot Nothing) Then
      ' CreateSubKey opens an existing key instead of failing, so registering twice is harmless.
      rkCatToolbars.CreateSubKey(strMenuID)
      rkCatToolbars.Close()
    End If
  End Sub

  <ComUnregisterFunction()> Public Shared Sub Unreg(ByVal regKey As String)
    MxCommandBars.Unregister(regKey)

    ' Remove the menu from ArcCatalog default toolbars
    Dim CatalogToolbarsRegKey As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"

    ' Derives the same subkey name that Reg created.
    Dim strMenuID As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
    Dim rkCatToolbars As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(CatalogToolbarsRegKey, True)

    If (rkCatToolbars IsNot Nothing) Then
      ' False: no error if the entry is not present, for example when registration skipped it
      ' because the parent key was missing.
      rkCatToolbars.DeleteSubKey(strMenuID, False)
      rkCatToolbars.Close()
    End If
  End Sub
#End Region


  Public ReadOnly Property Caption() As String Implements IMenuDef.Caption
        Get
            Caption = "Connectivity"
        End Get
    End Property

    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As IItemDef) Implements IMenuDef.GetItemInfo
        Select Case pos
            Case 0
                itemDef.ID = "ESRI.PRIREFEN.AHConnectivity.DataManagement"
                itemDef.Group = False
            Case 1
                itemDef.ID = "ESRI.PRIREFEN.AHConnectivity.HydraulicElementID"
                ' Group True starts a new group, so ArcMap draws a separator above this item.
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

    Public ReadOnly Property ItemCount() As Integer Implements IMenuDef.ItemCount
        Get
            ' Matches cases 0 to 5 in GetItemInfo.
            ItemCount = 6
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements IMenuDef.Name
        Get
            Name = "Connectivity"
        End Get
    End Property

End Class
