' Adds an ArcMap command that opens the DrainageLineProcessing geoprocessing tool modally,
' prefilled with the StreamLink, DrainageLine and FlowDirGrid layer names. Before the tool opens,
' it requires a saved document, a Spatial Analyst license and the tool's presence in ArcToolbox.
' Only when the dialog reports success does it load the configuration and copy those three layers'
' configuration nodes into the focus map's section, overwriting existing ones. Registration hooks
' place the class in the ArcMap command category, and OnCreate enables it only inside ArcMap.
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoprocessingUI
Imports ESRI.ArcGIS.GeoDatabaseUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Geodatabase
Imports System.Runtime.InteropServices

<ComClass(DrainageLineProcessing.ClassId, DrainageLineProcessing.InterfaceId, DrainageLineProcessing.EventsId), _
 ProgId("ESRI.PRIREFEN.FendeTo.DrainageLineProcessing")> _
Public NotInheritable Class DrainageLineProcessing
	Inherits BaseCommand

#Region "COM Registration Function(s)"
	''' <summary>
	''' Run during COM registration and unregistration, these add the class's CLSID key to the
	''' MxCommands category or remove it.
	''' </summary>
	<ComRegisterFunction(), ComVisible(False)> _
	Public Shared Sub RegisterFunction(ByVal registerType As Type)
		ArcGISCategoryRegistration(registerType)
	End Sub

	<ComUnregisterFunction(), ComVisible(False)> _
	Public Shared Sub UnregisterFunction(ByVal registerType As Type)
		ArcGISCategoryUnregistration(registerType)
	End Sub

	Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
		' Doubled braces are escapes, so the GUID ends up wrapped in literal braces inside the
		' CLSID key.
		Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
		MxCommands.Register(regKey)
	End Sub

	Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
		Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
		MxCommands.Unregister(regKey)
	End Sub
#End Region

#Region "COM GUIDs"
	Public Const ClassId As String = "c3c9c9f1-37e3-46c6-9468-3c9ca591cf55"
	Public Const InterfaceId As String = "fb49df36-65dd-4775-9d1e-4f2d58f5fdfb"
	Public Const EventsId As String = "3b8597b5-2b96-4959-a26f-495e5640d127"
#End Region

	Private m_application As IApplication

	Public Sub New()
		m_category = "GARNEMEX-GeoHMS"
		m_caption = "Drainage Line Processing"
		m_message = m_caption
		m_toolTip = m_caption
		m_name = m_category & "_" & m_caption
	End Sub

	Public Overrides Sub OnCreate(ByVal hook As Object)
		' With a Nothing hook, m_application stays Nothing and the enabled state is left
		' untouched.
		If Not hook Is Nothing Then
			m_application = hook

			' Disable if it is not ArcMap
			If TypeOf hook Is IMxApplication Then
				m_enabled = True
			Else
				m_enabled = False
			End If
		End If
	End Sub

	Public Overrides Sub OnClick()

		Try

			Dim message As String

			If apProgMgr.pUtils.IsDocumentSaved(m_application, "", "", True) = False Then
				message = "Please add data with appropriate projection to the map, save and try again!"
				MsgBox(message, MsgBoxStyle.Information, m_caption)
				Exit Sub
			End If

			' A non-empty message after this check means the license is unavailable, and the
			' command stops with that text.
			RasterHelper.CheckSpatialAnalystLicense(message)
			If message <> "" Then
				MsgBox(message, MsgBoxStyle.Information, m_caption)
				Exit Sub
			End If

			Dim pUID As ESRI.ArcGIS.esriSystem.UID = New UIDClass
			pUID.Value = "esriGeoprocessingUI.ArcToolboxExtension"
			Dim toolboxExtension As IArcToolboxExtension = m_application.FindExtensionByCLSID(pUID)
			Dim arcToolbox As IArcToolbox = toolboxExtension.ArcToolbox

			Dim myGPTool As IGPTool = Nothing
			' Lookup exceptions are swallowed, so a failed lookup is handled by the same Nothing
			' check as an absent tool.
			Try
				myGPTool = arcToolbox.GetToolbyNameString("DrainageLineProcessing_archydro")
			Catch ex As Exception
			End Try

			If myGPTool Is Nothing Then
				MsgBox("DrainageLineProcessing tool not found. Please add Arc Hydro Tools to the toolbox and try again!")
				Return
			End If

			Dim toolHelper As IGPToolCommandHelper2 = New ESRI.ArcGIS.GeoprocessingUI.GPToolCommandHelper()
			toolHelper.SetTool(myGPTool)

			' These names are added to the array in this order and handed to the tool as its
			' starting parameter values.
			Dim listOfFeatureLayers As New List(Of String)
			listOfFeatureLayers.Add("StreamLink")
			listOfFeatureLayers.Add("DrainageLine")
			listOfFeatureLayers.Add("FlowDirGrid")

			Dim gpval As IArray = New ESRI.ArcGIS.esriSystem.Array
			For Each gpvalueString As String In listOfFeatureLayers
				gpval.Add(gpvalueString)
			Next gpvalueString

			' The validation result is discarded, and passing False means the values are not
			' updated.
			myGPTool.Validate(gpval, False, Nothing)

			Dim res As Boolean = True
			' The dialog is modal, and res is read only after it closes to decide whether the
			' configuration copy runs.
			toolHelper.InvokeModal(m_application.hWnd, gpval, res, Nothing)

			If res Then
				ApConfig.initConfig("BrinoDor.xml", False, "Ap", 0, "")
				Dim HMSConfigFileName As String = ApConfig.ConfigNodeName("BrinoDor.xml")
				' An empty configured node name falls back to "GeoHMSConfig".
				If HMSConfigFileName = "" Then HMSConfigFileName = "GeoHMSConfig"
				Dim mMap As IMap = pApProgMgr.pMap
				Dim geoHMSMapName As String = mMap.Name
				'CopyApLayerConfigNodes(listofFeatureLayers, docmapname, ap config node, GeoHMS config node, overwrite)
				HMSConfig.CopyApLayerConfigNodes(listOfFeatureLayers, geoHMSMapName, HMSConfig.C_HydroConfigNodeName, HMSConfigFileName, True)

			End If
		Catch ex As Exception
			' Any failure shows the full exception text, including its stack trace.
			MsgBox(ex.ToString())
		End Try
	End Sub
End Class
