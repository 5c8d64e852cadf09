' Adds an ArcMap command that exports the focus map's basin data by calling
' HMSFunctions.ExportFromGDBNew with file paths built from the map's raster location and element
' name. OnCreate loads the configuration, sets the command's captions and resolves its help topic.
' OnClick checks that the document is saved and reloads the configuration. It then reads three
' transform file names from the configuration and runs the export behind a two-step progress
' dialog. It ends by showing the export message with the .basin path, and the Finally block closes
' the dialog on every exit path.
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Carto
Imports System.Windows.Forms
Imports System.IO
Imports ESRI.ArcGIS.Catalog
Imports System.Xml
Imports Microsoft.VisualBasic.FileIO
Imports System.Threading
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.esriSystem

<ComClass(DistributedBasinModel.ClassId, DistributedBasinModel.InterfaceId, DistributedBasinModel.EventsId)> _
Public Class DistributedBasinModel
	Inherits BaseCommand

#Region "COM GUIDs"
	Public Const ClassId As String = "9DC09373-0E15-418F-8A94-433383E6D857"
	Public Const InterfaceId As String = "F91DB424-2857-4077-BAA2-92633A17D125"
	Public Const EventsId As String = "8228A83C-01A8-4149-9711-BA4E14769C1C"
#End Region

	Private m_app As IApplication
	Private m_doc As IMxDocument
	Private m_map As IMap
	Private m_activeview As IActiveView
	Private m_mousecursor As IMouseCursor
	Private m_hmsFunctions As New HMSFunctions

	Private m_helpTopic As String
	Private m_utilsGen As New ApUtilsGen

	Public Sub New()
	End Sub

	Public Overrides Sub OnCreate(ByVal hook As Object)

		' OnClick casts this hook's Document to IMxDocument, so the hook must be the ArcMap
		' application.
		m_app = hook

		' Initialize properties
		m_bitmap = Nothing	 ' change it with your command bitmap
		m_category = HMSConfig.ToolsCategory
		m_caption = "Distributed Basin Model"
		m_message = "Distributed Basin Model"
		m_name = m_category & "_" & m_caption
		m_toolTip = m_caption

		'Point to GeoHMS.chm for help. 
		' This has to match the GeoHMS.xml file contents
		ApConfig.initConfig("BrinoDor.xml", False, "Ap", 0, "")
		' Read only after initConfig has run, because the help file name comes from the loaded
		' configuration.
		m_helpFile = ApConfig.helpFileName

		m_helpTopic = apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, "DistributedBasinModel", apProgMgr.GetResString(ApKeyConstants.C_Key_HelpTopic), "", "")
		' An empty configured topic falls back to the caption, so there is always a topic string.
		m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
	End Sub

	Public Overrides Sub OnClick()

		Dim hmsFuncs2 As New HMSFunctions
		Dim tmpXMLFileToUse As String = "GIS2HMSTmpFileBasin.xml"
		Dim pStepProgressor As IStepProgressor = Nothing
		Dim pProgressDialog As IProgressDialog2 = Nothing


		Try
			m_doc = CType(m_app.Document, IMxDocument)
			m_map = m_doc.FocusMap
			m_activeview = CType(m_map, IActiveView)

			Dim msg As String = ""

			' An unsaved document stops the command before any path is derived or the
			' configuration is reloaded.
			If apProgMgr.pUtils.IsDocumentSaved(m_app, "", "", True) = False Then
				msg = "Please add data with appropriate projection to the map, save and try again!"
				MsgBox(msg, MsgBoxStyle.Information, m_caption)
				Exit Sub
			End If

			Dim setDefaultWS As Boolean
			setDefaultWS = False

			' The configuration is reloaded on every click without setting a default workspace,
			' and a failed load ends the command.
			If ApConfig.initConfig("BrinoDor.xml", setDefaultWS, "Ap", 0, "") = False Then
				msg = "Could not load GeoHMS configuration. Please check the installation and try again!"
				MsgBox(msg, MsgBoxStyle.Information, m_caption)
				Exit Sub
			End If

			m_mousecursor = New MouseCursor
			m_mousecursor.SetCursor(2)
			' The map element name becomes the prefix of both output file names.
			Dim mapName As String = apProgMgr.pUtils.GetMapElementName(m_doc, m_map.Name, Nothing)


			Dim tmpRas As String = apProgMgr.GetRasterLocation(HMSConfig.HMSConfigNodeName, m_map.Name)
			tmpXMLFileToUse = "GIS2HMSTmpFileBasin.xml"

			' Adds a trailing backslash when it is missing, so the names below land inside the
			' folder: "D:\Work" with map "Basin1" gives "D:\Work\Basin1Basin.xml" and
			' "D:\Work\Basin1.basin".
			Dim tempPath As String = IIf(Right(tmpRas, 1) = "\", tmpRas, tmpRas & "\")
			Dim basinFCPath As String = tempPath & mapName & "Basin.xml"

			Dim HMSProjectPath As String = tempPath & mapName & ".basin"

			' All three names come from the DistributedBasinModel section and default to empty
			' strings when the entries are absent.
			Dim XMLTransFormFile As String = apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, "DistributedBasinModel", "XMLForXMLDUMP", "", "")
			Dim XSLTforXMLSMART As String = apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, "DistributedBasinModel", "XSLForXMLSMART", "", "")
			Dim XSLTForASCII As String = apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, "DistributedBasinModel", "XSLForASCII", "", "")

			Dim ExportResultsMsg As String

			'---------------To create a ProgressBar----------------------------

			Dim pProgDiaFact As New ESRI.ArcGIS.Framework.ProgressDialogFactory
			pProgressDialog = pProgDiaFact.Create(Nothing, 0)
			pProgressDialog.Title = m_caption
			pStepProgressor = pProgressDialog
			pStepProgressor.MinRange = 0
			' With range 0 to 2 and step 1, the first Step puts the bar at 1 during the export,
			' and the Step after the export fills it to 2.
			pStepProgressor.MaxRange = 2
			pStepProgressor.StepValue = 1
			pStepProgressor.Step()
			pStepProgressor.Message = "Exporting Basin file"
			pProgressDialog.Animation = esriProgressAnimationTypes.esriProgressSpiral

			'I added this sleep cause the progress dialog gets stuck behind the arcmap frame
			System.Threading.Thread.Sleep(100)
			'-----------------------------------------------------------------

			ExportResultsMsg = hmsFuncs2.ExportFromGDBNew(tmpXMLFileToUse, basinFCPath, HMSProjectPath, XMLTransFormFile, XSLTforXMLSMART, XSLTForASCII, tempPath, m_caption)

			pStepProgressor.Step()
			'---------
			pStepProgressor.Hide()
			' Both objects are cleared here so the Finally block does not hide them a second time
			' on the success path.
			pStepProgressor = Nothing
			pProgressDialog.HideDialog()
			pProgressDialog = Nothing
			'----------

			MsgBox(ExportResultsMsg & vbNewLine & "Basin file location=" & HMSProjectPath, MsgBoxStyle.OkOnly, m_caption)

			Exit Sub

		Catch ex As Exception
			' An exception whose message text equals "20000" is passed over without a message box,
			' and every other message is shown.
			If StrComp(ex.Message, CStr(20000), CompareMethod.Text) <> 0 Then
				MsgBox(ex.Message(), MsgBoxStyle.Information, m_caption)
			End If
		Finally
			' On the exception path these objects are still set, so the dialog is closed here
			' instead.
			If (pProgressDialog IsNot Nothing) Then
				pProgressDialog.HideDialog()
				pProgressDialog = Nothing
			End If
			If (pStepProgressor IsNot Nothing) Then
				pStepProgressor.Hide()
				pStepProgressor = Nothing
			End If
		End Try
	End Sub

End Class
