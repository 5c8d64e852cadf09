' Defines the top-level "HMS" menu of thirteen entries. Two of these entries are other menus
' defined alongside it: MenuHMSLegend at position 4 and MenuMetModel at position 10. The host
' reads ItemCount, then fetches each entry's ID and group flag through GetItemInfo. Reg and Unreg
' run during COM registration. They place the class in the MxCommandBars category and add or
' remove a subkey named after its class id under the current user's PremierToolbars settings. The
' Select Case and ItemCount are kept in step by hand.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.CATIDs
Imports Microsoft.Win32
Imports ESRI.ArcGIS.SystemUI
<Guid("A48AEE81-94D7-4786-9BE2-085C4670B1B4")> _
<ComClass("A48AEE81-94D7-4786-9BE2-085C4670B1B4", "BB64026D-04F3-4381-99C7-784A594A0C7B", "F359A742-65D2-456A-94F4-1A01F0F24D90")> _
<ClassInterface(ClassInterfaceType.None)> _
Public Class MenuHMS : Implements IMenuDef
  ''' <summary>
  ''' Matches the class id written literally in the Guid and ComClass attributes; change them
  ''' together.
  ''' </summary>
  Public Const ClassId As String = "A48AEE81-94D7-4786-9BE2-085C4670B1B4"
  Public Const InterfaceId As String = "BB64026D-04F3-4381-99C7-784A594A0C7B"
  Public Const EventsId As String = "F359A742-65D2-456A-94F4-1A01F0F24D90"

#Region "COM Registration Function(s)"
  <ComRegisterFunction()> _
  Public Shared Sub Reg(ByVal regKey As String)
    MxCommandBars.Register(regKey)
    ' Last path segment of regKey, such as "{...}" from "HKEY_CLASSES_ROOT\CLSID\{...}";
    ' LastIndexOf of -1 keeps the full string.
    Dim key As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
    Dim strPremier As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
    ' Opened writable; Nothing if the key does not exist, and then no subkey is written.
    Dim premierKey As RegistryKey = Registry.CurrentUser.OpenSubKey(strPremier, True)

    If Not premierKey Is Nothing Then
      ' Opens the subkey if it is already there, so repeated registration does not fail.
      premierKey.CreateSubKey(key)
      premierKey.Close()
    End If
  End Sub
  <ComUnregisterFunction()> _
  Public Shared Sub Unreg(ByVal regKey As String)
    ' Reverses Reg using the same derived key name.
    MxCommandBars.Unregister(regKey)
    Dim key As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
    Dim strPremier As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
    Dim premierKey As RegistryKey = Registry.CurrentUser.OpenSubKey(strPremier, True)

    If Not premierKey Is Nothing Then
      ' False: no error if the subkey is absent.
      premierKey.DeleteSubKey(key, False)
      premierKey.Close()
    End If
  End Sub
#End Region


#Region "Menu for Tools->HMS"

  ''' <summary>
  ''' Positions 4 and 10 name menu classes instead of commands, so they show as cascading submenus.
  ''' Those classes must also be registered. Group = True starts a separator-delimited group.
  ''' </summary>
  Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements IMenuDef.GetItemInfo
    ' Positions outside 0 to 12 change nothing. Group = True at 0, 1, 2, 5, 6, 10 and 12 gives the
    ' groups {0}, {1}, {2 to 4}, {5}, {6 to 9}, {10, 11} and {12}.
    Select Case pos
      Case 0 : itemDef.ID = "ESRI.PRIREFEN.FendeTo.DataMgtHMS" : itemDef.Group = True
      Case 1 : itemDef.ID = "ESRI.PRIREFEN.FendeTo.MapToHMSUnits" : itemDef.Group = True
      Case 2 : itemDef.ID = "ESRI.PRIREFEN.FendeTo.HMSCheckData" : itemDef.Group = True
      Case 3 : itemDef.ID = "ESRI.PRIREFEN.FendeTo.HMSSchematicTopo" : itemDef.Group = False
      Case 4 : itemDef.ID = "ESRI.PRIREFEN.FendeTo.MenuHMSLegend" : itemDef.Group = False
      Case 5 : itemDef.ID = "ESRI.PRIREFEN.FendeTo.AddCoordinates" : itemDef.Group = True
      Case 6 : itemDef.ID = "ESRI.PRIREFEN.FendeTo.PrepareDataForModelExport" : itemDef.Group = True
      Case 7 : itemDef.ID = "ESRI.PRIREFEN.FendeTo.ExportShapeFiles" : itemDef.Group = False
      Case 8 : itemDef.ID = "ESRI.PRIREFEN.FendeTo.LumpedBasinModel" : itemDef.Group = False
      Case 9 : itemDef.ID = "ESRI.PRIREFEN.FendeTo.GridCellFile" : itemDef.Group = False
      Case 10 : itemDef.ID = "ESRI.PRIREFEN.FendeTo.MenuMetModel" : itemDef.Group = True
      Case 11 : itemDef.ID = "ESRI.PRIREFEN.FendeTo.CreateHMSProject" : itemDef.Group = False

      ' Highest case; adding an item after it means raising nItems to 14.
      Case 12 : itemDef.ID = "ESRI.PRIREFEN.FendeTo.ImportBasinFile" : itemDef.Group = True
    End Select
  End Sub

  Public ReadOnly Property Caption() As String Implements IMenuDef.Caption
    Get
      Return "HMS"
    End Get
  End Property
  Public ReadOnly Property ItemCount() As Integer Implements IMenuDef.ItemCount
    Get
      ' GetItemInfo is called for each position from 0 to 12.
      Dim nItems As Integer = 13
      Return nItems 'Must return the correct number of items on the menu
    End Get
  End Property
  Public ReadOnly Property Name() As String Implements IMenuDef.Name
    Get
      ' Same text as Caption; the two are separate properties and can differ.
      Return "HMS"
    End Get
  End Property

#End Region
End Class
