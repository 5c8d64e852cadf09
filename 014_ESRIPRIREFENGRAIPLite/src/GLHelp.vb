Option Strict Off
Option Explicit On
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports System.Runtime.InteropServices
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApFramework.ApConfigWork

''' <summary>
''' These GUIDs must stay identical to ClassId, InterfaceId and EventsId below.
''' </summary>
<ComClass("f0f65b0c-4da4-4074-bc42-de03a756f9e0", "e7eeb7d8-a288-426c-9127-ce8f012e1505", "ddd8127f-d26b-4a2d-9e33-6063f5f79cce"), ProgId("ESRI.PRIREFEN.GRAIPLite.GLHelp")>
Public Class GLHelp
    Inherits BaseCommand
#Region "COM Registration Function(s)"
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)

        'Add any COM registration code after the ArcGISCategoryRegistration() call
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)

        'Add any COM unregistration code after the ArcGISCategoryUnregistration() call
    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    ''' <summary>
    ''' Required method for ArcGIS Component Category registration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)

    End Sub
    ''' <summary>
    ''' Required method for ArcGIS Component Category unregistration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)

    End Sub

#End Region
#End Region

    Public Const ClassId As String = "f0f65b0c-4da4-4074-bc42-de03a756f9e0"
    Public Const InterfaceId As String = "e7eeb7d8-a288-426c-9127-ce8f012e1505"
    Public Const EventsId As String = "ddd8127f-d26b-4a2d-9e33-6063f5f79cce"
    Dim m_application As IApplication

    Public Sub New()
        MyBase.New()
        Try
            m_category = "GRAIPLite"
            m_caption = "Help"
            m_message = "GRAIPLite Help"
            m_toolTip = "GRAIPLite Help"
            m_name = Me.GetType.Name

        Catch ex As Exception
            Trace.WriteLine(ex.Message)

        End Try

    End Sub
    ''' <summary>
    ''' The command is enabled only under an ArcMap application. The shared config is loaded
    ''' once here unless another command already loaded it.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        If hook Is Nothing Then Exit Sub
        m_application = hook
        If TypeOf (hook) Is IMxApplication Then
            m_enabled = True
        Else
            m_enabled = False
        End If
        If m_enabled Then
            If Not ApConfig.XMLLoaded("ArcHydroTools.xml") Then
                ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")
            End If
        End If
    End Sub

    Public Overrides Sub OnClick()

        ' The check is repeated because OnCreate skips initialisation when the hook is Nothing
        ' or not ArcMap.
        If Not ApConfig.XMLLoaded("ArcHydroTools.xml") Then
            ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")
        End If
        ' Only bit 2 of the debug level gates this log line. For example, level 3 logs it and
        ' level 1 does not.
        If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
            ApConfig.Write2Log(Me.GetType.ToString + " first time chking XMLFILE is loaded=" + ApConfig.XMLLoaded("ArcHydroTools.xml").ToString, False, -1, True, "", Nothing)
        End If
        ' The help file is expected beside the executable path as GRAIPLite.chm. Failures are
        ' shown in a message box instead of propagating to the host.
        Try
            'OpenHelp(toc As String, keyword As String, hwnd As Long, usage As String)
            'TOC and Keyword expects string value within ""
            ApConfigG.OpenHelp(ApConfig.getExePath + "GRAIPLite.chm", "", apProgMgr.pApp.hWnd, "")
        Catch e As Exception
            MsgBox(Me.GetType.Name + ", " + e.Message)
        End Try

    End Sub
End Class
