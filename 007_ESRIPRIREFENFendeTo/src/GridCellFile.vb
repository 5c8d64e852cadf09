' Adds an ArcMap command that exports the grid cell data of the focus map to a ".mod" file beside
' the map's raster data. OnCreate sets the command's captions, loads the configuration and picks
' the help topic. OnClick first checks that the document is saved and that the configuration
' reloads. It then builds the output paths from the configured raster location and the map element
' name, and runs the export behind a stepped progress dialog. Finally it reports the result text
' and the output location.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.PRIREFEN.ApFramework
Imports System.Xml
Imports System.IO

Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.PRIREFEN.ApUniqueIDMgrExt

Imports ESRI.ArcGIS.DataSourcesRaster
Imports Microsoft.VisualBasic

<ComClass(GridCellFile.ClassId, GridCellFile.InterfaceId, GridCellFile.EventsId)> _
   Public Class GridCellFile
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM GUIDs"
    ''' <summary>
    ''' These three GUIDs feed the ComClass attribute; changing any of them changes the COM identity
    ''' under which the command is registered.
    ''' </summary>
    Public Const ClassId As String = "A82F3DBB-3A15-44B7-A339-DD74BB8AF38B"
    Public Const InterfaceId As String = "1BBCB630-89CA-4BE4-8341-53EE682D0E21"
    Public Const EventsId As String = "23E4397E-4602-4907-A82D-5D32B7F8D646"
#End Region

#Region "Class instance declarations"
    ''' <summary>
    ''' These are reassigned on every click from the stored application, so they always reflect the
    ''' document and focus map current at that click.
    ''' </summary>
    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView

    Private m_mousecursor As IMouseCursor

    Private m_hmsFunctions As New HMSFunctions
    Private m_helpTopic As String

    Private m_utilsGen As New ApUtilsGen
#End Region


    'Constructor
    Public Sub New()

    End Sub

    'Overridden class methods
    Public Overrides Sub OnCreate(ByVal hook As Object)
        ' Any exception during creation is swallowed, so the command still exists with whatever
        ' properties were set before the failure.
        Try

            ' The hook is kept because OnClick reads the current document through it.
            m_app = hook
            m_bitmap = Nothing
            m_category = HMSConfig.ToolsCategory 'esri command category
            m_caption = "Grid Cell File" 'esri command name
            m_message = "Grid Cell File"
            ' This gives the category and caption joined by an underscore.
            m_name = m_category + "_" + m_caption   'category_caption (must be unique for each class with command attribute in this file)
            m_toolTip = m_caption

            ''---- Initialize ApConfig class ---
            ApConfig.initConfig("BrinoDor.xml", False, "Ap", 0, "")
            ' The help file name is only available after the initConfig call on the line before,
            ' so that call must stay first.
            m_helpFile = ApConfig.helpFileName

            'Get help topic used when calling help
            m_helpTopic = ApConfigWork.apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, "GridCellParameter", _
                                                        ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.fmtTitle), "", "")
            ' When no help topic is configured, the caption is used as the topic.
            m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
        Catch ex As Exception
        End Try
    End Sub

    Public Overrides Sub OnClick()

        ' This local declaration hides the class field, so each click runs the export on a fresh
        ' instance.
        Dim m_hmsFunctions As New HMSFunctions
        Dim strPreMResult As String
        Dim ProgressDialog As IProgressDialog2 = Nothing
        Dim stepProgressor As IStepProgressor = Nothing
        Try
            '----------------------------------------------
            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            m_activeview = m_map


#Region "verify that there is a map"
            strPreMResult = ""
            ' The command stops with a message when the document is not saved; no cursor change or
            ' dialog has happened yet.
            If Not ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_app, "", "", True) Then
                strPreMResult = "Please add data with appropriate projection to the map, save and try again!"
                MsgBox(strPreMResult, MsgBoxStyle.OkOnly + MsgBoxStyle.Information, m_caption)
                Return
            End If
            ' The configuration is reloaded on each click; if that fails, the command ends before
            ' any progress UI appears.
            If Not ApConfig.initConfig("BrinoDor.xml", False, "Ap", 0, "") Then
                strPreMResult = "Could not load GeoHMS configuration. Please check the installation and try again!"
                MsgBox(strPreMResult, MsgBoxStyle.OkOnly + MsgBoxStyle.Information, m_caption)
                Return
            End If
#End Region

            'Change the mouse cursor
            m_mousecursor = New MouseCursor
            m_mousecursor.SetCursor(2)

            Dim gridCellFileNew As String
            Dim xmlFile4GridCellNew As String
            Dim pPath4GridCellNew As String
            Dim mapElementName As String
            Dim inputCoord, inputGrid, inputParam As String
            Dim curMapName As String

            mapElementName = ApConfigWork.apProgMgr.pUtils.GetMapElementName(m_doc, m_map.Name, Nothing)
            pPath4GridCellNew = ApConfigWork.apProgMgr.GetRasterLocation(HMSConfig.HMSConfigNodeName, m_map.Name)
            gridCellFileNew = "GIS2HMSTmpFileMod.xml"
            ' This guarantees a trailing backslash so names can be appended. For example, "D:\hms"
            ' with map element "Map1" gives "D:\hms\Map1Mod.xml" and "D:\hms\Map1.mod".
            pPath4GridCellNew = IIf(Right(pPath4GridCellNew, 1) = "\", pPath4GridCellNew, _
            pPath4GridCellNew & "\")
            xmlFile4GridCellNew = pPath4GridCellNew + mapElementName + "Mod.xml"
            inputGrid = pPath4GridCellNew + mapElementName + ".mod"
            ' These three values are read from the GridCellParameterFile entries and passed to the
            ' export unchanged, in this order.
            curMapName = ApConfigWork.apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, "GridCellParameterFile", "XMLForXMLDUMP", "", "")
            inputCoord = ApConfigWork.apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, "GridCellParameterFile", "XSLForXMLSMART", "", "")
            inputParam = ApConfigWork.apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, "GridCellParameterFile", "XSLForASCII", "", "")
            Dim resultString As String

            'Use a Progress Dialog with a stepped progressor
            'The progress dialog will be automatically displayed once the stepped progressor is shown
            Dim progressDialogFactory As IProgressDialogFactory = New ProgressDialogFactory
            ProgressDialog = progressDialogFactory.Create(Nothing, 0)
            ProgressDialog.Title = m_caption
            stepProgressor = ProgressDialog
            ' The range is 0 to 2 with step 1: the first Step moves to 1 before the export and the
            ' second moves to 2 after it.
            stepProgressor.MinRange = 0
            stepProgressor.MaxRange = 2
            stepProgressor.StepValue = 1
            stepProgressor.Step()
            stepProgressor.Message = "Exporting to Gridcell file"
            ProgressDialog.Animation = esriProgressAnimationTypes.esriProgressSpiral
            System.Threading.Thread.Sleep(100)
            resultString = m_hmsFunctions.ExportFromGDBNew(gridCellFileNew, xmlFile4GridCellNew, inputGrid, _
            curMapName, inputCoord, inputParam, pPath4GridCellNew, m_caption)
            stepProgressor.Step()
            ' Both objects are set to Nothing after hiding, so the Finally block does not hide
            ' them a second time on success.
            stepProgressor.Hide()
            stepProgressor = Nothing
            ProgressDialog.HideDialog()
            ProgressDialog = Nothing
            MsgBox(resultString & vbCrLf & "Gridcell file location=" & inputGrid, _
            MsgBoxStyle.OkOnly, m_caption)

        Catch ex As Exception
            ' An exception whose message equals the text "20000" (ignoring case) is not shown;
            ' every other message is displayed.
            If StrComp(ex.Message, CStr(20000), CompareMethod.Text) <> 0 Then
                MsgBox(ex.Message, MsgBoxStyle.OkOnly + MsgBoxStyle.Information, m_caption)
            End If
        Finally
            ' On the failure path the dialog and progressor are still set, so they are hidden here
            ' to keep them from staying on screen.
            If Not ProgressDialog Is Nothing Then
                ProgressDialog.HideDialog()
                ProgressDialog = Nothing
            End If
            If Not stepProgressor Is Nothing Then
                stepProgressor.Hide()
                stepProgressor = Nothing
            End If
        End Try
    End Sub

End Class
