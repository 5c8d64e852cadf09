' Gathers, in one partial class derived from ApConfigGP, the fixed strings the rest of the program
' shares. These are configuration file names, layer and field names, database connection strings,
' form control names, browser window feature lists and a long run of key names. Every member
' declared here but two is a Public Const String, so callers read it as ApConfigGPSS.Name without
' creating an instance. The only state is the two Shared collections, htReturnMsg and dConfigs.
' Each is a single instance for the whole process that any caller can read or change, with no
' locking in this class.
Imports System.IO
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.PRIREFEN.GISXDE.SpatialDataGDB
Imports ESRI.PRIREFEN.GISXDE.GeoDBUtils
Imports ESRI.PRIREFEN.GISXDE.ArcGISCommun
Imports ESRI.PRIREFEN.WshpTools
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Carto

<System.CLSCompliant(False)>
Partial Public Class ApConfigGPSS
    Inherits ApConfigGP

    ''' <summary>
    ''' Public Const values are copied into each assembly that uses them when it is compiled, so a
    ''' changed string only reaches other projects after they are rebuilt. The name carries no
    ''' directory, so which file is found depends on the path a caller joins it to.
    ''' </summary>
    Public Const ConfigFileName As String = "HydroConfigVT.xml"
    Public Const LN_ProfileLineIn As String = "ProfileLineIn"
    Public Const LN_ProfileLineOut As String = "ProfileLineOut"
    Public Const LN_ProfileLineOut1 As String = "ProfileLineOut1"
    Public Const FN_LINEDESC As String = "LINEDESC"
    Public Const FN_DATECREATED As String = "DATECREATED"
    ''' <summary>
    ''' Jet resolves the bare hmsa.mdb against the process's current directory, so the database is
    ''' found only when the program runs from the folder that holds it.
    ''' </summary>
    Public Const DBCN_ACCESS As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=hmsa.mdb"
    Public Const DBCN_ORALOCAL As String = "Provider=OraOLEDB.Oracle;Data Source=appdb;User Id=appuser;Password=YOUR_PASSWORD"
    ''' <summary>
    ''' Unlike the entry above it, this string has no Provider entry, so an OleDbConnection would
    ''' reject it; it fits a client that takes the data source and login directly.
    ''' </summary>
    Public Const DBCN_ORAACCESS As String = "Data Source=appdb;User Id=appuser;Password=YOUR_PASSWORD"
    ''' <summary>
    ''' Integrated Security=SSPI logs in as the Windows account running the process, whereas the
    ''' next string logs in with the User Id and Password it carries.
    ''' </summary>
    Public Const DBCN_SQLSERVER As String = "Provider=SQLOLEDB;Server=dbserver.example;DataBase=idstreams;Integrated Security=SSPI"
    Public Const DBCN_SQLSERVERPWD As String = "Provider=SQLOLEDB;Server=dbserver.example;DataBase=idstreams;User Id=loaduser;Password=YOUR_PASSWORD"
    ''' <summary>
    ''' These two carry no Provider entry, the form a SqlConnection accepts; the first names the
    ''' NetSDK instance on the local machine, the second the default instance on localhost.
    ''' </summary>
    Public Const DBCN_MSDE_CONNECTION As String = "Server=(local)\NetSDK;DataBase=Northwind;Integrated Security=SSPI"
    Public Const DBCN_SQL_CONNECTION As String = "Server=localhost;DataBase=Northwind;Integrated Security=SSPI"

    Public Const CN_TXTMSG As String = "txtMsg"
    Public Const CN_CBOEVENTLAYER As String = "cboEventLayer"
    Public Const CN_CBOUSER As String = "cboUser"
    Public Const CN_CBOSTATUS As String = "cboStatus"
    ''' <summary>
    ''' Holds the same text as K_EDITACTION, so a lookup under either name reaches the same entry.
    ''' </summary>
    Public Const CN_DDLEditAction As String = "EditAction"
    Public Const K_NumUsers As String = "NumUsers"
    Public Const K_XMLCONFIG As String = "XMLCONFIG"
    Public Const K_XMLPATH As String = "XMLPATH"
    Public Const K_WSHVISIBLE As String = "WSHVISIBLE"
    '*** workflow form persistent field name
    Public Const WF_DDLSELECTION As String = "ddlSelection"
    Public Const WF_SHOWALL As String = "chkShowall"

    '*** special key for populating target layer name
    Public Const K_TARGETLAYER As String = "LblTargetLayer"
    Public Const K_SearchTolScale As String = "SearchTolScale"
    Public Const K_SearchTolScaleGeo As String = "SearchTolScaleGeo"

    Public Const XML_CONFIG As String = "ArcHydroTools.xml"
    Public Const XML_Path As String = ""        ' model back up path         

    Public Const LN_GLOBALWATERSHEDPOINT As String = "GlobalWatershedPoint"
    Public Const LN_GLOBALWATERSHED As String = "GlobalWatershed"

    Public Const K_MOID As String = "MOID"
    Public Const K_LOID As String = "LOID"
    Public Const K_PNTOID As String = "PNTOID"
    Public Const K_DRAINID As String = "DRAINID"        ' field name
    Public Const K_REFRESHMAP As String = "REFRESHMAP"      ' general refreshmap flag
    Public Const K_WSHDREACHCODE As String = "WSHDREACHCODE"
    Public Const K_WSHDMEASURE As String = "WSHDMEASURE"
    Public Const K_ISWSHDVISIBLE As String = "ISWSHDVISIBLE"

    Public Const K_RETURNCODE As String = "RETURNCODE"
    Public Const K_RETURNMSG As String = "RETURNMSG"
    Public Const K_WARNINGDEL As String = "WARNINGDEL"
    Public Const K_EDITED As String = "EDITED"
    Public Const K_CONFIRMMSG As String = "CONFIRMMSG"

    Public Const K_RDURL As String = "RDURL"
    Public Const K_WINCTRL As String = "WINCTRL"
    ''' <summary>
    ''' Comma-separated name=value lists in the form of a browser window feature string; this one
    ''' asks for a window 800 wide and 600 high with toolbar, menu bar, scroll bars and resizing on.
    ''' It differs from K_WINCTRLRESIZE only by copyhistory, and K_WINCTRLRESIZE and
    ''' K_WINCTRLDEFaultFull hold identical text.
    ''' </summary>
    Public Const K_WINCTRLWSHP As String = "toolbar=1,location=1,directiories=1,menubar=1,scrollbars=1,resizable=1,copyhistory=1,status=1,height=600,width=800"
    Public Const K_WINCTRLRESIZE As String = "toolbar=1,location=1,directiories=1,menubar=1,scrollbars=1,resizable=1,status=1,height=600,width=800"
    Public Const K_WINCTRLDEFaultFull As String = "toolbar=1,location=1,directiories=1,menubar=1,scrollbars=1,resizable=1,status=1,height=600,width=800"
    ''' <summary>
    ''' This shorter list names some features without values and leaves the rest out, asking for a
    ''' 600 by 450 window.
    ''' </summary>
    Public Const K_WINCTRLDEFAULT As String = "width=600,height=450,scrollbars,status"
    Public Const K_WSHPURL As String = "ComputeParams.aspx"
    Public Const K_NWISConfig As String = "NWISConfig/NWISLayers"

    Public Const K_OUTTYPE As String = "OUTTYPE"
    Public Const K_ZIPOUT As String = "ZIPOUT"
    Public Const K_DOWNLOADURL As String = "DownloadURL"
    Public Const K_NETWORKNAME As String = "NetworkName"
    Public Const K_ForWS As String = "ForWS"
    Public Const K_WSMsg As String = "WSMsg"
    Public Const K_ExcludedFields As String = "ExcludedFields"
    Public Const K_EDITACTION As String = "EditAction"

    ''' <summary>
    ''' One Hashtable shared by the whole process; keys and values are typed Object, so readers must
    ''' cast what they take out. Add throws on a key already present while assigning through the
    ''' indexer overwrites it, and Hashtable allows many readers alongside one writer but not
    ''' several writers at once.
    ''' </summary>
    Public Shared htReturnMsg As New Hashtable

    Public Const K_TRACEDIR As String = "TRACEDIR"
    Public Const K_NHDLAYERS As String = "NHDLayers"

    Public Const K_NETWORKSRELATEDLAYERS As String = "NetworkRelatedLayers"
    Public Const K_NETWORKMAPSERVICEHOST As String = "NetworkMapServiceHost"
    Public Const K_NETWORKMAPSERVICENAME As String = "NetworkMapServiceName"
    Public Const K_NETWORKMAPSERVICEDATAFRAME As String = "NetworkMapServiceDataframe"
    Public Const K_TRACERESULTS As String = "TraceResults"
    Public Const K_SHOWTRACERESULT As String = "ShowTraceResults"
    Public Const k_TRACEREPORT As String = "TraceReport"
    Public Const k_UPLOADEDTABLE As String = "UPLOADEDTABLE"

    Public Const K_SERVERMSG As String = "ServerMsg"
    Public Const K_LINEARREFLAYERNAME As String = "LinearRefLayerName"
    Public Const K_MEASURE As String = "Measure"
    Public Const K_LINEARREFCODE As String = "LinearRefCode"

    Public Const K_USEREGULATEDSTATION As String = "UseRegulatedStation"
    Public Const K_SELECTEDEXTENT As String = "SelectedExtent"
    Public Const K_AREATAG As String = "AREATAG"
    Public Const K_MAX As String = "MAX"
    Public Const K_MIN As String = "MIN"

    Public Const AK_DEBUG As String = "ApDebug"
    Public Const KP_CS As String = "CS"
    Public Const K_ZOOMLAT As String = "ZoomLat"
    Public Const K_ZOOMLON As String = "ZoomLon"

    Public Const K_GEOPRJTYPE As String = "GeoPrjType"
    Public Const K_ZOOMX As String = "ZoomX"
    Public Const K_ZOOMY As String = "ZoomY"

    Public Const K_REGRESSIONFLOWS As String = "RegressionFlows"
    Public Const K_REGRESSIONYEARS As String = "RegressionYears"

    Public Const K_DOWNSTREAMSTATIONAREA As String = "DownstreamStationArea"
    Public Const K_DOWNSTREAMSTATIONFLOWS As String = "DownstreamStationFlows"
    Public Const K_DOWNSTREAMUNGAGEDFLOWS As String = "DownstreamUngagedFlows"
    Public Const K_DOWNSTREAMGAGEESTIMATEDFLOWS As String = "DownstreamGageEstimatedFlows"
    Public Const K_DOWNSTREAMSTATIONYEARS As String = "DownstreamStationYears"
    Public Const K_DOWNSTREAMGAGEYEARS As String = "DownstreamGageYears"
    Public Const K_GAGEESTIMATEDFLOWS As String = "GageEstimatedFlows"
    Public Const K_STATIONAREA As String = "StationArea"
    Public Const K_GAGEYEARS As String = "GageYears"

    Public Const K_UPSTREAMSTATIONAREA As String = "UpstreamStationArea"
    Public Const K_UPSTREAMSTATIONFLOWS As String = "UpstreamStationFlows"
    Public Const K_UPSTREAMUNGAGEDFLOWS As String = "UpstreamUngagedFlows"
    Public Const K_UPSTREAMGAGEESTIMATEDFLOWS As String = "UpstreamGageEstimatedFlows"
    Public Const K_UPSTREAMSTATIONYEARS As String = "UpstreamStationYears"
    Public Const K_UPSTREAMGAGEYEARS As String = "UpstreamGageYears"

    Public Const K_STATLABEL As String = "StatLabel"
    Public Const K_STATLABELDESC As String = "StatLabelDesc"
    Public Const K_STATLABELANDDESC As String = "StatLabelandDesc"

    Public Const K_STATTYPE As String = "StatType"
    Public Const K_STATTYPEDESC As String = "StatTypeDesc"
    Public Const K_STATTYPEANDDESC As String = "StatTypeAndDesc"
    Public Const K_STATTYPEVALUE As String = "StatTypeValue"

    Public Const K_LAT As String = "LAT"
    Public Const K_LON As String = "LON"
    Public Const K_SCENARIOS As String = "SCENARIOS"
    Public Const K_XMLSTRING As String = "XMLSTRING"
    Public Const K_REGIONNSSAREATAG As String = "REGIONNSSAREATAG"
    ''' <summary>
    ''' Lowercase unlike its neighbours; where such strings serve as keys in dConfigs, whose default
    ''' comparer is case-sensitive, stabbr and STABBR are different entries.
    ''' </summary>
    Public Const K_REQ_STABBR As String = "stabbr"

    Public Const K_DELINEATIONSCALE As String = "DelineationScale"
    Public Const K_MAXNUMBEROFSELECTEDFEATURES As String = "MaxNumberOfSelectedFeatures"
    Public Const K_UPSTREAMSTATIONGAGEFLOWS As String = "UpstreamStationGageFlows"
    Public Const K_DOWNSTREAMSTATIONGAGEFLOWS As String = "DownstreamStationGageFlows"
    Public Const K_lPOINTELEV As String = "lPointElev"
    Public Const K_HUCINDEXES As String = "HUCINDEXES"
    Public Const K_nINTERVALS As String = "nIntervals"
    Public Const K_MapUnits As String = "MapUnits"
    Public Const K_ApLayersDEM As String = "ApLayersDEM"
    Public Const K_PARAMDELIMITER As String = "PARAMDELIMITER"
    Public Const K_NHDNetwork As String = "NHDNetwork"
    Public Const K_NHDTrace As String = "NHDTrace"
    Public Const K_GageFlows As String = "GageFlows"
    Public Const K_LSTPOINTS As String = "LSTPOINTS"

    ''' <summary>
    ''' Shared string-to-string map using the default ordinal, case-sensitive comparer, so CS and cs
    ''' are separate keys. Reading a missing key through the indexer throws KeyNotFoundException, so
    ''' a caller unsure of a key should use TryGetValue or ContainsKey. Dictionary is not safe for a
    ''' write running alongside any other access, and nothing here locks it.
    ''' </summary>
    Public Shared dConfigs As New Dictionary(Of String, String)

End Class
