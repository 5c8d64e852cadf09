' Dialog that collects a search tolerance, its units and output names, then passes the whole form
' to an ApInputProcessor for outlet storage. Init must run first: it stores the parameters,
' processor and program manager, and sets the title, help topic and default units. OK checks the
' tolerance, then the output names, then runs the processor. Only a zero return sets bOk and hides
' the form. Any other result leaves the form open. Load starts bCancelled as True, so only OK or
' Cancel changes the outcome the caller reads.
Option Strict Off
Option Explicit On

Imports ESRI.PRIREFEN.ApFramework
Imports System.Runtime.InteropServices
Public Class FormStoreAreaOutletsbyDrainagePointProximity


    Private Sub cmdOK_Click(sender As System.Object, e As System.EventArgs) Handles cmdOK.Click
        Try

            'validate criteria
            If Not IsNumeric(txtSearchTolerance.Text) Then
                MsgBox("Please enter a numeric value for the Search Tolerance.", , "Outlets by Drainage Point Proximity")
                Exit Sub
            End If

            'validate data entered by user, transfer output to string variables
            Dim bRet As Boolean = Me.pProcessor.OutputNamesOK(Me.TxtOutputs)
            If Not bRet Then Exit Sub

            ' The processor comes from Init and gets the form itself so it can read the controls;
            ' zero means success.
            Dim ap As ApInputProcessor = pProcessor()
            If ap.InputProcessor(Me) = 0 Then

                Me.bOk = True
                Me.bCancelled = False
                ' Hide rather than Close keeps the form instance alive so the caller can still
                ' read bOk and the entered values.
                Me.Hide()

            Else
                'keep the dialogue shown
                Me.bOk = False
            End If


        Catch ex As Exception
            ' Errors are reported with the form's type name and the full exception text, and the
            ' dialog stays open.
            ApConfigBasic.ShowMsg("" & Me.GetType().ToString() & ", " & ex.ToString)
        End Try
    End Sub

    Private Sub cmdCancel_Click(sender As System.Object, e As System.EventArgs) Handles cmdCancel.Click
        Try

            ' Clears any error text left on the processor by an earlier failed OK attempt.
            Me.pProcessor.sErrMsg = ""
            Me.bOk = False
            Me.bCancelled = True

            Me.Hide()


        Catch ex As Exception
            ApConfigBasic.ShowMsg("" & Me.GetType().ToString() & ", " & ex.ToString)
        End Try
    End Sub

    Private Sub cmdHelp_Click(sender As System.Object, e As System.EventArgs) Handles cmdHelp.Click
        ' Topic and file come from Init and are empty strings if the parameters lacked them.
        Me.GetHelp(Me.HelpFileName, sHelpTopic)
    End Sub

    Public Overrides Function BeforeDisplay(dFormParams As dCollection) As Boolean
        Return True
    End Function

    Public Overrides Function BeforeUnload(Optional dFormParams_unload As dCollection = Nothing) As Boolean

    End Function

    Public Overrides Function Init(dUserFormParams As dCollection, pApProgMgrIn As ApProgworkMgr, pProcessorIn As ApInputProcessor) As Drawing.Point

        dFormParams = dUserFormParams
        m_pProcessor = pProcessorIn
        m_pApProgMgr = pApProgMgrIn

        If Me.pApProgMgr IsNot Nothing Then
            ' Tracing is logged only when the value 4 is set in the debug level, so a level of 6
            ' logs and a level of 3 does not.
            If (ApConfigBasic.ProgDebugLevel And 4) = 4 Then
                ApConfigBasic.write2Log(Me.GetType().ToString() & ", in Init()")
            End If
        End If

        Me.sHelpTopic = dUserFormParams.GetValueString(ApConfigWork.K_HelpTopic, "")
        Me.sHelpFileName = dUserFormParams.GetValueString(ApConfigWork.K_HelpFileName, "")

        Dim p As New Drawing.Point()

        Dim sTitle As String = dUserFormParams.GetValueString(ApConfigWork.K_Title, "")
        ' A missing or empty title falls back to "Select input layers".
        sTitle = IIf(sTitle = "", "Select input layers", sTitle)
        Me.Text = sTitle
        ' Selects the first unit entry, so the combo needs at least one item or this line throws.
        cboToleranceUnits.SelectedIndex = 0

        Return p
    End Function

    'No more initialization. Form is loaded after initialization

    Private Sub FormSinkPrescreening_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Starts out cancelled, so closing the window without a button still counts as a cancel.
        bCancelled = True
    End Sub
End Class
