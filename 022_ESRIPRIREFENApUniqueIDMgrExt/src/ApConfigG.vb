Imports System.IO
Imports System.Windows.Forms
Imports System.Reflection
Imports System.Runtime.InteropServices

''' <summary>
''' support configuration elements for all untility project
''' </summary>
Public Class ApConfigG
    Inherits ApConfigBasic
    Public Const HELP_PARTIALKEY As Long = 261
    ''' <summary> display help info on how to use windows help.</summary>
    Public Const HELP_HELPONHELP As Integer = 4
    ' Quit windows help.
    Public Const HELP_QUIT As Integer = 2
    Public Const HELP_INDEX As Integer = 3

    ' when call the API, the string must be passed ByRef

    Declare Function HtmlHelp Lib "hhctrl.ocx" Alias "HtmlHelpA" _
          (ByVal hwndCaller As IntPtr, _
           <MarshalAs(UnmanagedType.VBByRefStr)> ByRef pszFile As String, _
           ByVal uCommand As Integer, _
           ByVal dwData As Integer) As Integer
    ''' <summary>
    ''' show message in the Console or MsgBox depend.
    ''' </summary>
    Public Shared Function ShowMessage( _
       ByVal sMsg As String, _
       Optional ByVal sTitle As String = "", _
       Optional ByVal buttons As System.Windows.Forms.MessageBoxButtons = System.Windows.Forms.MessageBoxButtons.OK, _
       Optional ByVal icon As System.Windows.Forms.MessageBoxIcon = System.Windows.Forms.MessageBoxIcon.None, _
       Optional ByVal defaultButton As System.Windows.Forms.MessageBoxDefaultButton = System.Windows.Forms.MessageBoxDefaultButton.Button1, _
       Optional ByVal options As System.Windows.Forms.MessageBoxOptions = CType(0, System.Windows.Forms.MessageBoxOptions), _
       Optional ByVal bAddTime As Boolean = False, _
       Optional ByVal nTime As Long = -1 _
                  ) As System.Windows.Forms.DialogResult
        Dim r As System.Windows.Forms.DialogResult
        Dim tCurrent As Date = Date.Now
        Dim nNow As Long = tCurrent.Ticks
        Try
            If bSilent = False Then
                If bAddTime Then
                    sMsg = sMsg + " @" & Date.Now
                End If
                If nTime > 0 Then
                    Dim tNow As Date = Date.Now
                    sMsg = sMsg + " ds=" & CStr((tNow.Ticks - nTime) / (10 ^ 7)) & "s"
                End If

                If sTitle <> "" Then
                    r = System.Windows.Forms.MessageBox.Show(sMsg, sTitle, buttons, icon, defaultButton, options)
                Else
                    sTitle = System.Reflection.Assembly.GetExecutingAssembly.Location + ", " + _
                        System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString
                    r = System.Windows.Forms.MessageBox.Show(sMsg, sTitle, buttons, icon, defaultButton, options)
                End If
            Else
                ' write to the log
                write2Log(sMsg, True)
            End If
        Catch ex As Exception
        End Try
        Return r
    End Function

    ''' <summary>
    ''' Call windows.html Help to open help file, search keywords in help file
    ''' </summary>
    ''' <param name="sHelpFileName">full path file name</param>
    ''' <param name="sHelpTopic">keywords, or html file within CHM file</param>
    ''' <param name="hwnd">usually this.Handel would work.if 0 , global screen</param>
    ''' <param name="sOtherParams">doesn't used</param>
    ''' <returns>negative number means error, otherwise success</returns>
    Public Shared Function OpenHelp(ByVal sHelpFileName As String, _
                                    ByVal sHelpTopic As String, _
                                    ByVal hwnd As Long, _
                                    ByVal sOtherParams As String) As Long
        Dim nret As Long = -9999
        If sHelpFileName <> "" Then
            If InStr(UCase(sHelpFileName), ".CHM") > 0 Then
                If Trim(sHelpTopic) <> "" Then
                    If Not sHelpTopic.ToLower.EndsWith(".htm") Then
                        sHelpTopic += ".htm"
                    End If
                    nret = HtmlHelp(0, sHelpFileName & "::/" & sHelpTopic, 0, 0)
                Else
                    nret = HtmlHelp(0, sHelpFileName, 0, 0)
                End If
            ElseIf InStr(UCase(sHelpFileName), ".HLP") > 0 Then
                nret = WinHelpSearch(hwnd, sHelpFileName, HELP_PARTIALKEY, sHelpTopic)
            Else
                nret = ShellExecute(hwnd, "open", sHelpFileName, vbNullString, vbNullString, 1)
            End If
        Else
            MsgBox(sHelpTopic)
        End If
        Return nret
    End Function

    ''' <summary>
    ''' combobox can't use SelectedText=str method directly, if str haven't
    ''' existed in the list, it won't work. So firstly, try2find it.
    ''' </summary>
    ''' <param name="cboBox">pointer to the combobox content</param>
    ''' <param name="sText">text you want to set</param>
    ''' <param name="bCaseSensitive">searching</param>
    ''' <param name="bAdd">if not find, whether you want auto add new to the list</param>
    ''' <returns>negative if can't do anything</returns>
    Public Shared Function CboSetText(ByVal cboBox As System.Windows.Forms.ComboBox, _
                                      ByVal sText As String, _
                                      Optional ByVal bCaseSensitive As Boolean = False, _
                                      Optional ByVal bAdd As Boolean = False) As Integer
        Dim nNow As Long = Date.Now.Ticks
        Dim n, i As Integer, iSelectedIndex As Integer
        Dim sTemp As String
        Dim bFind As Boolean = False
        Dim nRet As Integer
        Dim s As String

        Try
            If bCaseSensitive = False Then
                sTemp = UCase(sText).Trim
            Else
                sTemp = sText.Trim
            End If

            n = cboBox.Items.Count()
            bFind = False

            If n = 0 Then
                If bAdd Then
                    cboBox.Items.Add(sText)
                    cboBox.SelectedIndex = cboBox.Items.Count - 1
                    nRet = -1
                Else
                    nRet = -2
                End If
            Else ' now search it
                For i = 0 To n - 1
                    s = CStr(cboBox.Items(i)).Trim
                    If Not bCaseSensitive Then
                        s = UCase(s)
                    End If
                    If s.Equals(sTemp) Then
                        iSelectedIndex = i
                        bFind = True
                        Exit For
                    End If
                Next i

                If bFind Then
                    cboBox.SelectedIndex = iSelectedIndex ' just set, then stop
                    nRet = iSelectedIndex
                ElseIf bAdd Then	' add it to end
                    cboBox.Items.Add(sText)
                    cboBox.SelectedIndex = cboBox.Items.Count - 1
                    nRet = -1
                Else
                    cboBox.SelectedIndex = 0
                    nRet = -2
                End If
            End If
        Catch ex As Exception
            nRet = -3
        End Try
        Return nRet
    End Function

    ''' <summary>
    ''' create a container for oForm , and then recursively get it's 
    ''' children which doesn't have children
    ''' </summary>
    Public Shared Function GetFormControls(ByVal oForm As Form) As ArrayList
        Dim nNow As Long = Date.Now.Ticks
        Dim arList As New ArrayList
        ' recursively get all controls of the form
        Try
            Dim item As Control
            For Each item In oForm.Controls
                GetControls(item, arList)
            Next

        Catch ex As Exception
        Finally
            If (ProgDebugLevel And 4) = 4 Then
                write2Log("GetFormControls:", True, nNow)
            End If
        End Try
        Return arList
    End Function

    ''' <summary>
    ''' Get a control by given name
    ''' </summary>
    Public Shared Function GetControlByName(ByVal cContainner As Control, ByVal sName As String) As Control
        Dim cFound As Control = Nothing
        Dim arContainer As New ArrayList
        Dim cTemp As Control = Nothing
        Try
            GetControls(cContainner, arContainer)
            sName = sName.ToLower

            For Each cTemp In arContainer
                If cTemp.Name.ToLower = sName Then
                    cFound = cTemp
                    Exit For
                End If
            Next
            If cFound Is Nothing Then
                Dim arFound() As Control = cContainner.Controls.Find(sName, True)
                If arFound.Length > 0 Then cFound = arFound(0)
            End If
        Catch ex As Exception
            cFound = Nothing
        End Try
        Return cFound
    End Function
    ''' <summary>
    '''  get All controls, include userControls to contains final controls and stored them
    ''' in an ArrayList, by reference, it won't return any value
    ''' </summary>
    Public Shared Sub GetControls(ByVal cContainer As Control, ByVal arList As ArrayList)
        Dim item As Control
        If Not cContainer.Controls Is Nothing Then
            If cContainer.Controls.Count > 0 Then
                For Each item In cContainer.Controls
                    If item.Controls.Count > 0 Then
                        ' recursively get children
                        GetControls(item, arList)
                    Else
                        'add control to ArrayList
                        arList.Add(item)
                    End If
                Next
            Else
                'add control to ArrayList
                arList.Add(cContainer)
            End If
        End If

    End Sub

    ' save a data file
    Public Shared Function SaveToSoap(ByVal sPath As String, ByVal o As Object) As Boolean
        Dim ostream As FileStream = Nothing
        Try
            ostream = New FileStream(sPath, FileMode.Create)
            Dim formatter As System.Runtime.Serialization.Formatters.Soap.SoapFormatter
            formatter = New System.Runtime.Serialization.Formatters.Soap.SoapFormatter(Nothing, _
                New System.Runtime.Serialization.StreamingContext(System.Runtime.Serialization.StreamingContextStates.File))
            formatter.Serialize(ostream, o)
            ostream.Close()
            ostream = Nothing
            Return True
        Catch ex As Exception
            Return False
        Finally
            If ostream IsNot Nothing Then ostream.Close()
        End Try
    End Function

    ''' <summary>
    ''' load data from a saveFile
    ''' </summary>
    Public Shared Function loadFromSoap(ByVal sPath As String) As Object
        Dim istream As FileStream = Nothing
        Try
            istream = New FileStream(sPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)

            Dim formatter As System.Runtime.Serialization.Formatters.Soap.SoapFormatter
            formatter = New System.Runtime.Serialization.Formatters.Soap.SoapFormatter(Nothing, _
                            New System.Runtime.Serialization.StreamingContext(System.Runtime.Serialization.StreamingContextStates.File))
            'Load object of entire class from file  
            Dim oTemp As Object = formatter.Deserialize(istream)

            istream.Close()
            Return oTemp
        Catch ex As Exception
            Return Nothing
        Finally
            If istream IsNot Nothing Then istream.Close()
        End Try

    End Function

    ''' <summary>
    ''' Load all members for enum into a combox without the ability to validate index
    ''' </summary>
    ''' <param name="cboList">Combobox to add to.</param>
    ''' <param name="Source">System.Type of enum to enumerate</param>
    ''' <param name="SelectedIndex">If >=0 will select this item in combo. Default = 0</param>
    ''' <param name="bClearAll">If true will empty combo before loading Default = True</param> 
    ''' <returns>Returns number of items added. If negatiive loaded did not run.</returns>
    ''' <remarks>Just use this function and pass them an enum. Define an enum for the controls choices. </remarks>
    Public Shared Function LoadEnumToCombo(ByVal cboList As ComboBox, _
                                  ByVal Source As System.Type, _
                                  Optional ByVal SelectedIndex As Integer = 0, _
                                  Optional ByVal bClearAll As Boolean = True) As Integer
        Dim nCount As Integer = 0
        Try
            ' EnumsGet is in our classlib to get enums 
            Dim SS As System.Array = Nothing
            Dim AA As System.Array = Nothing
            nCount = EnumsGet(Source, SS, AA)
            If bClearAll Then cboList.Items.Clear()
            Dim sCurr As String, i As Integer, nCurr As Integer
            For i = 0 To nCount - 1
                sCurr = CStr(SS(i))
                nCurr = CInt(AA(i))
                cboList.Items.Add(sCurr)
            Next
            If SelectedIndex >= 0 And cboList.Items.Count > 0 Then cboList.SelectedIndex = SelectedIndex
        Catch ex As Exception
            nCount = -1
        End Try

        Return nCount
    End Function

End Class
