' Adds an ArcMap command button that opens the application's help file at one fixed topic. ArcMap
' calls OnCreate once with the hosting application, and OnCreate works out the topic string. Each
' OnClick then passes that topic and the help file path to the shared ApUtilsGen helper. The
' button is always enabled.
Imports System.Runtime.InteropServices
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem

<ComClass(Help.ClassId, Help.InterfaceId, Help.EventsId)> _
Public Class Help
    Inherits BaseCommand

    Public Const ClassId As String = "0abe9c40-0401-452a-80f0-85370e28236c"
    Public Const InterfaceId As String = "8a4b91f2-64a5-4ed8-94d8-0aadae2b6120"
    Public Const EventsId As String = "81aeadbb-c5f7-46e3-8d71-cfb1947c48dd"

    ''' <summary>
    ''' These run during COM registration and unregistration. MxCommands adds the class to, or
    ''' removes it from, ArcMap's command category under the given registry key, and that is how
    ''' ArcMap lists the button.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        MxCommands.Register(regKey)
    End Sub
    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub

    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeView As IActiveView
    Private m_mouseCursor As IMouseCursor

    Private m_utilsGen As New ApUtilsGen
    Private m_helpTopic As String

    Public Sub New()
        Try
            m_caption = "Help"
            m_category = "GeoICPR"
            m_message = "Help"
            m_toolTip = "Help"
            m_name = "Help"
        Catch ex As Exception
            MsgBox("ApCommand construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try
    End Sub

    Overloads Overrides Sub OnCreate(ByVal hook As Object)
        Try
            ' The fields are set only when ArcMap is the host; in any other host m_helpTopic stays
            ' Nothing and OnClick passes Nothing as the topic.
            If TypeOf hook Is IMxApplication Then
                m_app = CType(hook, IApplication)
                m_doc = DirectCast(m_app.Document, IMxDocument)
                m_helpFile = ApConfig.helpFileName
                m_helpTopic = "About GeoICPR Tools"
                ' The topic falls back to the button caption when its text is empty, and
                ' ConstructHelpTopic then produces the final topic string.
                m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
                m_helpTopic = ApConfigBasic.ConstructHelpTopic(m_helpTopic)
            End If
        Catch ex As Exception
            ApConfig.ShowMsgGP("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", True, Nothing, 3)
        End Try
    End Sub

    Overloads Overrides Sub OnClick()
        Try
            m_utilsGen.OpenHelpFile(0, ApConfig.AppPath() & ApConfig.helpFileName, m_helpTopic, "")
        Catch ex As Exception
            ' StrComp with vbTextCompare ignores case, so a failure whose message is exactly
            ' "20000" is passed over silently. Any other message is shown in an information box
            ' titled with the caption.
            If StrComp(ex.Message, CStr(20000), vbTextCompare) <> 0 Then
                MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
            End If
        End Try
    End Sub
    Public Overrides ReadOnly Property Enabled As Boolean
        Get
            Return True
        End Get
    End Property

End Class
