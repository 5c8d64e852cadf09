' A dialog form on the ApForm base that collects user input and passes it to an input processor
' supplied by the framework. Init stores the parameter collection, processor and program manager,
' then sets the help details and the window title. BeforeDisplay fills the text box with the
' current time, selects AM or PM, and can list the parameters. OK checks the output names and then
' runs the processor, while Cancel marks the form as cancelled. Both hide the form instead of
' closing it, so the caller can read bOk and bCancelled. Init must run before the buttons are
' used.
Imports ESRI.PRIREFEN.ApFramework

Partial Public Class ApUserForm
    Inherits ApForm

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Exits with the form still showing if the processor rejects the names in TxtOutputs.
    ''' Otherwise InputProcessor gets this form, and a return of zero counts as success.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Dim ms As Long
        ms = System.DateTime.Now.Ticks
        Try
            If Me.pProcessor.OutputNamesOK(Me.TxtOutputs) = False Then Exit Sub
            If pProcessor.InputProcessor(Me) = 0 Then
                bOk = True 'Will examine the value of bOK in the calling code so...
                Me.Hide()
            Else
                Me.Hide()
                bOk = False
            End If
        Catch ex As Exception
            ' On an exception the form stays open and bOk keeps its old value.
            ApConfigBasic.ShowMsg(Me.GetType.ToString & ", " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Clears the processor's error message so the caller sees no stale error. bCancelled tells a
    ''' user cancel apart from a processing failure, since both leave bOk False.
    ''' </summary>
    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Try
            pProcessor.sErrMsg = ""
            bOk = False
            bCancelled = True
            Me.Hide()
        Catch ex As Exception
            ApConfigBasic.ShowMsg(Me.GetType.ToString & ", " & ex.ToString)
        End Try
    End Sub

    Private Sub ApUserForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load


    End Sub

    Private Sub cmdHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdHelp.Click
        Me.GetHelp(Me.HelpFileName, Me.sHelpTopic)
    End Sub

    Public Overrides Function BeforeDisplay(ByVal dFormParams As ApFramework.dCollection) As Boolean
        Dim sRes As String
        Dim key As String
        Dim val As String
        Dim cnt As Integer
        Me.txtCust.Text = Date.Now.ToString
        ' Hour gives 0 to 23, so 11:59 selects AM and 12:00 selects PM.
        If Hour(Date.Now) < 12 Then
            rbAM.Checked = True
        Else
            rbAM.Checked = False
        End If
        rbPM.Checked = Not rbAM.Checked

        ' Entries are listed only when the user answers OK, numbered from 1 as "n. key->value".
        If MsgBox("BeforeDisplay" & vbCrLf & "Show dFormParams?", MsgBoxStyle.OkCancel, Me.GetType.ToString) = MsgBoxResult.Ok Then
            cnt = 0
            sRes = "dFormParams has " & dFormParams.Count & " items:"
            For Each key In dFormParams.ReturnKeys
                val = dFormParams.GetValue(key)
                cnt = cnt + 1
                sRes = sRes & vbCrLf & cnt & ". " & key & "->" & val.ToString
            Next
            Me.pApProgMgr.pUtils.ShowMsgBox(sRes)
        End If

        ' Always returns True, so display goes ahead.
        Return True
    End Function

    Public Overrides Function BeforeUnload(Optional ByVal dFormParams_unload As ApFramework.dCollection = Nothing) As Boolean
        Dim sRes As String
        Dim key As String
        Dim val As String
        Dim cnt As Integer

        ' Lists the dFormParams collection stored by Init in the same format as BeforeDisplay.
        If MsgBox("BeforeUnload" & vbCrLf & "Show dFormParams?", MsgBoxStyle.OkCancel, Me.GetType.ToString) = MsgBoxResult.Ok Then
            cnt = 0
            sRes = "dFormParams has " & dFormParams.Count & " items:"
            For Each key In dFormParams.ReturnKeys
                val = dFormParams.GetValue(key)
                cnt = cnt + 1
                sRes = sRes & vbCrLf & cnt & ". " & key & "->" & val.ToString
            Next
            Me.pApProgMgr.pUtils.ShowMsgBox(sRes)
        End If

        Return True
    End Function

    Public Overrides Function Init(ByVal dUserFormParams As ApFramework.dCollection, ByVal pApProgMgrIn As ApFramework.ApProgworkMgr, ByVal pProcessorIn As ApFramework.ApInputProcessor) As System.Drawing.Point
        dFormParams = dUserFormParams
        m_pProcessor = pProcessorIn
        m_pApProgMgr = pApProgMgrIn
        ' Bit value 4 of the debug level turns on tracing, so level 5 logs and level 3 does not.
        If pApProgMgr IsNot Nothing AndAlso (ApConfigBasic.ProgDebugLevel And 4) = 4 Then ApConfigBasic.write2Log(Me.GetType.ToString & ", in Init()")

        'Retreive the Help parameters from dFormParams and sets defaults if necessary
        sHelpTopic = dUserFormParams.GetValueString(ApConfigWork.K_HelpTopic)
        sHelpFileName = dUserFormParams.GetValueString(ApConfigWork.K_HelpFileName)
        Dim pnt As New System.Drawing.Point
        Dim sTitle As String
        sTitle = dUserFormParams.GetValueString(ApConfigWork.K_Title)
        ' An empty or missing title falls back to the default caption.
        sTitle = IIf(sTitle = "", "Select input layers", sTitle)
        Me.Text = sTitle

        ' The returned Point is never set, so it stays at (0,0).
        Return pnt

    End Function

End Class
