''' <summary>
''' Members of ApHydroConfig that the parts built on this library call but that no piece declared.
''' </summary>
Partial Public Class ApHydroConfig
    ''' <summary>Bits of the ApDebug parameter: 1 keeps timings in the returned parameters, 2 logs them.</summary>
    <Flags()> Public Enum EnumDebug
        DebugConsole = 1
        DebugFunctions = 2
    End Enum

    ''' <summary>Tool names as the configuration's ApFunction nodes carry them (TagName).</summary>
    Public Enum EnumToolName
        NHDTrace
    End Enum
End Class
