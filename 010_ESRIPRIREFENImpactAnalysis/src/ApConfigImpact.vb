' Holds the fixed strings that the impact analysis code shares with its XML configuration and its
' geodatabase: the configuration file name and category, setting keys, layer and table names, and
' field names. Because the class is Partial and inherits ApConfig, these constants join whatever
' else the class declares and sit beside the base configuration members. There is no state or
' method here, so no call order applies; changing a value changes every lookup made through that
' constant.
Imports ESRI.PRIREFEN.ApHydro

Partial Public Class ApConfigImpact
    Inherits ApConfig

    ''' <summary>
    ''' XML_CONFIG and ConfigFileName hold the same file name, so editing only one leaves the two
    ''' out of step.
    ''' </summary>
    Public Const XML_CONFIG As String = "ArcHydroTools.xml"

    Public Const ConfigFileName As String = "ArcHydroTools.xml"
    Public Const K_ApCatName As String = "ImpactAnalysis"

    ''' <summary>
    ''' The leading ::/ is the form used to address a topic inside a compiled HTML Help (.chm) file,
    ''' so a topic file name is appended after it.
    ''' </summary>
    Public Const K_CHMHelpTopicPrefix As String = "::/ARCHYDRO_rtf/"
    Public Const K_SNAPTOLERANCENUMCELLS As String = "SnapToleranceNumCells"

    Public Const K_ApWebLayers As String = "ApWebLayers"

    Public Const K_OUTPUTTYPE As String = "OutputType"
    Public Const K_EXPORTDIR As String = "ExportDir"


    Public Const K_REPORTTEMPLATE As String = "ReportTemplate"

    Public Const K_MAPTEMPLATELOCATION As String = "MapTemplateLocation"

    ''' <summary>
    ''' The CU-prefixed trace names further down are distinct strings from these, so both sets of
    ''' outputs can exist side by side.
    ''' </summary>
    Public Const LN_IMPACTTRACE As String = "ImpactTrace"

    Public Const LN_TRACEPATHTABLE As String = "TracePath"

    Public Const LN_CUIMPACTTRACE As String = "CUImpactTrace"
    Public Const LN_CUTRACEPATHTABLE As String = "CUTracePath"

    Public Const LN_TRACEPATHDETAILSTABLE As String = "TracePathDetails"


    Public Const LN_REPORTLAYER As String = "REPORTLAYER"
    Public Const FN_BOUNDARYID As String = "BOUNDARYID"
    Public Const FN_SEQUENCEID As String = "SEQUENCEID"
    Public Const FN_DISTANCE As String = "DISTANCE"
    Public Const FN_CUMDIST As String = "CUMDIST"
    Public Const FN_LENGTHKM As String = "LENGTHKM"
    Public Const FN_GNISNAME As String = "GNIS_NAME"
    Public Const FN_GNISID As String = "GNIS_ID"

    Public Const FN_IMPACTID As String = "IMPACTID"
    Public Const FN_DESCRIPTION As String = "DESCRIPTION"
    ''' <summary>
    ''' FN_CUNAME resolves to the generic column NAME, not to a CU-specific name.
    ''' </summary>
    Public Const FN_CUNAME As String = "NAME"
    Public Const FN_PROJECTMANAGER As String = "PROJECTMGR"

    Public Const FN_FROMFIELD As String = "FROMFIELD"
    Public Const FN_TOFIELD As String = "TOFIELD"
    Public Const FN_VALUEFIELD As String = "VALUEFIELD"

    Public Const FN_FILENAME As String = "FILENAME"
    Public Const FN_FILEPATH As String = "FILEPATH"


    Public Const FN_REPORTCODE As String = "REPORTCODE"
    Public Const K_GENERATEREPORT As String = "GenerateReport"
    Public Const K_EXPORTDATA As String = "ExportData"


    ''' <summary>
    ''' The value is CUSTTYPE, so configuration entries must use that spelling rather than the
    ''' constant's name.
    ''' </summary>
    Public Const K_CUSSTYPE As String = "CUSTTYPE"
    Public Const K_CUSTOPNAME As String = "CUSTOPNAME"
    Public Const K_PROGMGR As String = "PROGMGR"


    Public Const K_MAP As String = "MAP"
    Public Const K_FORMAT As String = "FORMAT"
    Public Const K_APLAYER As String = "APLAYER"
    Public Const K_IMAGE As String = "IMAGE"
    Public Const K_SORT As String = "SORT"
    ''' <summary>
    ''' The long and short word for each sort direction are separate constants, so accepting either
    ''' spelling means checking both.
    ''' </summary>
    Public Const K_ASCENDING As String = "ASCENDING"
    Public Const K_ASC As String = "ASC"
    Public Const K_DESCENDING As String = "DESCENDING"
    Public Const K_DESC1 As String = "DESC"
    Public Const K_PREFIX As String = "PREFIX"
    Public Const K_SUFFIX As String = "SUFFIX"
    Public Const K_ORDER As String = "ORDER"
    Public Const K_WHERECLAUSE As String = "WHERECLAUSE"
    Public Const K_SHOWHEADER As String = "SHOWHEADER"
    Public Const K_MAPTEMPLATE As String = "MAPTEMPLATE"
    Public Const K_MAPRESOLUTION As String = "MAPRESOLUTION"
    Public Const K_MAPEXTENT As String = "MAPEXTENT"
    Public Const K_QUERYDEF As String = "QUERYDEF"
    Public Const K_LATNAD27 As String = "LATNAD27"
    Public Const K_LONNAD27 As String = "LONNAD27"

    Public Const K_USEINDEXLAYER As String = "USEINDEXLAYER"

    ''' <summary>
    ''' This is ProjectMgr in mixed case, while FN_PROJECTMANAGER is PROJECTMGR; they match each
    ''' other only under a case-insensitive comparison.
    ''' </summary>
    Public Const K_PROJECTMGR As String = "ProjectMgr"
    Public Const K_DISTANCEUNIT As String = "DistanceUnit"

    Public Const K_NHDNETWORK As String = "NHDNetwork"

    Public Const k_CUSTOMFUNCTIONNODE As String = "CustomFunctionNode"

    Public Const K_NETFEATURES As String = "NETFEATURES"
    Public Const K_INTERSECTPOINT As String = "INTERSECTPOINT"
    Public Const K_INTERSECTMEASURE As String = "INTERSECTMEASURE"

    Public Const K_LOIDS As String = "LOIDS"
    Public Const k_TRACEPATH As String = "TRACEPATH"
    Public Const K_FIELDLIST As String = "FIELDLIST"
    ''' <summary>
    ''' Unlike the keys around it, this is readable text with a space rather than an identifier.
    ''' </summary>
    Public Const K_UNNAMEDSTREAM As String = "Unnamed stream"

    Public Const K_DISTTONETWORK As String = "DISTTONETWORK"

    Public Const K_CUTRACEPATHCURSOR As String = "CUTRACEPATHCURSOR"


End Class
