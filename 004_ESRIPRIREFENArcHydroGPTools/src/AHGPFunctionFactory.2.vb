' Publishes the Arc Hydro tools to the ArcGIS geoprocessing framework as one COM-visible function
' factory, and builds each tool on request. Registering the assembly runs the shared register
' functions, which place the class ID in the function factory component category so that the
' framework can find the class. The framework then calls GetFunctionNames, which calls
' GetFunctionName once for each tool string and collects the name objects it returns. Each name
' object carries Name, Category, DisplayName, Description and a new factory. When a tool is
' needed, its Name is passed back to GetFunction, which creates a new tool object. None of the
' methods keeps fields or shared state, so they stay consistent only by using identical string
' keys.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing

''' <summary>
''' COM class for the Arc Hydro geoprocessing function factory. The first GUID is the class ID:
''' registerType.GUID reads it back when building the category registry key, so changing it
''' means registering the assembly again. The other two GUIDs are the interface and event IDs
''' that ComClass generates.
''' </summary>
<ComClass("e5ffa26b-1cba-4d5e-bec4-356358c99e3b", "06aeba19-a590-4773-8132-c645370e955c", "021eed68-634c-4789-88c3-6435ba8b61a9")> _
<ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHGPFunctionFactory")> _
Public Class AHGPFunctionFactory
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' COM registration runs this shared method when the assembly is registered, and
    ''' UnregisterFunction when it is unregistered. ComVisible(False) keeps both out of what COM
    ''' clients see on the class.
    ''' </summary>
    <ComRegisterFunction()> _
    <ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    ''' <summary>
    ''' Must undo exactly what RegisterFunction did. Both go through helpers that build the same
    ''' registry key.
    ''' </summary>
    <ComUnregisterFunction()> _
    <ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    ''' <summary>
    ''' Called only from RegisterFunction, with the Type that COM registration passes in. Only
    ''' registerType.GUID is read, so the key depends on the class ID in the ComClass attribute
    ''' alone. The ProgId, Alias and Name play no part in registration. There is no Try here, so an
    ''' exception from the category helper reaches the registration caller and is not swallowed.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The braces are doubled so that literal braces are written around the GUID, because
        ' Guid.ToString gives only the bare hyphenated form. With this class's GUID the key is
        ' HKEY_CLASSES_ROOT\CLSID\{e5ffa26b-1cba-4d5e-bec4-356358c99e3b}.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ' Putting the CLSID in the geoprocessing function factory component category is how
        ' ArcGIS finds this factory. Without it the class is COM-registered, but its tools are
        ' not picked up as a function factory.
        GPFunctionFactories.Register(regKey)
    End Sub
    ''' <summary>
    ''' Called only from UnregisterFunction. Like the registration helper, it reads only
    ''' registerType.GUID. If the class ID were changed between registering and unregistering, this
    ''' method would build the key for the new ID and leave the category entry under the old ID in
    ''' place.
    ''' </summary>
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        ' The key must be built exactly as in ArcGISCategoryRegistration, so that the entry
        ' removed here is the one added at registration.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ' This call removes only the component category entry, and nothing else is undone here. As
        ' at registration, there is no Try, so a failure from the helper reaches the
        ' unregistration caller.
        GPFunctionFactories.Unregister(regKey)
    End Sub

#End Region
#End Region


    ''' <summary>
    ''' The property has no setter and no backing field, so every instance of the factory reports
    ''' the same alias. That includes the separate instance GetFunctionName creates for each tool
    ''' name. Every name object therefore points back to a factory with this same identity.
    ''' </summary>
    ReadOnly Property [Alias]() As String Implements _
                    ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory.Alias
        Get
            ' This is the toolbox alias. Geoprocessing exposes each tool as Name_alias, for
            ' example FillSinks_archydro. Changing this string changes every tool's call name
            ' and breaks models and scripts that use the old one.
            Return "archydro"
        End Get
    End Property


    ''' <summary>
    ''' The identifier is built from ProgID text, not from the GUID in the ComClass attribute. A new
    ''' UID object is made on every read, so callers never share or change a cached identifier.
    ''' </summary>
    ReadOnly Property CLSID() As ESRI.ArcGIS.esriSystem.UID Implements _
                    ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory.CLSID
        Get
            ' If creating the UID throws, the exception is dropped and the getter ends without
            ' a Return, so it yields Nothing, the default for the property type.
            Try
                Dim uidresult As UID = New UIDClass
                ' UID.Value takes a ProgID as well as a braced GUID string. This text must
                ' stay identical to the ProgId attribute on the class, or the identifier
                ' points at nothing.
                uidresult.Value = "ESRI.PRIREFEN.ArcHydroGPTools.AHGPFunctionFactory"
                ' This line is reached only when the object was created and Value was accepted. If
                ' the UID object rejects the string, the assignment throws into the empty Catch,
                ' and the property also yields Nothing.
                Return uidresult
            Catch ex As Exception

            End Try
        End Get
    End Property


    ''' <summary>
    ''' Given the name of a GP Function, return the GP Function
    ''' </summary>
    ''' <param name="Name">The name of an GP Function name</param>
    ''' <returns>An IGPFunction</returns>
    ''' <remarks>Implements IGPFunctionFactory.GetFunction</remarks>
    Public Function GetFunction(ByVal Name As String) As ESRI.ArcGIS.Geoprocessing.IGPFunction Implements _
                    ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory.GetFunction

        ' The Try surrounds the whole Select, so its Catch is reached only by an exception thrown
        ' while a tool object is being constructed, because comparing strings cannot throw. Name
        ' is used exactly as given and is not trimmed. A Nothing Name compares as an empty string,
        ' matches no Case and ends in Case Else, so the result is Nothing.
        Try
            ' The first Case whose string equals Name wins, and comparison follows the file's
            ' Option Compare setting. Each call builds a new tool object, so no instance is
            ' shared between runs.
            Select Case Name
                ' Each Case string is the tool's public Name. It must equal the .Name set for
                ' the same tool in GetFunctionName and the string passed in GetFunctionNames,
                ' because that name is what comes back into this method when a tool is
                ' created. Models and scripts also refer to it. The class on the Return line
                ' can be renamed without touching any of these.
                Case "SetTargetLocations"
                    ' GetFunctionName files this key under Arc Hydro Setup, and GetFunctionNames
                    ' adds it first, so it heads the enumeration. A new AHSetTargetLocations is
                    ' created on every call, so two lookups with this name give two independent
                    ' tool objects.
                    Return New AHSetTargetLocations

                Case "SetBatchTargetLocations"
                    ' Matching is on the whole string. SetTargetLocations and
                    ' SetBatchTargetLocations therefore reach different classes, even though one
                    ' name contains most of the other. GetFunctionNames adds the batch key second.
                    Return New AHSetBatchTargetLocations

                Case "CreateArcHydroConfig"
                    ' The key ends in Config, while the class name ends in Configuration. Only the
                    ' shorter key is matched here, and only it is set as Name by the matching Case
                    ' in GetFunctionName.
                    Return New CreateArcHydroConfiguration

                Case "OpenArcHydroConfig"
                    ' As with the create tool, the key is OpenArcHydroConfig and the class is
                    ' OpenArcHydroConfiguration. Renaming the class touches only this line.
                    ' Renaming the key would also require the same edit in GetFunctionName and
                    ' GetFunctionNames.
                    Return New OpenArcHydroConfiguration

                Case "CreateTargetLocations"
                    ' The key is CreateTargetLocations, but the class created is
                    ' CreateArcHydroLocations. This is the last of the tools GetFunctionName files
                    ' under Arc Hydro Setup.
                    Return New CreateArcHydroLocations

                Case "CreateDrainageLineStructures"
                    ' GetFunctionName files this key under Terrain Preprocessing. GetFunctionNames
                    ' adds it directly after the Setup tools, so it opens that run of entries.
                    Return New AHCreateDrainageLineStructures

                Case "DEMReconditioning"
                    ' DEMReconditioning and the next key share a prefix, but each is matched as a
                    ' whole string. The stream grid variant therefore needs its full key to reach
                    ' its own class.
                    Return New AHDEMReconditioning

                Case "DEMReconditioningfromStreamGrid"
                    ' The key writes "from" in lowercase. Unless Option Compare Text is in effect,
                    ' letter case matters, so DEMReconditioningFromStreamGrid with a capital F
                    ' would reach Case Else and return Nothing.
                    Return New AHDEMReconditioningfromStreamGrid


                Case "FillSinks"
                    ' The key and class match after the AH prefix. GetFunctionName gives this tool
                    ' the display name Fill Sinks and the category Terrain Preprocessing, and
                    ' GetFunctionNames adds it right after the two DEM reconditioning tools.
                    Return New AHFillSinks

                Case "FlowDirection"
                    ' FlowDirection is also the start of FlowDirWithSinks and
                    ' FlowDirectionWithStreams. Whole-string matching keeps the three apart, and
                    ' each reaches its own class.
                    Return New AHFlowDirection

                Case "FlowDirWithSinks"
                    ' The tool name and class name differ here. Keep the string
                    ' FlowDirWithSinks, because it is the public Name.
                    Return New AHFDWithSinks

                Case "AdjustFlowDirectioninSinks"
                    ' This key spells "in" with a lowercase i, while the streams variant further
                    ' down spells it "In". Callers must use each spelling exactly as it appears
                    ' here, because the case of the letter can decide whether a match happens.
                    Return New AHAdjustFlowDirectioninSinks

                Case "AdjustFlowDirectioninLakes"
                    ' This is the lakes variant of the adjustment tool. It uses the same lowercase
                    ' "in" as the sinks key just above, and GetFunctionNames adds the two one
                    ' after the other.
                    Return New AHAdjustFlowDirectioninLakes

                Case "AssignStreamSlope"
                    ' AssignStreamSlope and BurnStreamSlope are separate keys with separate
                    ' classes. Both are filed under Terrain Preprocessing and added to the
                    ' enumeration as a pair.
                    Return New AHAssignStreamSlope

                Case "BurnStreamSlope"
                    ' The key matches its class after the AH prefix. In GetFunctionNames it is
                    ' added just before SinkPrescreen, where the run of sink tools begins.
                    Return New AHBurnStreamSlope

                Case "SinkPrescreen"
                    ' The key SinkPrescreen matches the class name after the AH prefix.
                    ' GetFunctionName shows the tool as Sink Prescreening, which is display text
                    ' only and is never matched.
                    Return New AHSinkPrescreen

                Case "SinkEvaluation"
                    ' The key and class differ here, because SinkEvaluation creates AHSinkEval.
                    ' Shortening the key to match the class would break the link with
                    ' GetFunctionName, which still sets Name to SinkEvaluation.
                    Return New AHSinkEval

                Case "DepressionEvaluation"
                    ' DepressionEvaluation is a key of its own, separate from SinkEvaluation, and
                    ' it reaches a different class. Both are filed under Terrain Preprocessing.
                    Return New AHDepressionEvaluation

                Case "SinkSelection"
                    ' GetFunctionNames adds SinkSelection after DepressionEvaluation and before
                    ' LevelDEM, which closes the group of sink tools in the enumeration.
                    Return New AHSinkSelection

                Case "FlowAccumulation"
                    ' The order of Cases here differs from the enumeration order, because
                    ' GetFunctionNames adds FlowAccumulation after DrainagePointProcessing.
                    ' Neither order affects the other, since this Select only looks for a matching
                    ' string.
                    Return New AHFlowAccumulation

                Case "StreamDefinition"
                    ' StreamDefinition and StreamSegmentation are added together in
                    ' GetFunctionNames, right after FlowAccumulation. Both are filed under Terrain
                    ' Preprocessing.
                    Return New AHStreamDefinition

                Case "StreamSegmentation"
                    ' This is not the same key as StreamSegmentationFromDrainageLine further down,
                    ' which creates AHStreamSegFromDrainageLine. The shorter key reaches
                    ' AHStreamSegmentation.
                    Return New AHStreamSegmentation

                Case "DrainageLineProcessing"
                    ' DrainageLineProcessing and DrainageLineFromStream are two keys that reach
                    ' two classes. GetFunctionNames adds this one after StreamSegmentation.
                    Return New AHDrainageLineProcessing

                Case "CatchmentGridDelineation"
                    ' The key keeps the word Grid and the class does not, so
                    ' CatchmentGridDelineation creates AHCatchmentDelineation. GetFunctionName
                    ' shows the tool as Catchment Grid Delineation.
                    Return New AHCatchmentDelineation

                Case "CatchmentPolyProcessing"
                    ' GetFunctionName spells Poly out as Polygon only in the display name and
                    ' description. The key that has to match stays CatchmentPolyProcessing.
                    Return New AHCatchmentPolyProcessing

                Case "AdjointCatchment"
                    ' AdjointCatchment and GlobalAdjointCatchmentProcessing are separate keys. The
                    ' global key reaches AHAdjCatchmentGlobal a few Cases below, after
                    ' AccumulateShapes.
                    Return New AHAdjointCatchment

                Case "AccumulateShapes"
                    ' The tool is filed under Terrain Preprocessing. GetFunctionNames adds it
                    ' between AdjointCatchment and GlobalAdjointCatchmentProcessing.
                    Return New AHAccumulateShapes

                Case "GlobalAdjointCatchmentProcessing"
                    ' The class name AHAdjCatchmentGlobal shortens and reorders the words of the
                    ' key. Only the key GlobalAdjointCatchmentProcessing is matched, and
                    ' GetFunctionName sets it as Name.
                    Return New AHAdjCatchmentGlobal

                Case "LevelDEM"
                    ' GetFunctionNames adds LevelDEM right after SinkSelection, ahead of the
                    ' drainage-line tools, even though this Case sits among the catchment tools.
                    Return New AHLevelDEM

                Case "CombineStreamLinkAndSinkLink"
                    ' The tool is filed under Terrain Preprocessing, and GetFunctionName shows it
                    ' as Combine Stream Link and Sink Link. The key keeps StreamLink and SinkLink
                    ' as single words.
                    Return New AHCombineStreamLinkAndSinkLink

                Case "DrainagePointProcessing"
                    ' This is the last key before the batch tools. Its name object puts it in
                    ' Terrain Preprocessing, and GetFunctionNames adds it just before
                    ' FlowAccumulation.
                    Return New AHDrainagePointProcessing

                Case "BatchDendriticTerrainPrepro"
                    ' BatchDendriticTerrainPrepro creates AHGlobalBatchProcessing. The string,
                    ' not the class name, is what GetFunctionName and saved models match on.
                    Return New AHGlobalBatchProcessing

                Case "BatchProcessing"
                    Return Nothing ' no class of this tool stands in the part

                Case "DrainageLineFromStream"
                    ' The key and class match after the AH prefix. This is a different key from
                    ' DrainageLineProcessing, and each reaches its own class.
                    Return New AHDrainageLineFromStream
                Case "StreamSegmentationFromDrainageLine"
                    ' The class shortens Segmentation to Seg. The full key
                    ' StreamSegmentationFromDrainageLine is what GetFunctionName sets as Name and
                    ' what callers must pass.
                    Return New AHStreamSegFromDrainageLine

                Case "RiverLineCleanUp"
                    ' Both the key and the class write CleanUp with a capital U. GetFunctionName
                    ' shows the tool as River Line Cleanup, and the display text is never matched.
                    Return New AHRiverLineCleanUp

                Case "AdjustFlowDirectionInStreams"
                    ' The key has a capital "In", while the class AHAdjustFlowDirectioninStreams
                    ' uses a lowercase one. The key's spelling is the one callers must use, and it
                    ' differs from the sinks and lakes keys above.
                    Return New AHAdjustFlowDirectioninStreams

                Case "FlowDirectionWithStreams"
                    ' This is a different key from FlowDirection. GetFunctionName files it under
                    ' Terrain Preprocessing with the display name Flow Direction with Streams.
                    Return New AHFlowDirectionWithStreams

                Case "BuildWalls"
                    ' The tool is filed under Terrain Preprocessing and added to the enumeration
                    ' directly after FlowDirectionWithStreams.
                    Return New AHBuildWalls

                Case "LongestFlowPathForCatchments"
                    ' The key capitalizes For, while the class AHLongestFlowPathforCatchments does
                    ' not. The spelling of the key is what GetFunctionName and callers depend on.
                    Return New AHLongestFlowPathforCatchments

                Case "LongestFlowPathForAdjointCatchments"
                    ' This is the adjoint-catchment variant of the tool above, and its key also
                    ' capitalizes For. The Watershed Processing longest flow path keys further
                    ' down are separate keys.
                    Return New AHLongestFlowPathforAdjointCatchments

                Case "Slope"
                    ' The key Slope is short and general. Whole-string matching still keeps it
                    ' from colliding with AssignStreamSlope or BurnStreamSlope.
                    Return New AHSlope

                Case "ExtendLines"
                    ' GetFunctionNames adds ExtendLines as the last Terrain Preprocessing entry
                    ' before the two batch workflow entries.
                    Return New AHExtendLines

                Case "GlobalAdjointCatchmentProcessing"
                    Return New AHAdjCatchmentGlobal

                Case "AssignHydroID"
                    ' This begins the keys that GetFunctionName files under Attribute Tools.
                    ' HydroID is written with a capital ID, and that spelling is part of the key.
                    Return New AHAssignHydroID

                Case "AssignUniqueID"
                    ' AssignUniqueID is a separate key from AssignHydroID, and each creates its
                    ' own class. GetFunctionNames adds them one after the other.
                    Return New AHAssignUniqueID

                Case "AccumulateAttributes"
                    ' AccumulateAttributes is matched as a whole string. It does not reach the
                    ' multiple-attributes class below, even though that key begins with the same
                    ' words.
                    Return New AHAccumulateAttributes

                Case "AccumulateMultipleAttributes"
                    ' This is the multiple-attribute variant. It is filed under Attribute Tools
                    ' like its neighbours and added to the enumeration after AccumulateAttributes.
                    Return New AHAccumulateMultipleAttributes

                Case "AccumulateLocalParameters"
                    ' The key and class match after the AH prefix. GetFunctionNames adds this tool
                    ' just before FindNextDownstreamLine.
                    Return New AHAccumulateLocalParameters

                Case "FindNextDownstreamLine"
                    ' The key FindNextDownstreamLine creates AHNextDownID. Renaming the class
                    ' needs only this line, while the key must stay as GetFunctionName and
                    ' GetFunctionNames spell it.
                    Return New AHNextDownID

                Case "GenerateFNodeTNode"
                    ' FNodeTNode in the key is shown in GetFunctionName as From/To Node. Only the
                    ' compact form is matched here.
                    Return New AHGenerateFNodeTNode

                Case "CalculateLengthDownstreamForEdges"
                    ' The Edges and Junctions length keys differ only in their last word. Each is
                    ' matched whole and reaches its own class.
                    Return New AHCalculateLengthDownstreamforEdges

                Case "CalculateLengthDownstreamForJunctions"
                    ' This is the junctions counterpart of the key above. GetFunctionNames adds
                    ' the two together, followed by FindNextDownstreamJunction.
                    Return New AHCalculateLengthDownstreamforJunctions

                Case "FindNextDownstreamJunction"
                    ' FindNextDownstreamJunction and FindNextDownstreamLine are separate keys. The
                    ' line tool creates AHNextDownID, while this one creates a class named after
                    ' its key.
                    Return New AHFindNextDownstreamJunction

                Case "StoreAreaOutletsbyNextDownArea"
                    ' The three StoreAreaOutlets keys write "by" in lowercase. Unless Option
                    ' Compare Text is in effect, a caller that writes "By" reaches Case Else.
                    Return New AHStoreAreaOutletsbyNextDownArea

                Case "StoreAreaOutletsbyDrainagePoint"
                    ' GetFunctionName shows this tool as Store Area Outlets by Drainage Point
                    ' Proximity. The word Proximity appears only in that display text, not in the
                    ' key.
                    Return New AHStoreAreaOutletsbyDrainagePoint

                Case "StoreAreaOutletsbyJunctionIntersect"
                    ' This is the third of the StoreAreaOutlets keys. It is filed under Attribute
                    ' Tools and added last of the three.
                    Return New AHStoreAreaOutletsbyJunctionIntersect

                Case "ComputeGlobalParameters"
                    ' ComputeGlobalParameters creates AHComputeGlobalParams, whose name shortens
                    ' Parameters. The Streamstats global parameters key below is a separate key
                    ' with its own class.
                    Return New AHComputeGlobalParams

                Case "ComputeSubwatershedParameters"
                    ' The tool is filed under Attribute Tools. GetFunctionNames adds it right
                    ' after ComputeGlobalParameters.
                    Return New AHComputeSubwatershedParameters

                Case "ComputeLineSegmentParameters"
                    ' ComputeLineSegmentParameters and ComputeLineParameters share most of their
                    ' text, but each is matched whole and reaches its own class.
                    Return New AHComputeLineSegmentParameters

                Case "ComputeLineParameters"
                    ' This key is shorter than the segment variant above it, and a caller passing
                    ' either one gets only the class for that exact string.
                    Return New AHComputeLineParameters

                Case "ComputePointParameters"
                    ' This is the point variant of the parameter tools. It is filed under
                    ' Attribute Tools, and GetFunctionNames adds it after ComputeLineParameters.
                    Return New AHComputePointParameters

                Case "AssignRiverOrder"
                    ' AssignRiverOrder is the last tool GetFunctionName files under Attribute
                    ' Tools. In the enumeration the Utility tools follow it.
                    Return New AHAssignRiverOrder

                Case "CreateThiessenPolygons"
                    ' The key is plural, CreateThiessenPolygons, while the class AHThiessenPolygon
                    ' is singular. GetFunctionName files the tool under Utility.
                    Return New AHThiessenPolygon

                Case "IntersectAreas"
                    ' IntersectAreas creates AHIntersect. The tool is filed under Utility and
                    ' added between CreateThiessenPolygons and WeightedAverage.
                    Return New AHIntersect

                Case "WeightedAverage"
                    ' WeightedAverage creates AHTransferValue. The tool name is the key, so
                    ' the class can change without renaming the tool.
                    Return New AHTransferValue

                Case "GenerateProcessingUnits"
                    ' The key and class match after the AH prefix. GetFunctionName files the tool
                    ' under Utility.
                    Return New AHGenerateProcessingUnits

                Case "UpdateVectorData"
                    ' The tool is filed under Utility. GetFunctionNames adds it directly after
                    ' GenerateProcessingUnits.
                    Return New AHUpdateVectorData

                Case "TerrainProfile"
                    ' TerrainProfile is filed under Utility, and GetFunctionNames adds it just
                    ' before StreamQC.
                    Return New AHTerrainProfile

                Case "CreateUnitPatchByNearNeighborMethod"
                    ' The two unit patch keys differ only in the method name at the end. Each is
                    ' matched whole, and both are filed under Utility.
                    Return New AHCreateUnitPatchByNearNeighborMethod

                Case "CreateUnitPatchByStencilMethod"
                    ' This is the stencil variant. Unlike most tools, its GetFunctionName
                    ' Description carries no Arc Hydro prefix, which changes only the text users
                    ' read.
                    Return New AHCreateUnitPatchByStencilMethod

                Case "StreamQC"
                    ' GetFunctionName files StreamQC under Terrain Preprocessing, although this
                    ' Case sits among the utility keys.
                    Return New AHStreamQC

                Case "RemoveStreamPseudoNodes"
                    ' RemoveStreamPseudoNodes creates AHPseudoNodeRemoving. GetFunctionName files
                    ' the tool under Watershed Processing.
                    Return New AHPseudoNodeRemoving

                Case "CreateAnalysisLine"
                    ' CreateAnalysisLine is filed under Watershed Processing. GetFunctionNames
                    ' adds it right after RemoveStreamPseudoNodes.
                    Return New AHCreateAnalysisLine

                Case "ThinCrossSection"
                    ' ThinCrossSection creates AHXLineThinning. GetFunctionName files the tool
                    ' under H&H Modeling with the display name Thin Cross-Section.
                    Return New AHXLineThinning

                    'GARNEMEX-HMS tools
                Case "CreateGreenAmptParamRasters"
                    ' The class AHGreenAmptParamRasters drops the verb Create from the key. This
                    ' key and the Green-Ampt keys that follow are filed under H&H Modeling.
                    Return New AHGreenAmptParamRasters

                Case "ComputeGreenAmptParameters"
                    ' ComputeGreenAmptParameters creates AHComputeGreenAmptParams. The key spells
                    ' out Parameters, while the class shortens it.
                    Return New AHComputeGreenAmptParams

                Case "ComputeGreenAmptExcessRain"
                    ' The key names excess rain, while the class is AHGreenAmptCalculation. Only
                    ' the key ComputeGreenAmptExcessRain is matched.
                    Return New AHGreenAmptCalculation

                Case "ExportToICPRGAParams"
                    ' ExportToICPRGAParams creates AHExportToICPRGASubbasin. GetFunctionName shows
                    ' the tool as Export to ICPR Green and Ampt Parameters.
                    Return New AHExportToICPRGASubbasin

                Case "ExportToICPRGARainfallExcess"
                    ' ExportToICPRGARainfallExcess creates AHExportToICPRSCS. The key, not the
                    ' class name, decides the match, and it is filed under H&H Modeling.
                    Return New AHExportToICPRSCS

                Case "AccumulateIncrementalTimeSeries"
                    ' AccumulateIncrementalTimeSeries creates AHAccumulateSCurve. GetFunctionNames
                    ' adds it last of the six Green-Ampt and ICPR tools.
                    Return New AHAccumulateSCurve

                Case "ExportToXML"
                    ' The three XML exchange keys reach classes named AHXMLExchange followed by
                    ' Export, Transform or Import. GetFunctionName files all three under GIS Data
                    ' Exchange.
                    Return New AHXMLExchangeExport

                Case "TransformXML"
                    ' TransformXML creates AHXMLExchangeTransform. It sits between the export and
                    ' import keys both here and in the enumeration.
                    Return New AHXMLExchangeTransform

                Case "ImportFromXML"
                    ' ImportFromXML creates AHXMLExchangeImport. Its display name in
                    ' GetFunctionName is Import from XML.
                    Return New AHXMLExchangeImport

                Case "ExportToolParameters"
                    ' ExportToolParameters creates AHExportToolParams. The tool is filed under GIS
                    ' Data Exchange with the XML tools.
                    Return New AHExportToolParams

                Case "MapToExcel"
                    ' MapToExcel and ExcelToMap are separate keys for the two directions. Both are
                    ' filed under GIS Data Exchange.
                    Return New AHMapToExcel

                Case "ExcelToMap"
                    ' ExcelToMap is the last GIS Data Exchange key. GetFunctionNames adds it just
                    ' before the TR-55 tools.
                    Return New AHExcelToMap

                Case "DrainageBoundaryDefinition"
                    ' This begins the keys that GetFunctionName files under Terrain Morphology.
                    ' Each Description there carries a Terrain Morphology prefix.
                    Return New AHDrainageBoundaryDefinition

                Case "DrainageBoundaryDirection"
                    ' DrainageBoundaryDirection and DrainageBoundaryDefinition share a prefix but
                    ' are matched whole. GetFunctionNames adds them one after the other.
                    Return New AHDrainageBoundaryDirection

                Case "CrossSectionDirection"
                    ' CrossSectionDirection is filed under Terrain Morphology. In the enumeration
                    ' it comes after DrainageConnectivityCharacterization rather than directly
                    ' after the boundary tools.
                    Return New AHCrossSectionDirection

                Case "DrainageAreaCharacterization"
                    ' The characterization keys below all end in Characterization. Each is matched
                    ' whole and reaches its own class.
                    Return New AHDrainageAreaCharacterization

                Case "ElevationWidthAreaCharacterization"
                    ' GetFunctionName shows this tool as Elevation-Width-Area Characterization.
                    ' The hyphens appear only in that display text and never in the key.
                    Return New AHElevationWidthAreaCharacterization

                Case "StationElevationCharacterization"
                    ' The display name is Station-Elevation Characterization, while the key keeps
                    ' the compact form StationElevationCharacterization.
                    Return New AHStationElevationCharacterization

                Case "DrainageBoundarySmoothing"
                    ' DrainageBoundarySmoothing is filed under Terrain Morphology.
                    ' GetFunctionNames adds it after the characterization tools.
                    Return New AHDrainageBoundarySmoothing

                Case "DrainageConnectivityCharacterization"
                    ' In the enumeration this key is added third among the Terrain Morphology
                    ' tools, before CrossSectionDirection, although it comes later in this Select.
                    Return New AHDrainageConnectivityCharacterization

                Case "ConnectControlStructureJunctions"
                    ' ConnectControlStructureJunctions and ConnectHydroJunctions are separate
                    ' keys. Both are filed under Terrain Morphology.
                    Return New AHConnectControlStructureJunctions

                Case "ConnectHydroJunctions"
                    ' GetFunctionName shows this tool as Connect HydroJunctions, with
                    ' HydroJunctions written as one word. The key matches the class after the AH
                    ' prefix.
                    Return New AHConnectHydroJunctions

                Case "SinkIdentificationByHEP"
                    ' The key ends in ByHEP with a capital B, and callers must pass it that way
                    ' unless Option Compare Text is in effect.
                    Return New AHSinkIdentificationByHEP

                Case "DefineOverlandPreferentialNodeLink"
                    ' DefineOverlandPreferentialNodeLink and UpdatePreferentialNodeLink, further
                    ' down, both end in Schema in their display names, but only their keys are
                    ' matched.
                    Return New AHDefineOverlandPreferentialNodeLink

                Case "AddLinearStructureHydroEdgesToPreferentialLink"
                    ' The key mentions HydroEdges, while the class
                    ' AHAddLinearStructureToPreferentialLink leaves that word out. The key is the
                    ' contract.
                    Return New AHAddLinearStructureToPreferentialLink

                Case "AddPointStructureHydroEdgesToPreferentialLink"
                    ' This is the point-structure counterpart of the linear key above. Its class
                    ' likewise leaves out HydroEdges.
                    Return New AHAddPointStructureToPreferentialLink

                Case "FlipPreferentialPath"
                    ' FlipPreferentialPath is filed under Terrain Morphology. GetFunctionNames
                    ' adds it after the two structure tools.
                    Return New AHFlipPreferentialPath

                Case "SelectUpstreamCatchmentsUsingPreferentialLink"
                    ' The class AHSelectUpstreamCatchmentsUsingPrefLink shortens Preferential to
                    ' Pref. The full key is what GetFunctionName sets as Name.
                    Return New AHSelectUpstreamCatchmentsUsingPrefLink

                Case "GroupSelectedCatchments"
                    ' GroupSelectedCatchments and UngroupSelectedCatchments are separate keys.
                    ' Both are filed under Terrain Morphology and added as a pair.
                    Return New AHGroupSelectedCatchments

                Case "UngroupSelectedCatchments"
                    ' The class AHUngroupSelectedcatchments uses a lowercase c. The key
                    ' UngroupSelectedCatchments is the spelling that must match.
                    Return New AHUngroupSelectedcatchments

                Case "GenerateGroupBasin"
                    ' The GenerateGroup keys differ only in their last word, Basin, Junction or
                    ' Link. Each reaches its own class.
                    Return New AHGenerateGroupBasin

                Case "GenerateGroupJunction"
                    ' GenerateGroupJunction is added to the enumeration between GenerateGroupBasin
                    ' and GroupTerrainProcessing.
                    Return New AHGenerateGroupJunction

                Case "GroupTerrainProcessing"
                    ' GroupTerrainProcessing is filed under Terrain Morphology and not under
                    ' Terrain Preprocessing, because its Category string in GetFunctionName says
                    ' so.
                    Return New AHGroupTerrainProcessing

                Case "GenerateGroupLink"
                    ' GenerateGroupLink is the last of the GenerateGroup keys. It is added just
                    ' before UpdatePreferentialNodeLink.
                    Return New AHGenerateGroupLink

                Case "UpdatePreferentialNodeLink"
                    ' UpdatePreferentialNodeLink creates AHUpdateOverlandPreferentialNodeLink. The
                    ' word Overland is in the class name but not in the key.
                    Return New AHUpdateOverlandPreferentialNodeLink

                Case "RemoveDuplicateTerminalSinksfromGroupBasin"
                    ' The key writes "from" in lowercase inside
                    ' RemoveDuplicateTerminalSinksfromGroupBasin. Unless Option Compare Text is in
                    ' effect, letter case matters when matching it.
                    Return New AHRemoveDuplicateTerminalSinksfromGroupBasin

                Case "ModifyTerminalSinkinGroupBasin"
                    ' The key writes "in" in lowercase inside ModifyTerminalSinkinGroupBasin.
                    ' GetFunctionNames adds this tool after the remove-duplicates tool.
                    Return New AHModifyTerminalSinkinGroupBasin

                Case "GenerateTR55ZoneGrid"
                    ' GenerateTR55ZoneGrid is filed under H&H Modeling, and GetFunctionNames adds
                    ' it first among those tools.
                    Return New AHGenerateTR55ZoneGrid

                Case "DefineTR55ZonesforLongestFlowPath"
                    ' DefineTR55ZonesforLongestFlowPath creates
                    ' AHGenerateTR55ZoneGridusingLongestFlowPath. The key and class share little
                    ' text, so this line is the only link between them.
                    Return New AHGenerateTR55ZoneGridusingLongestFlowPath

                Case "SetFlowDirectionUsingPreferentialLink"
                    ' This tool is filed under Terrain Morphology. GetFunctionNames adds it last
                    ' among those tools, even though it comes earlier in this Select.
                    Return New AHSetFlowDirectionUsingPreferentialLink

                Case "RunHMS"
                    ' RunHMS and RunRAS are short keys, and each is matched whole and reaches its
                    ' own class. Both are filed under H&H Modeling.
                    Return New AHRunHMS

                Case "RunRAS"
                    ' RunRAS is added to the enumeration right after RunHMS and before SDFToXML.
                    Return New AHRunRAS

                Case "SDFToXML"
                    ' SDFToXML is filed under H&H Modeling, not GIS Data Exchange, because of its
                    ' Category string in GetFunctionName.
                    Return New AHSDFToXML

                Case "ComputeTimeofConcentration"
                    ' ComputeTimeofConcentration writes "of" in lowercase. The longest-flow-path
                    ' variant below starts with the same text but is a different key.
                    Return New AHComputeTimeofConcentration

                Case "ComputeTimeofConcentrationforLongestFlowPath"
                    ' This is the longest-flow-path variant. It is matched whole and reaches its
                    ' own class.
                    Return New AHComputeTimeofConcentrationforLongestFlowPath

                Case "ComputeTtPreferentialLink"
                    ' ComputeTtPreferentialLink creates AHComputeTtForPreferentialLink. The class
                    ' inserts For, but the key does not.
                    Return New AHComputeTtForPreferentialLink

                Case "ComputeTcGroupBasin"
                    ' ComputeTcGroupBasin creates AHComputeTcForGroupBasins, whose name is plural
                    ' and inserts For. Only the key is matched.
                    Return New AHComputeTcForGroupBasins

                Case "UpdateRASFlow"
                    ' The key UpdateRASFlow is what callers and GetFunctionName use. The class
                    ' name on the Return line is written AHUpateRASFlow, exactly as it stands.
                    Return New AHUpateRASFlow

                Case "ExportToDSS"
                    ' ExportToDSS and ImportFromDSS are separate keys for the two directions. Both
                    ' are filed under H&H Modeling.
                    Return New AHExportToDSS

                Case "ImportFromDSS"
                    ' ImportFromDSS is the last of the H&H Modeling tools added in that run of the
                    ' enumeration, before ComputeFlows.
                    Return New AHImportFromDSS

                Case "ThinCrossSection"
                    Return New AHXLineThinning

                Case "ComputeFlows"
                    ' ComputeFlows and RecomputeFlows are separate keys and reach separate
                    ' classes. Both are filed under H&H Modeling.
                    Return New AHComputeFlows

                Case "RecomputeFlows"
                    ' RecomputeFlows is added to the enumeration right after ComputeFlows.
                    Return New AHRecomputeFlows

                Case "EditComputedParameters"
                    ' EditComputedParameters is filed under H&H Modeling, and its key matches its
                    ' class after the AH prefix.
                    Return New AHEditComputedParameters

                Case "TraceFromOutlet"
                    ' TraceFromOutlet is the last of the four flow tools added together in
                    ' GetFunctionNames.
                    Return New AHTraceFromOutlet

                Case "StreamstatsGlobalWatershedDelineation"
                    ' The Streamstats keys all begin with Streamstats, which makes them distinct
                    ' from similar non-Streamstats tools such as BatchGlobalWatershedDelineation.
                    Return New AHStreamstatsGlobalWatershedDelineation

                Case "StreamstatsGlobalParameters"
                    ' StreamstatsGlobalParameters creates AHStreamstatsComputeGlobalParams. It is
                    ' a different key from ComputeGlobalParameters and reaches a different class.
                    Return New AHStreamstatsComputeGlobalParams

                Case "StreamstatsGlobalParametersServer"
                    ' The Server variant is its own key. Its class,
                    ' AHStreamstatsComputeGlobalParamsServer, adds Server in the same position.
                    Return New AHStreamstatsComputeGlobalParamsServer

                Case "StreamstatsEditParametersandRecomputeFlows"
                    ' The key writes "and" in lowercase.
                    ' StreamstatsEditParametersandRecomputeFlows must be passed with exactly that
                    ' spelling unless Option Compare Text is in effect.
                    Return New AHStreamstatsEditParametersandRecomputeFlows

                Case "StreamstatsComputeStreamgageFlows"
                    ' StreamstatsComputeStreamgageFlows creates AHStreamstatsComputeGageFlows,
                    ' whose name shortens Streamgage to Gage.
                    Return New AHStreamstatsComputeGageFlows

                Case "StreamstatsRecomputeStreamgageFlows"
                    ' This is the recompute counterpart of the key above. Its class shortens
                    ' Streamgage to Gage in the same way.
                    Return New AHStreamstatsRecomputeGageFlows

                Case "StreamstatsDoNHDTrace"
                    ' StreamstatsDoNHDTrace is filed under H&H Modeling like the other Streamstats
                    ' tools, and its display name keeps the Streamstats prefix.
                    Return New AHStreamstatsDoNHDTrace

                Case "StreamstatsFindNetworkPath"
                    ' StreamstatsFindNetworkPath is added to the enumeration between the NHD trace
                    ' and trace-to-network tools.
                    Return New AHStreamstatsFindNetworkPath

                Case "StreamstatsTracetoNetwork"
                    ' The key writes "Traceto" with a lowercase t, while the class
                    ' AHStreamstatsTraceToNetwork uses a capital. The key's spelling is what must
                    ' match.
                    Return New AHStreamstatsTraceToNetwork

                Case "StreamstatsFlowPathTrace"
                    ' StreamstatsFlowPathTrace and StreamstatsCreate3DLine are the last two
                    ' Streamstats keys in the enumeration.
                    Return New AHStreamstatsFlowPathTrace

                Case "StreamstatsCreate3DLine"
                    ' StreamstatsCreate3DLine is a different key from Construct3DLine in Watershed
                    ' Processing, and each reaches its own class.
                    Return New AHStreamstatsCreate3DLine

                Case "HydroNetworkGeneration"
                    ' HydroNetworkGeneration is filed under Network Tools. GetFunctionNames adds
                    ' it on its own, after the Terrain Morphology tools.
                    Return New AHHydroNetworkGeneration

                Case "NodeLinkSchemaGeneration"
                    ' NodeLinkSchemaGeneration opens the last three Network Tools entries in the
                    ' enumeration.
                    Return New AHNodeLinkSchemaGeneration

                Case "SetFlowDirection"
                    ' SetFlowDirection is a different key from
                    ' SetFlowDirectionUsingPreferentialLink, which is filed under Terrain
                    ' Morphology.
                    Return New AHSetFlowDirection

                Case "StoreFlowDirection"
                    ' StoreFlowDirection is the last Network Tools key. GetFunctionNames adds the
                    ' Watershed Processing tools after it.
                    Return New AHStoreFlowDirection

                Case "WatershedDelineation"
                    ' WatershedDelineation is filed under Watershed Processing, and the batch keys
                    ' that follow are matched separately.
                    Return New AHWatershedDelineation

                Case "BatchWatershedDelineation"
                    ' The batch delineation keys share a prefix but are matched whole.
                    ' BatchWatershedDelineation does not reach the polygon or subwatershed
                    ' classes.
                    Return New AHBatchWatershedDelineation

                Case "BatchSubwatershedDelineation"
                    ' BatchSubwatershedDelineation is added to the enumeration right after
                    ' BatchWatershedDelineation.
                    Return New AHBatchSubwatershedDelineation

                Case "BatchGlobalWatershedDelineation"
                    ' BatchGlobalWatershedDelineation is filed under Watershed Processing. The
                    ' Streamstats global delineation key is separate from it.
                    Return New AHBatchGlobalWatershedDelineation

                Case "BatchWatershedDelineationForPolygons"
                    ' The key capitalizes For, while the class
                    ' AHBatchWatershedDelineationforPolygons does not. The key is the spelling
                    ' callers use.
                    Return New AHBatchWatershedDelineationforPolygons

                Case "DelineateFromMultipleInletsAndOutlets"
                    ' The key capitalizes From and And, while the class
                    ' AHDelineatefromMultipleInletsandOutlets writes them in lowercase. Only the
                    ' key is matched.
                    Return New AHDelineatefromMultipleInletsandOutlets

                Case "DrainageAreaCentroid"
                    ' DrainageAreaCentroid is filed under Watershed Processing, and it is a
                    ' separate key from DrainageAreaCharacterization.
                    Return New AHDrainageAreaCentroid

                Case "LongestFlowPath"
                    ' LongestFlowPath is matched whole. It does not reach the watershed,
                    ' subwatershed or catchment variants, each of which has its own key.
                    Return New AHLongestFlowPath

                Case "LongestFlowPathForWatersheds"
                    ' The key capitalizes For. GetFunctionNames adds it right after
                    ' LongestFlowPath.
                    Return New AHLongestFlowPathforWatersheds

                Case "LongestFlowPathForSubwatersheds"
                    ' This is the subwatershed variant of the longest flow path tool. It is filed
                    ' under Watershed Processing like the two keys above.
                    Return New AHLongestFlowPathforSubwatersheds

                Case "MainFlowPath"
                    ' MainFlowPath is added to the enumeration after the three longest flow path
                    ' tools.
                    Return New AHMainFlowPath

                Case "Construct3DLine"
                    ' Construct3DLine and Smooth3DLine are separate keys. Both are filed under
                    ' Watershed Processing.
                    Return New AHConstruct3DLine

                Case "Smooth3DLine"
                    ' Smooth3DLine is added to the enumeration right after Construct3DLine.
                    Return New AHSmooth3DLine

                Case "FlowPathParametersFrom2DLine"
                    ' FlowPathParametersFrom2DLine and FlowPathParametersFrom3DLine differ by a
                    ' single digit. Whole-string matching keeps them apart.
                    Return New AHFlowPathParametersFrom2DLine

                Case "FlowPathParametersFrom3DLine"
                    ' This is the 3D line variant, and GetFunctionNames adds it last among the
                    ' Watershed Processing tools.
                    Return New AHFlowPathParametersFrom3DLine

                Case "GenerateFlowPath"
                    ' GenerateFlowPath is filed under Point Characterization, which is a different
                    ' toolset from the Watershed Processing flow path tools.
                    Return New AHGenerateFlowPath

                Case "SnapPoint"
                    ' SnapPoint is the last key in this Select and the last tool added by
                    ' GetFunctionNames.
                    Return New AHSnapPoint

                Case Else
                    ' An unknown name returns Nothing rather than throwing, so the caller sees
                    ' no tool instead of an error.
                    Return Nothing
            End Select

        Catch ex As Exception
            ' A tool constructor that throws is caught here and also yields Nothing. The
            ' caller cannot tell a tool that failed to build from an unknown name, and the
            ' exception is not reported.
            Return Nothing
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Builds the toolbox entry for one tool. Name is the key fed back to GetFunction, Category
    ''' is the toolset the tool is filed under, DisplayName is the label users see, and Factory
    ''' is where the framework goes to create the tool. Returns Nothing when no Case matches or
    ''' when anything throws.
    ''' </summary>
    Public Function GetFunctionName(ByVal Name As String) As ESRI.ArcGIS.Geodatabase.IGPName Implements _
                    ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory.GetFunctionName
        ' The Try covers creating the factory and the name object as well as setting their
        ' properties. A failure in any of these returns Nothing through the Catch below.
        Try
            ' A new factory is made on every call and stored as the returned name's Factory.
            ' The class has no fields, so any instance creates the same tools as any other.
            Dim myFactory As IGPFunctionFactory = New AHGPFunctionFactory
            ' One name object is created per call and at most one Case fills it, so every
            ' returned IGPName is a separate object.
            Dim myFunctionName As IGPFunctionName = New GPFunctionName
            ' The variable is declared as the interface the method returns. Each matching Case
            ' points it at the one GPFunctionName created above, so the object that gets
            ' configured is the object that is returned.
            Dim myGPName As IGPName = Nothing


            ' Matching follows the same rule as in GetFunction: whole string, first equal Case
            ' wins. Each Case sets the same five properties, and Factory is what links the
            ' returned name back to GetFunction.
            Select Case Name
                Case "SetTargetLocations"
                    ' The GPFunctionName is viewed through IGPName to set the common name
                    ' properties. The same object is returned, not a copy made by the cast.
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "SetTargetLocations"
                        ' Category text is the toolset name. Tools with exactly the same
                        ' Category string are grouped together, so a spelling or spacing
                        ' difference puts a tool in a toolset of its own.
                        .Category = "Arc Hydro Setup"
                        ' Description is free text. The Setup tools end theirs in "function" on
                        ' some entries and not on others, which has no effect on matching.
                        .Description = "Arc Hydro Set Target Locations function"
                        ' DisplayName and Description can change freely. Name cannot, because
                        ' GetFunction, GetFunctionNames and saved models all match on it.
                        .DisplayName = "Set Target Locations"
                        .Factory = myFactory
                    End With

                ' SetBatchTargetLocations is filed under Arc Hydro Setup like its single-location
                ' counterpart. The name objects for the two are built separately.
                Case "SetBatchTargetLocations"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "SetBatchTargetLocations"
                        .Category = "Arc Hydro Setup"
                        .Description = "Arc Hydro Set Batch Target Locations"
                        .DisplayName = "Set Batch Target Locations"
                        ' Because one call fills at most one name, each returned name holds its
                        ' own factory instance. GetFunctionNames therefore creates one factory for
                        ' each tool it adds.
                        .Factory = myFactory
                    End With

                ' The Name set below, CreateArcHydroConfig, is the short key that GetFunction maps
                ' to CreateArcHydroConfiguration.
                Case "CreateArcHydroConfig"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "CreateArcHydroConfig"
                        .Category = "Arc Hydro Setup"
                        .Description = "Arc Hydro New Arc Hydro Configuration function"
                        .DisplayName = "Create Arc Hydro Configuration"
                        .Factory = myFactory
                    End With

                Case "OpenArcHydroConfig"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "OpenArcHydroConfig"
                        .Category = "Arc Hydro Setup"
                        .Description = "Arc Hydro Open Arc Hydro Configuration function"
                        .DisplayName = "Open Arc Hydro Configuration"
                        .Factory = myFactory
                    End With

                ' This Case pairs with the GetFunction Case that creates CreateArcHydroLocations.
                ' The display name, Create Target Locations, follows the key rather than the
                ' class.
                Case "CreateTargetLocations"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "CreateTargetLocations"
                        .Category = "Arc Hydro Setup"
                        .Description = "Arc Hydro Create Arc Hydro Locations"
                        .DisplayName = "Create Target Locations"
                        .Factory = myFactory
                    End With

                Case "CreateDrainageLineStructures"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "CreateDrainageLineStructures"
                        ' This begins the tools filed under Terrain Preprocessing. The Category
                        ' string must be spelled exactly this way in every tool meant to share the
                        ' toolset.
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro Create Drainage Line Structures"
                        .DisplayName = "Create Drainage Line Structures"
                        .Factory = myFactory
                    End With

                Case "DEMReconditioning"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "DEMReconditioning"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro DEM Reconditioning function"
                        .DisplayName = "DEM Reconditioning"
                        .Factory = myFactory
                    End With

                Case "DEMReconditioningfromStreamGrid"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "DEMReconditioningfromStreamGrid"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro DEM Reconditioning from Stream Grid function"
                        .DisplayName = "DEM Reconditioning from Stream Grid"
                        .Factory = myFactory
                    End With

                Case "FillSinks"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "FillSinks"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro Fill Sinks function"
                        .DisplayName = "Fill Sinks"
                        .Factory = myFactory
                    End With

                Case "FlowDirection"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "FlowDirection"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro Flow Direction function"
                        .DisplayName = "Flow Direction"
                        .Factory = myFactory
                    End With

                ' This Case pairs with the GetFunction Case that creates AHFDWithSinks. Here the
                ' name object spells the tool out as Flow Direction with Sinks.
                Case "FlowDirWithSinks"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "FlowDirWithSinks"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro Flow Direction with Sinks function"
                        .DisplayName = "Flow Direction with Sinks"
                        .Factory = myFactory
                    End With

                Case "AdjustFlowDirectioninSinks"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "AdjustFlowDirectioninSinks"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro Adjust Flow Direction in Sinks function"
                        .DisplayName = "Adjust Flow Direction in Sinks"
                        .Factory = myFactory
                    End With

                Case "AdjustFlowDirectioninLakes"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "AdjustFlowDirectioninLakes"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro Adjust Flow Direction in Lakes function"
                        .DisplayName = "Adjust Flow Direction in Lakes"
                        .Factory = myFactory
                    End With

                Case "AssignStreamSlope"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "AssignStreamSlope"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro Assign Stream Slope function"
                        .DisplayName = "Assign Stream Slope"
                        .Factory = myFactory
                    End With

                Case "BurnStreamSlope"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "BurnStreamSlope"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro Burn Stream Slope function"
                        .DisplayName = "Burn Stream Slope"
                        .Factory = myFactory
                    End With

                Case "SinkPrescreen"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "SinkPrescreen"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro Sink Prescreen function"
                        ' The display name says Prescreening, while the key says SinkPrescreen.
                        ' Only the key is set as Name and matched by GetFunction.
                        .DisplayName = "Sink Prescreening"
                        .Factory = myFactory
                    End With

                ' This Case pairs with the GetFunction Case that creates AHSinkEval, and the key
                ' spells out Evaluation in full.
                Case "SinkEvaluation"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "SinkEvaluation"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro Sink Evaluation function"
                        .DisplayName = "Sink Evaluation"
                        .Factory = myFactory
                    End With

                Case "DepressionEvaluation"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "DepressionEvaluation"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro Depression Evaluation function"
                        .DisplayName = "Depression Evaluation"
                        .Factory = myFactory
                    End With

                Case "SinkSelection"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "SinkSelection"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro Sink Selection function"
                        .DisplayName = "Sink Selection"
                        .Factory = myFactory
                    End With

                Case "FlowAccumulation"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "FlowAccumulation"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro Flow Accumulation function"
                        .DisplayName = "Flow Accumulation"
                        .Factory = myFactory
                    End With

                Case "StreamDefinition"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "StreamDefinition"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro Stream Definition function"
                        .DisplayName = "Stream Definition"
                        .Factory = myFactory
                    End With

                Case "StreamSegmentation"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "StreamSegmentation"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro Stream Segmentation function"
                        .DisplayName = "Stream Segmentation"
                        .Factory = myFactory
                    End With

                Case "DrainageLineProcessing"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "DrainageLineProcessing"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro Drainage Line Processing function"
                        .DisplayName = "Drainage Line Processing"
                        .Factory = myFactory
                    End With

                ' This Case pairs with the GetFunction Case that creates AHCatchmentDelineation.
                ' The word Grid survives in both Name and DisplayName.
                Case "CatchmentGridDelineation"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "CatchmentGridDelineation"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro Catchment Grid Delineation function"
                        .DisplayName = "Catchment Grid Delineation"
                        .Factory = myFactory
                    End With

                Case "CatchmentPolyProcessing"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "CatchmentPolyProcessing"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro Catchment Polygon Processing function"
                        .DisplayName = "Catchment Polygon Processing"
                        .Factory = myFactory
                    End With

                Case "AdjointCatchment"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "AdjointCatchment"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro Adjoint Catchment Processing function"
                        .DisplayName = "Adjoint Catchment Processing"
                        .Factory = myFactory
                    End With

                Case "AccumulateShapes"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "AccumulateShapes"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro Accumulate Shapes function"
                        .DisplayName = "Accumulate Shapes"
                        .Factory = myFactory
                    End With

                ' This Case pairs with the GetFunction Case that creates AHAdjCatchmentGlobal, and
                ' the Name keeps the full form GlobalAdjointCatchmentProcessing.
                Case "GlobalAdjointCatchmentProcessing"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "GlobalAdjointCatchmentProcessing"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro Global Adjoint Catchment Processing function"
                        .DisplayName = "Global Adjoint Catchment Processing"
                        .Factory = myFactory
                    End With

                Case "LevelDEM"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "LevelDEM"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro Level DEM function"
                        .DisplayName = "Level DEM"
                        .Factory = myFactory
                    End With

                Case "DrainageLineFromStream"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "DrainageLineFromStream"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro DrainageLine from Stream function"
                        .DisplayName = "Drainage Line from Stream"
                        .Factory = myFactory
                    End With

                Case "RiverLineCleanUp"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "RiverLineCleanUp"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro River Line Cleanup function"
                        .DisplayName = "River Line Cleanup"
                        .Factory = myFactory
                    End With

                ' This Case pairs with the GetFunction Case that creates
                ' AHStreamSegFromDrainageLine. The Description uses StreamLink wording, while the
                ' display name does not.
                Case "StreamSegmentationFromDrainageLine"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "StreamSegmentationFromDrainageLine"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro StreamLink from DrainageLine function"
                        .DisplayName = "Stream Segmentation from Drainage Line"
                        .Factory = myFactory
                    End With

                Case "CombineStreamLinkAndSinkLink"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "CombineStreamLinkAndSinkLink"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro Combine StreamLink and SinkLink function"
                        .DisplayName = "Combine Stream Link and Sink Link"
                        .Factory = myFactory
                    End With

                Case "DrainagePointProcessing"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "DrainagePointProcessing"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro DrainagePoint processing function"
                        .DisplayName = "Drainage Point Processing"
                        .Factory = myFactory
                    End With

                ' Name is set with a capital "In", matching the GetFunction key and differing from
                ' the sinks and lakes tools. The display name lowercases it, and that text is
                ' never matched.
                Case "AdjustFlowDirectionInStreams"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "AdjustFlowDirectionInStreams"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro Adjust Flow Direction in Streams function"
                        .DisplayName = "Adjust Flow Direction in Streams"
                        .Factory = myFactory
                    End With

                Case "FlowDirectionWithStreams"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "FlowDirectionWithStreams"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro Flow Direction with Stream function"
                        .DisplayName = "Flow Direction with Streams"
                        .Factory = myFactory
                    End With

                Case "BuildWalls"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "BuildWalls"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro Build Walls function"
                        .DisplayName = "Build Walls"
                        .Factory = myFactory
                    End With

                Case "LongestFlowPathForCatchments"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "LongestFlowPathForCatchments"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro Longest Flow Path for Catchments function"
                        .DisplayName = "Longest Flow Path for Catchments"
                        .Factory = myFactory
                    End With

                Case "LongestFlowPathForAdjointCatchments"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "LongestFlowPathForAdjointCatchments"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro Longest Flow Path for Adjoint Catchments function"
                        .DisplayName = "Longest Flow Path for Adjoint Catchments"
                        .Factory = myFactory
                    End With

                Case "Slope"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "Slope"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro Slope function"
                        .DisplayName = "Slope"
                        .Factory = myFactory
                    End With

                Case "ExtendLines"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "ExtendLines"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro Extend Lines function"
                        .DisplayName = "Extend Lines"
                        .Factory = myFactory
                    End With

                Case "BatchDendriticTerrainPrepro"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "BatchDendriticTerrainPrepro"
                        ' This is a separate category from "Terrain Preprocessing", so the
                        ' batch tools form their own toolset.
                        .Category = "Terrain Preprocessing Workflows"
                        .Description = "Arc Hydro Global batch terrain preprocessing function"
                        .DisplayName = "Batch Dendritic Terrain Preprocessing"
                        .Factory = myFactory
                    End With

                Case "BatchProcessing"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "BatchProcessing"
                        ' BatchProcessing shares the Terrain Preprocessing Workflows category with
                        ' BatchDendriticTerrainPrepro, so the two are shown together.
                        .Category = "Terrain Preprocessing Workflows"
                        .Description = "Arc Hydro Batch processing function"
                        .DisplayName = "Batch Processing"
                        .Factory = myFactory
                    End With

                Case "AssignHydroID"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "AssignHydroID"
                        ' This begins the tools filed under Attribute Tools. The string must match
                        ' exactly across Cases for them to be grouped.
                        .Category = "Attribute Tools"
                        .Description = "Arc Hydro Assign HydroID function"
                        .DisplayName = "Assign HydroID"
                        .Factory = myFactory
                    End With

                Case "AssignUniqueID"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "AssignUniqueID"
                        .Category = "Attribute Tools"
                        .Description = "Arc Hydro Assign UniqueID function"
                        .DisplayName = "Assign UniqueID"
                        .Factory = myFactory
                    End With

                Case "AccumulateAttributes"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "AccumulateAttributes"
                        .Category = "Attribute Tools"
                        .Description = "Arc Hydro Accumulate Attributes function"
                        .DisplayName = "Accumulate Attributes"
                        .Factory = myFactory
                    End With

                Case "AccumulateMultipleAttributes"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "AccumulateMultipleAttributes"
                        .Category = "Attribute Tools"
                        .Description = "Arc Hydro Accumulate Multiple Attributes function"
                        .DisplayName = "Accumulate Multiple Attributes"
                        .Factory = myFactory
                    End With

                Case "AccumulateLocalParameters"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "AccumulateLocalParameters"
                        .Category = "Attribute Tools"
                        .Description = "Arc Hydro Accumulate Local Parameters function"
                        .DisplayName = "Accumulate Local Parameters"
                        .Factory = myFactory
                    End With

                ' This Case pairs with the GetFunction Case that creates AHNextDownID, and Name
                ' keeps the longer key FindNextDownstreamLine.
                Case "FindNextDownstreamLine"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "FindNextDownstreamLine"
                        .Category = "Attribute Tools"
                        .Description = "Arc Hydro Find Next Downstream Line function"
                        .DisplayName = "Find Next Downstream Line"
                        .Factory = myFactory
                    End With

                Case "GenerateFNodeTNode"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "GenerateFNodeTNode"
                        .Category = "Attribute Tools"
                        .Description = "Arc Hydro Generate FromNode ToNode function"
                        ' Display names may hold slashes, hyphens and spaces. Only Name has to
                        ' stay the compact key.
                        .DisplayName = "Generate From/To Node for Lines"
                        .Factory = myFactory
                    End With

                Case "CalculateLengthDownstreamForEdges"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "CalculateLengthDownstreamForEdges"
                        .Category = "Attribute Tools"
                        .Description = "Arc Hydro Calculate Length Downstream for Edges"
                        .DisplayName = "Calculate Length Downstream for Edges"
                        .Factory = myFactory
                    End With

                Case "CalculateLengthDownstreamForJunctions"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "CalculateLengthDownstreamForJunctions"
                        .Category = "Attribute Tools"
                        .Description = "Arc Hydro Calculate Length Downstream for Junctions"
                        .DisplayName = "Calculate Length Downstream for Junctions"
                        .Factory = myFactory
                    End With

                Case "FindNextDownstreamJunction"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "FindNextDownstreamJunction"
                        .Category = "Attribute Tools"
                        .Description = "Arc Hydro Find Next Downstream Junction"
                        .DisplayName = "Find Next Downstream Junction"
                        .Factory = myFactory
                    End With

                Case "StoreAreaOutletsbyNextDownArea"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "StoreAreaOutletsbyNextDownArea"
                        .Category = "Attribute Tools"
                        .Description = "Arc Hydro Store Area Outlets by Next Downstream Area"
                        .DisplayName = "Store Area Outlets by Next Downstream Area"
                        .Factory = myFactory
                    End With

                Case "StoreAreaOutletsbyDrainagePoint"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "StoreAreaOutletsbyDrainagePoint"
                        .Category = "Attribute Tools"
                        .Description = "Arc Hydro Store Area Outlets by Drainage Point Proximity"
                        .DisplayName = "Store Area Outlets by Drainage Point Proximity"
                        .Factory = myFactory
                    End With

                Case "StoreAreaOutletsbyJunctionIntersect"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "StoreAreaOutletsbyJunctionIntersect"
                        .Category = "Attribute Tools"
                        .Description = "Arc Hydro Store Area Outlets by Junction Intersect"
                        .DisplayName = "Store Area Outlets by Junction Intersect"
                        .Factory = myFactory
                    End With

                ' This Case pairs with the GetFunction Case that creates AHComputeGlobalParams.
                ' The Name is ComputeGlobalParameters, with Parameters in full.
                Case "ComputeGlobalParameters"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "ComputeGlobalParameters"
                        .Category = "Attribute Tools"
                        .Description = "Arc Hydro Compute Global Parameters function"
                        .DisplayName = "Compute Global Parameters"
                        .Factory = myFactory
                    End With

                Case "ComputeSubwatershedParameters"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "ComputeSubwatershedParameters"
                        .Category = "Attribute Tools"
                        .Description = "Arc Hydro Compute Subwatershed Parameters function"
                        .DisplayName = "Compute Subwatershed Parameters"
                        .Factory = myFactory
                    End With

                Case "ComputeLineSegmentParameters"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "ComputeLineSegmentParameters"
                        .Category = "Attribute Tools"
                        .Description = "Arc Hydro Compute Line Segment Parameters function"
                        .DisplayName = "Compute Line Segment Parameters"
                        .Factory = myFactory
                    End With

                Case "ComputeLineParameters"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "ComputeLineParameters"
                        .Category = "Attribute Tools"
                        .Description = "Arc Hydro Compute Line Parameters function"
                        .DisplayName = "Compute Line Parameters"
                        .Factory = myFactory
                    End With

                Case "ComputePointParameters"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "ComputePointParameters"
                        .Category = "Attribute Tools"
                        .Description = "Arc Hydro Compute Point Parameters function"
                        .DisplayName = "Compute Point Parameters"
                        .Factory = myFactory
                    End With

                Case "AssignRiverOrder"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "AssignRiverOrder"
                        .Category = "Attribute Tools"
                        .Description = "Arc Hydro Assign River Order function"
                        .DisplayName = "Assign River Order"
                        .Factory = myFactory
                    End With

                Case "CreateThiessenPolygons"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "CreateThiessenPolygons"
                        ' This begins the Utility tools. UpdateVectorData and TerrainProfile,
                        ' further down in this Select, join the same toolset by using the same
                        ' string.
                        .Category = "Utility"
                        .Description = "Arc Hydro Create Thiessen Polygons function"
                        .DisplayName = "Create Thiessen Polygons"
                        .Factory = myFactory
                    End With

                Case "IntersectAreas"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "IntersectAreas"
                        .Category = "Utility"
                        .Description = "Arc Hydro Intersect Areas function"
                        .DisplayName = "Intersect Areas"
                        .Factory = myFactory
                    End With

                ' This Case pairs with the GetFunction Case that creates AHTransferValue. Both the
                ' Name and the display text use Weighted Average.
                Case "WeightedAverage"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "WeightedAverage"
                        .Category = "Utility"
                        .Description = "Arc Hydro Weighted Average function"
                        .DisplayName = "Weighted Average"
                        .Factory = myFactory
                    End With

                Case "GenerateProcessingUnits"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "GenerateProcessingUnits"
                        .Category = "Utility"
                        .Description = "Arc Hydro Generate Processing Units function"
                        .DisplayName = "Generate Processing Units"
                        .Factory = myFactory
                    End With

                Case "CreateUnitPatchByNearNeighborMethod"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "CreateUnitPatchByNearNeighborMethod"
                        .Category = "Utility"
                        ' This Description has no Arc Hydro prefix, unlike most entries.
                        ' Description is shown text only, so this affects no lookup.
                        .Description = "Create Unit Patch By Near Neighbor Method"
                        .DisplayName = "Create Unit Patch By Near Neighbor Method"
                        .Factory = myFactory
                    End With

                Case "CreateUnitPatchByStencilMethod"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "CreateUnitPatchByStencilMethod"
                        .Category = "Utility"
                        .Description = "Create Unit Patch By Stencil Method"
                        .DisplayName = "Create Unit Patch By Stencil Method"
                        .Factory = myFactory
                    End With

                Case "CreateGreenAmptParamRasters"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "CreateGreenAmptParamRasters"
                        ' The ampersand in H&H Modeling is part of the category text, and every
                        ' H&H tool must repeat it exactly to be grouped.
                        .Category = "H&H Modeling"
                        .Description = "Arc Hydro Green and Ampt Parameter Rasters function"
                        .DisplayName = "Create Green and Ampt Parameter Rasters"
                        .Factory = myFactory
                    End With

                Case "ComputeGreenAmptParameters"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "ComputeGreenAmptParameters"
                        .Category = "H&H Modeling"
                        .Description = "Arc Hydro Green and Ampt Parameters function"
                        .DisplayName = "Compute Green and Ampt Parameters"
                        .Factory = myFactory
                    End With

                ' This Case pairs with the GetFunction Case that creates AHGreenAmptCalculation.
                ' The display name spells out Excess Rainfall.
                Case "ComputeGreenAmptExcessRain"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "ComputeGreenAmptExcessRain"
                        .Category = "H&H Modeling"
                        .Description = "Arc Hydro Green and Ampt Calculation function"
                        .DisplayName = "Compute Green and Ampt Excess Rainfall"
                        .Factory = myFactory
                    End With

                ' This Case pairs with the GetFunction Case that creates AHExportToICPRGASubbasin.
                ' The Name keeps the shorter GAParams form.
                Case "ExportToICPRGAParams"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "ExportToICPRGAParams"
                        .Category = "H&H Modeling"
                        .Description = "Arc Hydro Export to ICPR GA Subbasin Info function"
                        .DisplayName = "Export to ICPR Green and Ampt Parameters"
                        .Factory = myFactory
                    End With

                Case "ExportToICPRGARainfallExcess"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "ExportToICPRGARainfallExcess"
                        .Category = "H&H Modeling"
                        .Description = "Arc Hydro Export to ICPR Impervious SCS function"
                        .DisplayName = "Export to ICPR Green and Ampt Rainfall Excess"
                        .Factory = myFactory
                    End With

                ' This Case pairs with the GetFunction Case that creates AHAccumulateSCurve. The
                ' display name writes TimeSeries as one word.
                Case "AccumulateIncrementalTimeSeries"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "AccumulateIncrementalTimeSeries"
                        .Category = "H&H Modeling"
                        .Description = "Arc Hydro Accumulate Incremental Time Series function"
                        .DisplayName = "Accumulate Incremental TimeSeries"
                        .Factory = myFactory
                    End With

                Case "GenerateTR55ZoneGrid"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "GenerateTR55ZoneGrid"
                        .Category = "H&H Modeling"
                        .Description = "Generate TR55 Zone Grid"
                        .DisplayName = "Generate TR55 Zone Grid"
                        .Factory = myFactory
                    End With

                Case "ComputeTimeofConcentration"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "ComputeTimeofConcentration"
                        .Category = "H&H Modeling"
                        .Description = "Compute Time of Concentration"
                        .DisplayName = "Compute Time of Concentration"
                        .Factory = myFactory
                    End With

                ' This Case pairs with the GetFunction Case that creates
                ' AHGenerateTR55ZoneGridusingLongestFlowPath. The key is set here exactly as
                ' DefineTR55ZonesforLongestFlowPath.
                Case "DefineTR55ZonesforLongestFlowPath"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "DefineTR55ZonesforLongestFlowPath"
                        .Category = "H&H Modeling"
                        .Description = "Define TR55 Zones for Longest Flow Path"
                        .DisplayName = "Define TR55 Zones for Longest Flow Path"
                        .Factory = myFactory
                    End With

                Case "ComputeTimeofConcentrationforLongestFlowPath"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "ComputeTimeofConcentrationforLongestFlowPath"
                        .Category = "H&H Modeling"
                        .Description = "Compute Time of Concentration for Longest Flow Path"
                        .DisplayName = "Compute Time of Concentration for Longest Flow Path"
                        .Factory = myFactory
                    End With

                Case "ComputeTtPreferentialLink"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "ComputeTtPreferentialLink"
                        .Category = "H&H Modeling"
                        .Description = "Compute Travel Time for Preferential Link"
                        .DisplayName = "Compute Travel Time for Preferential Link"
                        .Factory = myFactory
                    End With

                ' Name and DisplayName both refer to time of concentration, through
                ' ComputeTcGroupBasin. The Description text differs, but it is not matched
                ' anywhere.
                Case "ComputeTcGroupBasin"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "ComputeTcGroupBasin"
                        .Category = "H&H Modeling"
                        .Description = "Compute Travel Time for Group Basin"
                        .DisplayName = "Compute Time of Concentration for Group Basin"
                        .Factory = myFactory
                    End With

                Case "RunHMS"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "RunHMS"
                        .Category = "H&H Modeling"
                        .Description = "Run HMS"
                        .DisplayName = "Run HMS"
                        .Factory = myFactory
                    End With

                ' The Name UpdateRASFlow must match the GetFunction key exactly. The class that
                ' Case creates is named separately and is not referred to here.
                Case "UpdateRASFlow"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "UpdateRASFlow"
                        .Category = "H&H Modeling"
                        .Description = "Update RAS Flow"
                        .DisplayName = "Update RAS Flow"
                        .Factory = myFactory
                    End With

                Case "RunRAS"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "RunRAS"
                        .Category = "H&H Modeling"
                        .Description = "Run RAS"
                        .DisplayName = "Run RAS"
                        .Factory = myFactory
                    End With

                Case "SDFToXML"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "SDFToXML"
                        .Category = "H&H Modeling"
                        .Description = "SDF to XML"
                        .DisplayName = "SDF to XML"
                        .Factory = myFactory
                    End With

                Case "ExportToDSS"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "ExportToDSS"
                        .Category = "H&H Modeling"
                        .Description = "Export to DSS"
                        .DisplayName = "Export to DSS"
                        .Factory = myFactory
                    End With

                Case "ImportFromDSS"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "ImportFromDSS"
                        .Category = "H&H Modeling"
                        .Description = "Import from DSS"
                        .DisplayName = "Import from DSS"
                        .Factory = myFactory
                    End With

                Case "ExportToXML"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "ExportToXML"
                        ' This begins the GIS Data Exchange tools. Each Description here uses a
                        ' dash-separated form, which is display text only.
                        .Category = "GIS Data Exchange"
                        .Description = "Arc Hydro GIS Data Exchange - Export"
                        .DisplayName = "Export GIS Data to XML"
                        .Factory = myFactory
                    End With

                Case "TransformXML"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "TransformXML"
                        .Category = "GIS Data Exchange"
                        .Description = "Arc Hydro GIS Data Exchange - Transform"
                        .DisplayName = "Transform XML"
                        .Factory = myFactory
                    End With

                Case "ImportFromXML"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "ImportFromXML"
                        .Category = "GIS Data Exchange"
                        .Description = "Arc Hydro GIS Data Exchange - Import"
                        .DisplayName = "Import from XML"
                        .Factory = myFactory
                    End With

                Case "ExportToolParameters"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "ExportToolParameters"
                        .Category = "GIS Data Exchange"
                        .Description = "Arc Hydro Export Tool Parameters function"
                        .DisplayName = "Export Tool Parameters"
                        .Factory = myFactory
                    End With

                Case "MapToExcel"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "MapToExcel"
                        .Category = "GIS Data Exchange"
                        .Description = "Arc Hydro Map To Excel function"
                        .DisplayName = "Map to Excel"
                        .Factory = myFactory
                    End With

                Case "ExcelToMap"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "ExcelToMap"
                        .Category = "GIS Data Exchange"
                        .Description = "Arc Hydro Excel To Map function"
                        .DisplayName = "Excel to Map"
                        .Factory = myFactory
                    End With

                Case "DrainageBoundaryDefinition"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "DrainageBoundaryDefinition"
                        ' This begins the Terrain Morphology tools. Their Descriptions share a
                        ' Terrain Morphology prefix, while the display names omit it.
                        .Category = "Terrain Morphology"
                        .Description = "Arc Hydro Terrain Morphology - Drainage Boundary Definition"
                        .DisplayName = "Drainage Boundary Definition"
                        .Factory = myFactory
                    End With

                Case "DrainageBoundaryDirection"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "DrainageBoundaryDirection"
                        .Category = "Terrain Morphology"
                        .Description = "Arc Hydro Terrain Morphology - Drainage Boundary Direction"
                        .DisplayName = "Drainage Boundary Direction"
                        .Factory = myFactory
                    End With

                Case "CrossSectionDirection"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "CrossSectionDirection"
                        .Category = "Terrain Morphology"
                        .Description = "Arc Hydro Terrain Morphology - Cross Section Direction"
                        .DisplayName = "Cross Section Direction"
                        .Factory = myFactory
                    End With

                Case "DrainageConnectivityCharacterization"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "DrainageConnectivityCharacterization"
                        .Category = "Terrain Morphology"
                        .Description = "Arc Hydro Terrain Morphology - Drainage Connectivity Characterization"
                        .DisplayName = "Drainage Connectivity Characterization"
                        .Factory = myFactory
                    End With

                Case "DrainageAreaCharacterization"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "DrainageAreaCharacterization"
                        .Category = "Terrain Morphology"
                        .Description = "Arc Hydro Terrain Morphology - Drainage Area Characterization"
                        .DisplayName = "Drainage Area Characterization"
                        .Factory = myFactory
                    End With

                Case "ElevationWidthAreaCharacterization"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "ElevationWidthAreaCharacterization"
                        .Category = "Terrain Morphology"
                        .Description = "Arc Hydro Terrain Morphology - EWA Characterization"
                        .DisplayName = "Elevation-Width-Area Characterization"
                        .Factory = myFactory
                    End With

                Case "StationElevationCharacterization"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "StationElevationCharacterization"
                        .Category = "Terrain Morphology"
                        .Description = "Arc Hydro Terrain Morphology - SE Characterization"
                        .DisplayName = "Station-Elevation Characterization"
                        .Factory = myFactory
                    End With

                Case "DrainageBoundarySmoothing"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "DrainageBoundarySmoothing"
                        .Category = "Terrain Morphology"
                        .Description = "Arc Hydro Terrain Morphology - Drainage Boundary Smoothing"
                        .DisplayName = "Drainage Boundary Smoothing"
                        .Factory = myFactory
                    End With

                Case "ConnectControlStructureJunctions"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "ConnectControlStructureJunctions"
                        .Category = "Terrain Morphology"
                        .Description = "Arc Hydro Terrain Morphology - Connect Control Structure Junctions"
                        .DisplayName = "Connect Control Structure Junctions"
                        .Factory = myFactory
                    End With

                Case "ConnectHydroJunctions"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "ConnectHydroJunctions"
                        .Category = "Terrain Morphology"
                        .Description = "Arc Hydro Terrain Morphology - Connect Hydro Junctions"
                        ' The display name writes HydroJunctions as one word, while the Name
                        ' ConnectHydroJunctions keeps the compact key.
                        .DisplayName = "Connect HydroJunctions"
                        .Factory = myFactory
                    End With

                Case "SinkIdentificationByHEP"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "SinkIdentificationByHEP"
                        .Category = "Terrain Morphology"
                        .Description = "Arc Hydro Terrain Morphology - Identify Sinks Using HEP"
                        .DisplayName = "Sink Identification by HEP"
                        .Factory = myFactory
                    End With

                Case "DefineOverlandPreferentialNodeLink"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "DefineOverlandPreferentialNodeLink"
                        .Category = "Terrain Morphology"
                        .Description = "Arc Hydro Terrain Morphology - Define Overland Preferential Node Link"
                        ' The display name adds the word Schema, which the Name does not have.
                        ' Users see the longer label, and GetFunction matches the shorter key.
                        .DisplayName = "Define Overland Preferential Node Link Schema"
                        .Factory = myFactory
                    End With

                Case "AddLinearStructureHydroEdgesToPreferentialLink"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "AddLinearStructureHydroEdgesToPreferentialLink"
                        .Category = "Terrain Morphology"
                        .Description = "Arc Hydro Terrain Morphology - Add Linear Structure to Preferential Link"
                        .DisplayName = "Add Linear Structure HydroEdges to Preferential Link"
                        .Factory = myFactory
                    End With

                Case "AddPointStructureHydroEdgesToPreferentialLink"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "AddPointStructureHydroEdgesToPreferentialLink"
                        .Category = "Terrain Morphology"
                        .Description = "Arc Hydro Terrain Morphology - Add Point Structure to Preferential Link"
                        .DisplayName = "Add Point Structure HydroEdges to Preferential Link"
                        .Factory = myFactory
                    End With

                Case "FlipPreferentialPath"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "FlipPreferentialPath"
                        .Category = "Terrain Morphology"
                        .Description = "Arc Hydro Terrain Morphology - Flip Preferential Path"
                        .DisplayName = "Flip Preferential Path"
                        .Factory = myFactory
                    End With

                ' This Case pairs with the GetFunction Case that creates
                ' AHSelectUpstreamCatchmentsUsingPrefLink, and the Name keeps Preferential in
                ' full.
                Case "SelectUpstreamCatchmentsUsingPreferentialLink"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "SelectUpstreamCatchmentsUsingPreferentialLink"
                        .Category = "Terrain Morphology"
                        .Description = "Arc Hydro Terrain Morphology - Select Upstream Catchments Using Preferential Node Link"
                        .DisplayName = "Select Upstream Catchments using Preferential Link"
                        .Factory = myFactory
                    End With

                Case "GroupSelectedCatchments"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "GroupSelectedCatchments"
                        .Category = "Terrain Morphology"
                        .Description = "Arc Hydro Terrain Morphology - Group Selected Catchments"
                        .DisplayName = "Group Selected Catchments"
                        .Factory = myFactory
                    End With

                Case "UngroupSelectedCatchments"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "UngroupSelectedCatchments"
                        .Category = "Terrain Morphology"
                        .Description = "Arc Hydro Terrain Morphology - Ungroup Selected Catchments"
                        .DisplayName = "Ungroup Selected Catchments"
                        .Factory = myFactory
                    End With

                Case "GenerateGroupBasin"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "GenerateGroupBasin"
                        .Category = "Terrain Morphology"
                        .Description = "Arc Hydro Terrain Morphology - Generate Group Basin"
                        .DisplayName = "Generate Group Basin"
                        .Factory = myFactory
                    End With

                Case "GenerateGroupJunction"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "GenerateGroupJunction"
                        .Category = "Terrain Morphology"
                        .Description = "Arc Hydro Terrain Morphology - Generate Group Junction"
                        .DisplayName = "Generate Group Junction"
                        .Factory = myFactory
                    End With

                Case "GroupTerrainProcessing"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "GroupTerrainProcessing"
                        .Category = "Terrain Morphology"
                        .Description = "Arc Hydro Terrain Morphology - Group Terrain Processing"
                        .DisplayName = "Group Terrain Processing"
                        .Factory = myFactory
                    End With

                Case "GenerateGroupLink"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "GenerateGroupLink"
                        .Category = "Terrain Morphology"
                        .Description = "Arc Hydro Terrain Morphology - Generate Group Link"
                        .DisplayName = "Generate Group Link"
                        .Factory = myFactory
                    End With

                ' This Case pairs with the GetFunction Case that creates
                ' AHUpdateOverlandPreferentialNodeLink. Only the Description and class mention
                ' Overland.
                Case "UpdatePreferentialNodeLink"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "UpdatePreferentialNodeLink"
                        .Category = "Terrain Morphology"
                        .Description = "Arc Hydro Terrain Morphology - Update Overland Preferential Node Link"
                        .DisplayName = "Update Preferential Node Link Schema"
                        .Factory = myFactory
                    End With

                Case "SetFlowDirectionUsingPreferentialLink"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "SetFlowDirectionUsingPreferentialLink"
                        .Category = "Terrain Morphology"
                        .Description = "Arc Hydro Terrain Morphology - Set Flow Direction to HydroEdges using Preferential Links"
                        .DisplayName = "Set Flow Direction Using Preferential Link"
                        .Factory = myFactory
                    End With

                Case "RemoveDuplicateTerminalSinksfromGroupBasin"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "RemoveDuplicateTerminalSinksfromGroupBasin"
                        .Category = "Terrain Morphology"
                        .Description = "Arc Hydro Terrain Morphology - Remove Duplicate Terminal Sinks from Group Basin"
                        ' The display label can be edited without effect on lookups, because
                        ' only Name is matched.
                        .DisplayName = "Remove Duplicate Terminal Sinks from Group Basin"
                        .Factory = myFactory
                    End With

                Case "ModifyTerminalSinkinGroupBasin"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "ModifyTerminalSinkinGroupBasin"
                        .Category = "Terrain Morphology"
                        .Description = "Arc Hydro Terrain Morphology - Modify Terminal Sink in Group Basin"
                        .DisplayName = "Modify Terminal Sink in Group Basin"
                        .Factory = myFactory
                    End With

                Case "HydroNetworkGeneration"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "HydroNetworkGeneration"
                        ' This begins the Network Tools category. Four tools in this Select carry
                        ' that exact string.
                        .Category = "Network Tools"
                        .Description = "Arc Hydro Network Tools - Hydro Network Generation"
                        .DisplayName = "Hydro Network Generation"
                        .Factory = myFactory
                    End With

                Case "NodeLinkSchemaGeneration"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "NodeLinkSchemaGeneration"
                        .Category = "Network Tools"
                        .Description = "Arc Hydro Network Tools - Node Link Schema Generation"
                        .DisplayName = "Node Link Schema Generation"
                        .Factory = myFactory
                    End With

                Case "SetFlowDirection"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "SetFlowDirection"
                        .Category = "Network Tools"
                        .Description = "Arc Hydro Network Tools - Set Flow Direction"
                        .DisplayName = "Set Flow Direction"
                        .Factory = myFactory
                    End With

                Case "StoreFlowDirection"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "StoreFlowDirection"
                        .Category = "Network Tools"
                        .Description = "Arc Hydro Network Tools - Store Flow Direction"
                        .DisplayName = "Store Flow Direction"
                        .Factory = myFactory
                    End With

                Case "WatershedDelineation"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "WatershedDelineation"
                        ' This begins the Watershed Processing tools. RemoveStreamPseudoNodes and
                        ' CreateAnalysisLine, further down, use the same string and join this
                        ' toolset.
                        .Category = "Watershed Processing"
                        .Description = "Arc Hydro Watershed Processing - Watershed Delineation"
                        .DisplayName = "Watershed Delineation"
                        .Factory = myFactory
                    End With

                Case "BatchWatershedDelineation"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "BatchWatershedDelineation"
                        .Category = "Watershed Processing"
                        .Description = "Arc Hydro Watershed Processing - Batch Watershed Delineation"
                        .DisplayName = "Batch Watershed Delineation"
                        .Factory = myFactory
                    End With

                Case "BatchSubwatershedDelineation"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "BatchSubwatershedDelineation"
                        .Category = "Watershed Processing"
                        .Description = "Arc Hydro Watershed Processing - Batch Subwatershed Delineation"
                        .DisplayName = "Batch Subwatershed Delineation"
                        .Factory = myFactory
                    End With

                Case "BatchGlobalWatershedDelineation"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "BatchGlobalWatershedDelineation"
                        .Category = "Watershed Processing"
                        .Description = "Arc Hydro Watershed Processing - Batch Global Watershed Delineation"
                        .DisplayName = "Batch Global Watershed Delineation"
                        .Factory = myFactory
                    End With

                Case "BatchWatershedDelineationForPolygons"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "BatchWatershedDelineationForPolygons"
                        .Category = "Watershed Processing"
                        .Description = "Arc Hydro Watershed Processing - Batch Watershed Delineation for Polygons"
                        .DisplayName = "Batch Watershed Delineation for Polygons"
                        .Factory = myFactory
                    End With

                Case "DelineateFromMultipleInletsAndOutlets"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "DelineateFromMultipleInletsAndOutlets"
                        .Category = "Watershed Processing"
                        .Description = "Arc Hydro Watershed Processing - Delineate from Multiple Inlets and Outlets"
                        .DisplayName = "Delineate from Multiple Inlets and Outlets"
                        .Factory = myFactory
                    End With

                Case "DrainageAreaCentroid"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "DrainageAreaCentroid"
                        .Category = "Watershed Processing"
                        .Description = "Arc Hydro Watershed Processing - Drainage Area Centroid"
                        .DisplayName = "Drainage Area Centroid"
                        .Factory = myFactory
                    End With

                Case "LongestFlowPath"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "LongestFlowPath"
                        .Category = "Watershed Processing"
                        .Description = "Arc Hydro Watershed Processing - Longest Flow Path"
                        .DisplayName = "Longest Flow Path"
                        .Factory = myFactory
                    End With

                Case "LongestFlowPathForWatersheds"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "LongestFlowPathForWatersheds"
                        .Category = "Watershed Processing"
                        .Description = "Arc Hydro Watershed Processing - Longest Flow Path for Watersheds"
                        .DisplayName = "Longest Flow Path for Watersheds"
                        .Factory = myFactory
                    End With

                Case "LongestFlowPathForSubwatersheds"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "LongestFlowPathForSubwatersheds"
                        .Category = "Watershed Processing"
                        .Description = "Arc Hydro Watershed Processing - Longest Flow Path for Subwatersheds"
                        .DisplayName = "Longest Flow Path for Subwatersheds"
                        .Factory = myFactory
                    End With

                Case "MainFlowPath"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "MainFlowPath"
                        .Category = "Watershed Processing"
                        .Description = "Arc Hydro Watershed Processing - Main Flow Path"
                        .DisplayName = "Main Flow Path"
                        .Factory = myFactory
                    End With

                Case "Construct3DLine"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "Construct3DLine"
                        .Category = "Watershed Processing"
                        .Description = "Arc Hydro Watershed Processing - Construct 3D Line"
                        .DisplayName = "Construct 3D Line"
                        .Factory = myFactory
                    End With

                Case "Smooth3DLine"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "Smooth3DLine"
                        .Category = "Watershed Processing"
                        .Description = "Arc Hydro Watershed Processing - Smooth 3D Line"
                        .DisplayName = "Smooth 3D Line"
                        .Factory = myFactory
                    End With

                Case "FlowPathParametersFrom2DLine"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "FlowPathParametersFrom2DLine"
                        .Category = "Watershed Processing"
                        .Description = "Arc Hydro Watershed Processing - Flow Path Parameters from 2D Line"
                        .DisplayName = "Flow Path Parameters from 2D Line"
                        .Factory = myFactory
                    End With

                Case "FlowPathParametersFrom3DLine"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "FlowPathParametersFrom3DLine"
                        .Category = "Watershed Processing"
                        .Description = "Arc Hydro Watershed Processing - Flow Path Parameters from 3D Line"
                        .DisplayName = "Flow Path Parameters from 3D Line"
                        .Factory = myFactory
                    End With

                ' This Case pairs with the GetFunction Case that creates AHPseudoNodeRemoving. The
                ' Description is worded differently from the display name, and neither is matched.
                Case "RemoveStreamPseudoNodes"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "RemoveStreamPseudoNodes"
                        .Category = "Watershed Processing"
                        .Description = "Stream Pseudo Node Removing"
                        .DisplayName = "Remove Stream Pseudo Nodes"
                        .Factory = myFactory
                    End With

                Case "CreateAnalysisLine"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "CreateAnalysisLine"
                        .Category = "Watershed Processing"
                        .Description = "Create Analysis Line"
                        .DisplayName = "Create Analysis Line"
                        .Factory = myFactory
                    End With

                ' The order of Cases does not group tools; Category does. These cases come
                ' after the watershed tools but still join the "H&H Modeling" toolset.
                Case "ComputeFlows"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "ComputeFlows"
                        ' ComputeFlows sets the same H&H Modeling string as the Green-Ampt and HMS
                        ' tools, so they all share one toolset.
                        .Category = "H&H Modeling"
                        .Description = "Arc Hydro H&H Modeling - Compute Flows"
                        .DisplayName = "Compute Flows"
                        .Factory = myFactory
                    End With

                Case "RecomputeFlows"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "RecomputeFlows"
                        .Category = "H&H Modeling"
                        .Description = "Arc Hydro H&H Modeling - Recompute Flows"
                        .DisplayName = "Recompute Flows"
                        .Factory = myFactory
                    End With

                Case "EditComputedParameters"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "EditComputedParameters"
                        .Category = "H&H Modeling"
                        .Description = "Arc Hydro H&H Modeling - Edit Computed Parameters"
                        .DisplayName = "Edit Computed Parameters"
                        .Factory = myFactory
                    End With

                Case "TraceFromOutlet"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "TraceFromOutlet"
                        .Category = "H&H Modeling"
                        .Description = "Arc Hydro H&H Modeling - Trace from Outlet"
                        .DisplayName = "Trace from Outlet"
                        .Factory = myFactory
                    End With

                ' The Streamstats display names keep the Streamstats prefix, while the
                ' Descriptions carry the H&H Modeling prefix instead.
                Case "StreamstatsComputeStreamgageFlows"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "StreamstatsComputeStreamgageFlows"
                        .Category = "H&H Modeling"
                        .Description = "Arc Hydro H&H Modeling - Compute Streamgage Flows"
                        .DisplayName = "Streamstats Compute Streamgage Flows"
                        .Factory = myFactory
                    End With

                Case "StreamstatsRecomputeStreamgageFlows"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "StreamstatsRecomputeStreamgageFlows"
                        .Category = "H&H Modeling"
                        .Description = "Arc Hydro H&H Modeling - Recompute Streamgage Flows"
                        .DisplayName = "Streamstats Recompute Streamgage Flows"
                        .Factory = myFactory
                    End With

                Case "StreamstatsDoNHDTrace"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "StreamstatsDoNHDTrace"
                        .Category = "H&H Modeling"
                        .Description = "Arc Hydro H&H Modeling - Do NHD Trace"
                        .DisplayName = "Streamstats Do NHD Trace"
                        .Factory = myFactory
                    End With

                Case "StreamstatsFindNetworkPath"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "StreamstatsFindNetworkPath"
                        .Category = "H&H Modeling"
                        .Description = "Arc Hydro H&H Modeling - Find Network Path"
                        .DisplayName = "Streamstats Find Network Path"
                        .Factory = myFactory
                    End With

                ' Name is set as StreamstatsTracetoNetwork, with a lowercase t, matching the
                ' GetFunction key rather than the class name.
                Case "StreamstatsTracetoNetwork"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "StreamstatsTracetoNetwork"
                        .Category = "H&H Modeling"
                        .Description = "Arc Hydro H&H Modeling - Trace to Network"
                        .DisplayName = "Streamstats Trace to Network"
                        .Factory = myFactory
                    End With

                Case "StreamstatsFlowPathTrace"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "StreamstatsFlowPathTrace"
                        .Category = "H&H Modeling"
                        .Description = "Arc Hydro H&H Modeling - Flow Path Trace"
                        .DisplayName = "Streamstats Flow Path Trace"
                        .Factory = myFactory
                    End With

                Case "StreamstatsCreate3DLine"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "StreamstatsCreate3DLine"
                        .Category = "H&H Modeling"
                        .Description = "Arc Hydro H&H Modeling - Create 3D Line"
                        .DisplayName = "Streamstats Create 3D Line"
                        .Factory = myFactory
                    End With

                Case "UpdateVectorData"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "UpdateVectorData"
                        ' UpdateVectorData uses the Utility string again, so it joins
                        ' CreateThiessenPolygons and the other Utility tools even though it is
                        ' built far from them.
                        .Category = "Utility"
                        .Description = "Update Vector Data"
                        .DisplayName = "Update Vector Data"
                        .Factory = myFactory
                    End With

                Case "TerrainProfile"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "TerrainProfile"
                        .Category = "Utility"
                        .Description = "Terrain Profile"
                        .DisplayName = "Terrain Profile"
                        .Factory = myFactory
                    End With

                ' Although it sits among utility cases, this tool is filed under "Terrain
                ' Preprocessing" because of its Category string.
                Case "StreamQC"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "StreamQC"
                        .Category = "Terrain Preprocessing"
                        .Description = "Stream QC"
                        .DisplayName = "Stream QC"
                        .Factory = myFactory
                    End With

                ' This Case pairs with the GetFunction Case that creates AHXLineThinning, and the
                ' category places it among the H&H Modeling tools.
                Case "ThinCrossSection"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "ThinCrossSection"
                        .Category = "H&H Modeling"
                        .Description = "X-Line Thining"
                        .DisplayName = "Thin Cross-Section"
                        .Factory = myFactory
                    End With

                ' The Streamstats tools carry the "H&H Modeling" category, so they share that
                ' toolset with the modeling tools rather than forming one of their own.
                Case "StreamstatsGlobalWatershedDelineation"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "StreamstatsGlobalWatershedDelineation"
                        .Category = "H&H Modeling"
                        .Description = "Arc Hydro H&H Modeling - Streamstats Global Watershed Delineation"
                        .DisplayName = "Streamstats Global Watershed Delineation"
                        .Factory = myFactory
                    End With

                Case "StreamstatsGlobalParameters"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "StreamstatsGlobalParameters"
                        .Category = "H&H Modeling"
                        .Description = "Arc Hydro H&H Modeling - Streamstats Compute Global Parameters"
                        .DisplayName = "Streamstats Global Parameters"
                        .Factory = myFactory
                    End With

                ' The Server variant is its own Name. It appears in the toolbox as a separate
                ' entry next to StreamstatsGlobalParameters.
                Case "StreamstatsGlobalParametersServer"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "StreamstatsGlobalParametersServer"
                        .Category = "H&H Modeling"
                        .Description = "Arc Hydro H&H Modeling - Streamstats Compute Global Parameters Server"
                        .DisplayName = "Streamstats Global Parameters Server"
                        .Factory = myFactory
                    End With

                Case "StreamstatsEditParametersandRecomputeFlows"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "StreamstatsEditParametersandRecomputeFlows"
                        .Category = "H&H Modeling"
                        .Description = "Arc Hydro H&H Modeling - Streamstats Edit Parameters and Recompute Flows Server"
                        .DisplayName = "Streamstats Edit Parameters and Recompute Flows"
                        .Factory = myFactory
                    End With

                Case "GenerateFlowPath"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "GenerateFlowPath"
                        ' Point Characterization is a category used by only the two Cases at the
                        ' end of this Select.
                        .Category = "Point Characterization"
                        .Description = "Arc Hydro Point Characterization - Generate Flow Path"
                        .DisplayName = "Generate Flow Path"
                        .Factory = myFactory
                    End With

                Case "SnapPoint"
                    myGPName = CType(myFunctionName, IGPName)
                    With myGPName
                        .Name = "SnapPoint"
                        .Category = "Point Characterization"
                        .Description = "Arc Hydro Point Characterization - Snap Point"
                        .DisplayName = "Snap Point"
                        .Factory = myFactory
                    End With

                ' The return value is myGPName, which no Case has set by this point, so the
                ' call yields Nothing.
                Case Else
                    ' Clearing this variable does not change the result, because the return value
                    ' comes from myGPName alone.
                    myFunctionName = Nothing
            End Select
            ' myGPName stays Nothing unless a Case assigned it, so an unmatched name returns
            ' Nothing.
            Return myGPName
        Catch ex As Exception
            ' Errors here return Nothing silently. GetFunctionNames, by contrast, shows a
            ' message box.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Lists every tool the toolbox shows by asking GetFunctionName for each one. The order of
    ''' the Add calls is the order of enumeration. To be listed, a tool's name must be added
    ''' here and have a Case in GetFunctionName. To run, it also needs a Case in GetFunction.
    ''' </summary>
    Public Function GetFunctionNames() As ESRI.ArcGIS.Geodatabase.IEnumGPName Implements _
                    ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory.GetFunctionNames
        ' Every GetFunctionName call runs inside this Try. GetFunctionName catches its own
        ' exceptions and returns Nothing, so this Catch mainly sees failures from creating the
        ' array or from Add.
        Try
            ' EnumGPName is used through IArray while it is being filled. The same object is
            ' returned as IEnumGPName at the end.
            Dim myArray As IArray = New EnumGPName
            ' Each string here must match a Case in GetFunctionName exactly. Otherwise that
            ' call returns Nothing instead of a tool entry.
            myArray.Add(GetFunctionName("SetTargetLocations"))
            ' A misspelled string here would get Nothing back from GetFunctionName, and that
            ' Nothing is what would be passed to Add.
            myArray.Add(GetFunctionName("SetBatchTargetLocations"))
            myArray.Add(GetFunctionName("CreateArcHydroConfig"))
            myArray.Add(GetFunctionName("OpenArcHydroConfig"))
            myArray.Add(GetFunctionName("CreateTargetLocations"))
            ' CreateDrainageLineStructures is the first Terrain Preprocessing entry added. The
            ' tools before it are filed under Arc Hydro Setup.
            myArray.Add(GetFunctionName("CreateDrainageLineStructures"))
            myArray.Add(GetFunctionName("DEMReconditioning"))
            myArray.Add(GetFunctionName("DEMReconditioningfromStreamGrid"))
            myArray.Add(GetFunctionName("FillSinks"))
            myArray.Add(GetFunctionName("FlowDirection"))
            ' FlowDirWithSinks is added between FlowDirection and the two adjustment tools, using
            ' the same key that GetFunction maps to AHFDWithSinks.
            myArray.Add(GetFunctionName("FlowDirWithSinks"))
            myArray.Add(GetFunctionName("AdjustFlowDirectioninSinks"))
            myArray.Add(GetFunctionName("AdjustFlowDirectioninLakes"))
            myArray.Add(GetFunctionName("AssignStreamSlope"))
            myArray.Add(GetFunctionName("BurnStreamSlope"))
            myArray.Add(GetFunctionName("SinkPrescreen"))
            myArray.Add(GetFunctionName("SinkEvaluation"))
            myArray.Add(GetFunctionName("DepressionEvaluation"))
            myArray.Add(GetFunctionName("SinkSelection"))
            ' LevelDEM, together with the drainage-line and stream-link tools that follow, is
            ' added before FlowAccumulation. In GetFunction these come later, and the two orders
            ' are independent.
            myArray.Add(GetFunctionName("LevelDEM"))
            myArray.Add(GetFunctionName("DrainageLineFromStream"))
            myArray.Add(GetFunctionName("RiverLineCleanUp"))
            myArray.Add(GetFunctionName("StreamSegmentationFromDrainageLine"))
            myArray.Add(GetFunctionName("CombineStreamLinkAndSinkLink"))
            myArray.Add(GetFunctionName("DrainagePointProcessing"))
            ' FlowAccumulation, StreamDefinition and StreamSegmentation are added as a run here,
            ' after DrainagePointProcessing.
            myArray.Add(GetFunctionName("FlowAccumulation"))
            myArray.Add(GetFunctionName("StreamDefinition"))
            myArray.Add(GetFunctionName("StreamSegmentation"))
            myArray.Add(GetFunctionName("DrainageLineProcessing"))
            myArray.Add(GetFunctionName("CatchmentGridDelineation"))
            myArray.Add(GetFunctionName("CatchmentPolyProcessing"))
            myArray.Add(GetFunctionName("AdjointCatchment"))
            myArray.Add(GetFunctionName("AccumulateShapes"))
            ' GlobalAdjointCatchmentProcessing is added once here, right after AccumulateShapes.
            myArray.Add(GetFunctionName("GlobalAdjointCatchmentProcessing"))
            myArray.Add(GetFunctionName("AdjustFlowDirectionInStreams"))
            myArray.Add(GetFunctionName("FlowDirectionWithStreams"))
            myArray.Add(GetFunctionName("BuildWalls"))
            myArray.Add(GetFunctionName("LongestFlowPathForCatchments"))
            myArray.Add(GetFunctionName("LongestFlowPathForAdjointCatchments"))
            myArray.Add(GetFunctionName("Slope"))
            ' ExtendLines is the last Terrain Preprocessing entry before the workflow entries.
            myArray.Add(GetFunctionName("ExtendLines"))

            ' Both batch tools are filed under "Terrain Preprocessing Workflows".
            myArray.Add(GetFunctionName("BatchDendriticTerrainPrepro"))
            myArray.Add(GetFunctionName("BatchProcessing"))

            ' The entries from here through AssignRiverOrder are all filed under Attribute Tools.
            myArray.Add(GetFunctionName("AssignHydroID"))
            myArray.Add(GetFunctionName("AssignUniqueID"))
            myArray.Add(GetFunctionName("AccumulateAttributes"))
            myArray.Add(GetFunctionName("AccumulateMultipleAttributes"))
            myArray.Add(GetFunctionName("AccumulateLocalParameters"))
            myArray.Add(GetFunctionName("FindNextDownstreamLine"))

            ' The length and next-junction entries are added as a block after
            ' FindNextDownstreamLine.
            myArray.Add(GetFunctionName("GenerateFNodeTNode"))
            myArray.Add(GetFunctionName("CalculateLengthDownstreamForEdges"))
            myArray.Add(GetFunctionName("CalculateLengthDownstreamForJunctions"))
            myArray.Add(GetFunctionName("FindNextDownstreamJunction"))

            ' The three StoreAreaOutlets keys are added in the same order as their Cases in
            ' GetFunctionName.
            myArray.Add(GetFunctionName("StoreAreaOutletsbyNextDownArea"))
            myArray.Add(GetFunctionName("StoreAreaOutletsbyDrainagePoint"))
            myArray.Add(GetFunctionName("StoreAreaOutletsbyJunctionIntersect"))


            ' The five Compute*Parameters entries are added together, ending with
            ' ComputePointParameters.
            myArray.Add(GetFunctionName("ComputeGlobalParameters"))
            myArray.Add(GetFunctionName("ComputeSubwatershedParameters"))
            myArray.Add(GetFunctionName("ComputeLineSegmentParameters"))
            myArray.Add(GetFunctionName("ComputeLineParameters"))
            myArray.Add(GetFunctionName("ComputePointParameters"))
            myArray.Add(GetFunctionName("AssignRiverOrder"))
            ' CreateThiessenPolygons, IntersectAreas and WeightedAverage are the first Utility
            ' entries in the enumeration.
            myArray.Add(GetFunctionName("CreateThiessenPolygons"))
            myArray.Add(GetFunctionName("IntersectAreas"))
            myArray.Add(GetFunctionName("WeightedAverage"))

            ' The six entries from CreateGreenAmptParamRasters through
            ' AccumulateIncrementalTimeSeries are filed under H&H Modeling.
            myArray.Add(GetFunctionName("CreateGreenAmptParamRasters"))
            myArray.Add(GetFunctionName("ComputeGreenAmptParameters"))
            myArray.Add(GetFunctionName("ComputeGreenAmptExcessRain"))
            myArray.Add(GetFunctionName("ExportToICPRGAParams"))
            myArray.Add(GetFunctionName("ExportToICPRGARainfallExcess"))
            myArray.Add(GetFunctionName("AccumulateIncrementalTimeSeries"))
            ' GenerateProcessingUnits and UpdateVectorData are added in this run but are filed
            ' under "Utility" by their Category strings.
            myArray.Add(GetFunctionName("GenerateProcessingUnits"))
            myArray.Add(GetFunctionName("UpdateVectorData"))
            ' The toolset comes from Category, not from where a tool is added here.
            ' ThinCrossSection is added among utility tools but is filed under "H&H Modeling".
            myArray.Add(GetFunctionName("ThinCrossSection"))

            ' These two are filed under "Watershed Processing", although they are added here
            ' rather than with the other watershed tools.
            myArray.Add(GetFunctionName("RemoveStreamPseudoNodes"))
            myArray.Add(GetFunctionName("CreateAnalysisLine"))

            ' Both unit patch tools are filed under Utility, as are UpdateVectorData and
            ' TerrainProfile nearby.
            myArray.Add(GetFunctionName("CreateUnitPatchByNearNeighborMethod"))
            myArray.Add(GetFunctionName("CreateUnitPatchByStencilMethod"))

            ' TerrainProfile is filed under Utility and is added just before StreamQC.
            myArray.Add(GetFunctionName("TerrainProfile"))
            ' StreamQC is added next to TerrainProfile, but its Category places it in "Terrain
            ' Preprocessing".
            myArray.Add(GetFunctionName("StreamQC"))

            'GIS Data Exchange tools
            myArray.Add(GetFunctionName("ExportToXML"))
            ' TransformXML and the four entries after it are filed under GIS Data Exchange,
            ' together with ExportToXML just above.
            myArray.Add(GetFunctionName("TransformXML"))
            myArray.Add(GetFunctionName("ImportFromXML"))
            myArray.Add(GetFunctionName("ExportToolParameters"))
            myArray.Add(GetFunctionName("MapToExcel"))
            myArray.Add(GetFunctionName("ExcelToMap"))

            'GARNEMEX-HMS calculations
            myArray.Add(GetFunctionName("GenerateTR55ZoneGrid"))
            ' DefineTR55ZonesforLongestFlowPath must be passed with the lowercase "for" that
            ' GetFunctionName's Case uses.
            myArray.Add(GetFunctionName("DefineTR55ZonesforLongestFlowPath"))
            myArray.Add(GetFunctionName("RunHMS"))
            myArray.Add(GetFunctionName("RunRAS"))
            myArray.Add(GetFunctionName("SDFToXML"))
            ' The three time-of-concentration entries and ComputeTtPreferentialLink are added
            ' together, all under H&H Modeling.
            myArray.Add(GetFunctionName("ComputeTimeofConcentration"))
            myArray.Add(GetFunctionName("ComputeTimeofConcentrationforLongestFlowPath"))
            myArray.Add(GetFunctionName("ComputeTtPreferentialLink"))
            myArray.Add(GetFunctionName("ComputeTcGroupBasin"))
            ' UpdateRASFlow, ExportToDSS and ImportFromDSS finish this H&H Modeling run.
            myArray.Add(GetFunctionName("UpdateRASFlow"))
            myArray.Add(GetFunctionName("ExportToDSS"))
            myArray.Add(GetFunctionName("ImportFromDSS"))

            ' These tools are filed under "H&H Modeling", the same as the calculation tools
            ' added just above.
            myArray.Add(GetFunctionName("ComputeFlows"))
            myArray.Add(GetFunctionName("RecomputeFlows"))
            myArray.Add(GetFunctionName("EditComputedParameters"))
            myArray.Add(GetFunctionName("TraceFromOutlet"))

            'StreamStats workflows
            myArray.Add(GetFunctionName("StreamstatsGlobalWatershedDelineation"))
            ' Every Streamstats entry from here to StreamstatsCreate3DLine is filed under H&H
            ' Modeling.
            myArray.Add(GetFunctionName("StreamstatsGlobalParameters"))
            myArray.Add(GetFunctionName("StreamstatsGlobalParametersServer"))
            myArray.Add(GetFunctionName("StreamstatsEditParametersandRecomputeFlows"))
            myArray.Add(GetFunctionName("StreamstatsComputeStreamgageFlows"))
            myArray.Add(GetFunctionName("StreamstatsRecomputeStreamgageFlows"))
            myArray.Add(GetFunctionName("StreamstatsDoNHDTrace"))
            myArray.Add(GetFunctionName("StreamstatsFindNetworkPath"))
            ' StreamstatsTracetoNetwork is passed with a lowercase t, which matches the Case in
            ' GetFunctionName.
            myArray.Add(GetFunctionName("StreamstatsTracetoNetwork"))
            myArray.Add(GetFunctionName("StreamstatsFlowPathTrace"))
            myArray.Add(GetFunctionName("StreamstatsCreate3DLine"))

            'Terrain Morphology tool
            myArray.Add(GetFunctionName("DrainageBoundaryDefinition"))
            ' The Terrain Morphology entries continue from here through
            ' SetFlowDirectionUsingPreferentialLink.
            myArray.Add(GetFunctionName("DrainageBoundaryDirection"))
            myArray.Add(GetFunctionName("DrainageConnectivityCharacterization"))
            myArray.Add(GetFunctionName("CrossSectionDirection"))
            myArray.Add(GetFunctionName("DrainageAreaCharacterization"))
            myArray.Add(GetFunctionName("ElevationWidthAreaCharacterization"))
            myArray.Add(GetFunctionName("StationElevationCharacterization"))
            myArray.Add(GetFunctionName("DrainageBoundarySmoothing"))
            myArray.Add(GetFunctionName("ConnectControlStructureJunctions"))
            myArray.Add(GetFunctionName("ConnectHydroJunctions"))
            ' SinkIdentificationByHEP is added between the junction tools and the
            ' preferential-link tools.
            myArray.Add(GetFunctionName("SinkIdentificationByHEP"))
            myArray.Add(GetFunctionName("DefineOverlandPreferentialNodeLink"))
            myArray.Add(GetFunctionName("AddLinearStructureHydroEdgesToPreferentialLink"))
            myArray.Add(GetFunctionName("AddPointStructureHydroEdgesToPreferentialLink"))
            myArray.Add(GetFunctionName("FlipPreferentialPath"))
            myArray.Add(GetFunctionName("SelectUpstreamCatchmentsUsingPreferentialLink"))
            myArray.Add(GetFunctionName("GroupSelectedCatchments"))
            myArray.Add(GetFunctionName("UngroupSelectedCatchments"))
            ' The three GenerateGroup entries are separated here by GroupTerrainProcessing, which
            ' is added between GenerateGroupJunction and GenerateGroupLink.
            myArray.Add(GetFunctionName("GenerateGroupBasin"))
            myArray.Add(GetFunctionName("GenerateGroupJunction"))
            myArray.Add(GetFunctionName("GroupTerrainProcessing"))
            myArray.Add(GetFunctionName("GenerateGroupLink"))
            myArray.Add(GetFunctionName("UpdatePreferentialNodeLink"))
            myArray.Add(GetFunctionName("RemoveDuplicateTerminalSinksfromGroupBasin"))
            myArray.Add(GetFunctionName("ModifyTerminalSinkinGroupBasin"))
            ' SetFlowDirectionUsingPreferentialLink closes the Terrain Morphology run, although
            ' its Case appears earlier in GetFunctionName.
            myArray.Add(GetFunctionName("SetFlowDirectionUsingPreferentialLink"))

            ' HydroNetworkGeneration is the first of the four Network Tools entries.
            myArray.Add(GetFunctionName("HydroNetworkGeneration"))

            myArray.Add(GetFunctionName("NodeLinkSchemaGeneration"))
            myArray.Add(GetFunctionName("SetFlowDirection"))
            ' StoreFlowDirection is the last Network Tools entry, and the Watershed Processing
            ' entries follow.
            myArray.Add(GetFunctionName("StoreFlowDirection"))

            ' The entries from WatershedDelineation through FlowPathParametersFrom3DLine are all
            ' filed under Watershed Processing.
            myArray.Add(GetFunctionName("WatershedDelineation"))
            myArray.Add(GetFunctionName("BatchWatershedDelineation"))
            myArray.Add(GetFunctionName("BatchSubwatershedDelineation"))
            myArray.Add(GetFunctionName("BatchGlobalWatershedDelineation"))
            myArray.Add(GetFunctionName("BatchWatershedDelineationForPolygons"))
            myArray.Add(GetFunctionName("DelineateFromMultipleInletsAndOutlets"))
            myArray.Add(GetFunctionName("DrainageAreaCentroid"))
            ' The three longest flow path entries are added in a row, followed by MainFlowPath.
            myArray.Add(GetFunctionName("LongestFlowPath"))
            myArray.Add(GetFunctionName("LongestFlowPathForWatersheds"))
            myArray.Add(GetFunctionName("LongestFlowPathForSubwatersheds"))
            myArray.Add(GetFunctionName("MainFlowPath"))
            myArray.Add(GetFunctionName("Construct3DLine"))
            myArray.Add(GetFunctionName("Smooth3DLine"))
            myArray.Add(GetFunctionName("FlowPathParametersFrom2DLine"))
            ' FlowPathParametersFrom3DLine is the last Watershed Processing entry in the
            ' enumeration.
            myArray.Add(GetFunctionName("FlowPathParametersFrom3DLine"))

            ' The point characterization tools come last, and their category is "Point
            ' Characterization".
            myArray.Add(GetFunctionName("GenerateFlowPath"))
            ' SnapPoint is the final entry, so it comes last when the enumeration is read.
            myArray.Add(GetFunctionName("SnapPoint"))
            ' The cast works because EnumGPName also implements IEnumGPName.
            Return CType(myArray, IEnumGPName)
        Catch ex As Exception
            ' On failure the full exception text is shown in a modal message box. The function
            ' then falls through without a Return and yields Nothing.
            MsgBox("GetFunctionNames: " & ex.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Like Alias, this property is a constant with no setter, so every factory instance, including
    ''' the ones created for each tool, reports the same toolbox name.
    ''' </summary>
    Public ReadOnly Property Name() As String Implements _
                    ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory.Name
        Get
            ' This is the toolbox name users see. Tool call names are built from the alias,
            ' not from this string.
            Return "Arc Hydro Tools"
        End Get
    End Property

    ''' <summary>
    ''' The empty body returns Nothing, so the factory adds no environment settings of its own.
    ''' </summary>
    Public Function GetFunctionEnvironments() As ESRI.ArcGIS.Geoprocessing.IEnumGPEnvironment Implements _
                    ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory.GetFunctionEnvironments

    End Function
End Class
