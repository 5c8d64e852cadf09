Imports ESRI.PRIREFEN.ApFramework
Public Class frmFloodplainDelineationNode
    Inherits ESRI.PRIREFEN.ApFramework.ApForm

#Region " Generic Code "

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click

        Try
            'Check Output names
            If Not pProcessor.OutputNamesOK(TxtOutputs) Then
                ' Returning here keeps the dialog open so the user can correct the output names.
                Exit Sub
            End If
            ' A result of 0 from InputProcessor counts as success; any other value still hides the
            ' dialog but leaves bOk False.
            If (pProcessor.InputProcessor(Me) = 0) Then
                bOk = True
                ' Hide rather than Close keeps the form and its flags readable by the caller.
                Hide()
            Else
                Hide()
                bOk = False
            End If
        Catch ex As Exception
            ' Any exception leaves the dialog open and reports the form type with the full
            ' exception text.
            ApConfigBasic.ShowMsg(Me.GetType.ToString() & ", " & ex.ToString)
        End Try

    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Try
            ' bOk is False for both a cancel and a failed run, so clearing sErrMsg and setting
            ' bCancelled lets the caller tell them apart.
            pProcessor.sErrMsg = ""
            bOk = False
            bCancelled = True
            Hide()
        Catch ex As Exception
            ApConfigBasic.ShowMsg(Me.GetType.ToString() & ", " & ex.ToString)
        End Try
    End Sub

    Private Sub ApUserForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
    End Sub

    Private Sub cmdHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdHelp.Click
        GetHelp(HelpFileName, sHelpTopic)
    End Sub

    'Please DO NOT manually delete/modify lines in this region.
    '#Region "ApFormOverRide"
    Public Overrides Function BeforeDisplay(ByVal dFormParams As dCollection) As Boolean
        'ADD Option-specific before display code here.
        'If return false then program stop, program ignore error.
        Return True
    End Function
    Public Overrides Function BeforeUnload(Optional ByVal dFormParams_unload As dCollection = Nothing) As Boolean
        'ADD Option-specific before unload code here.
        'If Return value is false, form will not unload.
        Return True
    End Function
    Public Overrides Function Init(ByVal dUserFormParams As dCollection, ByVal pApProgMgrIn As ApProgworkMgr, ByVal pProcessorIn As ApInputProcessor) As Point
        dFormParams = dUserFormParams
        m_pProcessor = pProcessorIn
        m_pApProgMgr = pApProgMgrIn
        If Not pApProgMgr Is Nothing Then
            ' Logs only when bit 4 is set in ProgDebugLevel, e.g. level 5 or 7 logs, level 3 does
            ' not.
            If (ApConfigBasic.ProgDebugLevel And 4) = 4 Then _
                ApConfigBasic.write2Log(Me.GetType.ToString & ", in Init()")
        End If

        'Then param Init

        'HERE GEOICPR may bypass options in items below
        sHelpTopic = CType(dUserFormParams.GetValueString(ApConfigWork.K_HelpTopic, ""), String)
        sHelpFileName = CType(dUserFormParams.GetValueString(
                                ApConfigWork.K_HelpFileName, ""), String)

        Dim p As Point

        Dim ttl As String = CType(dUserFormParams.GetValueString(ApConfigWork.K_Title, ""), String)
        ' An empty or missing title parameter falls back to the default caption.
        ttl = IIf(ttl = "", "Select input layers", ttl)
        Me.Text = ttl

        Return p
        
    End Function

#End Region

End Class
