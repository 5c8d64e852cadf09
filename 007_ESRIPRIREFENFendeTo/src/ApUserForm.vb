' A dialog form built on ApForm gathers the user's input and passes it to an input processor. Init
' stores the parameter collection, program manager and processor, and sets the help topic, help
' file and title. BeforeDisplay and BeforeUnload are hooks that offer to list the form parameters
' in a message box. OK checks the output names and then runs the processor; Cancel clears the
' processor's error message. Both buttons hide the form rather than close it, so the caller reads
' bOk and bCancelled afterwards.
Imports ESRI.PRIREFEN.ApFramework
Public Class ApUserForm
    Inherits ApForm

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Dim lStartTicks = Now.Ticks()
        Try
            ' First, check outpout names
            Dim bOK As Boolean = pProcessor.OutputNamesOK(Me.TxtOutputs)
            ' If the output names fail the check, the form stays open so the user can correct
            ' them.
            If Not bOK Then Exit Sub

            ' Only a zero result from InputProcessor sets bOk to True; any other value sets it to
            ' False, and the form is hidden in both cases.
            Dim iProcessor As Integer = pProcessor.InputProcessor(Me)
            If iProcessor = 0 Then
                Me.bOk = True
                Me.Hide()
            Else
                Me.Hide()
                Me.bOk = False
            End If
        Catch ex As Exception
            ShowMsg(Me.GetType.ToString() & ", " & ex.ToString, MsgBoxStyle.OkOnly)
        End Try
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Try
            ' bCancelled lets the caller tell a user cancel apart from failed processing.
            pProcessor.sErrMsg = ""
            bOk = False
            bCancelled = True
            Me.Hide()
        Catch ex As Exception
            ShowMsg(Me.GetType.ToString() & ", " & ex.ToString, MsgBoxStyle.OkOnly)
        End Try
    End Sub

    Private Sub ApUserForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    End Sub

    Private Sub cmdHelp_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdHelp.Click
        Me.GetHelp(HelpFileName, sHelpTopic)
    End Sub

    Public Overrides Function BeforeDisplay(ByVal dFormParams As dCollection) As Boolean
        txtCust.Text = Now().ToString
        ' Hour gives 0 to 23, so a time of 11:59 selects AM and 12:00 selects PM; rbPM is then set
        ' to the opposite.
        If Hour(Now()) < 12 Then
            rbAM.Checked = True
        Else
            rbAM.Checked = False
        End If
        rbPM.Checked = Not rbAM.Checked
        Dim iResult As MsgBoxResult = MsgBox("BeforeDisplay" & vbCrLf & _
                                             "Show dFormParams?", MsgBoxStyle.OkCancel, Me.GetType.ToString)
        ' Cancelling the prompt skips the listing but still returns True.
        If iResult = vbCancel Then Return True

        Dim iCount As Integer = 0
        Dim sOut, sKey, sVal As String
        sOut = "dFormParams has " & dFormParams.Count & " items:"
        For Each sKey In dFormParams.ReturnKeys
            sVal = dFormParams.GetValue(sKey)
            iCount += 1
            ' Each entry reads like "1. key->value", numbered from 1 in the order ReturnKeys
            ' yields.
            sOut &= vbCrLf & iCount & ". " & sKey & "->" & sVal.ToString
        Next

        pApProgMgr.pUtils.ShowMsgBox(sOut)
        Return True
    End Function

    Public Overrides Function BeforeUnload(Optional ByVal dFormParams_unload As dCollection = Nothing) As Boolean
        ' I can use this to double check parameters
        Dim iResult As MsgBoxResult = MsgBox("BeforeUnload" & vbCrLf & _
                                     "Show dFormParams?", MsgBoxStyle.OkCancel, Me.GetType.ToString)
        If iResult = vbCancel Then Return True

        Dim iCount As Integer = 0
        Dim sOut, sKey, sVal As String
        ' This lists the stored dFormParams field, not the dFormParams_unload argument.
        sOut = "dFormParams has " & dFormParams.Count & " items:"
        For Each sKey In dFormParams.ReturnKeys
            sVal = dFormParams.GetValue(sKey)
            iCount += 1
            sOut &= vbCrLf & iCount & ". " & sKey & "->" & sVal.ToString
        Next

        pApProgMgr.pUtils.ShowMsgBox(sOut)
        Return True
    End Function

    Public Overrides Function Init(ByVal dUserFormParams As dCollection, _
                         ByVal pApProgMgrIn As ApProgworkMgr, _
                         ByVal pProcessorIn As ApInputProcessor) As Point
        dFormParams = dUserFormParams
        m_pProcessor = pProcessorIn
        m_pApProgMgr = pApProgMgrIn
        If Not (pApProgMgr Is Nothing) Then
            ' Logging happens only when a program manager is present and bit 4 of ProgDebugLevel
            ' is set.
            If (ProgDebugLevel And 4) = 4 Then
                write2Log(Me.GetType.ToString() & ", in Init()")
            End If
        End If
        sHelpTopic = dUserFormParams.GetValueString(ApConfigWork.K_HelpTopic)
        sHelpFileName = dUserFormParams.GetValueString(ApConfigWork.K_HelpFileName)
        Dim pPosition As New Point
        Dim sTitle As String = dUserFormParams.GetValueString(ApConfigWork.K_Title)
        ' An empty or missing title falls back to the default text.
        sTitle = IIf(sTitle = "", "Select input layers", sTitle)
        Me.Text = sTitle
        ' The returned Point is left at its default of (0, 0).
        Return pPosition
    End Function
End Class
