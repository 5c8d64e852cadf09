' Adds an ArcMap command that lets the user pick one configured application, or all of them, and
' resets its target locations through ApConfigUtils.ResetDefaultLocation. A click first makes sure
' ApUtilitiesConfig.xml is loaded, starting ApConfig if it is not. It then lists the application
' names plus an "All Applications" entry, with the previous choice preselected. Choosing that
' entry passes the real name list to the reset, while a single application passes Nothing. The
' chosen name is kept in sLastConfig for the next click.
Option Explicit On
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports System.Windows.Forms
Imports System
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApUtilities.ApConfig
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Geometry

<ComClass(ApResetTargets.ClassId, ApResetTargets.InterfaceId, ApResetTargets.EventsId), _
 ProgId("ESRI.PRIREFEN.ApUtilities.ApResetTargets")> _
Public NotInheritable Class ApResetTargets
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand
#Region "COM Registration Function"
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
        ' The doubled braces are escapes that produce literal braces, so a GUID g becomes
        ' HKEY_CLASSES_ROOT\CLSID\{g}, which is the key the MxCommands category is registered
        ' under.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(regKey)
    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(regKey)
    End Sub
#End Region
    ''' <summary>
    ''' ComClass binds these identifiers, so changing any of them registers the command as a
    ''' different COM class.
    ''' </summary>
    Public Const ClassId As String = "df9e95d2-cb3b-4cc3-b036-bfb97b8fc1ee"
    Public Const InterfaceId As String = "7cd4bd0e-ce45-4829-9346-d500b3e5e59f"
    Public Const EventsId As String = "298eaa46-c773-41be-bb80-c2e9b0f4cb5f"

#Region "Class Instance Declarations"
    Private m_app As IApplication
    Private m_helpTopic As String
    Private s As String
    ''' <summary>
    ''' Default selection for the application picker; it is updated only after a reset call returns
    ''' without throwing.
    ''' </summary>
    Private sLastConfig As String = ""
#End Region
    Public Sub New()
        MyBase.New()
        m_category = "ApUtilities" 'localizable text
        m_caption = "Reset Target Locations" 'localizable text
        m_message = "Reset Target Locations" 'localizable text
        m_toolTip = "Reset Target Locations" 'localizable text
        m_name = MyBase.GetType.Name
        m_helpID = 162
        m_helpTopic = m_caption

        m_helpFile = ApConfig.helpFileName
        ' The help topic is built from the caption, so "Reset Target Locations" becomes
        ' "::/ARCHYDRO_rtf/Reset_Target_Locations".
        m_helpTopic = "::/ARCHYDRO_rtf/" & Replace(Trim(m_helpTopic), " ", "_")
    End Sub


    Public Overrides Sub OnCreate(ByVal hook As Object)
        If (hook IsNot Nothing) Then
            ' The hook is cast to IApplication for any host, but the command is enabled only when
            ' the host is ArcMap.
            m_app = CType(hook, IApplication)

            'Disable if it is not ArcMap
            If TypeOf hook Is IMxApplication Then
                m_enabled = True
            Else
                m_enabled = False
            End If
        End If

    End Sub

    Public Overrides Sub OnClick()
        Try

            ' Configuration loading has its own Try, so a failure here is reported and the second
            ' block still runs.
            If ApConfig.XMLLoaded("ApUtilitiesConfig.xml") = False Then
                ApConfig.init(m_app, "ApUtilitiesConfig.xml", True, "ApUtilsNet", "")
            End If

        Catch ex As System.Exception
            ApConfigBasic.ShowMsg("ApResetTargets.Click: " & ex.ToString, MsgBoxStyle.OkOnly, "", False, -1L)
        End Try

        Try

            Dim apps As ArrayList = ApConfig.GetApplicationNames
            ' With no application names nothing is offered and no message appears. The
            ' extra entry is added after this check, so it never counts toward it.
            If apps.Count > 0 Then
                apps.Add("All Applications")
                Dim res As String = ApConfigUtils.GetInputFromList(apps, _
                "Select an application to reset target locations", _
                m_app, sLastConfig)
                ' A blank or whitespace-only result is treated as a cancel, so nothing is reset
                ' and no confirmation appears.
                If Trim(res) <> "" Then
                    If Trim(res.Equals("All Applications")) Then
                        ' The extra entry is removed before the list is passed on, so only real
                        ' application names reach the reset.
                        apps.Remove("All Applications")
                        Call ApConfigUtils.ResetDefaultLocation(m_app, ApConfigWork.apProgMgr, res, apps)
                    Else
                        Call ApConfigUtils.ResetDefaultLocation(m_app, ApConfigWork.apProgMgr, res, Nothing)
                    End If
                    ' This is reached only if ResetDefaultLocation did not throw, so a failed
                    ' reset leaves the previous default in place.
                    sLastConfig = res
                    ApConfigBasic.ShowMsg("Target Locations for " & res & " have been reset.", MsgBoxStyle.OkOnly, "Reset Target Locations", False, -1L)
                End If
            End If
        Catch ex As System.Exception
            ApConfigBasic.ShowMsg("ApNResetTarget.Click: " & ex.ToString, MsgBoxStyle.OkOnly, "", False, -1L)
        End Try

    End Sub

End Class
