' Gathers the fixed names a data-cart web service works with: request parameter keys and command
' values, table names, XML node names and tags, and database field names. All of these are public
' constants, so other code reads them through the class name and no instance is ever needed.
' Beside them sit a few shared settings, a lazily created DBOps instance and a helper that finds
' the folder holding the running assembly. Shared fields live once per process, so every caller
' sees and changes the same values.
Imports System.Web
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports System.ComponentModel
Imports System.IO
Imports System.Text
Imports System.Xml


''' <summary>
''' Inherits ApConfigBasic but adds only shared and constant members, so any instance state comes
''' from the base class.
''' </summary>
Public Class ApConfigWS
    Inherits ApConfigBasic

#Region " Parameters in parsing Web request "
    Public Const K_CMD As String = "cmd"
    Public Const K_SESSIONID As String = "sessionid"
    Public Const K_USERNAME As String = "username"
    Public Const K_EMAIL As String = "email"
    Public Const K_CARTNAME As String = "cartname"
    Public Const K_XML As String = "xml"
    Public Const K_XMLLT As String = "|K"

    ''' <summary>
    ''' Command values grouped under the K_CMD prefix: cart handling (list, fetch, empty, save,
    ''' download) first, then variable, statistics and value lookups.
    ''' </summary>
    Public Const K_CMD_GETCARTS As String = "getcarts"
    Public Const K_CMD_GETCART As String = "getcart"
    Public Const K_CMD_EMPTY As String = "empty"
    Public Const K_CMD_SAVE As String = "save"
    Public Const K_CMD_DOWNLOADCART As String = "downloadcart"
    Public Const K_CMD_DOWNLOADDATA As String = "downloaddata"

    Public Const K_CMD_GETVARIABLES As String = "getvariables"
    Public Const K_CMD_GETVARIABLESTATS As String = "getvariablestats"
    Public Const K_CMD_GETVALUES As String = "getvalues"

    ''' <summary>
    ''' TB_DataCart holds the same text as ND_DataCart, so a change to one does not carry over to
    ''' the other.
    ''' </summary>
    Public Const K_HTSITECODE2HYDROID As String = "HTSITECODE2HYDROID"
    Public Const TB_DataCart05 As String = "DataCart05"
    Public Const TB_TSTypeInfo As String = "TSTYPEINFO"
    Public Const TB_SeriesCatalog As String = "SERIESCATALOG"
    Public Const TB_VARIABLES As String = "VARIABLES"
    Public Const TB_DataCarts As String = "DataCarts"
    Public Const TB_DataItems As String = "DataItems"
    Public Const TB_DataCart As String = "DataCart"
    Public Const TB_VarDefinition As String = "VariableDefinition"
    Public Const TB_TimeSeries As String = "TimeSeries"

#End Region

#Region " Node Name in Config file "

    Public Const ND_dataset As String = "dataset"
    Public Const ND_dataSources As String = "dataSources"
    Public Const ND_waterMLSource As String = "waterMLSource"
    Public Const ND_networkCode As String = "networkCode"
    Public Const ND_networkWsdl As String = "networkWsdl"

    Public Const ND_cartDescription As String = "cartdescription"
    Public Const ND_userName As String = "username"
    Public Const ND_cartName As String = "cartname"
    Public Const ND_email As String = "email"
    Public Const ND_sites As String = "sites"
    Public Const ND_site As String = "site"
    Public Const ND_siteName As String = "siteName"
    Public Const ND_siteCode As String = "siteCode"
    Public Const ND_variableCode As String = "variableCode"
    Public Const ND_variableName As String = "variableName"
    Public Const ND_beginDateTime As String = "beginDateTime"
    Public Const ND_endDateTime As String = "endDateTime"
    Public Const ND_variables As String = "variables"
    Public Const ND_variable As String = "variable"
    Public Const ND_response As String = "response"
    Public Const ND_status As String = "status"
    Public Const ND_info As String = "info"
    Public Const ND_msg As String = "msg"
    Public Const ND_DataCart As String = "DataCart"
    Public Const ND_DataItem As String = "DataItem"
    ''' <summary>
    ''' Literal open and close tags let XML be built by string concatenation; they repeat the text
    ''' of ND_DataCart and ND_DataItem rather than derive from it, so both must be edited together.
    ''' </summary>
    Public Const ND_DataCartOpen As String = "<DataCart>"
    Public Const ND_DataCartClose As String = "</DataCart>"
    Public Const ND_DataItemOpen As String = "<DataItem>"
    Public Const ND_DataItemClose As String = "</DataItem>"

    Public Const MSG_SUCCESS As String = "SUCCESS"
    Public Const MSG_FAIL As String = "FAIL"
    ''' <summary>
    ''' The header declares UTF-8, so output that starts with it should be written with UTF-8
    ''' encoding to match.
    ''' </summary>
    Public Const MSG_XMLHeader As String = "<?xml version=""1.0"" encoding=""UTF-8""?>"
#End Region

#Region " Field Name in Database "
    Public Const FD_SiteID As String = "SiteID"
    Public Const FD_ID As String = "ID"
    Public Const FD_USESSIONID As String = "USessionID"
    Public Const FD_NETWORK As String = "Network"
    Public Const FD_VARIABLENAME As String = "VariableName"
    Public Const FD_VARIABLECODE As String = "VariableCode"
    Public Const FD_VARIABLEID As String = "VariableID"
    Public Const FD_BeginDateTime As String = "BeginDateTime"
    Public Const FD_EndDateTime As String = "EndDateTime"
    Public Const FD_HYDROID As String = "HYDROID"
    Public Const FD_TSTYPEID As String = "TSTYPEID"
    ''' <summary>
    ''' The column text "VARIABLE" differs from FD_Variable's "Variable" only in letter case, so
    ''' whether the two name one column depends on the database's case rules.
    ''' </summary>
    Public Const FD_TSVARIABLEID As String = "VARIABLE"

    Public Const FD_ServCode As String = "ServCode"
    Public Const FD_SiteCode As String = "SiteCode"
    Public Const FD_SiteName As String = "SiteName"
    Public Const FD_VarCode As String = "VarCode"
    Public Const FD_VarName As String = "VarName"
    Public Const FD_StartDate As String = "StartDate"
    Public Const FD_EndDate As String = "EndDate"
    Public Const FD_ValueCount As String = "ValueCount"
    Public Const FD_Latitude As String = "Latitude"
    Public Const FD_Longitude As String = "Longitude"
    Public Const FD_Vocabulary As String = "Vocabulary"
    Public Const FD_Concept As String = "Concept"
    Public Const FD_VarUnits As String = "VarUnits"
    Public Const FD_IsRegular As String = "IsRegular"
    Public Const FD_Method As String = "Method"
    Public Const FD_QCLevelID As String = "QCLevelID"
    Public Const FD_SourceName As String = "SourceName"
    Public Const FD_ServType As String = "ServType"
    Public Const FD_XLL As String = "XLL"
    Public Const FD_YLL As String = "YLL"

    Public Const FD_Location As String = "Location"
    Public Const FD_Variable As String = "Variable"
    Public Const FD_WaterMLURI As String = "WaterMLURI"
    Public Const FD_WebSiteURI As String = "WebSiteURI"
    Public Const FD_WFSURI As String = "WFSURI"
    Public Const FD_WMSURI As String = "WMSURI"
    Public Const FD_DAccessURI As String = "DAccessURI"
    Public Const FD_TimeUnits As String = "TimeUnits"
    Public Const FD_TimeStep As String = "TimeStep"
    Public Const FD_DataType As String = "DataType"
    Public Const FD_Medium As String = "Medium"
    Public Const FD_MethodID As String = "MethodID"
    Public Const FD_QCLevel As String = "QCLevel"
    Public Const FD_SourceID As String = "SourceID"
    Public Const FD_XUR As String = "XUR"
    Public Const FD_YUR As String = "YUR"
    Public Const FD_ReqsAuth As String = "ReqsAuth"
    Public Const FD_Ontology As String = "Ontology"
    Public Const FD_LocType As String = "LocType"

    ''' <summary>
    ''' These names are upper case, unlike most fields above, so they match columns spelled that
    ''' way.
    ''' </summary>
    Public Const FD_Email As String = "EMAIL"
    Public Const FD_UserName As String = "USERNAME"
    Public Const FD_CARTID As String = "CARTID"
    Public Const FD_CARTNAME As String = "CARTNAME"
    Public Const FD_FEATUREID As String = "FeatureID"
    Public Const FD_TSTime As String = "TSTime"
    Public Const FD_VarID As String = "VARID"
    Public Const FD_TSValue As String = "TSValue"

    Public Const FD_UTCOffset As String = "UTCOffset"
    ''' <summary>
    ''' FD_TSUnit resolves to the same text as FD_TimeUnits, "TimeUnits", so both constants address
    ''' the same column name.
    ''' </summary>
    Public Const FD_TSUnit As String = "TimeUnits"

#End Region

    ''' <summary>
    ''' Ten million fits easily within the Integer range.
    ''' </summary>
    Public Const MAX_Loops As Integer = 10000000

    ''' <summary>
    ''' Fallback user name text, "Anonymous".
    ''' </summary>
    Public Const UnknowUser As String = "Anonymous"

    ''' <summary>
    ''' One shared value for the whole process; the local s inside getExePath shadows it and never
    ''' touches it.
    ''' </summary>
    Public Shared s As String

    ''' <summary>
    ''' Starts empty, and no member of this class assigns it.
    ''' </summary>
    Private Shared sDBConnHeader As String = ""
    ''' <summary>
    ''' A bare folder name with no drive or root, and a mutable shared value that any caller can
    ''' replace.
    ''' </summary>
    Public Shared DB_OutputDir As String = "DBOutput"


    ''' <summary>
    ''' Shared and writable, so a change by one caller alters the value every later reader gets; it
    ''' starts at 120.
    ''' </summary>
    Public Shared CMD_TimeOut As Integer = 120

    Private Shared mDBOps As DBOps

    ''' <summary>
    ''' The first read creates the DBOps object and stores it in mDBOps; later reads return that
    ''' same object instead of building a new one.
    ''' </summary>
    Public Shared ReadOnly Property dDBOps() As DBOps
        Get
            If mDBOps Is Nothing Then mDBOps = New DBOps
            Return mDBOps
        End Get
    End Property

    ''' <summary>
    ''' Any exception while resolving the path is swallowed and an empty string is returned, so
    ''' callers get no exception and must check for the empty result.
    ''' </summary>
    Public Shared Function AppPath() As String
        Try
            Return getExePath
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Takes the executing assembly's file location, keeps only its directory and makes sure it
    ''' ends in a backslash. Example: an assembly at C:\app\bin\x.dll gives "C:\app\bin\"; a
    ''' directory that already ends in "\" is left as it is.
    ''' </summary>
    Public Shared ReadOnly Property getExePath() As String
        Get
            Dim s As String = System.Reflection.Assembly.GetExecutingAssembly.Location
            Dim fi As New IO.FileInfo(s)
            s = fi.DirectoryName
            ' IIf evaluates both branches and returns Object, which is then converted back to
            ' String; here both branches are plain string expressions.
            s = IIf(s.EndsWith("\"), s, s & "\")
            Return s
        End Get
    End Property

    Private Shared sConn As String = ""

End Class
