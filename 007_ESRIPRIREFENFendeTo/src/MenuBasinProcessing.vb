' Defines the "Basin Processing" menu. The host takes ItemCount, then asks GetItemInfo for each
' position's command ID and group flag, and reads Caption and Name. Reg and Unreg run during COM
' registration. They add or remove the class in the MxCommandBars category and a subkey named
' after the class id under the current user's PremierToolbars settings. The seven cases in
' GetItemInfo and the count in ItemCount must change together.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.CATIDs
Imports Microsoft.Win32
Imports ESRI.ArcGIS.SystemUI
<ClassInterface(ClassInterfaceType.None), Guid("333E3911-12C7-42BD-BD7C-A787A73AFF88"), ComClass("333E3911-12C7-42BD-BD7C-A787A73AFF88", "186FFE1F-C24D-46E5-B0D9-5E5D3F5740D2", "9568DFE6-7180-4028-B53D-06E9106EF1EE")> _
Public Class MenuBasinProcessing : Implements IMenuDef
  ''' <summary>
  ''' Equal to the literals in the Guid and ComClass attributes; keep all three identical.
  ''' </summary>
  Public Const ClassId As String = "333E3911-12C7-42BD-BD7C-A787A73AFF88"
  Public Const InterfaceId As String = "186FFE1F-C24D-46E5-B0D9-5E5D3F5740D2"
  Public Const EventsId As String = "9568DFE6-7180-4028-B53D-06E9106EF1EE"

#Region "COM Registration Function(s)"
  <ComRegisterFunction()> _
  Public Shared Sub Reg(ByVal regKey As String)
    MxCommandBars.Register(regKey)
    ' The text after the last backslash, for example "{...}" from "HKEY_CLASSES_ROOT\CLSID\{...}";
    ' with no backslash the whole string is used.
    Dim key As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
    Dim strPremier As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
    ' Nothing when the settings key is missing, in which case only the category registration
    ' happens; True allows writing.
    Dim premierKey As RegistryKey = Registry.CurrentUser.OpenSubKey(strPremier, True)

    If Not premierKey Is Nothing Then
      premierKey.CreateSubKey(key)
      premierKey.Close()
    End If
  End Sub
  <ComUnregisterFunction()> _
  Public Shared Sub Unreg(ByVal regKey As String)
    MxCommandBars.Unregister(regKey)
    Dim key As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
    Dim strPremier As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
    Dim premierKey As RegistryKey = Registry.CurrentUser.OpenSubKey(strPremier, True)

    If Not premierKey Is Nothing Then
      ' False: no error if the subkey was never created or was already deleted.
      premierKey.DeleteSubKey(key, False)
      premierKey.Close()
    End If
  End Sub
#End Region

#Region "Menu 6 (Watershed Processing)"

  Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements IMenuDef.GetItemInfo
    ' Positions outside 0 to 6 fall through every case and leave itemDef untouched. Group = True
    ' at 1 and 5 splits the menu into {0}, {1 to 4} and {5, 6}.
    Select Case pos
      Case 0 : itemDef.ID = "ESRI.PRIREFEN.FendeTo.DataMgtBasinProcessing" : itemDef.Group = False
      Case 1 : itemDef.ID = "ESRI.PRIREFEN.FendeTo.BasinMerge" : itemDef.Group = True
      Case 2 : itemDef.ID = "ESRI.PRIREFEN.FendeTo.SubbasinDivideByMaxArea" : itemDef.Group = False
      Case 3 : itemDef.ID = "ESRI.PRIREFEN.FendeTo.RiverMerge" : itemDef.Group = False
      Case 4 : itemDef.ID = "ESRI.PRIREFEN.FendeTo.BasinSplit" : itemDef.Group = False
      Case 5 : itemDef.ID = "ESRI.PRIREFEN.FendeTo.ImportBatchPoints" : itemDef.Group = True
      Case 6 : itemDef.ID = "ESRI.PRIREFEN.FendeTo.BatchPointsDelineate" : itemDef.Group = False
    End Select
  End Sub

  Public ReadOnly Property Caption() As String Implements IMenuDef.Caption
    Get
      Return "Basin Processing"
    End Get
  End Property
  Public ReadOnly Property ItemCount() As Integer Implements IMenuDef.ItemCount
    Get
      ' Seven, one for each case 0 to 6 above.
      Dim nItems As Integer = 7
      Return nItems 'Must return the correct number of items on the menu
    End Get
  End Property
  Public ReadOnly Property Name() As String Implements IMenuDef.Name
    Get
      Return "BasinProcessing"
    End Get
  End Property

#End Region

End Class
