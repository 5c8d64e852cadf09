' Adds an ArcMap command that opens the dialog of the GeoHMS geoprocessing tool
' SelectHMSProcesses_geohms. Registering the COM class adds it to the ArcMap commands category,
' and unregistering removes it. OnCreate must run first: it stores the application that OnClick
' uses and enables the command only when the host is ArcMap. OnClick reaches the tool through the
' ArcToolbox extension and launches it through a tool-command helper, reporting a missing tool or
' any other failure in a message box.
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoprocessingUI

<ComClass(SelectHMSProcess.ClassId, SelectHMSProcess.InterfaceId, SelectHMSProcess.EventsId)> _
<ProgId("ESRI.PRIREFEN.FendeTo.SelectHMSProcess")> _
Public NotInheritable Class SelectHMSProcess : Inherits BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "2A48108F-3559-4025-899C-C6C5035F20F7"
    Public Const InterfaceId As String = "D7CA807D-981B-4186-8363-DD13336A13E5"
    Public Const EventsId As String = "5707550E-1850-45D5-9F3D-4EA96BFFD225"
#End Region

#Region "Component Category Registration"
    <ComRegisterFunction(), ComVisible(False)> _
  Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
  Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' With the format's doubled braces, the key becomes HKEY_CLASSES_ROOT\CLSID\{guid} for
        ' this class's ClassId.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)
    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)
    End Sub

#End Region

    Private m_application As IApplication

    Public Sub New()
        ' Shares the category with River Slope, so both commands are grouped under GARNEMEX-GeoHMS.
        MyBase.m_category = "GARNEMEX-GeoHMS" 'localizable text 
        MyBase.m_caption = "Select HMS Processes"
        MyBase.m_message = MyBase.m_caption
        MyBase.m_toolTip = MyBase.m_caption
        ' Gives "GARNEMEX-GeoHMS_Select HMS Processes"; the spaces in the caption stay in the id.
        MyBase.m_name = MyBase.m_category & "_" & MyBase.m_caption 'unique id, non-localizable (e.g. MyCategory_MyCommand)

    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        If hook IsNot Nothing Then
            ' The hook is cast before the ArcMap test, so a host that is not an IApplication
            ' raises an exception here rather than just leaving the command disabled.
            m_application = CType(hook, IApplication)

            'Disable if it is not ArcMap
            If TypeOf hook Is IMxApplication Then
                MyBase.m_enabled = True
            Else
                MyBase.m_enabled = False
            End If
        End If
    End Sub

    Public Overrides Sub OnClick()
        Try
            Dim tool As IGPTool
            Dim gpTools As IArcToolbox
            Dim tbExtension As IArcToolboxExtension
            Dim extensionUID As UID = New UIDClass
            extensionUID.Value = "esriGeoprocessingUI.ArcToolboxExtension"
            tbExtension = CType(m_application.FindExtensionByCLSID(extensionUID), IArcToolboxExtension)
            gpTools = tbExtension.ArcToolbox
            Try
                ' The tool name must match the one in the loaded GeoHMS toolbox; an exception from
                ' the lookup is ignored so that the not-found message below handles it.
                tool = gpTools.GetToolbyNameString("SelectHMSProcesses_geohms")
            Catch ex As Exception
            End Try
            If tool Is Nothing Then
                Dim msg As String = "SelectHMSProcesses tool not found. Please add GeoHMS Tools to the toolbox and try again!"
                MsgBox(msg)
                Exit Sub
            End If
            Dim gpHelper As IGPToolCommandHelper = New GPToolCommandHelperClass
            gpHelper.SetTool(tool)
            ' Invoke runs only after SetTool has attached the tool, and it opens that tool's
            ' dialog.
            gpHelper.Invoke(Nothing)

        Catch ex As Exception
            ' A missing hook, a missing extension or a failing helper all end here with the full
            ' exception text.
            MsgBox(ex.ToString)
        End Try
    End Sub

End Class
