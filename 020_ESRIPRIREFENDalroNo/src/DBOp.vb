' Works out a table's column names and the quote character each column's literal values need in
' SQL text. UpdateFieldsQt must run first. It builds the comma-separated Fields list and the
' per-column quote map together, in the table's column order. getQtByName reads that map, and
' NeedUpdate reports whether any column has been recorded yet.
Option Strict Off
Option Explicit On
Public Class DBOp
    Private mFields As String
    Private lFieldQts As Dictionary(Of String, String)
    Public Property Fields() As String
        Get
            Fields = mFields
        End Get
        Set(ByVal Value As String)
            mFields = Value
        End Set
    End Property
    ''' <summary>
    ''' Compares every key without regard to case, so if two keys differ only in case the later one
    ''' wins. Returns "" for unknown names and numeric columns, and also when the map was never
    ''' built, because the Nothing map throws and the error is caught.
    ''' </summary>
    Public Function getQtByName(ByVal sName As String) As String
        Dim sqt As String = ""
        Try
            sName = sName.ToUpper
            For Each itm As String In lFieldQts.Keys
                If itm.ToUpper = sName Then
                    sqt = lFieldQts.Item(itm)
                End If
            Next
        Catch exN As Exception
            sqt = ""
        End Try
        Return sqt
    End Function
    Public ReadOnly Property NeedUpdate() As Boolean
        Get
            NeedUpdate = (mFields = "")
        End Get
    End Property

    Public Function UpdateFieldsQt(ByVal oConn As OleDb.OleDbConnection, ByVal sTableName As String, ByVal bReset As Boolean) As Boolean
        Dim bRet As Boolean
        bRet = True
        Try

            ' Rebuilds only on reset or when no map exists yet; otherwise the cached columns are
            ' kept and True is returned without using the connection. A closed connection is
            ' opened here and left open.
            If (lFieldQts Is Nothing) OrElse (bReset = True) OrElse (lFieldQts.Count = 0) Then
                lFieldQts = New Dictionary(Of String, String)
                mFields = ""
                Dim sDataType As String
                Dim sQt As String
                Dim fieldname As String
                Dim oData As New DataSet
                If oConn.State = ConnectionState.Closed Then
                    oConn.Open()
                End If
                Dim sCmd As String = "SELECT * FROM " & sTableName
                Dim dataAdapter As OleDb.OleDbDataAdapter = New OleDb.OleDbDataAdapter(sCmd, oConn)
                dataAdapter.Fill(oData)
                Dim seriesInfoTbl As DataTable
                seriesInfoTbl = oData.Tables(0)
                For Each Col As DataColumn In seriesInfoTbl.Columns
                    fieldname = Col.ColumnName
                    If mFields = "" Then
                        mFields = fieldname
                    Else
                        mFields = mFields & "," & fieldname
                    End If
                    sDataType = Col.DataType.Name
                    ' Example: columns ID (Int32) and Name (String) give Fields "ID,Name", with ID
                    ' mapped to "" and Name to "'". Any exception returns False and can leave the
                    ' map and Fields partly filled.
                    If (sDataType = "String") OrElse (sDataType = "DateTime") OrElse (sDataType = "Boolean") Then
                        sQt = "'"
                    Else
                        sQt = ""
                    End If
                    lFieldQts.Add(fieldname, sQt)
                Next
            End If
        Catch ex As Exception
            bRet = False
        End Try
        Return bRet
    End Function
End Class
