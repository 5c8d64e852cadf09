' Writes a background ".map" file for the focus map and reports where it was written, with a
' progress dialog shown during the export. OnCreate sets the command text, loads the configuration
' and resolves a help topic. OnClick requires a saved document and a loaded configuration, builds
' the output paths from the map's element name and its configured location, and reads three
' transform settings from the "BackgroundMapFile" section. It passes all of these to
' HMSFunctions.ExportFromGDBNew and shows the returned string. The progress dialog is closed both
' on the normal path and in Finally, so a failed export still closes it.
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto 
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.DataSourcesGDB

Imports System.IO
Imports System.Xml
Imports System.Threading
Imports System.Runtime.InteropServices

<Microsoft.VisualBasic.ComClass(BackgroundMap.ClassId, BackgroundMap.InterfaceId, BackgroundMap.EventsId)> _
Public Class BackgroundMap
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "Class GUIDs"
  Public Const ClassId As String = "8F4CCEC8-2A82-4465-90DD-5CF7E1982EC5"
  Public Const InterfaceId As String = "C85EABCA-D01A-4245-A25D-1B56DB10092B"
  Public Const EventsId As String = "893D03E9-7DE0-4431-BD34-7E867BD8936B"
#End Region
    Dim m_app As IApplication
    Dim m_doc As IMxDocument
    Dim m_map As IMap
    Dim m_activeview As IActiveView
    Dim m_mousecursor As IMouseCursor
    Dim m_hmsFunctions As New HMSFunctions
    Dim m_helpTopic As String
    Private m_utilsGen As New ApUtilsGen
    Public Sub New()
        MyBase.New()
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        m_app = CType(hook, IApplication)
        m_bitmap = Nothing
        m_category = HMSConfig.ToolsCategory  'localizable text
        m_caption = "Background Map File"
        m_message = "Background Map File"
        m_name = m_category & "_" & m_caption
        m_toolTip = m_caption 'localizable text  
        ' The configuration must load before helpFileName and the apProgMgr parameter lookups
        ' below can read it.
        ApConfig.initConfig("BrinoDor.xml")
        m_helpFile = ApConfig.helpFileName
        ' The help topic is read from the "BackgroundMapFile" parameters, with the default
        ' help-topic resource string passed as the key.
        m_helpTopic = ApConfigWork.apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, "BackgroundMapFile", ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.strDefaultHelpTopic), "", "")
        m_helpTopic = CStr(IIf(m_helpTopic = "", m_caption, m_helpTopic))
        m_helpTopic = "Background Map"
    End Sub
    Public Overrides Sub OnClick()
        Dim hms_functions As HMSFunctions = New HMSFunctions
        Dim myXMLFilePathName As String
        Dim myMapFilePathName As String
        Dim myMapFileLocation As String
        Dim mySpatialReferenceName As String
        Dim strResult As String
        Dim mySXMLfilenrame As String
        Dim progressDialogFactory As IProgressDialogFactory
        Dim progressDialog2 As IProgressDialog2 = Nothing
        Dim strError As String
        Dim stepProgressor As IStepProgressor = Nothing
	   
        Try
            Dim myXSLForASCII As String
            Dim myXSLForXML As String
            Dim strXMLForXML As String
            ' initialize active view variable
            m_doc = CType(m_app.Document, IMxDocument)
            m_map = m_doc.FocusMap
            m_activeview = CType(m_map, IActiveView)

            strError = ""
            ' An unsaved document stops the command before any configuration, cursor or file work
            ' happens.
            If Not ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_app) Then
                strError = "Please add data with appropriate projection to the map, save and try again!"
                MsgBox(strError, MsgBoxStyle.Information Or MsgBoxStyle.OkOnly, m_caption)
                Exit Sub
            End If

            ' The configuration is loaded again on every click, and the command aborts if loading
            ' fails.
            If Not ApConfig.initConfig("BrinoDor.xml") Then
                strError = "Could not load GeoHMS configuration. Please check the installation and try again!"
                MsgBox(strError, MsgBoxStyle.Information Or MsgBoxStyle.OkOnly, m_caption)
                Exit Sub
            End If

            m_mousecursor = New MouseCursor
            m_mousecursor.SetCursor(2)
            mySpatialReferenceName = ApConfigWork.apProgMgr.pUtils.GetMapElementName(m_doc, m_map.Name)
            myMapFileLocation = ApConfigWork.apProgMgr.GetRasterLocation(HMSConfig.HMSConfigNodeName, m_map.Name)
            mySXMLfilenrame = "GIS2HMSTmpFileMap.xml"
            ' A trailing backslash is added when missing, so "...\maps" becomes "...\maps\" and
            ' the joins below give "...\maps\<name>Map.xml" and "...\maps\<name>.map".
            myMapFileLocation = CStr(IIf(Microsoft.VisualBasic.Right(myMapFileLocation, 1) <> "\", myMapFileLocation & "\", myMapFileLocation))
            myXMLFilePathName = myMapFileLocation & mySpatialReferenceName & "Map.xml"
            myMapFilePathName = myMapFileLocation & mySpatialReferenceName & ".map"
            ' The three settings come from the same "BackgroundMapFile" section and are passed
            ' unchanged to the export.
            strXMLForXML = ApConfigWork.apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, "BackgroundMapFile", "XMLForXMLDUMP", "", "")
            myXSLForXML = ApConfigWork.apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, "BackgroundMapFile", "XSLForXMLSMART", "", "")
            myXSLForASCII = ApConfigWork.apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, "BackgroundMapFile", "XSLForASCII", "", "")
            'open progress Bar
            progressDialogFactory = New ProgressDialogFactory
            progressDialog2 = CType(progressDialogFactory.Create(Nothing, 0), IProgressDialog2)
            progressDialog2.Title = m_caption
            stepProgressor = CType(progressDialog2, IStepProgressor)
            ' The range is 0 to 2 with a step of 1. One Step runs here before the export and one
            ' after it, so the bar is full when the export returns.
            stepProgressor.MinRange = 0
            stepProgressor.MaxRange = 2
            stepProgressor.StepValue = 1
            stepProgressor.Step()
            stepProgressor.Message = "Exporting to Map file"
            progressDialog2.Animation = esriProgressAnimationTypes.esriProgressSpiral
            Thread.Sleep(100)

            ' The export blocks until it finishes. Its returned string is shown to the user as the
            ' result.
            strResult = hms_functions.ExportFromGDBNew(mySXMLfilenrame, myXMLFilePathName, myMapFilePathName, strXMLForXML, myXSLForXML, myXSLForASCII, myMapFileLocation, m_caption)
            stepProgressor.Step()

            stepProgressor.Hide()
            ' The references are cleared after hiding so the Finally block does not hide them a
            ' second time.
            stepProgressor = Nothing
            progressDialog2.HideDialog()
            progressDialog2 = Nothing
            MsgBox(strResult & vbCrLf & "Map file location=" & myMapFilePathName, MsgBoxStyle.OkOnly, m_caption)
        Catch ex As Exception
            ' An exception whose message equals "20000" (compared case-insensitively) is dropped
            ' silently. Any other message is shown as information.
            If (StrComp(ex.Message, CStr(20000), CompareMethod.Text) <> 0) Then
                MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
            End If
        Finally
            ' After a success both references are already Nothing. After an exception this closes
            ' whatever the failed run left open.
            If Not progressDialog2 Is Nothing Then
                progressDialog2.HideDialog()
                progressDialog2 = Nothing
            End If
            If Not stepProgressor Is Nothing Then
                stepProgressor.Hide()
                stepProgressor = Nothing
            End If
        End Try
    End Sub
End Class
