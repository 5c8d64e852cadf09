' Holds the names and default values of the unique-ID settings as shared members, so every caller
' sees the same values. It also offers two helpers. One opens a geodatabase table and returns
' Nothing instead of throwing. The other gathers every key-value entry from the resources embedded
' in the running assembly into one Hashtable.
Imports ESRI.ArcGIS.Geodatabase
Imports System.IO
Imports System.Resources
Imports System.Reflection

Public Class ApConfigIDMgr
    Inherits ApConfigG

    Public Const ConfigFileName As String = "ApUniqueIDConfig.xml"
    Public Const K_ProgParams As String = "ProgParams"
    Public Const K_TBUniqueID As String = "TB_UNIQUEID"
    Public Const K_FDLASTID As String = "FD_LASTID"
    Public Const K_FDIDNAME As String = "FD_IDNAME"
    Public Const K_FDIDFLDNAME As String = "FD_IDFLDNAME"
    Public Const K_FDIDTYPE As String = "FD_IDTYPE"
    Public Const K_ApDebug As String = "DEBUG"
    Public Const K_DBConn As String = "DBCONN"
    Public Const K_DBProvider As String = "DBPROVIDER"
    ''' <summary>
    ''' These shared fields keep their initial values until other code assigns them; bConfigLoaded
    ''' starts False.
    ''' </summary>
    Public Shared ConfigNodeName As String
    Public Shared ConfigInfo As String
    Public Shared TB_UniqueID As String = "ApUniqueID"
    Public Shared FD_LastID As String = "LASTID"
    Public Shared FD_IDName As String = "IDNAME"
    Public Shared FD_IDFLDName As String = "IDFLDNAME"
    Public Shared DBFactory As String = ""
    Public Shared DBConnString As String = ""
    Public Shared DebugLevel As Integer = 0
    Public Shared bConfigLoaded As Boolean = False

    ''' <summary>
    ''' Callers must test the result for Nothing, because a failure inside this function is
    ''' swallowed and never reaches them.
    ''' </summary>
    Public Shared Function Try2OpenTable(ByVal pFeatureWorkspace As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace, _
                                  ByVal sTableName As String) As ESRI.ArcGIS.Geodatabase.ITable
        Dim pTable As ESRI.ArcGIS.Geodatabase.ITable

        Try
            pTable = pFeatureWorkspace.OpenTable(sTableName)
        Catch ex As Exception
            ' Any exception from OpenTable, such as a missing table, ends up here, so Nothing is
            ' returned.
            pTable = Nothing
        End Try
        Return pTable
    End Function


    ''' <summary>
    ''' Assume we have embedded all resource files inside of the dll
    ''' we read the resource file without unziping it
    ''' </summary>
    ''' <returns>Hashtable contains key-values</returns>
    ''' <remarks>Note: resource file must with extention .resx</remarks>
    Public Shared Function GetResourcesFromAssembly() As Hashtable
        Dim resources As String()
        Dim str As String
        Dim hsRes As New Hashtable
        Dim i As Integer

        ' Get all resource names in the Application Assembley
        resources = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceNames()

        ' Each manifest resource is read on its own, so one bad resource does not stop the loop.
        For Each str In resources
            Try
                Dim manager As ResourceManager = New ResourceManager(str, System.Reflection.Assembly.GetExecutingAssembly())

                Using stream As Stream = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(str)
                ' A resource that is not a valid .resources stream makes this constructor throw,
                ' and the loop records it as an err_res entry.
                Using reader As New ResourceReader(stream)
                Dim dict As IDictionaryEnumerator = reader.GetEnumerator()

                While (dict.MoveNext())
                    Try
                        Dim ob1 As Object
                        Dim strKey As String = CStr(dict.Key)
                        ob1 = dict.Value

                        HashtableAddValue(hsRes, strKey, ob1, False)
                    Catch ve As Exception
                        ' The counter i is shared by both kinds of error, so keys stay distinct: a
                        ' bad entry, then a bad resource, give err_dict1 and then err_res2.
                        i += 1
                        HashtableAddValue(hsRes, "err_dict" & CStr(i), ve.Message, False)
                    End Try

                End While
                End Using
                End Using
            Catch re As Exception
                i += 1
                HashtableAddValue(hsRes, "err_res" & CStr(i), re.Message, False)
            End Try

        Next
        Return hsRes
    End Function

End Class
