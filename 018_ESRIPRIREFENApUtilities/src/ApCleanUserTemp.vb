' An ArcMap command that asks for a yes/no confirmation, then deletes the files in the current
' user's temporary folder through ApConfigBasic.DeleteFolder and shows that call's result.
' OnCreate enables it only in ArcMap. The shared functions register the class as an ArcMap command
' under its CLSID key, in the same way as the other commands in this library.
Option Strict Off
Option Explicit On
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports System.Runtime.InteropServices

<ComClass(ApCleanUserTemp.ClassId, ApCleanUserTemp.InterfaceId, ApCleanUserTemp.EventsId), ProgId("ESRI.PRIREFEN.ApUtilities.ApCleanUserTemp")>
Public Class ApCleanUserTemp
    Inherits BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "d7cdb1bc-6c3f-4bb3-8cbc-10863a38f344"
    Public Const InterfaceId As String = "002e1c0a-4a54-4511-b008-6671b7eab424"
    Public Const EventsId As String = "e4c206fb-1f23-42f4-8747-49f5b94809e0"
#End Region

#Region "COM Registration Function(s)"
    <ComRegisterFunction(), ComVisibleAttribute(False)>
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisibleAttribute(False)>
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub
#Region "ArcGIS Component Category Registrar generated code"
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' Doubled braces produce literal braces around the GUID in the registry key.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(regKey)

    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(regKey)

    End Sub
#End Region
#End Region
    Private m_application As ESRI.ArcGIS.Framework.IApplication

    Public Sub New()
        Try
            m_category = "ApUtilities" 'localizable text 
            m_caption = "Clean User's Temp Folder" 'localizable text 
            m_message = m_caption
            m_toolTip = m_caption 'localizable text 
            ' Uses the runtime type name, so the command id is always "ApCleanUserTemp".
            m_name = Me.GetType().Name 'unique id, non-localizable (e.g. "MyCategory_MyCommand")
        Catch ex As Exception
            ' A failure while setting captions is written to the trace listeners instead of being
            ' thrown, so the COM object is still created.
            System.Diagnostics.Trace.WriteLine(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' The command is enabled only when the hook is an ArcMap application.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            m_application = CType(hook, ESRI.ArcGIS.Framework.IApplication)

            'Disable if it is not ArcMap
            If TypeOf hook Is ESRI.ArcGIS.ArcMapUI.IMxApplication Then
                m_enabled = True
            Else
                m_enabled = False
            End If
        End If
    End Sub

    Public Overrides Sub OnClick()

        Dim d As Long
        d = Now.Ticks
        ' GetTempPath resolves the per-user temp folder from the environment and returns it with a
        ' trailing backslash; this exact path goes into both the prompt and the delete call.
        Dim apTempFolder As String = System.IO.Path.GetTempPath
        Try

            Dim iRtn As Integer
            ' Only a Yes answer proceeds; No or closing the box leaves the folder untouched.
            iRtn = MsgBox("Please confirm to delete all files in " & apTempFolder, vbYesNo, "Delete All Files in User's Temp Folder")
            If iRtn = vbYes Then
                ' Whatever DeleteFolder returns is turned into text with CStr and shown directly
                ' to the user.
                MsgBox(CStr(ApFramework.ApConfigBasic.DeleteFolder(apTempFolder, True, True, "")), , "Cleaning Temp Folder")
            End If

        Catch ex As Exception
            ' Shows the full exception text, including the stack trace, instead of only the
            ' message.
            MsgBox(ex.ToString)
        End Try

    End Sub
End Class
