' Shared Windows Forms helpers for showing messages or logging them when silent, opening help
' files by their extension, matching or adding ComboBox entries, flattening a control tree, SOAP
' file persistence, and loading enum names into a ComboBox. GetControls does the recursive walk
' that both GetFormControls and GetControlByName rely on. ApConfigXML extends ApConfigG with
' string keys for menu items and XML nodes. Its InitConfig sets the debug level and opens the log
' only while no log is open. The helpers read the shared flags bSilent, ProgDebugLevel and
' LogFileOpened rather than taking them as arguments.
Imports System.IO
Imports System.Collections
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Runtime.Serialization.Formatters.Soap
Imports System.Runtime.Serialization
Imports System.Reflection
Imports System.Windows.Forms
Imports System.Drawing
Namespace Global.ESRI.PRIREFEN.ApFramework

Public Class ApConfigG
    Inherits ApConfigBasic
    ''' <summary>
    ''' Passed to WinHelpSearch when OpenHelp handles a .hlp file, so the topic is matched as a
    ''' partial keyword.
    ''' </summary>
    Public Const HELP_PARTIALKEY = &H105&
    'Html Help API constants
    Public Const HELP_HELPONHELP = 4
    Public Const HELP_QUIT = 2
    Public Const HELP_INDEX = 3

    ''' <summary>
    ''' ANSI entry point of the HTML Help control; OpenHelp always calls it with a null owner,
    ''' command 0 (display topic) and data 0.
    ''' </summary>
    Declare Function HtmlHelp Lib "hhctrl.ocx" Alias "HtmlHelpA" (ByVal hwndCaller As IntPtr, ByVal pszFile As String, ByVal uCommand As Integer, ByVal dwData As Integer) As Integer

    ''' <summary>
    ''' Returns the button the user pressed when not silent; in silent mode, or if anything throws,
    ''' it falls through and returns the default DialogResult value, None.
    ''' </summary>
    Public Shared Function ShowMessage(ByVal sMsg As String,
                                       Optional ByVal sTitle As String = "",
                                       Optional ByVal buttons As MessageBoxButtons = MessageBoxButtons.OK,
                                       Optional ByVal icon As MessageBoxIcon = MessageBoxIcon.None,
                                       Optional ByVal defaultButton As MessageBoxDefaultButton = MessageBoxDefaultButton.Button1,
                                       Optional ByVal options As Windows.Forms.MessageBoxOptions = CType(0, MessageBoxOptions),
                                       Optional ByVal bAddTime As Boolean = False,
                                       Optional ByVal nTime As Long = -1) As DialogResult
        Try
            If Not bSilent Then
                If bAddTime Then
                    ' The time suffix is built before the silent check, so it reaches the log as
                    ' well.
                    sMsg = sMsg & " @" & Date.Now
                End If
                If nTime > 0 Then
                    Dim t1 As Date = Date.Now
                    ' nTime is an earlier Date.Ticks reading; ticks are 100 ns, so dividing by
                    ' 10^7 gives seconds, e.g. a start 25,000,000 ticks ago appends " ds=2.5s".
                    sMsg = sMsg & " ds=" & CStr((t1.Ticks - nTime) / 10 ^ 7) & "s"
                End If
                If sTitle = "" Then
                    ' An empty title is replaced by the executing assembly's path and version.
                    sTitle = Assembly.GetExecutingAssembly().Location & ", " & Assembly.GetExecutingAssembly().GetName.Version.ToString
                End If
                Return MessageBox.Show(sMsg, sTitle, buttons, icon, defaultButton, options)
            Else
                ' Silent mode logs the message, including any time suffixes, instead of showing a
                ' dialog.
                write2Log(sMsg)
            End If
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Chooses the viewer from an extension found anywhere in the name, case-insensitively; ".CHM"
    ''' is tested first, so a name containing both extensions goes to HtmlHelp.
    ''' </summary>
    Public Shared Function OpenHelp(ByVal sHelpFileName As String, ByVal sHelpTopic As String, ByVal hwnd As Long, ByVal sOtherParams As String) As Long
        OpenHelp = -9999
        Dim sFullFileName As String
        If sHelpFileName <> "" Then
            If InStr(UCase(sHelpFileName), ".CHM") > 0 Then 'open “New World” Help 2.0 CHM file
                If Trim(sHelpTopic) <> "" Then
                    ' A topic without ".htm" gets it appended, e.g. "intro" with "app.chm" becomes
                    ' "app.chm::/intro.htm".
                    If Not sHelpTopic.ToLower.EndsWith(".htm") Then
                        sHelpTopic = sHelpTopic & ".htm"
                    End If
                    sFullFileName = sHelpFileName & "::/" & sHelpTopic
                    OpenHelp = HtmlHelp(0, sFullFileName, 0, 0)
                Else
                    OpenHelp = HtmlHelp(0, sHelpFileName, 0, 0)
                End If

            ElseIf InStr(UCase(sHelpFileName), ".HLP") > 0 Then
                ' .hlp files go to WinHelpSearch with a partial-key lookup on the topic text.
                OpenHelp = WinHelpSearch(hwnd, sHelpFileName, HELP_PARTIALKEY, sHelpTopic)
            Else
                ' Any other file is opened by its associated application through ShellExecute.
                OpenHelp = ShellExecute(hwnd, "open", sHelpFileName, vbNullString, vbNullString, SW_SHOWNORMAL)
            End If
        Else
            ' With no file name, the topic text is shown in a message box and the result stays
            ' -9999.
            MsgBox(sHelpTopic)
        End If
    End Function


    ''' <summary>
    ''' Find and select the target value of the ComboBox
    ''' </summary>
    ''' <param name="cboBox">Reference of the control</param>
    ''' <param name="sText">search text</param>
    ''' <param name="bCaseSensitive">Case sensitive flag</param>
    ''' <param name="bAdd">Add string if it doesn't exist</param>
    ''' <returns>>-1 if add, >=0 index if matched, -2 no match, -3 error</returns>
    Public Shared Function CboSetText(ByRef cboBox As ComboBox, ByVal sText As String, Optional ByVal bCaseSensitive As Boolean = False, Optional ByVal bAdd As Boolean = False) As Integer
        ' Matching trims both sides, but an added entry keeps sText exactly as passed, untrimmed.
        Dim i, iLen, iMatchedIdx As Integer
        Dim sTarget As String
        Dim bMatched As Boolean = False
        Dim sItem As String

        Try
            If bCaseSensitive = False Then
                sTarget = UCase(sText).Trim
            Else
                sTarget = sText.Trim
            End If
            iLen = cboBox.Items.Count
            bMatched = False
            If iLen = 0 Then
                If bAdd Then
                    cboBox.Items.Add(sText)
                    cboBox.SelectedIndex = cboBox.Items.Count - 1
                    CboSetText = -1
                Else
                    CboSetText = -2
                End If
            Else

                ' The first match wins, so with duplicates the lowest index is selected and
                ' returned.
                For i = 0 To iLen - 1
                    ' An item that CStr cannot convert throws, and the method then returns -3.
                    sItem = CStr(cboBox.Items(i)).Trim
                    If bCaseSensitive = False Then
                        sItem = UCase(sItem)
                    End If
                    If sItem.Equals(sTarget) Then
                        iMatchedIdx = i
                        bMatched = True
                        Exit For
                    End If
                Next i


                If bMatched Then
                    cboBox.SelectedIndex = iMatchedIdx
                    CboSetText = iMatchedIdx
                Else
                    If bAdd Then
                        cboBox.Items.Add(sText)
                        cboBox.SelectedIndex = cboBox.Items.Count - 1
                        CboSetText = -1

                    Else
                        ' With no match and no add, the first item is selected anyway. Example:
                        ' items "A","B" with sText " c " selects "A" and returns -2.
                        cboBox.SelectedIndex = 0
                        CboSetText = -2
                    End If
                End If
            End If

        Catch ex As Exception
            ' Also covers a null combo box or null sText, which throw before any selection change.
            CboSetText = -3
        End Try
    End Function


    ''' <summary>
    ''' Get all controls in the form!
    ''' </summary>
    Public Shared Function GetFormControls(ByVal oForm As Form) As ArrayList
        ' Start ticks let write2Log report elapsed time when debug bit 4 is set.
        Dim lT As Long = Date.Now.Ticks
        Dim arControls As New ArrayList
        Try
            ' Each top-level control goes through GetControls; a childless one is added by its
            ' else branch.
            For Each frmControl As Control In oForm.Controls
                ' Call a routine that will test for children.
                GetControls(frmControl, arControls)
            Next
        Catch ex As Exception
        Finally
            If (ProgDebugLevel And 4) = 4 Then write2Log("GetFormControls:", , lT)
        End Try
        Return arControls

    End Function
    ''' <summary>
    ''' Adds only leaf controls; a container with children is recursed into but not added itself.
    ''' Example: a Panel holding two Buttons contributes the two Buttons, not the Panel.
    ''' </summary>
    Public Shared Sub GetControls(ByVal cContainer As Control, ByVal arList As ArrayList)
        'loop through each control on the container 
        Dim cFrmControl As Control
        If Not cContainer.Controls Is Nothing Then
            If cContainer.Controls.Count > 0 Then
                For Each cFrmControl In cContainer.Controls
                    ' if this is a container, loop through it again, recursively.
                    If cFrmControl.Controls.Count > 0 Then
                        GetControls(cFrmControl, arList)
                    Else
                        'otherwise add the control to the array list.
                        arList.Add(cFrmControl)
                    End If
                Next cFrmControl
            Else
                'otherwise add the control to the array list.
                arList.Add(cContainer)
            End If '(cContainer.Controls.Count > 0) Then
        End If '(Not cContainer.Controls Is Nothing) Then
    End Sub

    Public Shared Function SaveToSoap(ByVal sPath As String, ByVal o As Object) As Boolean
        Dim fs As FileStream = Nothing
        ' Open a file and serialize the object into it in SOAP format.
        Try
            ' FileMode.Create truncates an existing file, so a failed serialize can leave a
            ' partial file and return False.
            fs = New FileStream(sPath, FileMode.Create)
            Dim formatter As New SoapFormatter(Nothing, New StreamingContext(StreamingContextStates.File))
            formatter.Serialize(fs, o)
            fs.Close()
            ' Clearing fs keeps the Finally block from closing the stream a second time.
            fs = Nothing
            SaveToSoap = True
        Catch ex As Exception
            SaveToSoap = False
        Finally
            If fs IsNot Nothing Then fs.Close()
        End Try


    End Function
    ''' <summary>
    ''' Returns Nothing on any open or deserialize failure, so callers cannot tell a missing file
    ''' from bad content.
    ''' </summary>
    Public Shared Function loadFromSoap(ByVal sPath As String) As Object
        Dim fs As FileStream = Nothing
        ' Open a file and deserialize the object from it in SOAP format.
        Try
            ' FileShare.ReadWrite lets the file be read while another process still has it open
            ' for writing.
            fs = New FileStream(sPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Dim formatter As New SoapFormatter(Nothing, New StreamingContext(StreamingContextStates.File))
            loadFromSoap = formatter.Deserialize(fs)
            fs.Close()

        Catch ex As Exception
            loadFromSoap = Nothing
        Finally
            If fs IsNot Nothing Then fs.Close()
        End Try


    End Function
    ''' <summary>
    ''' Load Enumerator as string values into a ComboBox Control
    ''' </summary>
    ''' <param name="cboList">ComboBox to be loaded</param>
    ''' <param name="Source">Enumerator to be loaded from</param>
    ''' <param name="SelectedIndex">Preset selected index, default to 0, if <0 unchanged</param>
    ''' <returns>-1 if failed, otherwise 0.</returns>
    ''' <history>7/22/09 clean up</history>
    Public Shared Function LoadEnumToCombo(ByVal cboList As ComboBox, ByVal Source As Type, Optional ByVal SelectedIndex As Integer = 0, Optional ByVal bClearAll As Boolean = True) As Integer

        Try
            Dim values As Array = Nothing
            Dim names As Array = Nothing
            Dim iNumVals, iCurrLoop As Integer
            Dim sName As String
            Dim iValue As Integer
            LoadEnumToCombo = 0
            ' EnumsGet fills the names and values arrays and returns how many entries there are;
            ' only the names are added to the list.
            iNumVals = EnumsGet(Source, names, values)
            If bClearAll Then
                cboList.Items.Clear()
            End If
            For iCurrLoop = 0 To iNumVals - 1
                sName = CType(names(iCurrLoop), String)
                iValue = CType(values(iCurrLoop), Integer)
                cboList.Items.Add(sName)
            Next
            ' A preset index past the end makes the assignment throw, giving -1 after the items
            ' are already loaded.
            If SelectedIndex >= 0 And cboList.Items.Count > 0 Then
                cboList.SelectedIndex = SelectedIndex
            End If
        Catch ex As Exception
            LoadEnumToCombo = -1
        End Try

    End Function


    ''' <summary>
    ''' Return object by name
    ''' </summary>
    ''' <param name="cContainner">Container</param>
    ''' <param name="sName">Object Name in lower-case</param>
    ''' <returns>null when not found; otherwise return object</returns>
    Public Shared Function GetControlByName(ByVal cContainner As Control, ByVal sName As String) As Control
        GetControlByName = Nothing
        Dim arCtrls As New ArrayList
        Dim cResult As Control = Nothing
        Try
            ' GetControls yields only leaf controls, so this case-insensitive pass can never match
            ' a container that has children.
            GetControls(cContainner, arCtrls)
            sName = sName.ToLower
            For Each f As Control In arCtrls
                If f.Name.ToLower = sName Then
                    Return f
                End If
            Next
            ' The fallback Controls.Find searches the whole tree, including containers, so a named
            ' Panel is still found here.
            Dim arFound() As Control = cContainner.Controls.Find(sName, True)
            If arFound.Length > 0 Then Return arFound(0)
        Catch ex As Exception
            Return Nothing
        End Try

    End Function
End Class

Public Class ApConfigXML
    Inherits ApConfigG
    Public Const LastURL As String = "LastURL"
    Public Const K_NodeNameLayer As String = "ApLayer"
    Public Const K_NodeNameLayers As String = "ApLayers"

    Public Const BandAddEdit As String = "Add/Edit"
    Public Const MenuItem_Add As String = "Add"
    Public Const MenuItem_Edit As String = "Edit"
    ''' <summary>
    ''' Shares the value "InsertNode" with MenuItem_InsertNode, so code comparing menu names sees
    ''' both as one item.
    ''' </summary>
    Public Const MeunItem_Insert As String = "InsertNode"
    Public Const MenuItem_Delete As String = "Delete"
    Public Const MenuItem_EditAttributes As String = "EditAttributes"
    Public Const MenuItem_EditText As String = "EditText"
    Public Const MenuItem_InsertNode As String = "InsertNode"
    Public Const MenuItem_ShowText As String = "ShowText"
    Public Const MenuItem_ToLower As String = "ToLower"
    Public Const MenuItem_ToUpper As String = "ToUpper"
    Public Const MenuItem_CopyOrg As String = "CopyX"
    Public Const MenuItem_PasteOrg As String = "PasteX"
    Public Const MenuItem_Copy As String = "Copy"
    Public Const MenuItem_Paste As String = "Paste"
    Public Const MenuItem_SaveToFile As String = "SaveToFile"
    Public Const MenuItem_CopyNameValue As String = "CopyNameValue"

    Public Const K_Name As String = "Name"
    Public Const K_TagName As String = "TagName"
    Public Const K_Alias As String = "AliasName"
    Public Const K_Desc As String = "Desc"
    Public Const K_S As String = "/"
    ''' <summary>
    ''' isDirty is shared by every instance, while sLastLocation is kept per instance.
    ''' </summary>
    Public Shared isDirty As Boolean
    Public sLastLocation As String

    'debug mode:2: messages, 4: trace thru; 8:display progressbar; 16:display debug info

    Private Shared mInitiated As Boolean = False
    Private Shared WithEvents pDoc As New System.Drawing.Printing.PrintDocument

    Private Shared pBM As Bitmap

    Public Shared Property Initiated() As Boolean
        Get
            Return mInitiated
        End Get
        Set(ByVal value As Boolean)
            mInitiated = value
        End Set
    End Property

    ''' <summary>
    ''' A second call after the log is open changes nothing, not even the debug level. A call with
    ''' iDebug 0 opens no log, so a later call can still set the level.
    ''' </summary>
    Public Shared Function InitConfig(ByVal iDebug As Integer, Optional ByVal LogFileHD As String = "AP", Optional ByVal sPath As String = "") As Boolean
        InitConfig = True
        Try
            If Not LogFileOpened Then
                ProgDebugLevel = iDebug
                If ProgDebugLevel > 0 Then
                    ' A log is opened only when the debug level is positive, using the given file
                    ' prefix and path.
                    ApConfigBasic.OpenLogFile(LogFileHD, sPath, , 14)
                    write2Log("ProgDebugLevel=" & CStr(iDebug))
                End If

            End If
        Catch ex As Exception
            ' False is returned only when opening or writing the log throws.
            InitConfig = False
        End Try

    End Function

End Class
End Namespace
