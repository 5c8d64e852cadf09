' Defines the twelve-item "Parameters" menu. The host reads ItemCount, then calls GetItemInfo for
' each position to get a command ID and a flag for whether that item begins a new separated group.
' Reg and Unreg run during COM registration. They register the class in the MxCommandBars category
' and add or remove a subkey named after its class id under the current user's PremierToolbars
' settings. The Select Case and ItemCount must be edited in step.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.CATIDs
Imports Microsoft.Win32
Imports ESRI.ArcGIS.SystemUI
<Guid("AB7206DD-8718-477E-B66B-1CC53EA6B9C0")> _
<ComClass("AB7206DD-8718-477E-B66B-1CC53EA6B9C0", "B02EBFC2-BD1A-466D-AB5D-D26EF8E437FD", "B030AC4D-7BE7-4CED-8012-034F92DE0A40")> _
<ClassInterface(ClassInterfaceType.None)> _
Public Class MenuHydrologicParam : Implements IMenuDef
  ''' <summary>
  ''' Equal to the class id literal in the Guid and ComClass attributes; keep them matching.
  ''' </summary>
  Public Const ClassId As String = "AB7206DD-8718-477E-B66B-1CC53EA6B9C0"
  Public Const InterfaceId As String = "B02EBFC2-BD1A-466D-AB5D-D26EF8E437FD"
  Public Const EventsId As String = "B030AC4D-7BE7-4CED-8012-034F92DE0A40"

#Region "COM Registration Function(s)"
  <ComRegisterFunction()> _
  Public Shared Sub Reg(ByVal regKey As String)
    MxCommandBars.Register(regKey)
    ' Everything after the last backslash, such as "{...}" from "HKEY_CLASSES_ROOT\CLSID\{...}";
    ' LastIndexOf of -1 gives index 0 and the full string.
    Dim key As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
    Dim strPremier As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
    ' Opened for writing; Nothing when absent, so no subkey is created.
    Dim premierKey As RegistryKey = Registry.CurrentUser.OpenSubKey(strPremier, True)

    If Not premierKey Is Nothing Then
      ' An existing subkey is simply opened, so re-registration succeeds.
      premierKey.CreateSubKey(key)
      premierKey.Close()
    End If
  End Sub
  <ComUnregisterFunction()> _
  Public Shared Sub Unreg(ByVal regKey As String)
    ' Reverses Reg, deleting the subkey whose name Reg derived the same way.
    MxCommandBars.Unregister(regKey)
    Dim key As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
    Dim strPremier As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
    Dim premierKey As RegistryKey = Registry.CurrentUser.OpenSubKey(strPremier, True)

    If Not premierKey Is Nothing Then
      ' False: no error if the subkey was never created.
      premierKey.DeleteSubKey(key, False)
      premierKey.Close()
    End If
  End Sub
#End Region

#Region "Parameters"

  Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements IMenuDef.GetItemInfo
    ' Positions outside 0 to 11 change nothing. Group = True at 0, 1, 2, 4, 5, 7 and 11 yields
    ' {0}, {1}, {2, 3}, {4}, {5, 6}, {7 to 10} and {11}.
    Select Case pos
      Case 0 : itemDef.ID = "ESRI.PRIREFEN.FendeTo.DataMgtHydroParams" : itemDef.Group = True
      Case 1 : itemDef.ID = "ESRI.PRIREFEN.FendeTo.SelectHMSProcess" : itemDef.Group = True
      Case 2 : itemDef.ID = "ESRI.PRIREFEN.FendeTo.RiverAutoName" : itemDef.Group = True
      Case 3 : itemDef.ID = "ESRI.PRIREFEN.FendeTo.BasinAutoName" : itemDef.Group = False
      Case 4 : itemDef.ID = "ESRI.PRIREFEN.FendeTo.GridCellProcessing2" : itemDef.Group = True
      Case 5 : itemDef.ID = "ESRI.PRIREFEN.FendeTo.SubbasinParamFromRaster" : itemDef.Group = True
      Case 6 : itemDef.ID = "ESRI.PRIREFEN.FendeTo.SubbasinParamFromFeatures" : itemDef.Group = False
      Case 7 : itemDef.ID = "ESRI.PRIREFEN.FendeTo.MuskingumCunge" : itemDef.Group = True
      Case 8 : itemDef.ID = "ESRI.PRIREFEN.FendeTo.TR55Segments" : itemDef.Group = False
      Case 9 : itemDef.ID = "ESRI.PRIREFEN.FendeTo.TR55SegmentsParam" : itemDef.Group = False
      Case 10 : itemDef.ID = "ESRI.PRIREFEN.FendeTo.TR55ExportTt" : itemDef.Group = False
      Case 11 : itemDef.ID = "ESRI.PRIREFEN.FendeTo.CNLagMethod" : itemDef.Group = True

    End Select
  End Sub

  Public ReadOnly Property Caption() As String Implements IMenuDef.Caption
    Get
      Return "Parameters"
    End Get
  End Property
  Public ReadOnly Property ItemCount() As Integer Implements IMenuDef.ItemCount
    Get
      ' Twelve, covering cases 0 to 11.
      Dim nItems As Integer = 12
      Return nItems 'Must return the correct number of items on the menu
    End Get
  End Property
  Public ReadOnly Property Name() As String Implements IMenuDef.Name
    Get
      Return "HydrologicParameters"
    End Get
  End Property

#End Region
End Class
