Option Strict Off
Option Explicit On

Imports System.Data.Common

Imports ESRI.ArcGIS.Geodatabase
Imports System.Net

''' <summary>
''' The three GUIDs identify the class and its interfaces to COM clients. Changing them breaks
''' clients registered against the current values.
''' </summary>
<ComClass(ApUIDGen.ClassId, ApUIDGen.InterfaceId, ApUIDGen.EventsId)> _
Public Class ApUIDGen

    '******************************************************************************************************************************************************************
    '––– Implements the Class Factories for the default (empty) constructor.
    '––– This is required to create your COM object.
    '––– DO NOT MODIFY CODE WITHIN THIS REGION!
#Region " COM Registration / Unregistration Code "
    Public Const ClassId As String = "9c80309d-7737-492b-bd9f-1452cd0ce787"
    Public Const InterfaceId As String = "3741d3b8-c234-4d6e-90b8-3555d0263e6d"
    Public Const EventsId As String = "751ae780-0139-4750-b673-9c453919679f"

    ''' <summary>
    ''' COM creates the object through this public parameterless constructor.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub
#End Region
    '********************************************************************************************************************************************


    ''' <summary>
    ''' Get the next integer ID of the ApLib.ApConfigUID.FDV_HYDROID field (default) of the ApLib.ApConfigUID.TB_UNIQUEID table (default)
    ''' </summary>
    ''' <returns>Long integer value. -1 if any errors</returns>
    ''' <remarks>Using the factory class name and connection string from config_unid.xml for DBConnection</remarks>
    Public Function GetNextID() As Integer
        ' Advances the FDV_HYDROID counter by one and returns the new ID.
        Return GetNextID(ApConfigUID.FDV_HYDROID)
    End Function
    ''' <summary>
    ''' Get the next integer ID of an ID field in TB_UniqueID 
    ''' </summary>
    ''' <param name="IDName">ID Field name in the TB_UniqueID assigned from tb_layerkey.xlsx </param>
    ''' <returns>Long integer value. -1 if any errors</returns>
    ''' <remarks>Using the factory class name and connection string from config_unid.xml for DBConnection</remarks>
    Public Function GetNextID(ByVal IDName As String) As Integer
        Return GetNextID(IDName, 1)
    End Function
    ''' <summary>
    ''' Get the next integer ID of an ID field and update the last ID +Increment value in TB_UniqueID
    ''' </summary>
    ''' <param name="IDName">ID Field name in the TB_UniqueID assigned from tb_layerkey.xlsx </param>
    ''' <param name="Increment">Increment of the number to advance the ID </param>
    ''' <returns>Long integer value. -1 if any errors</returns>
    ''' <remarks>Using the factory class name and connection string from config_unid.xml for DBConnection</remarks>
    Public Function GetNextID(ByVal IDName As String, ByVal Increment As Integer) As Integer


        ' Passing Nothing for IDs means no array is returned.
        Return GetNextID(IDName, Increment, Nothing)
    End Function
    ''' <summary>
    ''' Get the next integer ID of an ID field and update the last id value by increment value in TB_UniqueID
    ''' </summary>
    ''' <param name="IDName">ID Field name in the TB_UniqueID assigned from tb_layerkey.xlsx </param>
    ''' <param name="Increment">Increment of the number to advance the ID </param>
    ''' <param name="sConn">Database Connection string for the datasource specified from the Parameter sDBFactoryType </param>
    ''' <param name="sDBFactoryType">Factory class name for the database to present sConn (e.g."System.Data.SqlClient" for MS SQL Server DBs)</param>
    ''' <returns>Long integer value. -1 if any errors</returns>
    ''' <remarks>Using the providing DBFactory and DBConnectionString instead of the factory class name and connection string from config_unid.xml for DBConnection </remarks>
    Public Function GetNextID(ByVal IDName As String, ByVal Increment As Integer, ByVal sConn As String, ByVal sDBFactoryType As String) As Integer

        Return GetNextID(IDName, Increment, Nothing, sConn, sDBFactoryType)
    End Function


    ''' <summary>
    ''' Get the next integer ID from UniqueID WebService with JSON format output 
    ''' </summary>
    ''' <param name="sURL">Unique ID WebService URL</param>
    ''' <returns>Long integer value. Negative value if any errors</returns>
    ''' <remarks></remarks>
    Public Function GetNextIDWSJS(ByVal sURL As String, Optional ByVal nRecs As Integer = 1) As Integer
        Dim wc As WebClient = Nothing
        GetNextIDWSJS = -1
        Try
            wc = New WebClient

            ' The count is joined with "&", so sURL must already carry a query string. A single ID
            ' sends the URL unchanged.
            If nRecs > 1 Then sURL = sURL & "&nRecs=" & nRecs
            ' The ID is read as the text after the fourth colon, up to the next closing brace. The
            ' response must keep the same keys in the same order. Any other shape fails the
            ' conversion and the call returns -1505.
            GetNextIDWSJS = CInt(wc.DownloadString(sURL).Split(":")(4).Split("}")(0))
        Catch ex As Exception
            ' -1505 tells a web service failure apart from the -1 default.
            GetNextIDWSJS = -1505
        Finally
            If wc IsNot Nothing Then
                wc.Dispose()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Get the next integer ID of an ID field and update the last id value by increment value in TB_UniqueID
    ''' </summary>
    ''' <param name="IDName">ID Field name in the TB_UniqueID assigned from tb_layerkey.xlsx </param>
    ''' <param name="Increment">Increment of the number to advance the ID </param>
    ''' <param name="IDs">Reference to an LongInt(n) options array to receive the list of IDs </param>
    ''' <param name="sConn">Database Connection string for the datasource specified from the Parameter sDBFactoryType </param>
    ''' <param name="sDBFactoryType">Factory class name for the database to present sConn (e.g."System.Data.SqlClient" for MS SQL Server DBs)</param>
    ''' <returns>The last ID value. Using IDs(0) as the first ID value. -1 if any errors</returns>
    ''' <remarks>Using the providing DBFactory and DBConnectionString instead of the factory class name and connection string from config_unid.xml for DBConnection </remarks>
    Public Function GetNextID(ByVal IDName As String, ByVal Increment As Integer, ByRef IDs() As Integer, _
                              Optional ByVal sConn As String = "", Optional ByVal sDBFactoryType As String = "") As Integer
        '20170328 Add functionality to get unique id by call WS (in JSon format) 
        Dim dtStart As Long = Date.Now.Ticks

        GetNextID = -1
        Dim DBFactory As DbProviderFactory = Nothing
        Dim DBConn As DbConnection = Nothing
        Dim DBCmd As DbCommand = Nothing


        Try
            ' A web service URL beginning with "http" takes priority over any connection string or
            ' factory passed in.
            If UniqueIDWSURL <> "" AndAlso UniqueIDWSURL.ToLower.StartsWith("http") Then
                GetNextID = GetNextIDWSJS(UniqueIDWSURL, Increment)
            Else
                ' If either value is empty, both are replaced from ApConfigUID. A caller's
                ' connection string is never combined with the configured factory.
                If sConn = "" Or sDBFactoryType = "" Then
                    sConn = ApConfigUID.DBConnString
                    sDBFactoryType = ApConfigUID.DBFactory
                End If
                If sConn <> "" AndAlso sDBFactoryType <> "" Then
                    DBFactory = DbProviderFactories.GetFactory(sDBFactoryType)
                    DBConn = DBFactory.CreateConnection()
                    DBConn.ConnectionString = sConn
                    DBConn.Open()
                    DBCmd = DBFactory.CreateCommand
                    DBCmd.CommandType = CommandType.Text
                    DBCmd.Connection = DBConn
                    ' The count checks that the counter row exists. With no row, nothing is
                    ' created or updated and the result stays -1.
                    DBCmd.CommandText = "SELECT Count(" & ApConfigUID.FD_LASTID & ") FROM " & ApConfigUID.TB_UNIQUEID & " WHERE " & ApConfigUID.FD_IDNAME & "='" & Replace(IDName, "'", "''") & "'"
                    ' Count comes back as Int32, Int64 or Decimal depending on the provider.
                    ' Convert.ToInt64 accepts each of them before the value is narrowed to
                    ' Integer.
                    Dim i As Integer = CInt(Convert.ToInt64(DBCmd.ExecuteScalar()))

                    If i > 0 Then
                        DBCmd.Transaction = DBConn.BeginTransaction()
                        DBCmd.CommandText = "UPDATE " & ApConfigUID.TB_UNIQUEID & " SET " & ApConfigUID.FD_LASTID & "=" & ApConfigUID.FD_LASTID & "+@INCREMENT WHERE " & ApConfigUID.FD_IDNAME & "=@IDNAME"
                        Dim pIncrement As DbParameter = DBCmd.CreateParameter()
                        pIncrement.ParameterName = "@INCREMENT"
                        pIncrement.Value = Increment
                        DBCmd.Parameters.Add(pIncrement)
                        Dim pIDName As DbParameter = DBCmd.CreateParameter()
                        pIDName.ParameterName = "@IDNAME"
                        pIDName.Value = IDName
                        DBCmd.Parameters.Add(pIDName)
                        DBCmd.ExecuteNonQuery()
                        DBCmd.Parameters.Clear()
                        DBCmd.CommandText = "SELECT " & ApConfigUID.FD_LASTID & " FROM " & ApConfigUID.TB_UNIQUEID & " WHERE " & ApConfigUID.FD_IDNAME & "='" & Replace(IDName, "'", "''") & "'"
                        ' Under Option Strict Off the scalar is converted implicitly. A NULL last
                        ' ID cannot become an Integer and ends in the -138 path.
                        i = DBCmd.ExecuteScalar()
                        ' Example: a stored last ID of 100 with Increment 5 stores and returns
                        ' 105, and the caller owns IDs 101 through 105.
                        GetNextID = i
                        DBCmd.Transaction.Commit()
                    End If
                End If
            End If
            ' Failures return zero or a negative code, and IDs then stays as passed.
            If GetNextID > 0 Then
                Try
                    ' TypeOf is False for Nothing, so the overloads that pass Nothing get the ID
                    ' back but no array.
                    If TypeOf IDs Is Array Then
                        ReDim IDs(Increment - 1)
                        For i As Integer = 0 To Increment - 1
                            ' IDs(0) is the first ID of the block. With Increment 3 and a result
                            ' of 12, the array holds 10, 11, 12.
                            IDs(i) = GetNextID - (Increment - 1 - i)
                        Next
                    End If
                Catch ex As Exception
                    ' The counter has already been advanced and stored, so an array failure is
                    ' only logged and the ID is still returned.
                    Write2Log(Me.GetType.ToString & "-133:" & ex.Message, , , True)
                End Try
            End If

        Catch ex As Exception
            ' Any failure to connect, query or update returns -138 and logs the configured table
            ' and field names.
            GetNextID = -138
            ApConfigBasic.write2Log("GetNextID:" & ex.Message & ", " & ex.StackTrace)
            ApConfigBasic.write2Log("ApConfigUID.TB_UNIQUEID=" & ApConfigUID.TB_UNIQUEID & ",ApConfigUID.FD_LASTID=" & ApConfigUID.FD_LASTID & ",ApConfigUID.TB_UNIQUEID=" & ApConfigUID.TB_UNIQUEID)
        Finally
            If DBCmd IsNot Nothing Then
                DBCmd.Dispose()
                DBCmd = Nothing
            End If
            If DBConn IsNot Nothing Then
                If DBConn.State = ConnectionState.Open Or _
                    DBConn.State = ConnectionState.Connecting Or _
                    DBConn.State = ConnectionState.Executing Or _
                    DBConn.State = ConnectionState.Fetching Then
                    DBConn.Close()
                    DBConn.Dispose()
                    DBConn = Nothing
                End If
            End If
            If DBFactory IsNot Nothing Then
                DBFactory = Nothing
            End If
            ' Bit 1 of DebugLevel logs the time elapsed since dtStart.
            If (ApConfigUID.DebugLevel And 1) = 1 Then
                ApConfigBasic.write2Log("GetNextID:", False, dtStart)
            End If

        End Try
    End Function
    ''' <summary>
    ''' Get the Current DateTime integer value
    ''' </summary>
    ''' <param name="sMsg">Message string to be output to the logfile. If empty, the DateTime integer value is returned without updating the log file</param>
    ''' <param name="bAddTime">TRUE if to add the TicksTime value since nTime or BOF</param>
    ''' <param name="nTime">Ticks DateTime value. -1 as default</param>
    ''' <param name="bTimeBeforeMsg">TRUE if the time value is before the message text. Default is TRUE</param>
    ''' <returns>Ticks DateTime integer to be used for calculate the period since this last call. Added since Version 1.0</returns>
    ''' <remarks>Added since Version 1.0</remarks>
    Public Function Write2Log(ByVal sMsg As String, Optional ByVal bAddTime As Boolean = False, _
                            Optional ByVal nTime As Long = -1, _
                            Optional ByVal bTimeBeforeMsg As Boolean = True) As Long
        Return ApConfigBasic.write2Log(sMsg, bAddTime, nTime, bTimeBeforeMsg)
    End Function
    ''' <summary>
    ''' Unique ID WebServer URL. Default as "". Assign to the GetNextID.jsp URL of the Unique ID web service
    ''' </summary>
    ''' <value>Copied to ApLib.ApConfigUID.uniqueIDWSURL</value>
    ''' <returns>ApLib.ApConfigUID.uniqueIDWSURL value</returns>
    ''' <remarks></remarks>
    Public Property UniqueIDWSURL() As String
        Get
            Return ApConfigUID.UniqueIDWSURL
        End Get
        Set(ByVal value As String)
            ' The value is kept in ApConfigUID, not in this instance, and is read by every
            ' GetNextID and GetUniqueIDWK call.
            ApConfigUID.UniqueIDWSURL = value
        End Set
    End Property
    ''' <summary>
    ''' Database Connection string. Default as "". Assign to "server=servername;database=dbname;user id=uid;password=pwd"
    ''' </summary>
    ''' <value>Copied to ApLib.ApConfigUID.DBConnString</value>
    ''' <returns>ApLib.ApConfigUID.DBConnString value</returns>
    ''' <remarks></remarks>
    Public Property DBConnString() As String
        Get
            Return ApConfigUID.DBConnString
        End Get
        Set(ByVal value As String)
            ' Kept in ApConfigUID. GetUniqueIDWK falls back to it when no connection string is
            ' passed.
            ApConfigUID.dbConnString = value
        End Set
    End Property
    ''' <summary>
    ''' Factory class name for the DBConnString. Default as "". Assign to "System.Data.SqlClient" for MS SQL Server DB
    ''' </summary>
    ''' <value>Copied to ApLib.ApConfigUID.DBFactory</value>
    ''' <returns>ApLib.ApConfigUID.DBFactory value</returns>
    ''' <remarks></remarks>
    Public Property DBFactory() As String
        Get
            Return ApConfigUID.DBFactory
        End Get
        Set(ByVal value As String)
            ' Kept in ApConfigUID and used together with DBConnString.
            ApConfigUID.dbFactory = value
        End Set
    End Property
    ''' <summary>
    ''' Name of the Layer Key Table. DBA must make sure the dataset is accessed. For FileGDB, MDB or ShapeFiles located in the same folder of DBConnection
    ''' </summary>
    ''' <value></value>
    ''' <returns>LAYERKEYTABLE constant for the Layer Key Table name</returns>
    ''' <remarks>This table is present in the Layer Key Excel Spreadsheet, contains the layername and the ID Field name for the GetNextID and GetUniqueIDs methods</remarks>
    Public ReadOnly Property TB_LayerKey() As String
        Get
            ' The same literal is used directly in GetUniqueIDWK and LayerKeyTableName, so change
            ' them together.
            Return "LAYERKEYTABLE"
        End Get
    End Property
    ''' <summary>
    ''' Field name for the Layer Key value Field in the TB_LayerKey table
    ''' </summary>
    ''' <value></value>
    ''' <returns>LAYERKEY constant for the Field name for the Layer Key value Field in the TB_LayerKey table </returns>
    ''' <remarks>This field is present in the Layer Key Excel Spreadsheet, contains the ID Field name for the GetNextID and GetUniqueIDs methods from the layername value field </remarks>
    Public ReadOnly Property FD_LayerKey() As String
        Get
            ' The same literal is searched for directly in GetIDName.
            Return "LAYERKEY"
        End Get
    End Property
    ''' <summary>
    ''' Name of the Unique ID table
    ''' </summary>
    ''' <value>Copied to ApLib.ApConfigUID.TB_UNIQUEID</value>
    ''' <returns>ApLib.ApConfigUID.TB_UNIQUEID value</returns>
    ''' <remarks></remarks>
    Public Property TB_UniqueID() As String
        Get
            Return ApConfigUID.TB_UNIQUEID
        End Get
        Set(ByVal value As String)
            ApConfigUID.TB_UNIQUEID = value
        End Set
    End Property

    ''' <summary>
    ''' The ID Field name in the TB_UniqeID
    ''' </summary>
    ''' <value>Copied to ApLib.ApConfigUID.FD_IDNAME</value>
    ''' <returns>ApLib.ApConfigUID.FD_IDNAME value</returns>
    ''' <remarks></remarks>
    Public Property FD_IDName() As String
        Get
            Return ApConfigUID.FD_IDNAME
        End Get
        Set(ByVal value As String)
            ApConfigUID.FD_IDNAME = value
        End Set
    End Property

    ''' <summary>
    ''' The Last NextID value Field name in the TB_UniqeID
    ''' </summary>
    ''' <value>Copied to ApLib.ApConfigUID.FD_LASTID</value>
    ''' <returns>ApLib.ApConfigUID.FD_LASTID value</returns>
    ''' <remarks></remarks>
    Public Property FD_LastID() As String
        Get
            Return ApConfigUID.FD_LASTID
        End Get
        Set(ByVal value As String)
            ApConfigUID.FD_LASTID = value
        End Set
    End Property

    ''' <summary>
    ''' Get the next integer ID of the ApLib.ApConfigUID.FDV_HYDROID field (default) of the ApLib.ApConfigUID.TB_UNIQUEID table (default)
    ''' </summary>
    ''' <param name="pWorkspace">DBWorkspace to locate the TB_UNIQUEID table</param>
    ''' <returns>Long integer value. negative value if any errors</returns>
    ''' <remarks> Adding the Workspace parameter and call the GetNextID function </remarks>
    Public Function GetNextID(ByVal pWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace) As Integer
        ' Advances the FDV_HYDROID counter in this workspace by one.
        Return GetNextID(pWorkspace, ApConfigUID.FDV_HYDROID)
    End Function
    ''' <summary>
    ''' Get the next integer ID of an ID field in TB_UniqueID 
    ''' </summary>
    ''' <param name="pWorkspace">DBWorkspace to locate the TB_UNIQUEID table</param>
    ''' <param name="IDName">ID Field name in the TB_UniqueID assigned from tb_layerkey.xlsx </param>
    ''' <returns>Long integer value. negative value if any errors</returns>
    ''' <remarks>Adding the Workspace parameter and call the GetNextID function </remarks>
    Public Function GetNextID(ByVal pWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace, ByVal IDName As String) As Integer
        Return GetNextID(pWorkspace, IDName, 1)
    End Function
    ''' <summary>
    ''' Get the next integer ID of an ID field and update the last ID +Increment value in TB_UniqueID
    ''' </summary>
    ''' <param name="pWorkspace">DBWorkspace to locate the TB_UNIQUEID table</param>
    ''' <param name="IDName">ID Field name in the TB_UniqueID assigned from tb_layerkey.xlsx </param>
    ''' <param name="Increment">Increment number to advance the ID </param>
    ''' <returns>Long integer value. negative value if any errors</returns>
    ''' <remarks>Adding the Workspace parameter and call the GetNextID function </remarks>
    Public Function GetNextID(ByVal pWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace, ByVal IDName As String, ByVal Increment As Integer) As Integer


        ' Passing Nothing for IDs still yields an array, because the workspace overload replaces
        ' it.
        Return GetNextID(pWorkspace, IDName, Increment, Nothing)
    End Function
    ''' <summary>
    ''' Get the next integer ID of an ID field and update the last id value by increment value in TB_UniqueID
    ''' </summary>
    ''' <param name="pWorkspace">DBWorkspace to locate the TB_UNIQUEID table</param>
    ''' <param name="IDName">ID Field name in the TB_UniqueID assigned from tb_layerkey.xlsx </param>
    ''' <param name="Increment">Increment number to advance the ID </param>
    ''' <param name="IDs">Reference to an Integer(n) array to receive the list of IDs </param>
    ''' <returns>The last ID value. Using IDs(0) as the first ID value. negative value if any errors</returns>
    ''' <remarks>Adding the Workspace parameter and update the IDs array to get the bunch of IDs at once</remarks>
    Public Function GetNextID(ByVal pWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace, ByVal IDName As String, _
                              ByVal Increment As Integer, _
                              ByRef IDs() As Integer) As Integer

        Dim dtStart As Long = Date.Now.Ticks

        GetNextID = -1
        Dim pTable As ESRI.ArcGIS.Geodatabase.ITable = Nothing
        Dim pQFilter As ESRI.ArcGIS.Geodatabase.IQueryFilter = Nothing
        Dim pFWS As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace

        Dim pRow As ESRI.ArcGIS.Geodatabase.IRow = Nothing
        Dim pCursor As ESRI.ArcGIS.Geodatabase.ICursor = Nothing
        Dim i, j As Integer
        Dim sUcase, sPathName As String

        Try
            pFWS = pWorkspace
            sUcase = "UPPER("
            ' A personal geodatabase (.mdb) takes Access SQL, whose upper-case function is UCASE;
            ' other workspaces use UPPER. The column is upper-cased and compared with
            ' IDName.ToUpper, so the match ignores case.
            If pWorkspace.Type = ESRI.ArcGIS.Geodatabase.esriWorkspaceType.esriLocalDatabaseWorkspace Then
                sPathName = pWorkspace.PathName
                If UCase(ApConfigBasic.GetFileExtension(sPathName)) = ".MDB" Then sUcase = "UCASE("
            End If
            pTable = ApConfigUID.OpenTableByName(pWorkspace, ApConfigUID.TB_UNIQUEID)
            i = pTable.Fields.FindField(ApConfigUID.FD_LASTID)
            ' Without the last-ID field, the table is left untouched and -1 is returned.
            If i >= 0 Then
                pQFilter = New ESRI.ArcGIS.Geodatabase.QueryFilterClass
                pQFilter.WhereClause = sUcase & ApConfigUID.FD_IDNAME & ")='" & Replace(IDName.ToUpper, "'", "''") & "'"
                pCursor = pTable.Search(pQFilter, False)
                pRow = pCursor.NextRow
                If pRow Is Nothing Then
                    ' With no row for IDName, the shared FDV_HYDROID counter is advanced instead.
                    ' Its value is neither upper-cased nor quote-escaped, so it matches the
                    ' upper-cased column only when it is held in upper case.
                    pQFilter.WhereClause = sUcase & ApConfigUID.FD_IDNAME & ")='" & ApConfigUID.FDV_HYDROID & "'"
                    ' The first cursor is released before the second search, so it is not held
                    ' open until garbage collection.
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                    pCursor = Nothing
                    pCursor = pTable.Search(pQFilter, False)
                    pRow = pCursor.NextRow
                End If
                If pRow IsNot Nothing Then
                    ' A last ID that does not parse as an Integer returns -100 and leaves the row
                    ' unchanged.
                    If Integer.TryParse(pRow.Value(i), GetNextID) Then
                        GetNextID = GetNextID + Increment
                        pRow.Value(i) = GetNextID
                        pRow.Store()
                        ' Unlike the connection-string overload, a Nothing IDs is replaced here.
                        ' This overload therefore always returns the block in IDs.
                        If IDs Is Nothing Then IDs = New Integer() {Increment - 1}
                        If IDs IsNot Nothing Then
                            ReDim IDs(Increment - 1)
                            For j = 0 To Increment - 1
                                IDs(j) = GetNextID - (Increment - 1 - j)
                            Next
                        End If
                    Else
                        GetNextID = -100
                    End If
                Else
                    ' Neither IDName nor the FDV_HYDROID fallback has a row in the unique ID
                    ' table.
                    GetNextID = -279
                End If
            End If
        Catch ex As Exception
            ' Any exception, including a failed Store, returns -281 and logs the configured table
            ' and field names.
            GetNextID = -281
            ApConfigBasic.write2Log("GetNextID:" & ex.Message & ", " & ex.StackTrace)
            ApConfigBasic.write2Log("ApConfigUID.TB_UNIQUEID=" & ApConfigUID.TB_UNIQUEID & ",ApConfigUID.FD_LASTID=" & ApConfigUID.FD_LASTID & ",ApConfigUID.TB_UNIQUEID=" & ApConfigUID.TB_UNIQUEID)
        Finally
            If pCursor IsNot Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
            If pRow IsNot Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pRow)
                pRow = Nothing
            End If
            If pQFilter IsNot Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pQFilter)
                pQFilter = Nothing
            End If
            If pTable IsNot Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pTable)
                pTable = Nothing
            End If
            If (ApConfigUID.DebugLevel And 1) = 1 Then
                ApConfigBasic.write2Log("GetNextID:", False, dtStart)
            End If


        End Try
    End Function
    ''' <summary>
    ''' Update the LastID value by nRecs in the Unique_ID table and getting the nRecs number of ID values starting with LastID+1 to LastID+nRecs
    ''' </summary>
    ''' <param name="LayerName">The LayerName string. Using the ShortFeatureClassName as default to locate the ID Field name in the TB_LayerKey Table</param>
    ''' <param name="pTable">The dataset (Table, FeatureClass or FeatureLayer) to tap the WorkspaceInfo for locating the LayerKeyTable and Unique_ID table</param>
    ''' <param name="nRecs">Integer value of the number of Records to advance the LastID value in the Unique_ID table</param>
    ''' <param name="dArray">Reference to Double Array to hold all UniqueIDs. The indexes will be 0,1,...,nRecs-1. The LastID value will be UniqueIDs(nRecs - 1)</param>
    ''' <param name="IDFldName">Optional field name value to be used as the IDName if it is not an empty string </param>
    ''' <param name="sDBConn">Optional string of the DBConnection string to connect to the TB_UniqueID and LayerKey table located an non-geodatabase datasource</param>
    ''' <param name="sDBFactory">Optional string of the DBFactory to connect to the TB_UniqueID and LayerKey table located an non-geodatabase datasource</param>
    ''' <returns>The LastID + nRecs value. negative value if any errors</returns>
    ''' <remarks>Calling the GetUniqueID to implement the functions</remarks>
    Public Function GetUniqueIDs(ByVal LayerName As String, ByVal pTable As ITable, ByVal nRecs As Integer, ByRef dArray() As Double, _
                                Optional ByVal IDFldName As String = "HYDROID", _
                                Optional ByVal sDBConn As String = "", Optional ByVal sDBFactory As String = "") As Double
        'pTable must be a table, feature class or feature layer

        Try

            ' IDFldName defaults to the literal "HYDROID" here, not to ApConfigUID.FDV_HYDROID.
            GetUniqueIDs = GetUniqueID(LayerName, IDFldName, pTable, nRecs, sDBConn, sDBFactory)
            ' A result of 0 from a newly initialised counter, or any error code, fills no array.
            If GetUniqueIDs > 0 Then
                Try
                    ReDim dArray(nRecs - 1)
                    For i As Integer = 0 To nRecs - 1
                        ' Example: nRecs 4 and a result of 20 give 17, 18, 19, 20. The last
                        ' element always equals the return value.
                        dArray(i) = GetUniqueIDs - (nRecs - 1 - i)
                    Next
                Catch ex As Exception
                    Write2Log("GetUniqueIDs: " & ex.Message)
                    GetUniqueIDs = -336
                End Try
            End If

        Catch ex As Exception
            Write2Log("GetUniqueIDs: " & ex.Message)
            GetUniqueIDs = -341
        End Try
    End Function
    ''' <summary>
    ''' Update the LastID value by nRecs in the Unique_ID table and return the LastID+nRecs value. 
    ''' </summary>
    ''' <param name="LayerName">The LayerName string. Using the ShortFeatureClassName as default to locate the ID Field name in the TB_LayerKey Table</param>
    ''' <param name="IDFLDName">The ID Field value if known.</param>
    ''' <param name="pTable">The dataset (Table, FeatureClass or FeatureLayer) to tap the WorkspaceInfo for locating the LayerKeyTable and Unique_ID table</param>
    ''' <param name="nRecs">Optional integer value of the number of Records to advance the LastID value in the Unique_ID table</param>
    ''' <param name="sDBConn">Optional string of the DBConnection string to connect to the TB_UniqueID and LayerKey table located an non-geodatabase datasource</param>
    ''' <param name="sDBFactory">Optional string of the DBFactory to connect to the TB_UniqueID and LayerKey table located an non-geodatabase datasource</param>
    ''' <returns> The LastID + nRecs value. negative value if any errors</returns>
    ''' <remarks>Calling the GetUniqueWK function to implement the functions</remarks>
    Public Function GetUniqueID(ByVal LayerName As String, ByVal IDFLDName As String, ByVal pTable As ITable, _
                                Optional ByVal nRecs As Integer = 1, _
                                Optional ByVal sDBConn As String = "", Optional ByVal sDBFactory As String = "") As Double
        Return GetUniqueIDWK(LayerName, IDFLDName, pTable, nRecs, sDBConn, sDBFactory)
    End Function
    ''' <summary>
    ''' Update the LastID value by nRecs in the Unique_ID table and return the LastID+nRecs value. 
    ''' </summary>
    ''' <param name="LayerName">The LayerName string. Using the ShortFeatureClassName as default to locate the ID Field name in the TB_LayerKey Table</param>
    ''' <param name="pTable">The dataset (Table, FeatureClass or FeatureLayer) to tap the WorkspaceInfo for locating the LayerKeyTable and Unique_ID table</param>
    ''' <param name="nRecs">Optional integer value of the number of Records to advance the LastID value in the Unique_ID table</param>
    ''' <param name="sDBConn">Optional string of the DBConnection string to connect to the TB_UniqueID and LayerKey table located an non-geodatabase datasource</param>
    ''' <param name="sDBFactory">Optional string of the DBFactory to connect to the TB_UniqueID and LayerKey table located an non-geodatabase datasource</param>
    ''' <returns>The LastID + nRecs value. negative value if any errors</returns>
    ''' <remarks>Calling the GetUniqueWK function to implement the functions</remarks>
    Public Function GetUniqueID(ByVal LayerName As String, ByVal pTable As ITable, _
                                Optional ByVal nRecs As Integer = 1, Optional ByVal sDBConn As String = "", Optional ByVal sDBFactory As String = "") As Double
        Return GetUniqueID(LayerName, "", pTable, nRecs, sDBConn, sDBFactory)
    End Function
    ''' <summary>
    ''' Update the LastID value by nRecs in the Unique_ID table and return the LastID+nRecs value. 
    ''' </summary>
    ''' <param name="LayerName">The LayerName string. Using the ShortFeatureClassName as default to locate the ID Field name in the TB_LayerKey Table</param>
    ''' <param name="pTable">The dataset (Table, FeatureClass or FeatureLayer) to tap the WorkspaceInfo for locating the LayerKeyTable and Unique_ID table</param>
    ''' <param name="IDFLDName">The ID Field value if known.</param>
    ''' <param name="nRecs">Optional integer value of the number of Records to advance the LastID value in the Unique_ID table</param>
    ''' <param name="sDBFactory">Optional string of the DBFactory to connect to the TB_UniqueID and LayerKey table located an non-geodatabase datasource</param>
    ''' <param name="sDBConn">Optional string of the DBConnection string to connect to the TB_UniqueID and LayerKey table located an non-geodatabase datasource</param>
    ''' <returns>The LastID + nRecs value. negative value if any errors</returns>
    ''' <remarks>To move the assumption and acked layer to the background by calling recursive functions with 3 parameters and left 4 parameters as optional</remarks>
    Public Function GetUniqueIDWK(ByVal LayerName As String, ByVal IDFLDName As String, ByVal pTable As ITable, _
                                Optional ByVal nRecs As Integer = 1, _
                                Optional ByVal sDBConn As String = "", Optional ByVal sDBFactory As String = "") As Double
        'pTable must be a table, feature class or feature layer
        '20170328 Add functionality to get unique id by call WS (in JSon format) 
        '   update module ApLib/ApConfigUID.vb constant  UniqueIDWSURL=""
        Dim pDataset As IDataset = Nothing
        Dim pUID_Table, pLKTable As ITable
        Dim pQFilter As IQueryFilter
        Dim pCursor As ICursor = Nothing
        Dim pRow As IRow
        Dim pFld, uidFld, FLayerResultName As Integer
        Dim bLayerKeyTable, bIDFLDName As Boolean
        Dim IDName As String = ""
        Dim sHead, sFactoryType As String
        Dim IsNew As Boolean = False
        GetUniqueIDWK = -1

        Try

            ' A web service URL beginning with "http" takes priority over the connection and the
            ' workspace of pTable. nRecs is then sent to the service as the block size.
            If UniqueIDWSURL <> "" AndAlso UniqueIDWSURL.ToLower.StartsWith("http") Then
                GetUniqueIDWK = GetNextIDWSJS(UniqueIDWSURL, nRecs)
            Else
                ' The arguments are used only when both are non-blank. Otherwise both values come
                ' from the properties, so a connection string is never paired with a factory from
                ' the other source.
                If sDBFactory IsNot Nothing And sDBConn IsNot Nothing AndAlso sDBFactory.Trim <> "" And sDBConn.Trim <> "" Then
                    sHead = sDBConn
                    sFactoryType = sDBFactory
                Else

                    sHead = DBConnString
                    sFactoryType = DBFactory
                End If
                ' When a connection pair is available, this branch always returns. The workspace
                ' path below runs only when neither the arguments nor the DBConnString and
                ' DBFactory properties supply both values.
                If sHead <> "" And sFactoryType <> "" Then
                    Try
                        ' CheckLayerKeyTable returns True only when the key table holds at least
                        ' one row. An empty or missing table skips the lookup, and IDFLDName
                        ' becomes the counter name.
                        If CheckLayerKeyTable(sHead, sFactoryType, bLayerKeyTable, bIDFLDName) Then
                            IDName = GetIDName(sHead, sFactoryType, LayerName, IDFLDName)
                        End If

                        If IDName = "" Then
                            IDName = IDFLDName
                        End If

                        ' nRecs is passed as the increment and no array is filled here, so the
                        ' caller gets only the last ID of the block.
                        Return GetNextID(IDName, nRecs, sHead, sFactoryType)
                    Catch ex As Exception
                        Write2Log("GetUniqueIDWK-388: " & ex.ToString)
                        Return -388
                    End Try
                End If
                ' A feature class also implements ITable, so any ITable passes this test.
                If TypeOf pTable Is IFeatureClass Or TypeOf pTable Is ITable Then
                    pDataset = pTable
                    Dim sUcase As String = "UPPER("
                    Dim pWS As IWorkspace
                    Dim sPathName As String
                    pWS = CType(pDataset.Workspace, IFeatureWorkspace)
                    If pWS.Type = ESRI.ArcGIS.Geodatabase.esriWorkspaceType.esriLocalDatabaseWorkspace Then
                        sPathName = pWS.PathName
                        If UCase(ApConfigBasic.GetFileExtension(sPathName)) = ".MDB" Then sUcase = "UCASE("
                    End If

                    ' Both tables are looked up in the workspace of the dataset passed in.
                    pUID_Table = CheckTableInWorkspace(pDataset.Workspace, ApConfigUID.TB_UNIQUEID)
                    pLKTable = CheckTableInWorkspace(pDataset.Workspace, "LAYERKEYTABLE")
                    If pUID_Table IsNot Nothing Then
                        If pLKTable IsNot Nothing Then
                            If LayerName = "" Then
                                LayerName = pDataset.Name
                                LayerName = ApConfigBasic.GetBaseName(LayerName, ".")
                            End If
                            ' The layer key lookup runs only when LAYERKEYTABLE is in the same
                            ' workspace. Otherwise IDName stays empty and the FDV_HYDROID counter
                            ' is used.
                            IDName = GetIDName(pLKTable, LayerName, IDFLDName)
                        End If
                        If IDName = "" Then
                            IDName = ApConfigUID.FDV_HYDROID
                        End If
                        pQFilter = New QueryFilterClass

                        pQFilter.WhereClause = sUcase & ApConfigUID.FD_IDNAME & ")= '" & Replace(IDName.ToUpper, "'", "''") & "'"
                        pCursor = pUID_Table.Search(pQFilter, False)
                        If pCursor IsNot Nothing Then
                            uidFld = pCursor.Fields.FindField(ApConfigUID.FD_LASTID)
                            If uidFld >= 0 Then
                                pRow = pCursor.NextRow
                                If pRow IsNot Nothing Then
                                    ' A NULL or empty last ID starts the counter at 0 and returns
                                    ' 0 without adding nRecs, so the first call for a new counter
                                    ' gives no usable ID. GetUniqueIDs fills no array when the
                                    ' result is 0.
                                    If "" & pRow.Value(uidFld) = "" Then 'Add methods for none-existing ID case
                                        pRow.Value(uidFld) = 0
                                        pRow.Store()
                                        GetUniqueIDWK = 0
                                    Else
                                        ' Example: a stored last ID of 50 with nRecs 10 stores and
                                        ' returns 60, and the caller owns IDs 51 through 60.
                                        GetUniqueIDWK = pRow.Value(uidFld) + nRecs
                                        pRow.Value(uidFld) = GetUniqueIDWK
                                        pRow.Store()
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            Write2Log("GetUniqueID: " & ex.Message)
            GetUniqueIDWK = -447
        Finally
            If pCursor IsNot Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
            pDataset = Nothing
            pUID_Table = Nothing
            pLKTable = Nothing


        End Try
    End Function
    ''' <summary>
    ''' Get the IDName value located by the ShortFeatureClassName
    ''' </summary>
    ''' <param name="pLayerKeyTable">The LayerKeyTable to be located updating the subroutine to locate the IDName by the layername</param>
    ''' <param name="strLayerName">The input feature layer name (ffeeaatt) or the ShortFeatureClassName to be used to locate the "<paramref>IDNAME</paramref>" 
    ''' from the <see cref="P:ApConfigUID.LAYERKEY">Layer Key</see> table</param>
    ''' <returns>
    ''' 		The value of item "<paramref>IDNAME</paramref>", given that the value of <paramref>ShortFeatureClassName</paramref> is 
    ''' located by the Layer Name.
    ''' If not found, empty string will be returned.
    ''' </returns>
    ''' <remarks>Assume that the vocabulary layer fname  used with the same feature class name used in geodatabase</remarks>
    Public Function GetIDName(ByVal pLayerKeyTable As ITable, ByVal strLayerName As String) As String
        Return GetIDName(pLayerKeyTable, strLayerName, "")
    End Function
    ''' <summary>
    ''' Get the IDName value located by the ShortFeatureClassName
    ''' </summary>
    ''' <param name="pLayerKeyTable">The LayerKeyTable to be located updating the subroutine to locate the IDName by the layername</param>
    ''' <param name="strLayerName">The input feature layer name (ffeeaatt) or the ShortFeatureClassName to be used to locate the "<paramref>IDNAME</paramref>" 
    ''' from the <see cref="P:ApConfigUID.LAYERKEY">Layer Key</see> table</param>
    ''' <param name="IDFLDNAME">The IDFLDName value assigned to the LayerName value</param>
    ''' <returns>
    ''' 		The value of item "<paramref>IDNAME</paramref>", given that the value of <paramref>ShortFeatureClassName</paramref> is 
    ''' located by the Layer Name.
    ''' If not found, empty string will be returned.
    ''' </returns>
    ''' <remarks>Assume that the vocabulary layer fname  used with the same feature class name used in geodatabase and IDFLDNAME value</remarks>
    Public Function GetIDName(ByVal pLayerKeyTable As ITable, ByVal strLayerName As String, ByVal IDFLDNAME As String) As String
        Dim IDName, BaseLayerName As String
        Dim pQFilter As IQueryFilter
        Dim pCursor As ICursor = Nothing
        IDName = ""


        Try

            If Not pLayerKeyTable Is Nothing Then
                Dim pRow As IRow
                Dim sWhere, sUcase, sPathName As String
                Dim i, iField, j As Integer
                Dim pWS As IWorkspace
                pWS = CType(pLayerKeyTable, IDataset).Workspace
                sUcase = "UPPER("
                If pWS.Type = ESRI.ArcGIS.Geodatabase.esriWorkspaceType.esriLocalDatabaseWorkspace Then
                    sPathName = pWS.PathName
                    If UCase(ApConfigBasic.GetFileExtension(sPathName)) = ".MDB" Then sUcase = "UCASE("
                End If
                strLayerName = UCase(Trim(strLayerName))
                BaseLayerName = GetBaseLayerName(strLayerName, ".")
                ' A blank IDFLDNAME selects the FDV_HYDROID rows.
                If IDFLDNAME = "" Then IDFLDNAME = ApConfigUID.FDV_HYDROID
                i = pLayerKeyTable.Fields.FindField(ApConfigUID.FD_IDFLDNAME)
                j = pLayerKeyTable.Fields.FindField("LAYERKEY")
                ' LAYERKEY is preferred. The FD_IDNAME field is read only when LAYERKEY is absent.
                If j < 0 Then j = pLayerKeyTable.Fields.FindField(ApConfigUID.FD_IDNAME)
                iField = pLayerKeyTable.Fields.FindField("LAYERNAME")
                ' All three fields must exist. Otherwise an empty string is returned and the
                ' caller uses its default counter.
                If i >= 0 AndAlso j >= 0 AndAlso iField >= 0 Then
                    strLayerName = strLayerName.ToUpper
                    BaseLayerName = BaseLayerName.ToUpper
                    IDFLDNAME = IDFLDNAME.ToUpper
                    pQFilter = New QueryFilterClass
                    ' The layer is matched by its full name or by the part after the last dot,
                    ' together with IDFLDNAME. Example: "gis.Pipes" matches LAYERNAME "GIS.PIPES"
                    ' or "PIPES".
                    sWhere = "(" & sUcase & "LAYERNAME)='" & Replace(strLayerName, "'", "''") & "' or " & sUcase & "LAYERNAME)='" & Replace(BaseLayerName, "'", "''") & "') AND (" & sUcase & ApConfigUID.FD_IDFLDNAME & ")='" & Replace(IDFLDNAME, "'", "''") & "')"
                    pQFilter.WhereClause = sWhere
                    pCursor = pLayerKeyTable.Search(pQFilter, False)
                    pRow = pCursor.NextRow
                    ' The first readable row wins, and a row whose value throws is logged before
                    ' the next is tried. The search sets no order, so with duplicate keys the row
                    ' taken is not fixed.
                    Do While Not pRow Is Nothing
                        Try
                            ' Concatenating with "" turns a NULL value into an empty string.
                            IDName = "" & pRow.Value(j)
                            Exit Do
                        Catch ex As Exception
                            Call ApConfigBasic.write2Log("GetIDName: 519" & ex.Message)
                        End Try
                        pRow = pCursor.NextRow
                    Loop
                End If
            End If
        Catch ex As Exception
            Call ApConfigBasic.write2Log("GetIDName-526:" & ex.Message)
            IDName = ""
        Finally
            If Not pCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If

        End Try
        Return IDName
    End Function
    ''' <summary>
    ''' Get the LayerKeyTable and obtain the ShortFeatureClassName
    ''' </summary>
    ''' <param name="sConn">The connection string</param>
    ''' <param name="sFactoryType">The factory type</param>
    ''' <param name="strLayerName">The layer name to locate the "<paramref>IDNAME</paramref>" 
    ''' from the <see cref="P:ApConfigUID.LAYERKEYTABLE">Layer Key</see> table</param>
    ''' <param name="IDFLDName">The IDFLDName value assigned to the LayerName</param>
    ''' <returns>
    ''' 		The shorter name of the specified layer name located from the LAYERKEYTABLE.
    ''' {<c><paramref>strLayerName</paramref></c>} can be other name of the required 
    ''' {<c><paramref>ShortFeatureClassName</paramref></c>} assigned in the vocabulary spreadsheet
    ''' (otherwise, the {<c><paramref>strLayerName</paramref></c>} can be returned even though no return is required.)
    ''' <para>Using the substring after the last "<c>.</c>" (dot)
    ''' character in the specified the layer name to get the shorter name. The shorter name is different, 
    ''' then get the {<c><paramref>IDNAME</paramref></c>} from the LAYERKEYTABLE and update the {<c><paramref>strLayerName</paramref></c>}
    ''' if the {<c><paramref>ShortFeatureClassName</paramref></c>} is found.</para>
    ''' </returns>
    ''' <remarks> The {<c><paramref>ShortFeatureClassName</paramref></c>} can be the same as the layername when the corresponding layer key 
    ''' is not available. (Reserved for future extension)</remarks>
    Public Function GetIDName(ByVal sConn As String, ByVal sFactoryType As String, _
                              ByVal strLayerName As String, ByVal IDFLDName As String) As String
        Dim DBConn As DbConnection = Nothing
        Dim sName As String = ""
        Try
            ' This connection is already open when it is passed on, so the inner overload leaves
            ' it open and it is closed here.
            DBConn = DbProviderFactories.GetFactory(sFactoryType).CreateConnection()
            DBConn.ConnectionString = sConn
            DBConn.Open()
            sName = GetIDName(DBConn, strLayerName, IDFLDName)
        Catch ex As Exception
            Write2Log("GetIDName-549:" & ex.Message)
            sName = ""
        Finally
            If DBConn IsNot Nothing Then
                If DBConn.State = ConnectionState.Open Or _
                   DBConn.State = ConnectionState.Connecting Or _
                   DBConn.State = ConnectionState.Executing Or _
                   DBConn.State = ConnectionState.Fetching Then
                    DBConn.Close()
                    DBConn.Dispose()
                End If
            End If
        End Try
        Return sName.Trim
    End Function

    ''' <summary>
    ''' Get the LayerKeyTable and obtain the ShortFeatureClassName
    ''' </summary>
    ''' <param name="DBConn">The connection string</param>
    ''' <param name="strLayerName">The layer name to locate the "<paramref>IDNAME</paramref>" 
    ''' from the <see cref="P:ApConfigUID.LAYERKEYTABLE">Layer Key</see> table</param>
    ''' <param name="IDFLDName">The IDFLDName value assigned to the LayerName</param>
    ''' <returns>
    ''' 		The shorter name of the specified layer name located from the LAYERKEYTABLE.
    ''' {<c><paramref>strLayerName</paramref></c>} can be other name of the required 
    ''' {<c><paramref>ShortFeatureClassName</paramref></c>} assigned in the vocabulary spreadsheet
    ''' (otherwise, the {<c><paramref>strLayerName</paramref></c>} can be returned even though no return is required.)
    ''' <para>Using the substring after the last "<c>.</c>" (dot)
    ''' character in the specified the layer name to get the shorter name. The shorter name is different, 
    ''' then get the {<c><paramref>IDNAME</paramref></c>} from the LAYERKEYTABLE and update the {<c><paramref>strLayerName</paramref></c>}
    ''' if the {<c><paramref>ShortFeatureClassName</paramref></c>} is found.</para>
    ''' </returns>
    ''' <remarks> The {<c><paramref>ShortFeatureClassName</paramref></c>} can be the same as the layername when the corresponding layer key 
    ''' is not available. (Reserved for future extension)</remarks>
    Public Function GetIDName(ByVal DBConn As DbConnection, _
                             ByVal strLayerName As String, _
                             ByVal IDFLDName As String) As String

        Dim DBCmd As DbCommand = Nothing
        Dim sStat As String
        Dim bOpen, bIDFLDName As Boolean
        bOpen = False
        bIDFLDName = False
        Try
            ' The connection is opened here, and closed and disposed in Finally, only when it
            ' arrived closed. A caller's open connection is left open.
            If DBConn.State = ConnectionState.Closed Then
                DBConn.Open()
                bOpen = True
            End If
            ' The IDFLDName filter is added only when that column exists. A key table without it
            ' is still searched by layer name alone.
            If IDFLDName <> "" Then
                bIDFLDName = ApConfigBasic.DBFieldExists(DBConn, TB_LayerKey, FD_IDFLDName)
            End If

            Try
                DBCmd = DBConn.CreateCommand
                DBCmd.CommandType = CommandType.Text
                ' The column named by FD_IDName is tried first. If that statement fails, the same
                ' query is run against the LAYERKEY column.
                sStat = "SELECT " & FD_IDName & " FROM " & TB_LayerKey & " WHERE " & FD_LayerName & "='" & Replace(strLayerName, "'", "''") & "'"
                If bIDFLDName Then
                    sStat = sStat & " AND " & FD_IDFLDName & "='" & Replace(IDFLDName, "'", "''") & "'"
                End If
                DBCmd.CommandText = sStat
                GetIDName = DBCmd.ExecuteScalar
            Catch ex As Exception
                DBCmd = DBConn.CreateCommand
                DBCmd.CommandType = CommandType.Text
                sStat = "SELECT " & FD_LayerKey & " FROM " & TB_LayerKey & " WHERE " & FD_LayerName & "='" & Replace(strLayerName, "'", "''") & "'"
                If bIDFLDName Then
                    sStat = sStat & " AND " & FD_IDFLDName & "='" & Replace(IDFLDName, "'", "''") & "'"
                End If
                DBCmd.CommandText = sStat
                GetIDName = DBCmd.ExecuteScalar

            End Try
        Catch ex As Exception
            Write2Log("GetIDName-595: " & ex.Message)
            GetIDName = ""
        Finally
            If DBConn IsNot Nothing Then
                If bOpen Then
                    If DBConn.State = ConnectionState.Open Or _
                        DBConn.State = ConnectionState.Connecting Or _
                        DBConn.State = ConnectionState.Executing Or _
                        DBConn.State = ConnectionState.Fetching Then
                        DBConn.Close()
                        DBConn.Dispose()
                    End If
                End If
            End If
            If DBCmd IsNot Nothing Then
                DBCmd.Dispose()
            End If
        End Try
        Return ("" & GetIDName).Trim
    End Function

    ''' <summary>
    ''' Get the shorter name of the specified layer name located from the LAYERKEYTABLE, implemented for the unique ID classes using the ApDBConnMgr
    ''' </summary>
    ''' <param name="strLayerName">The layer name to be located from the <see cref="P:ApConfigUID.LAYERKEY">Layer Key</see> table</param>
    ''' <param name="Sep">The separator character(s) to be used to locate the "<paramref>Shorter Name</paramref>" of the specified "<paramref>strlayername</paramref>" value</param>
    ''' <returns>The shorter name</returns>
    ''' <remarks>The shorter name is obtained from the string located after the last "<paramref>.</paramref>" 
    ''' Is located after the last "<paramref>Sep</paramref>" inclusive substring of the specified <paramref>strlayername</paramref>. 
    ''' In other case, the <paramref>strlayername</paramref> is returned</remarks>
    Public Function GetBaseLayerName(ByVal strLayerName As String, Optional ByVal Sep As String = ".") As String
        Dim i As Integer
        i = InStrRev(strLayerName, Sep)
        ' InStrRev is 1-based: "A.B.C" gives i = 4, and Right("A.B.C", 1) is "C". A name ending in
        ' the separator gives an empty string.
        If i > 0 Then
            GetBaseLayerName = Right(strLayerName, Len(strLayerName) - i)
        Else
            GetBaseLayerName = strLayerName
        End If
    End Function
    ''' <summary>
    ''' Obtain the Unique ID field name
    ''' </summary>
    ''' <returns>The ApConfigUID.FDV_HYDROID field name</returns>
    ''' <remarks>For the flexibility</remarks>
    Public Function UniqueIdFieldName() As String
        Return ApConfigUID.FDV_HYDROID
    End Function
    ''' <summary>
    ''' Check the layer that can accept new unique ID to avoid the overwrite of the original ID values
    ''' </summary>
    ''' <param name="LayerName">Layer Name for checking</param>
    ''' <returns>TRUE if the LayerName passed the test of "CanAssignUID" method of the class in the mandatory database</returns>
    ''' <remarks>Dummy for the flexibility</remarks>
    Public Function CanUpdate(ByVal LayerName As String) As Boolean
        ' No layer is refused.
        Return True
    End Function
    ''' <summary>
    ''' Obtain the Unique ID table name
    ''' </summary>
    ''' <returns>The ApConfigUID.TB_UniqueID value</returns>
    ''' <remarks>For the flexibility</remarks>
    Public Function UniqueIdTableName() As String
        Return ApConfigUID.TB_UNIQUEID
    End Function
    ''' <summary>
    ''' Obtain the Layer Key Values Table name
    ''' </summary>
    ''' <returns>The Layer Key Table name</returns>
    ''' <remarks>For the flexibility</remarks>
    Public Function LayerKeyTableName() As String
        Return "LAYERKEYTABLE"
    End Function
    ''' <summary>
    ''' Check the existence of LayerKeyTable and IDFLDNAME 
    ''' </summary>
    ''' <param name="sConn">Database Connection string</param>
    ''' <param name="sFactoryType">Database Connection Factory Type</param>
    ''' <param name="LKTableExist">Variable to return TRUE if the Layer Key Table is available</param>
    ''' <param name="IDFLDNameExist">Variable to return TRUE if the Layer Key Table has IDFLDName field</param>
    ''' <returns>TRUE if LayerKeyTable is accessible</returns>
    ''' <remarks></remarks>
    Public Function CheckLayerKeyTable(ByVal sConn As String, ByVal sFactoryType As String, ByRef LKTableExist As Boolean, ByRef IDFLDNameExist As Boolean) As Boolean
        Dim DBConn As DbConnection = Nothing
        Try
            DBConn = DbProviderFactories.GetFactory(sFactoryType).CreateConnection()
            DBConn.ConnectionString = sConn
            DBConn.Open()
            Return CheckLayerKeyTable(DBConn, LKTableExist, IDFLDNameExist)
        Catch ex As Exception
            Write2Log("-670:" & ex.Message)
            Return False
        Finally
            If DBConn IsNot Nothing Then
                If DBConn.State = ConnectionState.Open Or _
                   DBConn.State = ConnectionState.Connecting Or _
                   DBConn.State = ConnectionState.Executing Or _
                   DBConn.State = ConnectionState.Fetching Then
                    DBConn.Close()
                    DBConn.Dispose()
                End If
            End If
        End Try

    End Function
    ''' <summary>
    ''' Check the existence of LayerKeyTable and IDFLDNAME 
    ''' </summary>
    ''' <param name="DBConn">Database Connection </param>
    ''' <param name="LKTableExist">Variable to return TRUE if the Layer Key Table is available</param>
    ''' <param name="IDFLDNameExist">Variable to return TRUE if the Layer Key Table has IDFLDName field</param>
    ''' <returns>TRUE if LayerKeyTable is accessible</returns>
    ''' <remarks></remarks>
    Public Function CheckLayerKeyTable(ByVal DBConn As DbConnection, ByRef LKTableExist As Boolean, ByRef IDFLDNameExist As Boolean) As Boolean
        Dim DBCmd As DbCommand = Nothing
        Dim bOpen As Boolean
        Dim i As Integer
        bOpen = False
        Try
            If DBConn.State = ConnectionState.Closed Then
                DBConn.Open()
                bOpen = True
            End If
            DBCmd = DBConn.CreateCommand()
            DBCmd.CommandType = CommandType.Text
            Try
                DBCmd.CommandText = "Select Count(*) From " & TB_LayerKey
                i = DBCmd.ExecuteScalar()
                LKTableExist = True
                ' LKTableExist is True whenever the table can be queried, even if it is empty. The
                ' return value is True only when the table holds rows.
                If i > 0 Then
                    CheckLayerKeyTable = True
                Else
                    CheckLayerKeyTable = False
                End If
            Catch ex As Exception
                Write2Log("CheckLayerKeyTable-705:" & ex.Message)
                LKTableExist = False
                CheckLayerKeyTable = False
            End Try
            If LKTableExist Then
                Try
                    DBCmd.Dispose()
                    DBCmd = DBConn.CreateCommand
                    DBCmd.CommandText = 1
                    ' WHERE 1=2 returns no rows, so the statement only tests that the IDFLDName
                    ' column exists. An error means it does not.
                    DBCmd.CommandText = "Select Count(" & FD_IDFLDName & ") From " & TB_LayerKey & " WHERE 1=2"
                    DBCmd.ExecuteScalar()
                    IDFLDNameExist = True
                Catch ex As Exception
                    Write2Log("CheckLayerKeyTable-716:" & ex.Message)
                    IDFLDNameExist = False
                End Try
            End If
        Catch ex As Exception
            Write2Log(Me.GetType.ToString & "-721:" & ex.Message)
            ' On this path the ByRef flags keep whatever was set before the failure.
            Return False
        Finally
            If DBCmd IsNot Nothing Then
                DBCmd.Dispose()
            End If
            If DBConn IsNot Nothing Then
                If bOpen Then
                    If DBConn.State = ConnectionState.Open Or _
                        DBConn.State = ConnectionState.Connecting Or _
                        DBConn.State = ConnectionState.Executing Or _
                        DBConn.State = ConnectionState.Fetching Then
                        DBConn.Close()
                        DBConn.Dispose()
                    End If
                End If
            End If
        End Try
    End Function
    ''' <summary>
    ''' Returns the DLL path of this DLL
    ''' </summary>
    ''' <returns>The folder (DLLPath) of this DLL file for the standalone utility to export the config_reports.xml file to the same folder</returns>
    ''' <remarks>For the standalone Utility</remarks>
    Public Function GetExePath() As String
        Return ApConfigBasic.GetDllPath
    End Function
    ''' <summary>
    ''' Check the existence of the <paramref>sName</paramref> Table in <paramref>pWorksace</paramref> 
    ''' </summary>
    ''' <param name="pWorkspace">Workspace to be checked the sName Table</param>
    ''' <param name="sName">Table Name to be located in pWorksapce</param>
    ''' <returns>Table object assigned to sName Table in pWorksapce or nothing if failed</returns>
    ''' <remarks>For the Standalone Utility</remarks>
    Public Function CheckTableInWorkspace(ByVal pWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace, ByVal sName As String) As ESRI.ArcGIS.Geodatabase.ITable
        Try
            CheckTableInWorkspace = Nothing
            Dim pDataset As ESRI.ArcGIS.Geodatabase.IDataset = Nothing, pTheDataset As ESRI.ArcGIS.Geodatabase.IDataset = Nothing
            Dim pDatasets As ESRI.ArcGIS.Geodatabase.IEnumDataset
            Dim pFDWorkspace As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace
            pFDWorkspace = pWorkspace
            Try
                ' OpenTable throws for a missing table. The error is logged and the search below
                ' is tried.
                pTheDataset = pFDWorkspace.OpenTable(sName)
            Catch ex As Exception
                Write2Log(Me.GetType.ToString & "-755:" & ex.Message)
            End Try

            If pTheDataset Is Nothing Then
                ' Only remote database workspaces are enumerated. Names are compared on the part
                ' after the last dot and without case, so "OWNER.NAME" matches "NAME", and the
                ' first match wins.
                If pWorkspace.Type = ESRI.ArcGIS.Geodatabase.esriWorkspaceType.esriRemoteDatabaseWorkspace Then
                    pDatasets = pWorkspace.Datasets(ESRI.ArcGIS.Geodatabase.esriDatasetType.esriDTTable)
                    pDataset = pDatasets.Next
                    Do While Not pDataset Is Nothing
                        If UCase(GetBaseLayerName(pDataset.Name, ".")) = UCase(sName) Then
                            pTheDataset = pDataset
                            Exit Do
                        End If
                        pDataset = pDatasets.Next
                    Loop
                End If
            End If
            CheckTableInWorkspace = pTheDataset
        Catch ex As Exception
            Write2Log("-776:" & ex.Message)
            CheckTableInWorkspace = Nothing
        End Try
        Return CheckTableInWorkspace
    End Function
    ''' <summary>
    ''' Get the configuration information from ApLib.ApConfigUID.ConfigInfo
    ''' </summary>
    ''' <returns>ApLib.ApConfigUID.ConfigInfo value</returns>
    ''' <remarks>For the Standalone utility</remarks>
    Public Function GetConfigInfo() As String
        Return ApConfigUID.ConfigInfo
    End Function
    ''' <summary>
    ''' Field name of the LayerName Field in the LayerKeyTable
    ''' </summary>
    ''' <value></value>
    ''' <returns>constant value of FD_LayerName</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property FD_LayerName() As String
        Get
            ' GetIDName searches for this literal directly when building its filter.
            Return "LAYERNAME"
        End Get
    End Property
    ''' <summary>
    ''' Get the configuration report information for the ExePath, LogFilePath, TB_LayerKey, FD_LayerName, TB_UniqueID, FD_IDName and FD_LastID fields
    ''' </summary>
    ''' <returns>The String to write to the log file at the beginning stage</returns>
    ''' <remarks>For the Standalone Utility</remarks>
    Public Function GetConfigReport() As String
        Return "ExePath=" & GetExePath() & vbCrLf & _
            "LogFile=" & ApConfigBasic.LogFileName & vbCrLf & _
            "TB_UniqueID=" & ApConfigUID.TB_UNIQUEID & vbCrLf & _
            "FD_IDName=" & ApConfigUID.FD_IDNAME & vbCrLf & _
            "FD_LastName=" & ApConfigUID.FD_LASTID

    End Function
    ''' <summary>
    ''' Field name of the "IDFLDName" in the LayerKeyTable
    ''' </summary>
    ''' <value></value>
    ''' <returns> value of ApConfigUID.FD_IDFLDNAME </returns>
    ''' <remarks></remarks>
    Public ReadOnly Property FD_IDFLDName() As String
        Get
            Return ApConfigUID.FD_IDFLDNAME
        End Get
    End Property

    Public Function OpenLogFile(ByVal FileHD As String, ByVal sLogFilePath As String) As Boolean
        ' An open log file is not reopened, and the function then returns False.
        If Not ApConfigBasic.LogFileOpened Then
            Return ApConfigBasic.OpenLogFile(FileHD, sLogFilePath, True)
        End If
    End Function


End Class
