' Collects output names and a global data folder, then hands the work to the framework's input
' processor. Init stores the form parameters, processor and program manager, sets the help topic
' and help file, and sets the caption. OK first checks the output names, then runs InputProcessor
' and hides the form with bOk set from its result. Cancel and OK both only hide the form.
Imports ESRI.PRIREFEN.ApFramework

Public Class FormComputeGlobalParameters

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Try
            ' Validate user inputs
            If Not pProcessor.OutputNamesOK(TxtOutputs) Then
                Return
            End If
            ' override InputProcessor() method to support functionality. for example calling Beforedisplay() etc.
            If pProcessor.InputProcessor(Me) = 0 Then
                bOk = True
                Me.Hide()
            Else
                Me.Hide()
                bOk = False
            End If

        Catch ex As Exception
            ApConfigBasic.ShowMsg(Me.GetType.ToString + ", " + ex.ToString, MsgBoxStyle.OkOnly, "", False, -1L)
        End Try

    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Try
            pProcessor.sErrMsg = ""
            bOk = False
            ' bCancelled is set only here, which separates a cancel from a failed OK, since both
            ' leave bOk False.
            bCancelled = True
            Me.Hide()
        Catch ex As Exception
            ApConfigBasic.ShowMsg(Me.GetType.ToString + ", " + ex.ToString, MsgBoxStyle.OkOnly, "", False, -1L)
        End Try
    End Sub

    Private Sub cmdHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdHelp.Click
        GetHelp(HelpFileName, sHelpTopic)
    End Sub

    Public Overrides Function BeforeDisplay(ByVal dFormParams As ApFramework.dCollection) As Boolean
        ' No checks are made before display. Returning True always lets the form show.
        Return True
    End Function

#Region " Initialization: called by framework exclusively "
    Public Overrides Function Init(ByVal dUserFormParams As ApFramework.dCollection, ByVal pApProgMgrIn As ApProgworkMgr, ByVal pProcessorIn As ApFramework.ApInputProcessor) As System.Drawing.Point
        dFormParams = dUserFormParams
        m_pProcessor = pProcessorIn
        m_pApProgMgr = pApProgMgrIn

        If Not pApProgMgr Is Nothing Then
            ' Logging happens only when bit 4 of the debug level is set. For example, level 5
            ' (4+1) logs and level 3 does not.
            If (ApConfigBasic.ProgDebugLevel And 4) = 4 Then
                ApConfigBasic.write2Log(Me.GetType.ToString + ", in Init()")
            End If
        End If

        '' Get configuration parameters.  
        sHelpTopic = dUserFormParams.GetValueString(ApConfigWork.K_HelpTopic, "")
        sHelpFileName = dUserFormParams.GetValueString(ApConfigWork.K_HelpFileName, "")
        ''
        Dim ptPos As New System.Drawing.Point
        Dim sWorkFormCaption As String = dUserFormParams.GetValueString(ApConfigWork.K_Title, "")

        ' A missing or empty title falls back to the default caption.
        sWorkFormCaption = IIf(sWorkFormCaption = "", "Select input layers", sWorkFormCaption)
        Me.Text = sWorkFormCaption
        ' ptPos is never set, so the default point (0,0) is returned.
        Return ptPos
    End Function
#End Region

    Private Sub btnBrowse_Click(sender As System.Object, e As System.EventArgs) Handles btnBrowse.Click
        Try
            ' Only an OK from the dialog replaces the path text.
            If FolderBrowserDialog1.ShowDialog() = DialogResult.OK Then
                txtGlobalDatapath.Text = FolderBrowserDialog1.SelectedPath
            End If
        Catch ex As Exception

        End Try

    End Sub
End Class
