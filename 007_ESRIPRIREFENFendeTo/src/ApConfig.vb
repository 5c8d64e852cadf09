Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.geodatabase
Imports ESRI.PRIREFEN.ApFramework


Partial Public Class ApConfig
    Inherits ESRI.PRIREFEN.ApFramework.ApConfigWork

#Region "Class Members"
    ''' <summary>
    ''' Every name below is a Public Const, so its text is copied into each calling assembly
    ''' when that assembly is compiled. A changed value reaches a caller only after the caller
    ''' is rebuilt. Tables, layers and settings already stored under the old text will no longer
    ''' match it. m_ConfigNodeName has no initializer, so it reads Nothing until something
    ''' assigns it. Because it is Shared, all instances and all derived classes see one value.
    ''' </summary>
    Protected Shared m_ConfigNodeName As String

    Public Const K_ApUniqueIDMgrExt As String = "ESRI.PRIREFEN.ApUniqueIDMgrExt"

    '-- field names
    Public Const K_APPPATH As String = "APPPATH"
    Public Const K_FN_INDEX As String = "_Index"
    ''' <summary>
    ''' Shared and with no initializer, so it is Nothing until assigned, and there is one copy
    ''' for the whole process.
    ''' </summary>
    Private Shared mExePath As String
    Public Const FN_HYDROID As String = "HYDROID"
    Public Const FN_NEXTDOWNID As String = "NEXTDOWNID"
    Public Const FN_FROMNODE As String = "FROMNODE"
    Public Const FN_TONODE As String = "TONODE"
    Public Const FN_FROM_NODE As String = "FROM_NODE"
    Public Const FN_TO_NODE As String = "TO_NODE"
    '--may not be used
    Public Const FN_DRAINID As String = "DRAINID"
    '--Arc Default
    Public Const FN_GRIDID As String = "GRIDID"
    ''' <summary>
    ''' FROMELEV and TOELEV are separate from ELEVUP and ELEVDS (FN_ELEVUP, FN_ELEVDS). Writing
    ''' one pair does not fill the other.
    ''' </summary>
    Public Const FN_FROMELEV As String = "FROMELEV"
    Public Const FN_TOELEV As String = "TOELEV"
    '--from new 3D line used in hydro-enforced DEM
    Public Const FN_ELEVOLD As String = "ELEVOLD"
    Public Const FN_ELEVNEW As String = "ELEVNEW"
    '--carry from process to process to keep match
    Public Const FN_LINE2DID As String = "LINE2DID"
    Public Const FN_LINE3DID As String = "LINE3DID"
    Public Const FN_ISSINK As String = "ISSINK"
    Public Const FN_FEATUREID As String = "FEATUREID"
    '--for mehtod 1
    Public Const FN_KEYFROM As String = "KEYFROM"
    Public Const FN_KEYTO As String = "KEYTO"
    Public Const FN_PCTFROM As String = "PCTFROM"
    Public Const FN_PCTTO As String = "PCTTO"
    Public Const FN_FILLDEPTH As String = "FILLDEPTH"
    '--for Method 3
    Public Const FN_FILLAREA As String = "FILLAREA"
    Public Const FN_FILLVOLUME As String = "FILLVOLUME"
    Public Const FN_DRAINAGEAREA As String = "DRAINAREA"
    Public Const FN_BOTTOMELEV As String = "BOTTOMELEV"
    Public Const FN_FILLELEV As String = "FILLELEV"
    Public Const FN_LEVELELEV As String = "LEVELELEV"
    '--Method 3
    Public Const FN_SINKID As String = "SINKID"
    Public Const FN_DEPRID As String = "DEPRID"
    '--method 4
    Public Const FN_LINKID As String = "LINKID"
    '-- Soil Landuse Parameters Grid
    Public Const FN_LUCODE As String = "LANDUSECODE"
    Public Const FN_SOILCODE As String = "SOILCODE"
    Public Const FN_PCTIMP As String = "PCTIMP"
    Public Const FN_DCIA As String = "DCIA"
    Public Const FN_KSAT As String = "KSAT"
    Public Const FN_SOILSTORAGE As String = "SOILSTORAGE"
    Public Const FN_SOILSUCTION As String = "SOILSUCTION"
    Public Const FN_POROSITY As String = "POROSITY"

    '--- Timeseries fields
    Public Const FN_TSVARID As String = "VARID"
    ''' <summary>
    ''' Same text as FN_HYDROID. The variable id column is VARID in the series table but HYDROID
    ''' in the variable definition table. Code matching rows across the two tables must use each
    ''' table's own constant.
    ''' </summary>
    Public Const FN_TSVARID_DEFVARTABLE As String = "HYDROID"
    Public Const FN_TSTIME As String = "TSTIME"
    Public Const FN_TSTIMEDBL As String = "TSTIME_DBL"
    Public Const FN_TSVALUE As String = "TSVALUE"
    Public Const FN_TSTIMESTEP As String = "TIMESTEP"
    Public Const FN_TSTIMEUNITS As String = "TIMEUNITS"
    Public Const FN_TSVARNAME As String = "VARNAME"
    ''' <summary>
    ''' Same text as FN_FEATUREID.
    ''' </summary>
    Public Const FN_TSFEATUREID As String = "FEATUREID"
    ''' <summary>
    ''' Same text as FN_DATATYPE.
    ''' </summary>
    Public Const FN_TSDATATYPE As String = "DATATYPE"
    ''' <summary>
    ''' Same text as FN_TSTIMEDBL; both name one column, so renaming it means changing both.
    ''' </summary>
    Public Const FN_TSTIME_DBL As String = "TSTIME_DBL"
    '---- other
    Public Const FN_MINELEV As String = "MINELEV"
    Public Const FN_MAXELEV As String = "MAXELEV"
    Public Const FN_ISPITTED As String = "ISPITTED"
    Public Const FN_ISINCLUDED As String = "ISINCLUDED"
    Public Const FN_FEATUREID1 As String = "FEATUREID1"
    Public Const FN_FEATUREID2 As String = "FEATUREID2"
    Public Const FN_CATCHMENTID1 As String = "CATCHMENTID1"
    Public Const FN_CATCHMENTID2 As String = "CATCHMENTID2"
    Public Const FN_CONNECTTYPE As String = "CONNECTTYPE"
    '--
    Public Const FN_TOPELEV As String = "TOPELEV"
    ''' <summary>
    ''' The stored column names shorten SLICE to SLC. Search the data for the values, not for
    ''' the constant names.
    ''' </summary>
    Public Const FN_SLICEELEV As String = "SLCELEV"
    Public Const FN_SLICEWIDTH As String = "SLCWIDTH"
    Public Const FN_SLICEAREA As String = "SLCAREA"
    Public Const FN_CUMAREA As String = "CUMAREA"
    Public Const FN_CUMVOLUME As String = "CUMVOLUME"
    Public Const FN_SLICEPERIMETER As String = "SLCPERIMETER"
    '-- raw station
    Public Const FN_MPCT As String = "STATIONMPCT"
    Public Const FN_MFRA As String = "STATIONMFRA"
    Public Const FN_MLEN As String = "STATIONMLEN"
    Public Const FN_INCLUDECONNECT_DESC As String = "INCLUDECONNECT_DESC"
    Public Const FN_HYDRAULICTYPE_DESC As String = "HYDRAULIC_TYPE_DESC"
    '-- for new schema
    Public Const FN_ANCILLARYROLE As String = "ANCILLARYROLE"
    Public Const FN_JUNCTIONPLACEMENT_DESC As String = "JUNCTION_PLACEMENT_DESC"
    Public Const FN_JUNCTIONTYPE_DESC As String = "JUNCTION_TYPE_DESC"
    Public Const FN_HYDROEDGE_TYPE_DESC As String = "HYDROEDGE_TYPE_DESC"
    Public Const FN_HYDROEDGE_HYDRAULICTYPE_DESC As String = "HYDROEDGE_HYDRAULIC_TYPE_DESC"
    Public Const FN_HYDROEDGE_PLACEMENT_TXT As String = "HYDROEDGE_PLACEMENT_TXT"
    Public Const FN_FTYPE As String = "FTYPE"
    Public Const FN_FLOWDIR As String = "FLOWDIR"
    Public Const FN_GROUPFDR As String = "GROUPFDR"
    Public Const FN_GROUPLINK As String = "GROUPLINK"
    Public Const FN_EDGETYPE As String = "EDGETYPE"
    Public Const FN_ENABLED As String = "ENABLED"
    Public Const FN_ISPREFERRED As String = "ISPREFERRED"
    Public Const FN_FNID As String = "FNID"
    Public Const FN_TNID As String = "TNID"
    Public Const FN_ISFLIPPED As String = "ISFLIPPED"
    Public Const FN_POINT_TYPE_DESC As String = "POINT_TYPE_DESC"
    Public Const FN_GROUPID As String = "GROUPID"
    Public Const FN_ISTERMINAL As String = "ISTERMINAL"
    Public Const FN_ISCONNECTED As String = "ISCONNECTED"

    '-- field names for slope
    Public Const FN_WETTEDPERIMETER As String = "WETPERIFT"
    ''' <summary>
    ''' Like FN_WETTEDPERIMETER ("WETPERIFT"), the stored name is shorter than the constant
    ''' name, so the value is what must match the table.
    ''' </summary>
    Public Const FN_CSAREAFT2 As String = "CSAREAFT2"
    Public Const FN_MANNINGSN As String = "MANNINGSN"
    Public Const FN_TT_CONCENTRATED As String = "TT_CONCENTRATED"
    Public Const FN_TT_PIPE As String = "TT_PIPE"
    Public Const FN_TT_CHANNEL As String = "TT_CHANNEL"
    Public Const FN_PAVED As String = "PAVED"
    Public Const FN_CON_SLOPE As String = "CONSLPFPF"
    ' CUSTOM
    Public Const FN_VELOCITY_FPS As String = "VEL_FPS"
    Public Const FN_SLPFM As String = "SLPFM"
    Public Const FN_SLP1085FM As String = "SLP1085FM"
    Public Const FN_SLP1085 As String = "SLP1085"
    Public Const FN_SLP As String = "SLP"
    Public Const FN_LENGTHMI As String = "LENGTHMI"
    Public Const FN_ELEVUP As String = "ELEVUP"
    Public Const FN_ELEVDS As String = "ELEVDS"
    Public Const FN_ELEV85 As String = "ELEV85"
    Public Const FN_ELEV10 As String = "ELEV10"
    Public Const FN_ELEV As String = "ELEV"

    '-- Layer Name
    Public Const LN_RAWDEM As String = "RawDEM"
    Public Const LN_DEM As String = "DEM"
    Public Const LN_AGREEDEM As String = "AgreeDEM"  'fixed
    Public Const LN_EXTWALLPOLY As String = "ExtWallPoly"
    Public Const LN_AGREESTREAM As String = "AgreeStream" 'fixed
    Public Const LN_HYDRODEM As String = "HydroDEM"
    Public Const LN_FLOWDIRGRID As String = "FlowDirGrid"
    Public Const LN_FLOWACCGRID As String = "FlowAccGrid"
    Public Const LN_STREAMGRID As String = "StreamGrid" 'fixed
    Public Const LN_SNAPSTREAMGRID As String = "SnapStreamGrid" 'fixed
    Public Const LN_LINKGRID As String = "LinkGrid" 'fixed
    Public Const LN_CATCHMENTGRID As String = "CatchmentGrid"
    Public Const LN_DRAINAGELINE As String = "DrainageLine"
    Public Const LN_DRAINAGELINEFlOWSPLITTABLE As String = "DrainageLine_FS"
    Public Const LN_CATCHMENTFLOWSPLITTABLE As String = "Catchment_FS"
    Public Const LN_DRAINAGEPOINT As String = "DrainagePoint"
    Public Const LN_DRAINAGEAREA As String = "DrainageArea"
    Public Const LN_DRAINEAV As String = "DrainEAV"
    Public Const LN_EXCLUSIONAREA As String = "ExclusionArea"
    Public Const LN_AREA As String = "Area"
    Public Const LN_DERANGEDPOLYGON As String = "DerangedPoly" 'fixed
    Public Const LN_DRAFTDERANGEDPOLYGON As String = "DraftDerangedPoly"
    Public Const LN_DRAFTSINKPOINT As String = "DraftSinkPoint" 'fixed
    Public Const LN_POINT As String = "Point"
    Public Const LN_LINE As String = "Line"
    Public Const LN_THIESSENPOLY As String = "ThiessenPoly"
    Public Const LN_ADJOINTCATCHMENT As String = "AdjointCatchment" 'fixed
    '-- stationing
    Public Const LN_UNIQUEIDTABLE As String = "UniqueID"
    Public Const LN_INTERSECTPOLY As String = "IntersectPoly"
    Public Const LN_INTERSECTFROM As String = "IntersectFrom"
    Public Const LN_INTERSECTTO As String = "IntersectTo"
    Public Const LN_STREAM As String = "Stream" 'fixed
    Public Const LN_EDITPOINTS As String = "EditPoints" 'fixed
    '---slope
    Public Const LN_STRSLPDEM As String = "StrSlpDEM" 'fixed
    Public Const LN_FDRSTRADJ As String = "FdrStrAdj"
    Public Const LN_STREAMFLOWDIR As String = "StreamFlowDir"
    Public Const LN_SINKPOINT As String = "SinkPoint" 'fixed
    Public Const LN_DEPRDRAINAGEPOLY As String = "DepressionDArea"
    Public Const LN_SINKDRAINAGEPOLY As String = "SinkDArea"
    Public Const LN_DEPRPOLY As String = "Depression"
    Public Const LN_SINKLINK As String = "SinkLink"
    Public Const LN_SINKWATERSHEDGRID As String = "SinkWatershedGrid"
    Public Const LN_SINKWATERSHED As String = "SinkWatershed" 'fixed
    Public Const LN_PREFILLDEM As String = "PreFillDEM" 'fixed
    Public Const LN_SINK As String = "Sink" 'fixed
    Public Const LN_SINKPOLY As String = "SinkPoly" 'fixed
    '-- landuse/soil
    Public Const LN_SOILLUPOLY As String = "SoilLUPoly"
    Public Const LN_GREENAMPTPOLY As String = "GreenAmptPoly"
    Public Const LN_SLURPPOLY As String = "SoilLUPrecipPoly"
    Public Const LN_SOILLOOKUP As String = "SoilLookup"
    Public Const LN_LANDUSELOOKUP As String = "LandUseLookup"
    Public Const LN_DCIAGRID As String = "DCIAGrid"
    Public Const LN_PCTIMPGRID As String = "PctImpGrid"
    Public Const LN_KSATGRID As String = "KSatGrid"
    Public Const LN_SSTORAGEGRID As String = "SStGrid"
    Public Const LN_SSUCTIONGRID As String = "SSuGrid"
    Public Const LN_POROSITYGRID As String = "PorosityGrid"
    '--- time series
    Public Const LN_VARIABLEDEFINITION As String = "VariableDefinition"
    ''' <summary>
    ''' The table name is "TSTABLE", not "TimeSeries". Match on the value.
    ''' </summary>
    Public Const LN_TIMESERIES As String = "TSTABLE"
    Public Const LN_TSTARGET As String = "TSTARGET"
    Public Const LN_DSSTSCATALOG As String = "DSSTSCATALOG"
    Public Const LN_TSLAYER As String = "TSLAYER"
    '------- 
    Public Const LN_SCHEMAPOLY As String = "SchemaPoly"
    Public Const LN_SCHEMAJUNCTION As String = "SchemaJunction" 'fixed
    Public Const LN_SCHEMALINK As String = "SchemaLink"
    Public Const LN_SCHEMANODE As String = "SchemaNode"
    '-- project base tables
    Public Const LN_PROJECTAREA As String = "ProjectArea"
    Public Const LN_PROJECTPOINT As String = "ProjectPoint"
    '-- batch polygon
    Public Const LN_BATCHPOLYGON As String = "BatchPolygon" 'fixed
    Public Const LN_FILLDEM As String = "FillDEM"
    Public Const LN_BASINLENGTHGRID As String = "BasinLengthGrid"
    Public Const LN_LEVELDEM As String = "LevelDEM" 'fix
    Public Const LN_FLOWDIRRAWGRID As String = "RawFlowDir"
    Public Const LN_FLOWDIRFILLGRID As String = "FillFlowDir"
    Public Const LN_FLOWDIRDERANGEDGRID As String = "DerangedFlowDir"
    Public Const LN_SINKPOINTGRID As String = "SinkPointGrid" 'fixed
    Public Const LN_SINKPOLYGRID As String = "SinkPolyGrid" 'fixed
    Public Const LN_FLOWDIRBOWLGRID As String = "BowlFlowDir" 'fixed
    Public Const LN_STREAMLINKGRID As String = "StreamLink" 'fixed, shall NOT change
    '-- river features
    Public Const LN_RIVER As String = "River" 'fixed
    Public Const LN_HYDRORIVER As String = "HydroRiver" 'fixed
    Public Const LN_HYDROLINKGRID As String = "HydroLinkGrid" 'fxd
    '-- store the line2profile table. produced from linebndsec.aml
    Public Const LN_Profile As String = "Line2Profile"
    Public Const LN_ROUTE_MUSK_CUNGE As String = "Route_MuskingumCunge"
    '---
    Public Const LN_BASINHEADER As String = "BasinHeader"
    Public Const LN_CATCHMENT As String = "Catchment"
    Public Const LN_SUBBASINPOINT As String = "SubbasinPoint"
    Public Const LN_SUBBASIN As String = "Subbasin" 'fixed
    Public Const LN_WATERSHED As String = "Watershed"
    '-- project watersheds
    Public Const LN_SUBWATERSHED As String = "Subwatershed"
    Public Const LN_SUBWATERSHEDPOINT As String = "SubWatershedPoint"
    Public Const LN_WATERSHEDPOINT As String = "WatershedPoint"
    '--- TR-20
    Public Const LN_DRAINAGELINE3D As String = "DrainageLine3D"
    Public Const LN_LAKE As String = "Lake" 'fxd
    '-- DEM delineation features 
    ' min-changes to avoid changes to other code 
    Public Const LN_HYDRORIVERPOINTS As String = "HydroRiverPoints"
    Public Const LN_MAINFLOWPATH As String = "MainFlowPath"
    '--- 
    Public Const LN_NHDFLOWLINE As String = "NHDFlowline"  'since ApUIDOID in xmlconfig is not working
    ''' <summary>
    ''' Distinct from LN_NHDFLOWLINE. A layer stored under one of these names is not found
    ''' through the other.
    ''' </summary>
    Public Const LN_NHDFLOW As String = "NHDFlow"  'to replace all NHDFlowline, if use this var for the layer name

    Public Const LN_CENTROID As String = "Centroid" 'new feature
    Public Const LN_LONGESTFLOWPATH As String = "LongestFlowPath" 'new feature
    Public Const LN_LONGESTFLOWPATHCAT As String = "LongestFlowPathCat" 'new feature

    '----------
    Public Const LN_LONGESTFLOWPATHADJCAT As String = "LongestFlowPathAdjCat" 'new feature
    Public Const LN_LONGESTFLOWPATH3D As String = "LongestFlowPath3D" 'new feature
    Public Const LN_SLP1085POINT As String = "Slp1085Point"
    Public Const LN_CENTROIDALLOGESTFLOWPATH As String = "CentroidalLongestFlowpath"
    Public Const LN_TEMPPOLYGRID As String = "TempPolyGrid"
    Public Const LN_TEMPPOINT As String = "TempPoint"
    Public Const LN_HISTORYTABLE As String = "HMSHISTORY" 'merged into aquator parameter table
    Public Const LN_CNGRID As String = "CNGrid"
    Public Const LN_RAINFALL2YR As String = "Rainfall2Year"
    Public Const LN_RAINFALLDESIGN As String = "RainfallDesign"
    Public Const LN_SLOPE As String = "Slope"
    Public Const LN_SLOPEGRID As String = "WshSlope" 'changed the slope parameter to it's already ener db and shapefile name
    Public Const LN_HMSJUNCTION As String = "HMSJunction"
    Public Const LN_HMSNODE As String = "HMSNode"
    Public Const LN_HMSLINK As String = "HMSLink"
    Public Const LN_CNLOOKUP As String = "CNLookup"
    Public Const LN_STYPE_LUSE_CN As String = "SoilLUCNGrid"
    Public Const LN_CNSTAT As String = "CNStat"
    Public Const LN_FLOW_BREAKPOINTS As String = "FlowBreakPoints"
    Public Const LN_BATCHPOINT As String = "BatchPoint"
    Public Const LN_POINTSOURCE As String = "PointSource"
    Public Const LN_OUTLETPOINT As String = "OutletPoint"
    Public Const LN_FLOWLENGTH As String = "FlowLength"
    Public Const LN_FLOWPATH As String = "FlowPath"
    Public Const LN_FLOWLSPLIT As String = "FlowSplit"
    '-- string for clarkemod calibraiton
    Public Const LN_HRAP As String = "HRAP_Alb"
    Public Const LN_SHG As String = "SHG_Layer"
    Public Const LN_MODCLARKINTERSECT As String = "ModClarkIntersect"
    Public Const LN_SUBBASINPROJ As String = "SubbasinProj"
    Public Const LN_NEXRAD As String = "NexradPoly"
    '---
    Public Const LN_BASINLENGTHPOINT As String = "BasinLengthPoint"
    Public Const LN_BASINLENGTH As String = "BasinLength"

    '-- arch hydro layers
    '-- following two are polygon-line in a Drain Area
    Public Const LN_EXTERNALWALLPOLY As String = "ExtWallPoly"
    Public Const LN_INTERNALWALLPOLY As String = "IntWallFeature" 'fixed
    Public Const LN_BREACHLINE As String = "BreachLine" 'fixed
    Public Const LN_WALLEDDEM As String = "WalledDEM" 'fxd
    '-- the next two layers are for the purpose of speed-up, especially in 
    '-- steam screen. drain-conn comes from drain area, extboundary from burned DEM
    Public Const LN_DRAINAGEBOUNDARY As String = "DrainageBoundary" 'fixed
    Public Const LN_DRAINCONN As String = "DrainConn" 'fixed
    Public Const LN_EXTERNALBOUNDARY As String = "ExternalBoundary" 'fixed
    Public Const LN_PREFERENTIALLINK As String = "PreferentialLink" 'fixed
    Public Const LN_CROSSSECTION As String = "CrossSection" 'fixed
    Public Const LN_EWATABLE As String = "BndEWA" 'all XS values
    '- 
    Public Const LN_LINE3D As String = "Line3D"  'fixed name, hydroEDGE for forecasting, synthesized river
    '-- LINE2D is IMPORTANT: its objectid and gridcode directly indicate stream
    '-- network. For example, every polygon in sink_drainage_area has a corresponding 
    '-- line in line2d. since that line for catchment grid and link grid does NOT change
    '-- in the project. we use this design to avoid changes to the current program
    Public Const LN_LINE2D As String = "Line2D"
    '-- 
    Public Const LN_SMOOTHLINE3D As String = "SmoothLine3D"
    Public Const LN_SETABLE As String = "SETable" 'table for surface slope
    Public Const LN_DRAINAGEBOUNDARYSMOOTH As String = "DrainageBoundarySmooth"
    '--- single layer network
    Public Const LN_HYDROJUNCTION As String = "HydroJunction" 'fixed
    Public Const LN_HYDROEDGE As String = "HydroEdge" 'fixed
    Public Const LN_HYDRAULICELEMENTPOINT As String = "HYDRAULIC_ELEMENT_POINT" 'fixed
    '--- some boundaries
    Public Const LN_BOUNDARYDRAINAGELINE As String = "BoundaryDrainageLine"
    Public Const LN_TERRAINTIN As String = "TerrainTIN"
    Public Const LN_TERRAINDEM As String = "TerrainDEM"
    Public Const LN_PREFERENTIALNODE As String = "PreferentialNode"
    '-- hydrography raster layers for grouping
    Public Const LN_GROUPBASIN As String = "GroupBasin" 'fixed
    Public Const LN_GROUPJUNCTION As String = "GroupJunction" 'fixed
    Public Const LN_GROUPHYDRODEM As String = "GroupHydroDEM" 'fixed
    Public Const LN_GROUPFDR As String = "GroupFlowDirGrid" 'fixed
    Public Const LN_GROUPSINKPOLY As String = "GroupSinkPoly" 'fixed
    Public Const LN_GROUPLINK As String = "GroupLink" 'fixed
    Public Const LN_GROUPNODE As String = "GroupNode" 'fixed
    '-- TR55 Zone, 
    Public Const LN_TR55ZONE As String = "TR55Zone"
    Public Const LN_CHANNEL As String = "Channel"
    '-- CN for TR20
    Public Const LN_MANNINGSNGRID As String = "ManNGrid"
    Public Const LN_TRAVELTIME As String = "TtGrid"
    Public Const LN_SURFACEGRID As String = "SurfaceGrid"
    Public Const LN_SLOPEFPF As String = "Slopefpf"
    Public Const LN_RAINFALL2YRINCH As String = "Rain2YrInch"
    '-- Wshd group display, e.g. longest flow path
    Public Const LN_GROUPLONGESTFLOWPATH As String = "GroupLongestFlowPath"
    '--
    Public Const LN_XSCUTLINES As String = "XSCutLines"
    Public Const LN_PARAMLAYER As String = "ParamLayer"
    Public Const LN_LINEARREFLAYER As String = "LinearRefLayer"
    Public Const LN_HUCPOLY As String = "HUCPoly"
    Public Const LN_HUCJUNCTION As String = "HUCJunction"
    Public Const LN_HUCEDGE As String = "HUCEdge"
    Public Const LN_CUPOLYGON As String = "CUPolygon"
    Public Const LN_CUEDGE As String = "CUEdge"
    Public Const LN_CUJUNCTION As String = "CUJunction"
    Public Const LN_EXCLUDEPOLY As String = "ExcludePoly"
    Public Const LN_GLOBALWATERSHEDPOINT As String = "GlobalWatershedPoint"
    Public Const LN_GLOBALWATERSHED As String = "GlobalWatershed"
    Public Const LN_NETWORKPOLY As String = "NetworkPoly"

    '-- table field name
    Public Const K_MFEATURE As String = "MFEATURE"
    Public Const K_OFEATURE As String = "OFEATURE"
    Public Const K_PFEATURE As String = "PFEATURE"
    Public Const K_LAT As String = "LAT"
    Public Const K_LON As String = "LON"
    Public Const FN_EDITED As String = "Edited"

    Public Const FN_WSHDEXCLUDECODEFIELD As String = "ExcludeCode"
    '-- some general purposed hydro filed
    Public Const FN_ISHEAD As String = "ISHEAD"
    Public Const FN_ISDONE As String = "ISDONE"
    Public Const FN_NAME As String = "NAME"
    Public Const FN_TYPE As String = "TYPE"
    Public Const FN_ELEMTYPE As String = "HYELEMTYPE"
    Public Const FN_DESC As String = "DESCRIPTION"
    Public Const FN_JUNCTIONID As String = "JUNCTIONID"
    Public Const FN_LINKTYPE As String = "LINKTYPE"
    Public Const FN_SCHEMAROLE As String = "SCHEMAROLE"
    '--- new fields
    Public Const FN_FROMNODEID As String = "FROMNODEID"
    Public Const FN_TONODEID As String = "TONODEID"
    Public Const FN_SRCTYPE As String = "SRCTYPE"
    Public Const FN_CANVASX As String = "CANVASX"
    Public Const FN_CANVASY As String = "CANVASY"
    Public Const FN_FROMCANVASX As String = "FROMCANVASX"
    Public Const FN_FROMCANVASY As String = "FROMCANVASY"
    '-- boolean for junction
    Public Const FN_JUNCTION_PLACEMENT_DESC As String = "JUNCTION_PLACEMENT_DESC"
    Public Const FN_HYDRAULIC_TYPE_DESC As String = "HYDRAULIC_TYPE_DESC"
    '-- boolean to indicate whether a conneciton is done by routing
    Public Const FN_CONNECT_DONE As String = "CONNECTDONE"
    Public Const FN_PROJECTID As String = "PROJECTID"
    Public Const FN_ISREMOVED As String = "ISREMOVED"
    '-- boolean to indicate whether a point has been processed interactively
    Public Const FN_ISINTERACTIVE As String = "ISINTERACTIVE"
    '--line
    Public Const FN_RIVERLENGTH As String = "RIVLEN"
    ''' <summary>
    ''' Same text as FN_LENGTHMI.
    ''' </summary>
    Public Const FN_LENGTHINMILE As String = "LENGTHMI"
    ''' <summary>
    ''' Same text as FN_SLP.
    ''' </summary>
    Public Const FN_ENDPOINTS_SLOPE As String = "SLP"
    '--- junction
    Public Const FN_USELEVATION As String = "ELEVUP"
    Public Const FN_DSELEVATION As String = "ELEVDS"
    Public Const FN_ELEVATION As String = "ELEVATION"
    '--- slope point
    Public Const FN_DRAINAREA As String = "DRAINAREA"
    Public Const FN_LENGTHDOWN As String = "LENGTHDOWN"
    Public Const FN_RANK As String = "RANK"
    '-- longest 
    Public Const FN_LONGESTFLOWLENGTH As String = "LONGESTFL"
    Public Const FN_CENTROIDALFLOWLENGTH As String = "CENTROIDALFL"
    '-- unique id table
    Public Const FN_HYDROIDORG As String = "HIDORG"
    Public Const FN_HYDROIDNEW As String = "HIDNEW"
    Public Const FN_STATUS As String = "STATUS"
    Public Const FN_DATETIME As String = "DATETIME"
    '---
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
    '-- please note here: lag is time of concentratio
    Public Const FN_TC As String = "TC"
    Public Const FN_INITABST As String = "INITABST"
    Public Const FN_LOSSMET As String = "LOSSMET"
    Public Const FN_TRANSMET As String = "TRANSMET"
    Public Const FN_BASEFLOWTYPE As String = "BASEMET"
    Public Const FN_LASTDATE As String = "LASTDATE"
    Public Const FN_LASTTIME As String = "LASTTIME"
    Public Const FN_VERSION As String = "VERSION"
    Public Const FN_ROUTEMET As String = "ROUTEMET"
    '-- landuse soil parameters_s
    Public Const FN_LANDUSE As String = "LANDUSE"
    '-- soil percent if landuse grid and soil grid mix to make landuse_soil grid              
    Public Const FN_PCTA As String = "PCTA"
    Public Const FN_PCTB As String = "PCTB"
    Public Const FN_PCTC As String = "PCTC"
    Public Const FN_PCTD As String = "PCTD"
    Public Const FN_A As String = "A"
    Public Const FN_B As String = "B"
    Public Const FN_C As String = "C"
    Public Const FN_D As String = "D"
    Public Const FN_VALUE As String = "LUVALUE"

    ''' <summary>
    ''' Same text as FN_CUMAREA.
    ''' </summary>
    Public Const FN_CUM_AREA As String = "CUMAREA"
    Public Const FN_PCT_AREA As String = "PCTAREA"

    Public Const FN_SHEET_SLOPE As String = "SHSLP"
    Public Const FN_CONSHEET_SLOPE As String = "CONSHSLP"
    Public Const FN_CHANNEL_SLOPE As String = "CHSLP"
    '-- sheet flow length 
    Public Const FN_SHEET_LENGTH As String = "SHLENGTH"
    Public Const FN_CONSHEET_LENGTH As String = "CONSHLENGTH"
    Public Const FN_CHANNEL_LENGTH As String = "CHLENGTH"
    '-- raw point for stationing
    Public Const FN_STATION As String = "STATION"
    Public Const FN_RIVERCODE As String = "RIVERCODE"
    Public Const FN_REACHCODE As String = "REACHCODE"
    Public Const FN_NODENAME As String = "NODENAME"
    '--- batch args_
    Public Const FN_BATCHDONE As String = "BATCHDONE"
    Public Const FN_SNAPON As String = "SNAPON"
    '-- basin defaults parameters
    Public Const FN_DEF_TRANS As String = "DEFTRANSMET"
    Public Const FN_DEF_LOSS As String = "DEFLOSSMET"
    Public Const FN_DEF_BASEFLOW As String = "DEFBFLOWTYPE"
    Public Const FN_DEF_ROUTE As String = "DEFROUTEMET"
    '--- clark mod meta data 
    Public Const FN_PROJ_UNIT As String = "PROJUNIT"
    '--
    Public Const FN_CELLX As String = "CELL_X"
    Public Const FN_CELLY As String = "CELL_Y"
    Public Const FN_HRAPX As String = "HRAP_X"
    Public Const FN_HRAPY As String = "HRAP_Y"
    Public Const FN_CELLID As String = "CELL_ID"
    Public Const FN_CELLAREA As String = "CELL_AREA"
    Public Const FN_WSHSHGID As String = "WSHSHGID"
    Public Const FN_MODAREA As String = "MOD_AREA"
    '-- prepared for GARNEMEX
    Public Const FN_FLOWLENGTH As String = "FLOWLENGTH"
    ''' <summary>
    ''' VALUE is the field name ArcGIS gives the attribute table of an integer raster.
    ''' </summary>
    Public Const FN_GRIDVALUE As String = "VALUE"
    Public Const FN_GRIDMEAN As String = "MEAN"
    Public Const FN_ONRIVER As String = "ONRIVER"
    ''' <summary>
    ''' Same text as FN_DESC.
    ''' </summary>
    Public Const FN_DESCRIPT As String = "DESCRIPTION"
    '-- for unique_id
    '-- boolean defines the object is global watershed or not
    Public Const FN_GLOBALWSHD As String = "GLOBALWSHD"
    Public Const FN_RELATEDOIDS As String = "RELATEDOIDS"
    Public Const FN_COMID As String = "COMID"
    Public Const FN_GRIDCODE As String = "GRID_CODE"
    Public Const FN_FROMCOMID As String = "FROMCOMID"
    Public Const FN_TOCOMID As String = "TOCOMID"
    ''' <summary>
    ''' OBJECTID is the usual object-ID field name in geodatabase tables. Shapefile tables name
    ''' that field FID, so a lookup by this name finds nothing there.
    ''' </summary>
    Public Const FN_OBJECTID As String = "OBJECTID"
    Public Const FN_HYDROCODE As String = "HYDROCODE"
    Public Const FN_PIXELID As String = "PIXELID"
    '-- mainly used in naming layer inside mxd, replacing the LN_XXX to decouple layer names
    '-- member variable in the mxd
    '-----
    Public Const FN_DSSTSID As String = "DSSTSID"
    Public Const FN_PATHNAME As String = "PATHNAME"
    Public Const FN_DSSFILE As String = "DSSFILE"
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
    '-- dssts catalog new fields
    Public Const FN_FEATURECOD As String = "FEATURECOD"
    Public Const FN_VARIABLE As String = "VARIABLE"
    Public Const FN_UNITS As String = "UNITS"
    Public Const FN_ISREGULAR As String = "ISREGULAR"
    Public Const FN_DATATYPE As String = "DATATYPE"
    '----new VARNAME is HYDROID in the var def table
    Public Const FN_VARUNITS As String = "VARUNITS"

    ''' <summary>
    ''' Mixed case "Name", while FN_NAME is "NAME". The two name one field only where field
    ''' lookup ignores case.
    ''' </summary>
    Public Const FN_HUCFIELD As String = "Name"

    Public Const K_POURWSh As String = "POURWSH" 'for the grid table object, or polygon
    Public Const K_POURPNT As String = "POURPNT" 'for the point feature class.

    ''' <summary>
    ''' Same text as FN_GLOBALWSHD.
    ''' </summary>
    Public Const FN_GLOBALWSH As String = "GLOBALWSHD"
    Public Const FN_WARNINGMSG As String = "WARNINGMSG"
    Public Const FN_HUCIDFIELD As String = "HUCID"
    ''' <summary>
    ''' Same text as FN_REACHCODE and K_REACHCODE, so all three name one column or key.
    ''' </summary>
    Public Const FN_REACHCODECOORDREACH As String = "REACHCODE"
    Public Const FN_MEASURE As String = "Measure"
    ''' <summary>
    ''' Full words "Latitude" and "Longitude", while K_LAT and K_LON are "LAT" and "LON". They
    ''' are separate names and do not stand in for each other.
    ''' </summary>
    Public Const FN_LAT As String = "Latitude"
    Public Const FN_LON As String = "Longitude"
    Public Const FN_RIVERORDER As String = "RIVERORDER"
    ''' <summary>
    ''' Same text as FN_WSHDEXCLUDECODEFIELD.
    ''' </summary>
    Public Const FN_EXCLUDECODEFIELD As String = "ExcludeCode"
    Public Const FN_EXCLUDEREASONFIELD As String = "ExcludeReason"
    Public Const FN_LINEARREFCODEFIELD As String = "LinearRefCode"
    'added for split reach
    Public Const FN_LEFT_FID As String = "LEFT_FID"
    Public Const FN_RIGHT_FID As String = "RIGHT_FID"

    Public Const K_WSHRELATEDPARAMS As String = "RelatedParams"
    Public Const K_WSHDERIVEDPARAMS As String = "DerivedParams"
    Public Const K_WSHEXPRESSION As String = "CONVERSION"

    '-- app variable string
    Public Const K_MSG As String = "MSG" ' used to Display PxMessages
    Public Const K_TEMPLOCATION As String = "TempLocation"
    Public Const K_DateTime As String = "DateTime"

    Public Const K_DATAPATH As String = "DataPath" ' used to pull data
    Public Const K_TARGETDATAPATH As String = "TargetDataPath" ' used to pull data - added to allow to search on a different path than the one containing the layers
    Public Const KR_RETURNCODE As String = "RETURNCODE" ' used for return val
    Public Const KR_RETURNMSG As String = "RETURNMSG" ' used to store returned val
    Public Const KR_WARNINGDEL As String = "WARNINGDEL"

    '--Test Constants
    Public Const K_SplitCode As Integer = -99999
    Public Const K_OutletCode As Integer = -1

    '--- FLOWPATH BUILD
    Public Const K_SEARCHTOLERANCENUMCELLS As String = "SearchToleranceNumCells"
    Public Const K_LINEARREFSEARCHTOLERANCENUMCELLS As String = "LinearRefSearchToleranceNumCells"
    Public Const K_CLEANUPTHRESHOLDNUMCELLS As String = "CleanupThresholdNumCells"

    ''' <summary>
    ''' The text is "RelationshipName", the same as K_RELATIONSHIPNAME. Anything stored under
    ''' either key is therefore one and the same entry, and writing through one overwrites the
    ''' other.
    ''' </summary>
    Public Const K_GLOBALPARAMETERS As String = "RelationshipName"
    Public Const K_GLOBALDATAPATH As String = "GlobalDataPath"
    Public Const K_FROMPROJECTIONFILENAME As String = "FromProjectionFileName"
    Public Const K_FROMPROJECTIONTEXT As String = "FromProjectionText"
    Public Const K_NETWORKNAME As String = "NetworkName"
    Public Const K_LINEARREFNETWORKNAME As String = "LinearRefNetworkName"
    ''' <summary>
    ''' Same text as K_GLOBALPARAMETERS, so the two keys share one entry.
    ''' </summary>
    Public Const K_RELATIONSHIPNAME As String = "RelationshipName"
    Public Const K_LINEARREFLAYERNAME As String = "LinearRefLayerName"
    Public Const K_LATLONGTYPE As String = "LATLONGTYPE"
    Public Const K_RIVERLINEOID As String = "RIVERLINEOID"

    Public Const K_GLOBALWATERSHEDPOLY As String = "GLOBALWATERSHEDPOLY"
    Public Const K_LOCALWATERSHEDPOLY As String = "LOCALWATERSHEDPOLY"
    Public Const K_GLOBALWATERSHEDPOINT As String = "GLOBALWATERSHEDPOINT"
    Public Const K_XMLCONFIG As String = "XMLCONFIG"
    Public Const K_OUTFLOWXMLDIR As String = "OUTFLOWXMLDIR"
    Public Const K_OUTPARAMSDIR As String = "OUTPARAMSDIR"


    '-- arcview extension name
    Public Const AK_DEBUG As String = "ApDebug"
    Public Const K_MOID As String = "MOID"
    Public Const K_LOID As String = "LOID"
    Public Const K_PNTOID As String = "PNTOID"
    Public Const K_SESSIONTIMESTAMP As String = "SessionTimeStamp"
    ''' <summary>
    ''' Same text as FN_RELATEDOIDS.
    ''' </summary>
    Public Const K_RELATEDOIDS As String = "RELATEDOIDS"
    Public Const K_PARAMFIELDS As String = "PARAMFIELDS"
    Public Const K_LOCALPARAMS As String = "LOCALPARAMS"
    Public Const K_NHDTrace As String = "NHDTrace"
    Public Const K_GLOBALDELINEATION As String = "GlobalPointDelineation"
    Public Const K_BATCHWATERSHEDDELINEATION As String = "BatchWatershedDelineation"
    Public Const K_BATCHSUBWATERSHEDDELINEATION As String = "BatchSubWatershedDelineation"
    Public Const K_WSHPARAMSNODE As String = "WshParams"
    '-- delineation params constants
    Public Const K_BASINLENGTH As String = "BasinLength"
    Public Const K_CELLSIZE As String = "CELLSIZE"
    Public Const K_COSTGRIDPOWER As String = "CostGridPower"
    '--- streamline combine
    Public Const K_GLOBALLAYERS As String = "GLOBALLAYERS"
    Public Const K_TARGETLAYERS As String = "TARGETLAYERS"
    '-- layerfiles arcview? hold the relationship names
    '-- the name of layers must be matched to ones in the gui.
    Public Const K_FEATURECOLLECTION As String = "FEATURECOLLECTION"
    '-- delineating global watershed
    Public Const K_STOREWATERSHED As String = "STOREWATERSHED"
    '---- constant for working with db_s
    Public Const DBCN_ACCESS As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=hmsa.mdb" '--never used
    ''' <summary>
    ''' OLE DB form. Provider picks the driver and the remaining key=value pairs, separated by
    ''' semicolons, are handed to it.
    ''' </summary>
    Public Const DBCN_ORALOCAL As String = "Provider=OraOLEDB.Oracle;Data Source=gisdb.example;User Id=gisuser;Password=<password>"
    ''' <summary>
    ''' There is no Provider key, and an OLE DB connection needs one. This string therefore fits
    ''' only a connection class whose provider is fixed by the class itself.
    ''' </summary>
    Public Const DBCN_ORAACCESS As String = "Data Source=gisdb.example;User Id=gisuser;Password=<password>"
    ''' <summary>
    ''' Integrated Security=SSPI logs on as the Windows account of the running process, so no
    ''' user id is given. The next constant reaches the same database with a named login
    ''' instead.
    ''' </summary>
    Public Const DBCN_SQLSERVER As String = "Provider=SQLOLEDB;Server=dbserver.example;DataBase=idstreams;Integrated Security=SSPI"
    Public Const DBCN_SQLSERVERPWD As String = "Provider=SQLOLEDB;Server=dbserver.example;DataBase=idstreams;User Id=loaduser;Password=<password>"
    ''' <summary>
    ''' There is no Provider key. This is the form the SqlClient connection takes, and an OLE DB
    ''' connection would reject it.
    ''' </summary>
    Public Const DBCN_MSDE_CONNECTION As String = "Server=(local)\NetSDK;DataBase=Northwind;Integrated Security=SSPI"
    ''' <summary>
    ''' Same form as the previous line, with no Provider key.
    ''' </summary>
    Public Const DBCN_SQL_CONNECTION As String = "Server=localhost;DataBase=Northwind;Integrated Security=SSPI"


    'Addition from HMSGeodatabase_1_0 to be used with HMSDB
    Public Const CN_TXTMSG As String = "txtMsg"

    ' Additions for extenison
    ' Combo box names
    Public Const CN_CBOEVENTLAYER As String = "cboEventLayer"
    Public Const CN_CBOUSER As String = "cboUser"
    Public Const CN_CBOSTATUS As String = "cboStatus"
    'Ddl name for action to be taken on the edits
    Public Const CN_DDLEditAction As String = "EditAction"

    'XML params
    Public Const K_NumUsers As String = "NumUsers"
    Public Const K_XMLPATH As String = "XMLPATH"

    'Visibility flag key in watershed params table
    Public Const K_WSHVISIBLE As String = "WSHVISIBLE"

    'workflow processor ddl setion name
    Public Const WF_DDLSELECTION As String = "ddlSelection"

    'workflow processor showall chk box name
    Public Const WF_SHOWALL As String = "chkShowall"

    'flowpath target layer textbox
    Public Const K_TARGETLAYER As String = "LblTargetLayer"

    'Transformation settings; searchtolscale scale key will depend on selected delineation scale.
    Public Const K_SearchTolScale As String = "SearchTolScale"

    'Transformation settings for geographic coordinates, constant regardless the delineation scale
    Public Const K_SearchTolScaleGeo As String = "SearchTolScaleGeo"

    'XML file for formstate
    Public Const XML_CONFIG As String = "StreamStats.xml"
    Public Const XML_Path As String = "" 'path name

    'Transform tool
    Public Const K_DRAINID As String = "DRAINID"

    'Tool for refreshing a map
    Public Const K_REFRESHMAP As String = "REFRESHMAP"

    'TraceForuDownUp constants
    Public Const K_WSHDREACHCODE As String = "WSHDREACHCODE"
    Public Const K_WSHDMEASURE As String = "WSHDMEASURE"
    Public Const K_ISWSHDVISIBLE As String = "ISWSHDVISIBLE"

    'Tool for disabling basins
    Public Const K_RETURNCODE As String = "RETURNCODE"
    Public Const K_RETURNMSG As String = "RETURNMSG"
    Public Const K_WARNINGDEL As String = "WARNINGDEL"
    ''' <summary>
    ''' Differs from FN_EDITED ("Edited") only in case. The two match under a case-insensitive
    ''' comparison but stay distinct under an ordinal one, which is the default for Hashtable
    ''' keys.
    ''' </summary>
    Public Const K_EDITED As String = "EDITED"

    'Tool for Delete/Undo edits
    Public Const K_CONFIRMMSG As String = "CONFIRMMSG"

    'RD url
    Public Const K_RDURL As String = "RDURL"

    'general window control
    Public Const K_WINCTRL As String = "WINCTRL"
    ''' <summary>
    ''' A comma-separated list of window features as name=value pairs, giving a window 800 wide
    ''' and 600 high. It differs from K_WINCTRLRESIZE only by copyhistory=1.
    ''' </summary>
    Public Const K_WINCTRLWSHP As String = "toolbar=1,location=1,directiories=1,menubar=1,scrollbars=1,resizable=1,copyhistory=1,status=1,height=600,width=800"
    Public Const K_WINCTRLRESIZE As String = "toolbar=1,location=1,directiories=1,menubar=1,scrollbars=1,resizable=1,status=1,height=600,width=800"
    ''' <summary>
    ''' Identical text to K_WINCTRLRESIZE, so the two give the same window.
    ''' </summary>
    Public Const K_WINCTRLDEFaultFull As String = "toolbar=1,location=1,directiories=1,menubar=1,scrollbars=1,resizable=1,status=1,height=600,width=800"
    ''' <summary>
    ''' 600 wide by 450 high. scrollbars and status carry no =1 because naming a feature alone
    ''' switches it on.
    ''' </summary>
    Public Const K_WINCTRLDEFAULT As String = "width=600,height=450,scrollbars,status"

    '-- URL to the weborcollector to run application
    Public Const K_WSHPURL As String = "ComputeParams.aspx"

    ''' <summary>
    ''' The text contains a '/', so it is a two-level path rather than a single node name.
    ''' </summary>
    Public Const K_NWISConfig As String = "NWISConfig/NWISLayers"
    Public Const K_OUTTYPE As String = "OUTTYPE"
    Public Const K_ZIPOUT As String = "ZIPOUT"

    'Extract tool
    Public Const K_DOWNLOADURL As String = "DownloadURL"
    Public Const K_ForWS As String = "ForWS"

    'For edit tool
    Public Const K_WSMsg As String = "WSMsg"
    Public Const K_ExcludedFields As String = "ExcludedFields"
    ''' <summary>
    ''' Same text as CN_DDLEditAction.
    ''' </summary>
    Public Const K_EDITACTION As String = "EditAction"

    'Nhdtrace tool
    Public Const K_TRACEDIR As String = "TRACEDIR"
    Public Const K_NHDLAYERS As String = "NHDLayers"

    'Network related layerfile keys and layers
    Public Const K_NETWORKSRELATEDLAYERS As String = "NetworkRelatedLayers"
    Public Const K_NETWORKMAPSERVICEHOST As String = "NetworkMapServiceHost"
    Public Const K_NETWORKMAPSERVICENAME As String = "NetworkMapServiceName"
    Public Const K_NETWORKMAPSERVICEDATAFRAME As String = "NetworkMapServiceDataframe"
    Public Const K_TRACERESULTS As String = "TraceResults"
    'Trace result display option
    Public Const K_SHOWTRACERESULT As String = "ShowTraceResults"
    'Report file for trace results
    Public Const k_TRACEREPORT As String = "TraceReport"

    Public Const k_UPLOADEDTABLE As String = "UPLOADEDTABLE"

    'CheckServerStauts string constants
    Public Const K_SERVERMSG As String = "ServerMsg"

    'Regulated station parameters
    Public Const K_MEASURE As String = "Measure"
    Public Const K_LINEARREFCODE As String = "LinearRefCode"
    Public Const K_USEREGULATEDSTATION As String = "UseRegulatedStation"

    'Selected extent, PX geometry for active data frame extent
    Public Const K_SELECTEDEXTENT As String = "SelectedExtent"

    'HUC tag; REGION-SUBREGION, 
    Public Const K_AREATAG As String = "AREATAG"

    'Display order for params group. HashTable: key is parameter short name, value is order.  
    Public Const K_PARAMSDISPLAYORDER As String = "ParamsDisplayOrder"

    'ISWATERSHEDPOINT
    Public Const K_ISWATERSHEDPOINT As String = "ISWATERSHEDPOINT"

    'module constant
    Public Const KP_CS As String = "CS"
    Public Const K_ZOOMLAT As String = "ZoomLat"
    Public Const K_ZOOMLON As String = "ZoomLon"
    Public Const K_GEOPRJTYPE As String = "GeoPrjType"
    Public Const K_ZOOMX As String = "ZoomX"
    Public Const K_ZOOMY As String = "ZoomY"

    'Result Table Flow data 20091214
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
    Public Const K_ADHOCPOINTLATLONGTYPE As String = "ADHOCPOINTLATLONGTYPE"
    Public Const K_SCENARIOS As String = "SCENARIOS"
    Public Const K_XMLSTRING As String = "XMLSTRING"
    Public Const K_REGIONNSSAREATAG As String = "REGIONNSSAREATAG"
    ''' <summary>
    ''' Lower case, unlike the other keys, so it must be written exactly this way wherever
    ''' lookups are case-sensitive.
    ''' </summary>
    Public Const K_REQ_STABBR As String = "stabbr"

    'delineation scale
    Public Const K_DELINEATIONSCALE As String = "DelineationScale"
    Public Const K_MAXNUMBEROFSELECTEDFEATURES As String = "MaxNumberOfSelectedFeatures"
    Public Const K_UPSTREAMSTATIONGAGEFLOWS As String = "UpstreamStationGageFlows"
    Public Const K_DOWNSTREAMSTATIONGAGEFLOWS As String = "DownstreamStationGageFlows"
    Public Const K_lPOINTELEV As String = "lPointElev"
    Public Const K_HUCINDEXES As String = "HUCINDEXES"
    Public Const K_nINTERVALS As String = "nIntervals"

    'distance map units, used in computation of distances from point
    Public Const K_MapUnits As String = "MapUnits"

    'General syntax for zipped parameters
    Public Const K_PARAMDELIMITER As String = "PARAMDELIMITER"

    'Special parameters: % Urban and % Impervious cover
    Public Const K_URBANPARAM As String = "URBNLCD01"
    Public Const K_IMPERVIOUSCOVERPARAM As String = "IMPNLCD01"

    'Tag for network workspace
    Public Const K_NETWORKWORKSPACE As String = "NETWORKWORKSPACE"
    Public Const K_FLOWSDISPLAYORDER As String = "FLOWSDISPLAYORDER"

    Public Const K_PROBABILITY As String = "PROBABILITY"
    'node for name of the elements to be displayed in flow table
    Public Const K_DISPLAYPARAMS As String = "DISPLAYPARAMS"
    Public Const K_DISPLAYPARAM As String = "DISPLAYPARAM"
    ''' <summary>
    ''' XML names are case-sensitive, so this lower-case name and K_DISPLAYPARAMS select
    ''' different elements.
    ''' </summary>
    Public Const K_DISPLAYPARAMSXML As String = "displayparams"

    Public Const K_PARAMSNOTTODISPLAY As String = "PARAMSNOTTODISPLAY"


    'Display region names
    Public Const K_NSSGISPARAMS As String = "NSSGISPARAMS"

    'public Constant defined to be used when holding merged line and out and to measure points
    Public Const K_MERGEDLINE As String = "MERGEDLINE"
    Public Const K_POINTFROMOUT As String = "POINTFROMOUT"
    Public Const K_POINTTOOUT As String = "POINTTOOUT"
    Public Const K_FIRSTPOINT As String = "FIRSTPOINT"

    'result xml string constants
    Public Const K_RESULTXMLSTRING As String = "RESULTXMLSTRING"
    Public Const K_OUTPUTFLOWXMLFILE As String = "OUTPUTFLOWXMLFILE"
    Public Const K_OUTPUTFLOWHTMFILE As String = "OUTPUTFLOWHTMFILE"
    Public Const K_OUTPUTPARAMSXMLFILE As String = "OUTPUTPARAMSXMLFILE"
    Public Const K_OUTPUTPARAMSHTMFILE As String = "OUTPUTPARAMSHTMFILE"
    Public Const K_RELATEDHUCSDCOL As String = "RELATEDHUCSDCOL"

    '-- conversion table
    Public Const K_CONVERSION As String = "CONVERSION"


    Public Const K_HASSTANDARDPARAMS As String = "HASSTANDARDPARAMS"
    Public Const K_HASOUTPUT As String = "HASOUTPUT"

    'REACHCODE and REACHMEASURE
    Public Const K_REACHCODE As String = "REACHCODE"
    Public Const K_REACHMEASURE As String = "REACHMEASURE"
    Public Const K_WATERSHEDFLAYER As String = "WATERSHEDFLAYER"

    'watershed param layers
    Public Const K_HUCPOLYLAYER As String = "HUCPOLYLAYER"

    'Cappping of flows
    Public Const K_CAPFIELDS As String = "CAPFIELDS"
    Public Const K_SEARCHDISTANCE As String = "SEARCHDISTANCE"
    Public Const K_MINDARATIO As String = "MINDARATIO"
    Public Const K_MAXDARATIO As String = "MAXDARATIO"

    'Place holder for undefined regions in the nss gis data
    ' used for tracking states outside NSS coverage. such places are NE of Wisconsin, bottomleft corner of virginia,
    ' Maine, etc. Right now, LakeErie is only place in WI that is outside NSS coverage area.
    Public Const K_UNDEFINEDREGIONAREA As String = "UNDEFINEDREGIONAREA"
    Public Const K_HASUNDEFINEDREGION As String = "HASUNDEFINEDREGION"
    Public Const K_ISUNDEFINEDREGION As String = "ISUNDEFINEDREGION"

    '--used to assign the ApLogger to a singleton
    Private Shared mApLogger As ESRI.PRIREFEN.ApHydro.ApLogger

#End Region

End Class
