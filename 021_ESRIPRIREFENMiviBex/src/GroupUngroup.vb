' A toolbar command in ArcMap that, when clicked, makes sure a database connection string works
' before opening the group/ungroup sources dialog. It reads the saved string from the tool
' configuration and tries an OleDb connection with it. If that fails, a connection form lets the
' user pick another string, which is tried once more. After a successful open the connection is
' closed at once and the working string is saved back for later runs. The dialog is kept in a
' shared ApConfigIXDEZO field and reused across clicks.
Imports System
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesGDB

Imports Microsoft.VisualBasic
Imports System.Runtime.InteropServices
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.MiviBex.ApConstants

''' <summary>
''' Handles the GroupUngroup
''' </summary>
''' 
<Guid("eeff5ddb-bb99-4a1e-b1d5-d0cdbe24a22e"), _
ClassInterface(ClassInterfaceType.None)> _
Public Class GroupUngroup
    Inherits BaseCommand

#Region "COM Registration additions"
    Public Const ClassId As String = "eeff5ddb-bb99-4a1e-b1d5-d0cdbe24a22e"
    Public Const InterfaceId As String = "7a0c2592-4636-4ae4-8793-bbda7daf75b9"
    Public Const EventsId As String = "20824201-ac55-4cce-ae96-a1cf7b71a6c0"
#End Region


    ''' <summary>
    ''' Set only in OnCreate; OnClick uses it without a Nothing check.
    ''' </summary>
    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeView As IActiveView
    Private m_mouseCursor As IMouseCursor
    Private m_helpTopic As String

    Public Sub New()
        Try
            m_caption = "Group/Ungroup Sources"
            m_category = "MiviBex"
            m_message = "Group/Ungroup Sources"
            m_toolTip = "Group/Ungroup Sources"
            m_name = "GroupUngroupSources"

            ' Falls back to the caption until OnCreate replaces it with a topic path inside the
            ' help file.
            m_helpTopic = m_caption
            m_helpID = 218

        Catch ex As Exception
            MsgBox("GroupUngroupSources construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            ' Any other host leaves m_app unset, so a later OnClick fails into its outer Catch and
            ' reports an activation failure.
            If Not TypeOf hook Is IMxApplication Then Exit Sub
            m_app = hook
            m_doc = CType(m_app.Document, IMxDocument)
            m_helpFile = ApConfig.helpFileName
            m_helpTopic = "::/ARCHYDRO_rtf/Group_Ungroup_Sources"
        Catch ex As Exception
            ApConfigBasic.ShowMsg("GroupUngroupSources creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1L)
        End Try
    End Sub

    Public Overrides Sub OnClick()
        Try
            ' Re-read on each click so the focus map is the one active now, not the one active
            ' when the command was created.
            m_doc = CType(m_app.Document, IMxDocument)
            m_map = m_doc.FocusMap
            m_activeView = CType(m_map, IActiveView)
            m_mouseCursor = New MouseCursor

            ' Loads the last saved connection string from the MiviBex node of the tool
            ' configuration.
            Dim strConn As String = ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.get_ConfigNodeName("ArcHydroTools.xml"), "MiviBex", "ConnectionString", "", "")

            m_mouseCursor.SetCursor(2)

            ' This connection is opened only to test the string; no data is read through it here.
            Dim connStr As New OleDb.OleDbConnection(strConn)
            Try
                ' open the connection
                m_app.StatusBar.Message(0) = "Trying to connect to database using connection string..."
                connStr.Open()

            Catch ex As Exception
                ' prompt user to select connection
                ApConfigIXDEZO.frmConnection = New frmConnection
                ApConfigIXDEZO.frmConnection.ShowDialog()
                If ApConfigIXDEZO.frmConnection Is Nothing Then
                    ApConfigBasic.ShowMsg("SQL Connection string to the database is not defined in the XML!", MsgBoxStyle.OkOnly, m_caption, False, -1L)
                    Exit Sub
                ElseIf ApConfigIXDEZO.frmConnection.m_cancel Then
                    ApConfigIXDEZO.frmConnection = Nothing
                    Exit Sub
                End If
                Try
                    ' The chosen string gets one more try; if it also fails, the string is shown
                    ' and the method exits without saving it.
                    strConn = ApConfigIXDEZO.frmConnection.cboConnString.Text
                    connStr = New OleDb.OleDbConnection(strConn)
                    m_app.StatusBar.Message(0) = "Trying to connect to database using connection string..."
                    connStr.Open()
                Catch ex1 As Exception
                    ApConfigBasic.ShowMsg("Could not open connection string:" & vbCrLf & _
                            strConn, MsgBoxStyle.Exclamation, m_caption, False, -1L)
                    Exit Sub
                End Try
            End Try
            ' Closed right away because it was opened only to prove the string works.
            connStr.Close()
            ' Saved only after an open has succeeded, so a string that failed is never written
            ' back.
            ApConfigWork.apProgMgr.SetFunctionParam(ApConfig.get_ConfigNodeName("ArcHydroTools.xml"), "MiviBex", "ConnectionString", strConn, "")

            ' An existing dialog is reused, keeping its state between clicks.
            If ApConfigIXDEZO.frmGroupUnGroup Is Nothing Then
                ApConfigIXDEZO.frmGroupUnGroup = New frmGroupUnGroup
            End If

            ApConfigIXDEZO.frmGroupUnGroup.ShowDialog()

        Catch ex As Exception
            ' Clearing the shared reference makes the next click build a new dialog.
            ApConfigIXDEZO.frmGroupUnGroup = Nothing
            ApConfigBasic.ShowMsg("GroupUngroupSources activation failure: " & ex.Message, _
            MsgBoxStyle.Exclamation, "Warning", False, -1L)
            Exit Sub
        End Try

    End Sub

    ''' <summary>
    ''' Always enabled, whatever map or document is open.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return True
        End Get
    End Property

End Class
