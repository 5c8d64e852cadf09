' Holds shared settings for unique-ID management: XML key names, the names of the table and fields
' that store issued IDs, database provider and connection settings, and helpers that open
' geodatabase tables by name. All state is Shared, so every caller in the process sees the same
' values. Setters replace values, and most getters restore a built-in default when the stored
' value is empty. The table helpers return Nothing rather than raising when a table cannot be
' found or opened.
Option Explicit On

Imports System.Data.OleDb
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geodatabase
Public Class ApConfigUID
    Inherits ApConfigBasic

#Region "Other paths"
    Public Shared ConfigNodeName As String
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

    Public Const FD_LAYERKEY As String = "LAYERKEY"
    Public Const FD_LAYERNAME As String = "LAYERNAME"
    Public Const TB_LAYERKEY As String = "LAYERKEYTABLE"

    Public Shared iDebug As Integer
    Public Shared ConfigInfo As String

    ''' <summary>
    ''' Backing values for the name properties below; each getter restores the same default if the
    ''' value has been set to an empty string.
    ''' </summary>
    Private Shared mTB_UNIQUEID As String = "APUNIQUEID"
    Private Shared mFD_LASTID As String = "LASTID"
    Private Shared mFD_IDNAME As String = "IDNAME"
    Private Shared mFD_IDFLDNAME As String = "IDFLDNAME"
    Private Shared mFactory As String = ""
    Private Shared mConnString As String = ""
    Private Shared mUniqueWSURL As String = ""

    Public Shared FDV_NEXTID As Integer = 1
    Public Shared FDV_IDNAME As String = "HYDROID"
    Public Shared FDV_HYDROID As String = "HYDROID"
    Public Shared FDV_MARINEID As String = "MARINEID"
    Public Shared FDV_OTHERS As String = "OTHERS"
    Public Shared FDV_GROUNDWATERID As String = "GROUNDWATERID"
    ''' <summary>
    ''' Cleared by the FD_IDNAME and FD_IDFLDNAME getters when their backing field is found empty;
    ''' nothing in this class sets it back to True.
    ''' </summary>
    Public Shared bFirstTime As Boolean = True

#End Region

    Public Shared Property DebugLevel() As Integer
        Get
            Return iDebug
        End Get
        Set(ByVal value As Integer)
            iDebug = value
        End Set
    End Property

    ''' <summary>
    ''' Falls back to the OLE DB provider name and stores it, so setting "" and reading again yields
    ''' "System.Data.OleDb".
    ''' </summary>
    Public Shared Property DBFactory() As String
        Get
            If mFactory = "" Then
                If bFirstTime Then
                End If
            End If
            If mFactory = "" Then
                mFactory = "System.Data.OleDb"
            End If
            Return mFactory
        End Get
        Set(ByVal value As String)
            mFactory = value
        End Set
    End Property

    Public Shared Property UniqueIDWSURL() As String
        Get
            Return mUniqueWSURL
        End Get
        Set(ByVal value As String)
            mUniqueWSURL = value
        End Set
    End Property

    ''' <summary>
    ''' Has no default: returns an empty string until a value is assigned.
    ''' </summary>
    Public Shared Property DBConnString() As String
        Get
            If mConnString = "" Then
                If bFirstTime Then
                End If
            End If
            Return mConnString
        End Get
        Set(ByVal value As String)
            mConnString = value
        End Set
    End Property

    ''' <summary>
    ''' Assigning "" cannot clear the table name; the next read restores "APUNIQUEID".
    ''' </summary>
    Public Shared Property TB_UNIQUEID() As String
        Get
            If mTB_UNIQUEID <> "" Then
            End If
            If mTB_UNIQUEID = "" Then
                mTB_UNIQUEID = "APUNIQUEID"
            End If
            Return mTB_UNIQUEID
        End Get
        Set(ByVal value As String)
            mTB_UNIQUEID = value
        End Set
    End Property

    Public Shared Property FD_LASTID() As String
        Get
            If mFD_LASTID = "" Then mFD_LASTID = "LASTID"
            If mFD_LASTID = "" Then mFD_LASTID = "LASTID"

            Return mFD_LASTID
        End Get
        Set(ByVal value As String)
            mFD_LASTID = value
        End Set
    End Property

    ''' <summary>
    ''' Reading while the field is empty clears bFirstTime before the default "IDNAME" is stored and
    ''' returned.
    ''' </summary>
    Public Shared Property FD_IDNAME() As String
        Get
            If mFD_IDNAME <> "" Then
            Else
                bFirstTime = False
            End If
            If mFD_IDNAME = "" Then
                mFD_IDNAME = "IDNAME"
            End If
            Return mFD_IDNAME
        End Get
        Set(ByVal value As String)
            mFD_IDNAME = value
        End Set
    End Property

    Public Shared Property FD_IDFLDNAME() As String
        Get
            If mFD_IDFLDNAME <> "" Then
            Else
                bFirstTime = False
            End If
            If mFD_IDFLDNAME = "" Then
                mFD_IDFLDNAME = "IDFLDNAME"
            End If
            Return mFD_IDFLDNAME
        End Get
        Set(ByVal value As String)
            mFD_IDFLDNAME = value
        End Set
    End Property

    ''' <summary>
    ''' Searches datasets of every type and casts the match to ITable; a missing name gives Nothing,
    ''' and any exception during the search or the cast is swallowed, also giving Nothing.
    ''' </summary>
    Public Shared Function OpenTableByName(ByVal pWorkspace As IWorkspace, ByVal sName As String) As ITable
        Dim pResult As ITable = Nothing
        Try
            pResult = CType(OpenDatasetByName(pWorkspace, sName, esriDatasetType.esriDTAny), ITable)
        Catch ex As Exception
        End Try
        Return pResult
    End Function

    Public Shared Function OpenDatasetByName(ByVal pWorkspace As IWorkspace, ByVal sName As String, Optional ByVal DataType As esriDatasetType = esriDatasetType.esriDTAny) As IDataset

        ' Only the search name is trimmed; dataset names are lowercased but compared untrimmed.
        sName = sName.ToLower.Trim
        Dim pEnumDset As IEnumDataset = pWorkspace.Datasets(DataType)
        Dim pDataset As IDataset = pEnumDset.Next
        While (Not (pDataset Is Nothing))
            Dim sDname As String = pDataset.Name
            sDname = sDname.ToLower()
            ' Matches either the bare name or an owner-qualified one: searching "ApUniqueID "
            ' becomes "apuniqueid", which matches "SDE.APUNIQUEID" through the ".apuniqueid"
            ' suffix.
            If sDname = sName Or sDname.EndsWith("." + sName) Then
                Return pDataset
            End If
            pDataset = pEnumDset.Next
        End While
        ' The loop exits only once the enumerator is exhausted, so this returns Nothing when no
        ' dataset matched.
        Return pDataset
    End Function

    ''' <summary>
    ''' Passes the name to OpenTable unchanged, with no case-insensitive or suffix matching, and
    ''' turns any failure into Nothing, so callers test the result for Nothing instead of catching
    ''' exceptions.
    ''' </summary>
    Public Shared Function Try2OpenTable(ByVal pFeatureWorkspace As IFeatureWorkspace, ByVal sTableName As String) As ITable

        Try
            Return pFeatureWorkspace.OpenTable(sTableName)
        Catch ex As System.Exception
            Return Nothing
        End Try
    End Function

End Class
