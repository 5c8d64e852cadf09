' Names part 013 uses: the local download operation its DownloadTimeSeriesData tool calls
' (ApGetTSData: InitOP, then DownloadData), written from that caller. The result database is a
' copy of the schema database in the work folder; the data cart's items are written into its
' DataCart table through OLE DB (an Access database).
Imports System.IO
Imports System.Xml

Public Class ApHydroOp
    Public Property ProgDebugLevel As Integer
    Private m_sSchemaDir As String = ""
    Private m_sSchemaDB As String = ""
    Private m_sWorkDir As String = ""

    ''' <summary>Sets the schema database (folder and file name) and the work folder.</summary>
    Public Sub InitOP(ByVal sSchemaDir As String, ByVal sSchemaDB As String, ByVal sWorkDir As String)
        m_sSchemaDir = sSchemaDir
        m_sSchemaDB = sSchemaDB
        m_sWorkDir = sWorkDir
    End Sub

    ''' <summary>
    ''' Copies the schema database to a new database in the work folder (its path returned in
    ''' sResultDB) and writes each DataItem of the cart XML into its DataCart table, one column a
    ''' child element. Progress and errors go to message; returns the number of items written.
    ''' </summary>
    Public Function DownloadData(ByVal sCartXML As String, ByRef sResultDB As String, ByVal sLayerName As String, ByVal sWorkDir As String, ByVal bOverwrite As Boolean,
                                 ByVal lIDSeed As Integer, ByVal bIsGDB As Boolean, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel,
                                 ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) As Integer
        Dim nWritten As Integer = 0
        Try
            Dim doc As New XmlDocument
            doc.LoadXml(sCartXML)
            Dim items As XmlNodeList = doc.DocumentElement.ChildNodes
            message.AddMessage(items.Count & " data item(s) in the cart of " & sLayerName & ".")
            Dim sSchema As String = Path.Combine(m_sSchemaDir, m_sSchemaDB)
            Dim sDir As String = If(sWorkDir <> "", sWorkDir, m_sWorkDir)
            Directory.CreateDirectory(sDir)
            sResultDB = Path.Combine(sDir, "DT" & DateTime.Now.ToString("yyyyMMddHHmmss") & Path.GetExtension(m_sSchemaDB))
            File.Copy(sSchema, sResultDB, bOverwrite)
            Using conn As New OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & sResultDB)
                conn.Open()
                Dim id As Integer = lIDSeed
                For Each item As XmlNode In items
                    If trackcancel IsNot Nothing AndAlso Not trackcancel.Continue() Then Exit For
                    Using cmd As OleDb.OleDbCommand = conn.CreateCommand()
                        Dim cols As New List(Of String)
                        cmd.Parameters.AddWithValue("@ID", id)
                        For Each fld As XmlNode In item.ChildNodes
                            cols.Add("[" & XmlConvert.DecodeName(fld.Name).Replace("]", "") & "]")
                            cmd.Parameters.AddWithValue("@p" & cols.Count, fld.InnerText)
                        Next
                        cmd.CommandText = "INSERT INTO DataCart ([ID]" & String.Concat(cols.Select(Function(c) ", " & c)) & ") VALUES (?" & String.Concat(cols.Select(Function(c) ", ?")) & ")"
                        cmd.ExecuteNonQuery()
                    End Using
                    id += 1
                    nWritten += 1
                Next
            End Using
        Catch ex As Exception
            message.AddError(2, "DownloadData: " & ex.Message)
        End Try
        Return nWritten
    End Function
End Class
