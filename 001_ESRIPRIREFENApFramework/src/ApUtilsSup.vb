Option Explicit On

Imports System.Collections.Generic
Imports System.Windows.Forms
Imports System.IO
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Framework
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem

Namespace ESRI.PRIREFEN.ApFramework
''' <summary>
''' Clients bind to these COM identities, so changing any of the three GUIDs or the ProgId breaks
''' existing registrations and callers.
''' </summary>
<ComClass(ApUtilsSup.ClassId, ApUtilsSup.InterfaceId, ApUtilsSup.EventsId), ProgId("ESRI.PRIREFEN.ApFramework.ApUtilsSup")> _
Public Class ApUtilsSup

    Public Const ClassId As String = "bddd7a5a-a3db-4e57-bdac-5b2aac9e8e5f"
    Public Const InterfaceId As String = "a7c4a6ad-b243-4d26-b795-ad334ced5274"
    Public Const EventsId As String = "e30484dd-d797-4895-84f2-0b67972e1afc"

    ''' <summary>
    ''' These declarations use the ANSI "A" entry points, so strings are marshalled in the system
    ''' code page.
    ''' </summary>
    Private Declare Function ShellExecute Lib "shell32.dll" Alias "ShellExecuteA" (ByVal hwnd As Integer, ByVal lpOperation As String, ByVal lpFile As String, ByVal lpParameters As String, ByVal lpDirectory As String, ByVal nShowCmd As Integer) As Integer
    Private Declare Function GetTempPath Lib "kernel32" Alias "GetTempPathA" (ByVal nBufferLength As Integer, ByVal lpBuffer As String) As Integer
    Private Declare Function MakeSureDirectoryPathExists Lib "IMAGEHLP.DLL" (ByVal Dirpath As String) As Integer

    Public ErrorCode As Integer
    Public ErrorText As String

    Private Declare Function WinHelp Lib "user32" Alias "WinHelpA" (ByVal hwnd As Integer, ByVal lpHelpFile As String, ByVal wCommand As Integer, ByVal dwData As Integer) As Integer
    Private Declare Function WinHelpSearch Lib "user32" Alias "WinHelpA" (ByVal hwnd As Integer, ByVal lpHelpFile As String, ByVal wCommand As Integer, ByVal dwData As String) As Integer
    Private Const HELP_PARTIALKEY As Integer = &H105
    Private Const HELP_HELPONHELP As Short = 4
    Private Const HELP_QUIT As Short = 2
    Private Const HELP_INDEX As Short = 3
    Private Const SW_SHOWNORMAL As Short = 1
    ''' <summary>
    ''' Range size below which QuicksortString falls back to SelectionsortString. It starts at 0, so
    ''' the fallback only runs on empty ranges until a caller sets it.
    ''' </summary>
    Public CutOff As Long


#Region "Compare Strings"

    ''' <summary>
    ''' Char2Check is ByRef, so a caller passing an empty variable gets the default character set
    ''' written back into it.
    ''' </summary>
    Public Function FileNameOk(ByVal sFileName As String, Optional ByRef Char2Check As String = "") As Boolean
        If Char2Check = "" Then
            ' Space and '-' are in the default set, so "my-file" fails. '\' and ':' are not, so
            ' full paths can pass.
            Char2Check = "!~#$%^&*()-+= `/?><,';:" & Chr(34)
        End If
        FileNameOk = Not ContainChar(sFileName, Char2Check)

    End Function


    ''' <summary>
    ''' True as soon as any single character of strChk occurs in strOrg. An empty strChk always
    ''' gives False.
    ''' </summary>
    Public Function ContainChar(ByVal strOrg As String, ByVal strChk As String, Optional ByRef bCaseSensitive As Boolean = False) As Boolean
        Dim i As Integer
        Dim f As Integer
        Dim StrCharChk As String
        ContainChar = False

        f = Len(strChk)
        ' Case-insensitive matching uppercases both sides, not just the input.
        If Not bCaseSensitive Then
            strOrg = UCase(strOrg)
        End If
        For i = 1 To f
            StrCharChk = Mid(strChk, i, 1)
            If Not bCaseSensitive Then
                StrCharChk = UCase(StrCharChk)
            End If
            If InStr(strOrg, StrCharChk) > 0 Then
                ContainChar = True
                Exit Function
            End If
        Next i
        ContainChar = False
    End Function

    ''' <summary>
    ''' Replaces each character of strOrgChars separately, e.g. ("a-b c", "- ", "_") gives "a_b_c".
    ''' StringReplaceChars alone would replace only the whole sequence.
    ''' </summary>
    Public Function StringReplaceCharsIndiv(ByVal strOrg As String, ByVal strOrgChars As String, ByVal strNewChar As String) As String
        ' does individual replace
        On Error Resume Next
        Dim i As Integer
        Dim f As Integer
        Dim StrCharChk As String
        Dim strTemp As String

        strTemp = strOrg
        f = Len(strOrgChars)
        For i = 1 To f
            StrCharChk = Mid(strOrgChars, i, 1)
            strTemp = StringReplaceChars(strTemp, StrCharChk, strNewChar)
        Next i
        Return strTemp
    End Function

    Public Function GetUserName() As String

        GetUserName = SystemInformation.UserName
    End Function

#End Region

#Region "generic winform"


    ''' <summary>
    ''' get a control on a form by control name
    ''' </summary>
    ''' <param name="oForm"></param>
    ''' <param name="sControlName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>

    Public Function GetFormControl(ByRef oForm As Object, ByRef sControlName As String) As Object
        ' Only oForm.Controls is searched, so controls nested inside panels or group boxes are not
        ' found. The result is Nothing when nothing matches or an error occurs.
        Dim FormControlFound As Control = Nothing

        Dim formControl As Control
        Try
            ' sControlName is ByRef, so the caller's variable comes back uppercased.
            sControlName = UCase(sControlName)

            For Each formControl In oForm.Controls
                If (UCase(formControl.Name) = sControlName) Then

                    FormControlFound = formControl

                    Exit For
                End If
            Next
        Catch ex As Exception
            FormControlFound = Nothing
            ApConfigBasic.write2Log("GetFormControl,-127 " & ex.Message, False)
        End Try
        Return FormControlFound
    End Function

#End Region

#Region "generic combo"

    ''' <summary>
    ''' set a text item in combo box
    ''' </summary>
    ''' <param name="cboBox"></param>
    ''' <param name="sText"></param>
    ''' <param name="bCaseSensitive"></param>
    ''' <param name="bAdd"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CboSetText(ByRef cboBox As ComboBox, ByVal sText As String, _
    Optional ByVal bCaseSensitive As Boolean = False, Optional ByVal bAdd As Boolean = False) As Integer
        Dim i As Integer
        Dim iCnt As Integer
        Dim i2Set As Integer
        Dim StrToSet As String
        Dim retVal As Integer
        Dim lStartTime As Long
        Dim bFound As Boolean
        Dim sNewChk As String

        ' Return codes: the matched index, -1 when sText was added, -2 when no match was found (index
        ' 0 is selected when the list has items), and -3 on any exception.
        Try
            lStartTime = Date.Now.Ticks
            If Not bCaseSensitive Then
                ' Both sides are trimmed before comparing, but an added item keeps sText as
                ' passed.
                StrToSet = UCase(sText).Trim
            Else
                StrToSet = sText.Trim
            End If
            iCnt = cboBox.Items.Count
            bFound = False
            If iCnt = 0 Then
                If bAdd Then
                    cboBox.Items.Add(sText)
                    retVal = -1
                Else
                    retVal = -2
                End If
            Else
                For i = 0 To iCnt - 1
                    sNewChk = CStr(cboBox.Items(i)).Trim
                    If Not bCaseSensitive Then
                        sNewChk = UCase(sNewChk)
                    End If
                    If sNewChk.Equals(StrToSet) Then
                        i2Set = i
                        bFound = True
                        Exit For
                    End If
                Next i
                If bFound Then
                    cboBox.SelectedIndex = i2Set
                    retVal = i2Set
                Else
                    If bAdd Then
                        cboBox.Items.Add(sText)
                        cboBox.SelectedIndex = cboBox.Items.Count - 1
                        retVal = -1
                    Else
                        ' Selecting index 0 means a miss still changes the selection and raises
                        ' SelectedIndexChanged.
                        cboBox.SelectedIndex = 0
                        retVal = -2
                    End If

                End If
            End If

        Catch ex As Exception
            retVal = -3


        End Try
        Return retVal
    End Function

#End Region

#Region "folder file"
    ''' <summary>
    ''' Returns strPath with backslash
    ''' </summary>
    ''' <param name="strPath"></param>
    ''' <returns></returns>
    ''' <remarks>strPath(in) - path name to append backslash to</remarks>
    Public Function GetPathNameWithBackSlash(ByVal strPath As String) As String

        ' An empty path becomes "\".
        Return IIf(Right(strPath, 1) = "\", strPath, strPath & "\")

    End Function

    ''' <summary>
    ''' Return path name without backslash if it has one.
    ''' </summary>
    ''' <param name="strPath"></param>
    ''' <returns>strPath(out) - path name without backslash</returns>
    ''' <remarks></remarks>
    Public Function GetPathNameWithoutBackSlash(ByRef strPath As String) As String

        ' IIf evaluates both branches, so Left always runs. An empty strPath makes Left get -1 and
        ' throw. Only one trailing backslash is removed.
        Return IIf(Right(strPath, 1) = "\", Left(strPath, Len(strPath) - 1), strPath)

    End Function

    ' get the tmp path
    Public Function ReturnTempPath() As String
        Const MAX_PATH As Integer = 2
        Dim Length As Integer
        Dim TempPath As String
        Length = 0

        'Make the string buffer that you send
        TempPath = New String(" "c, MAX_PATH)

        'Get the TEMP path
        Length = GetTempPath(MAX_PATH, TempPath)

        ' When the buffer is too small, GetTempPath returns the size it needs, so the call is
        ' repeated with a buffer of that length.
        If (MAX_PATH < Length) Then
            TempPath = New String(" "c, Length)
            GetTempPath(Length, TempPath)
        End If

        'Trim out the spaces and the null characters
        TempPath = Trim(TempPath)
        ' The API writes a terminating null that Trim does not remove. The path returned keeps its
        ' trailing backslash.
        If (Asc(Right(TempPath, 1)) = 0) Then TempPath = Mid(TempPath, 1, Len(TempPath) - 1)

        'Return the string
        ReturnTempPath = Trim(TempPath)

    End Function

    Public Function ReturnLength(ByRef FileName As String) As Integer
        ReturnLength = 0
        If DoesFileExist(FileName) Then
            ReturnLength = FileLen(FileName)
        End If

    End Function
    Public Function ReturnPath(ByRef PathFile As String) As String
        ReturnPath = ApConfigBasic.GetFilePath(PathFile)

    End Function
    ''' <summary>
    ''' Returns True when the folder does not exist. Dir without attributes lists only normal files,
    ''' so hidden files or subfolders make RmDir fail, and the result is False.
    ''' </summary>
    Public Function DelDir(ByRef Dirpath As String) As Boolean
        Dim Pathnm As String
        Dim Fi1 As String() = Nothing
        Dim x As Integer
        Dim ctr As Integer
        DelDir = True
        On Error GoTo ECDAT

        If (Not DirExists(Dirpath)) Then
            Exit Function
        End If
        ' Names are collected before any deletion so the Dir enumeration is not disturbed by Kill.
        Pathnm = Dir(Dirpath & "\*.*")

        ctr = 1
        Do While Pathnm <> ""
            If Pathnm <> "" Then
                ' Fi1 is filled from index 1, and slot 0 stays unused. ctr > 1 below means at
                ' least one file was found.
                ReDim Preserve Fi1(ctr)
                Fi1(ctr) = Dirpath & "\" & Pathnm
            End If
            Pathnm = Dir()
            ctr = ctr + 1
        Loop

        If ctr > 1 Then
            For x = 1 To UBound(Fi1)
                DelFile(Fi1(x))
            Next x
        End If
        RmDir(Dirpath)
        DelDir = True
        Exit Function

ECDAT:
        DelDir = False
        Exit Function

    End Function
    ''' <summary>
    ''' Same as DelDir but keeps the folder. A failure on any file stops the loop and returns False.
    ''' </summary>
    Public Function DelDirFiles(ByRef Dirpath As String) As Boolean
        Dim Pathnm As String
        Dim Fi1 As String() = Nothing
        Dim x As Integer
        Dim ctr As Integer

        DelDirFiles = True
        On Error GoTo ECDAT

        If (Not DirExists(Dirpath)) Then
            Exit Function
        End If
        Pathnm = Dir(Dirpath & "\*.*")

        ctr = 1
        Do While Pathnm <> ""
            If Pathnm <> "" Then
                ReDim Preserve Fi1(ctr)
                Fi1(ctr) = Dirpath & "\" & Pathnm
            End If
            Pathnm = Dir()
            ctr = ctr + 1
        Loop

        If ctr > 1 Then
            For x = 1 To UBound(Fi1)
                If Not DelFile(Fi1(x)) Then
                    DelDirFiles = False
                    Exit For
                End If
            Next x
        End If
        Exit Function

ECDAT:
        DelDirFiles = False
        Exit Function

    End Function
    Public Function DelFile(ByRef FilePath As String) As Boolean
        On Error GoTo ECDAT
        DelFile = True

        If (Not DoesFileExist(FilePath)) Then
            Exit Function
        End If
        Kill(FilePath)
        Exit Function
ECDAT:
        DelFile = False
    End Function
    Public Function DirExists(ByRef Dirpath As String) As Boolean
        'Used to find whether a Dir/Folder exits or not
        On Error GoTo err
        ' With vbDirectory, Dir also returns matching files, so a file path also yields True.
        DirExists = (Trim(Dir(Dirpath, vbDirectory)) <> "")
        Exit Function
err:
        DirExists = False
        Exit Function

    End Function
    Public Function DoesFileExist(ByRef fname As String) As Boolean

        On Error Resume Next
        Dim Ferr As Object
        DoesFileExist = False

        ' FileDateTime raises for a missing path. The error number captured next is 0 only when it
        ' succeeded.
        Ferr = FileDateTime(fname)
        Ferr = Err.Number
        On Error GoTo 0
        'Err is 0 if the file exist
        If (Ferr = 0) Then
            DoesFileExist = True
        End If

    End Function

    ''' <summary>
    ''' Returns the text after the last '\' or ':', e.g. "C:\a\b.txt" gives "b.txt". A spec with
    ''' neither character gives "".
    ''' </summary>
    Public Function GetFileName(ByRef filespec As String) As String

        Dim intI As Integer
        ' The length is held in a Short, so a spec longer than 32767 characters overflows.
        Dim shtLen As Short = Len(filespec)
        GetFileName = ""
        For intI = shtLen To 1 Step -1
            If Mid(filespec, intI, 1) Like "[\:]" Then
                GetFileName = Right(filespec, shtLen - intI)
                Exit For
            End If
        Next intI
    End Function

    Private Sub Class_Initialize_Renamed()
        ErrorCode = -1
        ErrorText = ""
    End Sub
    ''' <summary>
    ''' COM creation needs this public parameterless constructor. ErrorCode starts at -1.
    ''' </summary>
    Public Sub New()

        MyBase.New()
        Class_Initialize_Renamed()
    End Sub

    ''' <summary>
    ''' Changes the process's current drive and directory while it runs, and on an error it leaves
    ''' them changed. A name containing "\\" is ignored.
    ''' </summary>
    Public Sub NukeDir(ByRef dirName As String)
        Dim currentD As Object
        Dim Disk As String
        Dim dirPos As Integer
        Dim nextD As Object
        Dim sPath As String
        Dim lastD As String = ""
        ' Assume error is due to nonexistent drive.
        On Error GoTo Err_Handler
        ' Save current directory on current drive.
        currentD = CurDir()
        ' Delete normal files and empty subdirectories.
        ' Is there a drive specifier?

        dirPos = InStr(dirName, "\\")
        ' Recursive calls pass bare subfolder names, which are resolved against the directory
        ' ChDir has just entered.
        If dirPos <= 0 Then
            dirPos = InStr(dirName, ":")
            If dirPos > 0 Then
                Disk = Left(dirName, dirPos)
                ' Set disk.
                ChDrive(Disk)
                ' Strip disk information.
                sPath = Right(dirName, Len(dirName) - dirPos)
            Else
                sPath = dirName
            End If
            ' Set directory.
            ChDir(sPath)
            ' If there are normal files...
            nextD = Dir("*.*", FileAttribute.Normal)
            Do Until nextD = ""
                Kill(nextD)
                nextD = Dir()
            Loop
            ' If there are directories...
            Do While True
                ' The recursive call resets Dir's shared state, so enumeration restarts on each
                ' pass. The loop ends when only "." and ".." remain, or when the same subfolder
                ' comes back because it could not be removed.
                nextD = Dir("*.*", FileAttribute.Directory)

                Do While nextD = "." Or nextD = ".."
                    nextD = Dir()
                Loop

                If nextD = "" Then Exit Do
                If nextD = lastD Then Exit Do
                lastD = nextD
                NukeDir(nextD)
            Loop
            ' RmDir uses sPath relative to the parent, so the process must step out first.
            ChDir("..")
            ' Delete the directory.
            RmDir(sPath)
            ' Change back to original directory.
            dirPos = InStr(currentD, ":")
            ' The starting directory is restored only when it has a drive letter.
            If dirPos > 0 Then
                Disk = Left(currentD, dirPos)
                sPath = Right(currentD, Len(currentD) - dirPos)
                ChDrive(Disk)
                ChDir(sPath)
            End If
        End If
Err_Handler:
    End Sub


    ' returns with backslash
    Public Function GetAllFiles(ByRef inPath As String, ByRef iType As Integer) As List(Of String)

        Dim sDir As String
        Dim oList As New List(Of String)
        ' inPath is ByRef, so the caller's variable gains the trailing backslash. The list holds
        ' bare names, not full paths.
        inPath = IIf(Right(inPath, 1) = "\", inPath, inPath & "\")
        sDir = Dir(inPath, iType)
        On Error Resume Next
        Do While sDir <> ""
            If sDir <> "." And sDir <> ".." Then
                ' Dir with a directory flag also returns plain files. This keeps only entries that
                ' carry every bit of iType. With iType 0, every entry passes.
                If (GetAttr(inPath & sDir) And iType) = iType Then
                    oList.Add(sDir)
                End If
            End If
            sDir = Dir()
        Loop

        Return oList
    End Function

    Public Sub ShowErrorMsg(ByRef RoutineName As String)
        MsgBox("From " & RoutineName & ": Err.num=" & Err.Number & ", " & Err.Description)
    End Sub
    ''' <summary>
    ''' change 10715_S to Z10715_S
    '''since XML tag has to start with a character
    ''' </summary>
    ''' <param name="strMapName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetXMLMapName(ByVal strMapName As String) As String

        ' Numeric names get a letter prefix, e.g. "10715" gives "Z10715". Other names have
        ' spaces and '-' changed to '_', e.g. "A 1-2" gives "A_1_2", and get the prefix too when
        ' they start with a digit.
        If IsNumeric(strMapName) Then
            GetXMLMapName = "Z" & Trim(strMapName)
        Else
            strMapName = strMapName.Replace(" ", "_")
            strMapName = strMapName.Replace("-", "_")
            If IsNumeric(Left(strMapName, 1)) Then strMapName = "Z" & strMapName
            GetXMLMapName = strMapName
        End If

    End Function


#End Region

#Region "string and dataset"


    ''' <summary>
    ''' Compare dataset name, allowing end and begin with 'comparing 2 values

    ''' </summary>
    ''' <param name="sName"></param>
    ''' <param name="sNameToCompare"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function HasSameBaseName(ByVal sName As String, ByVal sNameToCompare As String) As Boolean
        On Error Resume Next
        HasSameBaseName = False
        Dim sFieldOwn As String = ""
        Dim sFieldOwn2 As String = ""
        sName = UCase(sName)
        sNameToCompare = UCase(sNameToCompare)
        If (sName = sNameToCompare) Then
            HasSameBaseName = True
            Return True

        Else

            sName = ApConfigWork.GetDatasetBaseName(sName, ".", sFieldOwn)
            sNameToCompare = ApConfigWork.GetDatasetBaseName(sNameToCompare, ".", sFieldOwn2)

            If sName = sNameToCompare Then
                ' A missing owner on either side counts as a match. Two differing owners do not.
                If sFieldOwn = "" Or sFieldOwn2 = "" Then
                    HasSameBaseName = True
                ElseIf sFieldOwn = sFieldOwn2 Then
                    HasSameBaseName = True
                Else
                    HasSameBaseName = False

                End If
            Else
                HasSameBaseName = False

            End If
        End If

    End Function

    Public Function GetDatasetBaseName(ByRef DatasetName As String, Optional ByRef Qualifier As String = ".", Optional ByRef OwnerName As String = "") As String
        '*** routine purpose : Returns the dataset base name for the passed name

        Dim sBaseName As String = ""
        Dim shtDELPos As Short
        If (DatasetName <> "") Then
            shtDELPos = InStrRev(DatasetName, Qualifier)
            ' InStrRev returns 0 when the qualifier is absent. The name is then returned whole and
            ' OwnerName is set to "".
            If (shtDELPos >= 0) Then
                sBaseName = Right(DatasetName, Len(DatasetName) - shtDELPos)
                ' owner name
                If (shtDELPos = 0) Then
                    OwnerName = Left(DatasetName, shtDELPos)
                Else
                    OwnerName = Left(DatasetName, shtDELPos - 1)
                End If
            Else
                sBaseName = DatasetName
            End If
        End If

        Return sBaseName
    End Function

    ''' <summary>
    ''' Given a key string strTokens in array.
    ''' Parameters: input string, token string, array of string
    ''' Returns: number of tokens, and array of string set.
    ''' </summary>
    ''' <param name="strIn"></param>
    ''' <param name="strToken"></param>
    ''' <returns>array of string of token</returns>
    ''' <remarks></remarks>
    Public Function StringParser(ByRef strIn As String, ByRef strToken As String, ByRef strArray() As String) As Integer
        ' Splits on the whole strToken, keeping empty pieces. ("a,,b", ",") gives "a", "", "b" and
        ' returns 3. An empty strIn gives one empty piece. strToken must be non-empty.
        Dim intCount As Integer
        Dim intIndex As Integer
        Dim intStart As Integer
        Dim intTempIndex As Integer
        Dim strTemp As String
        Dim strTempIn As String
        Dim intTokLen As Integer

        Dim strTokenCol As New Collection

        intTokLen = Len(strToken)

        If strTokenCol.Count > 0 Then
            For intCount = strTokenCol.Count To 1
                strTokenCol.Remove(intCount)
            Next intCount
        End If

        intCount = 0
        strTempIn = strIn
        ' Each leading token adds an empty piece, e.g. ",a" gives "" and "a".
        Do While Mid(strTempIn, 1, intTokLen) = strToken
            intCount = intCount + 1
            strTokenCol.Add("", CStr(intCount))
            strTempIn = Right(strTempIn, Len(strTempIn) - intTokLen)
        Loop

        intIndex = InStr(strTempIn, strToken)
        Do While intIndex > 0
            intCount = intCount + 1
            intStart = Len(strIn)
            strTemp = Mid(strTempIn, 1, (intIndex - 1))
            strTokenCol.Add(strTemp, CStr(intCount))
            strTempIn = Mid(strTempIn, intIndex + intTokLen, (intStart - (intIndex + intTokLen - 1)))
            intIndex = InStr(strTempIn, strToken)
        Loop

        ' The text after the last token is always added, so the count is the number of tokens plus
        ' one.
        intCount = intCount + 1
        strTokenCol.Add(strTempIn, CStr(intCount))

        ReDim strArray(intCount - 1)
        For intTempIndex = 1 To intCount
            strArray(intTempIndex - 1) = strTokenCol(intTempIndex)
        Next intTempIndex


        StringParser = intCount
        strTokenCol = Nothing

    End Function

    ''' <summary>
    ''' Returns string with removed chars replaced with replacement string
    ''' </summary>
    ''' <param name="strIn">Original string to remove characters from</param>
    ''' <param name="StrRemove">characters to remove</param>
    ''' <param name="strReplace">string to replace removed chars with</param>
    ''' <returns></returns>
    Public Function StringReplaceChars(ByRef strIn As String, ByRef StrRemove As String, ByRef strReplace As String) As String
        Dim strTokens() As String = Nothing
        Dim intCnt As Integer
        Dim intIndex As Integer
        Dim strTemp As String

        strTemp = strIn
        Try
            ' StrRemove is matched as one string, e.g. ("a--b", "--", "+") gives "a+b".
            intCnt = StringParser(strIn, StrRemove, strTokens)
            If intCnt > 0 Then
                strTemp = ""
                For intIndex = 0 To intCnt - 1
                    If intIndex = 0 Then
                        strTemp = strTokens(intIndex)
                    Else
                        strTemp = strTemp & strReplace & strTokens(intIndex)
                    End If
                Next intIndex
            End If
        Catch ex As Exception
            'no action
        End Try

        Return strTemp
    End Function

    ''' <summary>
    ''' Returns the count of the specified char within the specified string.
    ''' </summary>
    ''' <param name="strIn"></param>
    ''' <param name="strChar"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function StringCharCnt(ByRef strIn As String, ByRef strChar As String) As Integer
        Dim i2Ret As Integer
        Dim strArr() As String = Nothing
        On Error Resume Next
        i2Ret = StringParser(strIn, strChar, strArr)
        ' The piece count minus one equals the number of non-overlapping occurrences, e.g.
        ' ("a,b,c", ",") gives 2.
        Return i2Ret - 1
    End Function


    Public Function GetEnvelopXYs(ByRef xMin As Double, ByRef yMin As Double, ByRef xMax As Double, ByRef yMax As Double, _
    ByRef strIn As String, Optional ByRef sDel As String = ",") As Boolean
        Dim i2Ret As Integer
        Dim strArr() As String = Nothing
        Dim i As Integer
        Dim bRet As Boolean = True

        If strIn <> "" Then
            i2Ret = StringParser(strIn, sDel, strArr)
            ' Exactly four numbers in the order xMin, yMin, xMax, yMax, e.g. "1,2,3,4". The
            ' conversion follows the current culture's number format.
            If i2Ret = 4 Then
                For i = 0 To i2Ret - 1
                    If IsNumeric(strArr(i)) Then
                        Select Case i
                            Case 0
                                xMin = CDbl(strArr(i))
                            Case 1
                                yMin = CDbl(strArr(i))
                            Case 2
                                xMax = CDbl(strArr(i))
                            Case 3
                                yMax = CDbl(strArr(i))
                        End Select
                    Else
                        ' Values parsed before the failing entry have already been written to the
                        ' ByRef outputs.
                        bRet = False
                        Exit For
                    End If
                Next i
            Else
                bRet = False
            End If
        Else
            bRet = False
        End If
        Return bRet
    End Function

    ' return sorted string
    Public Function SortDelimitedString(ByRef strIn As String, Optional ByRef sDM As String = ",", Optional ByRef bAccending As Boolean = False) As String
        Dim strArr() As String = Nothing
        Dim iCnt As Integer
        Dim i As Integer
        Dim StartVal As Integer, EndVal As Integer, StepVal As Integer
        Dim sRet As String = ""

        iCnt = StringParser(strIn, sDM, strArr)
        If (iCnt > 0) Then
            QuicksortString(strArr, 0, iCnt - 1)
            ' The default bAccending False gives descending order, e.g. "b,a,c" gives "c,b,a".
            If bAccending Then
                StartVal = 0
                EndVal = iCnt - 1
                StepVal = 1
            Else
                StartVal = iCnt - 1
                EndVal = 0
                StepVal = -1
            End If
            For i = StartVal To EndVal Step StepVal
                ' Empty pieces that sort first add no delimiter, so ascending "b,,a" gives "a,b".
                If sRet = "" Then
                    sRet = strArr(i)
                Else
                    sRet = sRet & sDM & strArr(i)
                End If
            Next i
        Else
            sRet = strIn
        End If
        Return sRet
    End Function
    Private Sub QuicksortString(ByRef List() As String, ByVal min As Integer, ByVal max As Integer)
        Dim lo As Integer
        Dim hi As Integer
        Dim mid As Integer
        Dim ipivot As Integer
        Dim Pivot As String
        If max - min < CutOff Then
            Call SelectionsortString(List, min, max)
            Exit Sub
        End If

        ' First we pick a partitioning element: a randomly chosen
        ' element between min and max.
        mid = Int((max - min + 1) * Rnd + min)
        ' The random pivot is moved out, and List(min) acts as the hole that the markers fill
        ' alternately. The pivot is put back where they meet.
        Pivot = List(mid)
        List(mid) = List(min)

        ' We now introduce two markers, lo and hi, for the two ends of the array.
        lo = min
        hi = max

        Do
            ' Starting from opposite ends, the two markers advance toward
            ' each other until we find two elements in the "wrong" half,
            ' i.e. a large item in the left half and a small item in the right.
            Do While List(hi) >= Pivot
                hi = hi - 1
                If hi <= lo Then Exit Do
            Loop

            If hi <= lo Then
                ' The two markers met, we are done.
                List(lo) = Pivot
                Exit Do
            End If

            ' swap the two elements
            List(lo) = List(hi)

            ' advance the left marker one
            lo = lo + 1
            Do While List(lo) < Pivot
                lo = lo + 1
                If lo >= hi Then Exit Do
            Loop

            If lo >= hi Then
                ' The markers met, we are done.
                lo = hi
                List(hi) = Pivot
                Exit Do
            End If

            ' swap the two elements
            List(hi) = List(lo)
        Loop

        ' Now we sort the two sublists.
        ' Not that we take advantage of the fact that
        ' the Pivot is already sorted.
        QuicksortString(List, min, lo - 1)
        ' The pivot sits at lo in its final place, so both sublists exclude it.
        QuicksortString(List, lo + 1, max)
    End Sub

    Public Sub SelectionsortString(ByRef List() As String, ByRef min As Integer, ByRef max As Integer)
        Dim j As Integer
        Dim i As Integer
        Dim val As String
        Dim imin As Integer

        ' Swaps each smallest remaining item into position j. This is quadratic, so it is only
        ' meant for small ranges.
        For j = min To max - 1
            val = List(j) ' this is the value to be
            imin = j    ' placed in List(j). imin is the smallest
            For i = j + 1 To max    ' Find the smallest one between min+1 and max.
                If List(i) < val Then
                    val = List(i)
                    imin = i
                End If
            Next   ' i now indexes the smallest element
            List(imin) = List(j)
            List(j) = val   ' Swap the values at index i and j.
        Next    ' Pile is now sorted
    End Sub


#End Region

#Region "date time string"

    ''' <summary>
    ''' '20091026104756 file name style
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getDateTimeAsString(Optional ByVal bPad0 As Boolean = False, Optional ByRef iYr As Short = 0, Optional ByRef iMon As Short = 0, Optional ByRef iDay As Short = 0, _
    Optional ByRef iHr As Short = 0, Optional ByRef iMin As Short = 0, Optional ByRef iSec As Short = 0) As String

        Dim sRet As String
        Dim dDate As Date

        On Error Resume Next
        dDate = Date.Now
        ' All parts come from a single read of Now, so the ByRef outputs and the string agree.
        iYr = dDate.Year
        iMon = dDate.Month
        iDay = dDate.Day
        iHr = dDate.Hour
        iMin = dDate.Minute
        iSec = dDate.Second

        sRet = CStr(iYr)
        If bPad0 Then
            sRet = sRet & IIf(iMon < 10, "0" & CStr(iMon), CStr(iMon))
            sRet = sRet & IIf(iDay < 10, "0" & CStr(iDay), CStr(iDay))
            sRet = sRet & IIf(iHr < 10, "0" & CStr(iHr), CStr(iHr))
            sRet = sRet & IIf(iMin < 10, "0" & CStr(iMin), CStr(iMin))
            sRet = sRet & IIf(iSec < 10, "0" & CStr(iSec), CStr(iSec))
        Else
            ' Without padding, stamps can collide: month 1 day 15 and month 11 day 5 both give
            ' "115".
            sRet = sRet & CStr(iMon)
            sRet = sRet & CStr(iDay)
            sRet = sRet & CStr(iHr)
            sRet = sRet & CStr(iMin)
            sRet = sRet & CStr(iSec)
        End If
        Return sRet
    End Function

#End Region

End Class
End Namespace
