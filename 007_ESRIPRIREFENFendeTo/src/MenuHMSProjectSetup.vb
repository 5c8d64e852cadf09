' Defines the four-item "Project Setup" menu. The host takes ItemCount, then gets each position's
' command ID and group flag from GetItemInfo, and uses Caption and Name. Reg and Unreg run during
' COM registration and unregistration. They handle the MxCommandBars category and a subkey named
' after the class id under the current user's PremierToolbars settings. ItemCount and the cases
' must be changed together.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.CATIDs
Imports Microsoft.Win32
Imports ESRI.ArcGIS.SystemUI

<Guid("1F4719B8-4B20-48B6-847E-BF3C89C2C3AE")> _
<ComClass("1F4719B8-4B20-48B6-847E-BF3C89C2C3AE", "DD86F9BF-5E20-46E3-8B53-80136E6BA963", "AE73CB95-224F-42D5-9AF6-274339113F0D")> _
<ClassInterface(ClassInterfaceType.None)> _
Public Class MenuHMSProjectSetup : Implements IMenuDef
  ''' <summary>
  ''' Same as the Guid and ComClass class id literals; edit all three together.
  ''' </summary>
  Public Const ClassId As String = "1F4719B8-4B20-48B6-847E-BF3C89C2C3AE"
  Public Const InterfaceId As String = "DD86F9BF-5E20-46E3-8B53-80136E6BA963"
  Public Const EventsId As String = "AE73CB95-224F-42D5-9AF6-274339113F0D"

#Region "COM Registration Function(s)"
  <ComRegisterFunction()> _
  Public Shared Sub Reg(ByVal regKey As String)
    MxCommandBars.Register(regKey)
    ' The segment after the last backslash, e.g. "{...}" from "HKEY_CLASSES_ROOT\CLSID\{...}", or
    ' the whole string when there is no backslash.
    Dim key As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
    Dim strPremier As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
    ' True requests write access; a missing key yields Nothing, and the If skips the write.
    Dim premierKey As RegistryKey = Registry.CurrentUser.OpenSubKey(strPremier, True)

    If Not premierKey Is Nothing Then
      ' Opens rather than fails if the subkey already exists.
      premierKey.CreateSubKey(key)
      premierKey.Close()
    End If
  End Sub
  <ComUnregisterFunction()> _
  Public Shared Sub Unreg(ByVal regKey As String)
    ' Uses the same key derivation as Reg so it deletes the matching subkey.
    MxCommandBars.Unregister(regKey)
    Dim key As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
    Dim strPremier As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
    Dim premierKey As RegistryKey = Registry.CurrentUser.OpenSubKey(strPremier, True)

    If Not premierKey Is Nothing Then
      ' False: no error when the subkey is absent.
      premierKey.DeleteSubKey(key, False)
      premierKey.Close()
    End If
  End Sub
#End Region


#Region "Menu 1 (Project Setup)"

  ''' <summary>
  ''' Group = True at positions 0, 1 and 3 starts a group at each of them. Position 2 stays in the
  ''' group begun at 1.
  ''' </summary>
  Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements IMenuDef.GetItemInfo
    ' A pos outside 0 to 3 leaves itemDef as it was.
    Select Case pos
      Case 0 : itemDef.ID = "ESRI.PRIREFEN.FendeTo.DataMgtProjectSetup" : itemDef.Group = True
      Case 1 : itemDef.ID = "ESRI.PRIREFEN.FendeTo.StartNewProject" : itemDef.Group = True
      Case 2 : itemDef.ID = "ESRI.PRIREFEN.FendeTo.GenerateProject" : itemDef.Group = False
      Case 3 : itemDef.ID = "ESRI.PRIREFEN.FendeTo.RemoveProject" : itemDef.Group = True
    End Select
  End Sub

  Public ReadOnly Property Caption() As String Implements IMenuDef.Caption
    Get
      Return "Project Setup"
    End Get
  End Property
  Public ReadOnly Property ItemCount() As Integer Implements IMenuDef.ItemCount
    Get
      ' GetItemInfo is called for positions 0 to 3.
      Dim nItems As Integer = 4
      Return nItems 'Must return the correct number of items on the menu
    End Get
  End Property
  Public ReadOnly Property Name() As String Implements IMenuDef.Name
    Get
      ' Differs from Caption, which has a space; Name is the identifier string and Caption the
      ' displayed text.
      Return "ProjectSetup"
    End Get
  End Property

#End Region
End Class
