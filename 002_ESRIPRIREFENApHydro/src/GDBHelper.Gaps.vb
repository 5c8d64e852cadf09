''' <summary>
''' Members of GDBHelper that its callers use but that no piece declared.
''' </summary>
Partial Public Class GDBHelper
    ''' <summary>Logs a message with its code and the routine it comes from.</summary>
    Public Shared Sub WriteMsg(ByVal sMsg As String, ByVal sCode As String, ByVal sSource As String)
        ApConfig.Write2Log(sSource & " (" & sCode & "): " & sMsg)
    End Sub
End Class
