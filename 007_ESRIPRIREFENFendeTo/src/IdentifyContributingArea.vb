' An ArcMap tool that reports how much area drains into a clicked cell of a flow accumulation
' raster. OnClick runs first: it picks up the focus map and its graphics container, and asks the
' framework for the "FlowAccGrid" layer, which it keeps in m_apLayers. Each left mouse press then
' saves the map point, moves a single red marker there, and reads that cell's value. The value is
' shown as a cell count, plus square kilometres and square miles when the raster has a projected
' coordinate system. Errors come back through ByRef message strings, and the text "20000" is never
' shown to the user; Deactivate closes the result form and removes the marker.
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports System.Drawing
Imports System.Windows.Forms
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Display
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.ADF.BaseClasses

''' <summary>
''' COM-visible so that ArcMap can create the tool; the three GUIDs below give it a stable identity
''' across registrations.
''' </summary>
<ComClass(IdentifyContributingArea.ClassId, IdentifyContributingArea.InterfaceId, IdentifyContributingArea.EventsId)> _
Public NotInheritable Class IdentifyContributingArea
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseTool

#Region "COM GUIDs"
    Public Const ClassId As String = "B044C6D3-0CE0-434F-A025-D1B4ECFEA7F4"
    Public Const InterfaceId As String = "C936AD3F-9E16-4529-B043-61972D7DED24"
    Public Const EventsId As String = "1C459EB8-1682-48BC-8C60-A9E88EB3D371"
#End Region

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs at COM registration to list the class in the ArcMap commands category; Unreg removes
    ''' it.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        ' Required for ArcGIS Component Category Registrar support
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(regKey)

    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        ' Required for ArcGIS Component Category Registrar support
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(regKey)

    End Sub

#End Region


#Region "Global variables"
    ''' <summary>
    ''' These four are filled in OnClick and read by the mouse and Deactivate handlers, so they stay
    ''' Nothing until the tool has been clicked.
    ''' </summary>
    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView

    Private m_mousecursor As IMouseCursor

    ''' <summary>
    ''' Helper instance used to find, name and delete the marker graphic by its element name.
    ''' </summary>
    Private m_hmsFunctions As New HMSFunctions

    ''' <summary>
    ''' Graphics container of the active view; the "FlowAccPoint" marker lives here.
    ''' </summary>
    Private m_graphCon As IGraphicsContainer
    Private m_dispTrans As IDisplayTransformation
    ''' <summary>
    ''' Map-space location of the last left press; IdentifyContributingAreaWk reads it to pick the
    ''' raster cell.
    ''' </summary>
    Private m_point As IPoint
    ''' <summary>
    ''' Set only when layer selection in IdentifyContributingAreaWp returns a layer collection.
    ''' </summary>
    Private m_apLayers As ApLayers
    ''' <summary>
    ''' Topic name used both as a dInput entry and as the anchor of the help URL.
    ''' </summary>
    Private m_helpTopic As String
#End Region

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Fills in the BaseTool metadata (caption, bitmap, cursor, help). Exceptions are swallowed, so
    ''' a configuration failure still leaves the tool loadable.
    ''' </summary>
    Overrides Sub OnCreate(ByVal hook As Object)
        Try
            m_app = hook
            m_Category = HMSConfig.ToolsCategory
            m_caption = "Identify Contributing Area"
            m_message = "Identify the contributing area at a selected cell in square kilometer"
            m_name = m_Category + "_" + m_caption
            m_toolTip = m_caption

            ApConfig.initConfig("BrinoDor.xml", False, "Ap", 0, "")
            m_helpFile = ApConfig.helpFileName
            m_bitmap = New Bitmap(Me.GetType().Assembly.GetManifestResourceStream("ESRI.PRIREFEN.FendeTo.pin.bmp"))

            m_cursor = Cursors.Cross
            '20141030: get help topic dynamically
            m_helpTopic = ApConfigWork.apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, "IdentifyContributingArea", _
                ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.ApHelpTopicKey), "", "")
            m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)

            m_helpTopic = "Start New Project"

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Fetches the focus map again on every click, so the tool works on whichever map is current.
    ''' </summary>
    Overrides Sub OnClick()
        Dim errorMsg As String
        Try
            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            m_activeview = m_map
            m_graphCon = m_activeview.GraphicsContainer
            errorMsg = ""
            ' The document must be saved first; otherwise the user is told and no layer selection
            ' happens.
            If Not ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_app, "", "", True) Then
                errorMsg = "Please add data with appropriate projection to the map, save and try again!"
                MsgBox(errorMsg, MsgBoxStyle.Information, m_caption)
                Exit Sub

            End If

            If Not ApConfig.initConfig("BrinoDor.xml", False, "Ap", 0, "") Then
                errorMsg = "Could not load GeoHMS configuration. Please check the installation and try again!"
                MsgBox(errorMsg, MsgBoxStyle.Information, m_caption)
                Exit Sub
            End If

            ' Any non-empty errorMsg stops here; the value "20000" ends the click without a
            ' message box.
            Call IdentifyContributingAreaWp(errorMsg)
            If errorMsg <> "" Then
                If errorMsg <> CStr(20000) Then
                    MsgBox(errorMsg, MsgBoxStyle.Information, m_caption)
                End If
                Exit Sub
            End If
            Exit Sub
        Catch ex As Exception
            ' Clearing CurrentTool deactivates this tool after an unexpected error, which also
            ' triggers Deactivate's cleanup.
            If Not m_app Is Nothing Then m_app.CurrentTool = Nothing
            If StrComp(ex.Message, CStr(20000), CompareMethod.Text) <> 0 Then MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)

        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Only Button 1 (the left button) does anything; other buttons fall through to Exit Sub.
    ''' </summary>
    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Try
            Dim errorMsg As String
            Dim pElement As IElement
            Dim marker As IColor
            Dim pMxApp As IMxApplication
            Dim pScrnDisp As IScreenDisplay
            Dim pHMSUtils As ApUtilsGen
            If Button = 1 Then
                pHMSUtils = ApConfigWork.apProgMgr.pUtils
                pMxApp = m_app
                pScrnDisp = pMxApp.Display.FocusScreen
                m_dispTrans = pScrnDisp.DisplayTransformation
                ' Converts screen pixels to map coordinates using the focus screen's current
                ' transformation, so the result follows pan and zoom.
                m_point = m_dispTrans.ToMapPoint(X, Y)
                marker = pHMSUtils.GetRGBColor(255, 0, 0) 'Color: red'(Red + (Green * 256) + (Blue * 65536))
                pElement = pHMSUtils.CreateMarkerElement2(m_point, marker, 6, 0)
                ' Removing the old "FlowAccPoint" before naming and adding the new one keeps
                ' exactly one marker on the map.
                m_hmsFunctions.DeleteElementsByName(m_graphCon, "FlowAccPoint")
                m_hmsFunctions.SetElementName(pElement, "FlowAccPoint")
                m_graphCon.AddElement(pElement, 0)
                m_activeview.Refresh()

                errorMsg = ""
                ' Uses the layers chosen in OnClick together with m_point set just above.
                Call IdentifyContributingAreaWk(m_apLayers, errorMsg)
                If errorMsg <> "" Then
                    If errorMsg <> CStr(20000) Then
                        MsgBox(errorMsg, MsgBoxStyle.Information, m_caption)
                    End If
                    Exit Sub
                End If

            End If
            Exit Sub
        Catch ex As Exception
            If StrComp(ex.Message, CStr(20000), CompareMethod.Text) <> 0 Then MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)

        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Builds a request for one raster layer tagged "FlowAccGrid" and copies any saved layer
    ''' settings for this map from the HydroConfig node. It then sends the request with a
    ''' dCollection of caption, help URL, topic, debug level, map and operation node to
    ''' GetApLayersByCollection. In the reply, index 0 holds the chosen layers and index 1 an
    ''' ApError.
    ''' </summary>
    Private Sub IdentifyContributingAreaWp(ByRef exMessage As String)
        Dim apLayer As ApLayer
        Dim apLayers As ApLayers
        Dim dReturn As dCollection
        Dim dInput As dCollection
        Dim [resume] As Boolean
        Try
            apLayers = New ApLayers
            apLayer = apLayers.Create("FlowAccGrid", True, ApLayer.ApLayerType.ApTypeRasterLayer)
            apLayers.Add(apLayer, apLayer.TagName)
            Dim mapElementName As String = ApConfigWork.apProgMgr.pUtils.GetMapElementName(m_doc, m_map.Name, m_map)

            Call HMSFunctions.try2CopyApLayersNode("HydroConfig", HMSConfig.HMSConfigNodeName, apLayers, mapElementName, mapElementName, "TagName", False)

            dInput = New dCollection

            dInput.Add(m_caption, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.ApToolCaptionKey))
            ' Spaces in the topic become underscores for the URL anchor, e.g. "Start New Project"
            ' gives "#Start_New_Project".
            dInput.Add(ApConfig.AppPath() + ApConfig.helpFileName + "::/GARNEMEX-GeoHMS_Users_Manual_Version_10.1.htm#" + Replace(Trim(m_helpTopic), " ", "_"), ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.ApHelpTopicURLKey))
            dInput.Add(m_helpTopic, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.ApHelpTopicKey))
            dInput.Add(ApConfigBasic.ProgDebugLevel, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.appDebugLevelKey))
            dInput.Add(m_map.Name, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.ApMapKey))
            dInput.Add(HMSConfig.HMSConfigNodeName, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.ApOperationsKey))

            dReturn = ApConfigWork.apProgMgr.GetApLayersByCollection(apLayers, dInput)
            If dReturn Is Nothing Then
                exMessage = "Could not get input/output definition. Operation cancelled!"
                Exit Sub
            End If

            ' [resume] marks failure or cancel; the Finally block then clears the current tool.
            [resume] = False
            apLayers = dReturn.GetValue(0)
            ' No layers and no error means the user cancelled: exMessage stays empty, so OnClick
            ' shows nothing, but the tool is still cleared.
            If apLayers Is Nothing Then
                [resume] = True
                Dim apErr As ApError = dReturn.GetValue(1)
                If Not apErr Is Nothing Then
                    exMessage = apErr.Message
                    Exit Sub
                End If
            Else
                Me.m_apLayers = apLayers
            End If
            Exit Sub

        Catch ex As Exception
            exMessage = ex.ToString
            [resume] = True
        Finally
            If [resume] Then If Not m_app Is Nothing Then m_app.CurrentTool = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Callers read exMessage; the return value is set only when an exception is caught.
    ''' </summary>
    Private Function IdentifyContributingAreaWk(ByRef apLayers As ApLayers, ByRef exMessage As String) As String
        Try
            Dim flowaccgrid As IGeoDataset
            Dim flowaccgridLayer As IRasterLayer
            Dim flowaccapLayer As ApLayer
            Dim cellvalue As Double
            Dim celldistance As Object
            Dim LinearUnit As ILinearUnit
            Dim cellarea As Double
            Dim rIdentify As IIdentify
            Dim rIdentifyObjs As IArray
            Dim rIdentifyObj As IRasterIdentifyObj
            Dim message As String
            Dim rasterProps As IRasterProps
            Dim pSpatialRef As ISpatialReference

            Dim pStabar As IStatusBar
            Dim pPrjCode As IProjectedCoordinateSystem
            Call HMSFunctions.setStatusBar(m_app, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.ApGeoAnalysisTitleKey))

            Try
                flowaccapLayer = apLayers.GetApLayerByTagName("FlowAccGrid")
                flowaccgridLayer = flowaccapLayer.pLayer
                flowaccgrid = flowaccgridLayer.Raster

                rIdentify = flowaccgridLayer
                ' Identify returns one raster identify object per hit at m_point; only the first
                ' element is read.
                rIdentifyObjs = rIdentify.Identify(m_point)

                If Not rIdentifyObjs Is Nothing Then
                    rIdentifyObj = rIdentifyObjs.Element(0)
                    ' MapTip holds the cell value as text. A "NoData" cell leaves cellvalue at 0,
                    ' so the report shows zero contributing cells.
                    If rIdentifyObj.MapTip <> "NoData" Then
                        cellvalue = rIdentifyObj.MapTip
                    End If

                End If

                rasterProps = flowaccgrid
                ' Only the X cell size is used, so the cell area below is computed as the square
                ' of that one side.
                celldistance = rasterProps.MeanCellSize.X
                pStabar = m_app.StatusBar
                pSpatialRef = flowaccgrid.SpatialReference
                If TypeOf pSpatialRef Is ESRI.ArcGIS.Geometry.IProjectedCoordinateSystem Then
                    pPrjCode = pSpatialRef
                    LinearUnit = pPrjCode.CoordinateUnit
                    ' Squares the cell side in metres and divides by 1,000,000 to get km². For
                    ' example, 30-unit cells at 1 metre per unit give 0.0009 km²; 1000 cells give
                    ' 0.9000 km² and, times 0.386102159, 0.3475 sq mi.
                    cellarea = (LinearUnit.MetersPerUnit * celldistance) ^ 2 / 1000000
                    message = "Contributing cells = " + CStr(CLng(cellvalue)) + ", Area = " + Format(cellvalue * cellarea, "0.0000") + " square kilometer, Area = " + Format(cellvalue * cellarea * 0.386102159, "0.0000") + " square mile."
                Else
                    ' Without a projected coordinate system there is no linear unit to convert the
                    ' cell size, so only the count is reported.
                    message = "Contributing cells = " + CStr(CLng(cellvalue))
                End If

                ' The form is kept in a shared holder; closing the previous one first leaves a
                ' single result window open.
                If HMSDisplayBoardForms.DisplayBoardForm IsNot Nothing Then HMSDisplayBoardForms.DisplayBoardForm.Close()
                Dim displayBoardForm As New frmDisplayBoard
                HMSDisplayBoardForms.DisplayBoardForm = displayBoardForm
                HMSDisplayBoardForms.DisplayBoardForm.Text = m_caption
                HMSDisplayBoardForms.DisplayBoardForm.Show()
                HMSDisplayBoardForms.DisplayBoardForm.lblMessage.Text = message

            Catch ex As Exception
                exMessage = ex.ToString
                Return exMessage
            End Try
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Closes the result form, removes the marker and refreshes the view; it returns True even if
    ''' cleanup throws, so ArcMap can always switch tools.
    ''' </summary>
    Public Overrides Function Deactivate() As Boolean
        Try
            If HMSDisplayBoardForms.DisplayBoardForm IsNot Nothing Then HMSDisplayBoardForms.DisplayBoardForm.Close()
            m_hmsFunctions.DeleteElementsByName(m_graphCon, "FlowAccPoint")
            If Not m_activeview Is Nothing Then
                m_activeview.Refresh()
            End If

        Catch ex As Exception
        End Try

        Return True
    End Function

End Class
