' Gathers the text names the program uses for geodatabase fields (FN_ prefix), layers and tables
' (LN_ prefix), configuration and session keys (K_ and KR_ prefixes), form control names (CN_ and
' WF_) and connection strings (DBCN_), plus a few negative integer codes, as compile-time
' constants on one class. Each is a Public Const, so callers read it as ApConfig.Name with no
' instance. The compiler copies the value into every caller, so changing a value means rebuilding
' every assembly that uses it. Several constants hold the same text as others, and a few differ
' only in letter case; the comments below pair them. The class also holds shared fields, with one
' copy per application domain.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework

<System.CLSCompliant(False)> Partial Public Class ApConfig
    Inherits ApConfigWork
    ''' <summary>
    ''' Shared, so one value serves every ApConfig and every class derived from it. Protected lets
    ''' derived classes read and set it while keeping it hidden from outside callers; setting it
    ''' from one place changes it for all users at once.
    ''' </summary>
    Protected Shared m_ConfigNodeName As String

    ''' <summary>
    ''' The value is a dotted, namespace-style name rather than a single word like the field and
    ''' layer names below. Code that compares against it has to match the whole text, dots included.
    ''' </summary>
    Public Const K_ApUniqueIDMgrExt As String = "ESRI.PRIREFEN.ApUniqueIDMgrExt"

    ''' <summary>
    ''' Holds the key text "APPPATH", not a path itself. Any path is stored or looked up under this
    ''' key.
    ''' </summary>
    Public Const K_APPPATH As String = "APPPATH"

    ''' <summary>
    ''' The leading underscore means that, when concatenated after another name, it forms a suffixed
    ''' name, the same way LN_FS_SUFFIX does for the flow-split tables.
    ''' </summary>
    Public Const K_FN_INDEX As String = "_Index"
    ''' <summary>
    ''' Private and Shared, so only members of this class can reach it, and one value is held for
    ''' the whole application domain rather than per instance.
    ''' </summary>
    Private Shared mExePath As String
#Region "Hydro Constants"
    'Fields in hydrography layers

    Public Const FN_HYDROID As String = "HYDROID"                     'in River, Lake, Canal, Stream
    ''' <summary>
    ''' Like all FN_ constants, the value is the literal column name. Renaming a column in the
    ''' geodatabase schema means changing this text, and the identifier on the left can stay as it
    ''' is.
    ''' </summary>
    Public Const FN_NEXTDOWNID As String = "NEXTDOWNID"               'in River, Lake, Canal, Stream
    ''' <summary>
    ''' FN_FROMNODE/FN_TONODE and FN_FROM_NODE/FN_TO_NODE differ only by the underscore in their
    ''' values. They name two distinct columns, so code reading node ids has to use the pair that
    ''' matches the table it opens.
    ''' </summary>
    Public Const FN_FROMNODE As String = "FROMNODE"                   'in River, Land, Canal, Stream
    Public Const FN_TONODE As String = "TONODE"                       'in River, Land, Canal, Stream
    Public Const FN_FROM_NODE As String = "FROM_NODE"                 'in River, Land, Canal, Stream
    Public Const FN_TO_NODE As String = "TO_NODE"                     'in River, Land, Canal, Stream
    ''' <summary>
    ''' FN_DRAINID holds the same text "DRAINID" as K_DRAINID further down. The same word therefore
    ''' serves as a column name and as a key.
    ''' </summary>
    Public Const FN_DRAINID As String = "DRAINID"                     'in DrainageLine
    Public Const FN_GRIDID As String = "GRIDID"                       'in DrainageLine
    Public Const FN_FROMELEV As String = "FROMELEV"                   'in DrainageLine
    Public Const FN_TOELEV As String = "TOELEV"                       'in DrainageLine
    Public Const FN_ELEVOLD As String = "ELEVOLD"                     'in DrainageLine, DerangedPoly
    Public Const FN_ELEVNEW As String = "ELEVNEW"                     'in DrainageLine, DerangedPoly
    Public Const FN_LINE2DID As String = "LINE2DID"                   'in Line2D
    Public Const FN_LINE3DID As String = "LINE3DID"                   'in Line3D
    ''' <summary>
    ''' Unlike its upper-case neighbours, the value is in mixed case ("LineID"). Lookups that treat
    ''' case as significant must match it exactly.
    ''' </summary>
    Public Const FN_LINEID As String = "LineID"
    Public Const FN_ISSINK As String = "ISSINK"                       'in DerangedPoly, Sink
    Public Const FN_FEATUREID As String = "FEATUREID"                 'in Sink
    Public Const FN_KEYFROM As String = "KEYFROM"                     'in Sink
    Public Const FN_KEYTO As String = "KEYTO"                         'in Sink
    Public Const FN_PCTFROM As String = "PCTFROM"                     'in Sink
    Public Const FN_PCTTO As String = "PCTTO"                         'in Sink
    Public Const FN_SNAPPED As String = "SNAPPED"                     'in Sink
    Public Const FN_DISTSNAPPED As String = "DISTSNAPPED"             'in Sink
    Public Const FN_FILLDEPTH As String = "FILLDEPTH"                 'in Depression, Sink
    Public Const FN_FILLAREA As String = "FILLAREA"                   'in Depression, Sink
    Public Const FN_FILLVOLUME As String = "FILLVOLUME"               'in Depression, Sink
    ''' <summary>
    ''' The value is "DRAINAREA", not "DRAINAGEAREA", and it is the same text as FN_DRAINAREA in the
    ''' WCAEP region. Both identifiers reach one column, and editing one leaves the other unchanged.
    ''' </summary>
    Public Const FN_DRAINAGEAREA As String = "DRAINAREA"                   'in Depression, Sink, CentroidDrainLine
    Public Const FN_BOTTOMELEV As String = "BOTTOMELEV"               'in Depression, Sink
    Public Const FN_FILLELEV As String = "FILLELEV"                   'in Depression, Sink
    Public Const FN_LEVELELEV As String = "LEVELELEV"                 'in Depression, Sink
    Public Const FN_SINKID As String = "SINKID"                       'in Sink, FlowDir
    Public Const FN_DEPRID As String = "DEPRID"                       'in Depression, Catchment, Link, SINK
    Public Const FN_LINKID As String = "LINKID"                       'in Link, FlowDir
    Public Const FN_LUCODE As String = "LANDUSECODE"                  'in SoilLU
    Public Const FN_SOILCODE As String = "SOILCODE"                   'in SoilLU
    Public Const FN_PCTIMP As String = "PCTIMP"                       'in LandUse Lookup
    Public Const FN_DCIA As String = "DCIA"                           'in LandUse Lookup
    Public Const FN_KSAT As String = "KSAT"                           'in Soil Lookup
    Public Const FN_SOILSTORAGE As String = "SOILSTORAGE"             'in Soil Lookup
    Public Const FN_SOILSUCTION As String = "SOILSUCTION"             'in Soil Lookup
    Public Const FN_POROSITY As String = "POROSITY"                   'in Soil Lookup
    ''' <summary>
    ''' FN_TSVARID reads "VARID", while FN_TSVARID_DEFVARTABLE reads "HYDROID", the same text as
    ''' FN_HYDROID. The variable id is therefore found under a different column name depending on
    ''' which of the two constants the caller picks.
    ''' </summary>
    Public Const FN_TSVARID As String = "VARID"                       'in Timeseries
    Public Const FN_TSVARID_DEFVARTABLE As String = "HYDROID"         'in Timeseries
    Public Const FN_TSTIME As String = "TSTIME"
    ''' <summary>
    ''' FN_TSTIMEDBL and FN_TSTIME_DBL both hold "TSTIME_DBL". They are interchangeable, but each
    ''' must be edited separately if the column is renamed.
    ''' </summary>
    Public Const FN_TSTIMEDBL As String = "TSTIME_DBL"
    Public Const FN_TSVALUE As String = "TSVALUE"
    Public Const FN_TSTIMESTEP As String = "TIMESTEP"                 'in VariableDefinition table
    Public Const FN_TSTIMEUNITS As String = "TIMEUNITS"               'in VariableDefinition table
    Public Const FN_TSVARNAME As String = "VARNAME"                   'in VariableDefinition table 

    ''' <summary>
    ''' Same text as FN_FEATUREID ("FEATUREID"), so a time-series caller and a Sink caller reach an
    ''' identically named column.
    ''' </summary>
    Public Const FN_TSFEATUREID As String = "FEATUREID"                 'in VariableDefinition table
    ''' <summary>
    ''' Same text as FN_DATATYPE in the WCAEP region.
    ''' </summary>
    Public Const FN_TSDATATYPE As String = "DATATYPE"                   'in VariableDefinition table
    Public Const FN_TSTIME_DBL As String = "TSTIME_DBL"                   'in VariableDefinition table
    'Shared Fields

    Public Const FN_MINELEV As String = "MINELEV"                     'DrainageLine
    ''' <summary>
    ''' FN_MINELEV and FN_MAXELEV hold plain upper-case column names, MINELEV and MAXELEV.
    ''' </summary>
    Public Const FN_MAXELEV As String = "MAXELEV"                     'DrainageLine


    Public Const FN_ISPITTED As String = "ISPITTED"                   'Preferential Link Layer

    ''' <summary>
    ''' The FITGRID constants that follow use abbreviated values that differ from their identifiers;
    ''' for example, FN_SLICEELEV is "SLCELEV" and FN_SLICEPERIMETER is "SLCPERIMETER". Search a
    ''' schema by the value, not by the identifier.
    ''' </summary>
    Public Const FN_ISINCLUDED As String = "ISINCLUDED"               'FITGRID
    Public Const FN_FEATUREID1 As String = "FEATUREID1"               'layer 
    Public Const FN_FEATUREID2 As String = "FEATUREID2"               'layer 
    Public Const FN_CATCHMENTID1 As String = "CATCHMENTID1"           'layer 
    Public Const FN_CATCHMENTID2 As String = "CATCHMENTID2"           'layer 

    Public Const FN_CONNECTTYPE As String = "CONNECTTYPE"             'layer 

    Public Const FN_TOPELEV As String = "TOPELEV"                     'FITGRID
    Public Const FN_SLICEELEV As String = "SLCELEV"                   'FITGRID
    Public Const FN_SLICEWIDTH As String = "SLCWIDTH"                 'FITGRID
    Public Const FN_SLICEAREA As String = "SLCAREA"                 'FITGRID
    ''' <summary>
    ''' "CUMAREA" is also the value of FN_CUM_AREA in the WCAEP region, so either identifier
    ''' resolves to the same column text.
    ''' </summary>
    Public Const FN_CUMAREA As String = "CUMAREA"                 'FITGRID
    Public Const FN_CUMVOLUME As String = "CUMVOLUME"                 'FITGRID
    Public Const FN_SLICEPERIMETER As String = "SLCPERIMETER"                 'FITGRID

    'cross section layer
    Public Const FN_MPCT As String = "STATIONMPCT" ' measure percent
    ''' <summary>
    ''' FN_MPCT, FN_MFRA and FN_MLEN share the "STATIONM" prefix in their values and differ only in
    ''' the last three letters.
    ''' </summary>
    Public Const FN_MFRA As String = "STATIONMFRA"
    Public Const FN_MLEN As String = "STATIONMLEN" 'measure position

    'Newly added fields for json
    Public Const FN_INCLUDECONNECT_DESC As String = "INCLUDECONNECT_DESC"
    ''' <summary>
    ''' Same text as FN_HYDRAULIC_TYPE_DESC under the pattern constants, and
    ''' FN_JUNCTIONPLACEMENT_DESC likewise equals FN_JUNCTION_PLACEMENT_DESC. The identifiers in
    ''' each pair are interchangeable.
    ''' </summary>
    Public Const FN_HYDRAULICTYPE_DESC As String = "HYDRAULIC_TYPE_DESC"
    Public Const FN_ANCILLARYROLE As String = "ANCILLARYROLE"
    Public Const FN_JUNCTIONPLACEMENT_DESC As String = "JUNCTION_PLACEMENT_DESC"
    Public Const FN_JUNCTIONTYPE_DESC As String = "JUNCTION_TYPE_DESC"
    Public Const FN_HYDROEDGE_TYPE_DESC As String = "HYDROEDGE_TYPE_DESC"
    ''' <summary>
    ''' The HYDROEDGE_ values are prefixed versions of the plain _DESC names above, so they are
    ''' separate columns, not aliases.
    ''' </summary>
    Public Const FN_HYDROEDGE_HYDRAULICTYPE_DESC As String = "HYDROEDGE_HYDRAULIC_TYPE_DESC"
    Public Const FN_HYDROEDGE_PLACEMENT_TXT As String = "HYDROEDGE_PLACEMENT_TXT"
    'Added for json
    Public Const FN_FTYPE As String = "FTYPE"
    Public Const FN_FLOWDIR As String = "FLOWDIR"
    Public Const FN_GROUPFDR As String = "GROUPFDR"
    Public Const FN_GROUPLINK As String = "GROUPLINK"
    Public Const FN_EDGETYPE As String = "EDGETYPE"
    Public Const FN_ENABLED As String = "ENABLED"
    Public Const FN_ISPREFERRED As String = "ISPREFERRED"
    ''' <summary>
    ''' FN_FNID and FN_TNID hold short upper-case values, and their identifiers match their values
    ''' exactly.
    ''' </summary>
    Public Const FN_FNID As String = "FNID"
    Public Const FN_TNID As String = "TNID"
    Public Const FN_ISFLIPPED As String = "ISFLIPPED"
    Public Const FN_POINT_TYPE_DESC As String = "POINT_TYPE_DESC"

    'VBCExtension
    Public Const FN_GROUPID As String = "GROUPID"
    Public Const FN_ISTERMINAL As String = "ISTERMINAL"
    Public Const FN_ISNEWTERMINAL As String = "ISNEWTERMINAL"
    Public Const FN_ISCONNECTED As String = "ISCONNECTED"

    ''' <summary>
    ''' The value "WETPERIFT" is shorter than the identifier and does not contain the word
    ''' PERIMETER. A search of schemas by identifier text will not find it.
    ''' </summary>
    Public Const FN_WETTEDPERIMETER As String = "WETPERIFT"
    Public Const FN_CSAREAFT2 As String = "CSAREAFT2"
    Public Const FN_MANNINGSN As String = "MANNINGSN"
    Public Const FN_TT_CONCENTRATED As String = "TT_CONCENTRATED"
    Public Const FN_TT_PIPE As String = "TT_PIPE"
    Public Const FN_TT_CHANNEL As String = "TT_CHANNEL"
    Public Const FN_PAVED As String = "PAVED"
    ''' <summary>
    ''' FN_CON_SLOPE's value is "CONSLPFPF", and FN_VELOCITY_FPS's is "VEL_FPS". In both, the value
    ''' differs from the identifier.
    ''' </summary>
    Public Const FN_CON_SLOPE As String = "CONSLPFPF"
    Public Const FN_VELOCITY_FPS As String = "VEL_FPS"
    Public Const FN_SLPFM As String = "SLPFM"
    ''' <summary>
    ''' FN_SLP1085FM and FN_SLP1085 differ by the trailing "FM" and name two separate columns.
    ''' </summary>
    Public Const FN_SLP1085FM As String = "SLP1085FM"
    Public Const FN_SLP1085 As String = "SLP1085"

#Region "BBG"
    ''' <summary>
    ''' Same text "SLP" as FN_ENDPOINTS_SLOPE in the WCAEP region. FN_LENGTHMI likewise equals
    ''' FN_LENGTHINMILE, FN_ELEVUP equals FN_USELEVATION, and FN_ELEVDS equals FN_DSELEVATION.
    ''' </summary>
    Public Const FN_SLP As String = "SLP"
    Public Const FN_LENGTHMI As String = "LENGTHMI"
    Public Const FN_ELEVUP As String = "ELEVUP"
    Public Const FN_ELEVDS As String = "ELEVDS"
    Public Const FN_ELEV85 As String = "ELEV85"
    Public Const FN_ELEV10 As String = "ELEV10"
    ''' <summary>
    ''' FN_ELEV reads "ELEV", which is a different column from FN_ELEVATION's "ELEVATION".
    ''' </summary>
    Public Const FN_ELEV As String = "ELEV"
    ''' <summary>
    ''' The identifier is in mixed case, but the value is fully upper case ("QCVALUE").
    ''' </summary>
    Public Const FN_QCValue As String = "QCVALUE"
#End Region

    'xpoint extension
    Public Const FN_OMITUP As String = "OMITUP"
    ''' <summary>
    ''' Closes the xpoint group; the #Region and #End Region lines only fold code in the editor and
    ''' add nothing to the compiled constants.
    ''' </summary>
    Public Const FN_WEIGHTED As String = "WEIGHTED"

#End Region

    ' added for adding info to the island in stream gv task.
    Public Const LN_FUNCTIONALPATCH As String = "FunctionalPatch"
    ''' <summary>
    ''' LN_ constants hold layer or table names, compared as text when a layer is located.
    ''' LN_FUNCTIONALPATCH and LN_FUNCTIONALPATCHMR differ only by the "MultipleRecs" suffix.
    ''' </summary>
    Public Const LN_FUNCTIONALPATCHMR As String = "FunctionalPatchMultipleRecs"
    Public Const LN_CONNECTIONPOINT_PATCH As String = "ConnectionPointPatch"
    ''' <summary>
    ''' The layer name "FITGRID" has the same text as the FITGRID label used beside the slice fields
    ''' above.
    ''' </summary>
    Public Const LN_FITGRID As String = "FITGRID"
    Public Const LN_EFMUnitPATCH As String = "UnitPatch"
    Public Const LN_EFMCENTROID As String = "EFMCENTROID"
    Public Const LN_EFMHD As String = "EFMHD"

    ''' <summary>
    ''' The FID-style names in this group mix cases and underscore placements, as in "Input_FID",
    ''' "IN_FID" and "ORIG_FID". Each must be matched exactly as written.
    ''' </summary>
    Public Const FN_InputFID As String = "Input_FID"
    Public Const FN_DIST As String = "DIST"
    Public Const FN_INFID As String = "IN_FID"
    Public Const FN_NEARFID As String = "NEAR_FID"
    Public Const FN_NEARDIST As String = "NEAR_DIST"
    Public Const FN_ORIG_FID As String = "ORIG_FID"

    ''' <summary>
    ''' FN_ZONEID through FN_LayerName use mixed-case values, unlike most FN_ constants in this
    ''' class.
    ''' </summary>
    Public Const FN_ZONEID As String = "ZoneID"
    Public Const FN_VALUESUM As String = "ValueSum"
    Public Const FN_IsValid As String = "IsValid"
    Public Const FN_ValidCount As String = "ValidCount"
    Public Const FN_ValidSum As String = "ValidSum"
    Public Const FN_LayerName As String = "LayerName"

#Region "COMPUNIT LAYER"
    ''' <summary>
    ''' Several layers in the COMPUNIT group share the suffix "DEM" or "Grid" in their values. The
    ''' trailing comments record the step in which each one is produced.
    ''' </summary>
    Public Const LN_RAWDEM As String = "RawDEM" 'generated in Create TopoSheet Using TIN
    Public Const LN_DEM As String = "DEM"  'converted from contourdem
    Public Const LN_AGREEDEM As String = "AgreeDEM"  'Update ReDEM
    ''' <summary>
    ''' "ExtWallPoly" is also the value of LN_EXTERNALWALLPOLY, further down, so both identifiers
    ''' open the same layer.
    ''' </summary>
    Public Const LN_EXTWALLPOLY As String = "ExtWallPoly" 'user digit
    Public Const LN_AGREESTREAM As String = "AgreeStream"  'Update ReDEM
    Public Const LN_HYDRODEM As String = "HydroDEM"  'Update ReDEM
    Public Const LN_FLOWDIRGRID As String = "FlowDirGrid" 'Generate flow dir grid
    Public Const LN_FLOWACCGRID As String = "FlowAccGrid" 'Generate flow dir grid
    Public Const LN_STREAMGRID As String = "StreamGrid" 'Generate flow dir grid
    ''' <summary>
    ''' LN_SNAPSTREAMGRID and LN_SNAPPOINT share the "Snap" prefix in their values.
    ''' </summary>
    Public Const LN_SNAPSTREAMGRID As String = "SnapStreamGrid"
    Public Const LN_SNAPPOINT As String = "SnapPoint"
    Public Const LN_LINKGRID As String = "LinkGrid" 'Generate flow dir grid
    Public Const LN_CATCHMENTGRID As String = "CatchmentGrid"
    Public Const LN_DRAINAGELINE As String = "DrainageLine"
    ''' <summary>
    ''' The value equals LN_DRAINAGELINE &amp; LN_FS_SUFFIX: "DrainageLine" &amp; "_FS" gives
    ''' "DrainageLine_FS". If either constant changes, this one must be kept in step by hand.
    ''' </summary>
    Public Const LN_DRAINAGELINEFlOWSPLITTABLE As String = "DrainageLine_FS"
    ''' <summary>
    ''' The value equals LN_CATCHMENT &amp; LN_FS_SUFFIX: "Catchment" &amp; "_FS" gives
    ''' "Catchment_FS".
    ''' </summary>
    Public Const LN_CATCHMENTFLOWSPLITTABLE As String = "Catchment_FS"
    Public Const LN_DRAINAGEPOINT As String = "DrainagePoint"
    ''' <summary>
    ''' LN_DRAINAGEAREA is the layer name "DrainageArea", while FN_DRAINAGEAREA is the column name
    ''' "DRAINAREA". Their similar identifiers hold different text.
    ''' </summary>
    Public Const LN_DRAINAGEAREA As String = "DrainageArea"
    Public Const LN_DRAINEAV As String = "DrainEAV"

    Public Const LN_EXCLUSIONAREA As String = "ExclusionArea" 'user digit

    Public Const LN_AREA As String = "Area" 'user digit or correct

    Public Const LN_DERANGEDPOLYGON As String = "DerangedPoly"

    ''' <summary>
    ''' The two Draft layers put "Draft" in front of the values of LN_DERANGEDPOLYGON and of a sink
    ''' point name.
    ''' </summary>
    Public Const LN_DRAFTDERANGEDPOLYGON As String = "DraftDerangedPoly"
    Public Const LN_DRAFTSINKPOINT As String = "DraftSinkPoint"
    Public Const LN_POINT As String = "Point"
    Public Const LN_LINE As String = "Line"
    Public Const LN_LINERASTER As String = "LineRaster"
    Public Const LN_THIESSENPOLY As String = "ThiessenPoly"
    Public Const LN_ADJOINTCATCHMENT As String = "AdjointCatchment"

    ''' <summary>
    ''' The value is "UniqueID", the table name, as opposed to K_ApUniqueIDMgrExt's dotted name.
    ''' </summary>
    Public Const LN_UNIQUEIDTABLE As String = "UniqueID"

    ' work
    'Sink depression catchment relation table
    Public Const LN_INTERSECTPOLY As String = "IntersectPoly"
    ''' <summary>
    ''' LN_INTERSECTFROM and LN_INTERSECTTO go with LN_INTERSECTPOLY in the sink, depression and
    ''' catchment relation group.
    ''' </summary>
    Public Const LN_INTERSECTFROM As String = "IntersectFrom"
    Public Const LN_INTERSECTTO As String = "IntersectTo"


#End Region


#Region "Landscape Analysis Schema Constants"
    'MapAframework following 
    'plus thiessenpoly, drainageline above
    Public Const LN_STREAM As String = "Stream"
    ''' <summary>
    ''' LN_EDITPOINTS has a mixed-case layer name, like the other LN_ values.
    ''' </summary>
    Public Const LN_EDITPOINTS As String = "EditPoints"


    'New layers for the maps
    Public Const LN_STRSLPDEM As String = "StrSlpDEM"
    Public Const LN_FDRSTRADJ As String = "FdrStrAdj"
    Public Const LN_STREAMFLOWDIR As String = "StreamFlowDir"
    Public Const LN_SINKPOINT As String = "SinkPoint"
    Public Const LN_DEPRDRAINAGEPOLY As String = "DepressionDArea"
    Public Const LN_SINKDRAINAGEPOLY As String = "SinkDArea"
    Public Const LN_DEPRPOLY As String = "Depression"
    Public Const LN_SINKLINK As String = "SinkLink"
    Public Const LN_SINKWATERSHEDGRID As String = "SinkWatershedGrid"
    Public Const LN_SINKWATERSHED As String = "SinkWatershed"
    Public Const LN_PREFILLDEM As String = "PreFillDEM"
    ''' <summary>
    ''' LN_SINK ("Sink") and LN_SINKPOINT ("SinkPoint") are distinct names, so a lookup for one
    ''' never matches the other.
    ''' </summary>
    Public Const LN_SINK As String = "Sink"               'in ApConstants 
    Public Const LN_SINKPOLY As String = "SinkPoly"       'SinkDrainageArea or Sink Catchment

    Public Const LN_SOILLUPOLY As String = "SoilLUPoly"
    Public Const LN_GREENAMPTPOLY As String = "GreenAmptPoly"
    ''' <summary>
    ''' The value "SoilLUPrecipPoly" does not contain the identifier's "SLURP" text.
    ''' </summary>
    Public Const LN_SLURPPOLY As String = "SoilLUPrecipPoly"
    Public Const LN_SOILLOOKUP As String = "SoilLookup"
    Public Const LN_LANDUSELOOKUP As String = "LandUseLookup"
    Public Const LN_DCIAGRID As String = "DCIAGrid"
    Public Const LN_PCTIMPGRID As String = "PctImpGrid"
    Public Const LN_KSATGRID As String = "KSatGrid"
    ''' <summary>
    ''' LN_SSTORAGEGRID and LN_SSUCTIONGRID use abbreviated values, "SStGrid" and "SSuGrid", that
    ''' differ only in their third and fourth letters.
    ''' </summary>
    Public Const LN_SSTORAGEGRID As String = "SStGrid"
    Public Const LN_SSUCTIONGRID As String = "SSuGrid"
    Public Const LN_POROSITYGRID As String = "PorosityGrid"

    Public Const LN_VARIABLEDEFINITION As String = "VariableDefinition"
    ''' <summary>
    ''' The value is "TSTABLE", not "Timeseries".
    ''' </summary>
    Public Const LN_TIMESERIES As String = "TSTABLE"
    Public Const LN_TSTARGET As String = "TSTARGET"
    Public Const LN_DSSTSCATALOG As String = "DSSTSCATALOG"
    Public Const LN_TSLAYER As String = "TSLAYER"

    Public Const LN_SCHEMAPOLY As String = "SchemaPoly"           'input layer for extracting
    Public Const LN_SCHEMAJUNCTION As String = "SchemaJunction"   'input layer for extracting 
    Public Const LN_SCHEMALINK As String = "SchemaLink"           'input layer for extracting   
    Public Const LN_SCHEMANODE As String = "SchemaNode"           'input layer for extracting 

    Public Const LN_PROJECTAREA As String = "ProjectArea"         'in io_constants
    Public Const LN_PROJECTPOINT As String = "ProjectPoint"       'in io_constants
    Public Const LN_BATCHPOLYGON As String = "BatchPolygon"       'in io-constants
    ''' <summary>
    ''' LN_FILLDEM, LN_LEVELDEM and LN_PREFILLDEM all end in "DEM" and are separate layers.
    ''' </summary>
    Public Const LN_FILLDEM As String = "FillDEM"
    Public Const LN_BASINLENGTHGRID As String = "BasinLengthGrid"
    Public Const LN_LEVELDEM As String = "LevelDEM"               'in the whole mymap - frmsinkmerge
    Public Const LN_FLOWDIRRAWGRID As String = "RawFlowDir"
    Public Const LN_FLOWDIRFILLGRID As String = "FillFlowDir"
    Public Const LN_FLOWDIRDERANGEDGRID As String = "DerangedFlowDir"
    ''' <summary>
    ''' LN_SINKPOINTGRID, LN_SINKPOLYGRID and LN_FLOWDIRBOWLGRID keep the identifier's words in the
    ''' value but not always in the same order; LN_FLOWDIRBOWLGRID, for example, is "BowlFlowDir".
    ''' </summary>
    Public Const LN_SINKPOINTGRID As String = "SinkPointGrid"   'in ApConstants
    Public Const LN_SINKPOLYGRID As String = "SinkPolyGrid"   'in ApConstants
    Public Const LN_FLOWDIRBOWLGRID As String = "BowlFlowDir"   'in ApConstants

#End Region

#Region "Drainageline Compunit2 Snap pointWithLine Schema Constants"

    ''' <summary>
    ''' The value is "StreamLink", without the "Grid" that the identifier carries.
    ''' </summary>
    Public Const LN_STREAMLINKGRID As String = "StreamLink"
    Public Const LN_RIVER As String = "River"
    Public Const LN_HYDRORIVER As String = "HydroRiver"
    Public Const LN_HYDROLINKGRID As String = "HydroLinkGrid"
    ''' <summary>
    ''' The identifier is LN_Profile, but the value is "Line2Profile".
    ''' </summary>
    Public Const LN_Profile As String = "Line2Profile"


    'pattern
    Public Const LN_ROUTE_MUSK_CUNGE As String = "Route_MuskingumCunge"

#End Region

#Region "Website Extension Constant"
    ''' <summary>
    ''' The website extension layers use one-word or two-word mixed-case values.
    ''' </summary>
    Public Const LN_BASINHEADER As String = "BasinHeader"
    Public Const LN_CATCHMENT As String = "Catchment"
    Public Const LN_SUBBASINPOINT As String = "SubbasinPoint"
    Public Const LN_SUBBASIN As String = "Subbasin"
    Public Const LN_WATERSHED As String = "Watershed"
    Public Const LN_SUBWATERSHED As String = "Subwatershed"

    Public Const LN_SUBWATERSHEDPOINT As String = "SubwatershedPoint"
    Public Const LN_WATERSHEDPOINT As String = "WatershedPoint"
    Public Const LN_DRAINAGELINE3D As String = "DrainageLine3D"
    Public Const LN_LAKE As String = "Lake"

#End Region

#Region "RR Layer Constant"
    ''' <summary>
    ''' LN_NHDFLOWLINE and LN_NHDFLOW differ by the "line" suffix and name two layers.
    ''' </summary>
    Public Const LN_HYDRORIVERPOINTS As String = "HydroRiverPoints"
    Public Const LN_MAINFLOWPATH As String = "MainFlowPath"
    Public Const LN_NHDFLOWLINE As String = "NHDFlowline"
    Public Const LN_NHDFLOW As String = "NHDFlow"


#End Region

#Region "Longest Flow Path Contants"
    ''' <summary>
    ''' The longest-flow-path layer names all begin with "LongestFlowPath", followed by a suffix
    ''' that tells them apart.
    ''' </summary>
    Public Const LN_CENTROID As String = "Centroid"
    Public Const LN_LONGESTFLOWPATH As String = "LongestFlowPath"
    Public Const LN_LONGESTFLOWPATHTR55 As String = "LongestFlowPathTR55"
    Public Const LN_LONGESTFLOWPATHCAT As String = "LongestFlowPathCat"
    Public Const LN_LONGESTFLOWPATHADJCAT As String = "LongestFlowPathAdjCat"
    Public Const LN_LONGESTFLOWPATH3D As String = "LongestFlowPath3D"
    Public Const LN_SLP1085POINT As String = "Slp1085Point"
    ''' <summary>
    ''' The value spells "Flowpath" with a lower-case p, unlike LN_LONGESTFLOWPATH's
    ''' "LongestFlowPath", so a case-sensitive match between the two will fail.
    ''' </summary>
    Public Const LN_CENTROIDALLOGESTFLOWPATH As String = "CentroidalLongestFlowpath"
#End Region

#Region "Photo Module Constants"
    Public Const LN_TEMPPOLYGRID As String = "TempPolyGrid"
    Public Const LN_TEMPPOINT As String = "TempPoint"
    ''' <summary>
    ''' The value is "HMSHISTORY", not a word derived from the identifier.
    ''' </summary>
    Public Const LN_HISTORYTABLE As String = "HMSHISTORY"
#End Region

#Region "Project Raindrop"
    ''' <summary>
    ''' LN_SLOPE is "Slope", while LN_SLOPEGRID is "WshSlope".
    ''' </summary>
    Public Const LN_CNGRID As String = "CNGrid"
    Public Const LN_RAINFALL2YR As String = "Rainfall2Year"
    Public Const LN_RAINFALLDESIGN As String = "RainfallDesign"
    Public Const LN_SLOPE As String = "Slope"
    Public Const LN_SLOPEGRID As String = "WshSlope"

#End Region

    ''' <summary>
    ''' LN_HMSJUNCTION, LN_HMSNODE and LN_HMSLINK share the "HMS" prefix in their values.
    ''' </summary>
    Public Const LN_HMSJUNCTION As String = "HMSJunction"
    Public Const LN_HMSNODE As String = "HMSNode"
    Public Const LN_HMSLINK As String = "HMSLink"
    Public Const LN_CNLOOKUP As String = "CNLookup"
    ''' <summary>
    ''' The value "SoilLUCNGrid" does not match the identifier LN_STYPE_LUSE_CN.
    ''' </summary>
    Public Const LN_STYPE_LUSE_CN As String = "SoilLUCNGrid"
    Public Const LN_CNSTAT As String = "CNStat"

    Public Const LN_FLOW_BREAKPOINTS As String = "FlowBreakPoints"
    Public Const LN_BATCHPOINT As String = "BatchPoint"

#Region "HSPF Point Layers Constant"
    ''' <summary>
    ''' The HSPF point layer names keep their mixed case exactly as written.
    ''' </summary>
    Public Const LN_POINTSOURCE As String = "PointSource"
    Public Const LN_XPoint As String = "XPoint"
    Public Const LN_OUTLETPOINT As String = "OutletPoint"
#End Region

#Region "HMS"
    Public Const LN_FLOWLENGTH As String = "FlowLength"
    Public Const LN_FLOWPATH As String = "FlowPath"
    Public Const LN_FLOWLSPLIT As String = "FlowSplit"
    ''' <summary>
    ''' LN_HRAP and LN_SHG carry underscores in their values, "HRAP_Alb" and "SHG_Layer", unlike
    ''' most layer names.
    ''' </summary>
    Public Const LN_HRAP As String = "HRAP_Alb"
    Public Const LN_SHG As String = "SHG_Layer"
    Public Const LN_MODCLARKINTERSECT As String = "ModClarkIntersect"
    Public Const LN_SUBBASINPROJ As String = "SubbasinProj"
    Public Const LN_NEXRAD As String = "NexradPoly"

    ''' <summary>
    ''' LN_BASINLENGTH holds the same text as K_BASINLENGTH, further down, so one word serves as
    ''' both a layer name and a key.
    ''' </summary>
    Public Const LN_BASINLENGTHPOINT As String = "BasinLengthPoint"
    Public Const LN_BASINLENGTH As String = "BasinLength"

#End Region

    ''' <summary>
    ''' Same text as LN_EXTWALLPOLY in the COMPUNIT region.
    ''' </summary>
    Public Const LN_EXTERNALWALLPOLY As String = "ExtWallPoly"
    ''' <summary>
    ''' The value is "IntWallFeature", not "IntWallPoly".
    ''' </summary>
    Public Const LN_INTERNALWALLPOLY As String = "IntWallFeature"
    Public Const LN_BREACHLINE As String = "BreachLine"
    Public Const LN_WALLEDDEM As String = "WalledDEM"
    Public Const LN_DRAINAGEBOUNDARY As String = "DrainageBoundary"
    Public Const LN_DRAINCONN As String = "DrainConn"
    Public Const LN_EXTERNALBOUNDARY As String = "ExternalBoundary"
    Public Const LN_PREFERENTIALLINK As String = "PreferentialLink"
    Public Const LN_CROSSSECTION As String = "CrossSection"
    ''' <summary>
    ''' The value is "BndEWA".
    ''' </summary>
    Public Const LN_EWATABLE As String = "BndEWA"

    Public Const LN_LINE3D As String = "Line3D"
    Public Const LN_PATHTONETWORK3D As String = "PathtoNetwork3d"
    Public Const LN_INTERSECTPOINT As String = "IntersectPoint"
    Public Const LN_LINE2D As String = "Line2D"

    Public Const LN_SMOOTHLINE3D As String = "SmoothLine3D"
    Public Const LN_SETABLE As String = "SETable"
    Public Const LN_DRAINAGEBOUNDARYSMOOTH As String = "DrainageBoundarySmooth"
    Public Const LN_HYDROJUNCTION As String = "HydroJunction"
    Public Const LN_HYDROEDGE As String = "HydroEdge"
    ''' <summary>
    ''' The value is upper case with underscores, unlike the mixed-case layer names around it.
    ''' </summary>
    Public Const LN_HYDRAULICELEMENTPOINT As String = "HYDRAULIC_ELEMENT_POINT"

    Public Const LN_BOUNDARYDRAINAGELINE As String = "BoundaryDrainageLine"
    Public Const LN_TERRAINTIN As String = "TerrainTIN"
    Public Const LN_TERRAINDEM As String = "TerrainDEM"
    Public Const LN_PREFERENTIALNODE As String = "PreferentialNode"
    Public Const LN_GROUPBASIN As String = "GroupBasin"
    Public Const LN_GROUPJUNCTION As String = "GroupJunction"
    Public Const LN_GROUPHYDRODEM As String = "GroupHydroDEM"
    ''' <summary>
    ''' LN_GROUPFDR is the layer "GroupFlowDirGrid", while FN_GROUPFDR is the column "GROUPFDR".
    ''' LN_GROUPLINK ("GroupLink") and FN_GROUPLINK ("GROUPLINK") differ only in case.
    ''' </summary>
    Public Const LN_GROUPFDR As String = "GroupFlowDirGrid"
    Public Const LN_GROUPSINKPOLY As String = "GroupSinkPoly"
    Public Const LN_GROUPLINK As String = "GroupLink"
    Public Const LN_GROUPNODE As String = "GroupNode"
    ''' <summary>
    ''' "TR55Zone" differs from FN_TR55ZONE's "TR55ZONE" only in letter case.
    ''' </summary>
    Public Const LN_TR55ZONE As String = "TR55Zone"
    Public Const LN_CHANNEL As String = "Channel"
    ''' <summary>
    ''' LN_MANNINGSNGRID ("ManNGrid") and LN_TRAVELTIME ("TtGrid") use abbreviations that the
    ''' identifiers spell out.
    ''' </summary>
    Public Const LN_MANNINGSNGRID As String = "ManNGrid"
    Public Const LN_TRAVELTIME As String = "TtGrid"
    Public Const LN_SURFACEGRID As String = "SurfaceGrid"
    Public Const LN_SLOPEFPF As String = "Slopefpf"
    Public Const LN_RAINFALL2YRINCH As String = "Rain2YrInch"
    Public Const LN_GROUPLONGESTFLOWPATH As String = "GroupLongestFlowPath"

    'StreamStats
    Public Const LN_XSCUTLINES As String = "XSCutLines"
    ''' <summary>
    ''' LN_LINEARREFLAYER holds a layer name, while K_LINEARREFLAYERNAME holds the key under which a
    ''' layer name is configured.
    ''' </summary>
    Public Const LN_PARAMLAYER As String = "ParamLayer"
    Public Const LN_LINEARREFLAYER As String = "LinearRefLayer"

    'HUC layer & cu layers
    Public Const LN_HUCPOLY As String = "HUCPoly"
    ''' <summary>
    ''' The HUC and CU names come in polygon, edge and junction sets.
    ''' </summary>
    Public Const LN_HUCJUNCTION As String = "HUCJunction"
    Public Const LN_HUCEDGE As String = "HUCEdge"
    Public Const LN_CUPOLYGON As String = "CUPolygon"
    Public Const LN_CUEDGE As String = "CUEdge"
    Public Const LN_CUJUNCTION As String = "CUJunction"
    Public Const LN_EXCLUDEPOLY As String = "ExcludePoly"

    ''' <summary>
    ''' "GlobalWatershedPoint" differs from K_GLOBALWATERSHEDPOINT's "GLOBALWATERSHEDPOINT" only in
    ''' case.
    ''' </summary>
    Public Const LN_GLOBALWATERSHEDPOINT As String = "GlobalWatershedPoint"
    Public Const LN_GLOBALWATERSHED As String = "GlobalWatershed"
    Public Const LN_NETWORKPOLY As String = "NetworkPoly"

    ''' <summary>
    ''' LN_XLine3D and LN_XLine3DSimplified differ by the "Simplified" suffix.
    ''' </summary>
    Public Const LN_XLine3D As String = "XLine3D"
    Public Const LN_XLine3DSimplified As String = "XLine3DSimplified"
    Public Const LN_XLineTBL As String = "XLineTBL"

    ''' <summary>
    ''' LN_StreamWithoutPseudoNode and LN_AnalysisLine have mixed-case identifiers whose values
    ''' match them exactly.
    ''' </summary>
    Public Const LN_StreamWithoutPseudoNode As String = "StreamWithoutPseudoNode"
    Public Const LN_AnalysisLine As String = "AnalysisLine"

#Region "Standard Field Constants"
    ''' <summary>
    ''' K_LAT is "LAT", while FN_LAT is "Latitude". A key and a column holding latitude are
    ''' therefore looked up under different text.
    ''' </summary>
    Public Const K_MFEATURE As String = "MFEATURE"
    Public Const K_OFEATURE As String = "OFEATURE"
    Public Const K_PFEATURE As String = "PFEATURE"
    Public Const K_LFEATURE As String = "LFEATURE"
    Public Const K_LAT As String = "LAT"
    Public Const K_LON As String = "LON"
    'common constants
    Public Const K_POINTPARAMS As String = "PointParams"
    Public Const K_WSHPARAMS As String = "WshParams"
    Public Const K_LINEPARAMS As String = "LineParams"
    Public Const K_ACTIVENODE As String = "ActiveNode"
    ''' <summary>
    ''' The identifier carries the WSH prefix, but the value is just "COMPMETHOD".
    ''' </summary>
    Public Const K_WSHCOMPMETHOD As String = "COMPMETHOD"

    'lumping 
    Public Const FN_EDITED As String = "Edited"
    ''' <summary>
    ''' Same text as FN_EXCLUDECODEFIELD in the line-layer constants.
    ''' </summary>
    Public Const FN_WSHDEXCLUDECODEFIELD As String = "ExcludeCode"
    Public Const FN_ISHEAD As String = "ISHEAD"
    Public Const FN_ISDONE As String = "ISDONE"
    Public Const FN_COMPSTATUS As String = "COMPSTATUS"

    'these fields are required for the webserice - wsh service  
    Public Const FN_DISTAWAY As String = "DISTAWAY"             'in Stream 
    ''' <summary>
    ''' FN_NAME is "NAME", and FN_HUCFIELD is "Name". They differ only in case.
    ''' </summary>
    Public Const FN_NAME As String = "NAME"                     'in Generic Layers
    Public Const FN_TYPE As String = "TYPE"                     'in Generic Layers
    ''' <summary>
    ''' The value is "HYELEMTYPE", not "ELEMTYPE".
    ''' </summary>
    Public Const FN_ELEMTYPE As String = "HYELEMTYPE"
    ''' <summary>
    ''' Same text as FN_DESCRIPT ("DESCRIPTION") under the HMS link and node fields.
    ''' </summary>
    Public Const FN_DESC As String = "DESCRIPTION"              'in Generic Layers 
    Public Const FN_JUNCTIONID As String = "JUNCTIONID"         'in Generic Layers 
    Public Const FN_LINKTYPE As String = "LINKTYPE"
    Public Const FN_SCHEMAROLE As String = "SCHEMAROLE"

    'these fields are for schema link table.
    Public Const FN_FROMNODEID As String = "FROMNODEID"             'in schema link table 
    ''' <summary>
    ''' FN_TONODEID and FN_FROMNODEID hold full "NODEID" names, distinct from FN_TONODE and
    ''' FN_FROMNODE.
    ''' </summary>
    Public Const FN_TONODEID As String = "TONODEID"                 'in schema link table
    Public Const FN_SRCTYPE As String = "SRCTYPE"                   'in Input Module.

    'following four fields can be replaced by existing SCHEMAX and SCHEMAY
    Public Const FN_CANVASX As String = "CANVASX"
    ''' <summary>
    ''' FN_CANVASY pairs with FN_CANVASX, and FN_FROMCANVASX and FN_FROMCANVASY carry the same names
    ''' with a "FROM" prefix.
    ''' </summary>
    Public Const FN_CANVASY As String = "CANVASY"
    Public Const FN_FROMCANVASX As String = "FROMCANVASX"
    Public Const FN_FROMCANVASY As String = "FROMCANVASY"

    'Pattern constant fields
    Public Const FN_JUNCTION_PLACEMENT_DESC As String = "JUNCTION_PLACEMENT_DESC"
    Public Const FN_HYDRAULIC_TYPE_DESC As String = "HYDRAULIC_TYPE_DESC"

    'fields used across modules
    Public Const FN_CONNECT_DONE As String = "CONNECTDONE"              'field flag to indicated whether connectionpoint is done.

    ''' <summary>
    ''' FN_PROJECTID holds the upper-case column name "PROJECTID".
    ''' </summary>
    Public Const FN_PROJECTID As String = "PROJECTID"
    'fields for 220 fixes.
    Public Const FN_ISREMOVED As String = "ISREMOVED"
    ''' <summary>
    ''' FN_ISINTERACTIVE follows the same IS-prefix flag naming as FN_ISREMOVED.
    ''' </summary>
    Public Const FN_ISINTERACTIVE As String = "ISINTERACTIVE"

#End Region

#Region "WCAEP table field name constant"
    ''' <summary>
    ''' The value is "RIVLEN".
    ''' </summary>
    Public Const FN_RIVERLENGTH As String = "RIVLEN"
    ''' <summary>
    ''' Same text as FN_LENGTHMI.
    ''' </summary>
    Public Const FN_LENGTHINMILE As String = "LENGTHMI"
    ''' <summary>
    ''' Same text as FN_SLP. FN_USELEVATION and FN_DSELEVATION likewise equal FN_ELEVUP and
    ''' FN_ELEVDS.
    ''' </summary>
    Public Const FN_ENDPOINTS_SLOPE As String = "SLP"
    Public Const FN_USELEVATION As String = "ELEVUP"
    Public Const FN_DSELEVATION As String = "ELEVDS"
    Public Const FN_ELEVATION As String = "ELEVATION"
    ''' <summary>
    ''' Same text as FN_DRAINAGEAREA, so both identifiers name one column.
    ''' </summary>
    Public Const FN_DRAINAREA As String = "DRAINAREA"
    Public Const FN_LENGTHDOWN As String = "LENGTHDOWN"
    Public Const FN_RANK As String = "RANK"
    Public Const FN_LONGESTFLOWLENGTH As String = "LONGESTFL"
    Public Const FN_CENTROIDALFLOWLENGTH As String = "CENTROIDALFL"
    ''' <summary>
    ''' FN_HYDROIDORG and FN_HYDROIDNEW use shortened values, "HIDORG" and "HIDNEW", which do not
    ''' contain "HYDROID".
    ''' </summary>
    Public Const FN_HYDROIDORG As String = "HIDORG"
    Public Const FN_HYDROIDNEW As String = "HIDNEW"
    Public Const FN_STATUS As String = "STATUS"
    Public Const FN_DATETIME As String = "DATETIME"
    ''' <summary>
    ''' The value is "BASINCN", not "CN".
    ''' </summary>
    Public Const FN_CN As String = "BASINCN"
    Public Const FN_LANDUSE_SOIL As String = "LUSOIL"
    Public Const FN_DOWNELEMID As String = "DOWNELEMID"
    Public Const FN_RAINFALL2YR As String = "RAIN2YR"
    Public Const FN_RAINFALLDESIGN As String = "RAINDESIGN"
    Public Const FN_BASINSLOPE As String = "BASINSLOPE"
    Public Const FN_CHANNELSHAPE As String = "CHNSHAPE"
    Public Const FN_CHANNELSHAPEMUSK As String = "CHNSHAPEMUSK"
    Public Const FN_CHANNELSHAPEKINE As String = "CHNSHAPEKINE"
    Public Const FN_CHANNELWIDTH As String = "CHNWIDTH"
    Public Const FN_CHANNELSLOPE As String = "CHNSDSLP"
    Public Const FN_CHANNELN As String = "CHNMANN"
    Public Const FN_BASINLAG As String = "BASINLAG"
    Public Const FN_LAGMETHOD As String = "LAGMETHOD"
    Public Const FN_TC As String = "TC"
    Public Const FN_TR55ZONE As String = "TR55ZONE"
    Public Const FN_INITABST As String = "INITABST"
    Public Const FN_LOSSMET As String = "LOSSMET"
    Public Const FN_TRANSMET As String = "TRANSMET"
    Public Const FN_BASEFLOWTYPE As String = "BASEMET"
    Public Const FN_LASTDATE As String = "LASTDATE"
    Public Const FN_LASTTIME As String = "LASTTIME"
    Public Const FN_VERSION As String = "VERSION"
    Public Const FN_ROUTEMET As String = "ROUTEMET"
    Public Const FN_LANDUSE As String = "LANDUSE"
    ''' <summary>
    ''' FN_PCTA through FN_PCTD pair by trailing letter with FN_A through FN_D. Each of those four
    ''' holds a single-letter column name.
    ''' </summary>
    Public Const FN_PCTA As String = "PCTA"
    Public Const FN_PCTB As String = "PCTB"
    Public Const FN_PCTC As String = "PCTC"
    Public Const FN_PCTD As String = "PCTD"
    Public Const FN_A As String = "A"
    Public Const FN_B As String = "B"
    Public Const FN_C As String = "C"
    Public Const FN_D As String = "D"
    ''' <summary>
    ''' The value is "LUVALUE", while FN_GRIDVALUE is "VALUE". Despite the similar identifiers, they
    ''' name two columns.
    ''' </summary>
    Public Const FN_VALUE As String = "LUVALUE"
    ''' <summary>
    ''' Same text as FN_CUMAREA in the FITGRID group.
    ''' </summary>
    Public Const FN_CUM_AREA As String = "CUMAREA"
    Public Const FN_PCT_AREA As String = "PCTAREA"
    ''' <summary>
    ''' The sheet, concentrated-sheet and channel fields come in slope and length pairs, with SH,
    ''' CONSH and CH prefixes in their values.
    ''' </summary>
    Public Const FN_SHEET_SLOPE As String = "SHSLP"
    Public Const FN_CONSHEET_SLOPE As String = "CONSHSLP"
    Public Const FN_CHANNEL_SLOPE As String = "CHSLP"
    Public Const FN_SHEET_LENGTH As String = "SHLENGTH"
    Public Const FN_CONSHEET_LENGTH As String = "CONSHLENGTH"
    Public Const FN_CHANNEL_LENGTH As String = "CHLENGTH"
    Public Const FN_STATION As String = "STATION"
    Public Const FN_RIVERCODE As String = "RIVERCODE"
    ''' <summary>
    ''' "REACHCODE" is also the value of FN_REACHCODECOORDREACH and K_REACHCODE, so three
    ''' identifiers hold one text.
    ''' </summary>
    Public Const FN_REACHCODE As String = "REACHCODE"
    Public Const FN_NODENAME As String = "NODENAME"
    Public Const FN_BATCHDONE As String = "BATCHDONE"
    Public Const FN_SNAPON As String = "SNAPON"
    Public Const FN_DEF_TRANS As String = "DEFTRANSMET"
    Public Const FN_DEF_LOSS As String = "DEFLOSSMET"
    Public Const FN_DEF_BASEFLOW As String = "DEFBFLOWTYPE"
    Public Const FN_DEF_ROUTE As String = "DEFROUTEMET"
    Public Const FN_PROJ_UNIT As String = "PROJUNIT"
    ''' <summary>
    ''' The cell fields use underscores in their values (CELL_X, CELL_Y, CELL_ID, CELL_AREA), and so
    ''' do HRAP_X and HRAP_Y.
    ''' </summary>
    Public Const FN_CELLX As String = "CELL_X"
    Public Const FN_CELLY As String = "CELL_Y"
    Public Const FN_HRAPX As String = "HRAP_X"
    Public Const FN_HRAPY As String = "HRAP_Y"
    Public Const FN_CELLID As String = "CELL_ID"
    Public Const FN_CELLAREA As String = "CELL_AREA"
    Public Const FN_WSHSHGID As String = "WSHSHGID"
    Public Const FN_MODAREA As String = "MOD_AREA"

    'CATCHMENTONLINK (log route model related information)
    Public Const FN_FLOWLENGTH As String = "FLOWLENGTH"

    'GRIDSTATISTICS (generalizes cell data gathered from soil-lu boundary and dem derived info)
    Public Const FN_GRIDVALUE As String = "VALUE"
    ''' <summary>
    ''' FN_GRIDMEAN is "MEAN", which pairs with FN_GRIDVALUE's "VALUE".
    ''' </summary>
    Public Const FN_GRIDMEAN As String = "MEAN"

    'HMSLINK HMSNODE
    Public Const FN_ONRIVER As String = "ONRIVER"
    ''' <summary>
    ''' Same text as FN_DESC.
    ''' </summary>
    Public Const FN_DESCRIPT As String = "DESCRIPTION"
    ''' <summary>
    ''' Same text as FN_GLOBALWSH, further down.
    ''' </summary>
    Public Const FN_GLOBALWSHD As String = "GLOBALWSHD"
    ''' <summary>
    ''' Same text as K_RELATEDOIDS.
    ''' </summary>
    Public Const FN_RELATEDOIDS As String = "RELATEDOIDS"
    Public Const FN_COMID As String = "COMID"
    ''' <summary>
    ''' The value "gridcode" is entirely lower case, unlike the surrounding upper-case names.
    ''' </summary>
    Public Const FN_GRIDCODE As String = "gridcode"
    Public Const FN_FROMCOMID As String = "FROMCOMID"
    Public Const FN_TOCOMID As String = "TOCOMID"
    ''' <summary>
    ''' FN_OBJECTID holds the upper-case text "OBJECTID".
    ''' </summary>
    Public Const FN_OBJECTID As String = "OBJECTID"

    'HYDROCODE & PIXEL ID
    Public Const FN_HYDROCODE As String = "HYDROCODE"
    ''' <summary>
    ''' FN_PIXELID goes with FN_HYDROCODE in the same group.
    ''' </summary>
    Public Const FN_PIXELID As String = "PIXELID"

    'HSPF Related
    Public Const FN_DSSTSID As String = "DSSTSID"
    ''' <summary>
    ''' FN_PATHNAME holds the upper-case column name "PATHNAME".
    ''' </summary>
    Public Const FN_PATHNAME As String = "PATHNAME"

    'timeseries table
    Public Const FN_DSSFILE As String = "DSSFILE"
    ''' <summary>
    ''' FN_A_PART through FN_F_PART make six columns, named in letter order.
    ''' </summary>
    Public Const FN_A_PART As String = "A_PART"
    Public Const FN_B_PART As String = "B_PART"
    Public Const FN_C_PART As String = "C_PART"
    Public Const FN_D_PART As String = "D_PART"
    Public Const FN_E_PART As String = "E_PART"
    Public Const FN_F_PART As String = "F_PART"
    Public Const FN_SUNITS As String = "SUNITS"
    Public Const FN_STYPE As String = "STYPE"
    Public Const FN_SDTYPE As String = "SDTYPE"
    Public Const FN_SBTIME As String = "SBTIME"

    'structure layer
    Public Const FN_FEATURECOD As String = "FEATURECOD"
    ''' <summary>
    ''' FN_STRUCTTYPE is the column, while the K_StructType_ constants, further down, hold the text
    ''' of three type names.
    ''' </summary>
    Public Const FN_STRUCTTYPE As String = "STRUCTTYPE"

    ''' <summary>
    ''' FN_VARIABLE, FN_UNITS, FN_ISREGULAR, FN_DATATYPE and FN_VARUNITS are upper-case column
    ''' names; FN_DATATYPE repeats FN_TSDATATYPE.
    ''' </summary>
    Public Const FN_VARIABLE As String = "VARIABLE"
    Public Const FN_UNITS As String = "UNITS"
    Public Const FN_ISREGULAR As String = "ISREGULAR"
    Public Const FN_DATATYPE As String = "DATATYPE"
    Public Const FN_VARUNITS As String = "VARUNITS"

    ''' <summary>
    ''' The value is "Name", in mixed case, unlike FN_NAME's "NAME".
    ''' </summary>
    Public Const FN_HUCFIELD As String = "Name"

    'GLOBAL RELATED
    Public Const K_POURWSh As String = "POURWSH"
    ''' <summary>
    ''' K_POURPNT goes with K_POURWSh; they hold the keys "POURPNT" and "POURWSH".
    ''' </summary>
    Public Const K_POURPNT As String = "POURPNT"
    ''' <summary>
    ''' Same text as FN_GLOBALWSHD.
    ''' </summary>
    Public Const FN_GLOBALWSH As String = "GLOBALWSHD"
    Public Const FN_WARNINGMSG As String = "WARNINGMSG"
    'HUCID
    Public Const FN_HUCIDFIELD As String = "HUCID"

    'Reach Code or Measure
    Public Const FN_REACHCODECOORDREACH As String = "REACHCODE"
    ''' <summary>
    ''' "Measure" is also the value of K_MEASURE.
    ''' </summary>
    Public Const FN_MEASURE As String = "Measure"

    'Lat & long fields
    Public Const FN_LAT As String = "Latitude"
    ''' <summary>
    ''' FN_LON ("Longitude") and FN_LAT ("Latitude") are full words, unlike K_LON and K_LAT.
    ''' </summary>
    Public Const FN_LON As String = "Longitude"
    ''' <summary>
    ''' FN_RIVERORDER holds the column name "RIVERORDER".
    ''' </summary>
    Public Const FN_RIVERORDER As String = "RIVERORDER"


    ' Constants for the fields of line layer
    Public Const FN_EXCLUDECODEFIELD As String = "ExcludeCode"
    ''' <summary>
    ''' FN_EXCLUDEREASONFIELD holds the mixed-case value "ExcludeReason".
    ''' </summary>
    Public Const FN_EXCLUDEREASONFIELD As String = "ExcludeReason"
    ''' <summary>
    ''' Same text as K_LINEARREFCODE.
    ''' </summary>
    Public Const FN_LINEARREFCODEFIELD As String = "LinearRefCode"
    'Added for PacNW data
    'for stremlineedge
    Public Const FN_LEFT_FID As String = "LEFT_FID"
    ''' <summary>
    ''' FN_RIGHT_FID pairs with FN_LEFT_FID; both names carry underscores.
    ''' </summary>
    Public Const FN_RIGHT_FID As String = "RIGHT_FID"

#End Region

#Region "Standard Variable Name Constants"
    ''' <summary>
    ''' These K_ values are key names. K_WSHEXPRESSION holds "CONVERSION", the same text as
    ''' K_CONVERSION.
    ''' </summary>
    Public Const K_WSHRELATEDPARAMS As String = "RelatedParams"
    Public Const K_WSHDERIVEDPARAMS As String = "DerivedParams"
    Public Const K_WSHEXPRESSION As String = "CONVERSION"

    ''' <summary>
    ''' K_MSG holds the key "MSG".
    ''' </summary>
    Public Const K_MSG As String = "MSG"

    Public Const K_TEMPLOCATION As String = "TempLocation"
    Public Const K_DateTime As String = "DateTime"
    Public Const K_DATAPATH As String = "DataPath"
    Public Const K_TARGETDATAPATH As String = "TargetDataPath"
    ''' <summary>
    ''' KR_RETURNCODE, KR_RETURNMSG and KR_WARNINGDEL hold the same text as K_RETURNCODE,
    ''' K_RETURNMSG and K_WARNINGDEL further down.
    ''' </summary>
    Public Const KR_RETURNCODE As String = "RETURNCODE"
    Public Const KR_RETURNMSG As String = "RETURNMSG"
    Public Const KR_WARNINGDEL As String = "WARNINGDEL"

#End Region

#Region "Standard Numerical Constant"
    ''' <summary>
    ''' Unlike nearly everything else here, these are Integer constants. K_SplitCode,
    ''' K_MISSINGVALUE, K_OutletCode and MaxLoopReached all hold distinct negative values, so a test
    ''' against one never matches another.
    ''' </summary>
    Public Const K_SplitCode As Integer = -99999
    Public Const K_MISSINGVALUE As Integer = -9999
    Public Const K_OutletCode As Integer = -1
    ''' <summary>
    ''' Although this sits in the numerical region, it is declared As String and holds only the key
    ''' text; the tolerance number itself is stored under that key.
    ''' K_LINEARREFSEARCHTOLERANCENUMCELLS and K_CLEANUPTHRESHOLDNUMCELLS work the same way.
    ''' </summary>
    Public Const K_SEARCHTOLERANCENUMCELLS As String = "SearchToleranceNumCells"   ' user configruration number.
    Public Const K_LINEARREFSEARCHTOLERANCENUMCELLS As String = "LinearRefSearchToleranceNumCells" 'user configuration number.
    Public Const K_CLEANUPTHRESHOLDNUMCELLS As String = "CleanupThresholdNumCells"

#End Region

#Region "NHDTrace Constants"
    ''' <summary>
    ''' The NHDTrace keys mix cases; some are fully upper case, such as K_LATLONGTYPE, and others
    ''' are mixed, such as K_NETWORKNAME.
    ''' </summary>
    Public Const K_GLOBALPARAMETERS As String = "GlobalParameters"
    Public Const K_GLOBALDATAPATH As String = "GlobalDataPath"
    Public Const K_NETWORKGDBPATH As String = "NetworkGDBPath"
    Public Const K_FROMPROJECTIONFILENAME As String = "FromProjectionFileName"
    Public Const K_FROMPROJECTIONTEXT As String = "FromProjectionText"
    Public Const K_NETWORKNAME As String = "NetworkName"
    Public Const K_LINEARREFNETWORKNAME As String = "LinearRefNetworkName"
    Public Const K_RELATIONSHIPNAME As String = "RelationshipName"
    Public Const K_LINEARREFLAYERNAME As String = "LinearRefLayerName"
    Public Const K_LATLONGTYPE As String = "LATLONGTYPE"
    Public Const K_RIVERLINEOID As String = "RIVERLINEOID"
    Public Const K_GEOGRAPHICDATUMLIST As String = "GeographicDatumList"
    ''' <summary>
    ''' The value is "GeoTransformationArea", shorter than the identifier.
    ''' </summary>
    Public Const K_GEOGRAPHICTRANSFORMATIONAREA As String = "GeoTransformationArea"
    Public Const K_LOCALPROJECTION As String = "LOCALPROJECTION"
    Public Const K_GLOBALWATERSHEDPOLY As String = "GLOBALWATERSHEDPOLY"
    Public Const K_LOCALWATERSHEDPOLY As String = "LOCALWATERSHEDPOLY"
    Public Const K_GLOBALWATERSHEDPOINT As String = "GLOBALWATERSHEDPOINT"
#End Region

#Region "OutputFlowXML Constant"
    ''' <summary>
    ''' K_XMLCONFIG, K_OUTFLOWXMLDIR and K_OUTPARAMSDIR hold upper-case key names.
    ''' </summary>
    Public Const K_XMLCONFIG As String = "XMLCONFIG"
    Public Const K_OUTFLOWXMLDIR As String = "OUTFLOWXMLDIR"
    Public Const K_OUTPARAMSDIR As String = "OUTPARAMSDIR"

#End Region
    'StrWatershedHelper addin
    Public Const AK_DEBUG As String = "ApDebug"
    ''' <summary>
    ''' K_MOID, K_LOID and K_PNTOID are short upper-case keys with the same OID ending.
    ''' </summary>
    Public Const K_MOID As String = "MOID"
    Public Const K_LOID As String = "LOID"
    Public Const K_PNTOID As String = "PNTOID"
    Public Const K_SESSIONTIMESTAMP As String = "SessionTimeStamp"
    ''' <summary>
    ''' Same text as FN_RELATEDOIDS.
    ''' </summary>
    Public Const K_RELATEDOIDS As String = "RELATEDOIDS"
    Public Const K_PARAMFIELDS As String = "PARAMFIELDS" ' the array list containing the fields in the schema poly to get the params info.
    Public Const K_LOCALPARAMS As String = "LOCALPARAMS"

    'addin for watershed generation
    Public Const K_REPORTPARAMS As String = "REPORTPARAMS"
    ''' <summary>
    ''' The value "NHDTrace" matches the identifier's mixed case.
    ''' </summary>
    Public Const K_NHDTrace As String = "NHDTrace" 'addin for NHDTrace Ribbon group
    ' icompactGv constants
    Public Const K_GLOBALDELINEATION As String = "GlobalPointDelineation"
    ''' <summary>
    ''' The two batch delineation keys differ only by "Sub" in the middle.
    ''' </summary>
    Public Const K_BATCHWATERSHEDDELINEATION As String = "BatchWatershedDelineation"
    Public Const K_BATCHSUBWATERSHEDDELINEATION As String = "BatchSubWatershedDelineation"

    ''' <summary>
    ''' Same text as K_WSHPARAMS.
    ''' </summary>
    Public Const K_WSHPARAMSNODE As String = "WshParams"
    ''' <summary>
    ''' Same text as LN_BASINLENGTH.
    ''' </summary>
    Public Const K_BASINLENGTH As String = "BasinLength"
    Public Const K_CELLSIZE As String = "CELLSIZE"
    Public Const K_COSTGRIDPOWER As String = "CostGridPower"
    Public Const K_GLOBALLAYERS As String = "GLOBALLAYERS"
    Public Const K_TARGETLAYERS As String = "TARGETLAYERS"
    Public Const K_FEATURECOLLECTION As String = "FEATURECOLLECTION"
    Public Const K_STOREWATERSHED As String = "STOREWATERSHED"
    Public Const K_SAVEWSHGR As String = "SAVEWSHGR"
    ''' <summary>
    ''' An Integer constant among string keys; its negative value is distinct from the other integer
    ''' codes in this class.
    ''' </summary>
    Public Const MaxLoopReached As Integer = -55555
    ''' <summary>
    ''' The three structure type values are plain capitalized words, compared as text.
    ''' </summary>
    Public Const K_StructType_Culvert As String = "Culvert"
    Public Const K_StructType_Syphon As String = "Syphon"
    Public Const K_StructType_Aqueduct As String = "Aqueduct"

    ''' <summary>
    ''' Entries beginning with a Provider keyword are in OLE DB connection-string form;
    ''' DBCN_ORAACCESS, DBCN_MSDE_CONNECTION and DBCN_SQL_CONNECTION omit it, so they fit clients
    ''' that name the provider themselves.
    ''' </summary>
    Public Const DBCN_ACCESS As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=hmsa.mdb"
    Public Const DBCN_ORALOCAL As String = "Provider=OraOLEDB.Oracle;Data Source=sdework;User Id=sdework;Password=PLACEHOLDER_PASSWORD"
    Public Const DBCN_ORAACCESS As String = "Data Source=sdework;User Id=sdework;Password=PLACEHOLDER_PASSWORD"
    ''' <summary>
    ''' Integrated Security=SSPI tells the provider to use the Windows account of the running
    ''' process instead of a user id and password.
    ''' </summary>
    Public Const DBCN_SQLSERVER As String = "Provider=SQLOLEDB;Server=dbserver.example;DataBase=idstreams;Integrated Security=SSPI"
    Public Const DBCN_SQLSERVERPWD As String = "Provider=SQLOLEDB;Server=dbserver.example;DataBase=idstreams;User Id=sdeload;Password=PLACEHOLDER_PASSWORD"
    Public Const DBCN_MSDE_CONNECTION As String = "Server=(local)\NetSDK;DataBase=Northwind;Integrated Security=SSPI"
    Public Const DBCN_SQL_CONNECTION As String = "Server=localhost;DataBase=Northwind;Integrated Security=SSPI"
    ''' <summary>
    ''' The CN_ values are control names, which match only if a form's controls carry exactly these
    ''' ids.
    ''' </summary>
    Public Const CN_TXTMSG As String = "txtMsg"
    Public Const CN_CBOEVENTLAYER As String = "cboEventLayer"
    Public Const CN_CBOUSER As String = "cboUser"
    Public Const CN_CBOSTATUS As String = "cboStatus"
    ''' <summary>
    ''' Same text as K_EDITACTION, so the control id and the key are the same word.
    ''' </summary>
    Public Const CN_DDLEditAction As String = "EditAction"
    Public Const K_NumUsers As String = "NumUsers"
    ''' <summary>
    ''' K_XMLPATH holds the key text "XMLPATH".
    ''' </summary>
    Public Const K_XMLPATH As String = "XMLPATH"

    'watershed visibility and web form selection constants
    Public Const K_WSHVISIBLE As String = "WSHVISIBLE"
    ''' <summary>
    ''' The WF_ values and K_TARGETLAYER ("LblTargetLayer") are control ids, not data keys.
    ''' </summary>
    Public Const WF_DDLSELECTION As String = "ddlSelection"
    Public Const WF_SHOWALL As String = "chkShowall"
    Public Const K_TARGETLAYER As String = "LblTargetLayer"

    ''' <summary>
    ''' K_SearchTolScale and K_SearchTolScaleGeo differ by the "Geo" suffix.
    ''' </summary>
    Public Const K_SearchTolScale As String = "SearchTolScale"
    Public Const K_SearchTolScaleGeo As String = "SearchTolScaleGeo"
    ''' <summary>
    ''' Holds a file name with an .xml extension, not a key.
    ''' </summary>
    Public Const XML_CONFIG As String = "StreamStats.xml"
    Public Const XML_Path As String = ""


    ''' <summary>
    ''' Same text as FN_DRAINID.
    ''' </summary>
    Public Const K_DRAINID As String = "DRAINID"
    Public Const K_REFRESHMAP As String = "REFRESHMAP"
    Public Const K_WSHDREACHCODE As String = "WSHDREACHCODE"
    Public Const K_WSHDMEASURE As String = "WSHDMEASURE"
    Public Const K_ISWSHDVISIBLE As String = "ISWSHDVISIBLE"
    ''' <summary>
    ''' K_RETURNCODE, K_RETURNMSG and K_WARNINGDEL repeat the KR_ values.
    ''' </summary>
    Public Const K_RETURNCODE As String = "RETURNCODE"
    Public Const K_RETURNMSG As String = "RETURNMSG"
    Public Const K_WARNINGDEL As String = "WARNINGDEL"
    ''' <summary>
    ''' The value "EDITED" differs from FN_EDITED's "Edited" only in case.
    ''' </summary>
    Public Const K_EDITED As String = "EDITED"
    Public Const K_CONFIRMMSG As String = "CONFIRMMSG"

#Region "WF related constants and variables"
    ' watershed delineation constants
    Public Const K_RDURL As String = "RDURL"
    ''' <summary>
    ''' K_WINCTRL is a key; the K_WINCTRL constants that follow hold comma-separated window feature
    ''' lists, in the form taken by the browser's window.open.
    ''' </summary>
    Public Const K_WINCTRL As String = "WINCTRL"
    ''' <summary>
    ''' Opens an 800 by 600 window with the listed toolbars and resizing. It differs from
    ''' K_WINCTRLRESIZE only by the copyhistory entry.
    ''' </summary>
    Public Const K_WINCTRLWSHP As String = "toolbar=1,location=1,directiories=1,menubar=1,scrollbars=1,resizable=1,copyhistory=1,status=1,height=600,width=800"
    Public Const K_WINCTRLRESIZE As String = "toolbar=1,location=1,directiories=1,menubar=1,scrollbars=1,resizable=1,status=1,height=600,width=800"
    ''' <summary>
    ''' Identical text to K_WINCTRLRESIZE.
    ''' </summary>
    Public Const K_WINCTRLDEFaultFull As String = "toolbar=1,location=1,directiories=1,menubar=1,scrollbars=1,resizable=1,status=1,height=600,width=800"
    ''' <summary>
    ''' Gives a 600 by 450 window, listing scrollbars and status as bare names without =1.
    ''' </summary>
    Public Const K_WINCTRLDEFAULT As String = "width=600,height=450,scrollbars,status"
    ''' <summary>
    ''' Holds a page name with an .aspx extension rather than a full address.
    ''' </summary>
    Public Const K_WSHPURL As String = "ComputeParams.aspx"
    ''' <summary>
    ''' Unlike its neighbours, the value has two slash-separated segments.
    ''' </summary>
    Public Const K_NWISConfig As String = "NWISConfig/NWISLayers"
    Public Const K_OUTTYPE As String = "OUTTYPE"
    Public Const K_ZIPOUT As String = "ZIPOUT"
    Public Const K_DOWNLOADURL As String = "DownloadURL"
    Public Const K_ForWS As String = "ForWS"
    Public Const K_WSMsg As String = "WSMsg"
#Region "watershed lumping related constant"
    'LumpNetwork Constant
    Public Const K_ExcludedFields As String = "ExcludedFields"
    ''' <summary>
    ''' Same text as CN_DDLEditAction.
    ''' </summary>
    Public Const K_EDITACTION As String = "EditAction"
#End Region

#End Region

#Region " Common Constant "

#Region "NwisTran config file Constant"
    ''' <summary>
    ''' The NwisTran config keys mix cases, as in "TRACEDIR" and "NHDLayers".
    ''' </summary>
    Public Const K_TRACEDIR As String = "TRACEDIR"
    Public Const K_NHDLAYERS As String = "NHDLayers"
    Public Const K_NETWORKSRELATEDLAYERS As String = "NetworkRelatedLayers"
    Public Const K_NETWORKMAPSERVICEHOST As String = "NetworkMapServiceHost"
    Public Const K_NETWORKMAPSERVICENAME As String = "NetworkMapServiceName"
    Public Const K_NETWORKMAPSERVICEDATAFRAME As String = "NetworkMapServiceDataframe"
#End Region

    'result chart constants
    Public Const K_TRACERESULTS As String = "TraceResults"
    Public Const K_SHOWTRACERESULT As String = "ShowTraceResults"
    ''' <summary>
    ''' k_TRACEREPORT and k_UPLOADEDTABLE begin with a lower-case k, but they are used like the
    ''' other K_ keys.
    ''' </summary>
    Public Const k_TRACEREPORT As String = "TraceReport"
    Public Const k_UPLOADEDTABLE As String = "UPLOADEDTABLE"
    Public Const K_SERVERMSG As String = "ServerMsg"

#Region "Routing Selection constant"
    'serevice constants.
    Public Const K_MEASURE As String = "Measure"
    ''' <summary>
    ''' Same text as FN_LINEARREFCODEFIELD.
    ''' </summary>
    Public Const K_LINEARREFCODE As String = "LinearRefCode"
    Public Const K_USEREGULATEDSTATION As String = "UseRegulatedStation"
#End Region

    ''' <summary>
    ''' K_AREATAG is upper case, while its neighbours are mixed case.
    ''' </summary>
    Public Const K_SELECTEDEXTENT As String = "SelectedExtent"
    Public Const K_AREATAG As String = "AREATAG"
    Public Const K_PARAMSDISPLAYORDER As String = "ParamsDisplayOrder"
    Public Const K_WEIGHTPARAMS As String = "WeightParams"
    Public Const K_ISWATERSHEDPOINT As String = "ISWATERSHEDPOINT"

    'result list constants 8/31/2007
    Public Const K_OK As String = "OK"
    ''' <summary>
    ''' KP_CS holds the two-letter key "CS".
    ''' </summary>
    Public Const KP_CS As String = "CS"
    ''' <summary>
    ''' K_ZOOMLAT and K_ZOOMLON pair with K_ZOOMX and K_ZOOMY, which are the same keys in projected
    ''' form.
    ''' </summary>
    Public Const K_ZOOMLAT As String = "ZoomLat"
    Public Const K_ZOOMLON As String = "ZoomLon"
    Public Const K_GEOPRJTYPE As String = "GeoPrjType"
    Public Const K_ZOOMX As String = "ZoomX"
    Public Const K_ZOOMY As String = "ZoomY"


    ''' <summary>
    ''' K_REGRESSIONFLOWS and K_REGRESSIONYEARS share the "Regression" prefix.
    ''' </summary>
    Public Const K_REGRESSIONFLOWS As String = "RegressionFlows"
    Public Const K_REGRESSIONYEARS As String = "RegressionYears"
#Region "Upstream/Downstream Point Constants"
    ''' <summary>
    ''' The downstream and upstream keys mirror each other word for word after the direction prefix,
    ''' for example DownstreamStationArea and UpstreamStationArea.
    ''' </summary>
    Public Const K_DOWNSTREAMSTATIONAREA As String = "DownstreamStationArea"
    Public Const K_DOWNSTREAMSTATIONFLOWS As String = "DownstreamStationFlows"
    Public Const K_DOWNSTREAMUNGAGEDFLOWS As String = "DownstreamUngagedFlows"
    Public Const K_DOWNSTREAMGAGEESTIMATEDFLOWS As String = "DownstreamGageEstimatedFlows"
    Public Const K_DOWNSTREAMSTATIONYEARS As String = "DownstreamStationYears"
    Public Const K_DOWNSTREAMGAGEYEARS As String = "DownstreamGageYears"
    ''' <summary>
    ''' K_GAGEESTIMATEDFLOWS, K_STATIONAREA and K_GAGEYEARS are the unprefixed forms of the
    ''' direction keys.
    ''' </summary>
    Public Const K_GAGEESTIMATEDFLOWS As String = "GageEstimatedFlows"
    Public Const K_STATIONAREA As String = "StationArea"
    Public Const K_GAGEYEARS As String = "GageYears"
    Public Const K_UPSTREAMSTATIONAREA As String = "UpstreamStationArea"
    Public Const K_UPSTREAMSTATIONFLOWS As String = "UpstreamStationFlows"
    Public Const K_UPSTREAMUNGAGEDFLOWS As String = "UpstreamUngagedFlows"
    Public Const K_UPSTREAMGAGEESTIMATEDFLOWS As String = "UpstreamGageEstimatedFlows"
    Public Const K_UPSTREAMSTATIONYEARS As String = "UpstreamStationYears"
    Public Const K_UPSTREAMGAGEYEARS As String = "UpstreamGageYears"
#End Region
    ''' <summary>
    ''' The StatLabel and StatType keys each come as name, description and combined forms; StatType
    ''' adds a value form.
    ''' </summary>
    Public Const K_STATLABEL As String = "StatLabel"
    Public Const K_STATLABELDESC As String = "StatLabelDesc"
    Public Const K_STATLABELANDDESC As String = "StatLabelandDesc"
    Public Const K_STATTYPE As String = "StatType"
    Public Const K_STATTYPEDESC As String = "StatTypeDesc"
    Public Const K_STATTYPEANDDESC As String = "StatTypeAndDesc"
    Public Const K_STATTYPEVALUE As String = "StatTypeValue"

    'required by WCAEP
    Public Const K_ADHOCPOINTLATLONGTYPE As String = "ADHOCPOINTLATLONGTYPE"
    ''' <summary>
    ''' K_SCENARIOS, K_XMLSTRING and K_REGIONNSSAREATAG are fully upper-case keys.
    ''' </summary>
    Public Const K_SCENARIOS As String = "SCENARIOS"
    Public Const K_XMLSTRING As String = "XMLSTRING"
    Public Const K_REGIONNSSAREATAG As String = "REGIONNSSAREATAG"

    'stawebservice for census data and national climate.
    Public Const K_REQ_STABBR As String = "stabbr"
    ''' <summary>
    ''' K_DELINEATIONSCALE and K_MAXNUMBEROFSELECTEDFEATURES are mixed-case keys.
    ''' </summary>
    Public Const K_DELINEATIONSCALE As String = "DelineationScale"
    Public Const K_MAXNUMBEROFSELECTEDFEATURES As String = "MaxNumberOfSelectedFeatures"

    'TRift Plot extension file constant
    Public Const K_UPSTREAMSTATIONGAGEFLOWS As String = "UpstreamStationGageFlows"
    ''' <summary>
    ''' K_DOWNSTREAMSTATIONGAGEFLOWS pairs with K_UPSTREAMSTATIONGAGEFLOWS. K_lPOINTELEV starts its
    ''' value with a lower-case l.
    ''' </summary>
    Public Const K_DOWNSTREAMSTATIONGAGEFLOWS As String = "DownstreamStationGageFlows"
    Public Const K_lPOINTELEV As String = "lPointElev"

    'Parameter WEb Service constant 
    Public Const K_HUCINDEXES As String = "HUCINDEXES"
    ''' <summary>
    ''' The value "nIntervals" begins with a lower-case n.
    ''' </summary>
    Public Const K_nINTERVALS As String = "nIntervals"

    ''' <summary>
    ''' The value "MapUnits" matches the identifier's mixed case.
    ''' </summary>
    Public Const K_MapUnits As String = "MapUnits"
    'streamstats param constant
    Public Const K_PARAMDELIMITER As String = "PARAMDELIMITER"
    ''' <summary>
    ''' K_URBANPARAM and K_IMPERVIOUSCOVERPARAM hold parameter codes, kept as exact text.
    ''' </summary>
    Public Const K_URBANPARAM As String = "URBNLCD01"
    Public Const K_IMPERVIOUSCOVERPARAM As String = "IMPNLCD01"
    'parameter readconfig constant
    Public Const K_NETWORKWORKSPACE As String = "NETWORKWORKSPACE"
    ''' <summary>
    ''' K_FLOWSDISPLAYORDER, K_HASCOORDINATEDREACHES, K_PROBABILITY and K_URBAN are upper-case keys.
    ''' </summary>
    Public Const K_FLOWSDISPLAYORDER As String = "FLOWSDISPLAYORDER"
    Public Const K_HASCOORDINATEDREACHES As String = "HASCOORDINATEDREACHES"
    Public Const K_PROBABILITY As String = "PROBABILITY"
    Public Const K_URBAN As String = "URBAN"

    'WebmapingaddinContant 9/28/2010
    Public Const K_DISPLAYPARAMS As String = "DISPLAYPARAMS"
    ''' <summary>
    ''' K_DISPLAYPARAM is the singular form of K_DISPLAYPARAMS.
    ''' </summary>
    Public Const K_DISPLAYPARAM As String = "DISPLAYPARAM"
    ''' <summary>
    ''' The lower-case "displayparams" differs from K_DISPLAYPARAMS only in case.
    ''' </summary>
    Public Const K_DISPLAYPARAMSXML As String = "displayparams"
    Public Const K_PARAMSNOTTODISPLAY As String = "PARAMSNOTTODISPLAY"

    'WCAEP constant
    Public Const K_NSSGISPARAMS As String = "NSSGISPARAMS" 'HECAPGEO Extension Object Name
    ''' <summary>
    ''' K_MERGEDLINE, K_POINTFROMOUT and K_POINTTOOUT are upper-case keys whose values match their
    ''' identifiers.
    ''' </summary>
    Public Const K_MERGEDLINE As String = "MERGEDLINE"
    Public Const K_POINTFROMOUT As String = "POINTFROMOUT"
    Public Const K_POINTTOOUT As String = "POINTTOOUT"
    Public Const K_FIRSTPOINT As String = "FIRSTPOINT"
    Public Const K_RESULTXMLSTRING As String = "RESULTXMLSTRING"

    Public Const K_ONCOORDINATEDREACH As String = "ONCOORDINATEDREACH"
    ''' <summary>
    ''' The output file keys come in XML and HTM pairs for flows and params.
    ''' </summary>
    Public Const K_OUTPUTFLOWXMLFILE As String = "OUTPUTFLOWXMLFILE"
    Public Const K_OUTPUTFLOWHTMFILE As String = "OUTPUTFLOWHTMFILE"
    Public Const K_OUTPUTPARAMSXMLFILE As String = "OUTPUTPARAMSXMLFILE"
    Public Const K_OUTPUTPARAMSHTMFILE As String = "OUTPUTPARAMSHTMFILE"
    Public Const K_RELATEDHUCSDCOL As String = "RELATEDHUCSDCOL"
    ''' <summary>
    ''' Same text as K_WSHEXPRESSION.
    ''' </summary>
    Public Const K_CONVERSION As String = "CONVERSION"
    Public Const K_HASSTANDARDPARAMS As String = "HASSTANDARDPARAMS"
    Public Const K_HASOUTPUT As String = "HASOUTPUT"
    ''' <summary>
    ''' Same text as FN_REACHCODE and FN_REACHCODECOORDREACH.
    ''' </summary>
    Public Const K_REACHCODE As String = "REACHCODE"
    Public Const K_REACHMEASURE As String = "REACHMEASURE"
    Public Const K_WATERSHEDFLAYER As String = "WATERSHEDFLAYER"
    Public Const K_HUCPOLYLAYER As String = "HUCPOLYLAYER"
    Public Const K_CAPFIELDS As String = "CAPFIELDS"
    Public Const K_SEARCHDISTANCE As String = "SEARCHDISTANCE"
    ''' <summary>
    ''' K_MINDARATIO and K_MAXDARATIO differ only by their MIN and MAX prefixes.
    ''' </summary>
    Public Const K_MINDARATIO As String = "MINDARATIO"
    Public Const K_MAXDARATIO As String = "MAXDARATIO"
    ''' <summary>
    ''' K_UNDEFINEDREGIONAREA, K_HASUNDEFINEDREGION and K_ISUNDEFINEDREGION share the
    ''' "UNDEFINEDREGION" text.
    ''' </summary>
    Public Const K_UNDEFINEDREGIONAREA As String = "UNDEFINEDREGIONAREA"
    Public Const K_HASUNDEFINEDREGION As String = "HASUNDEFINEDREGION"
    Public Const K_ISUNDEFINEDREGION As String = "ISUNDEFINEDREGION"

    ''' <summary>
    ''' The threshold and warning keys come in pairs for urban and impervious values; probability
    ''' has only a warning key.
    ''' </summary>
    Public Const K_PROCESSINGTHRESHOLD As String = "ProcessingThreshold"
    Public Const K_URBANPERCENTTHRESHOLD As String = "UrbanPercentThreshold"
    Public Const K_URBANWARNINGMESSAGE As String = "UrbanWarningMessage"
    Public Const K_IMPERVIOUSPERCENTTHRESHOLD As String = "ImperviousPercentThreshold"
    Public Const K_IMPERVIOUSWARNINGMESSAGE As String = "ImperviousWarningMessage"
    Public Const K_PROBABILITYWARNINGMESSAGE As String = "ProbabilityWarningMessage"
#End Region

    ''' <summary>
    ''' Appending it to a layer name forms the flow-split table name: LN_DRAINAGELINE &amp;
    ''' LN_FS_SUFFIX gives "DrainageLine_FS", which equals LN_DRAINAGELINEFlOWSPLITTABLE.
    ''' </summary>
    Public Const LN_FS_SUFFIX As String = "_FS"

    ''' <summary>
    ''' Shared, so one IAoInitialize reference, the ArcObjects licensing interface, is held for the
    ''' whole application domain rather than per instance.
    ''' </summary>
    Private Shared pAOInitilizer As ESRI.ArcGIS.esriSystem.IAoInitialize
    ''' <summary>
    ''' Private and Shared, so a single ApLogger reference is shared by every ApConfig instance in
    ''' the application domain.
    ''' </summary>
    Private Shared mApLogger As ApLogger

End Class
