Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesGDB
Imports System.Runtime.InteropServices.Marshal
Imports Db = ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApFramework

<ComClass(Help.ClassId, Help.InterfaceId, Help.EventsId)> _
Public Class Help
    Inherits BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "EEEAB7A7-7EFB-446A-A17F-5AFA2A6B6D16"
    Public Const InterfaceId As String = "DD86C085-E282-4F78-A68C-047DF63460DB"
    Public Const EventsId As String = "9C6D6401-CFAE-4709-8471-EA82D8AC7546"
#End Region

    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As ESRI.ArcGIS.Carto.IMap
    Private m_activeView As ESRI.ArcGIS.Carto.IActiveView
    Private m_mouseCursor As ESRI.ArcGIS.Framework.IMouseCursor
    Private m_apConfigLANVANEX As ApConfigLANVANEX
    Private m_utilsGen As ApFramework.ApUtilsGen = New ApFramework.ApUtilsGen
    Private m_helpTopic As String

    '
    ' The constructor performs one-time execution of properties that are constant
    ' for the life of the command. Most importantly, the super class constructor must
    ' be called here to register the command's membership in the various Catagories to
    ' which it belongs.
    '
    Public Sub New()

        MyBase.New()

        'Set the properties of the BaseCommand using the MyBase reference.
        Try
            m_caption = "Help" 'localizable text
            m_category = "AHConnectivity" 'localizable text
            m_message = "Help" 'localizable text
            m_toolTip = "Help" 'localizable text
            m_name = "Help" 'unique id, non-localizable (e.g. "MyCategory_MyCommand")
            m_helpID = 194

        Catch ex As Exception
            MsgBox("ApCommand construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try

    End Sub

    '
    ' Called when the command is created. Use this to access the hook into the
    ' application and instantiate any member objects
    '
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            ' Setup runs only under an IMxApplication hook. Under any other hook, m_helpTopic
            ' stays Nothing and OnClick passes that on.
            If TypeOf hook Is IMxApplication Then
                m_app = CType(hook, IApplication)
                m_doc = m_app.Document

                ' helpFileName is joined to ApConfig.AppPath() in OnClick, so it is expected to be
                ' relative to the application folder.
                m_helpFile = ApConfigLANVANEX.helpFileName
                m_helpTopic = "About Connectivity"
                ' The caption is used only when the topic is empty, and with the constant above it
                ' never is.
                m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
                ' The name is trimmed and its spaces become underscores, so "About Connectivity"
                ' becomes "::/ARCHYDRO_rtf/About_Connectivity".
                m_helpTopic = "::/ARCHYDRO_rtf/" & Replace(Trim(m_helpTopic), " ", "_")
            End If

        Catch ex As Exception
            ' A failure here only shows a message, and the command still loads with whatever
            ' fields were set before the error.
            ApFramework.ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1L)
        End Try

    End Sub

    '
    ' Provides responsibility for implementing the actual command's functionality
    '
    Public Overrides Sub OnClick()
        Try

            m_utilsGen.OpenHelpFile(0, ApConfig.AppPath() & ApConfigLANVANEX.helpFileName, m_helpTopic, "")

        Catch ex As Exception

            ' Only an exception whose message text is exactly "20000" is ignored. Any other
            ' message is shown with the command caption as the title.
            If (StrComp(ex.Message, 20000, vbTextCompare) <> 0) Then   ' Error opening .chm file
                MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
            End If
        End Try
    End Sub
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            ' The command is enabled whatever the document state.
            Return True
        End Get
    End Property

End Class
