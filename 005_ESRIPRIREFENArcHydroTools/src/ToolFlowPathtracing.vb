' Provides an ArcMap map tool that traces the downstream flow path from a point the user clicks.
' OnClick loads the Arc Hydro XML configuration if needed and checks the Spatial Analyst license.
' OnMouseMove echoes screen and map coordinates to the status message. OnMouseUp marks the clicked
' point, asks FindLayersR for a FlowDirGrid raster layer, and hands that layer to
' ToolFlowPathTracingWk, which draws the traced path and removes the temporary marker. With Option
' Strict Off, the implicit Object-to-interface assignments below, such as the hook and the
' geometry items, compile without explicit casts.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.PRIREFEN.WshpTools
Imports ApConfig = ESRI.PRIREFEN.ApHydro.ApConfig
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Geoprocessor
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports System.IO

''' <summary>
''' The Guid attribute carries the same value as ClassId, and registration reads registerType.GUID
''' from this attribute, so the two must be changed together.
''' </summary>
<Guid("1a800a30-fe79-4590-806d-5ea30f343966")> _
<ClassInterface(ClassInterfaceType.None)> _
Public NotInheritable Class ToolFlowPathtracing
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseTool

#Region "COM GUIDs"
	' These  GUIDs provide the COM identity for this class 
	' and its COM interfaces. If you change them, existing 
	' clients will no longer be able to access the class.
	Public Const ClassId As String = "1a800a30-fe79-4590-806d-5ea30f343966"
	Public Const InterfaceId As String = "d69317fb-3367-4c02-9878-af53394ceaba"
	Public Const EventsId As String = "c14c308f-deec-4834-8b93-e7ffe9546073"
#End Region

	Private m_application As ESRI.ArcGIS.Framework.IApplication
	' A creatable COM class must have a Register Function with
	' one parameter, and no return type. The function is used to 
	' add whatever Component Category information is needed to 
	' the Registry. See Appendix E in COM Programmer's Guide of 
	' ArcObjects for more information.
	<ComRegisterFunction()> _
	<ComVisible(False)> _
	Public Shared Sub RegisterFunction(ByVal registerType As Type)
		' Required for ArcGIS Component Category Registrar support
		ArcGISCategoryRegistration(registerType)
		'Add any COM registration code after the ArcGISCategoryRegistration() call
	End Sub

	<ComUnregisterFunction()> _
	<ComVisible(False)> _
	Public Shared Sub UnregisterFunction(ByVal registerType As Type)
		' Required for ArcGIS Component Category Registrar support
		ArcGISCategoryUnregistration(registerType)
		'Add any COM unregistration code after the ArcGISCategoryUnregistration() call
	End Sub

	Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
		' The doubled braces in the format string yield literal braces, giving a key such as
		' HKEY_CLASSES_ROOT\CLSID\{1a800a30-fe79-4590-806d-5ea30f343966}.
		MxCommands.Register(String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID))
	End Sub

	Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
		MxCommands.Unregister(String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID))
	End Sub

	Public Sub New()
		Try
			m_category = "Arc Hydro Tools" 'localizable text 
			m_caption = "Flow Path Tracing"  'localizable text 
			m_message = "Downstream flow path tracing from user specified point" 'localizable text
			m_toolTip = "Flow Path Tracing" 'localizable text
			m_name = Me.GetType.Name  'unique id, non-localizable (e.g. "MyCategory_ArcMapTool")
			' The bitmap and cursor are embedded resources named after the class, for example
			' ToolFlowPathtracing.bmp. If either resource is missing, the exception is only
			' traced, and the captions set above are kept.
			Dim sBMP As String = Me.GetType.Name & ".bmp"
			m_bitmap = New System.Drawing.Bitmap(Me.GetType, sBMP)
			m_cursor = New System.Windows.Forms.Cursor(Me.GetType, Me.GetType.Name & ".cur")
		Catch ex As System.Exception
			System.Diagnostics.Trace.WriteLine(ex.Message, "Invalid Bitmap")
		End Try

	End Sub

	Public Overrides Sub OnCreate(ByVal hook As Object)
		If hook Is Nothing Then
			Return
		End If

		' The hook is stored even when it is not ArcMap; only m_enabled distinguishes the two
		' cases.
		m_application = hook
		'Disable if it is not ArcMap
		If TypeOf hook Is ESRI.ArcGIS.ArcMapUI.IMxApplication Then
			m_enabled = True
		Else
			m_enabled = False
		End If

	End Sub

	Public Overrides Sub OnClick()
		Try
			' The configuration is initialised only on the first click of a session; later clicks
			' find it already loaded.
			If Not ApConfig.XMLLoaded("ArcHydroTools.xml") Then
				ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")
			End If

			' Logging happens only when bit value 2 is set in the debug level. For example, level
			' 3 logs and level 1 does not.
			If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
				ApConfig.Write2Log(Me.GetType.ToString & " first time chking XMLFILE is loaded=" & CStr(ApConfig.XMLLoaded("ArcHydroTools.xml")), False, -1L, True, "", Nothing)
			End If


			'make sure spatial analyst is loaded before launching
			Dim sMsg As String
			' The license check reports through sMsg. Any non-empty message stops here, before the
			' crosshair cursor is set.
			RasterHelper.CheckSpatialAnalystLicense(sMsg)
			If sMsg <> "" Then
				MsgBox(sMsg, MsgBoxStyle.Information, m_caption)
				Return
			End If

			m_cursor = System.Windows.Forms.Cursors.Cross

		Catch ex As Exception
			MsgBox(ex.Message, vbOKOnly, m_caption)
		End Try

	End Sub

	Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

	End Sub

	Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
		Try

			' Pixel coordinates are converted to map units through the active view's
			' transformation, producing a status message such as "120,45
			' MapPoint:512300.125,4200100.500". Errors go to the status message rather than a
			' dialog.
			Dim pPoint As IPoint = CType(apProgMgr.pMap, IActiveView).ScreenDisplay.DisplayTransformation.ToMapPoint(X, Y)
			apProgMgr.SetMsg(X & "," & Y & " MapPoint:" & Format(pPoint.X, "0.000") & "," & Format(pPoint.Y, "0.000"))


		Catch ex As Exception
			apProgMgr.SetMsg(Me.GetType.ToString & ", " & ex.Message)
		End Try

	End Sub

	Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

		Try


			Dim pPoint As IPoint = CType(apProgMgr.pMap, IActiveView).ScreenDisplay.DisplayTransformation.ToMapPoint(X, Y)
			apProgMgr.SetMsg(X & "," & Y & " MapPoint:" & Format(pPoint.X, "0.000") & "," & Format(pPoint.Y, "0.000"))

			' The graphic is named FlowPathPoint so that the Finally block of
			' ToolFlowPathTracingWk can remove it by that name.
			apProgMgr.pUtils.AddGraphicPoint(pPoint, apProgMgr.pMap, 6, Nothing, 0, "FlowPathPoint", True, 0, True)

			'try to find FlowDirGrid
			Dim cApLayers As New ApLayers

			Dim sMsg As String = Nothing
			' FindLayersR returns 1 when the user cancels and 0 when the layer is found. Any other
			' value, including 2 from an exception, shows sMsg.
			Dim nret As Integer = FindLayersR(cApLayers, sMsg)
			Select Case nret
				Case 1 'user cancelled 
					Exit Sub
				Case 0 'layer+path found
					Dim sWkMsg As String = Nothing
					Dim lWkRet As Long = ToolFlowPathTracingWk(cApLayers, pPoint, m_caption, sWkMsg)
					' The worker never assigns its result on success, so it returns the Long
					' default of 0. That also happens when no path is found, so the user gets no
					' message in that case. Only -1 from a caught exception, or another nonzero
					' code other than 20000, reaches the message boxes.
					If lWkRet <> 20000 AndAlso lWkRet <> 0 Then
						If sWkMsg = "" Then
							MsgBox("Error occurred while generating flow Path!", MsgBoxStyle.Information, m_caption)
						Else
							MsgBox(sWkMsg, MsgBoxStyle.Information, m_caption)
						End If
					End If

				Case Else
					ApConfigG.ShowMessage(sMsg, "", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.None, System.Windows.Forms.MessageBoxDefaultButton.Button1, CType(0, System.Windows.Forms.MessageBoxOptions), False, -1L)
			End Select
		Catch ex As Exception
			apProgMgr.SetMsg(Me.GetType.ToString & ", " & ex.Message)
		End Try

	End Sub
	''' <summary>
	''' Builds a layer collection holding one entry tagged FlowDirGrid and lets
	''' ApConfig.FindApLayers resolve it against the ArcHydroTools.xml node, with the tool caption
	''' as title and the help file under the executable path. Because cApLayers is ByRef, a Nothing
	''' argument is replaced by a new collection. An exception yields 2 with a message prefixed
	''' "FindLayers,-192".
	''' </summary>
	Private Function FindLayersR(ByRef cApLayers As ApLayers, ByRef sMsg As String) As Integer

		Dim lRet As Integer = 0
		Dim pApLayer As ApLayer

		Dim iUseCustForm As Integer = 0

		Try

			Dim pProgMgr As ApProgworkMgr = apProgMgr

			If cApLayers Is Nothing Then
				cApLayers = New ApLayers
			End If
			pApLayer = cApLayers.Create("FlowDirGrid", True)
			cApLayers.Add(pApLayer, pApLayer.TagName)

			Dim sArg1 As String = m_caption
			Dim sArg2 As String = GetConfigNodeName("ArcHydroTools.xml")
			Dim sArg3 As String = ApConfig.getExePath & ApConfigAHT.helpFileName
			Dim sArg4 As String = m_caption
			Dim iVerify As Integer = 0
			Dim nCols As Integer = 1
			Dim iGap As Integer = 5
			Dim iMinInputWidth As Integer = 100
			Dim iMinLabelWidth As Integer = 60
			Dim dChar2Width As Double = 0.8
			Dim iUseDescName As Integer = 1
			Dim ApfrmArg3 As ApForm = Nothing
			If iUseCustForm = 0 Then
				ApfrmArg3 = Nothing
			Else
				ApfrmArg3 = New ApUserForm
				If iUseCustForm = 1 Then
					iUseDescName = 1
				Else
					iUseDescName = 0
				End If
			End If

			lRet = ApConfig.FindApLayers(cApLayers, sArg2, sMsg, sArg1, sArg3, sArg4, iVerify, iUseCustForm, nCols, iGap, iMinInputWidth, iMinLabelWidth, dChar2Width, iUseDescName, ApfrmArg3, 1)

		Catch ex As Exception
			lRet = 2
			sMsg = "FindLayers,-192 " & ex.Message
		End Try

		FindLayersR = lRet
	End Function


	''' <summary>
	''' Returns -1 with errmessage set when an exception is caught, and 0 otherwise. Whatever the
	''' outcome, the Finally block clears the click marker and refreshes the view.
	''' </summary>
	Function ToolFlowPathTracingWk(ByVal apLayers As ApFramework.ApLayers, ByVal ppoint As IPoint, ByVal title As String, ByRef errmessage As String) As Long
		Try

			'initialization
			Dim pLayerFDG As IGeoDataset = CType(apLayers.Item("FlowDirGrid").pLayer, IRasterLayer).Raster

			Dim pElement As IElement
			Dim pPolyline As IPolyline
			Dim pGeometry As IGeometry
			Dim pGeoColl As IGeometryCollection
			Dim pRgbColor As IRgbColor
			Dim pLineSymbol As ISimpleLineSymbol
			Dim pScreenDisplay As IScreenDisplay
			Dim pdispTran As IDisplayTransformation
			pScreenDisplay = apProgMgr.pMxDoc.ActiveView.ScreenDisplay

			pdispTran = pScreenDisplay.DisplayTransformation
			Dim pGrfxLayer As IGraphicsContainer = apProgMgr.pMxDoc.ActiveView.GraphicsContainer

			' The analysis environment is configured from the flow direction raster before
			' RasterDistanceOpClass runs.
			apProgMgr.pUtils.SetAnalysisEnvironment(pLayerFDG, Nothing)

			Dim pDistOp As IDistanceOp = New RasterDistanceOpClass

			'////////////////////////////////////////////////===================Get all points need to calculate
			Dim pPointCollection As IPointCollection = New Multipoint
			pPointCollection.AddPoint(ppoint)
			' The clicked point is the only source in the multipoint. The flow direction raster is
			' passed as both the cost raster and the backlink raster, so the returned path follows
			' the flow directions from that point.
			pGeoColl = pDistOp.CostPathAsPolyline(pPointCollection, pLayerFDG, pLayerFDG)

			' An empty result leaves the function with the default 0 return, and the Finally block
			' still runs.
			If pGeoColl.GeometryCount = 0 Then
				Exit Function
			End If

			pRgbColor = New RgbColor
			pRgbColor.Blue = 0
			pRgbColor.Red = 255
			pRgbColor.Green = 0

			pLineSymbol = New SimpleLineSymbol
			pLineSymbol.Color = pRgbColor
			pLineSymbol.Style = esriSimpleLineStyle.esriSLSSolid
			pLineSymbol.Width = 2

			' Only the first polyline in the returned collection is drawn.
			pPolyline = pGeoColl.Geometry(0)
			pGeometry = pPolyline
			pElement = apProgMgr.pUtils.CreateLineElement(pGeometry, 0, pRgbColor, 2)
			pGrfxLayer.AddElement(pElement, 0)
			' The element is added to the graphics container so it stays on the map, and is also
			' drawn directly on cache 0 so it shows at once.
			With pScreenDisplay
				.ActiveCache = 0
				.StartDrawing(.hDC, 0)
				.SetSymbol(pLineSymbol)
				pElement.Draw(pScreenDisplay,Nothing)
				.FinishDrawing()
			End With

			Dim pRgbColpoint As IRgbColor = New RgbColor
			Dim pSMSPo As ISimpleMarkerSymbol
			pRgbColpoint.Blue = 0
			pRgbColpoint.Red = 0
			pRgbColpoint.Green = 0

			pSMSPo = New SimpleMarkerSymbol
			pSMSPo.Style = esriSimpleMarkerStyle.esriSMSCircle
			pSMSPo.Color = pRgbColpoint
			pSMSPo.Size = 3
			Dim pElement2 As IElement
			' A black size-3 marker is added at the start point, separate from the temporary
			' FlowPathPoint graphic removed below.
			pElement2 = apProgMgr.pUtils.CreateMarkerElement2(ppoint, pRgbColpoint, 3, 0)
			pGrfxLayer.AddElement(pElement2, 0)
			With pScreenDisplay
				.ActiveCache = 0
				.StartDrawing(.hDC, 0)
				.SetSymbol(pSMSPo)
				pElement2.Draw(pScreenDisplay,Nothing)
				.FinishDrawing()
			End With

		Catch ex As Exception
			errmessage = ex.Message
			ToolFlowPathTracingWk = -1
		Finally
			' This runs after success, an empty result or an error, so the FlowPathPoint marker
			' from OnMouseUp never stays behind.
			apProgMgr.pUtils.RemoveElementsByName(apProgMgr.pMap, "FlowPathPoint")
			apProgMgr.pMxDoc.ActiveView.Refresh()
		End Try

	End Function
End Class
