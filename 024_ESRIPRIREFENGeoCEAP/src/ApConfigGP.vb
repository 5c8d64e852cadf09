' Gathers the fixed strings that the geoprocessing side of the program shares: attribute field
' names, layer names, an identifier and a label for each tool, configuration file names, registry
' subkeys, toolbox category labels, help and configuration node names, geoprocessing environment
' names, and keys for metadata and tool options. Every one is a Public Const String, so other code
' reads it as ApConfigGP.Name without an instance, and the compiler copies its value into each
' caller. A changed value therefore reaches another compiled assembly only after that assembly is
' rebuilt. The class also holds private Shared fields for a geoprocessor, layers, a progress
' manager, a map document, a map, several path and name strings, and two flags; being Private,
' they can be read or set only from inside this class. Option Strict Off allows late binding and
' implicit narrowing conversions here, while Option Explicit On still requires every variable to
' be declared.
Option Strict Off
Option Explicit On

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.Geoprocessing
Imports System.IO
Imports ESRI.PRIREFEN.ApUniqueIDMgr

<System.CLSCompliant(False)> _
Partial Public Class ApConfigGP
    Inherits ApConfig

#Region "Configuration Parameters"

    ''' <summary>
    ''' Attribute field names begin with FN_ and layer names with LN_. Each is a literal string, so
    ''' a value here must equal the name stored in the data exactly for a lookup by it to match.
    ''' Keep the constant name and change only the value if a field is renamed in the data, so that
    ''' every caller follows.
    ''' </summary>
    Public Const FN_TSDESC As String = "TSDESC"
    ''' <summary>
    ''' The value is the generic word "NAME", unlike the more specific FN_ values. Search by the
    ''' constant, not by the text "NAME", to find where it is used, because the bare word appears
    ''' throughout the code.
    ''' </summary>
    Public Const FN_CUNAME As String = "NAME"

    'Layer Name
    Public Const LN_ACTIONPOINT As String = "ActionPoint"
    ''' <summary>
    ''' These two field names sit after the ActionPoint layer name, but nothing in this class binds
    ''' them to that layer, so treat them as plain field names.
    ''' </summary>
    Public Const FN_ISBNDDONE As String = "ISBNDDONE"
    Public Const FN_ORIGIN As String = "ORIGIN"

    ''' <summary>
    ''' Six field names whose values name a toolbox, a tool, a parameter name, a parameter type, a
    ''' direction and a value. LN_TOOLPARAMS further down holds the layer name "ToolParams" beside
    ''' them. Every FN_ value in this class is upper case, so a comparison against mixed-case text
    ''' must ignore case to match.
    ''' </summary>
    Public Const FN_TOOLBOXNAME As String = "TOOLBOXNAME"
    Public Const FN_PARAMDIRECTION As String = "PARAMDIRECTION"
    Public Const FN_TOOLNAME As String = "TOOLNAME"
    Public Const FN_PARAMNAME As String = "PARAMNAME"
    Public Const FN_PARAMTYPE As String = "PARAMTYPE"
    Public Const FN_PARAMVALUE As String = "PARAMVALUE"

    ''' <summary>
    ''' Four more upper-case field names. Two of them end in PCT and one ends in INDEX, but the
    ''' strings carry no range or unit; any limit on the stored values lies outside this class.
    ''' </summary>
    Public Const FN_INCLUDED As String = "INCLUDED"
    Public Const FN_AREAPCT As String = "AREAPCT"
    Public Const FN_POINTINDEX As String = "POINTINDEX"
    Public Const FN_LENGTHPCT As String = "LENGTHPCT"

    ''' <summary>
    ''' Two pairs of field names that differ only in the trailing digit 0 or 1, for example
    ''' "PNTCOUNT0" and "PNTCOUNT1". A typo in that digit still yields a valid name that points at
    ''' the other field of the pair.
    ''' </summary>
    Public Const FN_PNTCOUNT0 As String = "PNTCOUNT0"
    Public Const FN_PNTCOUNT1 As String = "PNTCOUNT1"
    Public Const FN_ACCAREA0 As String = "ACCAREA0"
    Public Const FN_ACCAREA1 As String = "ACCAREA1"

    ''' <summary>
    ''' The constant name is mixed case while its value is "ACTIONTYPE". Visual Basic identifiers
    ''' ignore case, so no other member of this class can be declared as FN_ACTIONTYPE without a
    ''' duplicate-name error.
    ''' </summary>
    Public Const FN_ActionType As String = "ACTIONTYPE"

    ''' <summary>
    ''' Layer names run from here to LN_CATCHMENTNew. LN_STREAMQC and LN_ACCUMULATESHAPES hold the
    ''' same strings as K_GPSTREAMQC_NAME and K_GPACCUMULATESHAPES_NAME, but as separate constants,
    ''' so editing one leaves the other unchanged.
    ''' </summary>
    Public Const LN_CATCHMENTPOLY As String = "Catchment"
    Public Const LN_ACCUMULATESHAPES As String = "AccumulateShapes"
    Public Const LN_SOURCELAYER As String = "SourceLayer"
    Public Const LN_TRACELAYER As String = "TraceLayer"
    Public Const LN_TARGETLAYER As String = "TargetLayer"
    Public Const LN_STREAMQC As String = "StreamQC"
    Public Const LN_EDGE As String = "Edge"
    Public Const LN_JUNCTION As String = "Junction"
    Public Const LN_TOOLPARAMS As String = "ToolParams"
    Public Const LN_PUArea As String = "PUArea"
    Public Const LN_PURiver As String = "PURiver"
    ''' <summary>
    ''' "CatchmentNew" begins with the text of LN_CATCHMENTPOLY, "Catchment". A StartsWith or
    ''' Contains test on "Catchment" would match both layer names, whereas an equality test matches
    ''' only one.
    ''' </summary>
    Public Const LN_CATCHMENTNew As String = "CatchmentNew"

#End Region

#Region "GP Tool Names"
    ''' <summary>
    ''' Each tool has a _NAME constant holding an identifier with no spaces and a _DISPLAYNAME
    ''' constant holding a spaced label. For example, "StreamQC" pairs with "Stream QC". When adding
    ''' a tool, add both members of the pair together and keep the identifier free of spaces, as
    ''' every identifier in this class is.
    ''' </summary>
    Public Const K_GPSTREAMQC_NAME As String = "StreamQC"
    Public Const K_GPSTREAMQC_DISPLAYNAME As String = "Stream QC"

    ''' <summary>
    ''' The unique-ID and HydroID assignment tools are separate pairs. Their identifiers differ only
    ''' in the middle word, "Unique" versus "Hydro".
    ''' </summary>
    Public Const K_GPASSIGNUNIQUEID_NAME As String = "AssignUniqueID"
    Public Const K_GPASSIGNUNIQUEID_DISPLAYNAME As String = "Assign UniqueID"


    Public Const K_GPASSIGNHYDROID_NAME As String = "AssignHydroID"
    Public Const K_GPASSIGNHYDROID_DISPLAYNAME As String = "Assign HydroID"

    ''' <summary>
    ''' The edge and junction variants of the downstream-length tool have distinct identifiers that
    ''' share the stem "CalculateLengthDownstreamFor" and differ only in the last word.
    ''' </summary>
    Public Const K_GPCALCLENGTHDOWNSTREAMFOREDGES_NAME As String = "CalculateLengthDownstreamForEdges"
    Public Const K_GPCALCLENGTHDOWNSTREAMFOREDGES_DISPLAYNAME As String = "Calculate Length Downstream for Edges"

    Public Const K_GPCALCLENGTHDOWNSTREAMFORJUNCTIONS_NAME As String = "CalculateLengthDownstreamForJunctions"
    Public Const K_GPCALCLENGTHDOWNSTREAMFORJUNCTIONS_DISPLAYNAME As String = "Calculate Length Downstream for Junctions"

    Public Const K_GPFINDNEXTDOWNSTREAMJUNCTION_NAME As String = "FindNextDownstreamJunction"
    Public Const K_GPFINDNEXTDOWNSTREAMJUNCTION_DISPLAYNAME As String = "Find Next Downstream Junction"

    ''' <summary>
    ''' "ConsolidateAttributes", "AccumulateAttributes" and "AccumulateMultipleAttributes" are three
    ''' separate identifiers. "AccumulateAttributes" is not a prefix of the multiple-attributes one,
    ''' because the word "Multiple" sits in the middle.
    ''' </summary>
    Public Const K_GPCONSOLIDATEATTRIBUTES_NAME As String = "ConsolidateAttributes"
    Public Const K_GPCONSOLIDATEATTRIBUTES_DISPLAYNAME As String = "Consolidate Attributes"

    Public Const K_GPACCUMULATEATTRIBUTES_NAME As String = "AccumulateAttributes"
    Public Const K_GPACCUMULATEATTRIBUTES_DISPLAYNAME As String = "Accumulate Attributes"

    Public Const K_GPACCUMULATEMULTIATTRIBUTES_NAME As String = "AccumulateMultipleAttributes"
    Public Const K_GPACCUMULATEMULTIATTRIBUTES_DISPLAYNAME As String = "Accumulate Multiple Attributes"

    Public Const K_GPACCUMULATELOCALPARAMETERS_NAME As String = "AccumulateLocalParameters"
    Public Const K_GPACCUMULATELOCALPARAMETERS_DISPLAYNAME As String = "Accumulate Local Parameters"

    ''' <summary>
    ''' Three outlet-storing tools share the identifier prefix "StoreAreaOutletsby", with a
    ''' lower-case "by". Each is a distinct tool, told apart only by the text that follows that
    ''' prefix.
    ''' </summary>
    Public Const K_GPSTOREAREAOUTLETSBYNEXTDOWNAREA_NAME As String = "StoreAreaOutletsbyNextDownArea"
    Public Const K_GPSTOREAREAOUTLETSBYNEXTDOWNAREA_DISPLAYNAME As String = "Store Area Outlets by Next Downstream Area"

    ''' <summary>
    ''' The identifier "StoreAreaOutletsbyDrainagePoint" stops short of the word Proximity, which
    ''' both the constant name and the label carry. Find its uses by searching for the constant, not
    ''' by rebuilding the identifier from the label.
    ''' </summary>
    Public Const K_GPSTOREAREAOUTLETSBYDRAINAGEPOINTPROXIMITY_NAME As String = "StoreAreaOutletsbyDrainagePoint"
    Public Const K_GPSTOREAREAOUTLETSBYDRAINAGEPOINTPROXIMITY_DISPLAYNAME As String = "Store Area Outlets by Drainage Point Proximity"

    Public Const K_GPSTOREAREAOUTLETSBYJUNCTIONINTERSECT_NAME As String = "StoreAreaOutletsbyJunctionIntersect"
    Public Const K_GPSTOREAREAOUTLETSBYJUNCTIONINTERSECT_DISPLAYNAME As String = "Store Area Outlets by Junction Intersect"

    Public Const K_GPDEMRECONDITIONING_NAME As String = "DEMReconditioning"
    Public Const K_GPDEMRECONDITIONING_DISPLAYNAME As String = "DEM Reconditioning"

    Public Const K_GPDEMRECONDITIONINGFROMSTREAMGRID_NAME As String = "DEMReconditioningfromStreamGrid"
    Public Const K_GPDEMRECONDITIONINGFROMSTREAMGRID_DISPLAYNAME As String = "DEM Reconditioning from Stream Grid"

    Public Const K_GPFILLSINKS_NAME As String = "FillSinks"
    Public Const K_GPFILLSINKS_DISPLAYNAME As String = "Fill Sinks"

    ''' <summary>
    ''' The constant name says NEWAHCONFIG, but the value is "SetTargetLocations". Go by the value
    ''' when tracing which tool it names.
    ''' </summary>
    Public Const K_GPNEWAHCONFIG_NAME As String = "SetTargetLocations"
    Public Const K_GPNEWAHCONFIG_DISPLAYNAME As String = "Set Target Locations"

    ''' <summary>
    ''' Likewise, CREATE_TARGETLOCATIONS holds "SetBatchTargetLocations", the batch form of the
    ''' identifier above.
    ''' </summary>
    Public Const K_GPCREATE_TARGETLOCATIONS_NAME As String = "SetBatchTargetLocations"
    Public Const K_GPCREATE_TARGETLOCATIONS_DISPLAYNAME As String = "Set Batch Target Locations"

    ''' <summary>
    ''' "FlowDirection" is a prefix of "FlowDirectionWithStreams" further down. Prefix matching on
    ''' tool identifiers would therefore confuse the two, while exact equality keeps them apart.
    ''' </summary>
    Public Const K_GPFLOWDIRECTION_NAME As String = "FlowDirection"
    Public Const K_GPFLOWDIRECTION_DISPLAYNAME As String = "Flow Direction"

    Public Const K_GPFLOWACCUMULATION_NAME As String = "FlowAccumulation"
    Public Const K_GPFLOWACCUMULATION_DISPLAYNAME As String = "Flow Accumulation"

    Public Const K_GPSTREAMDEFINITION_NAME As String = "StreamDefinition"
    Public Const K_GPSTREAMDEFINITION_DISPLAYNAME As String = "Stream Definition"

    Public Const K_GPSTREAMSEGMENTATION_NAME As String = "StreamSegmentation"
    Public Const K_GPSTREAMSEGMENTATION_DISPLAYNAME As String = "Stream Segmentation"

    Public Const K_GPDRAINAGELINEPROCESSING_NAME As String = "DrainageLineProcessing"
    Public Const K_GPDRAINAGELINEPROCESSING_DISPLAYNAME As String = "Drainage Line Processing"

    ''' <summary>
    ''' The identifier and label both say "Grid", while the constant name says only
    ''' CATCHMENTDELINEATION. The polygon counterpart below is the separate identifier
    ''' "CatchmentPolyProcessing".
    ''' </summary>
    Public Const K_GPCATCHMENTDELINEATION_NAME As String = "CatchmentGridDelineation"
    Public Const K_GPCATCHMENTDELINEATION_DISPLAYNAME As String = "Catchment Grid Delineation"


    Public Const K_GPCATCHMENTPOLYPROCESSING_NAME As String = "CatchmentPolyProcessing"
    Public Const K_GPCATCHMENTPOLYPROCESSING_DISPLAYNAME As String = "Catchment Polygon Processing"


    ''' <summary>
    ''' The identifier and label are the same string, "Slope". Among the tool pairs in this class,
    ''' this is the only one whose two values match in full.
    ''' </summary>
    Public Const K_GPSLOPE_NAME As String = "Slope"
    Public Const K_GPSLOPE_DISPLAYNAME As String = "Slope"

    ''' <summary>
    ''' The constant name puts Global last, while the identifier "GlobalAdjointCatchmentProcessing"
    ''' puts it first. The non-global tool, K_GPADJOINTCATCHMENT_NAME below, has the identifier
    ''' "AdjointCatchment", even though its label also ends in Processing.
    ''' </summary>
    Public Const K_GPAdjCatchmentGlobal_NAME As String = "GlobalAdjointCatchmentProcessing"
    Public Const K_GPAdjCatchmentGlobal_DISPLAYNAME As String = "Global Adjoint Catchment Processing"


    Public Const K_GPTHIESSENPOLYGON_NAME As String = "CreateThiessenPolygons"
    Public Const K_GPTHIESSENPOLYGON_DISPLAYNAME As String = "Create Thiessen Polygons"

    Public Const K_GPINTERSECT_NAME As String = "IntersectAreas"
    Public Const K_GPINTERSECT_DISPLAYNAME As String = "Intersect Areas"


    ''' <summary>
    ''' The value "WeightedAverage" shares no wording with the constant name TRANSFERVALUE. In the
    ''' same way, NEXTDOWNID below holds "FindNextDownstreamLine". Go by the values when looking up
    ''' these tools.
    ''' </summary>
    Public Const K_GPTRANSFERVALUE_NAME As String = "WeightedAverage"
    Public Const K_GPTRANSFERVALUE_DISPLAYNAME As String = "Weighted Average"

    Public Const K_GPNEXTDOWNID_NAME As String = "FindNextDownstreamLine"
    Public Const K_GPNEXTDOWNID_DISPLAYNAME As String = "Find Next Downstream Line"

    Public Const K_GPADJOINTCATCHMENT_NAME As String = "AdjointCatchment"
    Public Const K_GPADJOINTCATCHMENT_DISPLAYNAME As String = "Adjoint Catchment Processing"



    ''' <summary>
    ''' The value is the same text as LN_ACCUMULATESHAPES, yet the two are independent constants.
    ''' One names a tool and the other a layer, so a change to one must be made to the other by hand
    ''' if they are meant to agree.
    ''' </summary>
    Public Const K_GPACCUMULATESHAPES_NAME As String = "AccumulateShapes"
    Public Const K_GPACCUMULATESHAPES_DISPLAYNAME As String = "Accumulate Shapes"

    Public Const K_GPASSIGNSTREAMSLOPE_NAME As String = "AssignStreamSlope"
    Public Const K_GPASSIGNSTREAMSLOPE_DISPLAYNAME As String = "Assign Stream Slope"

    Public Const K_GPBURNSTREAMSLOPE_NAME As String = "BurnStreamSlope"
    Public Const K_GPBURNSTREAMSLOPE_DISPLAYNAME As String = "Burn Stream Slope"

    Public Const K_GPADJUSTFLOWDIRECTIONINSTREAM_NAME As String = "AdjustFlowDirectionInStreams"
    Public Const K_GPADJUSTFLOWDIRECTIONINSTREAM_DISPLAYNAME As String = "Adjust Flow Direction in Streams"

    Public Const K_GPFLOWDIRECTIONWITHSTREAM_NAME As String = "FlowDirectionWithStreams"
    Public Const K_GPFLOWDIRECTIONWITHSTREAM_DISPLAYNAME As String = "Flow Direction with Streams"

    Public Const K_GPCREATEDRAINAGELINESTRUCTURES_NAME As String = "CreateDrainageLineStructures"
    Public Const K_GPCREATEDRAINAGELINESTRUCTURES_DISPLAYNAME As String = "Create Drainage Line Structures"

    Public Const K_GPADJUSTFLOWDIRECTIONINLAKES_NAME As String = "AdjustFlowDirectioninLakes"
    Public Const K_GPADJUSTFLOWDIRECTIONINLAKES_DISPLAYNAME As String = "Adjust Flow Direction in Lakes"

    Public Const K_GPFLOWDIRWITHSINKS_NAME As String = "FlowDirWithSinks"
    Public Const K_GPGPFLOWDIRWITHSINKS_DISPLAYNAME As String = "Flow Direction with Sinks"

    Public Const K_GPADJUSTFLOWDIRECTIONINSINKS_NAME As String = "AdjustFlowDirectioninSinks"
    Public Const K_GPADJUSTFLOWDIRECTIONINSINKS_DISPLAYNAME As String = "Adjust Flow Direction in Sinks"

    Public Const K_GPSINKPRESCREEN_NAME As String = "SinkPrescreen"
    Public Const K_GPSINKPRESCREEN_DISPLAYNAME As String = "Sink Prescreening"

    Public Const K_GPSINKEVAL_NAME As String = "SinkEvaluation"
    Public Const K_GPSINKEVAL_DISPLAYNAME As String = "Sink Evaluation"

    Public Const K_GPDEPRESSIONEVAL_NAME As String = "DepressionEvaluation"
    Public Const K_GPDEPRESSIONEVAL_DISPLAYNAME As String = "Depression Evaluation"

    Public Const K_GPSINKSELECTION_NAME As String = "SinkSelection"
    Public Const K_GPSINKSELECTION_DISPLAYNAME As String = "Sink Selection"

    Public Const K_GPLONGESTFLOWPATHFORCATCHMENTS_NAME As String = "LongestFlowPathForCatchments"
    Public Const K_GPLONGESTFLOWPATHFORCATCHMENTS_DISPLAYNAME As String = "Longest Flow Path for Catchments"

    Public Const K_GPLONGESTFLOWPATHFORADJOINTCATCHMENTS_NAME As String = "LongestFlowPathForAdjointCatchments"
    Public Const K_GPLONGESTFLOWPATHFORADJOINTCATCHMENTS_DISPLAYNAME As String = "Longest Flow Path for Adjoint Catchments"

    Public Const K_GPRIVERLINECLEANUP_NAME As String = "RiverLineCleanUp"
    Public Const K_GPRIVERLINECLEANUP_DISPLAYNAME As String = "River Line Cleanup"

    ''' <summary>
    ''' Three Green and Ampt tools spell the method name out in their identifiers, "GreenAmpt". The
    ''' two export tools further down shorten it to "GA" inside their identifiers.
    ''' </summary>
    Public Const K_GPGREENAMPTPARAMRASTERS_NAME As String = "CreateGreenAmptParamRasters"
    Public Const K_GPGREENAMPTPARAMRASTERS_DISPLAYNAME As String = "Create Green and Ampt Parameter Rasters"

    Public Const K_GPGREENAMPTPARAMETERS_NAME As String = "ComputeGreenAmptParameters"
    Public Const K_GPGREENAMPTPARAMETERS_DISPLAYNAME As String = "Compute Green and Ampt Parameters"

    Public Const K_GPGREENAMPT_CALC_NAME As String = "ComputeGreenAmptExcessRain"
    Public Const K_GPGREENAMPT_CALC_DISPLAYNAME As String = "Compute Green and Ampt Excess Rainfall"

    ''' <summary>
    ''' The label "Generate From/To Node for Lines" contains a slash. The identifier
    ''' "GenerateFNodeTNode" contains none, keeping the rule that identifiers hold only letters and
    ''' digits.
    ''' </summary>
    Public Const K_GPGENERATE_FNODETNODE_NAME As String = "GenerateFNodeTNode"
    Public Const K_GPGENERATE_FNODETNODE_DISPLAYNAME As String = "Generate From/To Node for Lines"

    Public Const K_GPLEVELDEM_NAME As String = "LevelDEM"
    Public Const K_GPLEVELDEM_DISPLAYNAME As String = "Level DEM"

    Public Const K_GPDRAINAGELINE_FROMSTREAM_NAME As String = "DrainageLineFromStream"
    Public Const K_GPDRAINAGELINE_FROMSTREAM_DISPLAYNAME As String = "Drainage Line from Stream"

    ''' <summary>
    ''' The identifier spells out "StreamSegmentationFromDrainageLine", while the constant name
    ''' shortens it to STREAMLINK_FROMDL. It is the mirror of DRAINAGELINE_FROMSTREAM just above.
    ''' </summary>
    Public Const K_GPSTREAMLINK_FROMDL_NAME As String = "StreamSegmentationFromDrainageLine"
    Public Const K_GPSTREAMLINK_FROMDL_DISPLAYNAME As String = "Stream Segmentation from Drainage Line"

    Public Const K_GPCOMBINELINKGRIDS_NAME As String = "CombineStreamLinkAndSinkLink"
    Public Const K_GPCOMBINELINKGRIDS_DISPLAYNAME As String = "Combine Stream Link and Sink Link"

    Public Const K_GPDRAINAGEPOINTPROCESSING_NAME As String = "DrainagePointProcessing"
    Public Const K_GPDRAINAGEPOINTPROCESSING_DISPLAYNAME As String = "Drainage Point Processing"

    Public Const K_GPEXPORTTOICPR_GAPARAMS_NAME As String = "ExportToICPRGAParams"
    Public Const K_GPEXPORTTOICPR_GAPARAMS_DISPLAYNAME As String = "Export to ICPR Green and Ampt Parameters"

    Public Const K_GPEXPORTTOICPR_GAEXCESS_NAME As String = "ExportToICPRGARainfallExcess"
    Public Const K_GPEXPORTTOICPR_GAEXCESS_DISPLAYNAME As String = "Export to ICPR Green and Ampt Rainfall Excess"

    Public Const K_GPACCUMULATE_SCURVE_NAME As String = "AccumulateIncrementalTimeSeries"
    Public Const K_GPACCUMULATE_SCURVE_DISPLAYNAME As String = "Accumulate Incremental TimeSeries"

    ''' <summary>
    ''' The identifier "BatchDendriticTerrainPrepro" is shortened at the end, while the label spells
    ''' out Preprocessing. The constant name adds GLOBAL, which neither value contains.
    ''' </summary>
    Public Const K_GPGLOBAL_BATCHTERRAIN_NAME As String = "BatchDendriticTerrainPrepro"
    Public Const K_GPGLOBAL_BATCHTERRAIN_DISPLAYNAME As String = "Batch Dendritic Terrain Preprocessing"

    Public Const K_GPBATCHPROCESSING_NAME As String = "BatchProcessing"
    Public Const K_GPBATCHPROCESSING_DISPLAYNAME As String = "Batch Processing"

    ''' <summary>
    ''' The value is "BuildWalls", the same text as K_BUILDWALLS in the Build Wall region. These are
    ''' two separate constants, so editing only one leaves them unequal.
    ''' </summary>
    Public Const K_GPBUILDWALL_NAME As String = "BuildWalls"
    Public Const K_GPBUILDWALL_DISPLAYNAME As String = "Build Walls"

    Public Const K_GPXMLEXPORT_NAME As String = "ExportToXML"
    Public Const K_GPXMLEXPORT_DISPLAYNAME As String = "Export GIS Data to XML"

    Public Const K_GPXMLTRANSFORM_NAME As String = "TransformXML"
    Public Const K_GPXMLTRANSFORM_DISPLAYNAME As String = "Transform XML"

    Public Const K_GPXMLIMPORT_NAME As String = "ImportFromXML"
    Public Const K_GPXMLIMPORT_DISPLAYNAME As String = "Import from XML"

    ''' <summary>
    ''' Five parameter-computing tools share the prefix "Compute" and differ in the feature level
    ''' named after it: global, subwatershed, line segment, line and point. "ComputeLineParameters"
    ''' is not a prefix of "ComputeLineSegmentParameters", because "Segment" comes before
    ''' "Parameters".
    ''' </summary>
    Public Const K_GPCOMPUTEPARAMS_NAME As String = "ComputeGlobalParameters"
    Public Const K_GPCOMPUTEPARAMS_DISPLAYNAME As String = "Compute Global Parameters"

    Public Const K_GPCOMPUTESUBWATERSHEDPARAMS_NAME As String = "ComputeSubwatershedParameters"
    Public Const K_GPCOMPUTESUBWATERSHEDPARAMS_DISPLAYNAME As String = "Compute Subwatershed Parameters"

    Public Const K_GPCOMPUTELINESEGMENTPARAMS_NAME As String = "ComputeLineSegmentParameters"
    Public Const K_GPCOMPUTELINESEGMENTPARAMS_DISPLAYNAME As String = "Compute Line Segment Parameters"

    Public Const K_GPCOMPUTELINEPARAMS_NAME As String = "ComputeLineParameters"
    Public Const K_GPCOMPUTELINEPARAMS_DISPLAYNAME As String = "Compute Line Parameters"

    Public Const K_GPCOMPUTEPOINTPARAMS_NAME As String = "ComputePointParameters"
    Public Const K_GPCOMPUTEPOINTPARAMS_DISPLAYNAME As String = "Compute Point Parameters"

    ''' <summary>
    ''' The drainage boundary definition, direction and smoothing identifiers all begin
    ''' "DrainageBoundary". A prefix test on that stem matches all three.
    ''' </summary>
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

    ''' <summary>
    ''' "HEP" is kept as written in both the identifier and the label, with no expansion.
    ''' </summary>
    Public Const K_GPSINKIDENTIFICATIONBYHEP_NAME As String = "SinkIdentificationByHEP"
    Public Const K_GPSINKIDENTIFICATIONBYHEP_DISPLAYNAME As String = "Sink Identification by HEP"

    ''' <summary>
    ''' The label adds the word "Schema" that the identifier "DefineOverlandPreferentialNodeLink"
    ''' lacks. The update tool further down follows the same pattern.
    ''' </summary>
    Public Const K_GPDEFINE_OVERLANDPREFNODELINK_NAME As String = "DefineOverlandPreferentialNodeLink"
    Public Const K_GPDEFINE_OVERLANDPREFNODELINK_DISPLAYNAME As String = "Define Overland Preferential Node Link Schema"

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

    Public Const K_GPUPDATE_OVERLANDPREFNODELINK_NAME As String = "UpdatePreferentialNodeLink"
    Public Const K_GPUPDATE_OVERLANDPREFNODELINK_DISPLAYNAME As String = "Update Preferential Node Link Schema"

    ''' <summary>
    ''' "RemoveDuplicateTerminalSinksfromGroupBasin" and "ModifyTerminalSinkinGroupBasin" use
    ''' lower-case joining words, "from" and "in", inside the identifier, so a case-sensitive
    ''' comparison must copy that casing exactly.
    ''' </summary>
    Public Const K_GPREMOVE_TERMINALSINKS_NAME As String = "RemoveDuplicateTerminalSinksfromGroupBasin"
    Public Const K_GPREMOVE_TERMINALSINKS_DISPLAYNAME As String = "Remove Duplicate Terminal Sinks from Group Basin"

    Public Const K_GPMODIFY_TERMINALSINK_NAME As String = "ModifyTerminalSinkinGroupBasin"
    Public Const K_GPMODIFY_TERMINALSINK_DISPLAYNAME As String = "Modify Terminal Sink in Group Basin"

    Public Const K_GPGENERATE_TR55ZONEGRID_NAME As String = "GenerateTR55ZoneGrid"
    Public Const K_GPGENERATE_TR55ZONEGRID_DISPLAYNAME As String = "Generate TR55 Zone Grid"

    ''' <summary>
    ''' The identifier begins with "Define", while the constant name says GENERATE and USINGLFP.
    ''' Only the value shows that this tool's identifier ends in "LongestFlowPath".
    ''' </summary>
    Public Const K_GPGENERATE_TR55ZONEGRIDUSINGLFP_NAME As String = "DefineTR55ZonesforLongestFlowPath"
    Public Const K_GPGENERATE_TR55ZONEGRIDUSINGLFP_DISPLAYNAME As String = "Define TR55 Zones for Longest Flow Path"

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
    ''' Five delineation identifiers contain "WatershedDelineation" or "Delineate". The batch ones
    ''' begin "Batch", and "BatchWatershedDelineation" is a prefix of
    ''' "BatchWatershedDelineationForPolygons", so only exact comparison separates those two.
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

    Public Const K_GPDRAINAGEAREACENTROID_NAME As String = "DrainageAreaCentroid"
    Public Const K_GPDRAINAGEAREACENTROID_DISPLAYNAME As String = "Drainage Area Centroid"

    ''' <summary>
    ''' "LongestFlowPath" is a prefix of four other identifiers: ForWatersheds, ForSubwatersheds,
    ''' ForCatchments and ForAdjointCatchments. A StartsWith test on this value would therefore
    ''' match five tools instead of one.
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
    ''' The 2D and 3D flow path parameter identifiers differ only in the digit,
    ''' "FlowPathParametersFrom2DLine" versus "FlowPathParametersFrom3DLine".
    ''' </summary>
    Public Const K_GPFLOWPATHPARAMS2D_NAME As String = "FlowPathParametersFrom2DLine"
    Public Const K_GPFLOWPATHPARAMS2D_DISPLAYNAME As String = "Flow Path Parameters from 2D Line"

    Public Const K_GPFLOWPATHPARAMS3D_NAME As String = "FlowPathParametersFrom3DLine"
    Public Const K_GPFLOWPATHPARAMS3D_DISPLAYNAME As String = "Flow Path Parameters from 3D Line"

    Public Const K_GPSDFTOXML_NAME As String = "SDFToXML"
    Public Const K_GPSDFTOXML_DISPLAYNAME As String = "SDF to XML"

    Public Const K_GPCOMPUTE_TC_NAME As String = "ComputeTimeofConcentration"
    Public Const K_GPCOMPUTE_TC_DISPLAYNAME As String = "Compute Time of Concentration"

    Public Const K_GPCOMPUTE_TCFORLFP_NAME As String = "ComputeTimeofConcentrationforLongestFlowPath"
    Public Const K_GPCOMPUTE_TCFORLFP_DISPLAYNAME As String = "Compute Time of Concentration for Longest Flow Path"

    ''' <summary>
    ''' The identifiers shorten time of concentration to "Tc" and travel time to "Tt", while the
    ''' labels spell both out. The upper-case TC in the constant names does not match the case used
    ''' in the values.
    ''' </summary>
    Public Const K_GPCOMPUTE_TC_GROUPBASIN_NAME As String = "ComputeTcGroupBasin"
    Public Const K_GPCOMPUTE_TC_GROUPBASIN_DISPLAYNAME As String = "Compute Time of Concentration for Group Basin"

    Public Const K_GPCOMPUTE_TT_PREFERENTIALLINK_NAME As String = "ComputeTtPreferentialLink"
    Public Const K_GPCOMPUTE_TT_PREFERENTIALLINK_DISPLAYNAME As String = "Compute Travel Time for Preferential Link"

    Public Const K_GPSETFLOWDIRECTION_USING_PREFLINK_NAME As String = "SetFlowDirectionUsingPreferentialLink"
    Public Const K_GPSETFLOWDIRECTION_USING_PREFLINK_DISPLAYNAME As String = "Set Flow Direction Using Preferential Link"

    Public Const K_GPCOMPUTEFLOWS_NAME As String = "ComputeFlows"
    Public Const K_GPCOMPUTEFLOWS_DISPLAYNAME As String = "Compute Flows"

    ''' <summary>
    ''' "RecomputeFlows" ends with the text of "ComputeFlows", so a Contains or EndsWith test on
    ''' "ComputeFlows" would match both.
    ''' </summary>
    Public Const K_GPRECOMPUTEFLOWS_NAME As String = "RecomputeFlows"
    Public Const K_GPRECOMPUTEFLOWS_DISPLAYNAME As String = "Recompute Flows"

    Public Const K_GPEDITCOMPUTEDPARAMETERS_NAME As String = "EditComputedParameters"
    Public Const K_GPEDITCOMPUTEDPARAMETERS_DISPLAYNAME As String = "Edit Computed Parameters"

    ''' <summary>
    ''' Every Streamstats identifier and label from here to K_GPSTREAMSTATSCREATE3DLINE begins with
    ''' "Streamstats". K_GPCOMPUTEGAGEFLOWS_NAME is the one whose constant name omits that word,
    ''' although its value keeps it.
    ''' </summary>
    Public Const K_GPSTREAMSTATSEDITPARAMETERSANDRECOMPUTEFLOWS_NAME As String = "StreamstatsEditParametersandRecomputeFlows"
    Public Const K_GPSTREAMSTATSEDITPARAMETERSANDRECOMPUTEFLOWS_DISPLAYNAME As String = "Streamstats Edit Parameters and Recompute Flows"

    Public Const K_GPTRACEFROMOUTLET_NAME As String = "TraceFromOutlet"
    Public Const K_GPTRACEFROMOUTLET_DISPLAYNAME As String = "Trace from Outlet"

    Public Const K_GPSTREAMSTATSGLOBALWATERSHEDDELINEATION_NAME As String = "StreamstatsGlobalWatershedDelineation"
    Public Const K_GPSTREAMSTATSGLOBALWATERSHEDDELINEATION_DISPLAYNAME As String = "Streamstats Global Watershed Delineation"

    Public Const K_GPSTREAMSTATSCOMPUTEPARAMS_NAME As String = "StreamstatsGlobalParameters"
    Public Const K_GPSTREAMSTATSCOMPUTEPARAMS_DISPLAYNAME As String = "Streamstats Global Parameters"

    ''' <summary>
    ''' The value differs from K_GPSTREAMSTATSCOMPUTEPARAMS_NAME only by the trailing "Server". A
    ''' StartsWith test on "StreamstatsGlobalParameters" would match both tools.
    ''' </summary>
    Public Const K_GPSTREAMSTATSCOMPUTEPARAMSSERVER_NAME As String = "StreamstatsGlobalParametersServer"
    Public Const K_GPSTREAMSTATSCOMPUTEPARAMSSERVER_DISPLAYNAME As String = "Streamstats Global Parameters Server"

    Public Const K_GPCOMPUTEGAGEFLOWS_NAME As String = "StreamstatsComputeStreamgageFlows"
    Public Const K_GPCOMPUTEGAGEFLOWS_DISPLAYNAME As String = "Streamstats Compute Streamgage Flows"

    Public Const K_GPSTREAMSTATSRECOMPUTEGAGEFLOWS_NAME As String = "StreamstatsRecomputeStreamgageFlows"
    Public Const K_GPSTREAMSTATSRECOMPUTEGAGEFLOWS_DISPLAYNAME As String = "Streamstats Recompute Streamgage Flows"

    Public Const K_GPSTREAMSTATSDONHDTRACE_NAME As String = "StreamstatsDoNHDTrace"
    Public Const K_GPSTREAMSTATSDONHDTRACE_DISPLAYNAME As String = "Streamstats Do NHD Trace"

    Public Const K_GPSTREAMSTATSFINDNETWORKPATH_NAME As String = "StreamstatsFindNetworkPath"
    Public Const K_GPSTREAMSTATSFINDNETWORKPATH_DISPLAYNAME As String = "Streamstats Find Network Path"

    Public Const K_GPSTREAMSTATSTRACETONETWORK_NAME As String = "StreamstatsTracetoNetwork"
    Public Const K_GPSTREAMSTATSTRACETONETWORK_DISPLAYNAME As String = "Streamstats Trace to Network"

    Public Const K_GPSTREAMSTATSFLOWPATHTRACE_NAME As String = "StreamstatsFlowPathTrace"
    Public Const K_GPSTREAMSTATSFLOWPATHTRACE_DISPLAYNAME As String = "Streamstats Flow Path Trace"

    Public Const K_GPSTREAMSTATSCREATE3DLINE_NAME As String = "StreamstatsCreate3DLine"
    Public Const K_GPSTREAMSTATSCREATE3DLINE_DISPLAYNAME As String = "Streamstats Create 3D Line"

    Public Const K_GPHYDRONETWORKGENERATION_NAME As String = "HydroNetworkGeneration"
    Public Const K_GPHYDRONETWORKGENERATION_DISPLAYNAME As String = "Hydro Network Generation"

    ''' <summary>
    ''' The constant name reads NOLINKSCHEMAGENERATION, but the value is "NodeLinkSchemaGeneration".
    ''' Go by the value.
    ''' </summary>
    Public Const K_GPNOLINKSCHEMAGENERATION_NAME As String = "NodeLinkSchemaGeneration"
    Public Const K_GPNOLINKSCHEMAGENERATION_DISPLAYNAME As String = "Node Link Schema Generation"

    ''' <summary>
    ''' "SetFlowDirection" is a prefix of the value of K_GPSETFLOWDIRECTION_USING_PREFLINK_NAME,
    ''' "SetFlowDirectionUsingPreferentialLink". Prefix matching would conflate the two, while
    ''' equality does not.
    ''' </summary>
    Public Const K_GPSETFLOWDIRECTION_NAME As String = "SetFlowDirection"
    Public Const K_GPSETFLOWDIRECTION_DISPLAYNAME As String = "Set Flow Direction"

    Public Const K_GPSTOREFLOWDIRECTION_NAME As String = "StoreFlowDirection"
    Public Const K_GPSTOREFLOWDIRECTION_DISPLAYNAME As String = "Store Flow Direction"

    ''' <summary>
    ''' "MapToExcel" and "ExcelToMap" below are mirror identifiers built from the same two words in
    ''' reverse order.
    ''' </summary>
    Public Const K_GPMAPTOEXCEL_NAME As String = "MapToExcel"
    Public Const K_GPMAPTOEXCEL_DISPLAYNAME As String = "Map to Excel"

    Public Const K_GPEXPORT_TOOL_PARAMS_NAME As String = "ExportToolParameters"
    Public Const K_GPEXPORT_TOOL_PARAMS_DISPLAYNAME As String = "Export Tool Parameters"

    Public Const K_GPEXCELTOMAP_NAME As String = "ExcelToMap"
    Public Const K_GPEXCELTOMAP_DISPLAYNAME As String = "Excel to Map"

    Public Const K_GPGENERATEFLOWPATH_NAME As String = "GenerateFlowPath"
    Public Const K_GPGENERATEFLOWPATH_DISPLAYNAME As String = "Generate Flow Path"

    Public Const K_GPSNAPPOINT_NAME As String = "SnapPoint"
    Public Const K_GPSNAPPOINT_DISPLAYNAME As String = "Snap Point"
#End Region

#Region "File Constants"

    ''' <summary>
    ''' Configuration file names with no directory part, so the folder comes from whatever path a
    ''' caller joins them to. Each value ends in ".xml".
    ''' </summary>
    Public Const K_CONFIGFILENAME As String = "UniqueIDMgrConfig.xml"
    Public Const K_AHCONFIGFILENAME As String = "ArcHydroTools.xml"
    Public Const K_GEOHMSCONFIGFILENAME As String = "BrinoDor.xml"
    Public Const K_GEORASCONFIGFILENAME As String = "GARNEMEX-GeoRAS.xml"
    Public Const K_GWCONFIGFILENAME As String = "GroundwaterTools.xml"
#End Region

#Region "Registry names"
    ''' <summary>
    ''' Registry subkey paths with no hive prefix, so the hive, for example HKEY_LOCAL_MACHINE, is
    ''' chosen where the key is opened. Visual Basic string literals have no escape sequences, so
    ''' each backslash is stored as a single literal character.
    ''' </summary>
    Public Const K_REG_GWLOCATION_KEY As String = "SOFTWARE\Aquaveo\ArcHydroGW"
    Public Const K_REG_AGSLOCATION_KEY As String = "SOFTWARE\ESRI\ArcGIS"
    Public Const K_REG_GEOHMSLOCATION_KEY As String = "SOFTWARE\GARNEMEX\Applications\GARNEMEX-GeoHMS\Install"
    Public Const K_REG_GEORASLOCATION_KEY As String = "SOFTWARE\GARNEMEX\Applications\GARNEMEX-GeoRAS\Install"
#End Region

#Region "Category Names"
    ''' <summary>
    ''' Category label strings with spaces and mixed case, unlike the tool identifiers.
    ''' K_CAT_HHMODELING contains a literal ampersand as part of its text.
    ''' </summary>
    Public Const K_CAT_AHSETUP As String = "Arc Hydro Setup"
    Public Const K_CAT_TERRAINPREPRO As String = "Terrain Preprocessing"
    Public Const K_CAT_UTILITY As String = "Utility"
    Public Const K_CAT_ATTRIBUTETOOLS As String = "Attribute Tools"
    Public Const K_CAT_HHMODELING As String = "H&H Modeling"
    Public Const K_CAT_TERRAINWORKFLOW As String = "Terrain Preprocessing Workflows"
    Public Const K_CAT_XMLEXCHANGE As String = "GIS Data Exchange"
    Public Const K_CAT_TERRAINMORPHOLOGY As String = "Terrain Morphology"
    Public Const K_CAT_NETWORKTOOLS As String = "Network Tools"
    Public Const K_CAT_WATERSHEDPROCESSING As String = "Watershed Processing"
    Public Const K_CAT_POINTCHARACTERIZATION As String = "Point Characterization"
#End Region

#Region "Help File Navigation Names"

    ''' <summary>
    ''' A compiled HTML help file name, ending in .chm, given without a directory.
    ''' </summary>
    Public Const K_AHGPHELPFILENAME As String = "arc_hydro_toolbox.chm"

    ''' <summary>
    ''' Two configuration node names. They are separate from the file names above; for example,
    ''' "HydroConfig" is not the same string as "ArcHydroTools.xml".
    ''' </summary>
    Public Const K_AHCONFIGNODENAME As String = "HydroConfig"
    Public Const K_GEOHMSCONFIGNODENAME As String = "GeoHMSConfig"

#End Region

#Region "Environmental Variable Settings"
    'Env settings
    Public Const K_ENVNAME_WORKSPACE As String = "workspace"
    ''' <summary>
    ''' Names of standard ArcGIS geoprocessing environment settings, in the camel case those
    ''' settings use. The settings named here are cell size, extent, output coordinate system and XY
    ''' tolerance, with the workspace name just above them.
    ''' </summary>
    Public Const K_ENVNAME_CELLSIZE As String = "cellsize"
    Public Const K_ENVNAME_EXTENT As String = "extent"
    Public Const K_ENVNAME_COORDSYS As String = "outputCoordinateSystem"
    Public Const K_ENVNAME_XYTOLERANCE As String = "XYTolerance"
    ''' <summary>
    ''' This is a value, not a setting name. Paired with K_ENVNAME_CELLSIZE, "MAXOF" asks
    ''' geoprocessing to use the largest cell size among the inputs.
    ''' </summary>
    Public Const K_ENVVALUE_CELLSIZE As String = "MAXOF"

    ''' <summary>
    ''' Two more environment names, both entirely lower case, unlike the camel-case names above.
    ''' </summary>
    Public Const K_ENVNAME_RASTER_LOCATION As String = "rasterlocation"
    Public Const K_ENVNAME_VECTOR_LOCATION As String = "vectorlocation"

#End Region

#Region "Survey Terrain Processing"
    ''' <summary>
    ''' A key string that is not paired with a _DISPLAYNAME constant, unlike the tool identifiers.
    ''' </summary>
    Public Const K_GLOBALPOINTDELINEATION As String = "GlobalPointDelineation"
#End Region

#Region "Build Wall"
    ''' <summary>
    ''' The value repeats K_GPBUILDWALL_NAME, "BuildWalls", as a separate constant under its own
    ''' region.
    ''' </summary>
    Public Const K_BUILDWALLS As String = "BuildWalls"
#End Region

    'Cad Terrain Metadata Properties
    Public Const K_APFIELDS As String = "ApFields"
    ''' <summary>
    ''' Metadata property key names in Pascal case. They are only keys, so any number or unit stored
    ''' under StepSize, StartElevation or DropElevation is kept outside this class.
    ''' </summary>
    Public Const K_RELATEDPARAMS As String = "RelatedParams"
    Public Const K_DERIVEDPARAMS As String = "DerivedParams"
    Public Const K_STEPSIZE As String = "StepSize"
    Public Const K_STARTELEVATION As String = "StartElevation"
    Public Const K_DROPELEVATION As String = "DropElevation"

    ''' <summary>
    ''' Key names for two limits, one of them counted in cells by its wording. Only the key text is
    ''' held here, not the limits themselves.
    ''' </summary>
    Public Const K_SNAPTOLERANCENUMCELLS As String = "SnapToleranceNumCells"
    Public Const K_MAXPOLYGONTOLINEFEATURES As String = "MaxPolygonToLineFeatures"

    ''' <summary>
    ''' Holds the key name "FishnetDivider" only. No divider value is stored in this class.
    ''' </summary>
    Public Const K_FISHNETDIVIDER As String = "FishnetDivider"


    'Create_Elements toolbox
    Public Const K_GPCreateUnitPatchByNNMethod_NAME As String = "CreateUnitPatchByNearNeighborMethod"
    ''' <summary>
    ''' Two unit-patch tools that differ only in method. Each identifier spells the method out in
    ''' full, while the constant names shorten near neighbor to NN.
    ''' </summary>
    Public Const K_GPCreateUnitPatchByNNMethod_DISPLAYNAME As String = "Create Unit Patch By Near Neighbor Method"
    Public Const K_GPCreateUnitPatchByStencilMethod_NAME As String = "CreateUnitPatchByStencilMethod"
    Public Const K_GPCreateUnitPatchByStencilMethod_DISPLAYNAME As String = "Create Unit Patch By Stencil Method"

    ''' <summary>
    ''' "ExtendLines" and "Extend Lines" follow the usual rule: the identifier is the label with its
    ''' spaces removed.
    ''' </summary>
    Public Const K_GPEXTENDLINES_NAME As String = "ExtendLines"
    Public Const K_GPEXTENDLINES_DISPLAYNAME As String = "Extend Lines"
    ''' <summary>
    ''' The constant name Merge4PU holds "GenerateProcessingUnits". That value is the label
    ''' "Generate Processing Units" with its spaces removed, so go by the value rather than the
    ''' constant name.
    ''' </summary>
    Public Const K_GPMerge4PU_NAME As String = "GenerateProcessingUnits"
    Public Const K_GPMerge4PU_DISPLAYNAME As String = "Generate Processing Units"

    ''' <summary>
    ''' Two more identifier and label pairs in which the identifier is the label without spaces:
    ''' "AssignRiverOrder" and "UpdateVectorData".
    ''' </summary>
    Public Const K_GPAssignRiverOrder_NAME As String = "AssignRiverOrder"
    Public Const K_GPAssignRiverOrder_DISPLAYNAME As String = "Assign River Order"
    Public Const K_GPUpdateVectorData_NAME As String = "UpdateVectorData"
    Public Const K_GPUpdateVectorData_DISPLAYNAME As String = "Update Vector Data"

    'Model Cross Section 
    Public Const K_GPTerrainProfile_NAME As String = "TerrainProfile"
    Public Const K_GPTerrainProfile_DISPLAYNAME As String = "Terrain Profile"
    ''' <summary>
    ''' The constant names say XLineThinning, the identifier is "ThinCrossSection" and the label is
    ''' "Thin Cross-Section" with a hyphen. Here the label is not just the identifier with spaces
    ''' added, so the two cannot be derived from each other.
    ''' </summary>
    Public Const K_GPXLineThinning_NAME As String = "ThinCrossSection"
    Public Const K_GPXLineThinning_DISPLAYNAME As String = "Thin Cross-Section"

    'Terrain Morphology
    Public Const K_GPPseudoNodeRemoving_NAME As String = "RemoveStreamPseudoNodes"
    ''' <summary>
    ''' The constant name reads PseudoNodeRemoving, while the identifier reorders the words as
    ''' "RemoveStreamPseudoNodes".
    ''' </summary>
    Public Const K_GPPseudoNodeRemoving_DISPLAYNAME As String = "Remove Stream Pseudo Nodes"

    ''' <summary>
    ''' "CreateAnalysisLine" follows the usual rule: the identifier is the label with its spaces
    ''' removed.
    ''' </summary>
    Public Const K_GPCreateAnalysisLine_NAME As String = "CreateAnalysisLine"
    Public Const K_GPCreateAnalysisLine_DISPLAYNAME As String = "Create Analysis Line"

    Public Const K_FORSS As String = "ForSS"

#Region "Hydraulic Modeling Tool"
    ''' <summary>
    ''' Three short keywords in Pascal case. Ordinary string equality, like the default Visual Basic
    ''' = comparison, is case-sensitive, so "START" would not equal K_START unless the comparison
    ''' ignores case.
    ''' </summary>
    Public Const K_START As String = "Start"
    Public Const K_END As String = "End"
    Public Const K_ALL As String = "All"
#End Region

    ''' <summary>
    ''' The value is the constant's own name without the K_ prefix, in upper case.
    ''' </summary>
    Public Const K_CUSTOPNAME As String = "CUSTOPNAME"

    ''' <summary>
    ''' Unlike the key-style constants around it, this value is a phrase with spaces and lower-case
    ''' words. An exact match must reproduce both the spaces and the casing.
    ''' </summary>
    Public Const K_PRISMBASEDVALUE As String = "PRISM based value"

    ''' <summary>
    ''' An upper-case "ACCUMULATE" does not equal the Pascal-case start of identifiers such as
    ''' "AccumulateShapes" under case-sensitive comparison.
    ''' </summary>
    Public Const K_ACCUMULATE As String = "ACCUMULATE"


    ''' <summary>
    ''' Shared fields exist once per application domain and are shared by every instance and every
    ''' thread. No locking appears in this class. Object references such as this geoprocessor are
    ''' Nothing until assigned.
    ''' </summary>
    Private Shared m_geoProcessor As IGeoProcessor
    ''' <summary>
    ''' Layer collection and progress manager references, also Shared and Nothing until assigned.
    ''' </summary>
    Private Shared m_apLayers As ApLayers
    Private Shared m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' IMxDocument and IMap are ArcGIS interfaces for a map document and a map. Keeping them Shared
    ''' means one document and one map reference serve the whole process.
    ''' </summary>
    Private Shared m_doc As IMxDocument
    Private Shared m_map As IMap

    ''' <summary>
    ''' The string fields start as Nothing until assigned, so code reading them first must allow for
    ''' Nothing.
    ''' </summary>
    Private Shared m_ahdFileName As String
    Private Shared m_vectorLocation As String
    Private Shared m_rasterLocation As String

    ''' <summary>
    ''' Two more name strings, also Nothing until set.
    ''' </summary>
    Private Shared m_ahConfigName As String
    Private Shared m_mapElementName As String

    ''' <summary>
    ''' A Boolean flag that starts False. Because it is Shared, setting it is seen by every instance
    ''' at once.
    ''' </summary>
    Private Shared m_ahGPToolsActive As Boolean

    ''' <summary>
    ''' A second Shared Boolean flag, also False until set.
    ''' </summary>
    Private Shared m_saveMXDWarning As Boolean

End Class
