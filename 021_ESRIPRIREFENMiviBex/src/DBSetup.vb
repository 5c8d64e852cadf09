' Provides an ArcMap command that lets the user view and edit the database connection string kept
' in the MiviBex section of ArcHydroTools.xml. OnCreate keeps the application and document when
' the hook is an ArcMap application, and OnClick reloads the document and map before it calls
' SetupConnectionString. That method seeds a shared connection form with the stored string and
' shows it modally. The form is held in the shared field ApConfigIXDEZO.frmConnection, which this
' method creates, disposes and resets on every click.
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework

<Guid("834cc339-accc-4558-b1ff-1693a4cb08d0")> _
<ClassInterface(ClassInterfaceType.None)> _
Public Class DBSetup
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

    Public Const ClassId As String = "834cc339-accc-4558-b1ff-1693a4cb08d0"
    Public Const InterfaceId As String = "bf50855c-d37b-49d4-9827-51d86ab96030"
    Public Const EventsId As String = "fefcd73c-c5fb-4a58-9afa-c844a2e3c905"

    Private m_app As ESRI.ArcGIS.Framework.IApplication
    Private m_doc As ESRI.ArcGIS.ArcMapUI.IMxDocument
    Private m_map As ESRI.ArcGIS.Carto.IMap
    Private m_activeView As ESRI.ArcGIS.Carto.IActiveView
    Private m_mouseCursor As IMouseCursor
    Private m_helpTopic As String


    Public Sub New()
        Try
            m_caption = "Set Database Connection"
            m_category = "MiviBex"
            m_message = "Set Database Connection"
            m_toolTip = "Set Database Connection"
            m_name = "SetDBConnection"
            m_helpTopic = m_caption
            m_helpID = 219
            ' If the embedded bitmap cannot be read, the catch shows a warning and the command is
            ' still built with its captions and help ID.
            m_bitmap = New System.Drawing.Bitmap(Me.GetType().Assembly.GetManifestResourceStream("ESRI.PRIREFEN.MiviBex.database_connection_with_check.bmp"))
        Catch ex As Exception
            MsgBox("ApTool construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            ' For any hook other than an ArcMap application the fields stay Nothing, and OnClick
            ' then fails into its Catch on m_app.Document.
            If TypeOf hook Is IMxApplication Then
                m_app = CType(hook, ESRI.ArcGIS.Framework.IApplication)
                m_doc = CType(m_app.Document, IMxDocument)
                m_helpFile = ApConfig.helpFileName
                ' The topic begins as the caption from the constructor and is rewritten into its
                ' final form here.
                m_helpTopic = ApConfigBasic.ConstructHelpTopic(m_helpTopic)
            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg("Set connection creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        End Try
    End Sub

    Public Overrides Sub OnClick()
        Try
            m_doc = CType(m_app.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument)
            m_map = m_doc.FocusMap
            m_activeView = CType(m_map, ESRI.ArcGIS.Carto.IActiveView)
            m_mouseCursor = New MouseCursor

            ' The caption is passed as the title, but the method uses m_caption directly for its
            ' message box.
            SetupConnectionString(m_caption)

        Catch ex As Exception
            ApConfigBasic.ShowMsg("Setup connection activation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        End Try
    End Sub

    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Function SetupConnectionString(ByVal title As String) As Long
        Try
            ' The current connection string from the MiviBex section of ArcHydroTools.xml is
            ' placed in the dialog's combo box as its starting value.
            Dim strConn As String = ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "MiviBex", "ConnectionString", "", "")

            ' The form lives in the shared ApConfigIXDEZO.frmConnection. Because the Finally block
            ' always clears it, each click builds a new form.
            If ApConfigIXDEZO.frmConnection Is Nothing Then ApConfigIXDEZO.frmConnection = New frmConnection
            ApConfigIXDEZO.frmConnection.cboConnString.Text = strConn
            ' ShowDialog blocks until the form closes, so the checks below run only after the user
            ' has finished with it.
            ApConfigIXDEZO.frmConnection.ShowDialog()

            ' The shared field is checked again once the dialog closes; a Nothing value here is
            ' reported as a connection string missing from the XML.
            If ApConfigIXDEZO.frmConnection Is Nothing Then
                MsgBox("SQL Connection string to the database is not defined in the XML!", , m_caption)
                Exit Function
            Else
                ' On cancel the form is disposed and cleared at once; the Finally then finds
                ' Nothing and only reassigns Nothing, so Dispose is not called twice.
                If ApConfigIXDEZO.frmConnection.m_cancel Then
                    ApConfigIXDEZO.frmConnection.Dispose()
                    ApConfigIXDEZO.frmConnection = Nothing
                End If
            End If
        Catch ex As Exception
            'not setup
            ApConfigBasic.ShowMsg("Setup connection failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        Finally
            ' Runs on every path, including errors, which the Catch reports.
            ' The next click therefore never reuses a closed form.
            If ApConfigIXDEZO.frmConnection IsNot Nothing Then ApConfigIXDEZO.frmConnection.Dispose()
            ApConfigIXDEZO.frmConnection = Nothing
        End Try
    End Function

End Class
