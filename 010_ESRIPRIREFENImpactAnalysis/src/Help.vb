' An ArcMap command that opens the Impact Analysis help topic. OnCreate runs first and, only when
' hosted by ArcMap, keeps the application and document and builds the help topic path. OnClick
' then passes that path and the configured help file to a utility that opens it. The COM
' registration functions add the class to the ArcMap command category.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApFramework

''' <summary>
''' The three GUIDs below must stay fixed, because registered COM clients find the command by them.
''' </summary>
<ComClass(Help.ClassId, Help.InterfaceId, Help.EventsId)>
Public Class Help
    Inherits BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "afa9885d-3035-4139-ad76-48cf6b99442c"
    Public Const InterfaceId As String = "40ef87af-ce0a-4dff-af80-1296300a66a2"
    Public Const EventsId As String = "3b22e26c-9487-4983-bd15-602ea6d70cfa"
#End Region

#Region "COM Registration Function(s)"
    <ComRegisterFunction()> _
    Public Shared Sub Reg(regKey As [String])
        '
        'Register this type to the specified category to associate it with MxDocuments
        'For other library documents replace with the appropriate category (ie, 
        'ControlsViewObjectsCommands, ControlsSelectionObjectsCommands etc.)
        '
        MxCommands.Register(regKey)

    End Sub
    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(regKey As [string])
        '
        'See note for "Reg" function
        '
        MxCommands.Unregister(regKey)

    End Sub

#End Region

#Region "Class Implementation & Fields"

  
    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeView As IActiveView
    Private m_mouseCursor As IMouseCursor
    Private m_utilsGen As New ApUtilsGen
    Private m_helpTopic As String
    Public Sub New()
        Try

            Me.m_caption = "Help"
            Me.m_category = "ImpactAnalysis"
            Me.m_message = "Help"
            Me.m_toolTip = "Help"
            Me.m_name = "Help"

        Catch ex As Exception
            MsgBox("ApCommand construction failure: " + ex.Message, MsgBoxStyle.Exclamation, "Warning")

        End Try
    End Sub

    Public Overrides Sub OnCreate(hook As [Object])
        Try
            ' For any other host, the help fields stay unset and m_helpTopic stays Nothing.
            If TypeOf hook Is IMxApplication Then


                m_app = DirectCast(hook, IApplication)
                m_doc = CType(m_app.Document, IMxDocument)

                Me.m_helpFile = ApConfig.helpFileName

                m_helpTopic = "About Impact Analysis Tools"
                ' Falls back to the caption only when the topic is empty, which cannot happen with
                ' the fixed literal above.
                m_helpTopic = IIf(m_helpTopic = "", Me.m_caption, m_helpTopic)
                ' For example, "About Impact Analysis Tools" becomes
                ' "::/ARCHYDRO_rtf/About_Impact_Analysis_Tools".
                m_helpTopic = "::/ARCHYDRO_rtf/" & Replace(Trim(m_helpTopic), " ", "_")
                Me.m_helpID = 241
            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " + ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1L)

        End Try
    End Sub
    Public Overrides Sub OnClick()
        Try
            ' The file path joins AppPath and the help file name directly, so AppPath must end
            ' with a separator.
            m_utilsGen.OpenHelpFile(0, ApConfig.AppPath() & ApConfig.helpFileName, m_helpTopic, "")
        Catch ex As Exception
            ' An error whose message is "20000" (case-insensitive) is ignored silently, and any
            ' other message is shown with the caption as title.
            If StrComp(ex.Message, CStr(20000), CompareMethod.Text) <> 0 Then MsgBox(ex.Message, MsgBoxStyle.Information, Me.m_caption)
        End Try

    End Sub

    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            ' The command is enabled even when OnCreate saw no ArcMap hook.
            Return True
        End Get
    End Property


#End Region

End Class
