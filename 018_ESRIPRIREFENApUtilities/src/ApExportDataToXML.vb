' Adds an ArcMap command whose click checks the prerequisites for exporting data to XML but
' performs no export. OnClick first requires the ApFramework to be loaded, loading
' ApUtilitiesConfig.xml if needed, and the map document to be saved. It then reports that the
' click is not implemented and, if the user asks for more, shows paths, configuration node names
' and settings gathered from the shared program manager.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports System
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports System.Diagnostics
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApFramework.ApConfigBasic
Imports ESRI.PRIREFEN.ApFramework.ApConfigWork
Imports ESRI.PRIREFEN.ApXMLCtrl
''' <summary>
''' The ComClass constants fix the COM identities under which ArcMap finds this command, so they
''' must not change between builds.
''' </summary>
<ComClass(ApExportDataToXML.ClassId, ApExportDataToXML.InterfaceId, ApExportDataToXML.EventsId), _
 ProgId("ESRI.PRIREFEN.ApUtilities.ApExportDataToXML")> _
Public Class ApExportDataToXML
    Inherits BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "5d7b8854-d1a0-4382-b9ff-f826997ddf08"
    Public Const InterfaceId As String = "ed2becac-aebf-4a5e-b0db-b6fc3859efa3"
    Public Const EventsId As String = "27895e59-a9f5-48e8-977b-f5b71e7af5c7"
#End Region

    'class members
    Private m_application As IApplication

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

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)
    End Sub
#End Region

    'constructor
    Public Sub New()
        MyBase.New()
        ' Any exception while setting the base members is written to the trace output instead of
        ' being raised to the COM caller.
        Try
            'base class members
            '
            MyBase.m_category = "ApUtilities"
            MyBase.m_caption = "Export Data To XML"    'localizable text
            MyBase.m_message = "Export DAta To XML." 'localizable text
            MyBase.m_toolTip = "Export Data To XML."
            MyBase.m_name = Me.GetType().Name

        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message)
        End Try
    End Sub

    'implementation
    Public Overrides Sub OnCreate(ByVal hook As Object)
        If hook IsNot Nothing Then

            ' Only when a hook is supplied are the application and enabled flag set; the command
            ' is enabled in ArcMap and disabled in other hosts.
            m_application = hook
            'disable if it is not ArcMap
            If TypeOf hook Is IMxApplication Then
                MyBase.m_enabled = True
            Else
                MyBase.m_enabled = False
            End If
        End If
    End Sub
    Public Overrides Sub OnClick()
        Dim s As String
        ' The click stops when ApFrameworkLoaded reports false for this application and type name.
        If Not ApConfig.ApFrameworkLoaded(m_application, False, Me.GetType().ToString) Then Exit Sub
        If Not ApConfig.XMLLoaded("ApUtilitiesConfig.xml") Then 'This realy not needed here sinze the subsequent ApConfig fucntions will reload this XML if needed
            ' The configuration is loaded with the framework's current debug level.
            ApConfig.initConfig("ApUtilitiesConfig.xml", True, "Ap", ApConfigBasic.ProgDebugLevel, "")
        End If

        With apConfigWork.apProgMgr
            ' The click stops unless IsDocumentSaved reports the map document as saved.
            If Not .pUtils.IsDocumentSaved(m_application, , MyBase.m_caption) Then Exit Sub
            ' This tests bit 2 of the debug level, so a level of 3 (binary 11) writes the log
            ' line, while a level of 1 skips it.
            If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
                ApConfig.Write2Log(Me.GetType().ToString & " first time chking XMLFILE is loaded=" & ApConfig.XMLLoaded("ApUtilitiesConfig.xml"))
            End If

            s = ""
            s = Me.GetType().Name & ".Click() is to be implemented."
            ' Answering No ends the click; Yes builds a diagnostic report with one value per line.
            If MsgBox(s & vbCrLf & "More info?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                s = "ApFramework.AppPath=" & ApConfig.AppPath
                s = s & vbCrLf & "ExePath=" & ApConfig.getExePath
                s = s & vbCrLf & "ConfigFileName=" & "ApUtilitiesConfig.xml"
                ' The node name is listed twice, once for an empty file name and once for
                ' ApUtilitiesConfig.xml, so the two lookups can be compared.
                s = s & vbCrLf & "ConfigNodeName("")=" & ApConfig.get_ConfigNodeName("")
                s = s & vbCrLf & "ConfigNodeName(ApConfigUtils.ConfigNodeName(""ApUtilitiesConfig.xml"")=" & ApConfig.get_ConfigNodeName("ApUtilitiesConfig.xml")
                s = s & vbCrLf & "ApConfigUtils.apProgMgr.pUtils.GetMxdFullName(m_application)=" & apConfigWork.apProgMgr.pUtils.GetMxdFullName(m_application)
                s = s & vbCrLf & "ApConfigUtils.apProgMgr.pUtils.GetMxdPath(m_application)=" & apConfigWork.apProgMgr.pUtils.GetMxdPath(m_application)
                s = s & vbCrLf & "ApConfigUtils.apProgMgr.pUtils.GetMxdName(m_application)=" & apConfigWork.apProgMgr.pUtils.GetMxdName(m_application)
                s = s & vbCrLf & "Configuration=" & apConfigWork.apProgMgr.ListConfigSettings()
                ' The whole report is shown in one message through the program manager's
                ' utilities.
                apConfigWork.apProgMgr.pUtils.ShowMsgBox(s)
            Else
                Exit Sub
            End If

        End With
    End Sub

End Class
