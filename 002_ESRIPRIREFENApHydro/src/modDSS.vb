' Wraps the native heclib50.dll routines for opening DSS files, writing their catalogs and reading
' or storing regular time series, and adds helpers for DSS pathnames, dates and file names.
' OpenDSSFile must run first: it opens a message unit, points library logging at it through ZSET,
' and fills the IFLTAB table that GenerateDSSCatalog then hands to ZCAT. The catalog text file
' that ZCAT writes is read back by PathNamesInDSSCatalog or PathnamesInCat, which both skip ten
' header lines and then take each pathname from a fixed column. The date helpers convert between
' the DSS ddMMMyyyy date plus HHMM time and strings that CDate can parse. AddDSSTime uses these
' conversions to move a DSS date and time forward by a number of named intervals.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports DateTime = System.DateTime
Imports System.IO
Imports System.Runtime.InteropServices

Module modDSS

    ''' <summary>
    ''' Every string argument to the native routines is followed by a ByVal length, and callers pass
    ''' Len() of that same string. A nonzero return from this function means the unit could not be
    ''' opened.
    ''' </summary>
    Public Declare Function FORTRANOPENFILE Lib "heclib50.dll" Alias "FORTRANOPEN_" (ByRef CName As String, ByVal L_CName As Integer, ByRef lUnit As Integer) As Integer
    Public Declare Function FORTRANCLOSEFILE Lib "heclib50.dll" Alias "FORTRANCLOSE_" (ByRef lUnit As Integer) As Integer
    ''' <summary>
    ''' IFLTAB is declared as a single ByRef Integer, so a caller passes one array element and the
    ''' routine works on the table from that element onward. A nonzero IOSTAT is turned into text by
    ''' IOSTATMsgZOPEN.
    ''' </summary>
    Public Declare Sub ZOPEN Lib "heclib50.dll" Alias "ZOPEN_" (ByRef IFLTAB As Integer, ByRef CName As String, ByVal Len_CName As Integer, ByRef IOSTAT As Integer)
    Public Declare Sub ZCLOSE Lib "heclib50.dll" Alias "ZCLOSE_" (ByRef IFLTAB As Integer)
    Public Declare Sub ZFNAME Lib "heclib50.dll" Alias "ZFNAME_" (ByRef CNamIn As String, ByVal Len_CNamIn As Integer, ByRef CName As String, ByVal Len_CName As Integer, ByRef NName As Integer, ByRef lExist As Integer)
    Public Declare Sub ZDTYPE Lib "heclib50.dll" Alias "ZDTYPE_" (ByRef IFLTAB As Integer, ByRef CPath As String, ByVal Len_CPath As Integer, ByRef lSize As Integer, ByRef lExist As Integer, ByRef CDTYPE As String, ByVal Len_CDType As Integer, ByRef lDType As Integer)
    Public Declare Sub ZSET Lib "heclib50.dll" Alias "ZSET_" (ByRef CITEM As String, ByVal Len_CITEM As Integer, ByRef CVal As String, ByVal Len_CVal As Integer, ByRef lVal As Integer)
    ''' <summary>
    ''' CVal is marshaled as an ANSI BSTR by reference, so text the routine writes comes back in the
    ''' managed string. ZRDCAT does the same for its tag and path strings.
    ''' </summary>
    Public Declare Sub ZINQIR Lib "heclib50.dll" Alias "ZINQIR_" (ByRef IFLTAB As Integer, ByRef CITEM As String, ByVal Len_CITEM As Integer, <MarshalAs(UnmanagedType.AnsiBStr)> ByRef CVal As String, ByVal Len_CVal As Integer, ByRef lVal As Integer)
    Public Declare Sub ZOPNCA Lib "heclib50.dll" Alias "ZOPNCA_" (ByRef sDSSFile As String, ByVal Len_sDSSFile As Integer, ByRef lCUNIT As Integer, ByRef lGenCat As Integer, ByRef lOpnCat As Integer, ByRef lValidCat As Integer, ByRef lCDUNT As Integer, ByRef lGenCD As Integer, ByRef lOpnCD As Integer, ByRef lValidCD As Integer, ByRef lNRecs As Integer)
    Public Declare Sub ZCAT Lib "heclib50.dll" Alias "ZCAT_" (ByRef IFLTAB As Integer, ByRef lCUNIT As Integer, ByRef lCDUNT As Integer, ByRef lNUNIT As Integer, ByRef sINSTR As String, ByVal Len_sINSTR As Integer, ByRef lABREV As Integer, ByRef lSORT As Integer, ByRef lCDCAT As Integer, ByRef lNRecs As Integer)
    Public Declare Sub ZRDCAT Lib "heclib50.dll" Alias "ZRDCAT_" (ByRef lCUNIT As Integer, ByRef lALL As Integer, ByRef lOUNIT As Integer, <MarshalAs(UnmanagedType.AnsiBStr)> ByRef CTAGS As String, ByVal Len_CTAGS As Integer, ByRef lNDIM As Integer, <MarshalAs(UnmanagedType.AnsiBStr)> ByRef CPATHS As String, ByVal Len_CPATHS As Integer, ByRef lNPATHS As Integer, ByRef lNFOUND As Integer)
    Public Declare Sub ZRRTS Lib "heclib50.dll" Alias "ZRRTS_" (ByRef IFLTAB As Integer, ByRef sPath As String, ByVal Len_sPath As Integer, ByRef sBDate As String, ByVal Len_sBDate As Integer, ByRef sBTime As String, ByVal Len_sBTime As Integer, ByRef lNVals As Integer, ByRef fValues As Single, ByRef sUnits As String, ByVal Len_sUnits As Integer, ByRef sType As String, ByVal Len_sType As Integer, ByRef lOFFSET As Integer, ByRef ISTAT As Integer)
    ''' <summary>
    ''' A nonzero ISTAT from this store routine is turned into text by IOSTATMsgZSRTS.
    ''' </summary>
    Public Declare Sub ZSRTS Lib "heclib50.dll" Alias "ZSRTS_" (ByRef IFLTAB As Integer, ByRef sPath As String, ByVal Len_sPath As Integer, ByRef sBDate As String, ByVal Len_sBDate As Integer, ByRef sBTime As String, ByVal Len_sBTime As Integer, ByRef lNVals As Integer, ByRef fValues As Single, ByRef sUnits As String, ByVal Len_sUnits As Integer, ByRef sType As String, ByVal Len_sType As Integer, ByRef lPLAN As Integer, ByRef ISTAT As Integer)

    ''' <summary>
    ''' Turns a ZOPEN status into a message. All positive codes share one generic text, and negative
    ''' codes not listed give "Unknown Error". For example, 5 gives "Unable to OPEN the file" and -7
    ''' gives "Unknown Error".
    ''' </summary>
    Public Function IOSTATMsgZOPEN(ByRef IOSTAT As Integer) As String
        Select Case IOSTAT
            Case Is = -10 : IOSTATMsgZOPEN = "No file name was provided"
            Case 0 : IOSTATMsgZOPEN = "Successful Open"
            Case -1 : IOSTATMsgZOPEN = "Unable to create DSS file"
            Case -2 : IOSTATMsgZOPEN = "Unable to connect to the file"
            Case -3 : IOSTATMsgZOPEN = "Incompatible DSS versions"
            Case Else
                If IOSTAT > 0 Then
                    IOSTATMsgZOPEN = "Unable to OPEN the file"
                Else
                    IOSTATMsgZOPEN = "Unknown Error"
                End If
        End Select
    End Function

    ''' <summary>
    ''' Turns a ZSRTS status into a message. Codes of 10 or more get the fatal prefix and then a
    ''' specific reason, or "Unknown error" if the code is not listed. Other codes, such as 1 to 3,
    ''' 5 to 9 or negative values, reach the inner Else while the result is still unset, so they
    ''' return just "Unknown error".
    ''' </summary>
    Public Function IOSTATMsgZSRTS(ByRef IOSTAT As Integer) As String
        Select Case IOSTAT
            Case 0
                IOSTATMsgZSRTS = "The data was successfully stored"
            Case 4
                IOSTATMsgZSRTS = "All of the input data provided were missing data flags (-901)"
            Case Else
                If IOSTAT >= 10 Then
                    IOSTATMsgZSRTS = "A Fatal Error Occurred:  "
                    Select Case IOSTAT
                        Case 11 : IOSTATMsgZSRTS = IOSTATMsgZSRTS & "The number of values to store is less than one"
                        Case 12 : IOSTATMsgZSRTS = IOSTATMsgZSRTS & "Unrecognized time interval (E part)"
                        Case 15 : IOSTATMsgZSRTS = IOSTATMsgZSRTS & "The starting date or time is invalid"
                        Case 24 : IOSTATMsgZSRTS = IOSTATMsgZSRTS & "The pathname given does not meet the regular-interval time series-conventions"
                        Case 51 : IOSTATMsgZSRTS = IOSTATMsgZSRTS & "Unrecognized data compression scheme.  Valid schemes are 0 to 5"
                        Case 52 : IOSTATMsgZSRTS = IOSTATMsgZSRTS & "Invalid precision exponent specified for the delta data compression method.  The precision exponent range is -6 to 6"
                        Case Else
                            IOSTATMsgZSRTS = IOSTATMsgZSRTS & "Unknown error"
                    End Select
                Else
                    IOSTATMsgZSRTS = IOSTATMsgZSRTS & "Unknown error"
                End If
        End Select
    End Function

    ''' <summary>
    ''' The string code is looked at only when the numeric code is 0. Any nonzero numeric code wins,
    ''' so lDType 200 with CDTYPE "RTS" gives "Paired Data". Values not listed under either code
    ''' leave the result as "Undefined".
    ''' </summary>
    Public Function DataTypeDescription(Optional ByRef lDType As Integer = 0, Optional ByRef CDTYPE As String = "UND") As String

        DataTypeDescription = "Undefined"

        If lDType = 0 Then
            Select Case CDTYPE
                Case "UND" : DataTypeDescription = "Undefined"
                Case "RTS" : DataTypeDescription = "Regular-Interval Time Series Data"
                Case "ITS" : DataTypeDescription = "Irregular-Interval Time Series Data"
                Case "PD" : DataTypeDescription = "Paired Data"
                Case "TXT" : DataTypeDescription = "Text Data"
            End Select
        Else
            Select Case lDType
                Case 0 : DataTypeDescription = "Undefined"
                Case 100 : DataTypeDescription = "Regular-Interval Time Series Data"
                Case 110 : DataTypeDescription = "Irregular-Interval Time Series Data"
                Case 200 : DataTypeDescription = "Paired Data"
                Case 300 : DataTypeDescription = "Text Data"
            End Select
        End If

    End Function

    ''' <summary>
    ''' Reads a catalog text file into Pathname, starting at index 1 when nPath comes in as 0. nPath
    ''' is added to and never reset here. Any failure is raised again to the caller with a message
    ''' that depends on the stage that failed.
    ''' </summary>
    Public Sub PathnamesInCat(ByRef Filename As String, ByRef nPath As Integer, ByRef Pathname() As String)
        'Won't handle pathnames with lower case or internal "/" as in pathnames.
        On Error GoTo ErrorHandler
        Dim F As Short
        Dim X As String
        Dim I As Integer
        Dim L As Integer

        Dim Mode As String

        ' FreeFile returns a file number that is not in use, and the same number is used for every
        ' later read and close.
        F = FreeFile()
        'Open Cat file
        Mode = "Open"
        FileOpen(F, Filename, OpenMode.Input, OpenAccess.Default, OpenShare.Default)

        'Skip first 10 lines
        Mode = "File"
        For I = 1 To 10
            X = LineInput(F)
        Next

        ReDim Pathname(1)
        Do Until EOF(F)
            X = LineInput(F)
            ' A pathname begins at column 19 or column 57, depending on the catalog layout. With
            ' the slash at column 19, L is 18, and Right(X, Len(X) - 18) keeps everything from
            ' that slash to the end of the line.
            If Mid(X, 19, 1) = "/" Then
                L = 18
            ElseIf Mid(X, 57, 1) = "/" Then
                L = 56
            Else
                ' A line that has neither slash position stops the whole read and goes through the
                ' error handler.
                Mode = "File"
                FileClose(F)
                GoTo ErrorHandler
            End If
            nPath = nPath + 1
            ReDim Preserve Pathname(nPath)
            Pathname(nPath) = VB.Right(X, Len(X) - L)
        Loop

        FileClose(F)
        Exit Sub

' The original error number is kept, and only the description is replaced to match the stage that
' failed.
ErrorHandler:
        If Mode = "Open" Then
            Err.Description = "File Not Found"
        ElseIf Mode = "File" Then
            FileClose(F)
            Err.Description = "Bad Catalog File"
        End If
        Err.Raise(Err.Number, , Err.Description)
    End Sub

    ''' <summary>
    ''' Runs its checks in order and returns the code of the first one that fails: length from 7 to
    ''' 80, leading slash, trailing slash, exactly seven slashes, then each of the six parts. When
    ''' every check passes, the function's default result of 0 is returned. For example,
    ''' "/A/B/C/D/E/F/" is 13 characters long with seven slashes, every single-letter part passes,
    ''' and the result is 0. PathValidError gives the text for each code.
    ''' </summary>
    Public Function PathIsValid(ByRef sPath As String) As Short
        If Len(sPath) < 7 Then 'Path is too short
            PathIsValid = -4
            Exit Function
        End If
        If Len(sPath) > 80 Then 'Path is too long
            PathIsValid = -5
            Exit Function
        End If
        If Mid(sPath, 1, 1) <> "/" Then 'First character must be a forward slash
            PathIsValid = -1
            Exit Function
        End If
        If Mid(sPath, Len(sPath), 1) <> "/" Then 'Last character must be a forward slash
            PathIsValid = -2
            Exit Function
        End If
        Dim I As Integer
        Dim nDelim As Integer = 0
        For I = 1 To Len(sPath) 'Count the number of delimiter characters
            If Mid(sPath, I, 1) = "/" Then
                nDelim = nDelim + 1
            End If
        Next
        ' Seven slashes in total, including the first and last, means exactly six parts, so no
        ' part can contain a slash.
        If nDelim <> 7 Then
            PathIsValid = -3
            Exit Function
        End If
        'Check each part
        Dim iStart As Integer = 1
        Dim iStop As Integer = 2
        Dim sPart As String
        Dim nErrorCode As Integer
        ' iStop starts at 2, just after the leading slash. Each pass scans to the next slash,
        ' takes the text in between, and then steps past that slash. Because the path is known to
        ' end in a slash, the scan always stops.
        For I = 1 To 6
            iStart = iStop
            Do While Mid(sPath, iStop, 1) <> "/"
                iStop = iStop + 1
            Loop
            sPart = Mid(sPath, iStart, iStop - iStart)
            nErrorCode = PathPartIsValid(sPart)
            ' PathPartIsValid only returns 0, -6 or -7, so a nonzero value here is passed straight
            ' back as the path's result.
            If nErrorCode Then
                PathIsValid = nErrorCode
                Exit Function
            End If
            iStop = iStop + 1
        Next
    End Function

    Public Function PathPartIsValid(ByRef sPart As String) As Short
        'Invalid characters: All alphabetic and numeric characters are valid
        '                    Other valid characters are !,$,%,&,(,),*,+,-,.,:,;,<,>,?,{,},[,],\,|,~,_,whitespace (except for first and last character)
        '                    Any control characters are invalid
        '
        '0-PathPart is valid
        '1-PathName is absent or first character is not a "/"
        '2-PathName is absent or last character is not a "/"
        '3-Pathname does not consist of six parts separated by slashes
        '4-Pathname is less than 8 characters
        '5-Pathname is greater than 80 characters
        '6-Pathname contains invalid characters (non-printable)
        '7-Total length of path part is greater than 32 characters (but less than 80 total characters)

        If Len(sPart) > 32 Then
            ' Returns -7 for a part longer than 32 characters and -6 at the first character that
            ' is not allowed. An empty part passes with 0.
            PathPartIsValid = -7
            Exit Function
        End If
        Dim I As Integer
        Dim C As String
        For I = 1 To Len(sPart) 'Go through characters one by one
            C = Mid(sPart, I, 1)
            ' A character counts as a letter when its upper and lower case forms differ. For
            ' example, UCase("a") is "A", which is not "a", so "a" passes. This test also accepts
            ' any non-ASCII letter that has case.
            If UCase(C) <> LCase(C) Then
                'Alphabetic character, do nothing
            Else
                Select Case C
                    Case "!", "$", "%", "&", "(", ")", "*", "+", "-", "."
                    Case ":", ";", "<", ">", "?", "{", "}", "["
                    Case "]", "\", "|", "~"
                    ' A space is accepted only inside a part. For " X", the space at position 1
                    ' returns -6.
                    Case " " ': Whitespace is invalid as the first or last character
                        If I = 1 Or I = Len(sPart) Then
                            PathPartIsValid = -6
                            Exit Function
                        End If
                    Case Else
                        ' Anything not matched above is accepted only if IsNumeric accepts it as a
                        ' single character, which covers the digits, or if it is an underscore.
                        If Not IsNumeric(C) And C <> "_" Then
                            PathPartIsValid = -6
                            Exit Function
                        End If
                End Select
            End If
        Next
        PathPartIsValid = 0
    End Function

    ''' <summary>
    ''' Codes outside -7 to 0 match no case and leave the result unset.
    ''' </summary>
    Public Function PathValidError(ByRef ErrCode As Short) As String
        Select Case ErrCode
            Case -7 : PathValidError = "Total length of path part is greater than 32 characters (but less than 80 total characters)."
            Case -6 : PathValidError = "Pathname contains invalid characters (non-printable)."
            Case -5 : PathValidError = "Pathname is greater than 80 characters."
            Case -4 : PathValidError = "Pathname is less than 8 characters."
            Case -3 : PathValidError = "Pathname does not consist of six parts separated by slashes."
            Case -2 : PathValidError = "Pathname is absent or last character is not a '/'."
            Case -1 : PathValidError = "Pathname is absent or first character is not a '/'."
            Case 0 : PathValidError = "Pathname is OK."
        End Select
    End Function


    ''' <summary>
    ''' Returns 0 and sets sPartText when the part is found, -1 for an unknown label, and -2 when
    ''' the path has too few slashes. sPartText is left unchanged on failure. Because sPartLabel is
    ''' ByRef, the caller's label is also changed to upper case.
    ''' </summary>
    Public Function ExtractPathPart(ByRef sPath As String, ByRef sPartLabel As String, ByRef sPartText As String) As Short
        'Returns a valid DSS path part 
        '0-PartB extracted
        '1-PartLabel not valid
        '2-Path Part does not exist
        'sPartLabel must be "A", "B", "C", "D", "E", or "F"
        Dim iPartLabel As Integer
        Dim iStart As Integer
        Dim iStop As Integer
        Dim I As Integer
        Dim iCount As Integer

        ExtractPathPart = -2
        sPartLabel = UCase(sPartLabel)
        Select Case sPartLabel
            Case "A" : iPartLabel = 1
            Case "B" : iPartLabel = 2
            Case "C" : iPartLabel = 3
            Case "D" : iPartLabel = 4
            Case "E" : iPartLabel = 5
            Case "F" : iPartLabel = 6
            Case Else : ExtractPathPart = -1
                Exit Function
        End Select
        ' The scan starts at character 2, assuming a leading slash, and the Nth slash after it
        ' closes part N. For "/A/B/C/D/E/F/" with label "C", the slashes at 3 and 5 move iStart on
        ' to 6. The slash at 7 is the third one counted, so Mid(sPath, 6, 1) gives "C".
        iStart = 2
        iCount = 0
        For I = 2 To Len(sPath)
            If Mid(sPath, I, 1) = "/" Then
                iCount = iCount + 1
                If iCount = iPartLabel Then
                    sPartText = Mid(sPath, iStart, I - iStart)
                    ExtractPathPart = 0
                    Exit For
                Else
                    iStart = I + 1
                End If
            End If
        Next
    End Function

    ''' <summary>
    ''' Fixed intervals are turned into a fraction of a day, added through AddTime, and written back
    ''' to both sDate and sTime. Months and years use calendar arithmetic, change only sDate, and
    ''' leave sTime as it was. An interval that is not recognised sets both outputs to empty
    ''' strings.
    ''' </summary>
    Public Sub AddDSSTime(ByRef sDate As String, ByRef sTime As String, ByRef lNumIntervals As Integer, ByRef sInterval As String)
        'It's a pain adding time to old DSS times because part B of the pathname changes as well 
        'at month and year transitions.  
        Dim AmountToAdd, FirstDay, i, M As Short
        ' DSStoDateTime returns a string, and it is converted to DateTime here implicitly because
        ' Option Strict is Off. Its own handling of "2400" may also rewrite sDate and sTime first.
        Dim dtModifyable As DateTime = DSStoDateTime(sDate, sTime)
        Dim DaysToAdd As Double

        Select Case UCase(sInterval)
            ' Minutes are divided by 60 and then by 24 to give days. For example, four 15MINUTE
            ' intervals give 60 / 60 / 24, which is 1/24 of a day, or one hour.
            Case "1MINUTE" : DaysToAdd = (lNumIntervals * 1) / 60 / 24
            Case "2MINUTE" : DaysToAdd = (lNumIntervals * 2) / 60 / 24
            Case "3MINUTE" : DaysToAdd = (lNumIntervals * 3) / 60 / 24
            Case "4MINUTE" : DaysToAdd = (lNumIntervals * 4) / 60 / 24
            Case "5MINUTE" : DaysToAdd = (lNumIntervals * 5) / 60 / 24
            Case "10MINUTE" : DaysToAdd = (lNumIntervals * 10) / 60 / 24
            Case "15MINUTE" : DaysToAdd = (lNumIntervals * 15) / 60 / 24
            Case "20MINUTE" : DaysToAdd = (lNumIntervals * 20) / 60 / 24
            Case "30MINUTE" : DaysToAdd = (lNumIntervals * 30) / 60 / 24
            Case "1HOUR" : DaysToAdd = (lNumIntervals * 1) / 24
            Case "2HOUR" : DaysToAdd = (lNumIntervals * 2) / 24
            Case "3HOUR" : DaysToAdd = (lNumIntervals * 3) / 24
            Case "4HOUR" : DaysToAdd = (lNumIntervals * 4) / 24
            Case "6HOUR" : DaysToAdd = (lNumIntervals * 6) / 24
            Case "8HOUR" : DaysToAdd = (lNumIntervals * 8) / 24
            Case "12HOUR" : DaysToAdd = (lNumIntervals * 12) / 24
            Case "1DAY" : DaysToAdd = (lNumIntervals * 1)
            Case "1WEEK" : DaysToAdd = (lNumIntervals * 1 * 7)
            Case "1MONTH"
                ' Every twelve intervals add one whole year, and the remaining intervals move the
                ' month.
                AmountToAdd = lNumIntervals \ 12
                FirstDay = Day(dtModifyable)

                i = Year(dtModifyable)
                M = VB.Month(dtModifyable)

                ' When the leftover months run past December, the month wraps and one more year is
                ' added. For example, month 11 plus 3 intervals gives 14, so the year goes up by
                ' one and M becomes 2.
                If lNumIntervals Mod 12 + M > 12 Then
                    AmountToAdd = AmountToAdd + 1
                    M = lNumIntervals Mod 12 + M - 12
                Else
                    M = M + lNumIntervals Mod 12
                End If
                i = i + AmountToAdd
                ' A day past the end of the new month, e.g. the 31st into April, becomes its last day.
                If FirstDay > DateTime.DaysInMonth(i, M) Then FirstDay = DateTime.DaysInMonth(i, M)

                DateTimetoDSS(CStr(M) & "/" & CStr(FirstDay) & "/" & CStr(i), sDate)
                Exit Sub
            Case "1YEAR"
                ' Only the text is changed. The first five characters, the day and month, are
                ' kept, and lNumIntervals is added to the four-digit year starting at character 6.
                ' This relies on the 9-character ddMMMyyyy layout.
                sDate = Mid(sDate, 1, 5) & CShort(Mid(sDate, 6, 4)) + lNumIntervals
                Exit Sub
            ' An unrecognised interval sets both outputs to empty strings, which callers can test
            ' for.
            Case Else
                sDate = ""
                sTime = ""
                Exit Sub
        End Select
        'OK so at this point DatTime object and dentaT are usable to create a new date time. 
        DateTimetoDSS(AddTime(dtModifyable, DaysToAdd), sDate, sTime)
    End Sub

    ''' <summary>
    ''' OLE Automation dates before the base day are negative. Their whole part counts days
    ''' backward, but their fraction still counts the time of day forward, so adding a fraction in
    ''' the plain way would move the time the wrong way. For a negative start and a fractional
    ''' amount, the expression reduces to start + Fix(amount) - frac. For example, a start of -1.0
    ''' plus 0.25 gives -1.25, which is the same day at 06:00.
    ''' </summary>
    Public Function AddTime(ByRef dtStart As DateTime, ByRef dAmount As Double) As DateTime

        Dim dtResult As DateTime = Nothing

        If dtStart.ToOADate < 0 Then
            If dAmount <> CShort(dAmount) Then
                Dim frac As Double = dAmount - Fix(dAmount)
                dtResult = DateTime.FromOADate(dtStart.ToOADate + (1 - frac) + Fix(dAmount) - 1)
            Else
                dtResult = DateTime.FromOADate(dtStart.ToOADate + dAmount)
            End If
        Else

            dtResult = DateTime.FromOADate(dtStart.ToOADate + dAmount)

        End If
        AddTime = dtResult
    End Function

    Public Sub DateTimetoDSS(ByRef sDateTime As String, Optional ByRef sDSSDate As String = "", Optional ByRef sDSSTime As String = "")
        'Converts Excel Date Time Strings to DSS
        Dim MM, dd, YYYY, HH, NN As String
        ' The hour, minute and day come back as numbers, are turned into strings implicitly, and
        ' are padded with a leading zero to two digits. Seconds are dropped.
        HH = VB.Hour(CDate(sDateTime))
        If VB.Len(HH) < 2 Then HH = "0" & HH
        NN = VB.Minute(CDate(sDateTime))
        If VB.Len(NN) < 2 Then NN = "0" & NN
        sDSSTime = HH & NN
        dd = VB.Day(CDate(sDateTime))
        If VB.Len(dd) < 2 Then dd = "0" & dd
        ' The month name is the current culture's abbreviation in upper case. For a value that
        ' CDate reads as 5 March 2001 07:30, the outputs are "0730" and "05MAR2001".
        MM = UCase(CDate(sDateTime).ToString("MMM"))
        YYYY = VB.Year(CDate(sDateTime))

        sDSSDate = dd & MM & YYYY
    End Sub

    ''' <summary>
    ''' Returns the date as a string, not a DateTime. Both parameters are ByRef, so an empty time
    ''' becomes "0000" in the caller's variable. A time of "2400" is turned into "0000" of the next
    ''' day, and the caller's sDate is rewritten to that day.
    ''' </summary>
    Public Function DSStoDateTime(Optional ByRef sDate As String = "", Optional ByRef sTime As String = "") As String
        'Converts DSS Date and Time to Date Time Format
        Dim DateTime, sDateLoc, sTimeLoc As String


        If sTime = "" Then
            sTime = "0000"
        End If

        If sDate <> "" Then
            ' Adds spaces to the DSS date so CDate can read it. For example, "05MAR2001" becomes
            ' "05 MAR 2001".
            sDateLoc = Mid(sDate, 1, 2) & " " & Mid(sDate, 3, 3) & " " & Mid(sDate, 6, 4)
        End If
        If sTime = "2400" Then
            Dim sNextDate As String
            ' The call without a time gives midnight of sDate. One day is then added, and
            ' DateTimetoDSS writes the next day back into sDate. For example, "31DEC2000" with
            ' "2400" becomes "01JAN2001" with "0000".
            sNextDate = DSStoDateTime(sDate)
            sNextDate = VB.DateAdd(Microsoft.VisualBasic.DateInterval.Day, 1, CDate(sNextDate))
            DateTimetoDSS(sNextDate, sDate)
            sDateLoc = Mid(sDate, 1, 2) & " " & Mid(sDate, 3, 3) & " " & Mid(sDate, 6, 4)

            sTime = "0000"
            sTimeLoc = Mid(sTime, 1, 2) & ":" & Mid(sTime, 3, 2) & ":" & "00"
        ElseIf sTime <> "" Then
            sTimeLoc = Mid(sTime, 1, 2) & ":" & Mid(sTime, 3, 2) & ":" & "00"
        End If


        ' sTime can no longer be empty at this point, so a date is always combined with a time.
        ' The time-only branch is taken only when sDate is empty.
        If sTime <> "" And sDate <> "" Then
            DateTime = CDate(sDateLoc & " " & sTimeLoc)
        ElseIf sDate <> "" Then
            DateTime = CDate(sDateLoc)
        ElseIf sTime <> "" Then
            DateTime = CDate(sTimeLoc)
        End If

        DSStoDateTime = DateTime
    End Function

    ''' <summary>
    ''' Needs four characters. If the whole string is numeric, it must lie from 1 to 2400, so "0000"
    ''' is rejected. After that, the hour must be 0 to 24 and the minute 0 to 59, both whole
    ''' numbers, with no decimal point. For example, "1230" and "2400" pass, while "2460" fails on
    ''' the minute.
    ''' </summary>
    Public Function IsDSSTime(ByRef sTime As String) As Boolean
        Dim Hr, Min As String
        Dim I As Short

        IsDSSTime = False
        If VB.Len(sTime) = 4 Then
            If IsNumeric(sTime) Then
                If CShort(sTime) <= 0 Or CShort(sTime) > 2400 Then
                    Exit Function
                End If
            End If
            Hr = Mid(sTime, 1, 2)
            Min = Mid(sTime, 3, 2)
            If IsNumeric(Hr) And IsNumeric(Min) Then
                If CShort(Hr) = CDbl(Hr) And CShort(Min) = CDbl(Min) Then 'check to make sure we have whole numbers for hours and minutes
                    For I = 1 To 4
                        If Mid(sTime, I, 1) = "." Then Exit Function
                    Next
                    If CShort(Hr) >= 0 And CShort(Hr) <= 24 And CShort(Min) >= 0 And CShort(Min) <= 59 Then
                        IsDSSTime = True
                    End If
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Needs nine characters with no separators, a numeric day and year, and a month part that is
    ''' not numeric. The day must be 31 or less, and IsDate must accept the date. For example,
    ''' "31FEB2001" passes the shape checks but fails IsDate.
    ''' </summary>
    Public Function IsDSSDate(ByRef sDate As String) As Boolean
        'NOTE: Only recognizes dDDmmmYYYY format, where m must be a letter.
        Dim mmm, dd, yyyy As String
        Dim I As Short

        Dim s As String
        IsDSSDate = False

        'Check to make sure length of DSS Date format is correct
        If VB.Len(sDate) <> 9 Then Exit Function
        'Check to make sure there are no separators
        For I = 1 To VB.Len(sDate)
            s = Mid(sDate, I, 1)
            If s = "." Or s = "/" Or s = " " Or s = "-" Then Exit Function
        Next
        dd = Mid(sDate, 1, 2)
        mmm = Mid(sDate, 3, 3)
        yyyy = Mid(sDate, 6, 4)
        If Not IsNumeric(dd) Or Not IsNumeric(yyyy) Or IsNumeric(mmm) Then Exit Function

        'Check to make sure its a date.
        If CShort(dd) > 31 Then Exit Function
        If Not IsDate(dd & " " & mmm & " " & yyyy) Then Exit Function

        IsDSSDate = True
    End Function

    Public Function ParseFileName(ByRef SFileIn As String) As String
        'Nicely extracts the filename from the file - stripping off path info
        Dim I As Short

        'First Search for The Last "\"
        For I = VB.Len(SFileIn) To 1 Step -1
            If InStr("\", Mid(SFileIn, I, 1)) Then Exit For
        Next I

        ParseFileName = Mid(SFileIn, I + 1, VB.Len(SFileIn) - I)
    End Function

    ''' <summary>
    ''' Keeps everything up to and including the last ":" or "\". For example, "C:\data\run.dss"
    ''' gives "C:\data\". A name with neither character gives an empty string.
    ''' </summary>
    Public Function ParsePath(ByRef sPathIn As String) As String
        'Parses out the path name given a filename
        Dim I As Short

        'First Find the last ":" or "\"
        For I = VB.Len(sPathIn) To 1 Step -1
            If InStr(":\", Mid(sPathIn, I, 1)) Then Exit For
        Next I

        ParsePath = VB.Left(sPathIn, I)
    End Function

    Public Function GetFileExt(ByRef sFileName As String) As String
        'Returns the file extension type
        Dim I As Short

        'First Search for The Last ".": This is most likely after the extension
        For I = VB.Len(sFileName) To 1 Step -1
            If InStr(".", Mid(sFileName, I, 1)) Then Exit For
        Next I

        GetFileExt = Right(sFileName, VB.Len(sFileName) - I)
    End Function

    ''' <summary>
    ''' Looking up a missing key raises an error, and the handler turns it into False. Any other
    ''' error during the lookup also gives False.
    ''' </summary>
    Public Function KeyInCollection(ByRef theCollection As Collection, ByRef sKey As String) As Boolean
        Dim ignored As Object
        On Error GoTo KeyError
        ignored = theCollection(sKey)
        KeyInCollection = True
        Exit Function
KeyError:
        KeyInCollection = False
    End Function

    ''' <summary>
    ''' Builds "HH:NN:SS" and "dd MONTHNAME yyyy" with the full month name in upper case. Midnight
    ''' is moved back a day. For example, 1 March 2001 00:00:00 gives "24:00:00" and "28 FEBRUARY
    ''' 2001".
    ''' </summary>
    Public Sub MSDateTime2TrackDateTime(ByRef sDateTime As String, Optional ByRef sTrackDate As String = "", Optional ByRef sTrackTime As String = "")
        'Converts Date Time Strings to track date and time
        Dim MMMM, MM, dd, YYYY, HH, NN, SS As String
        Dim dtDay As Date = CDate(sDateTime)
        HH = VB.Hour(CDate(sDateTime))
        If VB.Len(HH) < 2 Then HH = "0" & HH
        NN = VB.Minute(CDate(sDateTime))
        If VB.Len(NN) < 2 Then NN = "0" & NN
        SS = VB.Second(CDate(sDateTime))
        If VB.Len(SS) < 2 Then SS = "0" & SS

        sTrackTime = HH & ":" & NN & ":" & SS
        ' Midnight is written as 24:00:00 of the previous day.
        If sTrackTime = "00:00:00" Then
            sTrackTime = "24:00:00"
            dtDay = dtDay.AddDays(-1)
        End If

        dd = VB.Day(dtDay)
        If VB.Len(dd) < 2 Then dd = "0" & dd
        MMMM = UCase(VB.Format(dtDay, "MMMM"))
        YYYY = VB.Year(dtDay)

        sTrackDate = dd & " " & MMMM & " " & YYYY
    End Sub

    ''' <summary>
    ''' Opens a message file named after the DSS file on unit 10, sends library messages to it, and
    ''' then opens the DSS file into IFLTAB starting at element 1. On any failure it returns False
    ''' with exMessage set. The returned status and unit are written only on success, so the caller
    ''' can close the message unit later.
    ''' </summary>
    Public Function OpenDSSFile(ByVal dssFileName As String, ByRef IFLTAB() As Integer, ByRef exMessage As String, Optional ByRef ISTATRETURN As Integer = 0, Optional ByRef lMsgUNITRETURN As Long = 10) As Boolean
        Try
            Dim ISTAT As Integer
            Dim CPath As String
            Dim lMsgUNIT As Long

            lMsgUNIT = 10
            CPath = dssFileName & ".msg"     ' Name of debug file

            ' If the message file cannot be opened, the function leaves before IFLTAB is touched,
            ' and Exit Function returns the default value of False.
            ISTAT = FORTRANOPENFILE(CPath, Len(CPath), lMsgUNIT) ' opens the message file
            If ISTAT <> 0 Then
                exMessage = "Could not open message file: " & CPath
                Exit Function
            End If

            ' No set the messageunit by zset and do logging to the file
            ZSET("MUNIT", Len("MUNIT"), " ", Len(" "), lMsgUNIT)

            ' A reference to IFLTAB(1) is passed, so the library's file table starts at element 1.
            ' The array therefore needs at least two elements.
            ZOPEN(IFLTAB(1), dssFileName, Len(dssFileName), ISTAT)

            If ISTAT <> 0 Then
                exMessage = IOSTATMsgZOPEN(ISTAT)
                ' The message unit is closed when ZOPEN fails, so the unit is not left open after
                ' a failed call.
                ISTAT = FORTRANCLOSEFILE(lMsgUNIT)
                Exit Function
            End If

            ISTATRETURN = ISTAT
            lMsgUNITRETURN = lMsgUNIT
            Return True

        Catch ex As Exception
            exMessage = ex.ToString
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Needs a table already filled by OpenDSSFile, because ZCAT catalogs whatever file is open in
    ''' IFLTAB(1). ZOPNCA opens the catalog on unit 12 and reports through its output flags whether
    ''' a second unit was opened. Both units are closed afterwards. The result is False only when a
    ''' .NET exception is caught.
    ''' </summary>
    Public Function GenerateDSSCatalog(ByVal dssFileName As String, ByVal IFLTAB() As Integer, ByRef exMessage As String) As Boolean
        Dim lCUNIT, lGenCat, lOpnCat, lValidCat, lCDUNT, lGenCD, lOpnCD, lValidCD, lNRecs As Long
        Try
            Dim lNUNIT, lNDIM, lABREV, lSORT As Long
            Dim sINSTR As String
            Dim ISTAT As Long

            lCUNIT = 12
            lGenCat = -1
            lCDUNT = 0
            lGenCD = 0

            ' Open the catalog file, which has .dsc appended to the file name
            ZOPNCA(dssFileName, Len(dssFileName), lCUNIT, lGenCat, lOpnCat, lValidCat, lCDUNT, lGenCD, lOpnCD, lValidCD, lNRecs)

            lNUNIT = 0
            sINSTR = " "
            ' lNDIM holds the length of sINSTR and is passed as that string's length argument.
            lNDIM = Len(sINSTR)
            lABREV = 0
            lSORT = 0

            ' Now write the catalog file
            ZCAT(IFLTAB(1), lCUNIT, lCDUNT, lNUNIT, sINSTR, lNDIM, lABREV, lSORT, lValidCD, lNRecs)

            ISTAT = FORTRANCLOSEFILE(lCUNIT)
            ' The second unit is closed only when ZOPNCA has set lOpnCD, which signals that the
            ' unit was opened.
            If lOpnCD <> 0 Then
                ISTAT = FORTRANCLOSEFILE(lCDUNT)
            End If
            Return True

        Catch ex As Exception
            exMessage = ex.ToString
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Works like PathnamesInCat, but fills the array from index 0 and reports problems through
    ''' exMessage instead of raising them. Each ReDim to pathCount leaves one spare slot at the end.
    ''' For example, after one pathname, pathCount is 1, the array runs from 0 to 1, and only
    ''' element 0 is filled. A malformed line stops the read but keeps the names already added, and
    ''' Finally closes the reader even after Exit Sub.
    ''' </summary>
    Public Sub PathNamesInDSSCatalog(ByVal dssCatalogFileName As String, ByRef pathCount As Long, ByRef dssPathNames() As String, ByRef exMessage As String)

        Dim objReader As StreamReader = Nothing
        Try

            'Check the file exists and open it
            objReader = File.OpenText(dssCatalogFileName)

            'Add each pathname to the array
            Dim pathStr As String
            Dim iLine As Long = 0
            Dim I As Long

            ' Peek returns -1 once no characters are left, which ends the loop.
            While objReader.Peek <> -1
                iLine = iLine + 1
                pathStr = objReader.ReadLine

                ' The first ten lines are the catalog header. After that, the slash at column 19
                ' or 57 marks where the pathname starts, as in PathnamesInCat.
                If iLine > 10 Then 'Add to pathName array
                    If Mid(pathStr, 19, 1) = "/" Then
                        I = 18
                    ElseIf Mid(pathStr, 57, 1) = "/" Then
                        I = 56
                    Else
                        exMessage = "Bad Catalog File"
                        Exit Sub
                    End If
                    pathCount = pathCount + 1
                    ReDim Preserve dssPathNames(pathCount)
                    dssPathNames(pathCount - 1) = VB.Right(pathStr, Len(pathStr) - I)
                End If
            End While


        Catch ex As Exception
            exMessage = ex.ToString
            Exit Sub
        Finally
            If objReader IsNot Nothing Then
                objReader.Close()
            End If
        End Try

    End Sub


End Module
