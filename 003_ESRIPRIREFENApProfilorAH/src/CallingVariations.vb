''' <summary>
''' Written for the build (the project's own declaration was missing; from its caller ApFormProfileWinAH.VoiceProfile):
''' the system's beep at a frequency (Hz) for a duration (ms).
''' </summary>
Public Class CallingVariations
    Declare Auto Function AutoBeep Lib "kernel32.dll" Alias "Beep" (ByVal dwFreq As Integer, ByVal dwDuration As Integer) As Boolean
End Class
