' Dialog that passes its inputs to the input processor given in Init and reports the outcome
' through the inherited bOk and bCancelled flags. Init must run first: it stores the parameter
' collection, processor and manager, and sets the help topic, help file and title. OK checks
' output names, then runs the processor on the form and hides the form only when that returns 0.
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.WshpTools
Imports System.Windows.Forms


Public class FormAssignStreamSlope
    Inherits ApForm
    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Dim lStartTime As Long
        lStartTime = Now.Ticks

        Try
            ' Bad output names leave the flags untouched and keep the form open for correction.
            If pProcessor.OutputNamesOK(TxtOutputs) = False Then
                Return

            End If

            If pProcessor.InputProcessor(Me) = 0 Then
                bOk = True
                bCancelled = False
                Me.Hide()
            Else
                bOk = False
            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg(Me.GetType.ToString & ", " & ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Clears the processor's error message so a cancelled run carries no stale error.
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

    Private Sub cmdHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdHelp.Click

        GetHelp(HelpFileName, sHelpTopic)

    End Sub

    Public Overrides Function BeforeDisplay(ByVal dFormParams As dCollection) As Boolean

        Return True

    End Function


    Public Overrides Function BeforeUnload(Optional ByVal dFormParams_unload As dCollection = Nothing) As Boolean


    End Function


    Public Overrides Function Init(ByVal dUserFormParams As dCollection, ByVal pApProgMgrIn As ApProgworkMgr, ByVal pProcessorIn As ApInputProcessor) As System.Drawing.Point

        dFormParams = dUserFormParams
        m_pProcessor = pProcessorIn
        m_pApProgMgr = pApProgMgrIn

        If Not pApProgMgr Is Nothing Then
            ' Logs only when bit 4 of the debug level is set, so level 5 logs but level 3 does
            ' not.
            If (ApConfigBasic.ProgDebugLevel And 4) = 4 Then
                ApConfigBasic.write2Log(Me.GetType.ToString & ", " & "in Init()")
            End If
        End If
        'if nothing passed in then use the default.
        sHelpTopic = dUserFormParams.GetValueString(ApConfigWork.K_HelpTopic, "")
        sHelpFileName = dUserFormParams.GetValueString(ApConfigWork.K_HelpFileName, "")

        Dim pStart As New System.Drawing.Point

        Dim sTitle As String = dUserFormParams.GetValueString(ApConfigWork.K_Title, "")
        ' An empty or missing title becomes "Select input layers".
        sTitle = IIf(sTitle = "", "Select input layers", sTitle)
        Me.Text = sTitle

        Return pStart

    End Function

    Private Sub FormAssignStreamSlope_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Starts as cancelled, so closing the form any way other than a successful OK counts as a
        ' cancel.
        bCancelled = True
    End Sub
End Class
