' Dialog that takes a minimum drainage area for sink prescreening and passes the form to the input
' processor. Init must run first: it stores the parameter collection, the processor and the
' program manager, and it sets the help topic and the title. OK checks the area and the output
' names, then calls the processor. The bOk and bCancelled flags set by OK and Cancel, along with
' the hidden form, tell the caller the outcome.
Imports System.Windows.Forms
Imports ESRI.PRIREFEN.ApFramework
Public Class FormSinkPrescreening
    Inherits ApForm

    Private Sub cmdOK_Click(sender As Object, e As EventArgs) Handles cmdOK.Click
        Dim lTime0, lTime1 As Long
        lTime0 = Now.Ticks
        Try
            ' Non-numeric text, including an empty box, is rejected here, before the comparison
            ' below relies on implicit string-to-number conversion.
            If Not IsNumeric(txtPrescreenArea.Text) Then
                MsgBox("Please enter a positive number for the Minimum Drainage Area", MsgBoxStyle.OkOnly, "Sink Prescreening")
                bOk = False
                Exit Sub

            End If
            ' Only negative values fail, so 0 is accepted; for example "-2" converts to -2 and
            ' shows the message.
            If txtPrescreenArea.Text < 0 Then
                MsgBox("Please enter a positive number for the Minimum Drainage Area", MsgBoxStyle.OkOnly, "Sink Prescreening")
                bOk = False
                Exit Sub

            End If
            ' Returning here leaves bOk untouched and the form open, so the user can correct the
            ' output names.
            If Not pProcessor.OutputNamesOK(TxtOutputs) Then
                Exit Sub
            End If
            ' The processor returns zero on success, and only then is the dialog hidden with bOk
            ' True.
            If pProcessor.InputProcessor(Me) = 0 Then
                bOk = True
                bCancelled = False
                Me.Hide()
            Else
                bOk = False
            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg(Me.GetType.ToString + ", " + ex.ToString, MsgBoxStyle.OkOnly, "", False, -1L)
        End Try
    End Sub
    Private Sub cmdCancel_Click(sender As Object, e As EventArgs) Handles cmdCancel.Click
        Try
            pProcessor.sErrMsg = ""
            bOk = False
            bCancelled = True
            Me.Hide()
        Catch ex As Exception
            ApConfigBasic.ShowMsg(Me.GetType.ToString + ", " + ex.ToString, MsgBoxStyle.OkOnly, "", False, -1L)
        End Try
    End Sub

    Private Sub cmdHelp_Click(sender As Object, e As EventArgs) Handles cmdHelp.Click
        GetHelp(HelpFileName, sHelpTopic)
    End Sub

    Public Overrides Function BeforeDisplay(dFormParams As dCollection) As Boolean
        Return True
    End Function

    Public Overrides Function BeforeUnload(Optional dFormParams_unload As dCollection = Nothing) As Boolean
        Return False
    End Function

    Public Overrides Function Init(dUserFormParams As dCollection, pApProgMgrIn As ApProgworkMgr, pProcessorIn As ApInputProcessor) As System.Drawing.Point
        dFormParams = dUserFormParams
        m_pProcessor = pProcessorIn
        m_pApProgMgr = pApProgMgrIn

        If Not pApProgMgr Is Nothing Then
            ' Logs only when the 4 bit is set in the debug level: a level of 5 or 12 logs, but 3
            ' does not.
            If (ApConfigBasic.ProgDebugLevel And 4) = 4 Then
                ApConfigBasic.write2Log(Me.GetType.ToString + ", in Init()")
            End If
        End If
        sHelpTopic = dUserFormParams.GetValueString(ApConfigWork.K_HelpTopic, "")
        sHelpFileName = dUserFormParams.GetValueString(ApConfigWork.K_HelpFileName, "")
        Dim pPoint As System.Drawing.Point
        Dim sTitle As String
        'form title
        sTitle = dUserFormParams.GetValueString(ApConfigWork.K_Title, "")
        ' An empty or missing title falls back to the default text.
        sTitle = IIf(sTitle = "", "Select input layers", sTitle)
        Me.Text = sTitle

        ' pPoint is never assigned, so the default Point (0,0) is returned.
        Return pPoint
    End Function

    Private Sub FormSinkPrescreening_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Starting as cancelled means a dialog closed without OK reads as cancelled.
        bCancelled = True
    End Sub
End Class
