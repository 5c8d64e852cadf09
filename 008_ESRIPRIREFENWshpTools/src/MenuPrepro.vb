Imports System.Runtime.InteropServices

''' <summary>
''' The menu is exposed through COM so ArcMap can create it by ProgID, and it uses the GUIDs below.
''' </summary>
<ComClass(MenuPrepro.ClassId, MenuPrepro.InterfaceId, MenuPrepro.EventsId)> _
<ProgId("ESRI.PRIREFEN.WshpTools.MenuPrepro")> _
Public NotInheritable Class MenuPrepro
	Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseMenu

#Region "COM GUIDs"
	''' <summary>
	''' These GUIDs identify the registered class. Changing them orphans existing registrations and
	''' saved customizations.
	''' </summary>
	Public Const ClassId As String = "d5ddb9ea-ede2-4aef-bb9d-686df1395b06"
	Public Const InterfaceId As String = "dd06ee10-88cb-456c-9f0c-82ae7d9d96bf"
	Public Const EventsId As String = "7abc6cb0-474a-43b6-a70d-702ce648f581"
#End Region

	#Region "COM Registration Function(s)"
	<ComRegisterFunction(), ComVisibleAttribute(False)> _
	Public Shared Sub RegisterFunction(ByVal registerType As Type)
		' Required for ArcGIS Component Category Registrar support
		ArcGISCategoryRegistration(registerType)
	End Sub

	<ComUnregisterFunction(), ComVisibleAttribute(False)> _
	Public Shared Sub UnregisterFunction(ByVal registerType As Type)
		' Required for ArcGIS Component Category Registrar support
		ArcGISCategoryUnregistration(registerType)
	End Sub

	#Region "ArcGIS Component Category Registrar generated code"
	''' <summary>
	''' Required method for ArcGIS Component Category registration -
	''' Do not modify the contents of this method with the code editor.
	''' </summary>
	Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
		' The doubled braces write literal braces, giving a key like
		' HKEY_CLASSES_ROOT\CLSID\{guid}.
		Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
		ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Register(regKey)

	End Sub
	''' <summary>
	''' Required method for ArcGIS Component Category unregistration -
	''' Do not modify the contents of this method with the code editor.
	''' </summary>
	Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
		Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
		ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Unregister(regKey)

	End Sub

	#End Region
	#End Region

	Public Sub New()
		MyBase.New()

		' Items are added by ProgID, so each command must be registered for the menu to create it.
		' The order of these calls is the order shown on the menu.
		AddItem("ESRI.PRIREFEN.WshpTools.CmdRegionsPrepro")
		AddItem("ESRI.PRIREFEN.WshpTools.CmdLines3DPrepro")
		AddItem("ESRI.PRIREFEN.WshpTools.CmdPoints3DPrepro")

	End Sub

    Public Overrides ReadOnly Property Caption() As String
        Get
            Return "Prepro Tools"
        End Get
    End Property

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "PreproTools"
        End Get
    End Property
End Class
