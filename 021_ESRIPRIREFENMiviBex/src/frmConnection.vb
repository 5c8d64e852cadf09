' Lets the user type an OLE DB connection string and tests it by opening a connection. The string
' is stored in the configuration only after the open succeeds, and only then is the form closed.
' m_cancel starts True and becomes False only on that path, so the caller can read it afterwards
' to tell a saved connection from a cancel or a failure.
Imports ESRI.PRIREFEN.ApFramework.ApConfigWork
Imports System.Data.OleDb

Public Class frmConnection
    Public m_cancel As Boolean = True
    Private m_helptopic As String = "::/ARCHYDRO_rtf/Set_Database_Connection"
    Private Sub frmConnection_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    End Sub
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Try
            Me.txtMessage.Text = ""
            Dim pConn As System.Data.OleDb.OleDbConnection
            Dim szConnectionString As String = Me.cboConnString.Text
            ' A malformed string can throw here, which the outer Catch reports; failures to open
            ' or to save land in the inner Catch.
            pConn = New System.Data.OleDb.OleDbConnection(szConnectionString)
            Me.txtMessage.Text = "Testing connection..."
            Try
                pConn.Open()
                'add to config file
                apProgMgr.SetFunctionParam(ConfigNodeName("ArcHydroTools.xml"), "MiviBex", "ConnectionString", szConnectionString, "")
                pConn.Close()
                m_cancel = False
                Me.txtMessage.Text = ""
                Me.Close()
            Catch ex As Exception
                Me.txtMessage.Text = "Invalid connection string"
                Return
            End Try
        Catch ex As Exception
            Me.txtMessage.Text = "Invalid connection string"
        End Try
    End Sub
    Private Sub btnHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnHelp.Click
        apProgMgr.pUtils.OpenHelpFile(0, AppPath() & helpFileName, m_helptopic, "")
    End Sub
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click

    End Sub
End Class
