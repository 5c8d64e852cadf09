' Result codes and debug levels the commands compare messages with. 20000 is the code every
' command treats as "cancelled, say nothing" (CStr(20000)); the debug and logging levels are the
' levels ApConfig.initConfig and ProgDebugLevel take (0 none, 1 write to the log file).
Public Enum ApDebugOption
    write2log = 1
End Enum

Public Enum DebugLevels
    edbgDebugNormalRun = 20000
End Enum

Public Enum LoggingLevelConstants
    NoOutput = 0
    FileOutput = 1
End Enum

Public Enum ModelFunctionResult
    UserCanceled = 20000
End Enum

Public Class ApGlobals
    Public Enum appMessages
        CancelError = 20000
    End Enum
End Class
