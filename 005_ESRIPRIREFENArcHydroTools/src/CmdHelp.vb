' An ArcMap command that opens the Arc Hydro help file. It has no layers or computation: OnCreate
' stores the hook and enables it only in ArcMap, and OnClick makes sure ArcHydroTools.xml is
' loaded, then asks ApConfigG.OpenHelp to show the help file.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports System.Windows.Forms
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApFramework

''' <summary>
''' The ProgId and GUID constants are the COM identity ArcMap uses to create this command.
''' </summary>
<ComClass(CmdHelp.ClassId, CmdHelp.InterfaceId, CmdHelp.EventsId), _
ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdHelp")> _
Public Class CmdHelp
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "7647d028-416a-4af1-bab7-a8b11d1ec5a4"
    Public Const InterfaceId As String = "6645446a-690c-4a48-bcd1-4eca43f8bda1"
    Public Const EventsId As String = "a38b4921-ad62-4cc6-a43f-9ecc4a02cc44"
#End Region


    ''' <summary>
    ''' Stored in OnCreate and used only to load the configuration; the help window gets its handle
    ''' from apProgMgr instead.
    ''' </summary>
    Private m_application As IApplication

#Region "COM Registration Function(s)"
    <ComRegisterFunction()> _
    <ComVisible(False)> _
    Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction()> _
    <ComVisible(False)> _
    Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces become literal braces, so the key is
        ' HKEY_CLASSES_ROOT\CLSID\{7647d028-416a-4af1-bab7-a8b11d1ec5a4}, registered with
        ' MxCommands.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)

    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)

    End Sub

#End Region

    Public Sub New()
        Try
            MyBase.m_category = "Arc Hydro Tools"
            MyBase.m_caption = "Help"
            MyBase.m_message = "Arc Hydro Help"
            MyBase.m_toolTip = "Arc Hydro Help"
            MyBase.m_name = MyBase.GetType.Name
        Catch ex As Exception
            Trace.WriteLine(ex.Message)
        End Try
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            ' Enabling and configuration loading happen only for an ArcMap hook.
            m_application = CType(hook, IApplication)

            'Disable if it is not ArcMap
            If TypeOf hook Is IMxApplication Then
                MyBase.m_enabled = True
            Else
                MyBase.m_enabled = False
            End If
            If MyBase.m_enabled = True Then
                If ApConfig.XMLLoaded("ArcHydroTools.xml") = False Then
                    'load configuration from xml file
                    Call ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")
                End If
            End If
        End If
    End Sub

    Public Overrides Sub OnClick()
        ' The configuration load and the debug log run before the Try, so only failures in opening
        ' help are caught and shown below.
        If ApConfig.XMLLoaded("ArcHydroTools.xml") = False Then
            'load configuration from xml file
            Call ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")
        End If
        'Add for debug output
        If (ApConfigBasic.ProgDebugLevel And DebugStatus.General) = DebugStatus.General Then
            ApConfig.Write2Log(Me.GetType.ToString + " first time chking XMLFILE is loaded=" & ApConfig.XMLLoaded("ArcHydroTools.xml"), False, -1L, True, "", Nothing)
        End If
        'end for debug
        Try
            ' The path is the executable path joined to the configured help file name, and the
            ' application window handle is passed to OpenHelp.
            Call ApConfigG.OpenHelp(ApConfig.getExePath & ApConfigAHT.helpFileName, "", ApConfigWork.apProgMgr.pApp.hWnd, "")
        Catch ex As Exception
            ' The message names the command type before the exception text.
            MsgBox(Me.GetType().Name & ", " & ex.Message)
        End Try
    End Sub

End Class
