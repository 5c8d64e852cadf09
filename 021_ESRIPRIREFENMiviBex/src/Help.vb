' A command that opens the MiviBex help file at a fixed topic. OnCreate builds the topic string
' once with ApConfigBasic.ConstructHelpTopic. OnClick passes that topic and the full help file
' path to the program manager's OpenHelpFile.
Imports System
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesFile

Imports Microsoft.VisualBasic
Imports System.Runtime.InteropServices


Imports ESRI.PRIREFEN.ApFramework

''' <summary>
''' Handles the commands
''' </summary>
''' 
<Guid("5e96be68-f53e-4c04-acc0-cd62a1cc0c1a")> _
<ClassInterface(ClassInterfaceType.None)> _
Public Class Help
    Inherits BaseCommand

#Region "COM Registration Function(s)"
    Public Const ClassId As String = "5e96be68-f53e-4c04-acc0-cd62a1cc0c1a"
    Public Const InterfaceId As String = "67dba60d-871d-4fd9-a357-bba710fe26b4"
    Public Const EventsId As String = "a030b381-a98b-44d9-8bcb-418c5c7ae7fd"
#End Region

    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeView As IActiveView
    Private m_mouseCursor As IMouseCursor
    Private m_helpTopic As String

    ''' <summary>
    ''' Constructor 
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        Try
            m_caption = "Help"
            m_category = "MiviBex"
            m_message = "Help"
            m_toolTip = "Help"
            m_name = "Help"
        Catch ex As Exception
            MsgBox("ApCommand construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try
    End Sub

    ''' <summary>
    ''' Must run before OnClick, because this is where m_helpTopic gets its value.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If Not TypeOf hook Is IMxApplication Then Exit Sub
            m_app = hook
            m_doc = CType(m_app.Document, IMxDocument)
            m_helpFile = ApConfig.helpFileName

            'Construct Help Topic
            m_helpTopic = "About IXDEZO Aggregator" 'Should be in sync with the help file topicName

            ' Uses the caption as the topic only when the topic text is empty.
            m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
            ' The topic built here is the exact string OnClick hands to the help viewer.
            m_helpTopic = ApConfigBasic.ConstructHelpTopic(m_helpTopic)

            m_helpID = 174
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, _
            MsgBoxStyle.Exclamation, "Warning", False, -1L)
        End Try
    End Sub

    ''' <summary>
    ''' Shows help
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub OnClick()
        Try
            ' The path is the application folder joined directly with the help file name. The 0
            ' and the empty last argument are passed through unchanged.
            ApConfigWork.apProgMgr.pUtils.OpenHelpFile(0, ApConfig.AppPath & ApConfig.helpFileName, _
                                                       m_helpTopic, "")
        Catch ex As Exception
            ' An exception whose message is the text 20000, compared without regard to case, is
            ' silently ignored. Any other message is shown as information.
            If StrComp(ex.Message, CStr(20000), CompareMethod.Text) <> 0 Then
                MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
            End If
        End Try
    End Sub

    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return True
        End Get
    End Property

End Class
