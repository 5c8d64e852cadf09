' Dialog for choosing input layers; the caller reads its result from the bOk and bCancelled flags
' after it hides. Init must run first: it stores the caller's parameter collection, input
' processor and program manager, and sets the help topic, help file and title. OK checks the
' output names and passes the form to the input processor, hiding only when that returns 0, while
' Cancel and the Load default mark the dialog cancelled.
Imports ESRI.PRIREFEN.ApFramework
Public Class FormSinkSelection
    Inherits ESRI.PRIREFEN.ApFramework.ApForm

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click

        Try
            ' If the output names in TxtOutputs are rejected, return without changing the flags,
            ' so the dialog stays open for correction.
            If Not (pProcessor.OutputNamesOK(TxtOutputs)) Then
                Exit Sub
            End If

            ' A result of 0 means the inputs were accepted; the form is hidden rather than closed,
            ' so the caller can still read bOk and bCancelled.
            If (pProcessor.InputProcessor(Me) = 0) Then

                bOk = True
                bCancelled = False
                Me.Hide()

            Else
                ' Any nonzero result keeps the dialog visible with bOk False.
                bOk = False
            End If

        Catch ex As Exception
            ApConfigBasic.ShowMsg(Me.GetType().ToString & ", " & ex.ToString)
        End Try
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Try
            ' Clear any message the processor kept from an earlier OK attempt.
            pProcessor.sErrMsg = ""
            bOk = False
            bCancelled = True
            Me.Hide()
        Catch ex As Exception
            ApConfigBasic.ShowMsg(Me.GetType().ToString & ", " & ex.ToString)
        End Try
    End Sub

    Private Sub cmdHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdHelp.Click
        GetHelp(HelpFileName, sHelpTopic)
    End Sub

    '
    'allow caller to pass parameters for initialization before modal display
    '
    Public Overrides Function BeforeDisplay(ByVal dFormParams As ESRI.PRIREFEN.ApFramework.dCollection) As Boolean
        Return True
    End Function


    '
    'allow caller to pass parameters before unload
    '
    Public Overrides Function BeforeUnload(Optional ByVal dFormParams_unload As dCollection = Nothing) As Boolean
    End Function

    Public Overrides Function Init(ByVal dUserFormParams As dCollection, ByVal pApProgMgrIn As ESRI.PRIREFEN.ApFramework.ApProgworkMgr, ByVal pProcessorIn As ESRI.PRIREFEN.ApFramework.ApInputProcessor) As System.Drawing.Point
        'This is the entry for the class
        dFormParams = dUserFormParams 'these are from the menu recorded in .xml file
        m_pProcessor = pProcessorIn
        m_pApProgMgr = pApProgMgrIn
        If Not (pApProgMgr Is Nothing) Then
            ' The value 4 bit of the debug level turns on trace logging: level 5 (4+1) logs, level
            ' 3 does not.
            If ((ApConfigBasic.ProgDebugLevel And 4) = 4) Then
                ApConfigBasic.write2Log(Me.GetType().ToString & ", in Init()")
            End If
        End If

        sHelpTopic = dUserFormParams.GetValueString(ApConfigWork.K_HelpTopic, "")
        sHelpFileName = dUserFormParams.GetValueString(ApConfigWork.K_HelpFileName, "")

        Dim pt As System.Drawing.Point
        Dim sTitle As String

        'Initialize user interface
        sTitle = dUserFormParams.GetValueString(ApConfigWork.K_Title, "")
        ' An empty or missing title falls back to the default text.
        sTitle = IIf(sTitle = "", "Select input layers", sTitle)
        Me.Text = sTitle

        ' pt is never assigned, so the returned point is (0,0).
        Return pt
    End Function

    Private Sub FormSinkSelection_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Start as cancelled, so a dialog dismissed without either button reports cancellation.
        bCancelled = True
    End Sub

End Class
