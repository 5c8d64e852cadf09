' Defines the two-item "Toggle Legend" menu. MenuHMS lists it at position 4, matching it by the
' name MenuHMSLegend, so it appears there as a submenu. The host reads ItemCount and calls
' GetItemInfo for positions 0 and 1 to get the command IDs. Reg and Unreg run during COM
' registration. They add or remove the class in the MxCommandBars category and a subkey named
' after its class id under the current user's PremierToolbars settings.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.CATIDs
Imports Microsoft.Win32
Imports ESRI.ArcGIS.SystemUI

<Guid("4B28946E-EC20-45F1-8AE7-B1D5C688B2E3")> _
<ComClass("4B28946E-EC20-45F1-8AE7-B1D5C688B2E3", "75E8EDEE-F6F7-4922-91C2-7C3ABA2FC108", "864D4474-4FC5-4492-BC39-9B71C7C94F6D")> _
<ClassInterface(ClassInterfaceType.None)> _
Public Class MenuHMSLegend : Implements IMenuDef
  ''' <summary>
  ''' Duplicates the class id in the Guid and ComClass attributes; the values must stay identical.
  ''' </summary>
  Public Const ClassId As String = "4B28946E-EC20-45F1-8AE7-B1D5C688B2E3"
  Public Const InterfaceId As String = "75E8EDEE-F6F7-4922-91C2-7C3ABA2FC108"
  Public Const EventsId As String = "864D4474-4FC5-4492-BC39-9B71C7C94F6D"

#Region "COM Registration Function(s)"
  <ComRegisterFunction()> _
  Public Shared Sub Reg(ByVal regKey As String)
    MxCommandBars.Register(regKey)
    ' Takes what follows the last backslash of regKey, e.g. "{...}"; if there is none, the whole
    ' string.
    Dim key As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
    Dim strPremier As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
    ' Writable open; Nothing when the key is missing, which skips the subkey silently.
    Dim premierKey As RegistryKey = Registry.CurrentUser.OpenSubKey(strPremier, True)

    If Not premierKey Is Nothing Then
      premierKey.CreateSubKey(key)
      premierKey.Close()
    End If
  End Sub
  <ComUnregisterFunction()> _
  Public Shared Sub Unreg(ByVal regKey As String)
    ' Mirrors Reg and removes the subkey it created.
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


#Region "Menu for Tools->HMS->Toggle Legend"

  Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements IMenuDef.GetItemInfo
    ' Both items have Group = False, so they form one group with no separator. Any pos other than
    ' 0 or 1 leaves itemDef unchanged.
    Select Case pos
      Case 0 : itemDef.ID = "ESRI.PRIREFEN.FendeTo.HMSLegend" : itemDef.Group = False
      Case 1 : itemDef.ID = "ESRI.PRIREFEN.FendeTo.HMSLegendRegular" : itemDef.Group = False
    End Select
  End Sub

  Public ReadOnly Property Caption() As String Implements IMenuDef.Caption
    Get
      Return "Toggle Legend"
    End Get
  End Property
  Public ReadOnly Property ItemCount() As Integer Implements IMenuDef.ItemCount
    Get
      Return 2 'Must return the correct number of items on the menu
    End Get
  End Property
  Public ReadOnly Property Name() As String Implements IMenuDef.Name
    Get
      ' Matches the last part of the ID MenuHMS uses at position 4; renaming one without the other
      ' breaks that match.
      Return "MenuHMSLegend"
    End Get
  End Property

#End Region
End Class
