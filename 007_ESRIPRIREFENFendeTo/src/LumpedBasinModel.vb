' Adds a map command that exports the focus map's basin data to a basin model file. OnCreate sets
' the command's captions and reads its help topic from the configuration. OnClick first checks
' that the document is saved and that the configuration loads. It then builds the output paths
' from the map's raster storage location and map element name, and reads three transform settings
' from the configuration. All of these go to ExportFromGDBNew while a two-step progress dialog is
' shown, and the message it returns is displayed with the basin file path.
Option Strict Off
Option Explicit On

Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.PRIREFEN.ApUniqueIDMgrExt

Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.GeoAnalyst 'CalculateFlowLengthUpDown
Imports System.Windows.Forms
Imports System.IO
Imports System.String
Imports ESRI.PRIREFEN.ApFramework.ApFramework
Imports ESRI.PRIREFEN.ApFramework.ApConfigWork

<ComClass(LumpedBasinModel.ClassId, LumpedBasinModel.InterfaceId, LumpedBasinModel.EventsId)> _
Public Class LumpedBasinModel
    Inherits BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "52649940-9F77-486D-9C73-FBFD09B2B741"
    Public Const InterfaceId As String = "042C3055-2704-4E75-95E7-3B83A0F14CA3"
    Public Const EventsId As String = "A89E05CE-48B6-4862-BF16-03FCF908F90A"
#End Region

    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView
    Private m_mousecursor As IMouseCursor
    ''' <summary>
    ''' OnClick declares a local of the same name, so the export there runs on a fresh instance and
    ''' not on this field.
    ''' </summary>
    Private m_hmsFunctions As New HMSFunctions
    Private m_helpTopic As String
    Private m_utilsGen As New ApUtilsGen


    Public Sub New()

    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        m_app = CType(hook, IApplication)

        m_bitmap = Nothing
        m_category = HMSConfig.ToolsCategory
        m_caption = "Basin Model File"
        m_message = "Basin Model File"

        ' With a category X, the command name becomes "X_Basin Model File".
        m_name = m_category & "_" & m_caption 'localizable text 
        m_toolTip = m_caption

        ' The result is ignored here; OnClick loads the configuration again and stops if that
        ' fails.
        Call ApConfig.initConfig("BrinoDor.xml", False, "Ap", 0, "")
        m_helpFile = ApConfig.helpFileName
        m_helpTopic = apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, "LumpedBasinModel", apProgMgr.GetResString(ApConfigWork.ApKeyConstants.apcHelpTopicID), "", "")
        ' When no help topic is configured, the caption is used as the topic.
        m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
    End Sub

    Public Overrides Sub OnClick()
        Dim m_hmsFunctions As HMSFunctions = New HMSFunctions
        Dim tmpWorkDir As String
        Dim storageLoc As String
        Dim dirBasin As String
        Dim xmlForXMLSMART As String
        Dim xmlForXMFDUMP As String
        Dim xslForASCII As String

        Dim frmProgress As IProgressDialog2
        Dim stepProgressor As IStepProgressor


        Try


            m_doc = CType(m_app.Document, IMxDocument)
            m_map = m_doc.FocusMap
            m_activeview = CType(m_map, IActiveView)


            Dim WatershedName As String
            Dim xmlfilewithpath As String

            Dim strError As String = ""
            ' The command stops here before any path is built if the document has not been saved.
            If Not apProgMgr.pUtils.IsDocumentSaved(m_app, "", "", True) Then
                strError = "Please add data with appropriate projection to the map, save and try again!"
                MsgBox(strError, vbInformation, m_caption)
                Exit Sub
            End If
            If Not ApConfig.initConfig("BrinoDor.xml", False, "Ap", 0, "") Then
                strError = "Could not load GeoHMS configuration. Please check the installation and try again!"
                MsgBox(strError, vbInformation, m_caption)
                Exit Sub
            End If

            m_mousecursor = New MouseCursor
            m_mousecursor.SetCursor(2)

            WatershedName = apProgMgr.pUtils.GetMapElementName(m_doc, m_map.Name, Nothing)
            storageLoc = apProgMgr.GetRasterLocation(HMSConfig.HMSConfigNodeName, m_map.Name)
            ' This is a bare file name, passed as the first argument of the export.
            tmpWorkDir = "GIS2HMSTmpFileBasin.xml"
            ' A backslash is appended only when one is missing, so "...\proj" and "...\proj\" both
            ' become "...\proj\"; for a watershed named W this gives "...\proj\WBasin.xml" and
            ' "...\proj\W.basin".
            storageLoc = IIf(Right(storageLoc, 1) = "\", storageLoc, storageLoc & "\")
            xmlfilewithpath = storageLoc & WatershedName & "Basin.xml"
            dirBasin = storageLoc & WatershedName & ".basin"

            ' Each of these three settings defaults to an empty string and is passed to the export
            ' unchanged.
            xmlForXMFDUMP = apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, "LumpedBasinModel", "XMLForXMLDUMP", "", "")
            xmlForXMLSMART = apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, "LumpedBasinModel", "XSLForXMLSMART", "", "")
            xslForASCII = apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, "LumpedBasinModel", "XSLForASCII", "", "")


            m_mousecursor.SetCursor(2)

            Dim retMsg As String
            Dim pFact As IProgressDialogFactory
            pFact = New ProgressDialogFactory
            frmProgress = pFact.Create(Nothing, 0)
            frmProgress.Title = m_caption
            frmProgress.Animation = esriProgressAnimationTypes.esriProgressSpiral
            stepProgressor = frmProgress
            stepProgressor.MinRange = 0
            ' With a range of 0 to 2 and a step of 1, one step before the export and one after it
            ' bring the bar to its maximum.
            stepProgressor.MaxRange = 2
            stepProgressor.StepValue = 1
            stepProgressor.Step()
            stepProgressor.Message = "Exporting Basin file"
            ' This pauses the UI thread for 100 ms before the export call, which runs on this same
            ' thread.
            Threading.Thread.Sleep(100)

            retMsg = m_hmsFunctions.ExportFromGDBNew(tmpWorkDir, xmlfilewithpath, dirBasin, xmlForXMFDUMP, xmlForXMLSMART, xslForASCII, storageLoc, m_caption)
            stepProgressor.Step()
            stepProgressor.Hide()
            ' Setting both objects to Nothing after hiding them makes the Finally block skip them
            ' on success.
            stepProgressor = Nothing

            frmProgress.HideDialog()
            frmProgress = Nothing

            MsgBox(retMsg & vbCrLf & "Basin file location=" & dirBasin, vbOKOnly, m_caption)


        Catch ex As System.Exception
            ' An exception whose message is the text "20000" is dropped silently; any other
            ' message is shown.
            If StrComp(ex.Message, CStr(20000), vbTextCompare) <> 0 Then
                MsgBox(ex.Message, vbInformation, m_caption)
            End If
        Finally
            ' On the exception path the dialog may still be open, so it is hidden here.
            If Not frmProgress Is Nothing Then
                frmProgress.HideDialog()
                frmProgress = Nothing
            End If

            If Not stepProgressor Is Nothing Then
                stepProgressor.Hide()
                stepProgressor = Nothing
            End If
        End Try

    End Sub

End Class
