' Implements an ArcMap command that rebuilds two deposition tables in an external database through
' OLE DB. It reads a connection string and a cell area from the tool configuration, and it fetches
' SQL text by key from a configuration table. It then drops the total and fraction tables,
' collects the boundary source IDs, and runs the compute-total and compute-fraction queries with
' those IDs excluded. OnCreate must run first to capture the application, which OnClick uses for
' the document, the status bar and the connection dialog. A connection string that opens
' successfully is saved back to the configuration for later runs.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports System.Runtime.InteropServices.Marshal
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.PRIREFEN.ApFramework

Imports System.Data
Imports System.Data.OleDb
Imports System.Windows.Forms
<Guid("7F3853B8-CF12-46FA-A07F-AB7848409AF2"), ClassInterface(ClassInterfaceType.None)> _
Public Class PreprocessDeposition
    Inherits BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "7F3853B8-CF12-46FA-A07F-AB7848409AF2"
    Public Const InterfaceId As String = "4D6C92CA-2A65-4278-81D2-71C1130C075B"
    Public Const EventsId As String = "C7ED89D0-24E7-4E1D-B325-142A554A101F"
#End Region

    ''' <summary>
    ''' Application and map state are captured in OnCreate and refreshed on each click; m_helpTopic
    ''' starts as the caption and becomes a help-file path in OnCreate.
    ''' </summary>
    Dim m_app As IApplication
    Dim m_doc As IMxDocument
    Dim m_map As IMap
    Dim m_activeView As IActiveView
    Dim m_mouseCursor As IMouseCursor
    Dim m_helpTopic As String

#Region "Class Constructor"
    ''' <summary>
    ''' The help topic starts as the caption text so that OnCreate can turn it into a help-file
    ''' path.
    ''' </summary>
    Public Sub New()
        Try
            ' base properties
            m_caption = "Preprocess Deposition"
            m_category = "MiviBex"
            m_message = "Preprocess Deposition"
            m_toolTip = "Preprocess Deposition"
            m_name = "PreprocessDeposition"
            ' set default parameters
            m_helpTopic = m_caption
            m_helpID = 215
        Catch ex As Exception
            MsgBox(ex.Message, vbOKOnly + vbExclamation, "Warning")
        End Try
    End Sub
#End Region

    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            ' Only an ArcMap application hook is kept; for any other hook, m_app stays Nothing.
            If TypeOf hook Is IMxApplication Then
                m_app = hook
                m_doc = m_app.Document
                ' set help system
                m_helpFile = ApConfig.helpFileName
                ' Spaces become underscores under the help-file folder, so the caption "Preprocess
                ' Deposition" gives "::/ARCHYDRO_rtf/Preprocess_Deposition".
                m_helpTopic = "::/ARCHYDRO_rtf/" + Replace(Trim(m_helpTopic), " ", "_")
            End If

        Catch ex As Exception
            ApConfigBasic.ShowMsg(ex.Message, vbExclamation + vbOKOnly, "Warning", False, -1)
        End Try
    End Sub

    Public Overrides Sub OnClick()
        Dim conn As OleDbConnection = Nothing
        Dim comm As OleDbCommand = Nothing
        Dim numRow As Long
        Try
            ' The document and focus map are read again on every click, so the command works on
            ' whichever map is active at that moment.
            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            m_activeView = m_map
            m_mouseCursor = New MouseCursorClass
            m_mouseCursor.SetCursor(2)
            ' The stored connection string is only tried below, and it is replaced through the
            ' connection dialog if opening fails.
            Dim strConnection = ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.get_ConfigNodeName("ArcHydroTools.xml"), "MiviBex", "ConnectionString", "", "")
            ' Every query is looked up by key in this table, and any missing required query stops
            ' the command before a connection is opened.
            Dim tblSQL As ITable = ApConfigIXDEZO.SQLQueryTable
            If tblSQL Is Nothing Then
                ApConfigG.ShowMessage("Configuration table EPASQLString not found.", m_caption, MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, Nothing, False, -1)
                Return
            End If

            Dim StrDropTotal = ApConfigIXDEZO.GetSQLQuery(tblSQL, "DropTotal")
            If StrDropTotal = "" Then
                ApConfigG.ShowMessage("SQL query string to drop deposition total table is not defined in EPASQLString table in ArcHydro Schema Database!", m_caption, MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, Nothing, False, -1)
                Return
            End If

            Dim strDropFraction = ApConfigIXDEZO.GetSQLQuery(tblSQL, "DropFraction")
            If strDropFraction = "" Then
                ApConfigG.ShowMessage("SQL query string to drop deposition fraction table is not defined in EPASQLString table in ArcHydro Schema Database!", m_caption, MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, Nothing, False, -1)
                Return
            End If

            Dim strComputeTotal = ApConfigIXDEZO.GetSQLQuery(tblSQL, "ComputeTotal")
            If strComputeTotal = "" Then
                ApConfigG.ShowMessage("SQL query string to compute total deposition is not defined in EPASQLString table in ArcHydro Schema Database!", m_caption, MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, Nothing, False, -1)
                Return
            End If
            Dim strAreaCell As String
            strAreaCell = ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.get_ConfigNodeName("ArcHydroTools.xml"), "MiviBex", "CellAreaKm2", "", "")
            ' A missing or non-numeric cell area falls back to 144; the value is substituted as
            ' text for the CellArea placeholder in both compute queries.
            If Not IsNumeric(strAreaCell) Then
                strAreaCell = 144
            End If
            strComputeTotal = strComputeTotal.Replace("CellArea", strAreaCell)

            Dim strComputeFraction1 As String = ApConfigIXDEZO.GetSQLQuery(tblSQL, "ComputeFraction1")
            Dim strComputeFraction2 As String = ApConfigIXDEZO.GetSQLQuery(tblSQL, "ComputeFraction2")
            ' The fraction query is stored in two pieces that are joined with a space, and only
            ' when both are blank does the check below stop the command.
            Dim strComputeFraction As String = strComputeFraction1 & " " & strComputeFraction2
            If Trim(strComputeFraction) = "" Then
                ApConfigG.ShowMessage("SQL query string to compute fraction is not defined in EPASQLString table in ArcHydro Schema Database!", m_caption, MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, Nothing, False, -1)
                Return
            End If


            strComputeFraction = strComputeFraction.Replace("CellArea", strAreaCell)
            Dim strSelectBoundary = ApConfigIXDEZO.GetSQLQuery(tblSQL, "SelectBoundaries")
            If strSelectBoundary = "" Then
                ApConfigG.ShowMessage("SQL query string to query boundary sources is not defined in EPASQLString table in ArcHydro Schema Database!", m_caption, MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, Nothing, False, -1)
                Return
            End If

            m_mouseCursor.SetCursor(2)  'Busy cursor

            conn = New OleDbConnection(strConnection)
            ' The first attempt uses the configured string; on failure the user picks or types a
            ' string in the connection form, and cancelling ends the command before any query
            ' runs.
            Try
                m_app.StatusBar.Message(0) = "Trying to connect to database using connection string..."
                conn.Open()
            Catch ex As Exception
                Dim frmConnection As New frmConnection
                ApConfigIXDEZO.frmConnection = frmConnection
                ApConfigIXDEZO.frmConnection.ShowDialog()
                If ApConfigIXDEZO.frmConnection Is Nothing Then
                    ApConfigBasic.ShowMsg("SQL Connection string to the database is not defined in the XML!", MsgBoxStyle.OkOnly, m_caption, False, -1)
                    Return
                End If
                If ApConfigIXDEZO.frmConnection.m_cancel Then
                    ApConfigIXDEZO.frmConnection = Nothing
                    Exit Sub
                Else
                    Try
                        strConnection = frmConnection.cboConnString.Text
                        conn = New OleDbConnection(strConnection)
                        m_app.StatusBar.Message(0) = "Trying to connect to database using connection string..."
                        conn.Open()

                    Catch exept As Exception
                        ApConfigBasic.ShowMsg("Could not open connection string:" & vbCrLf & strConnection, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly,
                        m_caption, False, -1)
                        Exit Sub
                    End Try
                End If

            End Try

            ' The string that actually opened, whether configured or entered in the form, is saved
            ' so that the next run connects directly.
            ApConfigWork.apProgMgr.SetFunctionParam(ApConfig.get_ConfigNodeName("ArcHydroTools.xml"), "MiviBex", "ConnectionString", strConnection, "")

            m_mouseCursor.SetCursor(2)  'Busy cursor
            m_app.StatusBar.Message(0) = "Execute queries..."
            comm = New OleDbCommand(StrDropTotal, conn)
            ' A timeout of zero lets the long-running queries wait without limit.
            comm.CommandTimeout = 0
            ' Drop failures are ignored, so a run on a database where the tables do not exist yet
            ' still goes on to compute them.
            Try
                comm.ExecuteNonQuery()
            Catch ex As Exception

            End Try
            comm = New OleDbCommand(strDropFraction, conn)
            comm.CommandTimeout = 0
            Try
                comm.ExecuteNonQuery()
            Catch ex As Exception

            End Try
            m_mouseCursor.SetCursor(2)  'Busy cursor
            comm = New OleDbCommand(strSelectBoundary, conn)
            comm.CommandTimeout = 0
            Dim drBoundary As OleDbDataReader
            Dim strBoundaryID As String
            Dim val As Object
            Try
                drBoundary = comm.ExecuteReader()

                ' Builds a parenthesised list from the first column, so IDs 3, 7 and 12 give
                ' "(3,7,12)"; numRow marks the first row, which gets the opening parenthesis.
                While (drBoundary.Read())

                    val = drBoundary.GetValue(0)
                    If numRow = 0 Then
                        strBoundaryID = CStr("(" & val)
                    Else
                        strBoundaryID = CStr(strBoundaryID & "," & val)
                    End If

                    numRow = numRow + 1
                End While
                drBoundary.Close()
            Catch ex As Exception
                Throw
            End Try
            '
            If strBoundaryID <> "" Then
                strBoundaryID = strBoundaryID & ")"
            End If

            m_mouseCursor.SetCursor(2)  'Busy cursor
            m_app.StatusBar.Message(0) = "Computing total deposition from all unique sources..."
            strComputeTotal = strComputeTotal.Replace("BoundaryIDString", strBoundaryID)
            ' The total query holds a BoundaryIDString placeholder; with no IDs the placeholder
            ' becomes empty and the NOT IN phrase is removed, so the query covers all sources.
            If strBoundaryID = "" Then strComputeTotal = strComputeTotal.Replace("WHERE Source_ID NOT IN ", "")
            comm = New OleDbCommand(strComputeTotal, conn)
            comm.CommandTimeout = 0
            Dim strError As String = ""
            ' Errors from the two compute queries are collected in strError instead of stopping
            ' the command, so the fraction query still runs if the total query fails.
            Try
                numRow = comm.ExecuteNonQuery()
            Catch ex As Exception
                If strError = "" Then
                    strError = ex.ToString
                Else
                    strError = strError & vbCrLf & ex.ToString
                End If
            End Try
            m_mouseCursor.SetCursor(2)  'Busy cursor
            m_app.StatusBar.Message(0) = "Computing deposition fraction for all unique sources..."
            ' The fraction query does not use a placeholder; the ID list is appended to its end,
            ' and with no IDs its NOT IN phrase is removed so the query is unfiltered.
            strComputeFraction = strComputeFraction & " " & strBoundaryID
            If strBoundaryID = "" Then strComputeFraction = strComputeFraction.Replace("AND ModelResult.Source_ID NOT IN ", "")
            Try
                comm = New OleDbCommand(strComputeFraction, conn)
                comm.CommandTimeout = 0
                numRow = comm.ExecuteNonQuery()
            Catch ex As Exception
                If strError = "" Then
                    strError = ex.ToString
                Else
                    strError = strError & vbCrLf & ex.ToString
                End If
            End Try
            ' Success is reported only when both compute queries ran without error; otherwise the
            ' collected exception texts are shown.
            If strError = "" Then
                MsgBox("Preprocess Deposition operation successfully completed.", MsgBoxStyle.OkOnly, m_caption)
            Else
                MsgBox(strError, MsgBoxStyle.OkOnly, m_caption)
            End If

        Catch ex As Exception
            ApConfigBasic.ShowMsg(ex.Message, vbExclamation + vbOKOnly, "Warning", False, -1)
        Finally
            If Not comm Is Nothing Then
                comm = Nothing
            End If
            ' The connection is closed only if it is still open, whether the command finished,
            ' returned early or failed.
            If Not conn Is Nothing Then
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                    conn = Nothing
                End If
            End If

        End Try

    End Sub
    ''' <summary>
    ''' The command is always enabled, and OnClick checks the configuration and the connection
    ''' itself.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return True
        End Get
    End Property
    Private Sub DisplayTotalWp(ByVal silent As Integer)



    End Sub

End Class
