' Dialog that collects inputs for batch global watershed delineation: Init loads title and help
' settings from the parameter collection and stores the processor and manager, and the buttons
' record the outcome in bOk and bCancelled before hiding the form rather than closing it.
Imports ESRI.PRIREFEN.ApFramework


Public Class FormBatchGlobalWatershedDelineation
    Inherits ApForm



    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Try
            ' Returning here leaves the flags untouched, so bCancelled keeps the True set on Load.
            If Not pProcessor.OutputNamesOK(TxtOutputs) Then
                Exit Sub
            End If
            'assign form input values to param dictionary
            If pProcessor.InputProcessor(Me) <> 0 Then 'error
                Me.bOk = False
                Exit Sub
            End If

            Me.bOk = True
            Me.bCancelled = False


            Me.Hide()

        Catch ex As Exception
            ApConfigBasic.ShowMsg(Me.GetType.ToString() & ", " & ex.ToString)
        End Try
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Try
            ' Clears any error message the processor holds before marking the dialog as cancelled.
            Me.pProcessor.sErrMsg = ""
            Me.bOk = False
            Me.bCancelled = True

            Me.Hide()
        Catch ex As Exception
            ApConfigBasic.ShowMsg(Me.GetType.ToString() & ", " & ex.ToString)
        End Try
    End Sub

    Private Sub cmdHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdHelp.Click
        Me.GetHelp(HelpFileName, sHelpTopic)
    End Sub

    Public Overrides Function BeforeDisplay(ByVal dFormParams As ApFramework.dCollection) As Boolean

        Return True
    End Function

    Public Overrides Function BeforeUnload(Optional ByVal dFormParams_unload As ApFramework.dCollection = Nothing) As Boolean

    End Function

    ''' <summary>
    ''' Stores the parameter collection, processor and manager in the form's fields.
    ''' </summary>
    Public Overrides Function Init(ByVal dUserFormParams As ApFramework.dCollection, ByVal pApProgMgrIn As ApFramework.ApProgworkMgr, ByVal pProcessorIn As ApFramework.ApInputProcessor) As System.Drawing.Point
        'we should set up form params here 
        Me.dFormParams = dUserFormParams
        Me.m_pProcessor = pProcessorIn
        Me.m_pApProgMgr = pApProgMgrIn

        If Not Me.pApProgMgr Is Nothing Then
            ' Logs only when bit value 4 is set in the debug level, e.g. level 5 logs but level 3
            ' does not.
            If (ApConfigBasic.ProgDebugLevel And 4) = 4 Then
                ApConfigBasic.write2Log(Me.GetType.ToString & ", in Init()")
            End If
        End If

        'this code is same for any other forms
        sHelpTopic = dUserFormParams.GetValueString(ApConfigWork.K_HelpTopic, "")
        sHelpFileName = dUserFormParams.GetValueString(ApConfigWork.K_HelpFileName, "")

        Dim aPoint As System.Drawing.Point
        Dim sTitle As String = dUserFormParams.GetValueString(ApConfigWork.K_Title, "")
        ' An empty or missing title falls back to the default text.
        sTitle = IIf(sTitle = "", "Select input layers", sTitle)
        Me.Text = sTitle

        ' aPoint is never assigned, so this returns Point (0,0).
        Return aPoint
    End Function


    Private Sub FormBatchGlobalDelineation_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Closing the form without a button click therefore counts as cancelled.
        Me.bCancelled = True
    End Sub


    Private Sub btnBrowse_Click(sender As Object, e As EventArgs) Handles btnBrowse.Click

        Try
            ' Dismissing the folder dialog leaves the current path unchanged.
            If FolderBrowserDialog1.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                txtDatapath.Text = FolderBrowserDialog1.SelectedPath
            End If
        Catch ex As Exception

        End Try

    End Sub
End Class
