' Collects parameters for the hydro network generation tool. Init stores the parameter collection,
' input processor and program manager, then sets the help topic, help file and caption. The OK
' handler checks the output names, runs the processor and hides the form on success. Cancel hides
' it as cancelled. bOk and bCancelled carry the outcome to the caller after Hide.
Imports ESRI.PRIREFEN.ApFramework
Public Class FormHydroNetworkGeneration
    ' Generic form for filling parameter values for automatically 
    ' generated from HydroTools/apFramework/VBA configuration file
    '  throughout apFormFactory.vb,
    '  the function apFormInit will be called

    'This call is required by the Windows Form Designer.
    Sub New()
        InitializeComponent()
        ' Starting as cancelled means a form closed without a successful OK reports cancellation.
        bCancelled = True
    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Try
            ' If the output names fail the check, the handler returns with the form still shown
            ' and both flags unchanged.
            If Not (pProcessor.OutputNamesOK(TxtOutputs)) Then
                Exit Sub
            Else
                ' A return of 0 from InputProcessor counts as success; any other value ends with
                ' bOk False.
                If pProcessor.InputProcessor(Me) = 0 Then
                    bOk = True
                    bCancelled = False
                    Me.Hide()
                Else
                    Me.Hide()
                    bOk = False
                End If
            End If

        Catch ex As Exception
            ApConfigBasic.ShowMsg(Me.[GetType]().ToString() + ", " & ex.ToString, MsgBoxStyle.OkOnly, "", False, -1L)
        End Try
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Try
            ' Clears any message left by an earlier processing attempt before the form is
            ' dismissed.
            pProcessor.sErrMsg = ""
            bOk = False
            bCancelled = True
            Me.Hide()
        
        Catch ex As Exception
            ApConfigBasic.ShowMsg(Me.[GetType]().ToString() + ", " & ex.ToString, MsgBoxStyle.OkOnly, "", False, -1L)
        End Try
    End Sub

    Private Sub ApUserForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            bCancelled = True
        Catch exp As Exception
        End Try
    End Sub

    Private Sub cmdHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdHelp.Click

        Me.GetHelp(Me.HelpFileName, Me.sHelpTopic)

    End Sub

    Public Overrides Function BeforeDisplay(ByVal dFormParams As ApFramework.dCollection) As Boolean
        Return True

    End Function

    Public Overrides Function BeforeUnload(Optional ByVal dFormParams_unload As ApFramework.dCollection = Nothing) As Boolean
    End Function

    Public Overrides Function Init(ByVal dUserFormParams As ApFramework.dCollection _
        , ByVal pApProgMgrIn As ApFramework.ApProgworkMgr _
        , ByVal pProcessorIn As ApFramework.ApInputProcessor) As System.Drawing.Point

        Try

            dFormParams = dUserFormParams

            Me.m_pProcessor = pProcessorIn
            Me.m_pApProgMgr = pApProgMgrIn

            ' Logging depends on bit 4 of the debug level, so a level of 5 (binary 101) logs while
            ' 3 does not.
            If Me.pApProgMgr IsNot Nothing AndAlso (ApConfigBasic.ProgDebugLevel And 4) = 4 Then _
            ApConfigBasic.write2Log(Me.[GetType]().ToString() + ", in Init()")

            ' Missing keys yield an empty string, which leaves the help topic and file blank.
            Me.sHelpTopic = CStr(dUserFormParams.GetValueString(ApConfigWork.K_HelpTopic, ""))
            Me.sHelpFileName = CStr(dUserFormParams.GetValueString(ApConfigWork.K_HelpFileName, ""))

            Dim stitle As String = CStr(dUserFormParams.GetValueString(ApConfigWork.K_Title, ""))
            ' An empty or missing title falls back to the default caption.
            stitle = CStr(IIf(stitle = "", "Select input layers", stitle))
            Me.Text = stitle


        Catch exp As Exception

        End Try
    End Function


    Private Sub cmdOK_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        ' Call input processor assotiated with this form
        ' If applications input processor has completed
        ' successfully, close the form


        Try

            ' Automatically generated calling to InputProcessor
            'OutputNamesOK() method checks and prepares to display output names of files 
            '   and geodatabases (and layers within geodatabases) 

            If Not (pProcessor.OutputNamesOK(TxtOutputs)) Then
                Exit Sub
            Else
                ' Only a result of 0 sets bOk and clears bCancelled before hiding.
                If pProcessor.InputProcessor(Me) = 0 Then

                    bOk = True
                    bCancelled = False
                    Me.Hide()
                Else

                    ' On failure the form stays visible so the user can correct inputs and retry,
                    ' and bCancelled keeps its earlier value.
                    bOk = False

                End If


            End If

        Catch ex As Exception
            ' The message shows the form's type name and the full exception text, and the form
            ' stays open.
            ApConfigBasic.ShowMsg(Me.[GetType]().ToString() + ", " & ex.ToString, MsgBoxStyle.OkOnly, "", False, -1L)
        End Try

        Return
    End Sub
End Class
