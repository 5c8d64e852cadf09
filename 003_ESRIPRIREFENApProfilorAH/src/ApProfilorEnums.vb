''' <summary>
''' Written for the build (the project's own enums were missing; members from their callers in ApToolLineProfileS):
''' the bits of ApConfigBasic.ProgDebugLevel - 1 logs each tool's start and end, 2 logs, 4 shows the debug
''' dialogs and graphics; all of them is the full trace.
''' </summary>
Public Enum enumDebugDbgLevel
    dbNone = 0
    dbAllStartEnd = 1
    dbAllTrace = 7
End Enum

''' <summary>
''' Written for the build: how much a layer search shows the user; the tools ask for the layer form.
''' </summary>
Public Enum enumApLayerVerbose
    iVerboseNone = 0
    iVerboseCtrlY = 1
End Enum
