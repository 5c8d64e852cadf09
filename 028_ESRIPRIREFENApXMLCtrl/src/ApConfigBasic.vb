' Gathers shared helpers as Shared members of one class: a process-wide log file, message boxes
' that fall back to that log in silent mode, path, file and folder utilities, Hashtable accessors,
' registry access, enum and reflection dumps, reflection-driven XML load and save, and ADO.NET
' checks for tables and columns. The log state in fLog, wLog and m_LogFileName is shared by all
' callers: OpenLogFile creates it, write2Log writes nothing while wLog is Nothing, and
' CloseLogFile clears it so a later OpenLogFile starts a new file. Many helpers catch their own
' exceptions and signal failure by a return value, a default or a log line. Option Strict Off is
' relied on for late binding and implicit conversions.
Option Strict Off
Imports System.IO
Imports System.Reflection
Imports Microsoft.Win32
Imports System.Collections.Generic
Imports System.Text
Imports System.Globalization
Imports System.Data.OleDb
Imports System.Data
Imports System.Data.Common
Imports System.Xml
Namespace Global.ESRI.PRIREFEN.ApFramework

''' <summary>
''' Every member except ObjectToXMLNode is Shared, so callers use the class name directly;
''' ObjectToXMLNode needs an instance because it walks the members of Me's type.
''' </summary>
Public Class ApConfigBasic
    ''' <summary>
    ''' The values are powers of two, but GetSubFolders matches FilterType against each value with
    ''' Select Case, so a combined value such as StartWith Or Contains (5) matches no branch and
    ''' yields an empty list.
    ''' </summary>
    Public Enum FolderSearchType
        StartWith = 1
        EndWith = 2
        Contains = 4
        ''' <summary>
        ''' Alias of StartWith with the same value 1, so both names take the same branch in
        ''' GetSubFolders.
        ''' </summary>
        StartsWith = StartWith
    End Enum
    ''' <summary>
    ''' Each value is a distinct power of two, so several can be OR-ed into one integer and tested
    ''' bit by bit.
    ''' </summary>
    Public Enum DebugType
        LogDSTime = 1
        ShowMsg1 = 2
        ShowMsg2 = 4
        WebDebug = 8
        WebDebugAppend = 16
        LogError = 32
    End Enum
    Public Enum OtherUnit
        Inch = 0
        Foot = 1
        Mile = 2
        Millimeter = 3
        Centimeter = 4
        Kilometer = 5
        Meter = 6
        ''' <summary>
        ''' Takes the next implicit value, 7, after Meter.
        ''' </summary>
        AcreD
        ' Name part 017 uses.
        apMeter = Meter
    End Enum

    ''' <summary>
    ''' Single constant; the Foot case of Meter2OtherUnit returns this same Single value widened to
    ''' Double, so both give the same result for a given length.
    ''' </summary>
    Public Const FeetPerMeter As Single = 3.281F
    Public Const MetersPerAcreD As Double = 63.6155999489085

    ''' <summary>
    ''' Returns the factor that turns a length in meters into nOtherUnit, so callers multiply: 1500
    ''' m times the Kilometer factor 0.001 gives 1.5, and 2 m times the Foot factor gives about
    ''' 6.562. A value outside the listed cases reaches End Function without a Return, and the
    ''' Double default 0 comes back, which zeroes any product.
    ''' </summary>
    Public Shared Function Meter2OtherUnit(ByVal nOtherUnit As OtherUnit) As Double
        Select Case nOtherUnit
            Case OtherUnit.Inch
                Return 39.371997833251953
            Case OtherUnit.Foot
                Return 3.2809998989105225
            Case OtherUnit.Kilometer
                Return 0.001
            Case OtherUnit.Mile
                Return 0.000621401472017169
            Case OtherUnit.Millimeter
                Return 1000
            Case OtherUnit.Centimeter
                Return 100
            Case OtherUnit.Meter
                Return 1
            Case OtherUnit.AcreD
                ' 1 / MetersPerAcreD
                Return 0.015719414747375305

        End Select
    End Function

    Public Const K_WEBDEBUG As String = "WebDebug"
    Public Const K_LOGFILE As String = "LogFile"
    ''' <summary>
    ''' ConstructHelpTopic strips this prefix before replacing characters and adds it back
    ''' afterwards, so the prefix's own slashes never become underscores.
    ''' </summary>
    Public Const g_CHMHelpTopicPrefix As String = "::/ARCHYDRO_rtf/"
    Public Const K_Debug As String = "Debug"
    ''' <summary>
    ''' Declared against the Ansi entry point, so String arguments are marshalled as Ansi text;
    ''' nShowCmd takes values such as SW_SHOWNORMAL.
    ''' </summary>
    Public Declare Function ShellExecute Lib "shell32.dll" Alias "ShellExecuteA" (ByVal hwnd As IntPtr, ByVal lpOperation As String, ByVal lpFile As String, ByVal lpParameters As String, ByVal lpDirectory As String, ByVal nShowCmd As Integer) As Long
    ''' <summary>
    ''' Also bound to the Ansi entry point; dwData is passed as a String.
    ''' </summary>
    Public Declare Function WinHelpSearch Lib "user32" Alias "WinHelpA" (ByVal hwnd As Integer, ByVal lpHelpFile As String, ByVal wCommand As Integer, ByVal dwData As String) As Integer
    Public Const SW_SHOWNORMAL As Integer = 1
    Private Const HKEY_CLASSES_ROOT As Integer = &H80000000
    Private Const HKEY_CURRENT_USER As Integer = &H80000001
    Private Const HKEY_LOCAL_MACHINE As Integer = &H80000002
    Private Const HKEY_USERS As Integer = &H80000003
    Private Const HKEY_CURRENT_CONFIG As Integer = &H80000005
    Private Const HKEY_DYN_DATA As Integer = &H80000006

    ''' <summary>
    ''' The members carry the predefined registry root handle values. RegValueSet and RegValueGet
    ''' act only on LocalMachine, CurrentUser and Users; for Classes or CurrentConfig their Select
    ''' Case leaves the key Nothing, so nothing is written or read.
    ''' </summary>
    Public Enum E_REGROOT
        Classes = &H80000000
        CurrentUser = &H80000001
        LocalMachine = &H80000002
        Users = &H80000003
        CurrentConfig = &H80000005
    End Enum
    ''' <summary>
    ''' Shared base subkey that RegValueSet and RegValueGet put in front of any SubKey beginning
    ''' with a backslash; as a public mutable field, a change here affects every later registry call
    ''' in the process.
    ''' </summary>
    Public Shared SUBKEY_ESRI As String = "Software\ESRI\"


    ''' <summary>
    ''' Underlying stream of the log; wLog wraps it, and closing wLog in CloseLogFile closes this
    ''' stream too.
    ''' </summary>
    Protected Shared fLog As FileStream
    ''' <summary>
    ''' The single flag for the log: Nothing means no log is open and write2Log then writes nothing;
    ''' OpenLogFile opens a file only while it is Nothing.
    ''' </summary>
    Protected Shared wLog As TextWriter
    ''' <summary>
    ''' Starts at 0 and changes only through the ProgDebugLevel setter, which never lowers or clears
    ''' bits.
    ''' </summary>
    Private Shared mProgDebugLevel As Integer = 0
    ''' <summary>
    ''' Full path of the current log file, set by OpenLogFile; CloseLogFile leaves it as it was, so
    ''' LogFileName still reports the last file after closing.
    ''' </summary>
    Protected Shared m_LogFileName As String
    ''' <summary>
    ''' When True, ShowMsg writes its text to the log instead of showing a message box; with no log
    ''' open the message then goes nowhere.
    ''' </summary>
    Public Shared bSilent As Boolean = False
    ''' <summary>
    ''' Member names looked up by reflection: ObjectFromXMLNode calls LoadXMLNode on each child it
    ''' creates, ObjectToXMLNode calls ToXMLNode on nested values, and a TagName or Name property
    ''' picks the key for a loaded child.
    ''' </summary>
    Private Const _LoadXMLNode As String = "LoadXMLNode"
    Private Const _ToXMLNode As String = "ToXMLNode"
    Private Const _Name As String = "Name"
    Private Const _TagName As String = "TagName"
    ''' <summary>
    ''' Cache for GetDllPath; empty until the first call fills it.
    ''' </summary>
    Protected Shared m_AppPath As String
    Public Const QT As String = "'"
    Public Const EQ As String = "="
    ''' <summary>
    ''' Pairs of old and new text, applied row by row in order by MakeString4Web: "a=b&amp;c"
    ''' becomes "a=bANDc" after the first row and "aEQbANDc" after the second. Being public and
    ''' mutable, rows can be changed or replaced by callers.
    ''' </summary>
    Public Shared K_Value2Replace As String(,) = New String(,) {{"&", "AND"}, {"=", "EQ"}, {"@", "AT"}, {"|", "Pipe"}}
    ''' <summary>
    ''' Single pair used by MakeString4SQL to double each single quote, so "it's" becomes "it''s"
    ''' inside a quoted SQL literal.
    ''' </summary>
    Public Shared K_Value2ReplaceSQL As String(,) = New String(,) {{"'", "''"}}
    Public Const K_BS As String = "\"
    Public Const K_FS As String = "/"
    Public Const K_NOLOG As String = "NOLOG"
    ''' <summary>
    ''' Normalises a help topic into a path inside the compiled help file: the known prefix is
    ''' removed, spaces, slashes, backslashes and hyphens become underscores, the prefix is put back
    ''' and ".htm" is added when missing. For example "Flow Dir/Tools" becomes the prefix followed
    ''' by "Flow_Dir_Tools.htm". A Nothing topic returns a fixed fallback topic under the same
    ''' prefix.
    ''' </summary>
    Public Shared Function ConstructHelpTopic(ByVal sHelpTopic As String) As String
        If sHelpTopic IsNot Nothing Then
            Dim List2Replace As List(Of String) = New List(Of String)
            List2Replace.Add(" ")
            'Replace / with _
            List2Replace.Add("/")
            'Replace \ with _
            List2Replace.Add("\")
            'Replace - with _
            List2Replace.Add("-")
            ' Must run before the replacement loop; otherwise the slashes inside the prefix would
            ' turn into underscores and an already prefixed topic could not be recognised.
            If sHelpTopic.StartsWith(g_CHMHelpTopicPrefix) Then
                sHelpTopic = sHelpTopic.Substring(g_CHMHelpTopicPrefix.Length)
            End If
            For Each s As String In List2Replace
                sHelpTopic = sHelpTopic.Replace(s, "_")
            Next
            If Not sHelpTopic.StartsWith("::/") Then
                sHelpTopic = g_CHMHelpTopicPrefix & sHelpTopic
            End If
            ' Case-insensitive, so a topic already ending in ".HTM" keeps that ending and gets no
            ' second one.
            If Not sHelpTopic.ToLower.EndsWith(".htm") Then
                sHelpTopic = sHelpTopic & ".htm"
            End If
        Else
            sHelpTopic = "::/ARCHYDRO_rtf/ConstructHelpTopic.htm"
        End If
        Return sHelpTopic
    End Function

    ''' <summary>
    ''' Escapes text for a SQL string literal by applying each row of K_Value2ReplaceSQL in turn.
    ''' Nothing and empty strings come back unchanged; if a replacement throws, the partly replaced
    ''' text is returned instead of an error.
    ''' </summary>
    Public Shared Function MakeString4SQL(ByVal sMsg As String) As String
        Dim sResult As String = ""
        Try
            sResult = sMsg
            If sMsg IsNot Nothing AndAlso sMsg.Length > 0 Then
                Dim iR As Integer
                Dim strOld As String
                Dim strNew As String
                ' A two-dimensional array's Length counts every element, so Length / 2 is the row
                ' count; with one row the bound is 2 / 2 - 1 = 0 and the loop runs once. The
                ' division yields a Double that Option Strict Off converts to the loop bound.
                For iR = 0 To (K_Value2ReplaceSQL.Length / 2) - 1
                    strOld = K_Value2ReplaceSQL(iR, 0)
                    strNew = K_Value2ReplaceSQL(iR, 1)
                    ' The Contains check only skips a Replace that would change nothing; the
                    ' result is the same either way.
                    If sMsg.Contains(strOld) Then
                        sMsg = sMsg.Replace(strOld, strNew)
                    End If
                Next
                sResult = sMsg
            End If
        Catch ex As Exception
            sResult = sMsg
        End Try
        Return sResult
    End Function
    ''' <summary>
    ''' Same loop as MakeString4SQL but over K_Value2Replace, turning characters such as &amp; = @ |
    ''' into words so the text can travel inside web parameters. Nothing and empty input return
    ''' unchanged.
    ''' </summary>
    Public Shared Function MakeString4Web(ByVal sMsg As String) As String
        Dim sResult As String = ""
        Try
            sResult = sMsg
            If sMsg IsNot Nothing AndAlso sMsg.Length > 0 Then
                Dim iR As Integer
                Dim strOld As String
                Dim strNew As String
                ' With the four default rows Length is 8, so iR runs from 0 to 3.
                For iR = 0 To (K_Value2Replace.Length / 2) - 1
                    strOld = K_Value2Replace(iR, 0)
                    strNew = K_Value2Replace(iR, 1)
                    If sMsg.Contains(strOld) Then
                        sMsg = sMsg.Replace(strOld, strNew)
                    End If
                Next
                sResult = sMsg
            End If
        Catch ex As Exception
            sResult = sMsg
        End Try
        Return sResult
    End Function

    ''' <summary>
    ''' ProgDebugLevel
    ''' can only set from 0 to something
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ' The debug-level bits part 005 reads under these names (ProgDebugLevel And ...).
    Public Const debugLowLevel As Integer = 1
    Public Enum ApDebugLevel
        DBG_MSG = 1
    End Enum
    ''' <summary>
    ''' Debug bit mask shared by the whole process; WebDebug is another name for it.
    ''' </summary>
    Public Shared Property ProgDebugLevel() As Integer
        Get
            Return mProgDebugLevel
        End Get
        Set(ByVal Value As Integer)
            ' Zero and negative values are ignored, so the level can never be reset to 0 through
            ' this setter.
            If Value > 0 Then
                If mProgDebugLevel = 0 Then
                    mProgDebugLevel = Value
                Else
                    ' After the first value, a new value is accepted only when it keeps every bit
                    ' already set. With a current level of 3, setting 7 passes because 7 And 3 =
                    ' 3, while setting 4 is ignored because 4 And 3 = 0; bits can be added but
                    ' never removed.
                    If (Value And mProgDebugLevel) = mProgDebugLevel Then
                        mProgDebugLevel = Value
                    End If
                End If
            End If
        End Set
    End Property
    ''' <summary>
    ''' Opens the shared log once per process: it builds an optional time segment, picks a folder,
    ''' adds a LogFiles subfolder, creates the file and writes a start line. When a log is already
    ''' open it keeps that one and still returns True. If creating the file throws, it retries under
    ''' the TEMP folder; only a failure in that retry or in the setup steps returns False.
    ''' </summary>
    Public Shared Function OpenLogFile(Optional ByVal LogFileHD As String = "Ap", Optional ByVal FilePath As String = "", Optional ByVal bAddTime As Boolean = True, Optional ByVal nTimeLength As Integer = 14) As Boolean
        OpenLogFile = False

        Dim LogFilePath As String
        Dim CurDateSeg As String
        Dim d As DateTime = DateTime.Now

        Try
            ' The segment comes from the padded 14-character stamp: four year digits, then two
            ' digits each for month, day, hour, minute and second.
            If bAddTime Then
                CurDateSeg = ApConfigBasic.GetDateTimeAsString(d, True)
                ' Lengths outside 2 to 15 fall back to 14, and the next step caps the length at
                ' the stamp's, so 15 behaves like 14. With nTimeLength 8 only year, month and day
                ' remain, so every run on one day uses the same name; 10 keeps the hour as well.
                If nTimeLength > 15 OrElse nTimeLength < 2 Then
                    nTimeLength = 14
                End If
                nTimeLength = IIf(CurDateSeg.Length > nTimeLength, nTimeLength, CurDateSeg.Length)
                CurDateSeg = CurDateSeg.Substring(0, nTimeLength)
            Else
                CurDateSeg = ""
            End If
            ' A blank FilePath selects the temp folder, and an empty temp path falls back to the
            ' user's Personal folder.
            If Trim(FilePath) = "" Then
                LogFilePath = GetTempFolder()
                If LogFilePath = "" Then
                    LogFilePath = GetWindowFolder(Environment.SpecialFolder.Personal)
                End If
            Else
                LogFilePath = FilePath
            End If
            ' Both branches add a LogFiles folder; the letter case differs, which does not matter
            ' on Windows file systems, where names compare case-insensitively.
            LogFilePath = IIf(Right(LogFilePath, 1) = "\", LogFilePath & "LogFiles\", LogFilePath & "\logfiles\")

            Dim sAppName As String = GetAppName()
            If wLog Is Nothing Then
                Dim bExist As Boolean
                Try
                    MakeSureDirExist(LogFilePath, bExist)
                    ' A header already ending in ".log", in any case, is used as a fixed file name
                    ' without the time segment, so "Run.log" always names the same file, while
                    ' "Ap" gives "Ap" plus the segment plus ".log".
                    If LogFileHD.ToUpper.EndsWith(".LOG") Then
                        m_LogFileName = LogFilePath & LogFileHD
                    Else
                        m_LogFileName = LogFilePath & LogFileHD & CurDateSeg & ".log"
                    End If
                    ' Create replaces an existing file, so reusing a fixed name starts a new log.
                    fLog = New FileStream(m_LogFileName, FileMode.Create)
                    wLog = New StreamWriter(fLog)
                    ' The start line records the assembly file name, its folder and the chosen log
                    ' folder; the Flush after it puts it on disk even if the process ends
                    ' abruptly.
                    wLog.WriteLine(sAppName & " in " & GetDllPath() & " started @" & DateTime.Now & ", LogFileLocation: " & LogFilePath)
                    wLog.Flush()
                Catch ex As Exception
                    ' Permission Denied.....write logfile to temp path
                    LogFilePath = Environment.GetEnvironmentVariable("TEMP")
                    If Not (DirExist(LogFilePath)) Then
                        LogFilePath = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
                    End If
                    LogFilePath = IIf(LogFilePath.EndsWith("\"), LogFilePath, LogFilePath & "\")
                    LogFilePath = LogFilePath & "LogFiles\"
                    MakeSureDirExist(LogFilePath, bExist)
                    m_LogFileName = LogFilePath & LogFileHD & CurDateSeg & ".log"
                    fLog = New FileStream(m_LogFileName, FileMode.Create)
                    wLog = New StreamWriter(fLog)
                    wLog.WriteLine(sAppName & " in " & GetDllPath() & " started @" & DateTime.Now & ", LogFilePath=" & LogFilePath)
                    wLog.Flush()
                End Try
            End If

            ' Reached also when a log was already open, so True means a log is available, not that
            ' a new one was created.
            OpenLogFile = True
        Catch ex As Exception
            OpenLogFile = False
        End Try
    End Function

    ''' <summary>
    ''' Opens sFileName and returns a writer over it, or Nothing when the file cannot be opened. The
    ''' default OpenOrCreate does not truncate: writing starts at offset 0 and overwrites existing
    ''' bytes in place, leaving any longer old tail. FileMode.Append adds to the end and
    ''' FileMode.Create starts empty. The caller owns the writer and must close it, which also
    ''' closes the stream.
    ''' </summary>
    Public Shared Function OpenTextFileAsWriterStream(ByVal sFileName As String, Optional ByVal iFileMode As FileMode = FileMode.OpenOrCreate) As StreamWriter
        Dim s As FileStream
        Dim sw As StreamWriter
        Try
            s = New FileStream(sFileName, iFileMode)
            sw = New StreamWriter(s)
        Catch ex As Exception
            sw = Nothing
        End Try
        Return sw
    End Function

    ''' <summary>
    ''' Concatenates year, month, day, hour, minute and second and also hands each part, plus
    ''' milliseconds, back through the ByRef parameters. With bPad0 each part after the year has two
    ''' digits, giving a fixed 14-character stamp that sorts in time order; without it the parts are
    ''' not padded, so month 1 day 11 and month 11 day 1 give the same "111" after the year.
    ''' </summary>
    Public Shared Function GetDateTimeAsString(ByVal d As DateTime, Optional ByVal bPad0 As Boolean = False,
                                               Optional ByRef yr As Integer = 0, _
        Optional ByRef mon As Integer = 0, _
        Optional ByRef day As Integer = 0, _
        Optional ByRef hr As Integer = 0, _
        Optional ByRef min As Integer = 0, _
        Optional ByRef s As Integer = 0, _
        Optional ByRef ms As Integer = 0) As String
        yr = d.Year
        mon = d.Month
        day = d.Day
        hr = d.Hour
        min = d.Minute
        s = d.Second
        ms = d.Millisecond
        ' The year is never padded; only the later parts get a leading zero.
        Dim sb As StringBuilder = New StringBuilder(CStr(yr))
        If bPad0 Then
            sb.Append(IIf(mon < 10, "0" & mon, CStr(mon)))
            sb.Append(IIf(day < 10, "0" & day, CStr(day)))
            sb.Append(IIf(hr < 10, "0" & hr, CStr(hr)))
            sb.Append(IIf(min < 10, "0" & min, CStr(min)))
            sb.Append(IIf(s < 10, "0" & s, CStr(s)))
        Else
            sb.Append(CStr(mon))
            sb.Append(CStr(day))
            sb.Append(CStr(hr))
            sb.Append(CStr(min))
            sb.Append(CStr(s))
        End If
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Builds a message with an optional current time and elapsed seconds, then passes it to
    ''' ShowMsg, which shows a box or logs it when bSilent is set. nTime is a start value from
    ''' DateTime.Now.Ticks; a value of 0 or less adds no elapsed part.
    ''' </summary>
    Public Shared Sub ShowErrorMsg(ByVal sMsg As String, Optional ByVal bAddTime As Boolean = False, Optional ByVal nTime As Long = -1)
        Try
            Dim imsg As Integer = 0
            If bAddTime Then
                sMsg = sMsg & " @" & DateTime.Now.ToString
            End If
            If nTime > 0 Then
                Dim d As DateTime = DateTime.Now
                ' Ticks are 100-nanosecond units, so dividing by 10,000,000 gives seconds:
                ' 25,000,000 ticks after nTime appends " ds=2.5s".
                sMsg = sMsg & " ds=" & (d.Ticks - nTime) / 10000000 & "s"
            End If
            If imsg = 0 Then
                ShowMsg(sMsg)
            Else
                write2Log(sMsg)
            End If
        Catch ex As Exception
            ' Failures here go to the log with a time stamp, never to a message box.
            write2Log("showErrorMsg: " & ex.ToString, True)
        End Try
    End Sub

    ''' <summary>
    ''' Forwards to write2Log; its own result is never assigned, so it returns 0 whatever write2Log
    ''' returns.
    ''' </summary>
    Public Shared Function LogTheTime(ByVal sMsg As String, Optional ByVal bAddTime As Boolean = False, Optional ByVal nTime As Long = -1) As Integer
        write2Log(sMsg, bAddTime, nTime)
    End Function
    ''' <summary>
    ''' Explicit one- and two-argument overloads make calls with those argument counts resolve here;
    ''' every path ends in the four-argument overload with bTimeBeforeMsg True, so a requested time
    ''' goes in front of the text.
    ''' </summary>
    Public Shared Function write2Log(ByVal sMsg As String) As Integer
        Return write2Log(sMsg, False)
    End Function
    Public Shared Function write2Log(ByVal sMsg As String, ByVal bAddTime As Boolean) As Integer
        Return write2Log(sMsg, bAddTime, -1)
    End Function
    Public Shared Function write2Log(ByVal sMsg As String, Optional ByVal bAddTime As Boolean = False, Optional ByVal nTime As Long = -1) As Integer
        Return write2Log(sMsg, bAddTime, nTime, True)
    End Function

    ''' <summary>
    ''' True exactly while wLog is set, that is between a successful OpenLogFile and CloseLogFile.
    ''' </summary>
    Public Shared ReadOnly Property LogFileOpened() As Boolean
        Get
            Return wLog IsNot Nothing
        End Get
    End Property
    ''' <summary>
    ''' Writes one line to the shared log, adding the current time in front of or after the text
    ''' depending on bTimeBeforeMsg and the seconds elapsed since nTime, then flushes. It returns 0
    ''' both when the line was written and when no log is open, and -1 only when writing throws, so
    ''' callers cannot tell a written line from a closed log.
    ''' </summary>
    Public Shared Function write2Log(ByVal sMsg As String, ByVal bAddTime As Boolean, ByVal nTime As Long, ByVal bTimeBeforeMsg As Boolean) As Integer
        write2Log = 0

        Try
            If wLog IsNot Nothing Then
                If bAddTime Then
                    If bTimeBeforeMsg Then
                        sMsg = DateTime.Now & " " & sMsg
                    Else
                        sMsg = sMsg & " @" & DateTime.Now.ToString
                    End If
                End If
                If nTime > 0 Then
                    Dim d As DateTime = DateTime.Now
                    sMsg = sMsg & " ds=" & (d.Ticks - nTime) / 10000000 & "s"
                End If
                wLog.WriteLine(sMsg)
                ' Flushing on every line keeps the file complete up to the last call if the
                ' process stops, at the cost of a disk write per message.
                wLog.Flush()

                write2Log = 0
            End If
        Catch ex As Exception
            write2Log = -1
        End Try
    End Function
    ''' <summary>
    ''' Adds a trailing backslash when missing: "C:\data" gives "C:\data\". A Nothing path throws
    ''' inside and is returned as Nothing.
    ''' </summary>
    Public Shared Function GetPathNameWithBackSlash(ByVal strPath As String) As String
        ' Add a '\' character to the end of a pathname if necessary
        Try
            GetPathNameWithBackSlash = IIf(strPath.EndsWith("\"), strPath, strPath & "\")
        Catch ex As Exception
            GetPathNameWithBackSlash = strPath
        End Try
    End Function
    Public Shared Function GetPathNameWithoutBackSlash(ByVal strPath As String) As String
        Try
            ' Removes only one trailing backslash, so "C:\data\" gives "C:\data"; "C:\" becomes
            ' "C:", which Windows reads as the current folder of drive C rather than its root.
            GetPathNameWithoutBackSlash = IIf(strPath.EndsWith("\"), Left(strPath, Len(strPath) - 1), strPath)
        Catch ex As Exception
            GetPathNameWithoutBackSlash = strPath
        End Try
    End Function

    ''' <summary>
    ''' Folder of the assembly that contains this class, ending in a backslash: "C:\tools\app.dll"
    ''' gives "C:\tools\". The comparison with "" is also true for Nothing, so the first call fills
    ''' m_AppPath and later calls reuse it.
    ''' </summary>
    Public Shared Function GetDllPath() As String
        If m_AppPath = "" Then
            Dim nLen As Integer
            Dim sTest2 As String
            sTest2 = [Assembly].GetExecutingAssembly().Location()
            nLen = InStrRev(sTest2, "\")
            m_AppPath = Left(sTest2, nLen)
        End If
        Return m_AppPath
    End Function

    ''' <summary>
    ''' File name of the assembly containing this class, the text after the last backslash of its
    ''' location.
    ''' </summary>
    Public Shared Function GetAppName() As String
        Dim strExecutable As String = [Assembly].GetExecutingAssembly().Location()
        Dim Start As Integer = InStrRev(strExecutable, "\")
        strExecutable = Right(strExecutable, Len(strExecutable) - Start)
        Return strExecutable
    End Function
    ''' <summary>
    ''' Part of that file name before the first dot: "Ap.Tools.dll" gives "Ap". A name starting with
    ''' a dot has IndexOf 0 and is kept whole. ObjectFromXMLNode uses the result as a namespace
    ''' prefix when resolving types.
    ''' </summary>
    Public Shared Function GetAppNameBase() As String
        Dim sAppName As String = GetAppName()
        Try
            If sAppName.IndexOf(".") > 0 Then
                sAppName = sAppName.Substring(0, sAppName.IndexOf("."))
            End If
        Catch ex As Exception
        End Try
        Return sAppName
    End Function

    ''' <summary>
    ''' Returns whether the folder existed before the call; with bCreate a missing folder is created
    ''' but the result is still False. Invalid or Nothing paths also give False.
    ''' </summary>
    Public Shared Function DirExist(ByVal sPath As String, Optional ByVal bCreate As Boolean = False) As Boolean
        Try
            Dim dirInfo As DirectoryInfo = New DirectoryInfo(sPath)
            DirExist = dirInfo.Exists
            If bCreate AndAlso Not DirExist Then
                dirInfo.Create()
            End If
        Catch ex As Exception
            DirExist = False
        End Try
    End Function
    ''' <summary>
    ''' Deletes the files directly in sPath and, when Recursive, each subfolder with everything in
    ''' it; unless ContentsOnly, it then removes sPath itself. Each item that fails is skipped
    ''' silently. The result counts deleted top-level files plus deleted subfolders, a subfolder
    ''' counting as one whatever it held; sPath itself is not counted. sMsg receives a summary, or a
    ''' not-exist note with result 0.
    ''' </summary>
    Public Shared Function DeleteFolder(ByVal sPath As String, ByVal ContentsOnly As Boolean, _
                    Optional ByVal Recursive As Boolean = True, Optional ByRef sMsg As String = "") As Integer

        DeleteFolder = 0
        Dim SD As Long
        Dim SubFolders() As String
        Dim Fld As String
        Dim iDirCount As Integer = 0
        Dim iFileCount As Integer = 0

        SD = DateTime.Now.Ticks
        If Directory.Exists(sPath) Then

            Try
                Dim Files() As String
                Files = Directory.GetFiles(sPath)

                SubFolders = Directory.GetDirectories(sPath)
                ' Delete all the files
                For Each Fld In Files
                    Try
                        File.Delete(Fld)
                        iFileCount = iFileCount + 1
                    Catch ex As Exception
                    End Try
                Next

                ' Now, enumerate all the subfolders of this folder
                ' looking for more files and folders to delete

                For Each Fld In SubFolders
                    Try
                        If Recursive Then
                            ' The recursive delete removes a whole subtree in one call; when
                            ' Recursive is False subfolders are left in place.
                            Directory.Delete(Fld, True)
                            iDirCount = iDirCount + 1
                        End If
                    Catch ex As Exception
                    End Try
                Next

            Catch ex As Exception
            Finally
                ' Runs even if listing the folder threw. Directory.Delete without recursion fails
                ' when anything is left, such as a locked file or a subfolder kept because
                ' Recursive was False, and that failure is ignored.
                Try
                    If Not ContentsOnly Then
                        Directory.Delete(sPath)
                    End If
                Catch exx As Exception
                End Try
            End Try
            ' The message counts only what this call removed, matching the return value.
            sMsg = iDirCount & " folder(s) and " & iFileCount & " file(s) are deleted."
        Else
            sMsg = sPath & " does not exist."
        End If
        DeleteFolder = iFileCount + iDirCount
    End Function
    ''' <summary>
    ''' DeleteFolderWork
    ''' deletes a folder and its sub directories.
    ''' </summary>
    ''' <param name="sPath">the directory to delete</param>
    ''' <param name="ContentsOnly">Only delete the files in the folder,false to delete folder as well.</param>
    ''' <param name="Recursive">True to delete subfolders.</param>
    ''' <remarks></remarks>
    '''<param name="iDirs"> Return # of directories deleted</param>
    ''' <param name="iFiles">Return # of files deleted</param>
    ''' <param name="iLoops">Return # of loops accomplished</param>
    ''' No more use, use DeleteFolder instead
    Public Shared Function DeleteFolderWork(ByVal sPath As String, ByRef iDirs As Integer, ByRef iFiles As Integer, ByRef iLoops As Integer, ByVal ContentsOnly As Boolean, Optional ByVal Recursive As Boolean = True) As Boolean
        ' Same file and subfolder deletion as DeleteFolder, reporting through ByRef counters so a
        ' caller can accumulate them over several calls: iFiles grows per deleted file, iDirs only
        ' when sPath itself is removed, and iLoops once per call. Deleted subfolders are not added
        ' to iDirs.
        DeleteFolderWork = False
        Dim bFailed As Boolean = False
        Dim SD As Long
        Dim SubFolders() As String
        Dim Fld As String
        SD = DateTime.Now.Ticks
        Try
            ' Exit Function inside Try still runs the Finally block, so even past the limit the
            ' folder may be removed when ContentsOnly is False, and the result is then set from
            ' bFailed, which is still False.
            If iLoops > 1000000 Then
                Exit Function
            End If
            iLoops = iLoops + 1

            Dim Files() As String
            Files = Directory.GetFiles(sPath)
            SubFolders = Directory.GetDirectories(sPath)
            ' Delete all the files
            For Each Fld In Files
                Try
                    File.Delete(Fld)
                    iFiles = iFiles + 1
                Catch ex As Exception
                End Try
            Next

            ' Now, enumerate all the subfolders of this folder
            ' looking for more files and folders to delete

            For Each Fld In SubFolders
                Try
                    If Recursive Then
                        Directory.Delete(Fld, True)
                    End If
                Catch ex As Exception
                End Try
            Next
            DeleteFolderWork = True
        Catch ex As Exception
            write2Log("DeleteFolderWork, -591," & ex.Message)
            bFailed = True
            DeleteFolderWork = False
        Finally
            ' The Finally block assigns the result last. The return value is True only when
            ' neither the main step nor this final step threw.
            Try
                ' Non-recursive removal, so it succeeds only when the loops above emptied the
                ' folder.
                If Not ContentsOnly Then
                    Directory.Delete(sPath)
                    iDirs = iDirs + 1
                End If
                DeleteFolderWork = Not bFailed
            Catch exx As Exception
                DeleteFolderWork = False
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Makes sure a folder exists, creating it with any missing parents. bExist reports whether it
    ''' was already there; the returned DirectoryInfo is Nothing when creation fails. OpenLogFile
    ''' and GetLogFileName depend on this to create their LogFiles folder.
    ''' </summary>
    Public Shared Function MakeSureDirExist(ByVal sPath As String, ByRef bExist As Boolean) As DirectoryInfo
        Dim di As DirectoryInfo
        Try
            di = New DirectoryInfo(sPath)
            bExist = di.Exists
            If Not bExist Then
                di = Directory.CreateDirectory(sPath)
            End If
        Catch ex As Exception
            bExist = False
            di = Nothing
        End Try
        Return di
    End Function

    ''' <summary>
    ''' True only for an existing file; a folder path gives False. FileSize is set only when the
    ''' file exists and otherwise keeps the caller's value.
    ''' </summary>
    Public Shared Function fileExist(ByVal fileName As String, Optional ByRef FileSize As Long = 0) As Boolean

        Try
            Dim fi As FileInfo
            fi = New FileInfo(fileName)
            fileExist = fi.Exists
            If fileExist Then FileSize = fi.Length
        Catch ex As Exception
            fileExist = False
        End Try
    End Function
    ''' <summary>
    ''' Splits a full file name through FileInfo, so the file need not exist: "C:\data\rivers.txt"
    ''' returns "rivers.txt" with filePath "C:\data", fileNameMain "rivers" and fileExt ".txt". For
    ''' an invalid path GetFileInfo returns Nothing; the failure is logged and "" returned with the
    ''' ByRef values unchanged.
    ''' </summary>
    Public Shared Function GetFileName(ByVal fileFullName As String, Optional ByRef filePath As String = "", Optional ByRef fileNameMain As String = "", Optional ByRef fileExt As String = "") As String
        Dim fi As FileInfo
        Dim bExist As Boolean
        Dim sName As String = ""
        Try
            fi = GetFileInfo(fileFullName, bExist)
            sName = fi.Name
            fileExt = fi.Extension
            filePath = fi.DirectoryName
            fileNameMain = Path.GetFileNameWithoutExtension(sName)
        Catch ex As Exception
            write2Log("GetFileName,-510 " & ex.Message)
        End Try
        Return sName
    End Function
    ''' <summary>
    ''' Has no error handling, so an invalid path throws to the caller, unlike its neighbours.
    ''' </summary>
    Public Shared Function GetFilePath(ByVal sFile As String) As String
        Dim fi As FileInfo
        fi = New FileInfo(sFile)

        GetFilePath = fi.DirectoryName
    End Function
    ''' <summary>
    ''' Returns Nothing and sets bExist False when the name is not a valid path.
    ''' </summary>
    Public Shared Function GetFileInfo(ByVal fileName As String, ByRef bExist As Boolean) As FileInfo
        Dim fi As FileInfo = Nothing
        Try
            fi = New FileInfo(fileName)
            bExist = fi.Exists
        Catch ex As Exception
            bExist = False
        End Try
        Return fi
    End Function
    Public Shared ReadOnly Property LogFileName() As String
        Get
            Return m_LogFileName
        End Get
    End Property
    ''' <summary>
    ''' Writes a stop line, closes the writer and clears both shared references, so LogFileOpened
    ''' turns False and the next OpenLogFile creates a new file. Returns True when no log was open.
    ''' </summary>
    Public Shared Function CloseLogFile() As Boolean
        CloseLogFile = True
        Try
            If wLog IsNot Nothing Then
                ' Must come before the Close, since write2Log writes nothing once the writer is
                ' closed and cleared.
                write2Log(System.Reflection.Assembly.GetExecutingAssembly().Location & " Application stopped ", True)
                wLog.Flush()
                wLog.Close()
                wLog = Nothing
                fLog = Nothing
            End If
        Catch ex As Exception
            CloseLogFile = False
        End Try
    End Function

    ''' <summary>
    ''' Shows a message box, or writes the message to the log when bSilent is set.
    ''' </summary>
    ''' <param name="sMsg"></param>
    ''' <param name="btn"></param>
    ''' <param name="sTitle"></param>
    ''' <param name="bAddTime"></param>
    ''' <param name="nTime"></param>
    ''' <returns></returns>
    Public Shared Function ShowMsg(ByVal sMsg As String, Optional ByVal btn As MsgBoxStyle = MsgBoxStyle.OkOnly, Optional ByVal sTitle As String = "", Optional ByVal bAddTime As Boolean = False, Optional ByVal nTime As Long = -1) As MsgBoxResult
        ' Returns Ok when bSilent is set or when the message box throws, so callers that branch on
        ' Yes or No treat those cases as Ok. In silent mode the text is logged with the time in
        ' front, and bAddTime and nTime are not applied.
        ShowMsg = MsgBoxResult.Ok
        Dim d As DateTime = DateTime.Now
        Dim i2 As Long = d.Ticks
        Try
            If Not bSilent Then
                If bAddTime Then
                    sMsg = sMsg & " @" & DateTime.Now.ToString
                End If
                If nTime > 0 Then
                    d = DateTime.Now
                    sMsg = sMsg & " ds=" & (d.Ticks - nTime) / 10000000 & "s"
                End If

                ' An empty title leaves MsgBox to use its default caption.
                If sTitle <> "" Then
                    ShowMsg = MsgBox(sMsg, btn, sTitle)
                Else
                    ShowMsg = MsgBox(sMsg, btn)
                End If
            Else
                write2Log(sMsg, True)
            End If
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' This function is used to add value into hash table
    ''' </summary>
    ''' <param name="htParams">The hashtable object to use</param>
    ''' <param name="key">The keyword of the value</param>
    ''' <param name="value">The value to save</param>
    ''' <param name="iOverwrite"> If the keyword already exists in hashtable
    '''                         0: Don't add
    '''                         1: Overwrite with the new value
    '''                         2: Append the value to the old value</param>
    ''' <returns></returns>
    Public Shared Function HashtableAddValue2(ByVal htParams As Hashtable, ByVal key As Object, ByVal value As Object, Optional ByVal iOverwrite As Integer = 0) As Integer
        ' Any iOverwrite value other than 1 or 2 leaves an existing key alone. In append mode the
        ' stored value is read as a String before the entry is removed, so if that conversion
        ' throws the old entry survives; otherwise "ab" plus "cd" gives "abcd". A Nothing table or
        ' key throws inside and is ignored. The result is never assigned and is always 0.
        Dim sT As String
        Dim ss As DateTime = DateTime.Now
        Dim s As Long = ss.Ticks
        Try
            If htParams.ContainsKey(key) Then
                If iOverwrite = 1 Then
                    htParams.Remove(key)
                    htParams.Add(key, value)
                ElseIf iOverwrite = 2 Then
                    sT = CType(htParams(key), String)
                    sT = sT & value
                    htParams.Remove(key)
                    htParams.Add(key, sT)
                End If
            Else
                htParams.Add(key, value)
            End If
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Adds key and value, replacing an existing value only when bOverwrite is True; otherwise the
    ''' first stored value wins. Errors such as a Nothing key are swallowed, and the result is
    ''' always 0.
    ''' </summary>
    Public Shared Function HashtableAddValue(ByVal htParams As Hashtable, ByVal key As Object, ByVal value As Object, Optional ByVal bOverwrite As Boolean = False) As Integer
        Dim ss As DateTime = DateTime.Now
        Dim s As Long = ss.Ticks
        Try
            If htParams.ContainsKey(key) Then
                If bOverwrite Then
                    htParams.Remove(key)
                    htParams.Add(key, value)
                End If
            Else
                htParams.Add(key, value)
            End If
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' With bCaseSensitive False it walks the entries and compares the trimmed upper-case text of
    ''' the requested and stored keys, returning the first match in enumeration order, which
    ''' Hashtable does not define, so keys differing only in case give no fixed winner.
    ''' defaultReturn is used only when an exception occurs; a missing key returns Nothing.
    ''' </summary>
    Public Shared Function HashtableGetValue(ByVal htParams As Hashtable, ByVal key As Object, _
            Optional ByVal defaultReturn As Object = Nothing, _
            Optional ByVal bCaseSensitive As Boolean = True) As Object
        Dim value As Object = Nothing
        Dim dict As DictionaryEntry

        Try
            If Not bCaseSensitive Then
                Dim e As IDictionaryEnumerator = htParams.GetEnumerator()

                ' Iterate the hash table using the enumerator
                While e.MoveNext

                    dict = e.Current
                    ' Compare the keys with the UCase keysep
                    If Trim(UCase(dict.Key)) = Trim(UCase(key)) Then
                        value = dict.Value
                        Exit While
                    End If
                End While
            Else
                value = htParams.Item(key)
            End If
        Catch ex As Exception
            value = defaultReturn
        Finally
        End Try
        HashtableGetValue = value
    End Function

    ''' <summary>
    ''' Returns defaultReturn for a missing key, a Nothing value or a value CStr cannot convert;
    ''' otherwise the value's text.
    ''' </summary>
    Public Shared Function HashtableGetString(ByVal htParams As Hashtable, ByVal key As Object, _
                Optional ByVal defaultReturn As String = "") As String
        Dim value As Object
        Dim s As String
        Try
            value = htParams.Item(key)
            If value Is Nothing Then
                s = defaultReturn
            Else
                s = CStr(value)
            End If
            HashtableGetString = s
        Catch ex As Exception
            HashtableGetString = defaultReturn
        Finally
        End Try
    End Function


    ''' <summary>
    ''' CInt rounds half to even, so a stored "2.5" reads as 2 and "3.5" as 4; missing keys and
    ''' unconvertible values give defaultReturn.
    ''' </summary>
    Public Shared Function HashtableGetInteger(ByVal htParams As Hashtable, ByVal key As Object, _
                Optional ByVal defaultReturn As Integer = 0) As Integer
        Dim value As Object
        Dim inte As Integer
        Try
            value = htParams.Item(key)
            If value Is Nothing Then
                inte = defaultReturn
            Else
                inte = CInt(value)
            End If
            HashtableGetInteger = inte
        Catch ex As Exception
            HashtableGetInteger = defaultReturn
        End Try
    End Function

    ''' <summary>
    ''' CDbl parses strings with the current culture, so decimal and group separators follow the
    ''' machine's settings; missing keys and failures give defaultReturn.
    ''' </summary>
    Public Shared Function HashtableGetDouble(ByVal htParams As Hashtable, ByVal key As Object, _
           Optional ByVal defaultReturn As Double = 0.0#) As Double
        Dim value As Object
        Dim dbl As Double
        Try
            value = htParams.Item(key)
            If value Is Nothing Then
                dbl = defaultReturn
            Else
                dbl = CDbl(value)
            End If
            HashtableGetDouble = dbl
        Catch ex As Exception
            HashtableGetDouble = defaultReturn
        End Try
    End Function


    ''' <summary>
    ''' Joins the keys in enumeration order, which Hashtable does not fix: keys A and B give "A,B"
    ''' or "B,A". With bAddIndex the running index and delimiter are written in front of each key
    ''' instead of a plain delimiter. An empty sDel means a comma. If enumeration throws, the result
    ''' is the exception message and stack trace.
    ''' </summary>
    Public Shared Function HashtableKeys2String(ByVal htParams As Hashtable, _
                Optional ByVal sDel As String = ",", _
                Optional ByVal bAddIndex As Boolean = False) As String
        Dim sT As String
        Dim sResult As String = ""
        Dim dict As DictionaryEntry
        Dim i As Integer = 0
        Try
            If sDel = "" Then sDel = ","
            Dim e As IDictionaryEnumerator = htParams.GetEnumerator()

            ' Iterate through the hash table using the enumerator
            Do While e.MoveNext
                dict = e.Current
                Try
                    ' Keys that cannot be converted to String are shown as their type name
                    ' followed by the exception text.
                    sT = CType(dict.Key, String)
                Catch ex2 As Exception
                    sT = dict.Key.GetType.ToString & ", " & ex2.ToString
                End Try

                If sResult = "" Then
                    sResult = IIf(bAddIndex, i & sDel, "") & sT
                Else
                    sResult = sResult & IIf(bAddIndex, i & sDel, sDel) & sT
                End If
                i = i + 1
            Loop
        Catch ex As Exception
            sResult = ex.Message & ", " & ex.StackTrace
        Finally
            HashtableKeys2String = sResult
        End Try
    End Function


    ''' <summary>
    ''' Writes KeyName = Value under SubKey, opening the key writable or creating it. An empty
    ''' SubKey means a fixed default subkey, and one starting with a backslash gets the shared base
    ''' subkey in front. Returns False on exceptions such as missing rights under LocalMachine; the
    ''' key is closed in Finally in every case.
    ''' </summary>
    Public Shared Function RegValueSet(ByVal RegRoot As E_REGROOT, ByVal SubKey As String, ByVal KeyName As Object, _
        ByVal Value As Object) As Boolean

        'Exists and Open the key
        Dim key As RegistryKey = Nothing
        RegValueSet = True
        Try
            If SubKey = "" Then
                SubKey = "Software\ESRI\GeneralApp"
            End If
            If SubKey.IndexOf("\") = 0 Then
                SubKey = SUBKEY_ESRI & SubKey
            End If

            Select Case RegRoot
                Case E_REGROOT.LocalMachine
                    key = Registry.LocalMachine.OpenSubKey(SubKey, True)
                    If key Is Nothing Then
                        key = Registry.LocalMachine.CreateSubKey(SubKey)
                    End If
                Case E_REGROOT.CurrentUser
                    key = Registry.CurrentUser.OpenSubKey(SubKey, True)
                    If key Is Nothing Then
                        key = Registry.CurrentUser.CreateSubKey(SubKey)
                    End If
                Case E_REGROOT.Users
                    key = Registry.Users.OpenSubKey(SubKey, True)
                    If key Is Nothing Then
                        key = Registry.Users.CreateSubKey(SubKey)
                    End If
            End Select
            If key IsNot Nothing Then
                ' SetValue picks the registry value kind from the .NET type of Value, for example
                ' a string or a 32-bit number.
                key.SetValue(KeyName, Value)
            End If
            RegValueSet = True
        Catch ex As Exception
            RegValueSet = False
        Finally
            If key IsNot Nothing Then
                key.Close()
            End If
        End Try

    End Function
    ''' <summary>
    ''' Reads KeyName under SubKey without write access. The result is Nothing when the subkey
    ''' itself does not exist, DefaultValue when the subkey exists but the value does not or when an
    ''' exception occurs, and the stored value otherwise.
    ''' </summary>
    Public Shared Function RegValueGet(ByVal RegRoot As E_REGROOT, ByVal SubKey As String, ByVal KeyName As Object, _
           ByVal DefaultValue As Object) As Object

        'Exists and Open the key
        Dim key As RegistryKey = Nothing
        RegValueGet = Nothing
        Try
            If SubKey = "" Then
                SubKey = "Software\ESRI\GeneralApp"
            End If
            If SubKey.IndexOf("\") = 0 Then
                SubKey = SUBKEY_ESRI & SubKey
            End If

            Select Case RegRoot
                Case E_REGROOT.LocalMachine
                    key = Registry.LocalMachine.OpenSubKey(SubKey)
                Case E_REGROOT.CurrentUser
                    key = Registry.CurrentUser.OpenSubKey(SubKey)
                Case E_REGROOT.Users
                    key = Registry.Users.OpenSubKey(SubKey)
            End Select
            If key IsNot Nothing Then
                RegValueGet = key.GetValue(KeyName, DefaultValue)
            End If
        Catch ex As Exception
            RegValueGet = DefaultValue
        Finally
            If key IsNot Nothing Then
                key.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Calls RegValueGet and returns the result converted to String under Option Strict Off, so a
    ''' number stored in the registry comes back as its decimal text and Nothing stays Nothing.
    ''' </summary>
    Public Shared Function RegValueGetString(ByVal RegRoot As E_REGROOT, ByVal SubKey As String, ByVal KeyName As Object, _
               ByVal DefaultValue As Object) As Object

        Dim sValue As String
        Try
            sValue = RegValueGet(RegRoot, SubKey, KeyName, DefaultValue)
        Catch ex As Exception
            sValue = DefaultValue
        End Try
        Return sValue
    End Function

    ''' <summary>
    ''' Formats the elapsed time from GetDS and adds sUnit: with the defaults, 12,345,678 ticks
    ''' between start and now is 1.2345678 s and gives "1.23s". An empty sformat means "0.000";
    ''' TicksPerUnit 10000 with sUnit "ms" reports milliseconds.
    ''' </summary>
    Public Shared Function GetDSMsg(ByVal dsStart As Long, Optional ByVal dsEnd As Long = -1, Optional ByVal TicksPerUnit As Long = 10000000, _
        Optional ByVal sformat As String = "0.00", Optional ByVal sUnit As String = "s") As String
        If sformat = "" Then sformat = "0.000"
        Dim ds As Double
        Try
            ds = GetDS(dsStart, dsEnd, TicksPerUnit)
            GetDSMsg = Format(ds, sformat)
        Catch ex As Exception
            GetDSMsg = Format(ds, "0.0000")
        End Try
        GetDSMsg = GetDSMsg & sUnit
    End Function
    ''' <summary>
    ''' Elapsed time between two tick counts divided by TicksPerUnit; a dsEnd of 0 or less means
    ''' now, and a TicksPerUnit of 0 or less means seconds. The / operator gives a Double, so
    ''' fractions are kept.
    ''' </summary>
    Public Shared Function GetDS(ByVal dsStart As Long, Optional ByVal dsEnd As Long = -1, Optional ByVal TicksPerUnit As Long = 10000000) As Double
        'Default is to calculate time in seconds.
        If TicksPerUnit <= 0 Then TicksPerUnit = 10000000
        If dsEnd <= 0 Then
            Dim dsNow As DateTime = DateTime.Now
            dsEnd = dsNow.Ticks
        End If
        GetDS = (dsEnd - dsStart) / TicksPerUnit
    End Function
    ''' <summary>
    ''' Another name for ProgDebugLevel, so setting it follows the same rule of adding bits only.
    ''' </summary>
    Public Shared Property WebDebug() As Integer
        Get
            WebDebug = ProgDebugLevel
        End Get
        Set(ByVal Value As Integer)
            ProgDebugLevel = Value
        End Set
    End Property
    ''' <summary>
    ''' Looks up an enum member by exact, case-sensitive name through EnumsGet: OtherUnit and "Foot"
    ''' give OtherUnit.Foot, value 1. An unknown name gives Nothing, and an exception gives "".
    ''' </summary>
    Public Shared Function EnumGetValue(ByVal pEnum As Type, ByVal pName As Object) As Object
        Dim arrNames As Array = Nothing
        Dim arrValues As Array = Nothing
        Dim i As Integer
        Dim iCount As Integer
        Dim pValue As Object = Nothing
        Try
            iCount = EnumsGet(pEnum, arrNames, arrValues)
            For i = 0 To iCount - 1
                If arrNames(i) = pName Then
                    pValue = arrValues(i)
                    Exit For
                End If
            Next
        Catch ex As Exception
            pValue = ""
        End Try
        Return pValue
    End Function
    Public Shared Function EnumContainsValue(ByVal pEnum As Type, ByVal iValue As Integer) As Boolean
        ' Returns True once a member value read as an integer equals iValue; a value that does not
        ' parse ends the search with False, and any exception also gives False.
        Dim arrNames As Array = Nothing
        Dim arrValues As Array = Nothing
        Dim iCount As Integer, i As Integer
        Dim bContains As Boolean = False
        Dim iValueInt As Integer

        Try

            iCount = EnumsGet(pEnum, arrNames, arrValues)
            For i = 0 To iCount

                If Integer.TryParse(arrValues(i), iValueInt) Then
                    If iValue = iValueInt Then
                        bContains = True
                        Exit For
                    End If
                Else
                    bContains = False
                    Exit For
                End If
            Next

        Catch ex As Exception
            bContains = False
        End Try

        Return bContains
    End Function

    Public Shared Function EnumContainsName(ByVal pEnum As Type, ByVal sName As String) As Boolean
        ' Exact, case-sensitive match of sName against the member names; any exception gives
        ' False.
        Dim arrNames As Array = Nothing
        Dim arrValues As Array = Nothing
        Dim iCount As Integer, i As Integer
        Dim bContains As Boolean = False
        Try
            iCount = EnumsGet(pEnum, arrNames, arrValues)
            For i = 0 To iCount
                If arrNames(i) = sName Then
                    bContains = True
                    Exit For
                End If
            Next
        Catch ex As Exception
            bContains = False
        End Try

        Return bContains
    End Function

    Public Shared Function EnumGetName(ByVal pEnum As Type, ByVal pValue As Object) As Object
        ' Reverse lookup through EnumsGet, returning the first name whose value equals pValue.
        ' Where aliases share a value, such as apMeter and Meter, only one of the names is
        ' returned. No match gives Nothing; an exception gives "".
        Dim arrNames As Array = Nothing
        Dim arrValues As Array = Nothing
        Dim i As Integer
        Dim iCount As Integer
        Dim pName As Object = Nothing
        Try
            iCount = EnumsGet(pEnum, arrNames, arrValues)
            For i = 0 To iCount - 1
                If arrValues(i) = pValue Then
                    pName = arrNames(i)
                    Exit For
                End If
            Next
        Catch ex As Exception
            pName = ""
        End Try
        Return pName
    End Function
    ''' <summary>
    ''' Fills the name and value arrays for an enum type and returns the member count, or -1 when
    ''' pEnum is not an enum or is Nothing; callers that loop to the count minus 1 then do nothing.
    ''' </summary>
    Public Shared Function EnumsGet(ByVal pEnum As Type, _
                               ByRef cNames As Array, ByRef cValues As Array) As Integer
        EnumsGet = 0
        Try
            cNames = System.Enum.GetNames(pEnum)
            cValues = System.Enum.GetValues(pEnum)
            EnumsGet = cNames.Length
        Catch ex As Exception
            EnumsGet = -1
        End Try
    End Function


    ''' <summary>
    ''' Lists the members as "index. name value=number" after a header line; the text starts with a
    ''' line break.
    ''' </summary>
    Public Shared Function EnumGetString(ByVal MyEnumType As Type) As String

        Dim nameArray As Array = Nothing
        Dim valueArray As Array = Nothing
        Dim n As Integer = EnumsGet(MyEnumType, nameArray, valueArray)
        Dim i As Integer
        Dim sMsg As String = ""

        sMsg = sMsg & vbCrLf & MyEnumType.Name & " Has " & n & " entries."
        For i = 0 To n - 1
            sMsg = sMsg & vbCrLf & i & ". " & nameArray.GetValue(i) & " value=" & CStr(valueArray.GetValue(i))
        Next

        EnumGetString = sMsg
    End Function

    ''' <summary>
    ''' Copies each entry of htAdditionalParams into htSource without overwriting keys already there
    ''' and returns htSource, creating it when Nothing. For target {a=1} and additions {a=2, b=3}
    ''' the result is {a=1, b=3}. Errors are logged and the partly filled table is returned.
    ''' </summary>
    Public Shared Function HashtableAppend(ByVal htAdditionalParams As Hashtable, ByVal htSource As Hashtable) As Hashtable
        Dim ss As DateTime = DateTime.Now
        Dim s As Long = ss.Ticks
        Dim dict As DictionaryEntry

        Try
            If htSource Is Nothing Then
                htSource = New Hashtable
            End If
            Dim e As IDictionaryEnumerator = htAdditionalParams.GetEnumerator()
            ' Iterate the hash table using the enumerator
            While e.MoveNext
                dict = e.Current
                HashtableAddValue(htSource, dict.Key, dict.Value)
            End While
        Catch ex As Exception
            write2Log("HashtableAppend: " & ex.ToString, True)
        End Try
        Return htSource
    End Function

    ''' <summary>
    ''' Writes one line per entry as "index. key [=] value", with keys and values rendered by
    ''' Object2String, so non-scalar values appear as their type name. An exception adds a line with
    ''' its message and stack trace.
    ''' </summary>
    Public Shared Function HashtableToString(ByVal htParams As Hashtable) As String
        Dim ss As DateTime = DateTime.Now
        Dim s As Long = ss.Ticks
        Dim dict As DictionaryEntry

        Dim sMsg As String = ""

        Dim i As Integer
        Try
            Dim e As IDictionaryEnumerator = htParams.GetEnumerator()

            ' Iterate through the hash table using the enumerator
            Do While e.MoveNext
                dict = e.Current
                Try
                    ' The first line gets no leading line break; the emptiness test also covers a
                    ' first entry whose text turned out blank.
                    If i = 0 Or sMsg.Trim.Equals("") Then
                        sMsg = i & ". " & Object2String(dict.Key) & " [=] " & Object2String(dict.Value)
                    Else
                        sMsg = sMsg & vbCrLf & i & ". " & Object2String(dict.Key) & " [=] " & Object2String(dict.Value)
                    End If
                    i = i + 1
                Catch ex As Exception
                    sMsg = sMsg & vbCrLf & i & ". " & ex.Message & ", " & ex.StackTrace
                End Try
            Loop


        Catch ex As Exception
            sMsg = sMsg & vbCrLf & i & ". " & ex.Message & ", " & ex.StackTrace
        End Try
        HashtableToString = sMsg
    End Function



    ''' <summary>
    ''' Object2String
    ''' </summary>
    ''' <param name="d"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function Object2String(ByVal d As Object) As String
        ' Returns strings, numbers and dates as their text and any other value as its type name: a
        ' Hashtable gives "Hashtable" and Nothing gives "Nothing".
        Try
            If TypeOf (d) Is String Or IsNumeric(d) Or TypeOf (d) Is Date Then
                Object2String = d
            Else
                Object2String = TypeName(d)
            End If
        Catch ex As Exception
            Object2String = TypeName(d) & ", " & ex.ToString
        End Try


    End Function
    Public Shared Function GetExMsg(ByVal ex As Exception) As String
        ' Message and stack trace joined by a comma; throws when ex is Nothing.
        GetExMsg = ex.Message & "," & ex.StackTrace
    End Function
    Public Shared Function IsTypeObject(ByVal o As Object, ByRef s As String) As Boolean
        ' Tells scalars from objects for ObjectToXMLNode and ObjectToDescString. It returns False
        ' and puts the value's text in s when Option Strict Off can convert o to String, as for
        ' strings, numbers, dates and booleans. It returns True with s empty when o is Nothing, is
        ' a plain Object, or cannot be converted, such as a Hashtable.
        Try
            If o.GetType.Name = "Object" Then
                IsTypeObject = True
            Else
                s = o
                IsTypeObject = False
            End If
        Catch ex As Exception
            IsTypeObject = True
            s = ""
        End Try
    End Function
    Public Shared Function GetIndexString(ByVal ss As String, Optional ByVal iLen As Integer = 3, Optional ByVal s As String = "0") As String
        ' Left-pads ss with copies of s up to iLen characters: "7" gives "007" and "1234" stays as
        ' is. A multi-character s is repeated iLen - Len(ss) times, so ("7", 3, "ab") gives
        ' "abab7".
        GetIndexString = ""
        Try
            Dim iSLen As Integer = Len(ss)
            Dim i As Integer
            If iSLen < iLen Then
                For i = 0 To iLen - iSLen - 1
                    GetIndexString = GetIndexString & s
                Next
            End If
            GetIndexString = GetIndexString & ss
        Catch ex As Exception
            GetIndexString = ss
        End Try

    End Function
    ''' <summary>
    ''' GetTempFolder: using Path.GetTempPath
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetTempFolder() As String
        ' Path.GetTempPath ends with a backslash; the Personal folder used as fallback does not.
        Dim p As String = ""
        Try
            p = Path.GetTempPath()
            If p Is Nothing Then
                p = GetWindowFolder(Environment.SpecialFolder.Personal)
            End If
        Catch ex As Exception
            p = GetWindowFolder(Environment.SpecialFolder.Personal)
        End Try
        Return p
    End Function
    ''' <summary>
    ''' Returns "" instead of throwing when the folder cannot be resolved.
    ''' </summary>
    Public Shared Function GetWindowFolder(ByVal EnumFolderName As Environment.SpecialFolder) As String
        Dim s As String = ""
        Try
            s = Environment.GetFolderPath(EnumFolderName)
        Catch ex As Exception
            s = ""
        End Try
        Return s
    End Function

    ''' <summary>
    ''' Fills an object from an XML element in two passes. First each attribute is matched by name
    ''' to a public property, or failing that a public field, and its text converted by the member
    ''' type's name: Count="5" sets an Int32 Count to 5. Then each child element names a type; an
    ''' instance is created, given the child through its LoadXMLNode method and, when the target is
    ''' a Hashtable, stored in it. Failures on single attributes or children are skipped; only an
    ''' error outside them, such as a Nothing node, returns False.
    ''' </summary>
    Public Shared Function ObjectFromXMLNode(ByVal pObjectIn As Object, ByVal pNode As XmlNode) As Boolean
        Dim pXMLAttribute As XmlAttribute
        Dim pPI As System.Reflection.PropertyInfo
        Dim t As Type
        Dim pParams(0) As Object

        Try
            t = pObjectIn.GetType
            ' A node that is not an element has Attributes Nothing, so the loop throws and the
            ' whole call returns False.
            For Each pXMLAttribute In pNode.Attributes
                Try
                    ' GetProperty matches the name case-sensitively; an attribute whose name
                    ' matches no property or field is ignored.
                    pPI = pObjectIn.GetType.GetProperty(pXMLAttribute.Name)
                    pParams(0) = pXMLAttribute.Value
                    Dim pFI As System.Reflection.FieldInfo
                    If pPI IsNot Nothing Then
                        If pPI.CanWrite Then
                            Try
                                ' Member types other than those listed, such as enums or Byte, are
                                ' left unset without error. The Int64 case converts through CInt
                                ' first, so values outside the Int32 range throw and are skipped;
                                ' Decimal goes through CDbl.
                                Select Case pPI.PropertyType.Name
                                    Case "Object"
                                        ' An Object-typed property receives the attribute text as
                                        ' a String through a late-bound set.
                                        t.InvokeMember(pXMLAttribute.Name, BindingFlags.SetProperty, Nothing, pObjectIn, pParams)
                                    Case "String"
                                        pPI.SetValue(pObjectIn, pXMLAttribute.Value, Nothing)
                                    Case "Int32", "Int16", "Integer", "Int64"
                                        pPI.SetValue(pObjectIn, Convert.ChangeType(CInt(pXMLAttribute.Value), pPI.PropertyType), Nothing)
                                    Case "Single"
                                        pPI.SetValue(pObjectIn, CSng(pXMLAttribute.Value), Nothing)
                                    Case "Double", "Decimal"
                                        pPI.SetValue(pObjectIn, Convert.ChangeType(CDbl(pXMLAttribute.Value), pPI.PropertyType), Nothing)
                                    Case "DateTime"
                                        ' CDate and CBool follow the current culture and VB rules,
                                        ' so "True", "False" and numbers convert for Boolean, and
                                        ' a date text must match the machine's format.
                                        pPI.SetValue(pObjectIn, CDate(pXMLAttribute.Value), Nothing)
                                    Case "Boolean"
                                        pPI.SetValue(pObjectIn, CBool(pXMLAttribute.Value), Nothing)
                                End Select
                            Catch ex As Exception

                            End Try
                        End If
                    Else
                        ' Only reached when no property has the attribute's name, so a property
                        ' always takes precedence over a field of the same name.
                        pFI = pObjectIn.GetType().GetField(pXMLAttribute.Name)

                        If pFI IsNot Nothing Then
                            Try
                                Select Case pFI.FieldType.Name
                                    Case "Object"
                                        t.InvokeMember(pXMLAttribute.Name, BindingFlags.SetField, Nothing, pObjectIn, pParams)
                                    Case "String"
                                        pFI.SetValue(pObjectIn, pXMLAttribute.Value)
                                    Case "Int32", "Int16", "Integer", "Int64"
                                        pFI.SetValue(pObjectIn, Convert.ChangeType(CInt(pXMLAttribute.Value), pFI.FieldType))

                                    Case "Single"
                                        pFI.SetValue(pObjectIn, CSng(pXMLAttribute.Value))

                                    Case "Double", "Decimal"
                                        pFI.SetValue(pObjectIn, Convert.ChangeType(CDbl(pXMLAttribute.Value), pFI.FieldType))

                                    Case "DateTime"
                                        pFI.SetValue(pObjectIn, CDate(pXMLAttribute.Value))

                                    Case "Boolean"
                                        pFI.SetValue(pObjectIn, CBool(pXMLAttribute.Value))

                                End Select
                            Catch ex As Exception

                            End Try
                        End If
                    End If
                Catch ex As Exception
                End Try
            Next

            ' Child elements are read only after every attribute has been applied to the target.
            If pNode.HasChildNodes Then
                Dim oObject As Object
                Dim pNodeInChild As XmlNode
                Dim sTagName As String
                Dim pPIName As PropertyInfo
                Dim pMethod As MethodInfo
                Dim [paramArray](0) As Object
                Dim htObjects As Hashtable = Nothing
                ' Only a Hashtable target keeps the loaded children; for other targets each child
                ' is created and loaded, then dropped.
                If TypeOf pObjectIn Is Hashtable Then
                    htObjects = CType(pObjectIn, Hashtable)
                End If
                For Each pNodeInChild In pNode.ChildNodes
                    Try
                        ' Type.GetType with a plain name finds only types given by full name in
                        ' this assembly or the core library; otherwise it returns Nothing and
                        ' CreateInstance throws, leading to the retry. The type also needs a
                        ' public parameterless constructor.
                        oObject = Activator.CreateInstance(System.Type.GetType(pNodeInChild.Name))
                    Catch
                        ' The retry prefixes the part of this assembly's file name before the
                        ' first dot. A child whose type resolves neither way, including a text or
                        ' comment node, is skipped and later children are still read.
                        Try
                            oObject = Activator.CreateInstance(System.Type.GetType(GetAppNameBase() & "." & pNodeInChild.Name))
                        Catch ex2 As Exception
                            oObject = Nothing
                        End Try
                    End Try

                    Try
                        If oObject IsNot Nothing Then
                            ' A type without a public LoadXMLNode method is created but then
                            ' ignored, not stored.
                            pMethod = oObject.GetType.GetMethod(_LoadXMLNode)
                            If pMethod IsNot Nothing Then
                                [paramArray](0) = pNodeInChild
                                pMethod.Invoke(oObject, BindingFlags.Instance, Nothing, [paramArray], Nothing)

                                ' The storage key is the TagName property, else the Name property,
                                ' else the type name: a child whose TagName is empty but whose
                                ' Name is "Flow" is stored as "Flow".
                                pPIName = oObject.GetType.GetProperty(_TagName)
                                If pPIName Is Nothing Then
                                    pPIName = oObject.GetType.GetProperty(_Name)
                                End If
                                sTagName = ""
                                If pPIName IsNot Nothing Then
                                    sTagName = pPIName.GetValue(oObject, Nothing)
                                End If
                                If sTagName = "" Then
                                    sTagName = oObject.GetType.Name
                                End If
                                If htObjects IsNot Nothing Then
                                    ' Uses HashtableAddValue without overwrite, so when two
                                    ' children produce the same key only the first is kept.
                                    HashtableAddValue(htObjects, sTagName, oObject)
                                End If
                            End If
                        End If
                    Catch ex As Exception
                    End Try

                Next
            End If
            ObjectFromXMLNode = True
        Catch ex As Exception
            ObjectFromXMLNode = False
        End Try

    End Function

    ''' <summary>
    ''' Builds an element named after InObject's type and appends it under pNodeParent, or as the
    ''' document root when pNodeParent is Nothing. The member list comes from Me's type while values
    ''' are read from InObject by member name, so members missing on InObject throw inside and are
    ''' skipped. GetMembers also returns public Shared and constant members, so those appear as
    ''' attributes too. The default ToXMLSaveTypeIn is 1 + 4 + 2 = 7, every flag. A document accepts
    ''' only one root element, so a second call with the same document and no parent throws to the
    ''' caller.
    ''' </summary>
    Public Function ObjectToXMLNode(ByVal InObject As Object, ByVal pDoc As Xml.XmlDocument, ByVal pNodeParent As XmlNode, Optional ByVal ToXMLSaveTypeIn As Integer = ApConfigBasic.ToXMLSaveType.SaveProperty + ApConfigBasic.ToXMLSaveType.SaveProperyObjects + ApConfigBasic.ToXMLSaveType.SaveField) As XmlNode
        ObjectToXMLNode = Nothing
        Dim d As DateTime = DateTime.Now
        Dim s As Long = d.Ticks
        Dim pNodeReturn As XmlNode = Nothing
        Dim pElement As XmlElement
        Dim sName As String
        Dim pProperty As System.Reflection.PropertyInfo
        Dim pMethod As MethodInfo
        Dim pAttribute As XmlAttribute
        Dim pMember As MemberInfo
        Dim sMsg As String = ""
        Dim oValue As Object = Nothing
        Dim ArrayString(2) As Object

        ' A document created here reaches the caller only through the returned node's
        ' OwnerDocument.
        If pDoc Is Nothing Then
            pDoc = New XmlDocument
        End If
        If pDoc IsNot Nothing Then
            sName = InObject.GetType.Name
            pElement = pDoc.CreateElement(sName)
            pNodeReturn = pElement

            ' The branching list for ToXmlSaveType,
            ' 4 ---Save property objects (recrusive),2---Save Fields, 1---Save property
            For Each pMember In Me.GetType.GetMembers()

                ' Members are handled in the order GetMembers returns them, which sets the
                ' attribute order.
                sName = pMember.Name
                Select Case pMember.MemberType
                    Case MemberTypes.Property, MemberTypes.Field
                        Dim bProcess As Boolean = False
                        sMsg = ""
                        oValue = Nothing
                        Try
                            If pMember.MemberType = MemberTypes.Property Then   '--beginning of (1)-- Save property only
                                ' Flag test: with the default 7, 7 And 1 = 1, so properties are
                                ' read; passing 2 alone skips properties and reads only fields.
                                If (ToXMLSaveTypeIn And ApConfigBasic.ToXMLSaveType.SaveProperty) = ApConfigBasic.ToXMLSaveType.SaveProperty Then
                                    oValue = InObject.GetType.GetProperty(sName).GetValue(InObject, Nothing)
                                    bProcess = True
                                End If
                                '--end of (1)--
                            ElseIf pMember.MemberType = MemberTypes.Field Then  '--beginning of (2)-- Save field
                                If (ToXMLSaveTypeIn And ApConfigBasic.ToXMLSaveType.SaveField) = ApConfigBasic.ToXMLSaveType.SaveField Then
                                    oValue = InObject.GetType.GetField(sName).GetValue(InObject)
                                    bProcess = True
                                End If
                                '--end of (2)--
                            End If
                            ' Scalars become attributes holding their text; Nothing values and
                            ' objects go to the object branch, where Nothing is skipped, so
                            ' members without a value produce no attribute.
                            If Not IsTypeObject(oValue, sMsg) Then
                                If bProcess Then
                                    pAttribute = pDoc.CreateAttribute(sName)
                                    pAttribute.Value = sMsg
                                    pElement.Attributes.Append(pAttribute)
                                End If
                            ElseIf (ToXMLSaveTypeIn And ApConfigBasic.ToXMLSaveType.SaveProperyObjects) = ApConfigBasic.ToXMLSaveType.SaveProperyObjects Then
                                '--beginning of (4)-- Save property objects
                                If Not oValue Is Nothing Then
                                    Dim bOK As Boolean = True
                                    Dim pPIName As System.Reflection.PropertyInfo
                                    ' A value whose Count property is 0 is treated as an empty
                                    ' collection and not written; values without Count are
                                    ' written.
                                    pPIName = oValue.GetType.GetProperty("Count")
                                    If pPIName IsNot Nothing Then
                                        Dim iCount As Integer = pPIName.GetValue(oValue, Nothing)
                                        If iCount = 0 Then
                                            bOK = False
                                        End If
                                    End If
                                    If bOK Then

                                        pNodeReturn = pElement

                                        ' Objects that expose ToXMLNode write themselves as
                                        ' children of this element, getting the same document and
                                        ' flags; objects without that method are left out.
                                        pMethod = oValue.GetType.GetMethod(_ToXMLNode)
                                        If pMethod IsNot Nothing Then
                                            ArrayString(0) = pDoc
                                            ArrayString(1) = pNodeReturn
                                            ArrayString(2) = ToXMLSaveTypeIn

                                            pMethod.Invoke(oValue, BindingFlags.Instance, Nothing, ArrayString, Nothing)
                                        End If
                                    End If

                                End If 'end of If Not oValue is Nothing Then
                            End If

                        Catch ex As Exception
                        End Try
                End Select
            Next

            ' Attaching after the member loop means the element already carries its attributes and
            ' children when it joins the tree.
            If pNodeParent IsNot Nothing Then
                pNodeParent.AppendChild(pNodeReturn)
            Else
                pDoc.AppendChild(pNodeReturn)
            End If

            ' Hashtable input also writes each value that has a ToXMLNode method as a child of the
            ' new element; keys are not written.
            If TypeOf (InObject) Is Hashtable Then
                Dim pObject As Object
                Dim ht As Hashtable = CType(InObject, Hashtable)
                For Each pObject In ht.Values
                    pMethod = pObject.GetType.GetMethod(_ToXMLNode)
                    If pMethod IsNot Nothing Then
                        ArrayString(0) = pDoc
                        ArrayString(1) = pNodeReturn
                        ArrayString(2) = ToXMLSaveTypeIn

                        pMethod.Invoke(pObject, BindingFlags.Instance, Nothing, ArrayString, Nothing)

                    End If
                Next
            End If

        End If

        Return pNodeReturn
    End Function
    ''' <summary>
    ''' Flag values combined into ToXMLSaveTypeIn; each is tested with And, so any sum of distinct
    ''' values works.
    ''' </summary>
    Public Enum ToXMLSaveType
        SaveProperty = &H1
        SaveField = &H2
        SaveProperyObjects = &H4
    End Enum

    ''' <summary>
    ''' Opens its own connection from a provider invariant name through DbProviderFactories,
    ''' delegates to the connection overload and closes the connection in Finally. A failure to open
    ''' also returns False, so False can mean either a missing table or an unusable connection.
    ''' </summary>
    Public Shared Function DBTableExists(ByVal sFactoryType As String, ByVal sConn As String, ByVal TableName As String) As Boolean
        Dim oConn As DbConnection = Nothing
        Try
            oConn = DbProviderFactories.GetFactory(sFactoryType).CreateConnection()
            oConn.ConnectionString = sConn
            oConn.Open()
            Return DBTableExists(oConn, TableName)
        Catch ex As Exception
            Return False
        Finally
            If oConn IsNot Nothing Then
                ' Close and Dispose run only when the connection ended in an open or busy state.
                If oConn.State = ConnectionState.Open OrElse oConn.State = ConnectionState.Connecting OrElse oConn.State = ConnectionState.Executing OrElse oConn.State = ConnectionState.Fetching Then
                    oConn.Close()
                    oConn.Dispose()
                End If
            End If
        End Try
    End Function

    ''' <summary>
    ''' DBTableExists(): check whether a table exists or not
    ''' If a table exists, the following SQL executes without errors; otherwise, exceptions will be thrown.
    ''' Select Count(*) From TableName
    ''' </summary>
    ''' <param name="oConn">DbConnection</param>
    ''' <param name="TableName">Table Name</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function DBTableExists(ByVal oConn As DbConnection, ByVal TableName As String) As Boolean
        ' Owns the connection only when it had to open it: bConnOpen records that, and only then
        ' is it closed and disposed, so a caller's open connection stays open. WHERE 1=2 matches
        ' no rows, so the statement only has to resolve the table. TableName is inserted into the
        ' SQL as given, so names needing quoting must arrive already quoted for the provider; any
        ' error, including syntax or permission errors, returns False.
        Dim oCmd As DbCommand = Nothing
        Dim bConnOpen As Boolean = False
        Try
            If oConn.State = ConnectionState.Closed Then
                oConn.Open()
                bConnOpen = True
            End If
            oCmd = oConn.CreateCommand
            oCmd.CommandType = CommandType.Text
            oCmd.CommandText = "Select Count(*) From " & TableName & " WHERE 1=2"
            oCmd.ExecuteScalar()
            Return True
        Catch ex As Exception
            Return False
        Finally
            If oCmd IsNot Nothing Then
                oCmd.Dispose()
            End If
            If oConn IsNot Nothing Then
                If bConnOpen Then
                    If oConn.State = ConnectionState.Open OrElse oConn.State = ConnectionState.Connecting OrElse oConn.State = ConnectionState.Executing OrElse oConn.State = ConnectionState.Fetching Then
                        oConn.Close()
                        oConn.Dispose()
                    End If
                End If
            End If
        End Try
    End Function

    ''' <summary>
    ''' MakeSureDBTableExists()
    ''' Check whether a table exists or not
    ''' if not, create it
    ''' if the table does not exist and failed to create it, the function returns false.
    ''' </summary>
    ''' <param name="sFactoryType"></param>
    ''' <param name="sConn"></param>
    ''' <param name="TableName"></param>
    ''' <param name="SQLCreateTable"></param>
    ''' <param name="bExist"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function MakeSureDBTableExists(ByVal sFactoryType As String, ByVal sConn As String, ByVal TableName As String, ByVal SQLCreateTable As String, ByRef bExist As Boolean) As Boolean
        ' Same connection handling as the string form of DBTableExists, delegating to the
        ' connection overload; True when the table existed or the create statement ran without
        ' error, with bExist telling which.
        MakeSureDBTableExists = True
        Dim oConn As DbConnection = Nothing
        Try
            oConn = DbProviderFactories.GetFactory(sFactoryType).CreateConnection()
            oConn.ConnectionString = sConn
            oConn.Open()
            Return MakeSureDBTableExists(oConn, TableName, SQLCreateTable, bExist)
        Catch ex As Exception
            Return False
        Finally
            If oConn IsNot Nothing Then
                If oConn.State = ConnectionState.Open OrElse oConn.State = ConnectionState.Connecting OrElse oConn.State = ConnectionState.Executing OrElse oConn.State = ConnectionState.Fetching Then
                    oConn.Close()
                    oConn.Dispose()
                End If
            End If
        End Try
    End Function

    ''' <summary>
    ''' MakeSureDBTableExists()
    ''' Check whether a table exists or not
    ''' if not, create it
    ''' if the table does not exist and failed to create it, the function returns false.
    ''' </summary>
    ''' <param name="oConn"></param>
    ''' <param name="TableName"></param>
    ''' <param name="SQLCreateTable"></param>
    ''' <param name="bExist"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function MakeSureDBTableExists(ByVal oConn As DbConnection, ByVal TableName As String, ByVal SQLCreateTable As String, ByRef bExist As Boolean) As Boolean
        ' Checks through DBTableExists, then runs SQLCreateTable only when the table is missing
        ' and the statement is not empty. With an empty statement and a missing table it still
        ' returns True with bExist False, so callers must read bExist. Errors are logged and
        ' return False; the connection is closed only if it was opened here.
        Dim oCmd As DbCommand = Nothing
        Dim bConnOpen As Boolean = False
        Dim bOK As Boolean = True
        Try
            If oConn.State = ConnectionState.Closed Then
                oConn.Open()
                bConnOpen = True
            End If
            bExist = DBTableExists(oConn, TableName)
            ' And evaluates both sides, which is harmless here because neither side has effects.
            If Not bExist And SQLCreateTable <> "" Then
                oCmd = oConn.CreateCommand
                oCmd.CommandType = CommandType.Text
                oCmd.CommandText = SQLCreateTable
                oCmd.ExecuteNonQuery()
            End If
            Return True
        Catch ex As Exception
            write2Log("-1347," & ex.Message)
            Return False
        Finally
            If oCmd IsNot Nothing Then
                oCmd.Dispose()
            End If
            If oConn IsNot Nothing Then
                If bConnOpen Then
                    If oConn.State = ConnectionState.Open OrElse oConn.State = ConnectionState.Connecting OrElse oConn.State = ConnectionState.Executing OrElse oConn.State = ConnectionState.Fetching Then
                        oConn.Close()
                        oConn.Dispose()
                    End If
                End If
            End If
        End Try
    End Function

    ''' <summary>
    ''' DBFieldExists()
    ''' </summary>
    ''' <param name="sFactoryType"></param>
    ''' <param name="sConn"></param>
    ''' <param name="TableName"></param>
    ''' <param name="FieldName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function DBFieldExists(ByVal sFactoryType As String, ByVal sConn As String, ByVal TableName As String, ByVal FieldName As String) As Boolean
        ' Connection-string form of the column check; a connection failure also returns False.
        Dim oConn As DbConnection = Nothing
        Try
            oConn = DbProviderFactories.GetFactory(sFactoryType).CreateConnection()
            oConn.ConnectionString = sConn
            oConn.Open()
            Return DBFieldExists(oConn, TableName, FieldName)
        Catch ex As Exception
            Return False
        Finally
            If oConn IsNot Nothing Then
                If oConn.State = ConnectionState.Open OrElse oConn.State = ConnectionState.Connecting OrElse oConn.State = ConnectionState.Executing OrElse oConn.State = ConnectionState.Fetching Then
                    oConn.Close()
                    oConn.Dispose()
                End If
            End If
        End Try
    End Function


    ''' <summary>
    ''' DBFieldExists()
    ''' </summary>
    ''' <param name="oConn"></param>
    ''' <param name="TableName"></param>
    ''' <param name="FieldName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function DBFieldExists(ByVal oConn As DbConnection, ByVal TableName As String, ByVal FieldName As String) As Boolean
        ' A missing column makes Count(FieldName) fail, so True means both table and column exist.
        ' FieldName and TableName go into the SQL as given and need any quoting the provider
        ' requires. Connection ownership follows the same rule as in DBTableExists.
        Dim oCmd As DbCommand = Nothing
        Dim bConnOpen As Boolean = False
        Try
            If oConn.State = ConnectionState.Closed Then
                oConn.Open()
                bConnOpen = True
            End If
            oCmd = oConn.CreateCommand
            oCmd.CommandType = CommandType.Text
            oCmd.CommandText = "Select Count(" & FieldName & ") From " & TableName & " WHERE 1=2"
            oCmd.ExecuteScalar()
            Return True
        Catch ex As Exception
            Return False
        Finally
            If oCmd IsNot Nothing Then
                oCmd.Dispose()
            End If
            If oConn IsNot Nothing Then
                If bConnOpen Then
                    If oConn.State = ConnectionState.Open OrElse oConn.State = ConnectionState.Connecting OrElse oConn.State = ConnectionState.Executing OrElse oConn.State = ConnectionState.Fetching Then
                        oConn.Close()
                        oConn.Dispose()
                    End If
                End If
            End If
        End Try
    End Function

    ''' <summary>
    ''' GetSchema()
    ''' </summary>
    ''' <param name="sConn">Connection String</param>
    ''' <param name="ColKey">Collection KEY</param>
    ''' <param name="sArgs">Arguments, separated by comma.
    ''' Nothing means the argument is nothing.
    ''' 
    ''' </param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetSchema(ByVal sConn As String, Optional ByVal ColKey As String = "Tables", Optional ByVal sArgs As String = "") As DataTable
        ' Always uses OleDb, whatever provider the other helpers take. An empty ColKey returns the
        ' list of metadata collections; otherwise the named collection, filtered by restrictions
        ' from sArgs. sArgs is split on commas and any item equal to "nothing" in any case becomes
        ' Nothing, so "nothing,nothing,Rivers" leaves the first two restrictions open. Errors are
        ' logged and Nothing is returned.
        Dim oConn As OleDbConnection = Nothing
        Dim da As DataTable = Nothing
        Try
            oConn = New OleDbConnection(sConn)
            oConn.Open()
            If ColKey = "" Then
                da = oConn.GetSchema()
            ElseIf sArgs = "" Then
                da = oConn.GetSchema(ColKey)
            Else
                Dim args() As String = sArgs.Split(",")
                Dim i As Integer
                For i = 0 To args.Length - 1
                    If args(i).ToLower = "nothing" Then args(i) = Nothing
                Next
                da = oConn.GetSchema(ColKey, args)
            End If
        Catch ex As Exception
            write2Log(ex.ToString)
        Finally
            If oConn IsNot Nothing Then
                If oConn.State = ConnectionState.Open OrElse oConn.State = ConnectionState.Connecting OrElse oConn.State = ConnectionState.Executing OrElse oConn.State = ConnectionState.Fetching Then
                    oConn.Close()
                    oConn.Dispose()
                End If
            End If
        End Try
        Return da
    End Function

    ''' <summary>
    ''' GetBaseName
    ''' </summary>
    ''' <param name="FullName">C:\temp\Service1.asmx</param>
    ''' <param name="Deliminator"></param>
    ''' <returns>asmx</returns>
    ''' <remarks></remarks>
    Public Shared Function GetBaseName(ByVal FullName As String, Optional ByVal Deliminator As String = ".") As String
        ' Every character of Deliminator separates, so "a.b-c" with ".-" gives "c"; with no
        ' separator present the whole string comes back, and an empty Deliminator means ".".
        GetBaseName = ""
        Try
            If Deliminator = "" Then Deliminator = "."
            Dim sArr() As String = FullName.Split(Deliminator.ToCharArray)
            If sArr IsNot Nothing AndAlso sArr.Length > 0 Then
                Dim len As Integer = sArr.Length
                GetBaseName = sArr(len - 1)
            End If
        Catch ex As Exception
            GetBaseName = FullName
        End Try
    End Function

    ''' <summary>
    ''' Create replaces an existing file, so only the new lines remain.
    ''' </summary>
    Public Shared Function WriteList2File(ByVal FileName As String, ByVal cList As Generic.List(Of String)) As Boolean
        ' Writes each item as one line with StreamWriter's default UTF-8 encoding and no
        ' byte-order mark. A Nothing list throws after the file is created, leaving it empty, and
        ' returns False. Closing the stream again in Finally after the normal close is allowed.
        Dim s As FileStream
        Dim sw As TextWriter
        Dim sMsg As String
        WriteList2File = True
        Try
            s = New FileStream(FileName, FileMode.Create)
            sw = New StreamWriter(s)
            For Each sMsg In cList
                sw.WriteLine(sMsg)
            Next
            sw.Flush()
            sw.Close()
            s.Close()
        Catch ex As Exception
            WriteList2File = False
        Finally
            If Not s Is Nothing Then s.Close()
        End Try

    End Function

    Public Shared Function ReadFile2List(ByVal FileName As String) As Generic.List(Of String)
        ' Returns each line without its line terminator. FileShare.ReadWrite lets it read a file
        ' still open for writing, such as the current log. On any error the lines read so far, or
        ' an empty list, are returned without a report.
        ReadFile2List = New Generic.List(Of String)
        Dim s As FileStream
        Dim sr As TextReader
        Dim sMsg As String
        Try
            s = New FileStream(FileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            sr = New StreamReader(s)

            sMsg = sr.ReadLine()
            Do While sMsg IsNot Nothing
                ReadFile2List.Add(sMsg)
                sMsg = sr.ReadLine()
            Loop
            sr.Close()
            s.Close()
        Catch ex As Exception
        End Try

    End Function

    ''' <summary>
    ''' Builds a log file name the way OpenLogFile does but never opens it: the default folder is
    ''' the assembly folder from GetDllPath rather than the temp folder, the full 14-character stamp
    ''' is always added, and the LogFiles folder is created. Returns "" on failure.
    ''' </summary>
    Public Shared Function GetLogFileName(Optional ByVal FilePath As String = "", Optional ByVal LogFileHD As String = "Log") As String
        Dim LogFilePath As String
        Dim CurDateSeg As String
        Dim Filename As String = ""
        Dim d As DateTime = DateTime.Now

        Try
            CurDateSeg = ApConfigBasic.GetDateTimeAsString(d, True)
            If Trim(FilePath) = "" Then
                LogFilePath = GetDllPath()
            Else
                LogFilePath = FilePath
            End If
            LogFilePath = IIf(Right(LogFilePath, 1) = "\", LogFilePath & "LogFiles\", LogFilePath & "\logfiles\")
            Dim bExist As Boolean
            Try
                MakeSureDirExist(LogFilePath, bExist)
                Filename = LogFilePath & LogFileHD & CurDateSeg & ".log"
            Catch ex As Exception
                LogFilePath = Environment.GetEnvironmentVariable("TEMP")
                LogFilePath = IIf(LogFilePath.EndsWith("\"), LogFilePath, LogFilePath & "\")
                LogFilePath = LogFilePath & "LogFiles\"
                MakeSureDirExist(LogFilePath, bExist)
                Filename = LogFilePath & LogFileHD & CurDateSeg & ".log"
            End Try
        Catch ex As Exception
            Filename = ""
        End Try
        Return Filename
    End Function
    ''' <summary>
    ''' StringParser
    ''' Splits strIn at each character of strToken.
    ''' </summary>
    ''' <param name="strIn"></param>
    ''' <param name="strToken"></param>
    ''' <param name="sArray">The resulting items, empty items included.</param>
    ''' <returns>the number of items in the sArray</returns>
    ''' <remarks></remarks>
    Public Shared Function StringParser(ByVal strIn As String, ByVal strToken As String, ByRef sArray() As String) As Integer
        ' Splits strIn at every character of strToken and returns the item count; empty items are
        ' kept, so "a;;b" with ";" gives 3 items "a", "", "b". A Nothing strIn throws to the
        ' caller.
        Dim iLen As Integer = 0
        sArray = strIn.Split(strToken.ToCharArray)
        If sArray IsNot Nothing AndAlso sArray.Length > 0 Then iLen = sArray.Length
        Return iLen
    End Function

    ''' <summary>
    ''' Returns the extension from FileInfo, with the dot or, when bWithDot is False, without:
    ''' "a.txt" gives ".txt" or "txt". A name without an extension gives "" either way, since
    ''' Substring(1) on "" throws and the Catch returns "".
    ''' </summary>
    Public Shared Function GetFileExtension(ByRef sFileName As String, Optional ByRef bWithDot As Boolean = True) As String
        Dim fInfo As FileInfo
        Try
            fInfo = New FileInfo(sFileName)
            GetFileExtension = fInfo.Extension
            If Not bWithDot Then
                GetFileExtension = GetFileExtension.Substring(1)
            End If
        Catch ex As Exception
            GetFileExtension = ""
        Finally
            fInfo = Nothing
        End Try

    End Function
    ''' <summary>
    ''' GetUniqueName
    ''' </summary>
    ''' <param name="sDir"></param>
    ''' <param name="sHD"></param>
    ''' <param name="nMaxSuffix"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetUniqueName(ByVal sDir As String, Optional ByVal sHD As String = "AP", Optional ByVal nMaxSuffix As Integer = 10000) As String
        ' Returns a name, not a full path, that no file or folder in sDir uses yet. sHD is split
        ' at its last dot into base and extension; if that name is taken, a number is inserted
        ' before the extension, trying 0 upward, so with "out.txt" taken the first free of
        ' "out0.txt", "out1.txt" and so on is returned. A missing sDir or an error returns sHD
        ' unchanged; an empty sHD means "AP".
        Dim sName As String
        Dim sNameAd As String = ""
        Dim sExt As String = ""
        Dim dirI As DirectoryInfo
        dirI = New DirectoryInfo(sDir)
        Dim iFile As Integer
        Try
            sDir = IIf(sDir.EndsWith("\"), sDir, sDir & "\")
            If sHD = "" Then sHD = "AP"
            ' Process the sHD
            ' 1. Split the name into sHD and sExt
            Dim arr() As String
            ' Split on every dot, then all pieces but the last are rejoined, so "a.b.txt" gives
            ' base "a.b" and extension "txt".
            arr = sHD.Split(".")

            If arr.Length > 1 Then
                sExt = arr(arr.Length - 1)
                For iFile = 0 To arr.Length - 2
                    If iFile = 0 Then
                        sNameAd = arr(iFile)
                    Else
                        sNameAd = sNameAd & "." & arr(iFile)
                    End If
                Next
            Else
                sNameAd = sHD
            End If

            ' 2. construct the file name, tst, tst0, ..., tstxxxx.sExt

            If dirI.Exists Then
                sName = sDir & sNameAd
                Dim dirJ As DirectoryInfo = New DirectoryInfo(sName & IIf(sExt.Length = 0, "", "." & sExt))
                ' Both a file and a folder of that name count as taken.
                If New FileInfo(sName & IIf(sExt.Length = 0, "", "." & sExt)).Exists OrElse dirJ.Exists Then
                    For iFile = 0 To nMaxSuffix
                        Dim fi As FileInfo = New FileInfo(sName & iFile & IIf(sExt.Length = 0, "", "." & sExt))
                        Dim di As DirectoryInfo = New DirectoryInfo(sName & iFile & IIf(sExt.Length = 0, "", "." & sExt))
                        If Not fi.Exists AndAlso Not di.Exists Then
                            sNameAd = sNameAd & iFile & IIf(sExt.Length = 0, "", "." & sExt)
                            Exit For
                        End If
                    Next
                Else
                    sNameAd = sHD
                End If
            Else

                sNameAd = sHD
            End If
        Catch ex As Exception
            sNameAd = sHD
        End Try
        Return sNameAd
    End Function

    Public Shared Function GetUniqueDirName(ByVal sDirPath As String, ByVal sDirHeader As String, ByRef sFullPath As String, Optional ByVal sDirSuffix As String = "", Optional ByVal bCreate As Boolean = False, Optional ByVal iMaxIndex As Integer = 10000) As String
        ' Creates sDirPath when missing, then tries sDirHeader & sDirSuffix and, while that folder
        ' exists, header, counter and suffix with the counter from 1: with "run" and "_out", an
        ' existing "run_out" leads to "run1_out". Returns the folder name and sets sFullPath to
        ' its full path; bCreate also creates it. An iMaxIndex of 10 or less means 10000. Errors
        ' return "".
        Dim sDirName As String
        Dim iCount As Integer = 0
        Dim di As DirectoryInfo
        If iMaxIndex <= 10 Then iMaxIndex = 10000
        di = New DirectoryInfo(sDirPath)
        Try
            If Not di.Exists Then di.Create()
            sDirPath = IIf(sDirPath.EndsWith("\"), sDirPath, sDirPath & "\")

            sDirName = sDirHeader
            If sDirSuffix <> "" Then
                sDirName = sDirHeader & sDirSuffix
            End If
            di = New DirectoryInfo(sDirPath & sDirName)

            Do Until Not di.Exists OrElse iCount > iMaxIndex
                iCount = iCount + 1
                If sDirSuffix <> "" Then
                    sDirName = sDirHeader & iCount & sDirSuffix
                Else
                    sDirName = sDirHeader & iCount
                End If
                di = New DirectoryInfo(sDirPath & sDirName)
            Loop
            sFullPath = di.FullName
            If bCreate Then
                di.Create()
            End If

        Catch ex As Exception
            sDirName = ""

        Finally
            di = Nothing
        End Try
        Return sDirName
    End Function
    ''' <summary>
    ''' Parses "a=1;b=2" into {a="1", b="2"}. Each entry is split at every character of KeyValueSep
    ''' and only the first two pieces are used, so "a=1=2" stores "1". An entry without a separator,
    ''' such as the empty item after a trailing ";", or a repeated key throws; parsing stops there,
    ''' earlier entries are kept and the error is logged. Spaces around keys and values are kept.
    ''' </summary>
    Public Shared Function String2Hashtable(ByVal inString As String, _
                    Optional ByVal Deliminator As String = ";", _
                    Optional ByVal KeyValueSep As String = "=") As Hashtable
        Dim ss As DateTime = DateTime.Now
        Dim s As Long = ss.Ticks
        Dim arr() As String = Nothing
        Dim arr2() As String = Nothing
        Dim i As Integer
        Dim key As String = "", value As String = ""
        String2Hashtable = New Hashtable
        Try
            If Deliminator = "" Then Deliminator = ";"
            If KeyValueSep = "" Then KeyValueSep = "="
            For i = 0 To StringParser(inString, Deliminator, arr) - 1
                StringParser(arr(i), KeyValueSep, arr2)
                key = arr2(0)
                value = arr2(1)
                String2Hashtable.Add(key, value)
            Next
        Catch ex As Exception
            write2Log("String2Hashtable:" & ex.ToString & vbCrLf & "inString=" & inString, True)
        End Try
    End Function

    ''' <summary>
    ''' Returns a name-to-value dictionary of InObject's public properties and fields, Shared ones
    ''' included, filtered by ValType. Members whose value is Nothing are left out, and members that
    ''' throw on reading, such as indexed properties, are skipped.
    ''' </summary>
    Public Shared Function ObjectGetProperties(ByVal InObject As Object, Optional ByVal ValType As MemberTypes = MemberTypes.Property Or MemberTypes.Field) As Generic.Dictionary(Of String, Object)
        'http://msdn.microsoft.com/en-us/library/5ey9tya1(VS.71).aspx
        'The MemberTypes flag indicates the Member Types to collect.

        ObjectGetProperties = New Generic.Dictionary(Of String, Object)
        Dim pMember As MemberInfo
        Dim pMemberType As MemberTypes
        Dim sName As String
        Dim oValue As Object = Nothing

        sName = InObject.GetType.Name
        For Each pMember In InObject.GetType.GetMembers
            sName = pMember.Name
            pMemberType = pMember.MemberType
            Select Case pMemberType
                Case MemberTypes.Property, MemberTypes.Field
                    Try
                        oValue = Nothing
                        ' MemberTypes.Field is 4 and MemberTypes.Property is 16, so the default
                        ' ValType is 20: 20 And 16 = 16 keeps properties and 20 And 4 = 4 keeps
                        ' fields.
                        If (ValType And pMember.MemberType) = pMember.MemberType Then
                            If pMember.MemberType = MemberTypes.Property Then
                                oValue = InObject.GetType.GetProperty(sName).GetValue(InObject, Nothing)
                            ElseIf pMember.MemberType = MemberTypes.Field Then  'Save field

                                oValue = InObject.GetType.GetField(sName).GetValue(InObject)

                            End If
                            If oValue IsNot Nothing Then
                                ObjectGetProperties.Add(sName, oValue)
                            End If
                        End If
                    Catch ex As Exception

                    End Try
            End Select
        Next
    End Function
    ''' <summary>
    ''' Builds an indented text dump. The first line is the object's ToString, preceded by iIndex
    ''' and a dot when iIndex is 0 or more, indented nSpaces times iLevel. Each public property and
    ''' field with a value follows as "name=value" one level deeper. Values that IsTypeObject treats
    ''' as objects are dumped recursively, arrays and collections element by element with their
    ''' index. With nSpaces 2 and iLevel 0, members are indented 2 spaces and their own members 4.
    ''' </summary>
    Public Shared Function ObjectToDescString(ByVal InObject As Object, ByVal nSpaces As Integer, ByVal iLevel As Integer, Optional ByVal iIndex As Integer = -1) As String
        Dim sMsg As String = ""
        Dim pMember As MemberInfo
        Dim pMemberType As MemberTypes
        Dim sName As String
        Dim oValue As Object = Nothing

        Dim d As DateTime = DateTime.Now
        Dim s As Long = d.Ticks

        sName = InObject.GetType.Name
        Dim arrMembers As MemberInfo() = InObject.GetType.GetMembers()
        Dim sb As StringBuilder
        Dim sSpace As String = Space(nSpaces * iLevel)
        sb = New StringBuilder
        If iIndex >= 0 Then
            sb.Append(sSpace & iIndex & ". " & InObject.ToString)
        Else
            sb.Append(sSpace & InObject.ToString)
        End If
        sSpace = Space(nSpaces * (iLevel + 1))
        For Each pMember In arrMembers

            sName = pMember.Name
            pMemberType = pMember.MemberType
            Select Case pMemberType
                Case MemberTypes.Property, MemberTypes.Field
                    Try
                        oValue = Nothing
                        If pMemberType = MemberTypes.Property Then
                            Try
                                oValue = InObject.GetType.GetProperty(sName).GetValue(InObject, Nothing)
                            Catch
                                oValue = Nothing
                            End Try
                            If oValue IsNot Nothing Then
                                sb.Append(vbCrLf & sSpace & sName & "=" & oValue.ToString)
                            End If
                        ElseIf pMemberType = MemberTypes.Field Then  'Save field
                            Try
                                oValue = InObject.GetType.GetField(sName).GetValue(InObject)
                            Catch
                            End Try
                            If oValue IsNot Nothing Then
                                sb.Append(vbCrLf & sSpace & sName & "=" & oValue.ToString)
                            End If
                        End If
                        If IsTypeObject(oValue, sMsg) Then
                            ' Nothing adds nothing; objects are expanded only while iLevel is at
                            ' most 15, which bounds the recursion on objects that refer back to
                            ' themselves or their parents.
                            If oValue Is Nothing Then

                            ElseIf iLevel <= 15 Then
                                ' Arrays append their length to the member line, then one indexed
                                ' block per element, read through late binding.
                                If (IsArray(oValue)) Then
                                    Dim len As Integer = oValue.length
                                    Dim iA As Integer
                                    sb.Append(" " & oValue.length)

                                    For iA = 0 To len - 1
                                        sMsg = ObjectToDescString(oValue(iA), nSpaces, iLevel + 1, iA)
                                        sb.Append(vbCrLf & sMsg)

                                    Next
                                ElseIf TypeOf (oValue) Is Collection Then
                                    ' The VB Collection test comes before ICollection, so VB
                                    ' collections take this branch; both branches produce the same
                                    ' indexed listing.
                                    Dim pCol As Collection
                                    Dim oE As Object
                                    Dim i As Integer = 0
                                    pCol = CType(oValue, Collection)
                                    For Each oE In pCol

                                        sMsg = ObjectToDescString(oE, nSpaces, iLevel + 1, i)
                                        sb.Append(vbCrLf & sMsg)
                                        i = i + 1
                                    Next
                                ElseIf TypeOf (oValue) Is ICollection Then
                                    Dim hs As ICollection
                                    Dim oE As Object
                                    Dim i As Integer = 0
                                    hs = CType(oValue, ICollection)
                                    For Each oE In hs

                                        sMsg = ObjectToDescString(oE, nSpaces, iLevel + 1, i)
                                        sb.Append(vbCrLf & sMsg)
                                        i = i + 1
                                    Next
                                Else

                                    sMsg = ObjectToDescString(oValue, nSpaces, iLevel + 1)
                                    sb.Append(vbCrLf & sMsg)
                                End If
                            End If

                        End If 'end of If IsTypeObject
                    Catch ex As Exception
                        ' A failure while handling one member shows a message box, and the dump
                        ' continues with the next member.
                        MsgBox("1. " & ex.ToString)
                    End Try
            End Select
        Next


        Return sb.ToString
    End Function
    ''' <summary>
    ''' CopyDirectory
    ''' </summary>
    ''' <param name="SourcePath"></param>
    ''' <param name="DestPath"></param>
    ''' <param name="Overwrite"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CopyDirectory(ByVal SourcePath As String, ByVal DestPath As String, Optional ByVal Overwrite As Boolean = False) As Boolean
        ' Copies each file of SourcePath into DestPath, creating DestPath when missing, then
        ' repeats for each subfolder. DestPath's parent must already exist. With Overwrite False
        ' existing destination files are kept. A failure is logged and returns False from that
        ' call; results of nested calls are not checked, so a failure in a subfolder still leaves
        ' the top call returning True.
        CopyDirectory = True
        Dim SourceDir As DirectoryInfo
        Dim DestDir As DirectoryInfo
        Try
            SourceDir = New DirectoryInfo(SourcePath)
            DestDir = New DirectoryInfo(DestPath)

            ' the source directory must exist, otherwise throw an exception
            If SourceDir.Exists Then

                ' if destination SubDir's parent SubDir does not exist throw an exception
                If Not DestDir.Parent.Exists Then
                    Throw New DirectoryNotFoundException _
                       ("Destination directory does not exist: " & DestDir.Parent.FullName)
                End If

                If Not DestDir.Exists Then
                    DestDir.Create()
                End If

                ' copy all the files into the new destination
                For Each oFile As FileInfo In SourceDir.GetFiles

                    If Overwrite Then
                        oFile.CopyTo(Path.Combine(DestDir.FullName, oFile.Name), True)
                    Else
                        If Not File.Exists(Path.Combine(DestDir.FullName, oFile.Name)) Then
                            oFile.CopyTo(Path.Combine(DestDir.FullName, oFile.Name), False)
                        End If
                    End If

                Next

                ' repeat this function for each child directory
                For Each subDir As DirectoryInfo In SourceDir.GetDirectories()
                    ' The child call creates its own destination folder, since its parent,
                    ' DestDir, exists by then.
                    CopyDirectory(subDir.FullName, _
                       Path.Combine(DestDir.FullName, subDir.Name), Overwrite)
                Next

            Else
                Throw New DirectoryNotFoundException _
                   ("Source directory does not exist: " & SourceDir.FullName)
            End If
            CopyDirectory = True
        Catch ex As Exception
            write2Log("CopyDirectory,-4228 " & ex.Message)
            CopyDirectory = False
        End Try

    End Function

    ''' <summary>
    ''' Splits on the first character of del only, keeping empty items: "a,b,,c" gives 4 items. A
    ''' Nothing input returns Nothing.
    ''' </summary>
    Public Shared Function String2ArrayList(ByVal sLayers As String, Optional ByVal del As String = ",") As ArrayList
        Dim arr As ArrayList = New ArrayList()
        Try
            Dim arr2 As Array = sLayers.Split(CChar(del))
            Dim sL As String
            For Each sL In arr2
                arr.Add(sL)
            Next
        Catch ex As Exception
            arr = Nothing
        End Try
        Return arr
    End Function

    ''' <summary>
    ''' Splits FullPathName through FileInfo: "C:\data\a.txt" returns "C:\data" with FileName
    ''' "a.txt". An invalid path returns "" and leaves FileName unchanged.
    ''' </summary>
    Public Shared Function GetPathName(ByVal FullPathName As String, ByRef FileName As String, Optional ByVal PathSep As String = "\") As String
        Try
            Dim fi As FileInfo = New FileInfo(FullPathName)
            GetPathName = fi.DirectoryName
            FileName = fi.Name
        Catch ex As Exception
            GetPathName = ""
        End Try
    End Function
    ''' <summary>
    ''' True when sFileName contains none of the characters in Char2Check, compared
    ''' case-insensitively. The default list includes space, slash, colon and the double quote, so
    ''' "my file.txt" and "C:\a.txt" both fail, while the backslash is not in the list. Because
    ''' Char2Check is ByRef, an empty variable passed by the caller comes back holding the default
    ''' list.
    ''' </summary>
    Public Shared Function FileNameOk(ByVal sFileName As String, Optional ByRef Char2Check As String = "") As Boolean
        If Char2Check = "" Then
            Char2Check = "!~#$%^&*()-+= `/?><,';:" & Chr(34)
        End If
        FileNameOk = Not ContainChar(sFileName, Char2Check)

    End Function
    Public Shared Function ContainChar(ByVal strOrg As String, _
                            ByVal strChk As String, _
                            Optional ByRef bCaseSensitive As Boolean = False) As Boolean
        'strOrg ---- original string
        'strChk ---- string to be checked
        'bCaseSensitive  ---- Match Case
        'Return true if at least one char is found, false if cannot find any


        Dim i As Integer, iFound As Boolean
        ' Uppercases both sides unless bCaseSensitive, then returns True at the first character of
        ' strChk found anywhere in strOrg; an empty strChk gives False.
        Dim iLen As Integer
        Dim s As String
        iLen = Len(strChk)
        iFound = False
        If Not bCaseSensitive Then
            strOrg = UCase$(strOrg)
        End If
        For i = 1 To iLen
            s = Mid(strChk, i, 1)
            If Not bCaseSensitive Then
                s = UCase(s)
            End If
            If InStr(strOrg, s) > 0 Then
                iFound = True
                Exit For
            End If
        Next
        ContainChar = iFound
    End Function

    Public Shared Function StringReplaceCharsIndiv(ByVal strOrg As String, _
                                        ByVal strOrgChars As String, ByVal strNewChar As String) As String
        ' strNewChar may be longer than one character or empty: "a/b:c" with "/:" and "_" gives
        ' "a_b_c". On Error Resume Next continues past any error, so a Nothing strOrg comes back
        ' as Nothing.
        On Error Resume Next
        '18.07.2001 Diese Funktion wird im Wesentlichen für 
        '           das Ersetzen von Zeichen unallowed in Pfadnamen in
        '           Windows gemacht.
        '           Die Zeichen strOrgChars werden in der angegebenen Reihenfolge
        '           in strOrg ersetzt!
        Dim strNew As String, i As Integer, chOrg As String
        Dim sOrgChars As String
        strNew = strOrg
        sOrgChars = strOrgChars
        For i = 1 To Len(sOrgChars)
            chOrg = Mid$(sOrgChars, i, 1)
            strNew = strNew.Replace(chOrg, strNewChar)
        Next
        Return strNew
    End Function

    ''' <summary>
    ''' The aim of this function is to split a full name to get the last one.
    ''' The default delimiter is "."
    ''' Aim: get the last part
    ''' </summary>
    ''' <param name="sName"></param>
    ''' <param name="sSep"></param>
    ''' <returns>Aim: get the LAST part</returns>
    ''' <remarks></remarks>
    Public Shared Function GetLastName(ByVal sName As String, Optional ByVal sSep As String = ".") As String
        ' Returns the text after the last separator; every character of sSep separates, so
        ' "System.IO.File" gives "File". With no separator present the whole name comes back, and
        ' an empty sSep means ".".
        Try
            If sSep = "" Then sSep = "."
            Dim arr As Array = sName.Split(sSep.ToCharArray)
            GetLastName = arr(arr.Length - 1)
        Catch ex As Exception
            GetLastName = sName
        End Try

    End Function
    ''' <summary>
    ''' Creates an instance by type name through its public parameterless constructor. The name
    ''' resolves as with Type.GetType: a full name in this assembly or the core library, or an
    ''' assembly-qualified name. Any failure returns Nothing.
    ''' </summary>
    Public Shared Function TryToCreateInstance(ByVal sTypeName As String) As Object
        Try
            Return Activator.CreateInstance(System.Type.GetType(sTypeName))

        Catch ex As Exception
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Creates a COM object by ProgID through CreateObject; any failure returns Nothing. sOpName is
    ''' ByRef but not changed.
    ''' </summary>
    Public Shared Function TryToCreateObject(ByRef sOpName As String) As Object
        Dim oItem As Object

        Try
            oItem = CreateObject(sOpName)
        Catch ex As Exception
            oItem = Nothing
        End Try
        TryToCreateObject = oItem
    End Function

    Public Shared Function GetUserInfo() As String
        ' Sets the principal policy for the whole application domain, a side effect that changes
        ' how principals are supplied to threads elsewhere in the process.
        System.AppDomain.CurrentDomain.SetPrincipalPolicy(System.Security.Principal.PrincipalPolicy.WindowsPrincipal)

        Dim pIdent As System.Security.Principal.WindowsPrincipal
        Try
            ' Implicit conversion under Option Strict Off; a principal that is not a
            ' WindowsPrincipal makes the conversion throw, pIdent stays Nothing and the role
            ' column is left empty.
            pIdent = System.Threading.Thread.CurrentPrincipal
        Catch
            pIdent = Nothing
        End Try

        Dim arr As String() = System.Enum.GetNames(GetType(System.Security.Principal.WindowsBuiltInRole))
        Dim arrValue As System.Array = System.Enum.GetValues(GetType(System.Security.Principal.WindowsBuiltInRole))
        Dim i As Integer
        Dim iCount As Integer = arr.Length
        Dim sMsg As String
        ' The report holds the login name and authentication flag, then one line per built-in
        ' Windows role with its number and, when a principal is known, whether the user holds it.
        If Not (pIdent Is Nothing) Then
            sMsg = "CurrentLogin: [WindowsPrincipal.Indentity.Name or My.User.Name]=" & pIdent.Identity.Name & vbCrLf & _
                      "IsAuthenticated=" & pIdent.Identity.IsAuthenticated & vbCrLf
        Else
            sMsg = ""
        End If
        sMsg = sMsg & vbCrLf & GetType(System.Security.Principal.WindowsBuiltInRole).Name & " Has " & iCount & " entries."
        For i = 0 To iCount - 1
            Dim sRole As String
            If pIdent Is Nothing Then
                sRole = ""
            Else
                ' The Integer overload of IsInRole takes the role's relative identifier, which is
                ' the enum's value.
                sRole = " IsRole " & pIdent.IsInRole(CInt(arrValue.GetValue(i)))
            End If
            sMsg = sMsg & vbCrLf & i & ". " & arr(i) & " value=" & CStr(arrValue.GetValue(i)) & sRole
        Next
        GetUserInfo = sMsg
    End Function

    ''' <summary>
    ''' One line per special folder with name, value and resolved path; GetFolderPath returns "" for
    ''' folders that do not exist on the machine.
    ''' </summary>
    Public Shared Function GetFolderPaths() As String
        Dim nameArray As Array = Nothing
        Dim valueArray As Array = Nothing
        Dim ic As Integer = EnumsGet(GetType(System.Environment.SpecialFolder), nameArray, valueArray)
        Dim i As Integer
        Dim sMsg As String
        sMsg = GetType(System.Environment.SpecialFolder).Name & " Has " & ic & " entries."
        For i = 0 To ic - 1
            sMsg = sMsg & vbCrLf & i & ". " & nameArray(i) & " value=" & CStr(valueArray.GetValue(i)) & " Path=" & _
                             System.Environment.GetFolderPath(valueArray(i))
        Next
        Return sMsg
    End Function
    ''' <summary>
    ''' Difference in ticks: positive when d1 is later, negative when earlier, 0 when equal.
    ''' DateTime.Kind is not considered.
    ''' </summary>
    Public Shared Function DateCompare(ByVal d1 As DateTime, ByVal d2 As DateTime) As Long
        Dim i1 As Long = d1.Ticks
        Dim i2 As Long = d2.Ticks
        Return i1 - i2
    End Function
    ''' <summary>
    ''' Insertion sort that leaves inValue alone and writes into srtIndex the positions of inValue
    ''' in sorted order; srtIndex must already hold at least as many slots as inValue. Asc 1 sorts
    ''' ascending and -1 descending by negating each value in the comparison. Equal values are not
    ''' kept in input order: for {5, 3, 5} the result is {1, 2, 0}, placing the later 5 first.
    ''' </summary>
    Public Shared Sub SortByValueDouble(ByVal inValue() As Double, _
                    ByRef srtIndex() As Long, ByVal Asc As Integer)
        Dim n As Long, i As Long, j As Long
        n = inValue.Length
        srtIndex(0) = 0
        For i = 1 To n - 1
            j = i
            While j >= 1
                ' Shifting stops only when the earlier value is strictly smaller, which is why an
                ' equal value moves in front of its match.
                If Asc * inValue(srtIndex(j - 1)) < Asc * inValue(i) Then
                    Exit While
                Else
                    srtIndex(j) = srtIndex(j - 1)
                    j = j - 1
                End If
            End While
            srtIndex(j) = i
        Next
    End Sub

    ''' <summary>
    ''' Same insertion sort as SortByValueDouble, for Integer values.
    ''' </summary>
    Public Shared Sub SortByValueInteger(ByVal inValue() As Integer, _
        ByRef srtIndex() As Long, ByVal Asc As Integer)
        Dim n As Long, i As Long, j As Long
        n = inValue.Length
        srtIndex(0) = 0
        For i = 1 To n - 1
            j = i
            While j >= 1
                If Asc * inValue(srtIndex(j - 1)) < Asc * inValue(i) Then
                    Exit While
                Else
                    srtIndex(j) = srtIndex(j - 1)
                    j = j - 1
                End If
            End While
            srtIndex(j) = i
        Next
    End Sub
    ''' <summary>
    ''' Same insertion sort as SortByValueDouble, for Long values.
    ''' </summary>
    Public Shared Sub SortByValueLong(ByVal inValue() As Long, _
        ByRef srtIndex() As Long, ByVal Asc As Integer)
        Dim n As Long, i As Long, j As Long
        n = inValue.Length
        srtIndex(0) = 0
        For i = 1 To n - 1
            j = i
            While j >= 1
                If Asc * inValue(srtIndex(j - 1)) < Asc * inValue(i) Then
                    Exit While
                Else
                    srtIndex(j) = srtIndex(j - 1)
                    j = j - 1
                End If
            End While
            srtIndex(j) = i
        Next
    End Sub
    ''' <summary>
    ''' Same sort over the first n values only, with an Integer index array. Although srtIndex is
    ''' ByVal, arrays are references, so the caller's array receives the order.
    ''' </summary>
    Public Shared Sub SortByValue(ByVal inValue() As Double, _
        ByVal srtIndex() As Integer, ByVal n As Long, ByVal Asc As Integer)
        Dim i As Long, j As Long
        srtIndex(0) = 0
        For i = 1 To n - 1
            j = i
            While j >= 1
                If Asc * inValue(srtIndex(j - 1)) < Asc * inValue(i) Then
                    Exit While
                Else
                    srtIndex(j) = srtIndex(j - 1)
                    j = j - 1
                End If
            End While
            srtIndex(j) = i
        Next
    End Sub
    ''' <summary>
    ''' Same insertion sort for dates, comparing through DateCompare multiplied by Asc. UBound gives
    ''' the last index, so the loop covers every element and srtIndex needs that index plus one
    ''' slots.
    ''' </summary>
    Public Shared Sub SortByValueDate(ByVal inValue() As Date, _
           ByVal srtIndex() As Integer, ByVal Asc As Integer)
        Dim n As Long, i As Long, j As Long
        Dim d1 As Date, d2 As Date
        Dim arr As Long
        arr = Asc
        n = UBound(inValue)
        srtIndex(0) = 0
        For i = 1 To n
            j = i
            While j >= 1
                d1 = inValue(srtIndex(j - 1))
                d2 = inValue(i)
                If arr * DateCompare(d1, d2) < 0 Then
                    Exit While
                Else
                    srtIndex(j) = srtIndex(j - 1)
                    j = j - 1
                End If
            End While
            srtIndex(j) = i
        Next
    End Sub
    ''' <summary>
    ''' Converts each string to a Date with the current culture and sorts those; an unparseable
    ''' string throws to the caller.
    ''' </summary>
    Public Shared Sub SortByValueDate(ByVal inValue() As String, _
       ByVal srtIndex() As Integer, ByVal Asc As Integer)
        Dim n As Long, i As Long
        n = UBound(inValue)
        Dim d1(n) As Date
        For i = 0 To n
            d1(i) = CType(inValue(i), Date)
        Next
        SortByValueDate(d1, srtIndex, Asc)
    End Sub

    ''' <summary>
    ''' Deletes each matching subfolder with DeleteFolder, contents included. The count includes
    ''' every folder passed to DeleteFolder whether or not it was removed, since DeleteFolder
    ''' reports trouble only through its result, which is not read here.
    ''' </summary>
    Public Shared Function DeleteSubFolders(ByVal ParentPath As String, ByVal NameFilter As String, ByVal FilterType As FolderSearchType) As Integer
        Dim sList As Generic.List(Of String) = GetSubFolders(ParentPath, NameFilter, FilterType)
        Dim sFolder As String
        Dim nCount As Integer = 0
        For Each sFolder In sList
            Try
                ApConfigBasic.DeleteFolder(sFolder, False, True)
                nCount = nCount + 1
            Catch ex As Exception

            End Try
        Next
        Return nCount
    End Function
    ''' <summary>
    ''' Returns full paths of the immediate subfolders of ParentPath whose name matches NameFilter
    ''' under FilterType, ignoring case: "C:\work\RunA" matches "run" with StartWith. A missing
    ''' ParentPath gives an empty list; a Nothing NameFilter throws.
    ''' </summary>
    Public Shared Function GetSubFolders(ByVal ParentPath As String, ByVal NameFilter As String, ByVal FilterType As FolderSearchType) As Generic.List(Of String)
        Dim sList As Generic.List(Of String) = New Generic.List(Of String)

        NameFilter = NameFilter.ToUpper()
        If IO.Directory.Exists(ParentPath) Then

            Dim sFolder As String
            Dim oFolder As String
            Dim arrFolder As String()
            arrFolder = Directory.GetDirectories(ParentPath)
            For Each sFolder In arrFolder
                ' FileInfo.Name gives the last segment of the path, here the folder's own name.
                oFolder = New FileInfo(sFolder).Name
                oFolder = oFolder.ToUpper
                Select Case FilterType
                    Case FolderSearchType.StartWith
                        If oFolder.StartsWith(NameFilter) Then
                            sList.Add(sFolder)
                        End If
                    Case FolderSearchType.EndWith
                        If oFolder.EndsWith(NameFilter) Then
                            sList.Add(sFolder)
                        End If
                    Case FolderSearchType.Contains
                        If oFolder.Contains(NameFilter) Then
                            sList.Add(sFolder)
                        End If
                End Select
            Next
        End If
        Return sList
    End Function
    ''' <summary>
    ''' GetParentPath(): return the parent path of a path.
    ''' </summary>
    ''' <param name="path">the path to get its parent</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetParentPath(ByVal path As String) As String
        ' The root of a drive has no parent and gives ""; only ArgumentNullException and
        ' ArgumentException are caught, so other errors reach the caller.
        Dim d As String
        Try
            Dim di As DirectoryInfo = Directory.GetParent(path)
            If di IsNot Nothing Then d = di.FullName Else d = ""
        Catch ex As ArgumentNullException
            d = ""
        Catch ex As ArgumentException
            d = ""
        End Try
        Return d
    End Function
    ''' <summary>
    ''' HasWriteAccess(): check whether the current user has write access to a path
    ''' </summary>
    ''' <param name="sPath"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function HasWriteAccess(ByVal sPath As String) As Boolean
        ' Returns False when the folder carries the ReadOnly attribute. For an existing folder it
        ' then creates a file with a random name, so True there means a write actually succeeded.
        Dim bResult As Boolean = True
        Try
            Dim di As DirectoryInfo = New DirectoryInfo(sPath)
            If (di.Attributes And FileAttributes.ReadOnly) = FileAttributes.ReadOnly Then
                bResult = False
            End If
            If bResult AndAlso di.Exists Then
                ' Buffer size 1 and DeleteOnClose make the probe file disappear when the Using
                ' block ends, leaving nothing behind.
                Using fs As FileStream = File.Create(Path.Combine(di.FullName, Path.GetRandomFileName()), 1, FileOptions.DeleteOnClose)
                End Using
            End If
        Catch ex As Exception
            bResult = False
        End Try
        Return bResult
    End Function
    ''' <summary>
    ''' Parses with the exact format under the current culture, since the provider is Nothing: with
    ''' "yyyyMMdd" only eight digits forming a valid date pass. On failure oDateTime is set to
    ''' DateTime.MinValue.
    ''' </summary>
    Public Shared Function IsDateTime(ByVal sDateTime As String, ByVal sFormat As String, Optional ByRef oDateTime As DateTime = Nothing) As Boolean
        Return DateTime.TryParseExact(sDateTime, sFormat, Nothing, Globalization.DateTimeStyles.None, oDateTime)
    End Function

    ''' <summary>
    ''' GetChildNodesByAttributeValue(): Find all the child node of a given xmlnode which match the attribute name and value. 
    ''' </summary>
    ''' <param name="oXMLNode">the parent node</param>
    ''' <param name="sAttributeName">the atttribue name</param>
    ''' <param name="sValue">the value to check</param>
    ''' <param name="bCaseSensitive">by default, it is not case sensitive</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetChildNodesByAttributeValue(ByVal oXMLNode As XmlNode, ByVal sAttributeName As String, ByVal sValue As String, Optional ByVal bCaseSensitive As Boolean = False) As Generic.List(Of XmlNode)
        ' Returns the direct children of oXMLNode that have an attribute named sAttributeName,
        ' matched case-sensitively, whose value equals sValue, compared ignoring case unless
        ' bCaseSensitive. Each node is added at most once. Text and comment nodes have no
        ' attributes and are skipped.
        Dim oNodeList As Generic.List(Of XmlNode) = New Generic.List(Of XmlNode)
        Try
            If Not bCaseSensitive Then sValue = sValue.ToUpper
            For Each pXMLNode As XmlNode In oXMLNode.ChildNodes
                If pXMLNode.Attributes IsNot Nothing AndAlso pXMLNode.Attributes.Count > 0 Then
                    Dim s As String
                    For Each pXMLAttribute As XmlAttribute In pXMLNode.Attributes
                        Try
                            If pXMLAttribute.Name = sAttributeName Then
                                If Not bCaseSensitive Then
                                    s = pXMLAttribute.Value.ToUpper
                                Else
                                    s = pXMLAttribute.Value
                                End If
                                If s = sValue Then
                                    oNodeList.Add(pXMLNode)
                                    Exit For
                                End If
                            End If
                        Catch ex As Exception
                        End Try
                    Next

                End If
            Next
        Catch ex As Exception

        End Try

        Return oNodeList
    End Function
End Class 'ApConfigBasic
End Namespace
