' Written for this part: names its commands use that no file of the tree defines (return codes,
' debug-level bits, tag and field names), each the value its name and its callers stand for.
' Return codes follow FindApLayers: 0 success, 1 cancelled, 2 error. Debug bits follow
' ApConfigBasic.ProgDebugLevel: 1 flow/log, 2 verbose, 4 forms.

Public Enum enumApFunctionErrorCode
    SUCCESS = 0
    CANCELLED = 1
    ERROR_CODE = 2
    GPTOOL = 1
End Enum

Public Enum eFunctionResult
    eFunctionSuccess = 0
    eFunctionCancel = 1
    eFunctionFailure = 2
    eFunctionNoInput = 3
End Enum

Public Enum enumFindLayer
    Success = 0
    CancelledByUser = 1
    ErrWithMessage = 2
End Enum

Public Enum eFunctionReturn
    eFncRtnSuccess = 0
    eFncRtnUserCancel = 1
    eFncRtnCallError = 2
End Enum

Public Enum mdForm
    Success = 0
    DoneBefore = 1
End Enum

Public Module mdlGlobal
    Public Enum eTaskReturnStates
        cRTN_SUCCESS = 0
        cRTN_USERABORT = 1
        cRTN_FAIL = 2
    End Enum
End Module

Public Module ApReturnCodes
    Public Const hydRC_Success As Integer = 0
    Public Const hydRC_Failure As Integer = 2
End Module

Public Enum enumApLayerFindMode
    VIEW_NONFC_DB_ONLY = 1
End Enum

Public Enum ApConfigOp
    eCheckBoxNone = 0
    eCheckBoxRadioBtnA = 1
End Enum

Public Enum eDebugLevel
    eDebugLevelCommands = 2
End Enum

Public Enum eApProgDebugLevel
    DBApplyPrgLevel2 = 2
End Enum

Public Enum ApProgDebugEnum
    apProgDebugEnumDebug = 1
End Enum

Public Enum DebugMode
    ProgramFlowCheck = 1
End Enum

Public Enum DebugStatus
    General = 1
End Enum

Public Enum uProgDebugLevels
    WriteLog = 1
End Enum

Public Enum cDebug
    Flag2 = 2
End Enum

Public Enum ApConstant
    apDebugTimingFuncCall = 2
End Enum

' Tag names of the layers and fields of the batch delineation for polygons.
Public Class AhTags
    Public Const FlowDirGrid As String = "FlowDirGrid"
    Public Const BatchPolyToProcess As String = "BatchPolygon"
    Public Const Watershed As String = "Watershed"
    Public Const batchDone As String = "BATCHDONE"
    Public Const batchDrainID As String = "DRAINID"
End Class

Public Class ApZHydro
    Public Const HydroID As String = "HYDROID"
    Public Const ParentID As String = "FEATUREID"
End Class

' Layer tag names, field names and option values of the longest flow path commands.
Public Class ApConstants
    Public Const C_ListWSName As String = "Watershed"
    Public Const C_AHWSPoint As String = "WatershedPoint"
    Public Const C_ListCatName As String = "Catchment"
    Public Const C_ListAdjCatName As String = "AdjointCatchment"
    Public Const C_ListDrnName As String = "DrainageLine"
    Public Const C_LFP4CATName As String = "LongestFlowPathCat"
    Public Const C_LFP4SUBName As String = "LongestFlowPathAdjCat"
    Public Const C_ListPathAdjCatName As String = "Subwatershed"
    Public Const C_ListPathPtName As String = "SubwatershedPoint"
    Public Const C_ListFlowDirection As String = "FlowDirGrid"
    Public Const C_LongestFlowPathName As String = "LongestFlowPath"
    Public Const C_snHydroID As String = "HYDROID"
    Public Const C_snDRAINID As String = "DRAINID"
    Public Const C_snGRIDID As String = "GRIDID"
    Public Const C_snLENGTHDOWN As String = "LENGTHDOWN"
    Public Const hydRC_Success As Integer = 0
    Public Const hydWorkspace_Work As Integer = 1
    Public Const hydLayer_Ask As Integer = 1
    Public Const hydMustExist_Yes As Integer = 1
    Public Const hydFindLayers_Yes As Integer = 1
    Public Const hydCheckFields_Yes As Integer = 1
    Public Const hydAddNewLayers_Yes As Integer = 1
    Public Const hydAddNewLayers_No As Integer = 0
End Class

' Listening and modality options and return codes of the batch delineation for polygons.
Public Class ApConst
    Public Const conListenYes As Integer = 1
    Public Const conModalityReq As Integer = 1
    Public Const RunBatch_GenerateResults_Batch As Integer = 1
    Public Const cQuit As Integer = 1
End Class
