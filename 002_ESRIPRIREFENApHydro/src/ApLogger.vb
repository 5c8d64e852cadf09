''' <summary>
''' A log file of its own: made in logFilePath, named after LogFileHd (with the date and time when
''' bAddDateTimeString), one line a message, flushed as written.
''' </summary>
Public Class ApLogger
    Private ReadOnly m_LogFileName As String

    Public Sub New(ByVal logFilePath As String, Optional ByVal LogFileHd As String = "AP", Optional ByVal bAddDateTimeString As Boolean = True)
        If logFilePath Is Nothing OrElse logFilePath.Trim = "" Then logFilePath = IO.Path.GetTempPath()
        IO.Directory.CreateDirectory(logFilePath)
        Dim sName As String = LogFileHd
        If bAddDateTimeString Then sName &= DateTime.Now.ToString("yyyyMMddHHmmssfff")
        m_LogFileName = IO.Path.Combine(logFilePath, sName & ".log")
    End Sub

    Public ReadOnly Property LogFileName As String
        Get
            Return m_LogFileName
        End Get
    End Property

    ''' <summary>
    ''' Appends sMsg (with UID in front when given). bAddTime adds the time, before the message
    ''' when bTimeBeforeMsg, else after " @"; nTime > 0 adds the seconds since those ticks.
    ''' Returns 0, or -1 when the file cannot be written.
    ''' </summary>
    Public Function write2Log(ByVal sMsg As String, Optional ByVal bAddTime As Boolean = False, Optional ByVal nTime As Long = -1,
                              Optional ByVal bTimeBeforeMsg As Boolean = True, Optional ByVal UID As String = "") As Integer
        Try
            If UID <> "" Then sMsg = UID & " " & sMsg
            If bAddTime Then
                If bTimeBeforeMsg Then
                    sMsg = DateTime.Now & " " & sMsg
                Else
                    sMsg = sMsg & " @" & DateTime.Now.ToString
                End If
            End If
            If nTime > 0 Then sMsg = sMsg & " ds=" & (DateTime.Now.Ticks - nTime) / 10000000 & "s"
            SyncLock Me
                IO.File.AppendAllText(m_LogFileName, sMsg & Environment.NewLine)
            End SyncLock
            Return 0
        Catch ex As Exception
            Return -1
        End Try
    End Function
End Class
