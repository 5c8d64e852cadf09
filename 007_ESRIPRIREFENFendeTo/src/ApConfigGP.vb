' Supplies the fixed strings that the rest of the add-in uses for geoprocessing tools, their
' display text, map layers and tables, configuration files and XML nodes, registry keys,
' property-page categories and geoprocessor environment settings. It also holds Private Shared
' fields for the geoprocessor, the map document and map, the layer and progress managers, and
' several paths, names and flags. The class is Partial and inherits ApConfig, so other parts of it
' can read and assign these fields. None of the fields has an initializer, so each must be
' assigned before anything relies on it. Public Const values are compiled into each calling
' assembly as literals, so a changed string reaches another assembly only when that assembly is
' rebuilt.
Imports ESRI.PRIREFEN.ApFramework

''' <summary>
''' Contains constants used for this add in.
''' </summary>
''' <remarks>This file contains constants used for the part of the BrinoDor that talks to the geoppocessor.
''' It defines tool and parameter names and param value types.
'''</remarks>
Partial Public Class ApConfigGP
    Inherits ApConfig

#Region "Config Member variables"
    ''' <summary>
    ''' Field names of the table that holds tool and parameter settings; each string must equal the
    ''' stored field name.
    ''' </summary>
    Public Const FN_ORIGIN As String = "ORIGIN"   'field name for tool origin
    ''' <summary>
    ''' Each value is its constant's name with the FN_ prefix removed, all in upper case; for
    ''' example, FN_PARAMVALUE holds "PARAMVALUE". Whether a field lookup ignores case depends on
    ''' the table's data source, so keep the spelling exact.
    ''' </summary>
    Public Const FN_TOOLBOXNAME As String = "TOOLBOXNAME" 'field name for toolbox name
    ''' <summary>
    ''' With FN_ORIGIN and the names below, this makes seven column names in all. Every one is a
    ''' separate literal, so renaming a stored field means editing only the matching constant.
    ''' </summary>
    Public Const FN_PARAMDIRECTION As String = "PARAMDIRECTION" 'ParamDirection
    Public Const FN_TOOLNAME As String = "TOOLNAME"     'field name for Tool name
    Public Const FN_PARAMNAME As String = "PARAMNAME"    'field name for Param Name
    Public Const FN_PARAMTYPE As String = "PARAMTYPE"    'field name for Param's type, for validating input
    Public Const FN_PARAMVALUE As String = "PARAMVALUE"   'field name for Param Value
#End Region

#Region "Config Constants"
    ''' ---------------Constants for hlfrom Arc Hydro and GARNEMEX Geo-HMS ----------------------------------
    'Arc Hydro Layers (deprecated)
    Public Const LN_RAWDEM As String = "RawDEM"
    ''' <summary>
    ''' Layer names; a changed value names a different layer.
    ''' </summary>
    Public Const LN_DEM As String = "DEM"
    ''' <summary>
    ''' The value "WshSlope" does not follow the constant name. LN_FLOWDIRBOWLGRID ("BowlFlowDir"),
    ''' LN_STREAMLINKGRID ("StreamLink"), LN_DERANGEDPOLYGON ("DerangedPoly"), LN_SLURPPOLY
    ''' ("SoilLUPrecipPoly"), LN_SSTORAGEGRID and LN_SSUCTIONGRID are the same, so search for a
    ''' layer by its string as well as by its constant.
    ''' </summary>
    Public Const LN_SLOPEGRID As String = "WshSlope"
    Public Const LN_AGREEDEM As String = "AgreeDEM"
    Public Const LN_EXTWALLPOLY As String = "ExtWallPoly"
    ''' <summary>
    ''' Each point layer name is its polygon layer's name plus "Point": "Watershed" &amp; "Point" =
    ''' "WatershedPoint", and "GlobalWatershed" gives "GlobalWatershedPoint" the same way. All are
    ''' separate literals, so renaming one does not rename its partner.
    ''' </summary>
    Public Const LN_WATERSHED As String = "Watershed"
    Public Const LN_WATERSHEDPOINT As String = "WatershedPoint"
    Public Const LN_AGREESTREAM As String = "AgreeStream"
    Public Const LN_HYDRODEM As String = "HydroDEM"
    Public Const LN_FLOWDIRGRID As String = "FlowDirGrid"
    Public Const LN_SNAPSTREAMGRID As String = "SnapStreamGrid"
    Public Const LN_FLOWDIRBOWLGRID As String = "BowlFlowDir"
    Public Const LN_FLOWACCGRID As String = "FlowAccGrid"
    Public Const LN_STREAMGRID As String = "StreamGrid"
    ''' <summary>
    ''' "LinkGrid" and "StreamLink" are different strings. LN_STREAMLINKGRID's value lacks the
    ''' "Grid" that its constant name carries, so the two constants cannot stand in for each other.
    ''' </summary>
    Public Const LN_LINKGRID As String = "LinkGrid"
    Public Const LN_STREAMLINKGRID As String = "StreamLink"
    Public Const LN_CATCHMENTGRID As String = "CatchmentGrid"
    Public Const LN_DRAINAGELINE As String = "DrainageLine"
    Public Const LN_DRAINAGEAREA As String = "DrainageArea"
    Public Const LN_CENTROID As String = "Centroid"
    ''' <summary>
    ''' Four names here start with "LongestFlowPath" ("LongestFlowPathCat", "LongestFlowPathAdjCat",
    ''' "LongestFlowPath", "LongestFlowPath3D"). A prefix or Contains test for "LongestFlowPath"
    ''' matches all four, so only a whole-string comparison picks out one layer.
    ''' </summary>
    Public Const LN_LONGESTFLOWPATHCAT As String = "LongestFlowPathCat"
    Public Const LN_LONGESTFLOWPATHADJCAT As String = "LongestFlowPathAdjCat"
    Public Const LN_LONGESTFLOWPATH As String = "LongestFlowPath"
    Public Const LN_LONGESTFLOWPATH3D As String = "LongestFlowPath3D"
    Public Const LN_MAINFLOWPATH As String = "MainFlowPath"
    Public Const LN_SLP1085POINT As String = "Slp1085Point"
    Public Const LN_CUPOLYGON As String = "CUPolygon"
    Public Const LN_CUEDGE As String = "CUEdge"
    Public Const LN_CUJUNCTION As String = "CUJunction"
    Public Const LN_GLOBALWATERSHED As String = "GlobalWatershed"
    Public Const LN_GLOBALWATERSHEDPOINT As String = "GlobalWatershedPoint"
    ''' <summary>
    ''' "Area", "Point" and "Line" are single common words that also appear inside longer names
    ''' here, such as "WatershedPoint" and "DrainageLine". An equality test is the only comparison
    ''' that keeps them apart, and it still matches any user layer that happens to carry the same
    ''' name.
    ''' </summary>
    Public Const LN_AREA As String = "Area"
    Public Const LN_DERANGEDPOLYGON As String = "DerangedPoly"
    Public Const LN_POINT As String = "Point"
    Public Const LN_LINE As String = "Line"
    Public Const LN_THIESSENPOLY As String = "ThiessenPoly"
    ''' <summary>
    ''' The value is plain "Catchment", while LN_CATCHMENTGRID is "CatchmentGrid", so the two
    ''' catchment layers differ only by that suffix. "AdjointCatchment" also ends with this string.
    ''' </summary>
    Public Const LN_CATCHMENTPOLY As String = "Catchment"
    ''' <summary>
    ''' This table name is written out as the base layer name plus "_FS": "Catchment" &amp; "_FS" =
    ''' "Catchment_FS". It is a literal, so it does not follow LN_CATCHMENTPOLY if that value
    ''' changes. The same holds for LN_DRAINAGELINEFLOWSPLITTABLE and LN_DRAINAGELINE.
    ''' </summary>
    Public Const LN_CATCHMENTFLOWSPLITTABLE As String = "Catchment_FS"
    Public Const LN_DRAINAGELINEFLOWSPLITTABLE As String = "DrainageLine_FS"
    Public Const LN_ADJOINTCATCHMENT As String = "AdjointCatchment"
    Public Const LN_UNIQUEIDTABLE As String = "UniqueID"
    ''' <summary>
    ''' The three intersect names are separate layers. The tool K_GPINTERSECT_NAME is
    ''' "IntersectAreas", which is none of them.
    ''' </summary>
    Public Const LN_INTERSECTPOLY As String = "IntersectPoly"
    Public Const LN_INTERSECTFROM As String = "IntersectFrom"
    Public Const LN_INTERSECTTO As String = "IntersectTo"
    Public Const LN_STREAM As String = "Stream"
    Public Const LN_EDITPOINTS As String = "EditPoints"
    Public Const LN_STRSLPDEM As String = "StrSlpDEM"
    Public Const LN_STRSLPFDR As String = "StrSlpFdr"
    Public Const LN_BATCHPOINT As String = "BatchPoint"
    Public Const LN_BATCHPOLYGON As String = "BatchPolygon"
    Public Const LN_POINTSOURCE As String = "PointSource"
    Public Const LN_SINKPOINT As String = "SinkPoint"
    ''' <summary>
    ''' "DepressionDArea" begins with "Depression", the value of LN_DEPRPOLY. A prefix test for the
    ''' depression layer therefore also matches the drainage-area layer.
    ''' </summary>
    Public Const LN_DEPRDRAINAGEPOLY As String = "DepressionDArea"
    Public Const LN_SINKDRAINAGEPOLY As String = "SinkDArea"
    Public Const LN_DEPRPOLY As String = "Depression"
    Public Const LN_SINKLINK As String = "SinkLink"
    Public Const LN_SINKWATERSHED As String = "SinkWatershed"
    Public Const LN_PREFILLDEM As String = "PreFillDEM"
    ''' <summary>
    ''' "Sink" begins LN_SINKPOINT, LN_SINKLINK, LN_SINKWATERSHED, LN_SINKPOLY and
    ''' LN_SINKDRAINAGEPOLY ("SinkDArea") as well. Only a whole-string comparison tells this layer
    ''' from those five.
    ''' </summary>
    Public Const LN_SINK As String = "Sink"
    Public Const LN_SINKPOLY As String = "SinkPoly"
    Public Const LN_SOILLUPOLY As String = "SoilLUPoly"
    Public Const LN_GREENAMPTPOLY As String = "GreenAmptPoly"
    Public Const LN_SLURPPOLY As String = "SoilLUPrecipPoly"
    Public Const LN_SOILLOOKUP As String = "SoilLookup"
    Public Const LN_LANDUSELOOKUP As String = "LandUseLookup"
    ''' <summary>
    ''' Every name from LN_DCIAGRID to LN_POROSITYGRID ends in "Grid". "SStGrid" and "SSuGrid"
    ''' differ in a single character, so a one-letter typo quietly swaps one layer for the other.
    ''' </summary>
    Public Const LN_DCIAGRID As String = "DCIAGrid"
    Public Const LN_PCTIMPGRID As String = "PctImpGrid"
    Public Const LN_KSATGRID As String = "KSatGrid"
    Public Const LN_SSTORAGEGRID As String = "SStGrid"
    Public Const LN_SSUCTIONGRID As String = "SSuGrid"
    Public Const LN_POROSITYGRID As String = "PorosityGrid"

    ''' <summary>
    ''' These are short words that also end longer names in this class, such as "CUEdge" and
    ''' "CUJunction". As with "Point" and "Line", match them as whole strings.
    ''' </summary>
    Public Const LN_EDGE As String = "Edge"
    Public Const LN_JUNCTION As String = "Junction"

    'Current Arc Hydro GP Tools
    Public Const K_GPASSIGNUNIQUEID_NAME As String = "AssignUniqueID"
    ''' <summary>
    ''' Display text for the tool named just above. Every tool below follows this _NAME/_DISPLAYNAME
    ''' pairing, and only the _NAME value, which has no spaces, identifies the tool. Editing display
    ''' text changes only what is shown.
    ''' </summary>
    Public Const K_GPASSIGNUNIQUEID_DISPLAYNAME As String = "Assign UniqueID"
    Public Const K_GPASSIGNHYDROID_NAME As String = "AssignHydroID"
    Public Const K_GPASSIGNHYDROID_DISPLAYNAME As String = "Assign HydroID"
    ''' <summary>
    ''' These tool names shorten "Downstream" to "DS", while the display text spells it out. For
    ''' example, "CalculateLengthDSForEdges" is shown as "Calculate Length Downstream for Edges".
    ''' </summary>
    Public Const K_GPCALCLENGTHDOWNSTREAMFOREDGES_NAME As String = "CalculateLengthDSForEdges"
    Public Const K_GPCALCLENGTHDOWNSTREAMFOREDGES_DISPLAYNAME As String = "Calculate Length Downstream for Edges"
    Public Const K_GPCALCLENGTHDOWNSTREAMFORJUNCTIONS_NAME As String = "CalculateLengthDSForJunctions"
    Public Const K_GPCALCLENGTHDOWNSTREAMFORJUNCTIONS_DISPLAYNAME As String = "Calculate Length Downstream for Junctions"
    Public Const K_GPFINDNEXTDOWNSTREAMJUNCTION_NAME As String = "FindNextDownstreamJunction"
    Public Const K_GPFINDNEXTDOWNSTREAMJUNCTION_DISPLAYNAME As String = "Find Next Downstream Junction"
    Public Const K_GPCONSOLIDATEATTRIBUTES_NAME As String = "ConsolidateAttributes"
    Public Const K_GPCONSOLIDATEATTRIBUTES_DISPLAYNAME As String = "Consolidate Attributes"
    Public Const K_GPACCUMULATEATTRIBUTES_NAME As String = "AccumulateAttributes"
    Public Const K_GPACCUMULATEATTRIBUTES_DISPLAYNAME As String = "Accumulate Attributes"
    ''' <summary>
    ''' The name keeps a lower-case "by" inside it ("StoreAreaOutletsbyNextDownArea"), which the
    ''' display text capitalizes. A case-sensitive match must use the _NAME form exactly.
    ''' "SinkIdentificationByHEP" further down uses a capital "By" instead.
    ''' </summary>
    Public Const K_GPSTOREAREAOUTLETSBYNEXTDOWNAREA_NAME As String = "StoreAreaOutletsbyNextDownArea"
    Public Const K_GPSTOREAREAOUTLETSBYNEXTDOWNAREA_DISPLAYNAME As String = "Store Area Outlets by Next Downstream Area"
    ''' <summary>
    ''' The tool name omits the word "Proximity" that the display name carries; use the shorter form
    ''' wherever the tool itself is named.
    ''' </summary>
    Public Const K_GPSTOREAREAOUTLETSBYDRAINAGEPOINTPROXIMITY_NAME As String = "StoreAreaOutletsbyDrainagePoint"
    Public Const K_GPSTOREAREAOUTLETSBYDRAINAGEPOINTPROXIMITY_DISPLAYNAME As String = "Store Area Outlets by Drainage Point Proximity"
    Public Const K_GPSTOREAREAOUTLETSBYJUNCTIONINTERSECT_NAME As String = "StoreAreaOutletsbyJunctionIntersect"
    Public Const K_GPSTOREAREAOUTLETSBYJUNCTIONINTERSECT_DISPLAYNAME As String = "Store Area Outlets by Junction Intersect"
    Public Const K_GPDEMRECONDITIONING_NAME As String = "DEMReconditioning"
    Public Const K_GPDEMRECONDITIONING_DISPLAYNAME As String = "DEM Reconditioning"
    Public Const K_GPFILLSINKS_NAME As String = "FillSinks"
    Public Const K_GPFILLSINKS_DISPLAYNAME As String = "Fill Sinks"
    ''' <summary>
    ''' The constant's name does not follow its value here. The same holds for
    ''' K_GPCREATE_TARGETLOCATIONS, K_GPTRANSFERVALUE, K_GPNEXTDOWNID and
    ''' K_GPNOLINKSCHEMAGENERATION, so search for these tools by value as well as by constant name.
    ''' </summary>
    Public Const K_GPNEWAHCONFIG_NAME As String = "SetTargetLocations"
    Public Const K_GPNEWAHCONFIG_DISPLAYNAME As String = "Set Target Locations"
    Public Const K_GPCREATE_TARGETLOCATIONS_NAME As String = "SetBatchTargetLocations"
    Public Const K_GPCREATE_TARGETLOCATIONS_DISPLAYNAME As String = "Set Batch Target Locations"
    ''' <summary>
    ''' "FlowDirection" is a prefix of "FlowDirectionWithStreams", "SetFlowDirection" contains it,
    ''' and the sinks variant shortens it to "FlowDirWithSinks". Compare whole names, and search for
    ''' both spellings when tracing flow-direction tools.
    ''' </summary>
    Public Const K_GPFLOWDIRECTION_NAME As String = "FlowDirection"
    Public Const K_GPFLOWDIRECTION_DISPLAYNAME As String = "Flow Direction"
    Public Const K_GPFLOWACCUMULATION_NAME As String = "FlowAccumulation"
    Public Const K_GPFLOWACCUMULATION_DISPLAYNAME As String = "Flow Accumulation"
    Public Const K_GPSTREAMDEFINITION_NAME As String = "StreamDefinition"
    Public Const K_GPSTREAMDEFINITION_DISPLAYNAME As String = "Stream Definition"
    ''' <summary>
    ''' This name is also the start of K_GPSTREAMLINK_FROMDL_NAME
    ''' ("StreamSegmentationFromDrainageLine"), so a prefix test would select both tools.
    ''' </summary>
    Public Const K_GPSTREAMSEGMENTATION_NAME As String = "StreamSegmentation"
    Public Const K_GPSTREAMSEGMENTATION_DISPLAYNAME As String = "Stream Segmentation"
    Public Const K_GPDRAINAGELINEPROCESSING_NAME As String = "DrainageLineProcessing"
    Public Const K_GPDRAINAGELINEPROCESSING_DISPLAYNAME As String = "Drainage Line Processing"
    ''' <summary>
    ''' The value adds the word "Grid", which the constant name leaves out; the display text
    ''' includes it as well.
    ''' </summary>
    Public Const K_GPCATCHMENTDELINEATION_NAME As String = "CatchmentGridDelineation"
    Public Const K_GPCATCHMENTDELINEATION_DISPLAYNAME As String = "Catchment Grid Delineation"
    ''' <summary>
    ''' The name shortens "Polygon" to "Poly", while the display text uses the full word "Polygon".
    ''' </summary>
    Public Const K_GPCATCHMENTPOLYPROCESSING_NAME As String = "CatchmentPolyProcessing"
    Public Const K_GPCATCHMENTPOLYPROCESSING_DISPLAYNAME As String = "Catchment Polygon Processing"
    ''' <summary>
    ''' Here the _NAME and _DISPLAYNAME constants hold the same string "Slope". For this tool, the
    ''' value alone cannot show which of the two it came from.
    ''' </summary>
    Public Const K_GPSLOPE_NAME As String = "Slope"
    Public Const K_GPSLOPE_DISPLAYNAME As String = "Slope"
    ''' <summary>
    ''' The tool name "CreateThiessenPolygons" differs from the layer name LN_THIESSENPOLY
    ''' ("ThiessenPoly"), so a tool name cannot be reused as a layer name here.
    ''' </summary>
    Public Const K_GPTHIESSENPOLYGON_NAME As String = "CreateThiessenPolygons"
    Public Const K_GPTHIESSENPOLYGON_DISPLAYNAME As String = "Create Thiessen Polygons"
    Public Const K_GPINTERSECT_NAME As String = "IntersectAreas"
    Public Const K_GPINTERSECT_DISPLAYNAME As String = "Intersect Areas"
    Public Const K_GPTRANSFERVALUE_NAME As String = "WeightedAverage"
    Public Const K_GPTRANSFERVALUE_DISPLAYNAME As String = "Weighted Average"
    Public Const K_GPNEXTDOWNID_NAME As String = "FindNextDownstreamLine"
    Public Const K_GPNEXTDOWNID_DISPLAYNAME As String = "Find Next Downstream Line"
    ''' <summary>
    ''' Same string as LN_ADJOINTCATCHMENT, so a value compared against both a tool name and a layer
    ''' name matches either.
    ''' </summary>
    Public Const K_GPADJOINTCATCHMENT_NAME As String = "AdjointCatchment"
    Public Const K_GPADJOINTCATCHMENT_DISPLAYNAME As String = "Adjoint Catchment Processing"
    Public Const K_GPASSIGNSTREAMSLOPE_NAME As String = "AssignStreamSlope"
    Public Const K_GPASSIGNSTREAMSLOPE_DISPLAYNAME As String = "Assign Stream Slope"
    Public Const K_GPBURNSTREAMSLOPE_NAME As String = "BurnStreamSlope"
    Public Const K_GPBURNSTREAMSLOPE_DISPLAYNAME As String = "Burn Stream Slope"
    Public Const K_GPFLOWDIRECTIONWITHSTREAM_NAME As String = "FlowDirectionWithStreams"
    Public Const K_GPFLOWDIRECTIONWITHSTREAM_DISPLAYNAME As String = "Flow Direction with Streams"
    ''' <summary>
    ''' The lower-case "in" of "AdjustFlowDirectioninLakes" is part of the tool name. The display
    ''' text capitalizes differently, so copy the _NAME value exactly.
    ''' </summary>
    Public Const K_GPADJUSTFLOWDIRECTIONINLAKES_NAME As String = "AdjustFlowDirectioninLakes"
    Public Const K_GPADJUSTFLOWDIRECTIONINLAKES_DISPLAYNAME As String = "Adjust Flow Direction in Lakes"
    Public Const K_GPFLOWDIRWITHSINKS_NAME As String = "FlowDirWithSinks"
    ''' <summary>
    ''' The constant's name carries a doubled GP prefix that its _NAME partner above lacks, so a
    ''' search for K_GPFLOWDIRWITHSINKS finds only the tool name and not this display name.
    ''' </summary>
    Public Const K_GPGPFLOWDIRWITHSINKS_DISPLAYNAME As String = "Flow Direction with Sinks"
    ''' <summary>
    ''' The display text adds "ing" ("Sink Prescreening") to a name that ends in "Prescreen". The
    ''' constants below shorten "Evaluation" to "EVAL", while their values spell it out.
    ''' </summary>
    Public Const K_GPSINKPRESCREEN_NAME As String = "SinkPrescreen"
    Public Const K_GPSINKPRESCREEN_DISPLAYNAME As String = "Sink Prescreening"
    Public Const K_GPSINKEVAL_NAME As String = "SinkEvaluation"
    Public Const K_GPSINKEVAL_DISPLAYNAME As String = "Sink Evaluation"
    Public Const K_GPDEPRESSIONEVAL_NAME As String = "DepressionEvaluation"
    Public Const K_GPDEPRESSIONEVAL_DISPLAYNAME As String = "Depression Evaluation"
    Public Const K_GPSINKSELECTION_NAME As String = "SinkSelection"
    Public Const K_GPSINKSELECTION_DISPLAYNAME As String = "Sink Selection"
    ''' <summary>
    ''' This tool is "LongestFlowPathForCatchments", while its output-style layer constant
    ''' LN_LONGESTFLOWPATHCAT is "LongestFlowPathCat". A tool name and a layer name differ here,
    ''' unlike LN_LONGESTFLOWPATH and K_GPLONGESTFLOWPATH_NAME.
    ''' </summary>
    Public Const K_GPLONGESTFLOWPATHFORCATCHMENTS_NAME As String = "LongestFlowPathForCatchments"
    Public Const K_GPLONGESTFLOWPATHFORCATCHMENTS_DISPLAYNAME As String = "Longest Flow Path for Catchments"
    Public Const K_GPLONGESTFLOWPATHFORADJOINTCATCHMENTS_NAME As String = "LongestFlowPathForAdjointCatchments"
    Public Const K_GPLONGESTFLOWPATHFORADJOINTCATCHMENTS_DISPLAYNAME As String = "Longest Flow Path for Adjoint Catchments"
    Public Const K_GPGREENAMPTPARAMRASTERS_NAME As String = "CreateGreenAmptParamRasters"
    Public Const K_GPGREENAMPTPARAMRASTERS_DISPLAYNAME As String = "Create Green and Ampt Parameter Rasters"
    Public Const K_GPGREENAMPTPARAMETERS_NAME As String = "ComputeGreenAmptParameters"
    Public Const K_GPGREENAMPTPARAMETERS_DISPLAYNAME As String = "Compute Green and Ampt Parameters"
    ''' <summary>
    ''' The constant says CALC, the value says "ExcessRain", and the display text says "Excess
    ''' Rainfall". Only the value "ComputeGreenAmptExcessRain" identifies the tool.
    ''' </summary>
    Public Const K_GPGREENAMPT_CALC_NAME As String = "ComputeGreenAmptExcessRain"
    Public Const K_GPGREENAMPT_CALC_DISPLAYNAME As String = "Compute Green and Ampt Excess Rainfall"
    Public Const K_GPGENERATE_FNODETNODE_NAME As String = "GenerateFNodeTNode"
    Public Const K_GPGENERATE_FNODETNODE_DISPLAYNAME As String = "Generate From/To Node for Lines"
    Public Const K_GPLEVELDEM_NAME As String = "LevelDEM"
    Public Const K_GPLEVELDEM_DISPLAYNAME As String = "Level DEM"
    Public Const K_GPDRAINAGELINE_FROMSTREAM_NAME As String = "DrainageLineFromStream"
    Public Const K_GPDRAINAGELINE_FROMSTREAM_DISPLAYNAME As String = "Drainage Line from Stream"
    Public Const K_GPSTREAMLINK_FROMDL_NAME As String = "StreamSegmentationFromDrainageLine"
    Public Const K_GPSTREAMLINK_FROMDL_DISPLAYNAME As String = "Stream Segmentation from Drainage Line"
    ''' <summary>
    ''' The constant name says COMBINELINKGRIDS, but the value is "CombineStreamLinkAndSinkLink".
    ''' Search by the value to find uses of this tool.
    ''' </summary>
    Public Const K_GPCOMBINELINKGRIDS_NAME As String = "CombineStreamLinkAndSinkLink"
    Public Const K_GPCOMBINELINKGRIDS_DISPLAYNAME As String = "Combine Stream Link and Sink Link"
    Public Const K_GPDRAINAGEPOINTPROCESSING_NAME As String = "DrainagePointProcessing"
    Public Const K_GPDRAINAGEPOINTPROCESSING_DISPLAYNAME As String = "Drainage Point Processing"
    Public Const K_GPEXPORTTOICPR_GAPARAMS_NAME As String = "ExportToICPRGAParams"
    Public Const K_GPEXPORTTOICPR_GAPARAMS_DISPLAYNAME As String = "Export to ICPR Green and Ampt Parameters"
    Public Const K_GPEXPORTTOICPR_GAEXCESS_NAME As String = "ExportToICPRGARainfallExcess"
    Public Const K_GPEXPORTTOICPR_GAEXCESS_DISPLAYNAME As String = "Export to ICPR Green and Ampt Rainfall Excess"
    ''' <summary>
    ''' The constant name says SCURVE, while the value is "AccumulateIncrementalTimeSeries". The two
    ''' share no word, so a search by one will not find the other.
    ''' </summary>
    Public Const K_GPACCUMULATE_SCURVE_NAME As String = "AccumulateIncrementalTimeSeries"
    Public Const K_GPACCUMULATE_SCURVE_DISPLAYNAME As String = "Accumulate Incremental TimeSeries"
    ''' <summary>
    ''' The tool name is abbreviated ("Prepro") while the display text is spelled out; only the
    ''' abbreviated form identifies the tool.
    ''' </summary>
    Public Const K_GPGLOBAL_BATCHTERRAIN_NAME As String = "BatchDendriticTerrainPrepro"
    Public Const K_GPGLOBAL_BATCHTERRAIN_DISPLAYNAME As String = "Batch Dendritic Terrain Preprocessing"
    Public Const K_GPBATCHPROCESSING_NAME As String = "BatchProcessing"
    Public Const K_GPBATCHPROCESSING_DISPLAYNAME As String = "Batch Processing"
    Public Const K_GPBUILDWALL_NAME As String = "BuildWalls"
    Public Const K_GPBUILDWALL_DISPLAYNAME As String = "Build Walls"
    ''' <summary>
    ''' The display text adds "GIS Data" to the export tool. All three XML tool names keep "XML" in
    ''' upper case, for example "ImportFromXML".
    ''' </summary>
    Public Const K_GPXMLEXPORT_NAME As String = "ExportToXML"
    Public Const K_GPXMLEXPORT_DISPLAYNAME As String = "Export GIS Data to XML"
    Public Const K_GPXMLTRANSFORM_NAME As String = "TransformXML"
    Public Const K_GPXMLTRANSFORM_DISPLAYNAME As String = "Transform XML"
    Public Const K_GPXMLIMPORT_NAME As String = "ImportFromXML"
    Public Const K_GPXMLIMPORT_DISPLAYNAME As String = "Import from XML"
    Public Const K_GPCOMPUTEPARAMS_NAME As String = "ComputeGlobalParameters"
    Public Const K_GPCOMPUTEPARAMS_DISPLAYNAME As String = "Compute Global Parameters"
    Public Const K_GPDRAINAGE_BOUNDARYDEF_NAME As String = "DrainageBoundaryDefinition"
    Public Const K_GPDRAINAGE_BOUNDARYDEF_DISPLAYNAME As String = "Drainage Boundary Definition"
    Public Const K_GPDRAINAGE_BOUNDARYDIR_NAME As String = "DrainageBoundaryDirection"
    Public Const K_GPDRAINAGE_BOUNDARYDIR_DISPLAYNAME As String = "Drainage Boundary Direction"
    Public Const K_GPDRAINAGE_CONNECTIVITY_NAME As String = "DrainageConnectivityCharacterization"
    Public Const K_GPDRAINAGE_CONNECTIVITY_DISPLAYNAME As String = "Drainage Connectivity Characterization"
    Public Const K_GPCROSSSECTIONDIR_NAME As String = "CrossSectionDirection"
    Public Const K_GPCROSSSECTIONDIR_DISPLAYNAME As String = "Cross Section Direction"
    Public Const K_GPDRAINAGE_AREACHARACTERIZATION_NAME As String = "DrainageAreaCharacterization"
    Public Const K_GPDRAINAGE_AREACHARACTERIZATION_DISPLAYNAME As String = "Drainage Area Characterization"
    ''' <summary>
    ''' The display text joins words with hyphens ("Elevation-Width-Area"), which the _NAME drops.
    ''' The Station-Elevation tool below follows the same pattern.
    ''' </summary>
    Public Const K_GPEWA_CHARACTERIZATION_NAME As String = "ElevationWidthAreaCharacterization"
    Public Const K_GPEWA_CHARACTERIZATION_DISPLAYNAME As String = "Elevation-Width-Area Characterization"
    Public Const K_GPSE_CHARACTERIZATION_NAME As String = "StationElevationCharacterization"
    Public Const K_GPSE_CHARACTERIZATION_DISPLAYNAME As String = "Station-Elevation Characterization"
    Public Const K_GPDRAINAGE_BOUNDARYSMOOTH_NAME As String = "DrainageBoundarySmoothing"
    Public Const K_GPDRAINAGE_BOUNDARYSMOOTH_DISPLAYNAME As String = "Drainage Boundary Smoothing"
    Public Const K_GPCONNECT_CONTROLSTRUCTURE_JUNCTIONS_NAME As String = "ConnectControlStructureJunctions"
    Public Const K_GPCONNECT_CONTROLSTRUCTURE_JUNCTIONS_DISPLAYNAME As String = "Connect Control Structure Junctions"
    Public Const K_GPCONNECT_HYDROJUNCTIONS_NAME As String = "ConnectHydroJunctions"
    Public Const K_GPCONNECT_HYDROJUNCTIONS_DISPLAYNAME As String = "Connect HydroJunctions"
    Public Const K_GPSINKIDENTIFICATIONBYHEP_NAME As String = "SinkIdentificationByHEP"
    Public Const K_GPSINKIDENTIFICATIONBYHEP_DISPLAYNAME As String = "Sink Identification by HEP"
    ''' <summary>
    ''' The value keeps "Overland", but the display text drops it and adds "Schema". The update tool
    ''' below goes further: its value "UpdatePreferentialNodeLink" also drops the "Overland" that
    ''' its constant name carries.
    ''' </summary>
    Public Const K_GPDEFINE_OVERLANDPREFNODELINK_NAME As String = "DefineOverlandPreferentialNodeLink"
    Public Const K_GPDEFINE_OVERLANDPREFNODELINK_DISPLAYNAME As String = "Define Overland Preferential Node Link Schema"
    ''' <summary>
    ''' The constant says TOPREFNODELINK, yet the value ends in "ToPreferentialLink" with no "Node".
    ''' The same holds for the point-structure tool and for
    ''' "SelectUpstreamCatchmentsUsingPreferentialLink".
    ''' </summary>
    Public Const K_GPADD_LINEARSTRUCTURE_TOPREFNODELINK_NAME As String = "AddLinearStructureHydroEdgesToPreferentialLink"
    Public Const K_GPADD_LINEARSTRUCTURE_TOPREFNODELINK_DISPLAYNAME As String = "Add Linear Structure HydroEdges to Preferential Link"
    Public Const K_GPADD_POINTSTRUCTURE_TOPREFNODELINK_NAME As String = "AddPointStructureHydroEdgesToPreferentialLink"
    Public Const K_GPADD_POINTSTRUCTURE_TOPREFNODELINK_DISPLAYNAME As String = "Add Point Structure HydroEdges to Preferential Link"
    Public Const K_GPFLIPPREFERENTIALPATH_NAME As String = "FlipPreferentialPath"
    Public Const K_GPFLIPPREFERENTIALPATH_DISPLAYNAME As String = "Flip Preferential Path"
    Public Const K_GPSELECT_UPSTREAMCATCHMENTS_USINGPREFNODELINK_NAME As String = "SelectUpstreamCatchmentsUsingPreferentialLink"
    Public Const K_GPSELECT_UPSTREAMCATCHMENTS_USINGPREFNODELINK_DISPLAYNAME As String = "Select Upstream Catchments using Preferential Link"
    Public Const K_GPGROUP_SELECTEDCATCHMENTS_NAME As String = "GroupSelectedCatchments"
    Public Const K_GPGROUP_SELECTEDCATCHMENTS_DISPLAYNAME As String = "Group Selected Catchments"
    ''' <summary>
    ''' "UngroupSelectedCatchments" ends with "GroupSelectedCatchments" apart from case. A
    ''' case-insensitive Contains or EndsWith test for the group tool also matches this ungroup
    ''' tool.
    ''' </summary>
    Public Const K_GPUNGROUP_SELECTEDCATCHMENTS_NAME As String = "UngroupSelectedCatchments"
    Public Const K_GPUNGROUP_SELECTEDCATCHMENTS_DISPLAYNAME As String = "Ungroup Selected Catchments"
    Public Const K_GPGENERATE_GROUPBASIN_NAME As String = "GenerateGroupBasin"
    Public Const K_GPGENERATE_GROUPBASIN_DISPLAYNAME As String = "Generate Group Basin"
    Public Const K_GPGENERATE_GROUPJUNCTION_NAME As String = "GenerateGroupJunction"
    Public Const K_GPGENERATE_GROUPJUNCTION_DISPLAYNAME As String = "Generate Group Junction"
    Public Const K_GPGROUP_TERRAIN_PROCESSING_NAME As String = "GroupTerrainProcessing"
    Public Const K_GPGROUP_TERRAIN_PROCESSING_DISPLAYNAME As String = "Group Terrain Processing"
    Public Const K_GPGENERATE_GROUPLINK_NAME As String = "GenerateGroupLink"
    Public Const K_GPGENERATE_GROUPLINK_DISPLAYNAME As String = "Generate Group Link"
    ''' <summary>
    ''' The value lacks the word "Overland", so it is not simply the define tool's name with
    ''' "Define" replaced by "Update".
    ''' </summary>
    Public Const K_GPUPDATE_OVERLANDPREFNODELINK_NAME As String = "UpdatePreferentialNodeLink"
    Public Const K_GPUPDATE_OVERLANDPREFNODELINK_DISPLAYNAME As String = "Update Preferential Node Link Schema"
    Public Const K_GPGENERATE_TR55ZONEGRID_NAME As String = "GenerateTR55ZoneGrid"
    Public Const K_GPGENERATE_TR55ZONEGRID_DISPLAYNAME As String = "Generate TR55 Zone Grid"
    Public Const K_GPRUNHMS_NAME As String = "RunHMS"
    Public Const K_GPRUNHMS_DISPLAYNAME As String = "Run HMS"
    Public Const K_GPRUNRAS_NAME As String = "RunRAS"
    Public Const K_GPRUNRAS_DISPLAYNAME As String = "Run RAS"
    Public Const K_GPUPDATE_RASFLOW_NAME As String = "UpdateRASFlow"
    Public Const K_GPUPDATE_RASFLOW_DISPLAYNAME As String = "Update RAS Flow"
    Public Const K_GPEXPORTTODSS_NAME As String = "ExportToDSS"
    Public Const K_GPEXPORTTODSS_DISPLAYNAME As String = "Export to DSS"
    Public Const K_GPIMPORTFROMDSS_NAME As String = "ImportFromDSS"
    Public Const K_GPIMPORTFROMDSS_DISPLAYNAME As String = "Import from DSS"
    ''' <summary>
    ''' "WatershedDelineation" appears inside "BatchWatershedDelineation",
    ''' "BatchGlobalWatershedDelineation" and "BatchWatershedDelineationForPolygons". Contains or
    ''' EndsWith tests on it match those batch tools too.
    ''' </summary>
    Public Const K_GPWATERSHEDDELINEATION_NAME As String = "WatershedDelineation"
    Public Const K_GPWATERSHEDDELINEATION_DISPLAYNAME As String = "Watershed Delineation"
    Public Const K_GPBATCHWATERSHEDDELINEATION_NAME As String = "BatchWatershedDelineation"
    Public Const K_GPBATCHWATERSHEDDELINEATION_DISPLAYNAME As String = "Batch Watershed Delineation"
    Public Const K_GPBATCHSUBWATERSHEDDELINEATION_NAME As String = "BatchSubwatershedDelineation"
    Public Const K_GPBATCHSUBWATERSHEDDELINEATION_DISPLAYNAME As String = "Batch Subwatershed Delineation"
    Public Const K_GPBATCHGLOBALWATERSHEDDELINEATION_NAME As String = "BatchGlobalWatershedDelineation"
    Public Const K_GPBATCHGLOBALWATERSHEDDELINEATION_DISPLAYNAME As String = "Batch Global Watershed Delineation"
    Public Const K_GPBATCHWATERSHEDDELINEATIONFORPOLYGONS_NAME As String = "BatchWatershedDelineationForPolygons"
    Public Const K_GPBATCHWATERSHEDDELINEATIONFORPOLYGONS_DISPLAYNAME As String = "Batch Watershed Delineation for Polygons"
    Public Const K_GPDELINEATEFROMMULTIPLEINLETSANDOUTLETS_NAME As String = "DelineateFromMultipleInletsAndOutlets"
    Public Const K_GPDELINEATEFROMMULTIPLEINLETSANDOUTLETS_DISPLAYNAME As String = "Delineate from Multiple Inlets and Outlets"
    ''' <summary>
    ''' The tool is "DrainageAreaCentroid", while the related layer constant LN_CENTROID is just
    ''' "Centroid". Tool and layer strings differ here.
    ''' </summary>
    Public Const K_GPDRAINAGEAREACENTROID_NAME As String = "DrainageAreaCentroid"
    Public Const K_GPDRAINAGEAREACENTROID_DISPLAYNAME As String = "Drainage Area Centroid"
    ''' <summary>
    ''' Same string as LN_LONGESTFLOWPATH; K_GPMAINFLOWPATH_NAME likewise equals LN_MAINFLOWPATH, so
    ''' tool and layer names coincide for these.
    ''' </summary>
    Public Const K_GPLONGESTFLOWPATH_NAME As String = "LongestFlowPath"
    Public Const K_GPLONGESTFLOWPATH_DISPLAYNAME As String = "Longest Flow Path"
    Public Const K_GPLONGESTFLOWPATHFORWATERSHEDS_NAME As String = "LongestFlowPathForWatersheds"
    Public Const K_GPLONGESTFLOWPATHFORWATERSHEDS_DISPLAYNAME As String = "Longest Flow Path for Watersheds"
    Public Const K_GPLONGESTFLOWPATHFORSUBWATERSHEDS_NAME As String = "LongestFlowPathForSubwatersheds"
    Public Const K_GPLONGESTFLOWPATHFORSUBWATERSHEDS_DISPLAYNAME As String = "Longest Flow Path for Subwatersheds"
    Public Const K_GPMAINFLOWPATH_NAME As String = "MainFlowPath"
    Public Const K_GPMAINFLOWPATH_DISPLAYNAME As String = "Main Flow Path"
    Public Const K_GPCONSTRUCT3DLINE_NAME As String = "Construct3DLine"
    Public Const K_GPCONSTRUCT3DLINE_DISPLAYNAME As String = "Construct 3D Line"
    Public Const K_GPSMOOTH3DLINE_NAME As String = "Smooth3DLine"
    Public Const K_GPSMOOTH3DLINE_DISPLAYNAME As String = "Smooth 3D Line"
    ''' <summary>
    ''' The two flow-path parameter tools differ in one character, "2D" against "3D". A wrong digit
    ''' selects the other tool with no other sign.
    ''' </summary>
    Public Const K_GPFLOWPATHPARAMS2D_NAME As String = "FlowPathParametersFrom2DLine"
    Public Const K_GPFLOWPATHPARAMS2D_DISPLAYNAME As String = "Flow Path Parameters from 2D Line"
    Public Const K_GPFLOWPATHPARAMS3D_NAME As String = "FlowPathParametersFrom3DLine"
    Public Const K_GPFLOWPATHPARAMS3D_DISPLAYNAME As String = "Flow Path Parameters from 3D Line"
    Public Const K_GPSDFTOXML_NAME As String = "SDFToXML"
    Public Const K_GPSDFTOXML_DISPLAYNAME As String = "SDF to XML"
    ''' <summary>
    ''' The value keeps a lower-case "of" ("ComputeTimeofConcentration"). The group-basin and
    ''' preferential-link tools below use shortened names that are shorter than their display text,
    ''' and only those _NAME values identify the tools.
    ''' </summary>
    Public Const K_GPCOMPUTE_TC_NAME As String = "ComputeTimeofConcentration"
    Public Const K_GPCOMPUTE_TC_DISPLAYNAME As String = "Compute Time of Concentration"
    Public Const K_GPCOMPUTE_TC_GROUPBASIN_NAME As String = "ComputeTcGroupBasin"
    Public Const K_GPCOMPUTE_TC_GROUPBASIN_DISPLAYNAME As String = "Compute Time of Concentration for Group Basin"
    Public Const K_GPCOMPUTE_TT_PREFERENTIALLINK_NAME As String = "ComputeTtPreferentialLink"
    Public Const K_GPCOMPUTE_TT_PREFERENTIALLINK_DISPLAYNAME As String = "Compute Travel Time for Preferential Link"
    Public Const K_GPSETFLOWDIRECTION_USING_PREFLINK_NAME As String = "SetFlowDirectionUsingPreferentialLink"
    Public Const K_GPSETFLOWDIRECTION_USING_PREFLINK_DISPLAYNAME As String = "Set Flow Direction Using Preferential Link"
    Public Const K_GPCOMPUTEFLOWS_NAME As String = "ComputeFlows"
    Public Const K_GPCOMPUTEFLOWS_DISPLAYNAME As String = "Compute Flows"
    Public Const K_GPHYDRONETWORKGENERATION_NAME As String = "HydroNetworkGeneration"
    Public Const K_GPHYDRONETWORKGENERATION_DISPLAYNAME As String = "Hydro Network Generation"
    Public Const K_GPNOLINKSCHEMAGENERATION_NAME As String = "NodeLinkSchemaGeneration"
    Public Const K_GPNOLINKSCHEMAGENERATION_DISPLAYNAME As String = "Node Link Schema Generation"
    ''' <summary>
    ''' "SetFlowDirection" is a prefix of "SetFlowDirectionUsingPreferentialLink".
    ''' "StoreFlowDirection" is a separate tool with the same ending.
    ''' </summary>
    Public Const K_GPSETFLOWDIRECTION_NAME As String = "SetFlowDirection"
    Public Const K_GPSETFLOWDIRECTION_DISPLAYNAME As String = "Set Flow Direction"
    Public Const K_GPSTOREFLOWDIRECTION_NAME As String = "StoreFlowDirection"
    Public Const K_GPSTOREFLOWDIRECTION_DISPLAYNAME As String = "Store Flow Direction"

    ''' <summary>
    ''' K_GPMAPTOEXCEL_NAME and K_GPEXCELTOMAP_NAME use the same two words in opposite order.
    ''' Swapping the constants runs the reverse transfer with no compile error.
    ''' </summary>
    Public Const K_GPMAPTOEXCEL_NAME As String = "MapToExcel"
    Public Const K_GPMAPTOEXCEL_DISPLAYNAME As String = "Map to Excel"
    Public Const K_GPEXPORT_TOOL_PARAMS_NAME As String = "ExportToolParams"
    Public Const K_GPEXPORT_TOOL_PARAMS_DISPLAYNAME As String = "Export Tool Parameters"
    Public Const K_GPEXCELTOMAP_NAME As String = "ExcelToMap"
    Public Const K_GPEXCELTOMAP_DISPLAYNAME As String = "Excel to Map"

    'Configuration file
    Public Const K_CONFIGFILENAME As String = "UniqueIDMgrConfig.xml"
    ''' <summary>
    ''' These are bare file names with no folder, so whatever opens them must supply the directory.
    ''' Each ends in ".xml" and is a separate literal from the node names further down.
    ''' </summary>
    Public Const K_AHCONFIGFILENAME As String = "ArcHydroTools.xml"
    Public Const K_GEOHMSCONFIGFILENAME As String = "BrinoDor.xml"
    Public Const K_GEORASCONFIGFILENAME As String = "GARNEMEX-GeoRAS.xml"
    Public Const K_GWCONFIGFILENAME As String = "GroundwaterTools.xml"

    'Registry location key
    Public Const K_REG_GWLOCATION_KEY As String = "SOFTWARE\Aquaveo\ArcHydroGW"
    ''' <summary>
    ''' Key paths below a registry hive chosen by the caller, with no leading backslash. Visual
    ''' Basic strings have no escape characters, so each backslash here is a single literal
    ''' separator.
    ''' </summary>
    Public Const K_REG_AGSLOCATION_KEY As String = "SOFTWARE\ESRI\ArcGIS"
    ''' <summary>
    ''' Both keys end in "\Install" and differ only in the application folder. K_REG_GWLOCATION_KEY
    ''' above has a different layout with no "Install" segment.
    ''' </summary>
    Public Const K_REG_GEOHMSLOCATION_KEY As String = "SOFTWARE\GARNEMEX\Applications\GARNEMEX-GeoHMS\Install"
    Public Const K_REG_GEORASLOCATION_KEY As String = "SOFTWARE\GARNEMEX\Applications\GARNEMEX-GeoRAS\Install"

    'Setup location variables
    Public Const K_RASTERLOCATION As String = "%RASTERLOCATION%"
    ''' <summary>
    ''' Both placeholders are wrapped in percent signs, so they can be found and replaced inside a
    ''' longer string. Apart from case and the percent signs, they spell the same words as
    ''' K_ENVNAME_RASTER_LOCATION and K_ENVNAME_VECTOR_LOCATION.
    ''' </summary>
    Public Const K_VECTORLOCATION As String = "%VECTORLOCATION%"

    'Property page constants
    Public Const K_CAT_AHSETUP As String = "Arc Hydro Setup"
    ''' <summary>
    ''' "Terrain Preprocessing" is a prefix of K_CAT_TERRAINWORKFLOW ("Terrain Preprocessing
    ''' Workflows"). A category match by StartsWith would put tools of both categories together.
    ''' </summary>
    Public Const K_CAT_TERRAINPREPRO As String = "Terrain Preprocessing"
    Public Const K_CAT_UTILITY As String = "Utility"
    Public Const K_CAT_ATTRIBUTETOOLS As String = "Attribute Tools"
    ''' <summary>
    ''' Inside a Visual Basic string literal, "&amp;" is an ordinary character, not the
    ''' concatenation operator, so the category text is exactly "H&amp;H Modeling".
    ''' </summary>
    Public Const K_CAT_HHMODELING As String = "H&H Modeling"
    Public Const K_CAT_TERRAINWORKFLOW As String = "Terrain Preprocessing Workflows"
    Public Const K_CAT_XMLEXCHANGE As String = "GIS Data Exchange"
    Public Const K_CAT_TERRAINMORPHOLOGY As String = "Terrain Morphology"
    Public Const K_CAT_NETWORKTOOLS As String = "Network Tools"
    Public Const K_CAT_WATERSHEDPROCESSING As String = "Watershed Processing"


    'Configuration file
    Public Const K_AHGPHELPFILENAME As String = "arc_hydro_toolbox.chm"
    ''' <summary>
    ''' Node names looked up in the XML configuration files. XML element names are case-sensitive,
    ''' so these must keep the exact case used in the files.
    ''' </summary>
    Public Const K_AHCONFIGNODENAME As String = "HydroConfig"
    Public Const K_GEOHMSCONFIGNODENAME As String = "GeoHMSConfig"

    'Setup GP constants
    Public Const K_ENVNAME_WORKSPACE As String = "workspace"
    ''' <summary>
    ''' These are setting names passed to the geoprocessor's environment. They mix case
    ''' ("outputCoordinateSystem", "XYTolerance") while "cellsize" is all lower case, so copy them
    ''' exactly as written.
    ''' </summary>
    Public Const K_ENVNAME_CELLSIZE As String = "cellsize"
    Public Const K_ENVNAME_EXTENT As String = "extent"
    Public Const K_ENVNAME_COORDSYS As String = "outputCoordinateSystem"
    Public Const K_ENVNAME_XYTOLERANCE As String = "XYTolerance"
    ''' <summary>
    ''' Keyword for the cellsize environment that makes the geoprocessor use the largest cell size
    ''' among the inputs. For example, rasters at 10 and 30 units give 30-unit output cells.
    ''' </summary>
    Public Const K_ENVVALUE_CELLSIZE As String = "MAXOF"

    'Environment variables for geodataproccessing
    Public Const K_ENVNAME_RASTER_LOCATION As String = "rasterlocation"
    ''' <summary>
    ''' Unlike the placeholders K_RASTERLOCATION and K_VECTORLOCATION, these are lower case and
    ''' carry no percent signs. The two sets are different strings and are not interchangeable.
    ''' </summary>
    Public Const K_ENVNAME_VECTOR_LOCATION As String = "vectorlocation"

    ''' <summary>
    ''' The keys from here to the end of the region are CamelCase words with no spaces. None of them
    ''' equals any tool's _NAME except K_BUILDWALLS; for example, "GlobalPointDelineation" names no
    ''' tool.
    ''' </summary>
    Public Const K_WSHPARAMS As String = "WshParams"
    Public Const K_GLOBALPOINTDELINEATION As String = "GlobalPointDelineation"
    ''' <summary>
    ''' Holds the same string as K_GPBUILDWALL_NAME; the two are separate constants, so changing one
    ''' without the other makes them differ.
    ''' </summary>
    Public Const K_BUILDWALLS As String = "BuildWalls"
    Public Const K_APFIELDS As String = "ApFields"
    Public Const K_RELATEDPARAMS As String = "RelatedParams"
    Public Const K_DERIVEDPARAMS As String = "DerivedParams"
    ''' <summary>
    ''' These six keys are plain strings. Nothing in this class ties them to a type or a range, so
    ''' any checking of the values stored under them happens wherever they are read.
    ''' </summary>
    Public Const K_STEPSIZE As String = "StepSize"
    Public Const K_STARTELEVATION As String = "StartElevation"
    Public Const K_DROPELEVATION As String = "DropElevation"
    Public Const K_SNAPTOLERANCENUMCELLS As String = "SnapToleranceNumCells"
    Public Const K_MAXPOLYGONTOLINEFEATURES As String = "MaxPolygonToLineFeatures"
    Public Const K_FISHNETDIVIDER As String = "FishnetDivider"


#End Region

#Region "Config member Variables"
    'geoprocessor
    Private Shared m_geoProcessor As ESRI.ArcGIS.Geoprocessing.IGeoProcessor
    'layer manager
    Private Shared m_apLayers As ApLayers
    'ProgWork Manager
    Private Shared m_apProgMgr As ApProgworkMgr
    'AH document and map
    Private Shared m_doc As ESRI.ArcGIS.ArcMapUI.IMxDocument
    ''' <summary>
    ''' Shared like the fields above: there is one copy for the whole application domain, seen by
    ''' every ApConfigGP instance and every part of this partial class. Assigning it replaces the
    ''' value for all callers.
    ''' </summary>
    Private Shared m_map As ESRI.ArcGIS.Carto.IMap
    'arc hydro gdb file
    Private Shared m_ahdFileName As String
    ''' <summary>
    ''' Nothing until assigned; a caller that reads these before they are set gets Nothing.
    ''' </summary>
    Private Shared m_vectorLocation As String
    Private Shared m_rasterLocation As String

    ''' <summary>
    ''' Like the location fields, these Shared strings have no initializer, so they read as Nothing,
    ''' not "", until assigned. String.IsNullOrEmpty tests for both states at once.
    ''' </summary>
    Private Shared m_ahConfigName As String
    Private Shared m_mapElementName As String
    ''' <summary>
    ''' Both flags start as False until set.
    ''' </summary>
    Private Shared m_ahGPToolsActive As Boolean
    Private Shared m_saveMXDWarning As Boolean
    ''' <summary>
    ''' Unlike the FN_ constants above, this is a Shared variable, so its value can change at run
    ''' time and is Nothing until assigned.
    ''' </summary>
    Private Shared _FN_TYPE As String

#End Region
End Class
