' Defines the three-item "Met Model File" menu, which MenuHMS shows as a submenu at position 10
' under the name MenuMetModel. The host reads ItemCount and calls GetItemInfo for positions 0 to 2
' to get the command IDs. Reg and Unreg run during COM registration. They add or remove the class
' in the MxCommandBars category and a subkey named after its class id under the current user's
' PremierToolbars settings.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.CATIDs
Imports Microsoft.Win32
Imports ESRI.ArcGIS.SystemUI
''' <summary>
''' The ComClass ids come from the constants below, so each GUID is written only once in this class.
''' </summary>
<ComClass(MenuMetModel.ClassId, MenuMetModel.InterfaceId, MenuMetModel.EventsId)>
Public Class MenuMetModel : Implements IMenuDef
  Public Const ClassId As String = "1E1FE1E0-D7F7-4FFC-B5D9-2C93844330F6"
  Public Const InterfaceId As String = "AD3D0A57-BF1B-4D65-8112-E2617A5081CA"
  Public Const EventsId As String = "9BB162EE-1B49-411B-985A-33569354EECF"

#Region "COM Registration Function(s)"
  <ComRegisterFunction()> _
  Public Shared Sub Reg(ByVal regKey As String)
    MxCommandBars.Register(regKey)
    ' Text after the last backslash of regKey, e.g. "{...}"; the whole string if there is no
    ' backslash.
    Dim key As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
    Dim strPremier As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
    ' Writable open; Nothing if the key is missing, and then the subkey step is skipped.
    Dim premierKey As RegistryKey = Registry.CurrentUser.OpenSubKey(strPremier, True)

    If Not premierKey Is Nothing Then
      premierKey.CreateSubKey(key)
      premierKey.Close()
    End If
  End Sub
  <ComUnregisterFunction()> _
  Public Shared Sub Unreg(ByVal regKey As String)
    ' Undoes Reg using the identically derived key name.
    MxCommandBars.Unregister(regKey)
    Dim key As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
    Dim strPremier As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
    Dim premierKey As RegistryKey = Registry.CurrentUser.OpenSubKey(strPremier, True)

    If Not premierKey Is Nothing Then
      ' False: no error if the subkey does not exist.
      premierKey.DeleteSubKey(key, False)
      premierKey.Close()
    End If
  End Sub
#End Region

#Region "Met Model File"


  Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements IMenuDef.GetItemInfo
    ' All three items have Group = False, so there is no separator. A pos other than 0 to 2 leaves
    ' itemDef unchanged.
    Select Case pos
      Case 0 : itemDef.ID = "ESRI.PRIREFEN.FendeTo.SpecifiedHyetograph" : itemDef.Group = False
      Case 1 : itemDef.ID = "ESRI.PRIREFEN.FendeTo.GageWeights" : itemDef.Group = False
      Case 2 : itemDef.ID = "ESRI.PRIREFEN.FendeTo.InverseDistance" : itemDef.Group = False
    End Select
  End Sub

  Public ReadOnly Property Caption() As String Implements IMenuDef.Caption
    Get
      Return "Met Model File"
    End Get
  End Property
  Public ReadOnly Property ItemCount() As Integer Implements IMenuDef.ItemCount
    Get
      Return 3 'Must return the correct number of items on the menu
    End Get
  End Property
  Public ReadOnly Property Name() As String Implements IMenuDef.Name
    Get
      ' Contains a space and differs from Caption; it is the identifier the menu reports, not the
      ' shown text.
      Return "Meteorologic Model"
    End Get
  End Property

#End Region
End Class
