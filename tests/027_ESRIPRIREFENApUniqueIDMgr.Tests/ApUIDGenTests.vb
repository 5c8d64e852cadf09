Imports System.Data.Common
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading.Tasks
Imports ESRI.PRIREFEN.ApUniqueIDMgr

' ApUIDGen keeps its settings in ApConfigUID's Shared fields, so these tests stay in one class (run one
' after another) and each sets what it uses.
Public Class ApUIDGenTests
    Private Const Factory As String = "System.Data.SQLite"

    Private Shared Function Exec(conn As String, sql As String, Optional lastId As Integer = 0) As Object
        Using c As DbConnection = DbProviderFactories.GetFactory(Factory).CreateConnection()
            c.ConnectionString = conn
            c.Open()
            Using cmd As DbCommand = c.CreateCommand()
                cmd.CommandText = sql
                If sql.Contains("@last") Then
                    Dim p As DbParameter = cmd.CreateParameter()
                    p.ParameterName = "@last" : p.Value = lastId
                    cmd.Parameters.Add(p)
                End If
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    ' A counter table APUNIQUEID(IDNAME, LASTID) holding HYDROID at lastId.
    Private Shared Function NewCounterDb(lastId As Integer) As String
        Dim conn As String = "Data Source=" & IO.Path.Combine(IO.Path.GetTempPath(), "uid_" & Guid.NewGuid().ToString("N") & ".db")
        Exec(conn, "CREATE TABLE APUNIQUEID (IDNAME TEXT, LASTID INTEGER)")
        Exec(conn, "INSERT INTO APUNIQUEID (IDNAME, LASTID) VALUES ('HYDROID', @last)", lastId)
        Return conn
    End Function

    Private Shared Function LastId(conn As String) As Long
        Return Convert.ToInt64(Exec(conn, "SELECT LASTID FROM APUNIQUEID WHERE IDNAME = 'HYDROID'"))
    End Function

    Private Shared Function NewGen(conn As String) As ApUIDGen
        Dim g As New ApUIDGen
        g.UniqueIDWSURL = ""
        g.DBFactory = Factory
        g.DBConnString = conn
        Return g
    End Function

    <Fact>
    Public Sub GetNextID_HandsOutSuccessiveIDsFromTheCounterTable()
        Dim conn As String = NewCounterDb(100)
        Dim g As ApUIDGen = NewGen(conn)
        Assert.Equal(101, g.GetNextID())
        Assert.Equal(102, g.GetNextID("HYDROID"))
        Dim ids(0) As Integer
        Assert.Equal(105, g.GetNextID("HYDROID", 3, ids))
        Assert.Equal(New Integer() {103, 104, 105}, ids)
        Assert.Equal(105L, LastId(conn))
    End Sub

    <Fact>
    Public Sub GetNextID_UnknownIDName_ReturnsMinusOneAndLeavesTheCounter()
        Dim conn As String = NewCounterDb(7)
        Assert.Equal(-1, NewGen(conn).GetNextID("NOSUCHID"))
        Assert.Equal(7L, LastId(conn))
    End Sub

    <Fact>
    Public Sub GetNextID_WithAWebServiceURL_TakesTheIDsFromTheService()
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim port As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Dim queries As New List(Of String)
        ' The service answers as GetNextIDWSJS parses: the ID is the value of the fourth key, last in
        ' the object.
        Dim server As Task = Task.Run(
            Sub()
                Dim last As Integer = 500
                For i As Integer = 1 To 2
                    Dim ctx As HttpListenerContext = listener.GetContext()
                    Dim n As Integer = CInt(If(ctx.Request.QueryString("nRecs"), "1"))
                    queries.Add(ctx.Request.Url.Query)
                    last += n
                    Dim body As Byte() = Text.Encoding.UTF8.GetBytes(
                        "{""IDName"":""HYDROID"",""nRecs"":" & n & ",""Status"":""OK"",""LastID"":" & last & "}")
                    ctx.Response.ContentType = "application/json"
                    ctx.Response.OutputStream.Write(body, 0, body.Length)
                    ctx.Response.Close()
                Next
            End Sub)
        Dim g As New ApUIDGen
        Try
            g.UniqueIDWSURL = "http://127.0.0.1:" & port & "/GetNextID.jsp?IDName=HYDROID"
            Assert.Equal(501, g.GetNextID("HYDROID"))
            Assert.Equal(506, g.GetNextID("HYDROID", 5))
            Assert.True(server.Wait(10000))
            Assert.Contains("nRecs=5", queries(1))
        Finally
            g.UniqueIDWSURL = ""
            listener.Close()
        End Try
    End Sub
End Class
