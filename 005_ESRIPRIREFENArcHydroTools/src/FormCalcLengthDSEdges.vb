' Runs a dialog in which the user picks edge layers of a geometric network and a numeric length
' field for the downstream length calculation. On load, the form fills its layer list from the map
' and its field list from the network's edge classes. It also sets bCancelled to True. Only OK
' with at least one layer selected clears bCancelled, and both OK and Cancel hide the form instead
' of closing it, so the caller can read the selections afterwards. The Help button opens an HTML
' help topic, or on Ctrl+Shift right-click shows configuration details.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.PRIREFEN.ApFramework

Public Class FormCalcLengthDSEdges
    ''' <summary>
    ''' Network handed in by the constructor; Load reads both the layer list and the candidate
    ''' fields from it, so it must be set before the form is shown.
    ''' </summary>
    Dim m_pGN As IGeometricNetwork
    Public Sub New(ByVal pGN As IGeometricNetwork)
        InitializeComponent()
        m_pGN = pGN
    End Sub
    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Try
            ' With nothing selected the form stays open and bCancelled keeps the True value set in
            ' Load.
            If lstEdgeLayers.SelectedItems.Count = 0 Then
                MsgBox("You need to select at least one layer.", MsgBoxStyle.OkOnly, "Calculate Length Downstream for Edges")
            Else
                Me.bCancelled = False
                ' Hiding keeps the form alive so the caller can still read lstEdgeLayers,
                ' cboLengthField and bCancelled.
                Me.Hide()
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        ' bCancelled is left as Load set it (True), so the caller treats this as a cancel.
        Me.Hide()
    End Sub

    Private Sub FormSetFlowDirection_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            ' Defaults to cancelled, so any way of leaving other than a valid OK counts as a
            ' cancel.
            Me.bCancelled = True
            ' Simple and complex edge layers share one list, simple ones first.
            AddLayersToListFromNetwork(m_pGN, ApConfigWork.pApProgMgr.pMap, esriFeatureType.esriFTSimpleEdge, lstEdgeLayers)
            AddLayersToListFromNetwork(m_pGN, ApConfigWork.pApProgMgr.pMap, esriFeatureType.esriFTComplexEdge, lstEdgeLayers)

            Dim pSelectColl, pedgeColl As dCollection
            pSelectColl = New dCollection
            pedgeColl = New dCollection
            Dim pFC As IFeatureClass
            Dim pclass As IFeatureClassContainer
            pclass = CType(m_pGN, IFeatureClassContainer)
            Dim i, nedg As Integer
            ' Every edge class adds its numeric fields to pSelectColl and is stored in pedgeColl
            ' under a running key "1", "2", and so on; junction classes are skipped.
            For i = 0 To pclass.ClassCount - 1
                pFC = pclass.Class(i)
                If pFC.FeatureType = esriFeatureType.esriFTComplexEdge Or pFC.FeatureType = esriFeatureType.esriFTSimpleEdge Then
                    Call ApConfigAHT.ReturnNumericFields(pFC, pSelectColl)
                    nedg = nedg + 1
                    pedgeColl.Add(pFC, CStr(nedg))

                End If
            Next
            ' Both collections go to ApConfigAHT.ReturnCommonFields, and whatever pSelectColl then
            ' holds becomes the combo's items.
            Call ApConfigAHT.ReturnCommonFields(pedgeColl, pSelectColl)
            i = 0
            Dim pName As Object
            For Each pName In pSelectColl
                cboLengthField.Items.Add(CStr(pName))
            Next
            ' Preselects the first field; if no fields came back the combo stays empty with no
            ' selection.
            If Me.cboLengthField.Items.Count > 0 Then Me.cboLengthField.SelectedIndex = 0
        Catch ex As Exception
            MsgBox(ex.ToString)

        End Try
    End Sub

    Private Sub cmdSelectAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSelectAll.Click
        Try
            Dim j As Integer
            ' Adds each index to the selection, so every listed layer becomes selected.
            For j = 0 To Me.lstEdgeLayers.Items.Count - 1
                Me.lstEdgeLayers.SelectedIndices.Add(j)
            Next
        Catch ex As Exception

        End Try
    End Sub

    Private Sub cmdHelp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdHelp.Click
        ' A mouse click passes MouseEventArgs and is served by MouseUp; Enter or Space does not.
        If Not TypeOf e Is System.Windows.Forms.MouseEventArgs Then
            ' Keyboard activation is routed to the MouseUp handler with MouseButtons.None, so it
            ' takes the help branch and never the right-click branch.
            cmdHelp_MouseUp(sender, New System.Windows.Forms.MouseEventArgs(System.Windows.Forms.MouseButtons.None, 0, 0, 0, 0))
        End If
    End Sub

    Private Sub cmdHelp_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles cmdHelp.MouseUp

        Dim sCmd, sHelpFileName, sHelpPath, sVersionInfo, sHelpTopic, sParam As String
        Dim kb As Microsoft.VisualBasic.Devices.Keyboard = Nothing
        sHelpTopic = "Calculate_Length_Downstream_for_Edges.htm"
        sCmd = "HydroConfig"
        sHelpFileName = ApConfigWork.pApProgMgr.GetHelpFileName(sCmd)
        Try
            '
            'Get the help file name
            '
            If sHelpFileName = "" Then
                ' Falls back to a default file when the program manager returns an empty name,
                ' which makes the next check always true.
                sHelpFileName = "ARCHYDRO.CHM"
            End If
            '
            'Get the default help path
            '
            If sHelpFileName <> "" Then
                sHelpPath = ApConfigWork.pApProgMgr.GetProgramParam(sCmd, ApConfigWork.pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.ap_ProgParam_HelpPath), "")
                sHelpPath = ApConfigBasic.GetPathNameWithBackSlash(sHelpPath)
                ' The install path is prefixed only when the name is neither already under it nor
                ' rooted; for example "ARCHYDRO.CHM" with path "C:\Help\" becomes
                ' "C:\Help\ARCHYDRO.CHM".
                If Not sHelpFileName.ToUpper.StartsWith(sHelpPath.ToUpper) AndAlso Not System.IO.Path.IsPathRooted(sHelpFileName) Then
                    sHelpFileName = sHelpPath & sHelpFileName ' prefix the installation path
                End If
            End If
            'Show configuration info on right click if control key is down along with shift key
            '
            If e.Button = Windows.Forms.MouseButtons.Right Then
                ' A right click never opens help: with Ctrl and Shift both down it shows
                ' configuration and form size details, otherwise it does nothing.
                kb = New Microsoft.VisualBasic.Devices.Keyboard
                If kb.ShiftKeyDown And kb.CtrlKeyDown Then
                    sVersionInfo = "ConfigurationNode=" & ApConfigWork.pApProgMgr.ConfigNodeName
                    sVersionInfo = sVersionInfo & vbNewLine & "HelpFilename=" & sHelpFileName
                    sVersionInfo = sVersionInfo & vbNewLine & "ApFramework Configurations (ArcMap.exe.config):"
                    sParam = ApConfigWork.pApProgMgr.ListConfigSettings
                    sVersionInfo = sVersionInfo & vbNewLine & sParam

                    sVersionInfo = sVersionInfo & vbNewLine & "Form.Width=" & Me.Width & ", Form.Height=" & Me.Height

                    ApConfigWork.pApProgMgr.pUtils.ShowMsgBox(sVersionInfo, Me.Text, Me, 1)
                End If
                kb = Nothing
                Return
            End If
            '
            'Show the help topic
            '
            Call GetTopicHelp(sHelpFileName, sHelpTopic)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            If Not kb Is Nothing Then kb = Nothing
        End Try
    End Sub

    Private Sub GetTopicHelp(ByVal sHelpFileName As String, ByVal sHelpTopic As String)
        '
        'Use the HTML version when sHelpTopic is not empty
        '
        If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
            ' Bit 2 of the debug level logs the help file and topic being opened.
            ApConfigWork.pApProgMgr.SetMsg("HelpFile=" & sHelpFileName & ", HelpTopic=" & sHelpTopic)
        End If
        If sHelpTopic <> "" Then
            Dim nHandle As IntPtr = 0
            Dim nCmd As Integer = 0
            sHelpTopic = ApConfigBasic.ConstructHelpTopic(sHelpTopic)

            ' The help file and the constructed topic are joined into one string and passed with a
            ' zero window handle and command 0.
            ApConfigG.HtmlHelp(nHandle, sHelpFileName & sHelpTopic, nCmd, 0)
        Else
            ' With no topic, the whole help file is opened through WinForms Help with this form as
            ' parent.
            Windows.Forms.Help.ShowHelp(Me, sHelpFileName)
        End If


    End Sub ' GetTopicHelp
End Class
