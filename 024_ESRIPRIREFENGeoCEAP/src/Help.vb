Option Explicit On

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ADF.CATIDs
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase

''' <summary>
''' These GUIDs are the command's COM identity. Changing them registers a new command, and toolbars
''' that held the old one no longer find it.
''' </summary>
<ComClass(Help.ClassId, Help.InterfaceId, Help.EventsId)> _
Public Class Help
    Inherits BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "f84ac679-f683-42d9-9e94-38095bef817a"
    Public Const InterfaceId As String = "22fa02ac-a824-4b25-9511-ae9d6ba94ad0"
    Public Const EventsId As String = "321945a5-03e9-4e41-be23-668b1cde5eed"
#End Region

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Registers the class in the ArcMap commands component category so it appears in the Customize
    ''' dialog. Unreg removes it.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        ' Required for ArcGIS Component Category Registration 
        MxCommands.Register(regKey)
    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        ' Required for ArcGIS Component Category Unregistration 
        MxCommands.Unregister(regKey)
    End Sub
#End Region

#Region "Class Definitions..."

    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeView As IActiveView
    Private m_mouseCursor As IMouseCursor
    Private m_utilsGen As New ApFramework.ApUtilsGen
    Private m_helpTopic As String
    ''' <summary>
    '''  Command constructor. Define the tool name, category, message and tooltip.
    ''' </summary>
    Public Sub New()
        MyBase.New()       'Dont forget this statement.
        Try
            m_caption = "Help"    'localizable text
            m_category = "GeoCEAP" 'localizable text 
            m_message = "Help"
            m_toolTip = "Help"
            m_name = "Help"
        Catch ex As Exception
            MsgBox("ApCommand construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try
    End Sub

    ''' <summary>
    ''' Occurs when the command is created. 
    ''' </summary>
    ''' <param name="hook">An object reference to the host's hook.</param>
    ''' <remarks></remarks>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            ' Only an ArcMap application hook is accepted. In any other host the fields stay
            ' Nothing.
            If TypeOf (hook) Is IMxApplication Then
                m_app = hook
                m_doc = m_app.Document
                m_helpFile = ApConfig.helpFileName
                m_helpTopic = "About GeoCEAP Tools"
                ' If the topic is empty, the command caption is used as the topic.
                m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
            End If
        Catch ex As Exception
            Call ApConfigG.ShowMessage("ApCommand creation failure: " & ex.Message, "Warning", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
    End Sub
    ''' <summary>
    ''' Occurs when this command is clicked
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub OnClick()
        Try
            'show the help file 
            m_utilsGen.OpenHelpFile(0, ApConfig.AppPath() & ApConfig.helpFileName, m_helpTopic)

        Catch ex As Exception
            ' StrComp returns 0 only when the message equals "20000", ignoring case. Every other
            ' message is shown.
            If (StrComp(ex.Message, 20000, CompareMethod.Text)) Then 'hidden error message
                MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
            End If
        End Try
    End Sub

#Region "Customizations"

    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return True
        End Get
    End Property
#End Region

#End Region


End Class
