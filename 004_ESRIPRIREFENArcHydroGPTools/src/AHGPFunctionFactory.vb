' Registers and serves the geoprocessing tools of an ArcGIS extension through one COM-visible
' function factory. GetFunctionNames builds the tool catalog by calling GetFunctionName once per
' tool. Each name object it returns carries the tool's name, toolset category, display text and a
' factory reference. The host later hands that name back to GetFunction, which builds a new tool
' object through a Select Case on the same string, so the three string tables must agree. The
' class keeps no instance state, so any instance serves. Shared hooks add or remove the class's
' CLSID key in the factory category during COM registration.
Imports ESRI.ArcGIS.ADF.Connection.Local

Imports ESRI.ArcGIS.Geodatabase

Imports ESRI.ArcGIS.esriSystem

Imports ESRI.ArcGIS.Geoprocessing

Imports ESRI.ArcGIS.ADF.CATIDs

Imports System.Runtime.InteropServices

''' <summary>
''' ComClass takes the class ID, the interface ID and the event ID, in that order. The class ID is
''' the COM identity the factory is registered under. Changing any of them means the assembly has to
''' be registered again before the host can find the factory. ProgId must stay equal to the string
''' assigned in the CLSID property below.
''' </summary>
<ComClass("e5ffa26b-1cba-4d5e-bec4-356358c99e3b", "06aeba19-a590-4773-8132-c645370e955c", "021eed68-634c-4789-88c3-6435ba8b61a9"), ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHGPFunctionFactory")> _
Public Class AHGPFunctionFactory
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory
#Region "Public Members"
    ''' <summary>
    ''' Returns a new tool object on every call and caches nothing, so two opens of the same tool
    ''' never share state.
    ''' </summary>
    Public Function GetFunction(ByVal Name As String) As ESRI.ArcGIS.Geoprocessing.IGPFunction Implements IGPFunctionFactory.GetFunction
        '
        ' This method returns a new instance of an IGPFunction2 given its name
        '
        Try

            ' The case labels are the tool names the host passes in, and they must match the .Name
            ' strings set in GetFunctionName character for character. The class created does not
            ' have to share the label's wording; for example, "WeightedAverage" creates
            ' AHTransferValue. Renaming a class therefore needs no label change, but renaming a
            ' label changes the tool's name.
            Select Case Name
                ' Each label is compared with the whole incoming string, so 'SetTargetLocations'
                ' never catches 'SetBatchTargetLocations'. Tool names that share a stem each need
                ' a case of their own. Every case returns, so control leaves at the first match
                ' and later cases are not examined. A label repeated further down would never be
                ' reached.
                Case "SetTargetLocations"
                    ' The tool is built on demand with New, so any work its constructor does is
                    ' repeated for each request. The object comes back typed only as IGPFunction,
                    ' and a caller that needs more than that interface must cast it.
                    Return New AHSetTargetLocations
                Case "SetBatchTargetLocations"
                    Return New AHSetBatchTargetLocations
                Case "CreateDrainageLineStructures"
                    Return New AHCreateDrainageLineStructures
                Case "DEMReconditioning"
                    Return New AHDEMReconditioning
                ' The lowercase 'from' is part of the tool name, and GetFunctionName and
                ' GetFunctionNames write it the same way. If its case is changed in one table
                ' only, the listed name may no longer reach this case.
                Case "DEMReconditioningfromStreamGrid"
                    Return New AHDEMReconditioningfromStreamGrid
                Case "FillSinks"
                    Return New AHFillSinks
                Case "FlowDirection"
                    Return New AHFlowDirection
                ' The label spells out 'FlowDirWithSinks' while the class abbreviates it to
                ' AHFDWithSinks. 'FlowDirection' above reaches AHFlowDirection and
                ' 'FlowDirectionWithStreams' further down reaches a third class. The three labels
                ' share only a prefix and are matched separately.
                Case "FlowDirWithSinks"
                    Return New AHFDWithSinks
                ' 'in' is lowercase in this label and in 'AdjustFlowDirectioninLakes', but
                ' 'AdjustFlowDirectionInStreams' further down uses a capital 'In'. Each spelling
                ' is repeated exactly in the other two tables, so a new entry is best copied from
                ' an existing line rather than retyped.
                Case "AdjustFlowDirectioninSinks"
                    Return New AHAdjustFlowDirectioninSinks
                Case "AdjustFlowDirectioninLakes"
                    Return New AHAdjustFlowDirectioninLakes
                Case "AssignStreamSlope"
                    Return New AHAssignStreamSlope
                Case "BurnStreamSlope"
                    Return New AHBurnStreamSlope
                Case "SinkPrescreen"
                    Return New AHSinkPrescreen
                ' 'SinkEvaluation' creates AHSinkEval, a shortened class name.
                ' 'DepressionEvaluation' on the next case is a separate class with its full
                ' wording, reached only through its own label.
                Case "SinkEvaluation"
                    Return New AHSinkEval
                Case "DepressionEvaluation"
                    Return New AHDepressionEvaluation
                Case "SinkSelection"
                    Return New AHSinkSelection
                Case "FlowAccumulation"
                    Return New AHFlowAccumulation
                Case "StreamDefinition"
                    Return New AHStreamDefinition
                Case "StreamSegmentation"
                    Return New AHStreamSegmentation
                Case "DrainageLineProcessing"
                    Return New AHDrainageLineProcessing
                ' 'CatchmentGridDelineation' creates AHCatchmentDelineation, which drops 'Grid'.
                ' 'CatchmentPolyProcessing' next creates AHCatchmentPolyProcessing. Despite the
                ' similar labels, the grid step and the polygon step are distinct classes.
                Case "CatchmentGridDelineation"
                    Return New AHCatchmentDelineation
                Case "CatchmentPolyProcessing"
                    Return New AHCatchmentPolyProcessing
                Case "AdjointCatchment"
                    Return New AHAdjointCatchment
                Case "AccumulateShapes"
                    Return New AHAccumulateShapes
                ' The label reads 'GlobalAdjointCatchmentProcessing', but the class is
                ' AHAdjCatchmentGlobal, with the words reordered and abbreviated.
                ' 'AdjointCatchment' above creates AHAdjointCatchment, a different class. A
                ' search-and-replace on the shared words would touch both tools.
                Case "GlobalAdjointCatchmentProcessing"
                    Return New AHAdjCatchmentGlobal
                Case "LevelDEM"
                    Return New AHLevelDEM
                Case "DrainageLineFromStream"
                    Return New AHDrainageLineFromStream
                ' 'StreamSegmentationFromDrainageLine' creates AHStreamSegFromDrainageLine. It and
                ' 'DrainageLineFromStream' just above are separate labels, each tied to its own
                ' class.
                Case "StreamSegmentationFromDrainageLine"
                    Return New AHStreamSegFromDrainageLine
                Case "CombineStreamLinkAndSinkLink"
                    Return New AHCombineStreamLinkAndSinkLink
                Case "DrainagePointProcessing"
                    Return New AHDrainagePointProcessing
                ' 'BatchDendriticTerrainPrepro' creates AHGlobalBatchProcessing, while the next
                ' label, 'BatchProcessing', creates AHBatchProcessing. The class names are close
                ' enough to swap by mistake. The label, not the class name, decides which object
                ' the host gets.
                Case "BatchDendriticTerrainPrepro"
                    Return New AHGlobalBatchProcessing
                Case "BatchProcessing"
                    Return New AHBatchProcessing
                ' This label has a capital 'In', while the two earlier AdjustFlowDirection labels
                ' use a lowercase 'in'. All three forms are repeated exactly in GetFunctionName
                ' and GetFunctionNames.
                Case "AdjustFlowDirectionInStreams"
                    Return New AHAdjustFlowDirectioninStreams
                Case "FlowDirectionWithStreams"
                    Return New AHFlowDirectionWithStreams
                Case "BuildWalls"
                    Return New AHBuildWalls
                Case "LongestFlowPathForCatchments"
                    Return New AHLongestFlowPathforCatchments
                Case "LongestFlowPathForAdjointCatchments"
                    Return New AHLongestFlowPathforAdjointCatchments
                ' A short, generic label such as 'Slope' is unique only inside this Select.
                ' Geoprocessing calls reach it as Slope_archydro through the Alias, which
                ' separates it from a tool of the same name in another factory.
                Case "Slope"
                    Return New AHSlope
                Case "ExtendLines"
                    Return New AHExtendLines
                Case "AssignHydroID"
                    Return New AHAssignHydroID
                Case "AssignUniqueID"
                    Return New AHAssignUniqueID
                Case "AccumulateAttributes"
                    Return New AHAccumulateAttributes
                Case "AccumulateMultipleAttributes"
                    Return New AHAccumulateMultipleAttributes
                Case "AccumulateLocalParameters"
                    Return New AHAccumulateLocalParameters
                ' 'FindNextDownstreamLine' creates AHNextDownID, whose name does not mention
                ' lines. 'FindNextDownstreamJunction' further down creates
                ' AHFindNextDownstreamJunction, so the two related labels follow different
                ' class-naming patterns.
                Case "FindNextDownstreamLine"
                    Return New AHNextDownID
                Case "GenerateFNodeTNode"
                    Return New AHGenerateFNodeTNode
                Case "CalculateLengthDownstreamForEdges"
                    Return New AHCalculateLengthDownstreamforEdges
                Case "CalculateLengthDownstreamForJunctions"
                    Return New AHCalculateLengthDownstreamforJunctions
                Case "FindNextDownstreamJunction"
                    Return New AHFindNextDownstreamJunction
                Case "StoreAreaOutletsbyNextDownArea"
                    Return New AHStoreAreaOutletsbyNextDownArea
                Case "StoreAreaOutletsbyDrainagePoint"
                    Return New AHStoreAreaOutletsbyDrainagePoint
                Case "StoreAreaOutletsbyJunctionIntersect"
                    Return New AHStoreAreaOutletsbyJunctionIntersect
                ' 'ComputeGlobalParameters' creates AHComputeGlobalParams. The
                ' 'StreamstatsGlobalParameters' label further down creates
                ' AHStreamstatsComputeGlobalParams. Although the class names look alike, each
                ' label yields a different object.
                Case "ComputeGlobalParameters"
                    Return New AHComputeGlobalParams
                Case "ComputeSubwatershedParameters"
                    Return New AHComputeSubwatershedParameters
                Case "ComputeLineSegmentParameters"
                    Return New AHComputeLineSegmentParameters
                Case "ComputeLineParameters"
                    Return New AHComputeLineParameters
                Case "ComputePointParameters"
                    Return New AHComputePointParameters
                Case "AssignRiverOrder"
                    Return New AHAssignRiverOrder
                ' 'CreateThiessenPolygons' creates AHThiessenPolygon, which is singular and has no
                ' verb. This pair of lines is the only place the label and the class meet.
                Case "CreateThiessenPolygons"
                    Return New AHThiessenPolygon
                ' 'IntersectAreas' creates AHIntersect. 'CreateThiessenPolygons' above and
                ' 'WeightedAverage' below also map to classes whose names are shorter than or
                ' different from their labels.
                Case "IntersectAreas"
                    Return New AHIntersect
                Case "WeightedAverage"
                    Return New AHTransferValue
                Case "GenerateProcessingUnits"
                    Return New AHGenerateProcessingUnits
                Case "UpdateVectorData"
                    Return New AHUpdateVectorData
                Case "TerrainProfile"
                    Return New AHTerrainProfile
                ' The two unit-patch labels differ only in the method word near the end.
                ' Whole-string matching sends each to its own class.
                Case "CreateUnitPatchByNearNeighborMethod"
                    Return New AHCreateUnitPatchByNearNeighborMethod
                Case "CreateUnitPatchByStencilMethod"
                    Return New AHCreateUnitPatchByStencilMethod
                Case "StreamQC"
                    Return New AHStreamQC
                ' 'RemoveStreamPseudoNodes' creates AHPseudoNodeRemoving, with the words turned
                ' around. 'CreateAnalysisLine' on the next case keeps its label and class aligned.
                Case "RemoveStreamPseudoNodes"
                    Return New AHPseudoNodeRemoving
                Case "CreateAnalysisLine"
                    Return New AHCreateAnalysisLine
                ' 'ThinCrossSection' creates AHXLineThinning. The class name uses different
                ' wording, so searching for 'CrossSection' does not find the class this label
                ' creates.
                Case "ThinCrossSection"
                    Return New AHXLineThinning
                ' The three Green-Ampt labels map to AHGreenAmptParamRasters,
                ' AHComputeGreenAmptParams and AHGreenAmptCalculation. Only the second keeps the
                ' label's verb, so each label has to be read against its own Return line.
                Case "CreateGreenAmptParamRasters"
                    Return New AHGreenAmptParamRasters
                Case "ComputeGreenAmptParameters"
                    Return New AHComputeGreenAmptParams
                Case "ComputeGreenAmptExcessRain"
                    Return New AHGreenAmptCalculation
                ' 'ExportToICPRGAParams' creates AHExportToICPRGASubbasin, and the next label,
                ' 'ExportToICPRGARainfallExcess', creates AHExportToICPRSCS. Neither class name
                ' can be rebuilt from its label, so these two pairings must be kept exactly as
                ' written.
                Case "ExportToICPRGAParams"
                    Return New AHExportToICPRGASubbasin
                Case "ExportToICPRGARainfallExcess"
                    Return New AHExportToICPRSCS
                ' 'AccumulateIncrementalTimeSeries' creates AHAccumulateSCurve. The class name
                ' gives no hint of the label, and this line is the only link between them in this
                ' class.
                Case "AccumulateIncrementalTimeSeries"
                    Return New AHAccumulateSCurve
                ' The three XML labels create AHXMLExchangeExport, AHXMLExchangeTransform and
                ' AHXMLExchangeImport. The class names share the XMLExchange prefix, but the
                ' labels do not share it.
                Case "ExportToXML"
                    Return New AHXMLExchangeExport
                Case "TransformXML"
                    Return New AHXMLExchangeTransform
                Case "ImportFromXML"
                    Return New AHXMLExchangeImport
                Case "ExportToolParameters"
                    Return New AHExportToolParams
                ' 'MapToExcel' and 'ExcelToMap' differ only in word order. Each is matched as a
                ' whole string and creates its own class.
                Case "MapToExcel"
                    Return New AHMapToExcel
                Case "ExcelToMap"
                    Return New AHExcelToMap
                Case "DrainageBoundaryDefinition"
                    Return New AHDrainageBoundaryDefinition
                Case "DrainageBoundaryDirection"
                    Return New AHDrainageBoundaryDirection
                Case "CrossSectionDirection"
                    Return New AHCrossSectionDirection
                Case "DrainageAreaCharacterization"
                    Return New AHDrainageAreaCharacterization
                Case "ElevationWidthAreaCharacterization"
                    Return New AHElevationWidthAreaCharacterization
                Case "StationElevationCharacterization"
                    Return New AHStationElevationCharacterization
                Case "DrainageBoundarySmoothing"
                    Return New AHDrainageBoundarySmoothing
                Case "DrainageConnectivityCharacterization"
                    Return New AHDrainageConnectivityCharacterization
                Case "ConnectControlStructureJunctions"
                    Return New AHConnectControlStructureJunctions
                Case "ConnectHydroJunctions"
                    Return New AHConnectHydroJunctions
                Case "SinkIdentificationByHEP"
                    Return New AHSinkIdentificationByHEP
                Case "DefineOverlandPreferentialNodeLink"
                    Return New AHDefineOverlandPreferentialNodeLink
                ' 'AddLinearStructureHydroEdgesToPreferentialLink' creates
                ' AHAddLinearStructureToPreferentialLink, which drops 'HydroEdges', and the
                ' point-structure label on the next case does the same. These are among the
                ' longest labels here, so one mistyped character in any of the three tables is
                ' easy to miss.
                Case "AddLinearStructureHydroEdgesToPreferentialLink"
                    Return New AHAddLinearStructureToPreferentialLink
                Case "AddPointStructureHydroEdgesToPreferentialLink"
                    Return New AHAddPointStructureToPreferentialLink
                Case "FlipPreferentialPath"
                    Return New AHFlipPreferentialPath
                ' 'SelectUpstreamCatchmentsUsingPreferentialLink' creates
                ' AHSelectUpstreamCatchmentsUsingPrefLink. The class abbreviates 'Preferential',
                ' but the label does not.
                Case "SelectUpstreamCatchmentsUsingPreferentialLink"
                    Return New AHSelectUpstreamCatchmentsUsingPrefLink
                Case "GroupSelectedCatchments"
                    Return New AHGroupSelectedCatchments
                ' The class is written AHUngroupSelectedcatchments, with a lowercase 'c'. Visual
                ' Basic identifiers ignore letter case, so this New resolves to the class whatever
                ' its declared casing. The string label, by contrast, is data and is compared
                ' under the project's Option Compare setting.
                Case "UngroupSelectedCatchments"
                    Return New AHUngroupSelectedcatchments
                Case "GenerateGroupBasin"
                    Return New AHGenerateGroupBasin
                Case "GenerateGroupJunction"
                    Return New AHGenerateGroupJunction
                Case "GroupTerrainProcessing"
                    Return New AHGroupTerrainProcessing
                Case "GenerateGroupLink"
                    Return New AHGenerateGroupLink
                ' 'UpdatePreferentialNodeLink' creates AHUpdateOverlandPreferentialNodeLink, which
                ' adds 'Overland' to the class name. 'DefineOverlandPreferentialNodeLink' above
                ' keeps 'Overland' in both its label and its class.
                Case "UpdatePreferentialNodeLink"
                    Return New AHUpdateOverlandPreferentialNodeLink
                Case "RemoveDuplicateTerminalSinksfromGroupBasin"
                    Return New AHRemoveDuplicateTerminalSinksfromGroupBasin
                Case "ModifyTerminalSinkinGroupBasin"
                    Return New AHModifyTerminalSinkinGroupBasin
                Case "GenerateTR55ZoneGrid"
                    Return New AHGenerateTR55ZoneGrid
                ' 'DefineTR55ZonesforLongestFlowPath' creates
                ' AHGenerateTR55ZoneGridusingLongestFlowPath, a class name built on the
                ' 'GenerateTR55ZoneGrid' wording of the case above. The two labels still reach
                ' different classes, and the host asks by label.
                Case "DefineTR55ZonesforLongestFlowPath"
                    Return New AHGenerateTR55ZoneGridusingLongestFlowPath
                Case "SetFlowDirectionUsingPreferentialLink"
                    Return New AHSetFlowDirectionUsingPreferentialLink
                Case "RunHMS"
                    Return New AHRunHMS
                Case "RunRAS"
                    Return New AHRunRAS
                Case "SDFToXML"
                    Return New AHSDFToXML
                Case "ComputeTimeofConcentration"
                    Return New AHComputeTimeofConcentration
                Case "ComputeTimeofConcentrationforLongestFlowPath"
                    Return New AHComputeTimeofConcentrationforLongestFlowPath
                ' 'ComputeTtPreferentialLink' creates AHComputeTtForPreferentialLink, and
                ' 'ComputeTcGroupBasin' creates AHComputeTcForGroupBasins. The class names insert
                ' 'For' and the second is plural, so neither class name can be derived from its
                ' label.
                Case "ComputeTtPreferentialLink"
                    Return New AHComputeTtForPreferentialLink
                Case "ComputeTcGroupBasin"
                    Return New AHComputeTcForGroupBasins
                ' The label 'UpdateRASFlow' creates AHUpateRASFlow. The class identifier is used
                ' exactly as declared, and the label is the only name the host ever sees.
                Case "UpdateRASFlow"
                    Return New AHUpateRASFlow
                Case "ExportToDSS"
                    Return New AHExportToDSS
                Case "ImportFromDSS"
                    Return New AHImportFromDSS
                Case "ComputeFlows"
                    Return New AHComputeFlows
                Case "RecomputeFlows"
                    Return New AHRecomputeFlows
                Case "EditComputedParameters"
                    Return New AHEditComputedParameters
                Case "TraceFromOutlet"
                    Return New AHTraceFromOutlet
                ' The Streamstats labels from here on create classes prefixed AHStreamstats, but
                ' several endings differ from the labels. For example,
                ' 'StreamstatsComputeStreamgageFlows' creates AHStreamstatsComputeGageFlows.
                Case "StreamstatsGlobalWatershedDelineation"
                    Return New AHStreamstatsGlobalWatershedDelineation
                ' 'StreamstatsGlobalParameters' and 'StreamstatsGlobalParametersServer' are
                ' separate tools with separate classes. The 'Server' suffix is part of the label
                ' and is not stripped or treated as an option.
                Case "StreamstatsGlobalParameters"
                    Return New AHStreamstatsComputeGlobalParams
                Case "StreamstatsGlobalParametersServer"
                    Return New AHStreamstatsComputeGlobalParamsServer
                Case "StreamstatsEditParametersandRecomputeFlows"
                    Return New AHStreamstatsEditParametersandRecomputeFlows
                Case "StreamstatsComputeStreamgageFlows"
                    Return New AHStreamstatsComputeGageFlows
                Case "StreamstatsRecomputeStreamgageFlows"
                    Return New AHStreamstatsRecomputeGageFlows
                Case "StreamstatsDoNHDTrace"
                    Return New AHStreamstatsDoNHDTrace
                Case "StreamstatsFindNetworkPath"
                    Return New AHStreamstatsFindNetworkPath
                ' The label 'StreamstatsTracetoNetwork' has a lowercase 'to', while the class
                ' AHStreamstatsTraceToNetwork has a capital 'To'. The compiler ignores the class
                ' casing, but the label's lowercase 'to' is repeated in GetFunctionName and
                ' GetFunctionNames and must be copied as written.
                Case "StreamstatsTracetoNetwork"
                    Return New AHStreamstatsTraceToNetwork
                Case "StreamstatsFlowPathTrace"
                    Return New AHStreamstatsFlowPathTrace
                Case "StreamstatsCreate3DLine"
                    Return New AHStreamstatsCreate3DLine
                ' 'HydroNetworkGeneration' and the next three labels carry the Network Tools
                ' category in GetFunctionName. Here they sit between the Streamstats cases and the
                ' watershed cases, and that position has no effect.
                Case "HydroNetworkGeneration"
                    Return New AHHydroNetworkGeneration
                Case "NodeLinkSchemaGeneration"
                    Return New AHNodeLinkSchemaGeneration
                ' 'SetFlowDirection' here and 'SetFlowDirectionUsingPreferentialLink' earlier are
                ' separate labels and classes. The shorter label never acts as a fallback for the
                ' longer one.
                Case "SetFlowDirection"
                    Return New AHSetFlowDirection
                Case "StoreFlowDirection"
                    Return New AHStoreFlowDirection
                ' 'WatershedDelineation' is matched as a whole string. The batch delineation
                ' labels that follow all begin with 'Batch', so none of them can reach this case.
                Case "WatershedDelineation"
                    Return New AHWatershedDelineation
                Case "BatchWatershedDelineation"
                    Return New AHBatchWatershedDelineation
                Case "BatchSubwatershedDelineation"
                    Return New AHBatchSubwatershedDelineation
                Case "BatchGlobalWatershedDelineation"
                    Return New AHBatchGlobalWatershedDelineation
                ' 'BatchWatershedDelineationForPolygons' creates
                ' AHBatchWatershedDelineationforPolygons, where 'for' is lowercase in the class
                ' only. The compiler's class lookup ignores that difference, while the label keeps
                ' 'For' capitalized in every table.
                Case "BatchWatershedDelineationForPolygons"
                    Return New AHBatchWatershedDelineationforPolygons
                ' 'DelineateFromMultipleInletsAndOutlets' creates
                ' AHDelineatefromMultipleInletsandOutlets. The class lowercases 'from' and 'and',
                ' which the compiler ignores, while the label keeps its capitals in all three
                ' tables.
                Case "DelineateFromMultipleInletsAndOutlets"
                    Return New AHDelineatefromMultipleInletsandOutlets
                Case "DrainageAreaCentroid"
                    Return New AHDrainageAreaCentroid
                ' 'LongestFlowPath' and its 'ForWatersheds', 'ForSubwatersheds', 'ForCatchments'
                ' and 'ForAdjointCatchments' variants each map to their own class. The labels use
                ' a capital 'For' and the classes a lowercase 'for', and only the label's form
                ' matters to the lookup.
                Case "LongestFlowPath"
                    Return New AHLongestFlowPath
                Case "LongestFlowPathForWatersheds"
                    Return New AHLongestFlowPathforWatersheds
                Case "LongestFlowPathForSubwatersheds"
                    Return New AHLongestFlowPathforSubwatersheds
                Case "MainFlowPath"
                    Return New AHMainFlowPath
                ' The 3D-line and flow-path-parameter labels map one to one onto classes with the
                ' same wording. '2DLine' and '3DLine' differ by a single character, and
                ' whole-string matching keeps them apart.
                Case "Construct3DLine"
                    Return New AHConstruct3DLine
                Case "Smooth3DLine"
                    Return New AHSmooth3DLine
                Case "FlowPathParametersFrom2DLine"
                    Return New AHFlowPathParametersFrom2DLine
                Case "FlowPathParametersFrom3DLine"
                    Return New AHFlowPathParametersFrom3DLine
                Case "GenerateFlowPath"
                    Return New AHGenerateFlowPath
                ' This is the last named case. A new tool's case must go before Case Else, because
                ' Visual Basic rejects a Case that follows Case Else in the same Select.
                Case "SnapPoint"
                    Return New AHSnapPoint
                Case Else
                    ' A name with no case returns Nothing rather than raising an error.
                    Return Nothing
            End Select
        Catch ex As Exception
            ' An exception thrown while constructing a tool is discarded here. The caller sees the
            ' same Nothing as for an unknown name and gets no hint of the cause.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the catalog entry for one tool name. It fills one new GPFunctionName with the name,
    ''' toolset category, description, display name and a factory, and returns it as IGPName.
    ''' GetFunctionNames calls it once per listed tool, and each call builds its own objects, so
    ''' entries never share a name object or a factory. This Select and the one in GetFunction are
    ''' separate tables. Cases may appear in any order in each, but the label strings must agree.
    ''' </summary>
    Public Function GetFunctionName(ByVal Name As String) As IGPName Implements IGPFunctionFactory.GetFunctionName
        '
        ' This method returns a new instance of an IGPName given its name
        '

        Try
            ' Declared as the factory interface so it can be assigned straight to .Factory. The
            ' instance is created before the Select, so it is built even when Name matches no
            ' case, and it is then discarded.
            Dim factory As IGPFunctionFactory
            ' The name object keeps this factory through .Factory. Any instance will do, because
            ' AHGPFunctionFactory holds no state; a fresh one is created on each call.
            factory = New AHGPFunctionFactory()
            ' One GPFunctionName per call. Each case casts it to IGPName because Name, Category,
            ' Description, DisplayName and Factory are set through that interface.
            Dim fName As IGPFunctionName = New GPFunctionName
            ' gpName is assigned inside each matching case and stays Nothing until then. The Case
            ' Else path returns without ever reading it.
            Dim gpName As IGPName
            ' Each case fills the same GPFunctionName and returns it. The returned name carries
            ' both .Name and .Factory, so the function can later be created from it through
            ' GetFunction. For that reason .Name must equal the matching GetFunction case label.
            Select Case Name

                ' Name comes from GetFunctionNames or directly from the host. The label and the
                ' .Name value below are the same string, so the name object describes exactly the
                ' tool this label was asked for.
                Case "SetTargetLocations"
                    ' CType casts the same object to another interface, so every property set
                    ' through gpName is set on fName. If the cast failed, the exception would go
                    ' to the outer Catch and the caller would get Nothing.
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "SetTargetLocations"
                        ' The Category text is the toolset the tool appears under. Tools with
                        ' exactly the same string are grouped together, so a one-character
                        ' difference creates a separate toolset.
                        .Category = "Arc Hydro Setup"
                        ' Only .Name is used for lookup. Description and DisplayName are text
                        ' shown to the user and can change without affecting which tool is
                        ' created.
                        .Description = "Arc Hydro Set Target Locations function"
                        ' DisplayName is the spaced text shown for the tool, while the name has no
                        ' spaces. The two are independent: 'SinkPrescreen' is shown as 'Sink
                        ' Prescreening' further down.
                        .DisplayName = "Set Target Locations"
                        ' Each name object receives the factory created at the top of this call.
                        ' GetFunctionNames calls this method once per tool, so its 156 calls
                        ' produce 156 separate factory instances, one per catalog entry.
                        .Factory = factory
                    End With
                    ' The filled object is returned at once. No case falls through to another, so
                    ' one call never writes two tools into the same fName.
                    Return gpName
                Case "SetBatchTargetLocations"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "SetBatchTargetLocations"
                        ' 'Arc Hydro Setup' is used only by this tool and by 'SetTargetLocations',
                        ' so the two form a toolset of their own. A typo in either copy would
                        ' split them into two toolsets.
                        .Category = "Arc Hydro Setup"
                        .Description = "Arc Hydro Set Batch Target Locations"
                        .DisplayName = "Set Batch Target Locations"
                        .Factory = factory
                    End With
                    Return gpName
                Case "CreateDrainageLineStructures"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "CreateDrainageLineStructures"
                        ' From here down to 'ExtendLines', every case uses 'Terrain
                        ' Preprocessing'. A tool elsewhere in the Select, such as StreamQC, joins
                        ' the same toolset only because its string is identical.
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro Create Drainage Line Structures"
                        .DisplayName = "Create Drainage Line Structures"
                        .Factory = factory
                    End With
                    Return gpName
                Case "DEMReconditioning"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "DEMReconditioning"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro DEM Reconditioning function"
                        .DisplayName = "DEM Reconditioning"
                        .Factory = factory
                    End With
                    Return gpName
                Case "DEMReconditioningfromStreamGrid"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "DEMReconditioningfromStreamGrid"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro DEM Reconditioning from Stream Grid function"
                        .DisplayName = "DEM Reconditioning from Stream Grid"
                        .Factory = factory
                    End With
                    Return gpName
                Case "FillSinks"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "FillSinks"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro Fill Sinks function"
                        .DisplayName = "Fill Sinks"
                        .Factory = factory
                    End With
                    Return gpName
                Case "FlowDirection"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "FlowDirection"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro Flow Direction function"
                        .DisplayName = "Flow Direction"
                        .Factory = factory
                    End With
                    Return gpName
                ' The name abbreviates to 'FlowDirWithSinks', while DisplayName and Description
                ' spell out 'Flow Direction with Sinks'. Only the abbreviated form is used for
                ' lookup.
                Case "FlowDirWithSinks"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "FlowDirWithSinks"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro Flow Direction with Sinks function"
                        .DisplayName = "Flow Direction with Sinks"
                        .Factory = factory
                    End With
                    Return gpName
                Case "AdjustFlowDirectioninSinks"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "AdjustFlowDirectioninSinks"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro Adjust Flow Direction in Sinks function"
                        .DisplayName = "Adjust Flow Direction in Sinks"
                        .Factory = factory
                    End With
                    Return gpName
                Case "AdjustFlowDirectioninLakes"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "AdjustFlowDirectioninLakes"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro Adjust Flow Direction in Lakes function"
                        .DisplayName = "Adjust Flow Direction in Lakes"
                        .Factory = factory
                    End With
                    Return gpName
                Case "AssignStreamSlope"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "AssignStreamSlope"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro Assign Stream Slope function"
                        .DisplayName = "Assign Stream Slope"
                        .Factory = factory
                    End With
                    Return gpName
                Case "BurnStreamSlope"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "BurnStreamSlope"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro Burn Stream Slope function"
                        .DisplayName = "Burn Stream Slope"
                        .Factory = factory
                    End With
                    Return gpName
                Case "SinkPrescreen"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "SinkPrescreen"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro Sink Prescreen function"
                        ' DisplayName 'Sink Prescreening' differs from the name 'SinkPrescreen' by
                        ' more than spacing. Changing only the display text leaves lookups intact.
                        ' Changing .Name would also require changing the label here, the label in
                        ' GetFunction and the entry in GetFunctionNames.
                        .DisplayName = "Sink Prescreening"
                        .Factory = factory
                    End With
                    Return gpName
                Case "SinkEvaluation"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "SinkEvaluation"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro Sink Evaluation function"
                        .DisplayName = "Sink Evaluation"
                        .Factory = factory
                    End With
                    Return gpName
                Case "DepressionEvaluation"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "DepressionEvaluation"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro Depression Evaluation function"
                        .DisplayName = "Depression Evaluation"
                        .Factory = factory
                    End With
                    Return gpName
                Case "SinkSelection"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "SinkSelection"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro Sink Selection function"
                        .DisplayName = "Sink Selection"
                        .Factory = factory
                    End With
                    Return gpName
                Case "FlowAccumulation"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "FlowAccumulation"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro Flow Accumulation function"
                        .DisplayName = "Flow Accumulation"
                        .Factory = factory
                    End With
                    Return gpName
                Case "StreamDefinition"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "StreamDefinition"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro Stream Definition function"
                        .DisplayName = "Stream Definition"
                        .Factory = factory
                    End With
                    Return gpName
                Case "StreamSegmentation"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "StreamSegmentation"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro Stream Segmentation function"
                        .DisplayName = "Stream Segmentation"
                        .Factory = factory
                    End With
                    Return gpName
                Case "DrainageLineProcessing"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "DrainageLineProcessing"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro Drainage Line Processing function"
                        .DisplayName = "Drainage Line Processing"
                        .Factory = factory
                    End With
                    Return gpName
                Case "CatchmentGridDelineation"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "CatchmentGridDelineation"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro Catchment Grid Delineation function"
                        .DisplayName = "Catchment Grid Delineation"
                        .Factory = factory
                    End With
                    Return gpName
                Case "CatchmentPolyProcessing"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "CatchmentPolyProcessing"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro Catchment Polygon Processing function"
                        .DisplayName = "Catchment Polygon Processing"
                        .Factory = factory
                    End With
                    Return gpName
                Case "AdjointCatchment"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "AdjointCatchment"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro Adjoint Catchment Processing function"
                        .DisplayName = "Adjoint Catchment Processing"
                        .Factory = factory
                    End With
                    Return gpName
                Case "AccumulateShapes"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "AccumulateShapes"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro Accumulate Shapes function"
                        .DisplayName = "Accumulate Shapes"
                        .Factory = factory
                    End With
                    Return gpName
                Case "GlobalAdjointCatchmentProcessing"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "GlobalAdjointCatchmentProcessing"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro Global Adjoint Catchment Processing function"
                        .DisplayName = "Global Adjoint Catchment Processing"
                        .Factory = factory
                    End With
                    Return gpName
                Case "LevelDEM"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "LevelDEM"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro Level DEM function"
                        ' 'LevelDEM' sits here in the Select, but GetFunctionNames adds it much
                        ' earlier, right after 'SinkSelection'. The enumeration order comes only
                        ' from the GetFunctionNames list.
                        .DisplayName = "Level DEM"
                        .Factory = factory
                    End With
                    Return gpName
                Case "DrainageLineFromStream"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "DrainageLineFromStream"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro DrainageLine from Stream function"
                        .DisplayName = "Drainage Line from Stream"
                        .Factory = factory
                    End With
                    Return gpName
                Case "StreamSegmentationFromDrainageLine"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "StreamSegmentationFromDrainageLine"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro StreamLink from DrainageLine function"
                        .DisplayName = "Stream Segmentation from Drainage Line"
                        .Factory = factory
                    End With
                    Return gpName
                Case "CombineStreamLinkAndSinkLink"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "CombineStreamLinkAndSinkLink"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro Combine StreamLink and SinkLink function"
                        .DisplayName = "Combine Stream Link and Sink Link"
                        .Factory = factory
                    End With
                    Return gpName
                Case "DrainagePointProcessing"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "DrainagePointProcessing"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro DrainagePoint processing function"
                        .DisplayName = "Drainage Point Processing"
                        .Factory = factory
                    End With
                    Return gpName
                Case "AdjustFlowDirectionInStreams"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "AdjustFlowDirectionInStreams"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro Adjust Flow Direction in Streams function"
                        .DisplayName = "Adjust Flow Direction in Streams"
                        .Factory = factory
                    End With
                    Return gpName
                Case "FlowDirectionWithStreams"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "FlowDirectionWithStreams"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro Flow Direction with Stream function"
                        .DisplayName = "Flow Direction with Streams"
                        .Factory = factory
                    End With
                    Return gpName
                Case "BuildWalls"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "BuildWalls"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro Build Walls function"
                        .DisplayName = "Build Walls"
                        .Factory = factory
                    End With
                    Return gpName
                Case "LongestFlowPathForCatchments"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "LongestFlowPathForCatchments"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro Longest Flow Path for Catchments function"
                        .DisplayName = "Longest Flow Path for Catchments"
                        .Factory = factory
                    End With
                    Return gpName
                Case "LongestFlowPathForAdjointCatchments"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "LongestFlowPathForAdjointCatchments"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro Longest Flow Path for Adjoint Catchments function"
                        .DisplayName = "Longest Flow Path for Adjoint Catchments"
                        .Factory = factory
                    End With
                    Return gpName
                Case "Slope"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "Slope"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro Slope function"
                        ' Name and DisplayName are both 'Slope', but they still do different jobs.
                        ' The name is the lookup key and the part joined to the alias in script
                        ' calls, and the display name is what the toolbox shows.
                        .DisplayName = "Slope"
                        .Factory = factory
                    End With
                    Return gpName
                Case "ExtendLines"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "ExtendLines"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro Extend Lines function"
                        .DisplayName = "Extend Lines"
                        .Factory = factory
                    End With
                    Return gpName
                ' "Terrain Preprocessing Workflows" is a different string from "Terrain
                ' Preprocessing", so these batch tools form their own toolset.
                Case "BatchDendriticTerrainPrepro"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "BatchDendriticTerrainPrepro"
                        .Category = "Terrain Preprocessing Workflows"
                        .Description = "Arc Hydro Global batch terrain preprocessing function"
                        .DisplayName = "Batch Dendritic Terrain Preprocessing"
                        .Factory = factory
                    End With
                    Return gpName
                Case "BatchProcessing"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "BatchProcessing"
                        .Category = "Terrain Preprocessing Workflows"
                        .Description = "Arc Hydro Batch processing function"
                        .DisplayName = "Batch Processing"
                        .Factory = factory
                    End With
                    Return gpName
                Case "AssignHydroID"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "AssignHydroID"
                        ' 'Attribute Tools' runs from here through 'AssignRiverOrder'. These tools
                        ' form one unbroken run both in this Select and in the GetFunctionNames
                        ' list.
                        .Category = "Attribute Tools"
                        .Description = "Arc Hydro Assign HydroID function"
                        .DisplayName = "Assign HydroID"
                        .Factory = factory
                    End With
                    Return gpName
                Case "AssignUniqueID"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "AssignUniqueID"
                        .Category = "Attribute Tools"
                        .Description = "Arc Hydro Assign UniqueID function"
                        .DisplayName = "Assign UniqueID"
                        .Factory = factory
                    End With
                    Return gpName
                Case "AccumulateAttributes"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "AccumulateAttributes"
                        .Category = "Attribute Tools"
                        .Description = "Arc Hydro Accumulate Attributes function"
                        .DisplayName = "Accumulate Attributes"
                        .Factory = factory
                    End With
                    Return gpName
                Case "AccumulateMultipleAttributes"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "AccumulateMultipleAttributes"
                        .Category = "Attribute Tools"
                        .Description = "Arc Hydro Accumulate Multiple Attributes function"
                        .DisplayName = "Accumulate Multiple Attributes"
                        .Factory = factory
                    End With
                    Return gpName
                Case "AccumulateLocalParameters"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "AccumulateLocalParameters"
                        .Category = "Attribute Tools"
                        .Description = "Arc Hydro Accumulate Local Parameters function"
                        .DisplayName = "Accumulate Local Parameters"
                        .Factory = factory
                    End With
                    Return gpName
                Case "FindNextDownstreamLine"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "FindNextDownstreamLine"
                        .Category = "Attribute Tools"
                        .Description = "Arc Hydro Find Next Downstream Line function"
                        .DisplayName = "Find Next Downstream Line"
                        .Factory = factory
                    End With
                    Return gpName
                Case "GenerateFNodeTNode"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "GenerateFNodeTNode"
                        .Category = "Attribute Tools"
                        .Description = "Arc Hydro Generate FromNode ToNode function"
                        ' The slash in 'Generate From/To Node for Lines' appears only in display
                        ' text. The tool names in this Select are plain letters and digits, and
                        ' that matters because script calls join them to the alias.
                        .DisplayName = "Generate From/To Node for Lines"
                        .Factory = factory
                    End With
                    Return gpName
                Case "CalculateLengthDownstreamForEdges"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "CalculateLengthDownstreamForEdges"
                        .Category = "Attribute Tools"
                        .Description = "Arc Hydro Calculate Length Downstream for Edges"
                        .DisplayName = "Calculate Length Downstream for Edges"
                        .Factory = factory
                    End With
                    Return gpName
                Case "CalculateLengthDownstreamForJunctions"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "CalculateLengthDownstreamForJunctions"
                        .Category = "Attribute Tools"
                        .Description = "Arc Hydro Calculate Length Downstream for Junctions"
                        .DisplayName = "Calculate Length Downstream for Junctions"
                        .Factory = factory
                    End With
                    Return gpName
                Case "FindNextDownstreamJunction"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "FindNextDownstreamJunction"
                        .Category = "Attribute Tools"
                        .Description = "Arc Hydro Find Next Downstream Junction"
                        .DisplayName = "Find Next Downstream Junction"
                        .Factory = factory
                    End With
                    Return gpName
                Case "StoreAreaOutletsbyNextDownArea"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "StoreAreaOutletsbyNextDownArea"
                        .Category = "Attribute Tools"
                        .Description = "Arc Hydro Store Area Outlets by Next Downstream Area"
                        .DisplayName = "Store Area Outlets by Next Downstream Area"
                        .Factory = factory
                    End With
                    Return gpName
                Case "StoreAreaOutletsbyDrainagePoint"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "StoreAreaOutletsbyDrainagePoint"
                        .Category = "Attribute Tools"
                        .Description = "Arc Hydro Store Area Outlets by Drainage Point Proximity"
                        .DisplayName = "Store Area Outlets by Drainage Point Proximity"
                        .Factory = factory
                    End With
                    Return gpName
                Case "StoreAreaOutletsbyJunctionIntersect"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "StoreAreaOutletsbyJunctionIntersect"
                        .Category = "Attribute Tools"
                        .Description = "Arc Hydro Store Area Outlets by Junction Intersect"
                        .DisplayName = "Store Area Outlets by Junction Intersect"
                        .Factory = factory
                    End With
                    Return gpName
                Case "ComputeGlobalParameters"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "ComputeGlobalParameters"
                        .Category = "Attribute Tools"
                        .Description = "Arc Hydro Compute Global Parameters function"
                        .DisplayName = "Compute Global Parameters"
                        .Factory = factory
                    End With
                    Return gpName
                Case "ComputeSubwatershedParameters"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "ComputeSubwatershedParameters"
                        .Category = "Attribute Tools"
                        .Description = "Arc Hydro Compute Subwatershed Parameters function"
                        .DisplayName = "Compute Subwatershed Parameters"
                        .Factory = factory
                    End With
                    Return gpName
                Case "ComputeLineSegmentParameters"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "ComputeLineSegmentParameters"
                        .Category = "Attribute Tools"
                        .Description = "Arc Hydro Compute Line Segment Parameters function"
                        .DisplayName = "Compute Line Segment Parameters"
                        .Factory = factory
                    End With
                    Return gpName
                Case "ComputeLineParameters"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "ComputeLineParameters"
                        .Category = "Attribute Tools"
                        .Description = "Arc Hydro Compute Line Parameters function"
                        .DisplayName = "Compute Line Parameters"
                        .Factory = factory
                    End With
                    Return gpName
                Case "ComputePointParameters"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "ComputePointParameters"
                        .Category = "Attribute Tools"
                        .Description = "Arc Hydro Compute Point Parameters function"
                        .DisplayName = "Compute Point Parameters"
                        .Factory = factory
                    End With
                    Return gpName
                Case "AssignRiverOrder"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "AssignRiverOrder"
                        .Category = "Attribute Tools"
                        .Description = "Arc Hydro Assign River Order function"
                        .DisplayName = "Assign River Order"
                        .Factory = factory
                    End With
                    Return gpName
                Case "CreateThiessenPolygons"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "CreateThiessenPolygons"
                        ' 'Utility' covers these cases and also 'UpdateVectorData' and
                        ' 'TerrainProfile', whose cases sit much further down. Position in the
                        ' Select plays no part in the grouping.
                        .Category = "Utility"
                        .Description = "Arc Hydro Create Thiessen Polygons function"
                        .DisplayName = "Create Thiessen Polygons"
                        .Factory = factory
                    End With
                    Return gpName
                Case "IntersectAreas"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "IntersectAreas"
                        .Category = "Utility"
                        .Description = "Arc Hydro Intersect Areas function"
                        .DisplayName = "Intersect Areas"
                        .Factory = factory
                    End With
                    Return gpName
                Case "WeightedAverage"
                    gpName = CType(fName, IGPName)
                    With gpName
                        ' 'WeightedAverage' is the name GetFunction maps to AHTransferValue. The
                        ' display text follows the label's wording, not the class's.
                        .Name = "WeightedAverage"
                        .Category = "Utility"
                        .Description = "Arc Hydro Weighted Average function"
                        .DisplayName = "Weighted Average"
                        .Factory = factory
                    End With
                    Return gpName
                Case "GenerateProcessingUnits"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "GenerateProcessingUnits"
                        .Category = "Utility"
                        .Description = "Arc Hydro Generate Processing Units function"
                        .DisplayName = "Generate Processing Units"
                        .Factory = factory
                    End With
                    Return gpName
                Case "CreateUnitPatchByNearNeighborMethod"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "CreateUnitPatchByNearNeighborMethod"
                        .Category = "Utility"
                        ' This Description has no 'Arc Hydro' prefix, unlike many other entries.
                        ' Description text follows no enforced pattern, and nothing in this class
                        ' reads it back.
                        .Description = "Create Unit Patch By Near Neighbor Method"
                        .DisplayName = "Create Unit Patch By Near Neighbor Method"
                        .Factory = factory
                    End With
                    Return gpName
                Case "CreateUnitPatchByStencilMethod"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "CreateUnitPatchByStencilMethod"
                        .Category = "Utility"
                        .Description = "Create Unit Patch By Stencil Method"
                        .DisplayName = "Create Unit Patch By Stencil Method"
                        .Factory = factory
                    End With
                    Return gpName
                Case "CreateGreenAmptParamRasters"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "CreateGreenAmptParamRasters"
                        ' The ampersand in 'H&H Modeling' is a literal character of the string.
                        ' Every case meant for this toolset has to reproduce the whole string
                        ' character for character.
                        .Category = "H&H Modeling"
                        .Description = "Arc Hydro Green and Ampt Parameter Rasters function"
                        .DisplayName = "Create Green and Ampt Parameter Rasters"
                        .Factory = factory
                    End With
                    Return gpName
                Case "ComputeGreenAmptParameters"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "ComputeGreenAmptParameters"
                        .Category = "H&H Modeling"
                        .Description = "Arc Hydro Green and Ampt Parameters function"
                        .DisplayName = "Compute Green and Ampt Parameters"
                        .Factory = factory
                    End With
                    Return gpName
                Case "ComputeGreenAmptExcessRain"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "ComputeGreenAmptExcessRain"
                        .Category = "H&H Modeling"
                        .Description = "Arc Hydro Green and Ampt Calculation function"
                        .DisplayName = "Compute Green and Ampt Excess Rainfall"
                        .Factory = factory
                    End With
                    Return gpName
                Case "ExportToICPRGAParams"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "ExportToICPRGAParams"
                        .Category = "H&H Modeling"
                        .Description = "Arc Hydro Export to ICPR GA Subbasin Info function"
                        .DisplayName = "Export to ICPR Green and Ampt Parameters"
                        .Factory = factory
                    End With
                    Return gpName
                Case "ExportToICPRGARainfallExcess"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "ExportToICPRGARainfallExcess"
                        .Category = "H&H Modeling"
                        .Description = "Arc Hydro Export to ICPR Impervious SCS function"
                        .DisplayName = "Export to ICPR Green and Ampt Rainfall Excess"
                        .Factory = factory
                    End With
                    Return gpName
                Case "AccumulateIncrementalTimeSeries"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "AccumulateIncrementalTimeSeries"
                        .Category = "H&H Modeling"
                        .Description = "Arc Hydro Accumulate Incremental Time Series function"
                        .DisplayName = "Accumulate Incremental TimeSeries"
                        .Factory = factory
                    End With
                    Return gpName
                Case "GenerateTR55ZoneGrid"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "GenerateTR55ZoneGrid"
                        .Category = "H&H Modeling"
                        .Description = "Generate TR55 Zone Grid"
                        .DisplayName = "Generate TR55 Zone Grid"
                        .Factory = factory
                    End With
                    Return gpName
                Case "ComputeTimeofConcentration"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "ComputeTimeofConcentration"
                        .Category = "H&H Modeling"
                        .Description = "Compute Time of Concentration"
                        .DisplayName = "Compute Time of Concentration"
                        .Factory = factory
                    End With
                    Return gpName
                Case "DefineTR55ZonesforLongestFlowPath"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "DefineTR55ZonesforLongestFlowPath"
                        .Category = "H&H Modeling"
                        .Description = "Define TR55 Zones for Longest Flow Path"
                        .DisplayName = "Define TR55 Zones for Longest Flow Path"
                        .Factory = factory
                    End With
                    Return gpName
                ' The name keeps a lowercase 'of' and 'for', and GetFunctionNames uses the same
                ' form. The same holds for 'DefineTR55ZonesforLongestFlowPath' above.
                Case "ComputeTimeofConcentrationforLongestFlowPath"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "ComputeTimeofConcentrationforLongestFlowPath"
                        .Category = "H&H Modeling"
                        .Description = "Compute Time of Concentration for Longest Flow Path"
                        .DisplayName = "Compute Time of Concentration for Longest Flow Path"
                        .Factory = factory
                    End With
                    Return gpName
                Case "ComputeTtPreferentialLink"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "ComputeTtPreferentialLink"
                        .Category = "H&H Modeling"
                        .Description = "Compute Travel Time for Preferential Link"
                        .DisplayName = "Compute Travel Time for Preferential Link"
                        .Factory = factory
                    End With
                    Return gpName
                Case "ComputeTcGroupBasin"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "ComputeTcGroupBasin"
                        .Category = "H&H Modeling"
                        .Description = "Compute Travel Time for Group Basin"
                        .DisplayName = "Compute Time of Concentration for Group Basin"
                        .Factory = factory
                    End With
                    Return gpName
                Case "RunHMS"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "RunHMS"
                        .Category = "H&H Modeling"
                        ' Description and DisplayName are the same short phrase for this tool and
                        ' its neighbors. Either can be reworded without touching the three tables
                        ' that must stay in step.
                        .Description = "Run HMS"
                        .DisplayName = "Run HMS"
                        .Factory = factory
                    End With
                    Return gpName
                Case "UpdateRASFlow"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "UpdateRASFlow"
                        .Category = "H&H Modeling"
                        .Description = "Update RAS Flow"
                        .DisplayName = "Update RAS Flow"
                        .Factory = factory
                    End With
                    Return gpName
                Case "RunRAS"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "RunRAS"
                        .Category = "H&H Modeling"
                        .Description = "Run RAS"
                        .DisplayName = "Run RAS"
                        .Factory = factory
                    End With
                    Return gpName
                ' 'SDFToXML' carries the H&H Modeling category, although the XML tools use 'GIS
                ' Data Exchange'. Its Category string alone decides where it appears.
                Case "SDFToXML"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "SDFToXML"
                        .Category = "H&H Modeling"
                        .Description = "SDF to XML"
                        .DisplayName = "SDF to XML"
                        .Factory = factory
                    End With
                    Return gpName
                Case "ExportToDSS"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "ExportToDSS"
                        .Category = "H&H Modeling"
                        .Description = "Export to DSS"
                        .DisplayName = "Export to DSS"
                        .Factory = factory
                    End With
                    Return gpName
                Case "ImportFromDSS"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "ImportFromDSS"
                        .Category = "H&H Modeling"
                        .Description = "Import from DSS"
                        .DisplayName = "Import from DSS"
                        .Factory = factory
                    End With
                    Return gpName
                Case "ExportToXML"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "ExportToXML"
                        ' 'GIS Data Exchange' is used by exactly six tools: the three XML tools,
                        ' the tool-parameter export and the two spreadsheet transfers.
                        .Category = "GIS Data Exchange"
                        .Description = "Arc Hydro GIS Data Exchange - Export"
                        .DisplayName = "Export GIS Data to XML"
                        .Factory = factory
                    End With
                    Return gpName
                Case "TransformXML"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "TransformXML"
                        .Category = "GIS Data Exchange"
                        .Description = "Arc Hydro GIS Data Exchange - Transform"
                        .DisplayName = "Transform XML"
                        .Factory = factory
                    End With
                    Return gpName
                Case "ImportFromXML"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "ImportFromXML"
                        .Category = "GIS Data Exchange"
                        .Description = "Arc Hydro GIS Data Exchange - Import"
                        .DisplayName = "Import from XML"
                        .Factory = factory
                    End With
                    Return gpName
                Case "ExportToolParameters"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "ExportToolParameters"
                        .Category = "GIS Data Exchange"
                        .Description = "Arc Hydro Export Tool Parameters function"
                        .DisplayName = "Export Tool Parameters"
                        .Factory = factory
                    End With
                    Return gpName
                Case "MapToExcel"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "MapToExcel"
                        .Category = "GIS Data Exchange"
                        .Description = "Arc Hydro Map To Excel function"
                        .DisplayName = "Map to Excel"
                        .Factory = factory
                    End With
                    Return gpName
                Case "ExcelToMap"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "ExcelToMap"
                        .Category = "GIS Data Exchange"
                        .Description = "Arc Hydro Excel To Map function"
                        .DisplayName = "Excel to Map"
                        .Factory = factory
                    End With
                    Return gpName
                Case "DrainageBoundaryDefinition"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "DrainageBoundaryDefinition"
                        ' 'Terrain Morphology' covers the run of cases from here to
                        ' 'ModifyTerminalSinkinGroupBasin'. In GetFunctionNames the same tools are
                        ' added together, from 'DrainageBoundaryDefinition' to
                        ' 'SetFlowDirectionUsingPreferentialLink'.
                        .Category = "Terrain Morphology"
                        .Description = "Arc Hydro Terrain Morphology - Drainage Boundary Definition"
                        .DisplayName = "Drainage Boundary Definition"
                        .Factory = factory
                    End With
                    Return gpName
                Case "DrainageBoundaryDirection"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "DrainageBoundaryDirection"
                        .Category = "Terrain Morphology"
                        .Description = "Arc Hydro Terrain Morphology - Drainage Boundary Direction"
                        .DisplayName = "Drainage Boundary Direction"
                        .Factory = factory
                    End With
                    Return gpName
                Case "CrossSectionDirection"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "CrossSectionDirection"
                        .Category = "Terrain Morphology"
                        .Description = "Arc Hydro Terrain Morphology - Cross Section Direction"
                        .DisplayName = "Cross Section Direction"
                        .Factory = factory
                    End With
                    Return gpName
                ' 'DrainageConnectivityCharacterization' comes before
                ' 'DrainageAreaCharacterization' here, while GetFunction has them the other way
                ' round. Either order works because each Select matches by label.
                Case "DrainageConnectivityCharacterization"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "DrainageConnectivityCharacterization"
                        .Category = "Terrain Morphology"
                        .Description = "Arc Hydro Terrain Morphology - Drainage Connectivity Characterization"
                        .DisplayName = "Drainage Connectivity Characterization"
                        .Factory = factory
                    End With
                    Return gpName
                Case "DrainageAreaCharacterization"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "DrainageAreaCharacterization"
                        .Category = "Terrain Morphology"
                        .Description = "Arc Hydro Terrain Morphology - Drainage Area Characterization"
                        .DisplayName = "Drainage Area Characterization"
                        .Factory = factory
                    End With
                    Return gpName
                Case "ElevationWidthAreaCharacterization"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "ElevationWidthAreaCharacterization"
                        .Category = "Terrain Morphology"
                        .Description = "Arc Hydro Terrain Morphology - EWA Characterization"
                        ' The display text is hyphenated as 'Elevation-Width-Area' and the
                        ' Description uses an abbreviation. Neither affects lookup, which uses
                        ' only the unhyphenated name.
                        .DisplayName = "Elevation-Width-Area Characterization"
                        .Factory = factory
                    End With
                    Return gpName
                Case "StationElevationCharacterization"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "StationElevationCharacterization"
                        .Category = "Terrain Morphology"
                        .Description = "Arc Hydro Terrain Morphology - SE Characterization"
                        .DisplayName = "Station-Elevation Characterization"
                        .Factory = factory
                    End With
                    Return gpName
                Case "DrainageBoundarySmoothing"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "DrainageBoundarySmoothing"
                        .Category = "Terrain Morphology"
                        .Description = "Arc Hydro Terrain Morphology - Drainage Boundary Smoothing"
                        .DisplayName = "Drainage Boundary Smoothing"
                        .Factory = factory
                    End With
                    Return gpName
                Case "ConnectControlStructureJunctions"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "ConnectControlStructureJunctions"
                        .Category = "Terrain Morphology"
                        .Description = "Arc Hydro Terrain Morphology - Connect Control Structure Junctions"
                        .DisplayName = "Connect Control Structure Junctions"
                        .Factory = factory
                    End With
                    Return gpName
                Case "ConnectHydroJunctions"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "ConnectHydroJunctions"
                        .Category = "Terrain Morphology"
                        .Description = "Arc Hydro Terrain Morphology - Connect Hydro Junctions"
                        .DisplayName = "Connect HydroJunctions"
                        .Factory = factory
                    End With
                    Return gpName
                Case "SinkIdentificationByHEP"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "SinkIdentificationByHEP"
                        .Category = "Terrain Morphology"
                        .Description = "Arc Hydro Terrain Morphology - Identify Sinks Using HEP"
                        .DisplayName = "Sink Identification by HEP"
                        .Factory = factory
                    End With
                    Return gpName
                Case "DefineOverlandPreferentialNodeLink"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "DefineOverlandPreferentialNodeLink"
                        .Category = "Terrain Morphology"
                        .Description = "Arc Hydro Terrain Morphology - Define Overland Preferential Node Link"
                        .DisplayName = "Define Overland Preferential Node Link Schema"
                        .Factory = factory
                    End With
                    Return gpName
                ' The name keeps 'HydroEdges' here and in GetFunctionNames, but the class
                ' GetFunction creates for it drops those words. Only the name string ties the
                ' three tables together.
                Case "AddLinearStructureHydroEdgesToPreferentialLink"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "AddLinearStructureHydroEdgesToPreferentialLink"
                        .Category = "Terrain Morphology"
                        .Description = "Arc Hydro Terrain Morphology - Add Linear Structure to Preferential Link"
                        .DisplayName = "Add Linear Structure HydroEdges to Preferential Link"
                        .Factory = factory
                    End With
                    Return gpName
                Case "AddPointStructureHydroEdgesToPreferentialLink"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "AddPointStructureHydroEdgesToPreferentialLink"
                        .Category = "Terrain Morphology"
                        .Description = "Arc Hydro Terrain Morphology - Add Point Structure to Preferential Link"
                        .DisplayName = "Add Point Structure HydroEdges to Preferential Link"
                        .Factory = factory
                    End With
                    Return gpName
                Case "FlipPreferentialPath"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "FlipPreferentialPath"
                        .Category = "Terrain Morphology"
                        .Description = "Arc Hydro Terrain Morphology - Flip Preferential Path"
                        .DisplayName = "Flip Preferential Path"
                        .Factory = factory
                    End With
                    Return gpName
                Case "SelectUpstreamCatchmentsUsingPreferentialLink"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "SelectUpstreamCatchmentsUsingPreferentialLink"
                        .Category = "Terrain Morphology"
                        .Description = "Arc Hydro Terrain Morphology - Select Upstream Catchments Using Preferential Node Link"
                        .DisplayName = "Select Upstream Catchments using Preferential Link"
                        .Factory = factory
                    End With
                    Return gpName
                Case "GroupSelectedCatchments"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "GroupSelectedCatchments"
                        .Category = "Terrain Morphology"
                        .Description = "Arc Hydro Terrain Morphology - Group Selected Catchments"
                        .DisplayName = "Group Selected Catchments"
                        .Factory = factory
                    End With
                    Return gpName
                Case "UngroupSelectedCatchments"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "UngroupSelectedCatchments"
                        .Category = "Terrain Morphology"
                        .Description = "Arc Hydro Terrain Morphology - Ungroup Selected Catchments"
                        .DisplayName = "Ungroup Selected Catchments"
                        .Factory = factory
                    End With
                    Return gpName
                Case "GenerateGroupBasin"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "GenerateGroupBasin"
                        .Category = "Terrain Morphology"
                        .Description = "Arc Hydro Terrain Morphology - Generate Group Basin"
                        .DisplayName = "Generate Group Basin"
                        .Factory = factory
                    End With
                    Return gpName
                Case "GenerateGroupJunction"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "GenerateGroupJunction"
                        .Category = "Terrain Morphology"
                        .Description = "Arc Hydro Terrain Morphology - Generate Group Junction"
                        .DisplayName = "Generate Group Junction"
                        .Factory = factory
                    End With
                    Return gpName
                Case "GroupTerrainProcessing"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "GroupTerrainProcessing"
                        .Category = "Terrain Morphology"
                        .Description = "Arc Hydro Terrain Morphology - Group Terrain Processing"
                        .DisplayName = "Group Terrain Processing"
                        .Factory = factory
                    End With
                    Return gpName
                Case "GenerateGroupLink"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "GenerateGroupLink"
                        .Category = "Terrain Morphology"
                        .Description = "Arc Hydro Terrain Morphology - Generate Group Link"
                        .DisplayName = "Generate Group Link"
                        .Factory = factory
                    End With
                    Return gpName
                Case "UpdatePreferentialNodeLink"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "UpdatePreferentialNodeLink"
                        .Category = "Terrain Morphology"
                        .Description = "Arc Hydro Terrain Morphology - Update Overland Preferential Node Link"
                        .DisplayName = "Update Preferential Node Link Schema"
                        .Factory = factory
                    End With
                    Return gpName
                Case "SetFlowDirectionUsingPreferentialLink"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "SetFlowDirectionUsingPreferentialLink"
                        .Category = "Terrain Morphology"
                        .Description = "Arc Hydro Terrain Morphology - Set Flow Direction to HydroEdges using Preferential Links"
                        .DisplayName = "Set Flow Direction Using Preferential Link"
                        .Factory = factory
                    End With
                    Return gpName
                Case "RemoveDuplicateTerminalSinksfromGroupBasin"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "RemoveDuplicateTerminalSinksfromGroupBasin"
                        .Category = "Terrain Morphology"
                        .Description = "Arc Hydro Terrain Morphology - Remove Duplicate Terminal Sinks from Group Basin"
                        .DisplayName = "Remove Duplicate Terminal Sinks from Group Basin"
                        .Factory = factory
                    End With
                    Return gpName
                Case "ModifyTerminalSinkinGroupBasin"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "ModifyTerminalSinkinGroupBasin"
                        .Category = "Terrain Morphology"
                        .Description = "Arc Hydro Terrain Morphology - Modify Terminal Sink in Group Basin"
                        .DisplayName = "Modify Terminal Sink in Group Basin"
                        .Factory = factory
                    End With
                    Return gpName
                Case "HydroNetworkGeneration"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "HydroNetworkGeneration"
                        ' 'Network Tools' is used by exactly four cases: hydro network generation,
                        ' node-link schema generation, and setting and storing flow direction.
                        .Category = "Network Tools"
                        .Description = "Arc Hydro Network Tools - Hydro Network Generation"
                        .DisplayName = "Hydro Network Generation"
                        .Factory = factory
                    End With
                    Return gpName
                Case "NodeLinkSchemaGeneration"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "NodeLinkSchemaGeneration"
                        .Category = "Network Tools"
                        .Description = "Arc Hydro Network Tools - Node Link Schema Generation"
                        .DisplayName = "Node Link Schema Generation"
                        .Factory = factory
                    End With
                    Return gpName
                Case "SetFlowDirection"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "SetFlowDirection"
                        .Category = "Network Tools"
                        .Description = "Arc Hydro Network Tools - Set Flow Direction"
                        .DisplayName = "Set Flow Direction"
                        .Factory = factory
                    End With
                    Return gpName
                Case "StoreFlowDirection"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "StoreFlowDirection"
                        .Category = "Network Tools"
                        .Description = "Arc Hydro Network Tools - Store Flow Direction"
                        .DisplayName = "Store Flow Direction"
                        .Factory = factory
                    End With
                    Return gpName
                Case "WatershedDelineation"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "WatershedDelineation"
                        ' 'Watershed Processing' starts here. It also covers
                        ' 'RemoveStreamPseudoNodes' and 'CreateAnalysisLine' further down.
                        .Category = "Watershed Processing"
                        .Description = "Arc Hydro Watershed Processing - Watershed Delineation"
                        .DisplayName = "Watershed Delineation"
                        .Factory = factory
                    End With
                    Return gpName
                Case "BatchWatershedDelineation"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "BatchWatershedDelineation"
                        .Category = "Watershed Processing"
                        .Description = "Arc Hydro Watershed Processing - Batch Watershed Delineation"
                        .DisplayName = "Batch Watershed Delineation"
                        .Factory = factory
                    End With
                    Return gpName
                Case "BatchSubwatershedDelineation"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "BatchSubwatershedDelineation"
                        .Category = "Watershed Processing"
                        .Description = "Arc Hydro Watershed Processing - Batch Subwatershed Delineation"
                        .DisplayName = "Batch Subwatershed Delineation"
                        .Factory = factory
                    End With
                    Return gpName
                Case "BatchGlobalWatershedDelineation"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "BatchGlobalWatershedDelineation"
                        .Category = "Watershed Processing"
                        .Description = "Arc Hydro Watershed Processing - Batch Global Watershed Delineation"
                        .DisplayName = "Batch Global Watershed Delineation"
                        .Factory = factory
                    End With
                    Return gpName
                Case "BatchWatershedDelineationForPolygons"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "BatchWatershedDelineationForPolygons"
                        .Category = "Watershed Processing"
                        .Description = "Arc Hydro Watershed Processing - Batch Watershed Delineation for Polygons"
                        .DisplayName = "Batch Watershed Delineation for Polygons"
                        .Factory = factory
                    End With
                    Return gpName
                Case "DelineateFromMultipleInletsAndOutlets"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "DelineateFromMultipleInletsAndOutlets"
                        .Category = "Watershed Processing"
                        .Description = "Arc Hydro Watershed Processing - Delineate from Multiple Inlets and Outlets"
                        .DisplayName = "Delineate from Multiple Inlets and Outlets"
                        .Factory = factory
                    End With
                    Return gpName
                Case "DrainageAreaCentroid"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "DrainageAreaCentroid"
                        .Category = "Watershed Processing"
                        .Description = "Arc Hydro Watershed Processing - Drainage Area Centroid"
                        .DisplayName = "Drainage Area Centroid"
                        .Factory = factory
                    End With
                    Return gpName
                Case "LongestFlowPath"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "LongestFlowPath"
                        .Category = "Watershed Processing"
                        .Description = "Arc Hydro Watershed Processing - Longest Flow Path"
                        .DisplayName = "Longest Flow Path"
                        .Factory = factory
                    End With
                    Return gpName
                Case "LongestFlowPathForWatersheds"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "LongestFlowPathForWatersheds"
                        .Category = "Watershed Processing"
                        .Description = "Arc Hydro Watershed Processing - Longest Flow Path for Watersheds"
                        .DisplayName = "Longest Flow Path for Watersheds"
                        .Factory = factory
                    End With
                    Return gpName
                Case "LongestFlowPathForSubwatersheds"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "LongestFlowPathForSubwatersheds"
                        .Category = "Watershed Processing"
                        .Description = "Arc Hydro Watershed Processing - Longest Flow Path for Subwatersheds"
                        .DisplayName = "Longest Flow Path for Subwatersheds"
                        .Factory = factory
                    End With
                    Return gpName
                Case "MainFlowPath"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "MainFlowPath"
                        .Category = "Watershed Processing"
                        .Description = "Arc Hydro Watershed Processing - Main Flow Path"
                        .DisplayName = "Main Flow Path"
                        .Factory = factory
                    End With
                    Return gpName
                Case "Construct3DLine"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "Construct3DLine"
                        .Category = "Watershed Processing"
                        .Description = "Arc Hydro Watershed Processing - Construct 3D Line"
                        .DisplayName = "Construct 3D Line"
                        .Factory = factory
                    End With
                    Return gpName
                Case "Smooth3DLine"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "Smooth3DLine"
                        .Category = "Watershed Processing"
                        .Description = "Arc Hydro Watershed Processing - Smooth 3D Line"
                        .DisplayName = "Smooth 3D Line"
                        .Factory = factory
                    End With
                    Return gpName
                Case "FlowPathParametersFrom2DLine"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "FlowPathParametersFrom2DLine"
                        .Category = "Watershed Processing"
                        .Description = "Arc Hydro Watershed Processing - Flow Path Parameters from 2D Line"
                        .DisplayName = "Flow Path Parameters from 2D Line"
                        .Factory = factory
                    End With
                    Return gpName
                Case "FlowPathParametersFrom3DLine"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "FlowPathParametersFrom3DLine"
                        .Category = "Watershed Processing"
                        .Description = "Arc Hydro Watershed Processing - Flow Path Parameters from 3D Line"
                        .DisplayName = "Flow Path Parameters from 3D Line"
                        .Factory = factory
                    End With
                    Return gpName
                ' Where a case sits in this Select does not matter; the Category string alone
                ' decides the toolset. This tool goes to Watershed Processing even though similar
                ' utility tools sit nearby.
                Case "RemoveStreamPseudoNodes"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "RemoveStreamPseudoNodes"
                        .Category = "Watershed Processing"
                        .Description = "Stream Pseudo Node Removing"
                        .DisplayName = "Remove Stream Pseudo Nodes"
                        .Factory = factory
                    End With
                    Return gpName
                Case "CreateAnalysisLine"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "CreateAnalysisLine"
                        .Category = "Watershed Processing"
                        .Description = "Create Analysis Line"
                        .DisplayName = "Create Analysis Line"
                        .Factory = factory
                    End With
                    Return gpName
                ' These flow tools are listed after the Watershed Processing cases but carry the
                ' "H&H Modeling" category, so they appear with the other H&H Modeling tools.
                Case "ComputeFlows"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "ComputeFlows"
                        .Category = "H&H Modeling"
                        .Description = "Arc Hydro H&H Modeling - Compute Flows"
                        .DisplayName = "Compute Flows"
                        .Factory = factory
                    End With
                    Return gpName
                Case "RecomputeFlows"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "RecomputeFlows"
                        .Category = "H&H Modeling"
                        .Description = "Arc Hydro H&H Modeling - Recompute Flows"
                        .DisplayName = "Recompute Flows"
                        .Factory = factory
                    End With
                    Return gpName
                Case "EditComputedParameters"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "EditComputedParameters"
                        .Category = "H&H Modeling"
                        .Description = "Arc Hydro H&H Modeling - Edit Computed Parameters"
                        .DisplayName = "Edit Computed Parameters"
                        .Factory = factory
                    End With
                    Return gpName
                Case "TraceFromOutlet"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "TraceFromOutlet"
                        .Category = "H&H Modeling"
                        .Description = "Arc Hydro H&H Modeling - Trace from Outlet"
                        .DisplayName = "Trace from Outlet"
                        .Factory = factory
                    End With
                    Return gpName
                Case "StreamstatsComputeStreamgageFlows"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "StreamstatsComputeStreamgageFlows"
                        .Category = "H&H Modeling"
                        .Description = "Arc Hydro H&H Modeling - Compute Streamgage Flows"
                        ' The DisplayName starts with 'Streamstats' but the Description does not.
                        ' The name carries the same prefix, so the name and the display text agree
                        ' on it.
                        .DisplayName = "Streamstats Compute Streamgage Flows"
                        .Factory = factory
                    End With
                    Return gpName
                Case "StreamstatsRecomputeStreamgageFlows"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "StreamstatsRecomputeStreamgageFlows"
                        .Category = "H&H Modeling"
                        .Description = "Arc Hydro H&H Modeling - Recompute Streamgage Flows"
                        .DisplayName = "Streamstats Recompute Streamgage Flows"
                        .Factory = factory
                    End With
                    Return gpName
                Case "StreamstatsDoNHDTrace"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "StreamstatsDoNHDTrace"
                        .Category = "H&H Modeling"
                        .Description = "Arc Hydro H&H Modeling - Do NHD Trace"
                        .DisplayName = "Streamstats Do NHD Trace"
                        .Factory = factory
                    End With
                    Return gpName
                Case "StreamstatsFindNetworkPath"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "StreamstatsFindNetworkPath"
                        .Category = "H&H Modeling"
                        .Description = "Arc Hydro H&H Modeling - Find Network Path"
                        .DisplayName = "Streamstats Find Network Path"
                        .Factory = factory
                    End With
                    Return gpName
                Case "StreamstatsTracetoNetwork"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "StreamstatsTracetoNetwork"
                        .Category = "H&H Modeling"
                        .Description = "Arc Hydro H&H Modeling - Trace to Network"
                        .DisplayName = "Streamstats Trace to Network"
                        .Factory = factory
                    End With
                    Return gpName
                Case "StreamstatsFlowPathTrace"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "StreamstatsFlowPathTrace"
                        .Category = "H&H Modeling"
                        .Description = "Arc Hydro H&H Modeling - Flow Path Trace"
                        .DisplayName = "Streamstats Flow Path Trace"
                        .Factory = factory
                    End With
                    Return gpName
                Case "StreamstatsCreate3DLine"
                    ' 'StreamstatsCreate3DLine' goes to H&H Modeling, while 'Construct3DLine'
                    ' above goes to Watershed Processing. Similar wording in two names does not
                    ' group them.
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "StreamstatsCreate3DLine"
                        .Category = "H&H Modeling"
                        .Description = "Arc Hydro H&H Modeling - Create 3D Line"
                        .DisplayName = "Streamstats Create 3D Line"
                        .Factory = factory
                    End With
                    Return gpName
                Case "UpdateVectorData"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "UpdateVectorData"
                        .Category = "Utility"
                        .Description = "Update Vector Data"
                        .DisplayName = "Update Vector Data"
                        .Factory = factory
                    End With
                    Return gpName
                Case "TerrainProfile"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "TerrainProfile"
                        .Category = "Utility"
                        .Description = "Terrain Profile"
                        .DisplayName = "Terrain Profile"
                        .Factory = factory
                    End With
                    Return gpName
                ' StreamQC is placed among the Utility cases but its category is Terrain
                ' Preprocessing, which is where it appears.
                Case "StreamQC"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "StreamQC"
                        .Category = "Terrain Preprocessing"
                        .Description = "Stream QC"
                        .DisplayName = "Stream QC"
                        .Factory = factory
                    End With
                    Return gpName
                Case "ThinCrossSection"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "ThinCrossSection"
                        .Category = "H&H Modeling"
                        .Description = "X-Line Thining"
                        ' DisplayName 'Thin Cross-Section' has a hyphen the name lacks.
                        ' GetFunction matches the name 'ThinCrossSection' to AHXLineThinning.
                        .DisplayName = "Thin Cross-Section"
                        .Factory = factory
                    End With
                    Return gpName
                Case "StreamstatsGlobalWatershedDelineation"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "StreamstatsGlobalWatershedDelineation"
                        .Category = "H&H Modeling"
                        .Description = "Arc Hydro H&H Modeling - Streamstats Global Watershed Delineation"
                        .DisplayName = "Streamstats Global Watershed Delineation"
                        .Factory = factory
                    End With
                    Return gpName
                Case "StreamstatsGlobalParameters"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "StreamstatsGlobalParameters"
                        .Category = "H&H Modeling"
                        .Description = "Arc Hydro H&H Modeling - Streamstats Compute Global Parameters"
                        .DisplayName = "Streamstats Global Parameters"
                        .Factory = factory
                    End With
                    Return gpName
                Case "StreamstatsGlobalParametersServer"
                    gpName = CType(fName, IGPName)
                    With gpName
                        ' The 'Server' suffix stays in the name, so this is a tool distinct from
                        ' 'StreamstatsGlobalParameters' just above, with its own toolbox entry and
                        ' its own class in GetFunction.
                        .Name = "StreamstatsGlobalParametersServer"
                        .Category = "H&H Modeling"
                        .Description = "Arc Hydro H&H Modeling - Streamstats Compute Global Parameters Server"
                        .DisplayName = "Streamstats Global Parameters Server"
                        .Factory = factory
                    End With
                    Return gpName
                Case "StreamstatsEditParametersandRecomputeFlows"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "StreamstatsEditParametersandRecomputeFlows"
                        .Category = "H&H Modeling"
                        .Description = "Arc Hydro H&H Modeling - Streamstats Edit Parameters and Recompute Flows Server"
                        .DisplayName = "Streamstats Edit Parameters and Recompute Flows"
                        .Factory = factory
                    End With
                    Return gpName
                ' Point Characterization is used only by this tool and SnapPoint. Both strings
                ' must stay the same for the two tools to share a toolset.
                Case "GenerateFlowPath"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "GenerateFlowPath"
                        .Category = "Point Characterization"
                        .Description = "Arc Hydro Point Characterization - Generate Flow Path"
                        .DisplayName = "Generate Flow Path"
                        .Factory = factory
                    End With
                    Return gpName
                Case "SnapPoint"
                    gpName = CType(fName, IGPName)
                    With gpName
                        .Name = "SnapPoint"
                        .Category = "Point Characterization"
                        .Description = "Arc Hydro Point Characterization - Snap Point"
                        .DisplayName = "Snap Point"
                        .Factory = factory
                    End With
                    Return gpName
                ' An unknown name returns Nothing. GetFunctionNames adds whatever comes back here
                ' without checking it.
                Case Else
                    ' No name object is returned here, and the GPFunctionName created before the
                    ' Select is simply dropped.
                    Return Nothing

            End Select
        Catch ex As Exception
            ' Any exception while filling the name is discarded and reported as Nothing, the same
            ' result as an unknown name.
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Builds the full catalog the host reads to populate the toolbox. It creates one EnumGPName,
    ''' then adds one name object per tool by calling GetFunctionName with each literal, and the
    ''' caller sees the entries in the order of these calls. With 156 Add calls the list holds 156
    ''' entries. The literals here are a third copy of the tool names that GetFunctionName and
    ''' GetFunction also hold.
    ''' </summary>
    Public Function GetFunctionNames() As IEnumGPName Implements IGPFunctionFactory.GetFunctionNames
        '
        ' Enumerate the names of the functions supported by this factory.
        ' The number of names in this list must match the number of GPFunctions implemented
        ' in this GPFunctionFactory.
        '
        Try
            ' EnumGPName is filled through IArray and handed back through IEnumGPName at the end;
            ' the same object serves both interfaces.
            Dim functionNames As IArray = New EnumGPName

            ' Every name listed here needs a case in GetFunctionName and a case in GetFunction,
            ' spelled exactly the same. Without the first, Nothing is added to the list in its
            ' place. Without the second, the tool is listed but cannot be created.
            functionNames.Add(GetFunctionName("SetTargetLocations"))
            ' The Adds run in a fixed sequence. Inserting a tool anywhere in this list changes
            ' only its position in the enumeration, not its toolset, which comes from Category.
            functionNames.Add(GetFunctionName("SetBatchTargetLocations"))
            functionNames.Add(GetFunctionName("CreateDrainageLineStructures"))
            functionNames.Add(GetFunctionName("DEMReconditioning"))
            functionNames.Add(GetFunctionName("DEMReconditioningfromStreamGrid"))
            functionNames.Add(GetFunctionName("FillSinks"))
            functionNames.Add(GetFunctionName("FlowDirection"))
            functionNames.Add(GetFunctionName("FlowDirWithSinks"))
            functionNames.Add(GetFunctionName("AdjustFlowDirectioninSinks"))
            functionNames.Add(GetFunctionName("AdjustFlowDirectioninLakes"))
            functionNames.Add(GetFunctionName("AssignStreamSlope"))
            functionNames.Add(GetFunctionName("BurnStreamSlope"))
            functionNames.Add(GetFunctionName("SinkPrescreen"))
            functionNames.Add(GetFunctionName("SinkEvaluation"))
            functionNames.Add(GetFunctionName("DepressionEvaluation"))
            functionNames.Add(GetFunctionName("SinkSelection"))
            ' 'LevelDEM' and the next four tools are added here, before 'FlowAccumulation',
            ' although their cases come later in both Selects. The list order and the Select
            ' orders are independent.
            functionNames.Add(GetFunctionName("LevelDEM"))
            functionNames.Add(GetFunctionName("DrainageLineFromStream"))
            functionNames.Add(GetFunctionName("StreamSegmentationFromDrainageLine"))
            functionNames.Add(GetFunctionName("CombineStreamLinkAndSinkLink"))
            functionNames.Add(GetFunctionName("DrainagePointProcessing"))
            functionNames.Add(GetFunctionName("FlowAccumulation"))
            functionNames.Add(GetFunctionName("StreamDefinition"))
            functionNames.Add(GetFunctionName("StreamSegmentation"))
            functionNames.Add(GetFunctionName("DrainageLineProcessing"))
            functionNames.Add(GetFunctionName("CatchmentGridDelineation"))
            functionNames.Add(GetFunctionName("CatchmentPolyProcessing"))
            functionNames.Add(GetFunctionName("AdjointCatchment"))
            functionNames.Add(GetFunctionName("AccumulateShapes"))
            functionNames.Add(GetFunctionName("GlobalAdjointCatchmentProcessing"))
            functionNames.Add(GetFunctionName("AdjustFlowDirectionInStreams"))
            functionNames.Add(GetFunctionName("FlowDirectionWithStreams"))
            functionNames.Add(GetFunctionName("BuildWalls"))
            functionNames.Add(GetFunctionName("LongestFlowPathForCatchments"))
            functionNames.Add(GetFunctionName("LongestFlowPathForAdjointCatchments"))
            functionNames.Add(GetFunctionName("Slope"))
            functionNames.Add(GetFunctionName("ExtendLines"))
            ' The two batch workflow tools are added straight after the last Terrain Preprocessing
            ' tools. They still appear under their own 'Terrain Preprocessing Workflows' toolset,
            ' because their Category string differs.
            functionNames.Add(GetFunctionName("BatchDendriticTerrainPrepro"))
            functionNames.Add(GetFunctionName("BatchProcessing"))
            functionNames.Add(GetFunctionName("AssignHydroID"))
            functionNames.Add(GetFunctionName("AssignUniqueID"))
            functionNames.Add(GetFunctionName("AccumulateAttributes"))
            functionNames.Add(GetFunctionName("AccumulateMultipleAttributes"))
            functionNames.Add(GetFunctionName("AccumulateLocalParameters"))
            functionNames.Add(GetFunctionName("FindNextDownstreamLine"))
            functionNames.Add(GetFunctionName("GenerateFNodeTNode"))
            functionNames.Add(GetFunctionName("CalculateLengthDownstreamForEdges"))
            functionNames.Add(GetFunctionName("CalculateLengthDownstreamForJunctions"))
            functionNames.Add(GetFunctionName("FindNextDownstreamJunction"))
            functionNames.Add(GetFunctionName("StoreAreaOutletsbyNextDownArea"))
            functionNames.Add(GetFunctionName("StoreAreaOutletsbyDrainagePoint"))
            functionNames.Add(GetFunctionName("StoreAreaOutletsbyJunctionIntersect"))
            functionNames.Add(GetFunctionName("ComputeGlobalParameters"))
            functionNames.Add(GetFunctionName("ComputeSubwatershedParameters"))
            functionNames.Add(GetFunctionName("ComputeLineSegmentParameters"))
            functionNames.Add(GetFunctionName("ComputeLineParameters"))
            functionNames.Add(GetFunctionName("ComputePointParameters"))
            functionNames.Add(GetFunctionName("AssignRiverOrder"))
            ' Three Utility tools are added here, before the first H&H Modeling tools.
            ' 'GenerateProcessingUnits', 'UpdateVectorData' and the remaining Utility entries
            ' follow a few lines later.
            functionNames.Add(GetFunctionName("CreateThiessenPolygons"))
            functionNames.Add(GetFunctionName("IntersectAreas"))
            functionNames.Add(GetFunctionName("WeightedAverage"))
            functionNames.Add(GetFunctionName("CreateGreenAmptParamRasters"))
            functionNames.Add(GetFunctionName("ComputeGreenAmptParameters"))
            functionNames.Add(GetFunctionName("ComputeGreenAmptExcessRain"))
            functionNames.Add(GetFunctionName("ExportToICPRGAParams"))
            functionNames.Add(GetFunctionName("ExportToICPRGARainfallExcess"))
            functionNames.Add(GetFunctionName("AccumulateIncrementalTimeSeries"))
            functionNames.Add(GetFunctionName("GenerateProcessingUnits"))
            functionNames.Add(GetFunctionName("UpdateVectorData"))
            ' This stretch mixes toolsets. 'ThinCrossSection' is H&H Modeling, the next two are
            ' Watershed Processing and 'StreamQC' is Terrain Preprocessing. Each still lands in
            ' its own toolset, because grouping follows Category and not list position.
            functionNames.Add(GetFunctionName("ThinCrossSection"))
            functionNames.Add(GetFunctionName("RemoveStreamPseudoNodes"))
            functionNames.Add(GetFunctionName("CreateAnalysisLine"))
            functionNames.Add(GetFunctionName("CreateUnitPatchByNearNeighborMethod"))
            functionNames.Add(GetFunctionName("CreateUnitPatchByStencilMethod"))
            functionNames.Add(GetFunctionName("TerrainProfile"))
            functionNames.Add(GetFunctionName("StreamQC"))
            ' The six GIS Data Exchange tools are added together as one block.
            functionNames.Add(GetFunctionName("ExportToXML"))
            functionNames.Add(GetFunctionName("TransformXML"))
            functionNames.Add(GetFunctionName("ImportFromXML"))
            functionNames.Add(GetFunctionName("ExportToolParameters"))
            functionNames.Add(GetFunctionName("MapToExcel"))
            functionNames.Add(GetFunctionName("ExcelToMap"))
            ' From here to 'StreamstatsCreate3DLine', every entry is an H&H Modeling tool: zone
            ' grids, model runs, timing, import and export, flow computations and the Streamstats
            ' tools.
            functionNames.Add(GetFunctionName("GenerateTR55ZoneGrid"))
            functionNames.Add(GetFunctionName("DefineTR55ZonesforLongestFlowPath"))
            functionNames.Add(GetFunctionName("RunHMS"))
            functionNames.Add(GetFunctionName("RunRAS"))
            functionNames.Add(GetFunctionName("SDFToXML"))
            functionNames.Add(GetFunctionName("ComputeTimeofConcentration"))
            functionNames.Add(GetFunctionName("ComputeTimeofConcentrationforLongestFlowPath"))
            functionNames.Add(GetFunctionName("ComputeTtPreferentialLink"))
            functionNames.Add(GetFunctionName("ComputeTcGroupBasin"))
            functionNames.Add(GetFunctionName("UpdateRASFlow"))
            functionNames.Add(GetFunctionName("ExportToDSS"))
            functionNames.Add(GetFunctionName("ImportFromDSS"))
            functionNames.Add(GetFunctionName("ComputeFlows"))
            functionNames.Add(GetFunctionName("RecomputeFlows"))
            functionNames.Add(GetFunctionName("EditComputedParameters"))
            functionNames.Add(GetFunctionName("TraceFromOutlet"))
            functionNames.Add(GetFunctionName("StreamstatsGlobalWatershedDelineation"))
            functionNames.Add(GetFunctionName("StreamstatsGlobalParameters"))
            functionNames.Add(GetFunctionName("StreamstatsGlobalParametersServer"))
            functionNames.Add(GetFunctionName("StreamstatsEditParametersandRecomputeFlows"))
            functionNames.Add(GetFunctionName("StreamstatsComputeStreamgageFlows"))
            functionNames.Add(GetFunctionName("StreamstatsRecomputeStreamgageFlows"))
            functionNames.Add(GetFunctionName("StreamstatsDoNHDTrace"))
            functionNames.Add(GetFunctionName("StreamstatsFindNetworkPath"))
            functionNames.Add(GetFunctionName("StreamstatsTracetoNetwork"))
            functionNames.Add(GetFunctionName("StreamstatsFlowPathTrace"))
            functionNames.Add(GetFunctionName("StreamstatsCreate3DLine"))
            functionNames.Add(GetFunctionName("DrainageBoundaryDefinition"))
            functionNames.Add(GetFunctionName("DrainageBoundaryDirection"))
            ' 'DrainageConnectivityCharacterization' is added before 'CrossSectionDirection' here.
            ' That is a third order, different from both Selects, and the enumeration follows this
            ' list alone.
            functionNames.Add(GetFunctionName("DrainageConnectivityCharacterization"))
            functionNames.Add(GetFunctionName("CrossSectionDirection"))
            functionNames.Add(GetFunctionName("DrainageAreaCharacterization"))
            functionNames.Add(GetFunctionName("ElevationWidthAreaCharacterization"))
            functionNames.Add(GetFunctionName("StationElevationCharacterization"))
            functionNames.Add(GetFunctionName("DrainageBoundarySmoothing"))
            functionNames.Add(GetFunctionName("ConnectControlStructureJunctions"))
            functionNames.Add(GetFunctionName("ConnectHydroJunctions"))
            functionNames.Add(GetFunctionName("SinkIdentificationByHEP"))
            functionNames.Add(GetFunctionName("DefineOverlandPreferentialNodeLink"))
            functionNames.Add(GetFunctionName("AddLinearStructureHydroEdgesToPreferentialLink"))
            functionNames.Add(GetFunctionName("AddPointStructureHydroEdgesToPreferentialLink"))
            functionNames.Add(GetFunctionName("FlipPreferentialPath"))
            functionNames.Add(GetFunctionName("SelectUpstreamCatchmentsUsingPreferentialLink"))
            functionNames.Add(GetFunctionName("GroupSelectedCatchments"))
            functionNames.Add(GetFunctionName("UngroupSelectedCatchments"))
            functionNames.Add(GetFunctionName("GenerateGroupBasin"))
            functionNames.Add(GetFunctionName("GenerateGroupJunction"))
            functionNames.Add(GetFunctionName("GroupTerrainProcessing"))
            functionNames.Add(GetFunctionName("GenerateGroupLink"))
            functionNames.Add(GetFunctionName("UpdatePreferentialNodeLink"))
            functionNames.Add(GetFunctionName("RemoveDuplicateTerminalSinksfromGroupBasin"))
            functionNames.Add(GetFunctionName("ModifyTerminalSinkinGroupBasin"))
            functionNames.Add(GetFunctionName("SetFlowDirectionUsingPreferentialLink"))
            ' The four Network Tools are added here, between the Terrain Morphology block and the
            ' Watershed Processing block.
            functionNames.Add(GetFunctionName("HydroNetworkGeneration"))
            functionNames.Add(GetFunctionName("NodeLinkSchemaGeneration"))
            functionNames.Add(GetFunctionName("SetFlowDirection"))
            functionNames.Add(GetFunctionName("StoreFlowDirection"))
            ' Watershed Processing entries are added from here to 'FlowPathParametersFrom3DLine'.
            ' The two Watershed Processing tools added earlier in the list still join this
            ' toolset.
            functionNames.Add(GetFunctionName("WatershedDelineation"))
            functionNames.Add(GetFunctionName("BatchWatershedDelineation"))
            functionNames.Add(GetFunctionName("BatchSubwatershedDelineation"))
            functionNames.Add(GetFunctionName("BatchGlobalWatershedDelineation"))
            functionNames.Add(GetFunctionName("BatchWatershedDelineationForPolygons"))
            functionNames.Add(GetFunctionName("DelineateFromMultipleInletsAndOutlets"))
            functionNames.Add(GetFunctionName("DrainageAreaCentroid"))
            functionNames.Add(GetFunctionName("LongestFlowPath"))
            functionNames.Add(GetFunctionName("LongestFlowPathForWatersheds"))
            functionNames.Add(GetFunctionName("LongestFlowPathForSubwatersheds"))
            functionNames.Add(GetFunctionName("MainFlowPath"))
            functionNames.Add(GetFunctionName("Construct3DLine"))
            functionNames.Add(GetFunctionName("Smooth3DLine"))
            functionNames.Add(GetFunctionName("FlowPathParametersFrom2DLine"))
            functionNames.Add(GetFunctionName("FlowPathParametersFrom3DLine"))
            ' The two Point Characterization tools are the last entries. A tool appended after
            ' them appears last in the enumeration.
            functionNames.Add(GetFunctionName("GenerateFlowPath"))
            functionNames.Add(GetFunctionName("SnapPoint"))

            ' Casts the same object that was filled above. The caller receives the list in the
            ' order the names were added.
            Return CType(functionNames, IEnumGPName)
        Catch ex As Exception
            ' This is the only factory method that reports its exception, using a modal message
            ' box. Because the return is inside the Try, one failure anywhere loses the whole list
            ' and the caller gets Nothing instead of a partial enumeration.
            MsgBox("GetFunctionNames: " & ex.ToString())
            ' ex.ToString includes the exception type, message and stack trace, so the box shows
            ' which call in the list failed. Once the box is dismissed, the host receives Nothing
            ' instead of a catalog.
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' This factory name is separate from the "archydro" Alias below; changing one does not change
    ''' the other.
    ''' </summary>
    Public ReadOnly Property Name() As String Implements IGPFunctionFactory.Name
        '
        ' Give this factory a name. This name can be used by the GPDispatchFactory to find
        ' this factory and the GPFunctions that it implements in order to create instances of those functions.
        '
        Get
            ' Nothing in this class reads this string back. Tool lookups use the per-tool .Name
            ' strings and script calls use Alias, so renaming the factory renames no tool.
            Return "Arc Hydro Tools"
        End Get
    End Property
    ''' <summary>
    ''' The factory supplies no geoprocessing environments of its own.
    ''' </summary>
    Public Function GetFunctionEnvironments() As IEnumGPEnvironment Implements IGPFunctionFactory.GetFunctionEnvironments
        ' No environment list is built, so there is no further table to keep in step with the tool
        ' names. The method has no Try because it has no step that can throw.
        Return Nothing
    End Function

#End Region
#Region "Geoprocessing Registration"
    ''' <summary>
    ''' ComRegisterFunction makes .NET call this Shared method, with the registered Type, during COM
    ''' registration of the assembly. ComVisible(False) keeps it out of the exported COM interface.
    ''' </summary>
    <System.Runtime.InteropServices.ComRegisterFunction(), System.Runtime.InteropServices.ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)

    End Sub

    ''' <summary>
    ''' Runs during COM unregistration and removes what RegisterFunction added.
    ''' </summary>
    <System.Runtime.InteropServices.ComUnregisterFunction(), System.Runtime.InteropServices.ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)

    End Sub

    ''' <summary>
    ''' Private and Shared because it is called from the Shared registration hook, where no instance
    ''' exists. It needs only the Type: registerType.GUID reads the class ID, which for this class
    ''' comes from the first ComClass argument.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces are literal braces in String.Format. A GUID
        ' aaaaaaaa-bbbb-cccc-dddd-eeeeeeeeeeee becomes
        ' HKEY_CLASSES_ROOT\CLSID\{aaaaaaaa-bbbb-cccc-dddd-eeeeeeeeeeee}.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ' Adds this class to the ArcGIS geoprocessing function factory component category, which
        ' is how the host discovers the factory and its tools.
        GPFunctionFactories.Register(regKey)
    End Sub

    ''' <summary>
    ''' Mirrors ArcGISCategoryRegistration and is called only from UnregisterFunction with the same
    ''' Type, so both methods derive the key from the same class ID.
    ''' </summary>
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        ' This key must be built exactly as in ArcGISCategoryRegistration. Otherwise
        ' unregistration targets a different key and the registered entry stays behind.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ' Unregister receives the same full key string that Register was given and removes the
        ' category entry. After that, the host no longer finds this factory through the category.
        GPFunctionFactories.Unregister(regKey)
    End Sub
#End Region
    ''' <summary>
    ''' Alias is a Visual Basic keyword, so the property name is written in square brackets to be
    ''' usable as an identifier. The brackets are not part of the member name the interface exposes.
    ''' </summary>
    Public ReadOnly Property [Alias]() As String Implements IGPFunctionFactory.Alias
        Get
            ' Geoprocessing calls address a tool by its name joined to this alias, as in
            ' FillSinks_archydro. Changing the alias changes the name every such call must use.
            Return "archydro"
        End Get
    End Property


    ''' <summary>
    ''' Returns a UID built from the ProgID string rather than a GUID string.
    ''' </summary>
    Public ReadOnly Property CLSID() As UID Implements IGPFunctionFactory.CLSID
        Get
            ' The Try keeps any COM error during UID creation from reaching the host through a
            ' property read.
            Try
                ' A new UID is created on every read of CLSID, so one caller's UID object is never
                ' shared with or changed by another caller.
                Dim factoryUid As UID = New UIDClass
                ' UID.Value accepts a ProgID as well as a GUID string. This text must stay
                ' identical to the ProgId attribute on the class. If only one of them is renamed,
                ' the value no longer names this factory and the property can fall through to
                ' Nothing.
                factoryUid.Value = "ESRI.PRIREFEN.ArcHydroGPTools.AHGPFunctionFactory"
                ' Reached only after Value has been set without error, so this property never
                ' hands out a UID whose Value assignment failed.
                Return factoryUid
            Catch ex As Exception
            End Try
            ' Reached only when creating the UID or assigning its Value threw and the empty Catch
            ' swallowed the exception.
            Return Nothing
        End Get
    End Property
End Class
