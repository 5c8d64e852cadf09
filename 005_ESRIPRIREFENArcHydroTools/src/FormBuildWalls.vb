' Dialog form that collects inputs for a processor and reports the outcome to its caller through
' the bOk and bCancelled flags. Init must run first: it stores the parameter collection, processor
' and program manager, and sets the title and help references. On OK the processor checks the
' output names and then reads the form's inputs, and only a zero result marks success and hides
' the form. Cancel and the Load default both leave bCancelled True, so a dismissal that does not
' pass through OK counts as cancelled.
Imports ESRI.ArcGIS.esriSystem
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApFramework


Public Class FormBuildWalls
    Inherits ApForm

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click

        Try
            ' If the output names fail the check, the form stays open and bOk and bCancelled keep
            ' their current values.
            If Not Me.pProcessor.OutputNamesOK(TxtOutputs) Then
                Exit Sub
            End If

            If Me.pProcessor.InputProcessor(Me) = 0 Then
                bOk = True
                bCancelled = False
                ' Hiding rather than closing keeps the form instance and its field values alive
                ' after the dialog ends.
                Me.Hide()
            Else
                bOk = False
            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg(Me.GetType.ToString & ", " & ex.ToString, MsgBoxStyle.OkOnly, "", False, -1L)
        End Try
    End Sub


    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Try
            ' A cancel leaves the processor with an empty error message.
            pProcessor.sErrMsg = ""
            bOk = False
            bCancelled = True
            Me.Hide()
        Catch ex As Exception
            ApConfigBasic.ShowMsg(Me.GetType.ToString & ", " & ex.ToString, MsgBoxStyle.OkOnly, "", False, -1L)
            Return
        End Try

    End Sub

    Private Sub cmdHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdHelp.Click
        GetHelp(HelpFileName, sHelpTopic)
    End Sub

   
    Public Overrides Function BeforeDisplay(ByVal dFormParams As ApFramework.dCollection) As Boolean
        Return True
    End Function

    Public Overrides Function BeforeUnload(Optional ByVal dFormParams_unload As ApFramework.dCollection = Nothing) As Boolean
        Return Nothing
    End Function
    Public Overrides Function Init(ByVal dUserFormParams As dCollection, ByVal pApProgMgrIn As ApProgworkMgr, ByVal pProcessorIn As ApInputProcessor) As System.Drawing.Point
        'store the parameters of user inputs
        Me.dFormParams = dUserFormParams
        m_pProcessor = pProcessorIn
        m_pApProgMgr = pApProgMgrIn

        If Not Me.pApProgMgr Is Nothing Then
            ' Logs only when the 4 bit is set in the debug level, so level 5 (4+1) logs and level
            ' 3 does not.
            If (ApConfigBasic.ProgDebugLevel And 4) = 4 Then
                ApConfigBasic.write2Log(Me.GetType.ToString & ", in Init()")
            End If
        End If

        sHelpTopic = CType(dUserFormParams.GetValueString(ApConfigWork.K_HelpTopic, ""), String)
        sHelpFileName = CType(dUserFormParams.GetValueString(ApConfigWork.K_HelpFileName, ""), String)

        Dim FormLoc As System.Drawing.Point
        FormLoc = New System.Drawing.Point
        ''set the new title
        Dim sTitle As String = CType(dUserFormParams.GetValueString(ApConfigWork.K_Title, ""), String)
        ' Falls back to a default title when the parameters give an empty one.
        sTitle = CType(IIf(sTitle = "", "Select input layers", sTitle), String)
        Me.Text = sTitle

        ' Returns a default Point, which is (0,0).
        Return FormLoc

    End Function

    Private Sub FormBuildWalls_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Me.bCancelled = True
    End Sub
End Class
