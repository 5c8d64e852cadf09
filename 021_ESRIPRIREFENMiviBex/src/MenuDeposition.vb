' Provides an ArcGIS menu that lists four commands by ID, with the second and fourth each starting
' a new group. On COM registration the class registers itself as an ArcMap command bar and adds a
' subkey under the current user's ArcCatalog premier toolbar settings; unregistration removes
' both. ItemCount must match the positions that GetItemInfo handles.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.ADF.CATIDs
Imports Microsoft.Win32
<ComClass("896FE07A-D232-4927-9124-C6DA8BE2CECF", "86DDAB10-6674-433D-BEFF-D5CDA9609FAE", "50813B33-CE95-4EFC-BB49-0F9E077E95CF")>
Public Class MenuDeposition
	Implements IMenuDef

#Region "COM Registration Function(s)"
	<ComRegisterFunction()>
	Public Shared Sub Reg(ByVal regKey As String)
		MxCommandBars.Register(regKey)
		' Takes the text after the last backslash, so "HKEY_CLASSES_ROOT\CLSID\{guid}" yields
		' "{guid}".
		Dim strPath As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
		Dim strSubKey As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
		Dim regKeyDynamic As RegistryKey = Registry.CurrentUser.OpenSubKey(strSubKey, True)
		' If the settings key is absent, only the command bar registration happens.
		If (Not regKeyDynamic Is Nothing) Then
			regKeyDynamic.CreateSubKey(strPath).Close()
			regKeyDynamic.Close()
		End If
	End Sub

	<ComUnregisterFunction()>
	Public Shared Sub Unreg(ByVal regKey As String)
		MxCommandBars.Unregister(regKey)
		Dim strPath As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
		Dim strSubKey As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
		Dim regKeyDynamic As RegistryKey = Registry.CurrentUser.OpenSubKey(strSubKey, True)
		If (Not regKeyDynamic Is Nothing) Then
			' Passing False means a missing subkey is ignored instead of raising an error.
			regKeyDynamic.DeleteSubKey(strPath, False)
			regKeyDynamic.Close()
		End If
	End Sub

#End Region

	Public Sub New()
	End Sub

	ReadOnly Property Caption As String Implements IMenuDef.Caption
		Get
			Caption = "Data Preparation"
		End Get
	End Property

	Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As IItemDef) Implements IMenuDef.GetItemInfo


		' Positions outside 0 to 3 leave itemDef unchanged.
		Select Case pos

			Case 0 : itemDef.ID = "ESRI.PRIREFEN.MiviBex.DataManagement"
				itemDef.Group = False

			Case 1 : itemDef.ID = "ESRI.PRIREFEN.MiviBex.PreprocessDeposition"
				' Group set to True places a separator before this item.
				itemDef.Group = True

			Case 2 : itemDef.ID = "ESRI.PRIREFEN.MiviBex.StudyAreaIntersect"
				itemDef.Group = False

			Case 3 : itemDef.ID = "ESRI.PRIREFEN.MiviBex.GroupUngroup"
				itemDef.Group = True

		End Select

	End Sub

	ReadOnly Property ItemCount As Integer Implements IMenuDef.ItemCount
		Get
			ItemCount = 4
		End Get
	End Property

	ReadOnly Property Name As String Implements IMenuDef.Name
		Get
			Name = "Data Preparation"
		End Get
	End Property

End Class
