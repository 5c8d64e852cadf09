Imports System.Runtime.InteropServices
Imports System.IO

Namespace ESRI.PRIREFEN.ApFramework

''' <summary>
''' File and directory manipulation routines
''' </summary>
''' <remarks></remarks>
Friend Class FileSysFuncs
    ' ------------------------------------------------------------------
    ' constants and variables:
    ' ------------------------------------------------------------------
    Public ErrorCode As Short
    Public ErrorText As String

    ' ------------------------------------------------------------------
    ' Windows API declarations
    ' ------------------------------------------------------------------
    Private Declare Function GetTempPath Lib "kernel32" _
            Alias "GetTempPathA" (ByVal nBufferLength As _
            Integer, ByVal lpBuffer As String) As Integer

    ' ------------------------------------------------------------------
    ' public methods:
    ' ------------------------------------------------------------------
    ''' <summary>
    ''' Returns the system temp path folder
    ''' </summary>
    ''' <remarks></remarks>
    Public Function ReturnTempPath() As String
        Dim SaveTempPath As String
        Dim nSize, PathLen As Integer
        ' ------------------------------------------------------------------
        ' Get length of system temp path folder
        ' ------------------------------------------------------------------
        nSize = 2
        PathLen = 0
        SaveTempPath = Space$(nSize)
        ' With a 2-character buffer the call returns the length it needs, including the
        ' terminating null, so the second call can size the buffer exactly.
        PathLen = GetTempPath(nSize, SaveTempPath)
        If nSize < PathLen Then
            SaveTempPath = Space$(PathLen)
            Call GetTempPath(PathLen, SaveTempPath)
        End If
        SaveTempPath = Trim$(SaveTempPath)
        ' The buffer sized by PathLen keeps the terminating null as its last character, so it is
        ' cut off here.
        If Asc(Right$(SaveTempPath, 1)) = 0 Then SaveTempPath = Mid(SaveTempPath, 1, Len(SaveTempPath) - 1)
        '<-- Build return value ------------------------------------------
        ReturnTempPath = Trim$(SaveTempPath)
    End Function

    ''' <summary>
    ''' Returns the length of a file
    ''' </summary>
    ''' <param name="FileName"></param>
    ''' <remarks></remarks>
    Public Function ReturnLength(ByRef FileName As String) As Integer
        ReturnLength = 0
        ' A missing file gives 0.
        If DoesFileExist(FileName) Then ReturnLength = FileLen(FileName)
    End Function

    ''' <summary>
    ''' Returns the valid path from a filename
    ''' </summary>
    ''' <param name="PathFile"></param>
    ''' <remarks></remarks>
    Public Function ReturnPath(ByRef PathFile As String) As String
        Dim PosSave As Short
        Dim PosFound As Short
        ReturnPath = ""
        PosSave = 0
        Do
            PosFound = PosSave
            ' Walks to the last backslash and returns what comes before it, so "C:\data\map.mxd"
            ' gives "C:\data" and a name without a backslash gives "".
            PosSave = InStr(PosSave + 1, PathFile, "\", CompareMethod.Binary)
        Loop Until PosSave = 0
        If PosFound Then ReturnPath = Left(PathFile, PosFound - 1)
    End Function


    'This function removes an entire folder with its files
    Public Function DelDir(ByRef Dirpath As String) As Boolean
        Dim CurFilePtn As String
        Dim FileArray() As String
        Dim NumFiles As Short
        Dim I As Short

        ' A folder that does not exist counts as success.
        DelDir = True
        On Error GoTo Error_Handler
        If (DirExists(Dirpath)) Then
            ' Dir$ with no attributes lists ordinary files only, so a subfolder is neither listed
            ' nor deleted, and RmDir then raises and the function returns False.
            CurFilePtn = Dir$(Dirpath & "\*.*")
            NumFiles = 1
            'build list of files
            While CurFilePtn <> ""
                If CurFilePtn <> "" Then
                    ReDim Preserve FileArray(NumFiles)
                    FileArray(NumFiles) = Dirpath & "\" & CurFilePtn
                End If
                CurFilePtn = Dir$()
                NumFiles = NumFiles + 1
            End While
            'NumFiles >1 because exit conditions is "", a dummy file
            If NumFiles > 1 Then
                For I = 1 To UBound(FileArray)
                    ' The result of DelFile is ignored; a file that cannot be deleted shows up
                    ' only when RmDir fails.
                    DelFile(FileArray(I))
                Next
            End If
            'delete folder
            RmDir(Dirpath)
        End If
        Exit Function

Error_Handler:
        DelDir = False
    End Function

    'This function deletes files in a specified directory.
    '
    'Parameters
    '    Dirpath - The directory whose files will be deleted.
    'Returns
    '    True if the process has completed, false if failed.
    '
    Public Function DelDirFiles(ByRef Dirpath As String) As Boolean
        Dim CurFilePtn As String
        Dim FileArray() As String
        Dim NumFiles As Short
        Dim I As Short

        DelDirFiles = True
        On Error GoTo Error_Handler
        If (DirExists(Dirpath)) Then
            ' Only ordinary files are listed; subfolders and their contents stay.
            CurFilePtn = Dir$(Dirpath & "\*.*")
            NumFiles = 1
            'Loop reads all file names in directory.
            While CurFilePtn <> ""
                If CurFilePtn <> "" Then
                    ReDim Preserve FileArray(NumFiles)
                    FileArray(NumFiles) = Dirpath & "\" & CurFilePtn
                End If
                CurFilePtn = Dir$()
                NumFiles = NumFiles + 1
            End While
            'Delete files.
            If NumFiles > 1 Then
                For I = 1 To UBound(FileArray)
                    If Not DelFile(FileArray(I)) Then DelDirFiles = False
                Next
            End If
        End If
        Exit Function

Error_Handler:
        DelDirFiles = False
    End Function

    Public Function DelFile(ByRef FilePath As String) As Boolean
        On Error GoTo Error_Handler
        DelFile = True
        If (DoesFileExist(FilePath)) Then Kill(FilePath)
        Exit Function
Error_Handler:
        DelFile = False
    End Function

    Public Function DirExists(ByRef Dirpath As String) As Boolean
        On Error GoTo Error_Handler
        DirExists = (Trim(Dir$(Dirpath, FileAttribute.Directory)) <> "")
        Exit Function
Error_Handler:
        DirExists = False
    End Function

    ''' <summary>
    ''' Checks if a file already exists or not
    ''' </summary>
    ''' <param name="fname">file name</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function DoesFileExist(ByRef fname As String) As Boolean
        On Error Resume Next
        Dim res As Boolean = False
        Dim errnum As Object
        ' FileDateTime raises when the file cannot be found, and that error is the test.
        Dim ftime As Object = FileDateTime(fname)
        ' The error number is captured first, because On Error GoTo 0 clears Err.
        errnum = Err.Number
        On Error GoTo 0
        ' Err() = 0 means the file exists
        If (errnum = 0) Then
            res = True
        End If
        DoesFileExist = res
    End Function

    ''' <summary>
    ''' Returns the file name without the path
    ''' </summary>
    ''' <param name="filespec"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetFileName(ByRef filespec As String) As String
        Dim I As Short
        Dim NL As Short
        NL = Len(filespec)
        GetFileName = ""
        For I = NL To 1 Step -1
            ' Scans backwards for "\" or ":", so "C:map.mxd" gives "map.mxd"; a bare name with
            ' neither gives "".
            If Mid(filespec, I, 1) Like "[\:]" Then
                GetFileName = Right(filespec, NL - I)
                Exit For
            End If
        Next I
    End Function

    Public Sub NukeDir(ByRef dirName As String)
        On Error GoTo Error_Handler
        Dim p As Object
        Dim DDrv As Object = Nothing
        Dim DirName1 As String
        Dim p1 As Short
        Dim drv As String
        ' The current drive and directory are changed for the whole process, so they are saved
        ' here and restored at the end.
        DDrv = CurDir() ' get the current drive and directory
        ' Any path containing "\\" is left untouched.
        p1 = InStr(dirName, "\\") ' make sure it's not a UNC name
        If p1 > 0 Then Exit Sub
        p1 = InStr(dirName, ":") ' look for drive spec
        If p1 > 0 Then
            ' Get drive spec
            drv = Left$(dirName, p1)
            ChDrive(drv)
            ' set current directory to the one passed in
            DirName1 = Right$(dirName, Len(dirName) - p1)
            ChDir(DirName1)
        Else
            DirName1 = dirName
            ChDir(DirName1)
        End If
        p = Dir("*.*")
        Do While p <> "" ' delete each file
            Kill(CStr(p))
            p = Dir()
        Loop
        Do
            ' find down' directories and automatically nuke
            p = Dir("*.*", FileAttribute.Directory)
            Do While p = "." Or p = ".." ' skip special name
                p = Dir()
            Loop
            If p = "" Then Exit Do 'done with sub directories
            ' A relative name is passed, which resolves against the current directory, since ChDir
            ' has just made this folder current.
            NukeDir(CStr(p)) ' nuke sub directory
        Loop
        '  Get out of DirName1 then remove it
        ChDir("..")
        RmDir(DirName1)
        '  change back to original drive and dir
        p1 = InStr(DDrv, ":") ' look for drive spec
        If p1 > 0 Then
            'If DDrv has drive spec change to it
            drv = Left$(DDrv, p1)
            DirName1 = Right$(DDrv, Len(DDrv) - p1)
            ChDrive(drv)
            ChDir(DirName1)
        End If
        Exit Sub
Error_Handler:
        Dim errNum As Integer = Err.Number
        Dim errDesc As String = Err.Description
        '  change back to original drive and dir, then pass the error on
        p1 = InStr(DDrv, ":")
        If p1 > 0 Then
            ChDrive(Left$(DDrv, p1))
            ChDir(Right$(DDrv, Len(DDrv) - p1))
        End If
        Err.Raise(errNum, , errDesc)
    End Sub

    Private Sub Class_Initialize_Renamed()
        ' ------------------------------------------------------------------
        ' initialize class
        ' ------------------------------------------------------------------
        ErrorCode = -1
        ErrorText = ""
    End Sub
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub

    ''' <summary>
    ''' Retrieves the file names in a specified directory based on attributes
    ''' </summary>
    ''' <param name="inPath"></param>
    ''' <param name="iType"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetAllFiles(ByRef inPath As String, ByRef iType As Short) As Collection

        Dim col As Collection = Nothing
        Dim sFileName As String

        col = New Collection

        ' inPath is ByRef, so the caller's variable also gains the trailing backslash.
        inPath = IIf(Right(inPath, 1) = "\", inPath, inPath & "\")

        sFileName = Dir(inPath, iType)

        On Error Resume Next

        While sFileName <> ""
            If sFileName <> "." And sFileName <> ".." Then
                ' Dir also returns ordinary files for most attributes, so an entry is kept only
                ' when every bit in iType is set; an iType of 0 keeps every entry.
                If (GetAttr(inPath & sFileName) And iType) = iType Then
                    col.Add(sFileName)
                End If
            End If
            sFileName = Dir()
        End While
        GetAllFiles = col
    End Function

End Class
End Namespace
