' Defines the "Characteristics" menu: the host reads ItemCount, then calls GetItemInfo for each
' position to get the command ID and whether that item starts a new group, and shows Caption while
' Name identifies the menu. The shared Reg and Unreg run at COM registration and unregistration.
' They add or remove the class in the MxCommandBars category and a same-named subkey under the
' current user's PremierToolbars settings. ItemCount must match the cases in GetItemInfo.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.CATIDs
Imports Microsoft.Win32
Imports ESRI.ArcGIS.SystemUI
<ClassInterface(ClassInterfaceType.None), Guid("799AF38A-E577-4039-874B-360BAA6900FF"), ComClass("799AF38A-E577-4039-874B-360BAA6900FF", "A9776A5A-B062-42E5-BDED-FF254364BBEE", "6D6B7964-FF29-4E65-A990-8976050125F7")> _
Public Class MenuBasinCharacteristics : Implements IMenuDef
  ''' <summary>
  ''' Same value as the Guid and ComClass class id literals above, so a change must be made in all
  ''' three places.
  ''' </summary>
  Public Const ClassId As String = "799AF38A-E577-4039-874B-360BAA6900FF"
  Public Const InterfaceId As String = "A9776A5A-B062-42E5-BDED-FF254364BBEE"
  Public Const EventsId As String = "6D6B7964-FF29-4E65-A990-8976050125F7"

#Region "COM Registration Function(s)"
  <ComRegisterFunction()> _
  Public Shared Sub Reg(ByVal regKey As String)
    MxCommandBars.Register(regKey)
    ' Keeps the text after the last backslash, so "HKEY_CLASSES_ROOT\CLSID\{...}" gives "{...}".
    ' With no backslash LastIndexOf is -1, +1 makes 0, and the whole string is kept.
    Dim key As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
    Dim strPremier As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
    ' True opens the key writable so CreateSubKey can succeed. OpenSubKey returns Nothing when the
    ' key is absent, and the check below then skips the step silently.
    Dim premierKey As RegistryKey = Registry.CurrentUser.OpenSubKey(strPremier, True)

    If Not premierKey Is Nothing Then
      ' CreateSubKey opens an existing subkey instead of failing, so registering twice does no
      ' harm.
      premierKey.CreateSubKey(key)
      premierKey.Close()
    End If
  End Sub
  <ComUnregisterFunction()> _
  Public Shared Sub Unreg(ByVal regKey As String)
    ' Derives the same key name as Reg, so it removes exactly what Reg added.
    MxCommandBars.Unregister(regKey)
    Dim key As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
    Dim strPremier As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
    Dim premierKey As RegistryKey = Registry.CurrentUser.OpenSubKey(strPremier, True)

    If Not premierKey Is Nothing Then
      ' False: no error if this subkey does not exist.
      premierKey.DeleteSubKey(key, False)
      premierKey.Close()
    End If
  End Sub
#End Region


#Region "Menu 7 (Watershed Characteristics)"

  Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements IMenuDef.GetItemInfo
    ' A pos outside 0 to 7 matches no case and leaves itemDef unchanged. Group = True at 1 and 3
    ' gives the groups {0}, {1,2} and {3 to 7}.
    Select Case pos
      Case 0 : itemDef.ID = "ESRI.PRIREFEN.FendeTo.DataMgtBasinCharact" : itemDef.Group = False
      Case 1 : itemDef.ID = "ESRI.PRIREFEN.FendeTo.RiverLength" : itemDef.Group = True
      Case 2 : itemDef.ID = "ESRI.PRIREFEN.FendeTo.RiverSlope" : itemDef.Group = False
      Case 3 : itemDef.ID = "ESRI.PRIREFEN.FendeTo.BasinSlope" : itemDef.Group = True
      Case 4 : itemDef.ID = "ESRI.PRIREFEN.FendeTo.LongestFlowPath" : itemDef.Group = False
      Case 5 : itemDef.ID = "ESRI.PRIREFEN.FendeTo.BasinCentroid" : itemDef.Group = False
      Case 6 : itemDef.ID = "ESRI.PRIREFEN.FendeTo.CentroidElevationUpdate" : itemDef.Group = False
      Case 7 : itemDef.ID = "ESRI.PRIREFEN.FendeTo.CentroidalFlowPath" : itemDef.Group = False
    End Select
  End Sub

  Public ReadOnly Property Caption() As String Implements IMenuDef.Caption
    Get
      Return "Characteristics"
    End Get
  End Property
  Public ReadOnly Property ItemCount() As Integer Implements IMenuDef.ItemCount
    Get
      Return 8 'Must return the correct number of items on the menu
    End Get
  End Property
  Public ReadOnly Property Name() As String Implements IMenuDef.Name
    Get
      Return "BasinCharacteristics"
    End Get
  End Property

#End Region

End Class
