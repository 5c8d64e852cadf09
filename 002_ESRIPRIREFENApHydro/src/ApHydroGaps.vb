''' <summary>
''' Constants and enumerations that the pieces of this library use by name but that no piece
''' declared.
''' </summary>
Public Class ApConst
    Public Const PI As Double = Math.PI
    ''' <summary>Half of PI (90 degrees).</summary>
    Public Const PI_2 As Double = Math.PI / 2

    ''' <summary>Result codes of the basin length operation.</summary>
    Public Const gErrorNoError As Integer = 0
    Public Const gErrorUnknown As Integer = 1
    Public Const gErrorClusterNetwork As Integer = 2
    Public Const gErrorVectorNetwork As Integer = 3
End Class

''' <summary>Bits of the web debug level.</summary>
<Flags()> Public Enum EnumDebugMask
    BASIC = 1
    CODE_SEQUENCE = 2
    EXCEPTION_SEQ = 4
End Enum

''' <summary>Tag names of the layers and fields in the configuration (each the name it stands for).</summary>
Public Class TagName
    Public Const Catchment As String = "Catchment"
    Public Const DRAINID As String = "DRAINID"
    Public Const FEATUREID1 As String = "FEATUREID1"
    Public Const FEATUREID2 As String = "FEATUREID2"
    Public Const GROUPID As String = "GROUPID"
    Public Const GroupBasin As String = "GroupBasin"
    Public Const GroupLongestFlowPath As String = "GroupLongestFlowPath"
    Public Const HYDROID As String = "HYDROID"
    Public Const ISTERMINAL As String = "ISTERMINAL"
    Public Const LongestFlowPath As String = "LongestFlowPath"
    Public Const PreferentialLink As String = "PreferentialLink"
    Public Const TC As String = "TC"
    Public Const TT_CHANNEL As String = "TT_CHANNEL"
    Public Const TT_CONCENTRATED As String = "TT_CONCENTRATED"
    Public Const TT_PIPE As String = "TT_PIPE"
End Class

Public Class ApGloUtils
    ''' <summary>The kind of file geodatabase Try2OpenOrCreateFileGDB makes (0, as the other callers pass).</summary>
    Public Enum ESRI_FileGDBType
        FileGDB1 = 0
    End Enum
End Class

''' <summary>ApField.MustExist values beyond those of ApField.ApFieldMustExist (0 to 3).</summary>
Public Enum enumMustExist
    GEOREL_ATTRIBUTE = 4
End Enum
