' Builds a dialog at run time that pairs each input layer of an ApInputProcessor with a drop-down
' list and each output layer with an editable name box, laid out in one to three columns. Init
' reads layout settings from the form parameters, measures label and input widths, places the
' controls and sizes the form, then returns the final size. The OK button checks the output names,
' hands the form to the processor and leaves the outcome in bOk and bCancelled for the caller once
' the form hides. Help is driven from the help button's mouse-up handler.
Namespace ESRI.PRIREFEN.ApFramework

Public Class frmInputs
    Inherits ApForm
    Private Sub frmInputs_FormClosing(sender As System.Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

    End Sub

    Private Sub frmInputs_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Until OK succeeds the dialog counts as cancelled, so closing it any other way leaves
        ' bCancelled True and bOk False, since the closing handler does nothing.
        bCancelled = True
        bOk = False
    End Sub

    ''' <summary>
    ''' Returns the width and height given to the form. Each created control is named with a fixed
    ''' prefix plus a 1-based counter, so the second input's combo box ends in 2.
    ''' </summary>
    Public Overrides Function Init(dUserFormParams As dCollection, pApProgMgrIn As PRIREFEN.ApFramework.ApProgworkMgr, pProcessorIn As PRIREFEN.ApFramework.ApInputProcessor) As System.Drawing.Point
        'layout the input controls
        Dim iVal As Integer, sVal As String
        Dim ilblLeft(), iInputLeft() As Integer
        Dim i As Integer = 1
        Dim idxPro, iFontSize As Integer
        Dim iLabelWidth As Integer = MinLabelWidth
        Dim iInputControlWidth As Integer = MinInputWidth
        Dim iNum As Integer = 0
        Dim iTopStart As Integer = 2 * iGap
        Dim iTop As Integer = iTopStart
        Dim idx, iCols As Integer
        Dim cboInput As ComboBox, txtOutput As TextBox, lblAPLabel As Label
        Dim pLayer As ApLayer
        Dim oSize As SizeF, oGraph As Graphics
        Try
            dFormParams = dUserFormParams
            m_pProcessor = pProcessorIn
            m_pApProgMgr = pApProgMgrIn

            ' idx holds the count of cLayers and later decides how many rows fill each column
            ' before the layout moves to the next one.
            idx = pProcessor.cLayers.Count

            '30dec2013 - allow gap, min label width, minInputWidth configurable on application config file
            s = dFormParams.GetValueString("GAP", "")
            ' A missing, unparsable or negative gap falls back to 5 pixels; the two minimum widths
            ' below follow the same rule with 100 and 150.
            If Integer.TryParse(s, iGap) = False Then
                iGap = 5
            ElseIf iGap < 0 Then
                iGap = 5
            End If

            s = dFormParams.GetValueString("MinLabelWidth", "")
            If Integer.TryParse(s, MinLabelWidth) = False Then
                MinLabelWidth = 100
            ElseIf MinLabelWidth < 0 Then
                MinLabelWidth = 100
            End If

            s = dFormParams.GetValueString("MinInputWidth", "")
            If Integer.TryParse(s, MinInputWidth) = False Then
                MinInputWidth = 150
            ElseIf MinInputWidth < 0 Then
                MinInputWidth = 150
            End If
            '1cols or ncols, depends on application configuration file
            s = dFormParams.GetValueString("nCols", "")
            ' Unparsable means one column; a value below 1 or above 3 becomes 2 columns.
            If Integer.TryParse(s, nCols) = False Then
                nCols = 1
            ElseIf nCols < 1 Or nCols > 3 Then
                nCols = 2
            End If

            If pApProgMgr IsNot Nothing Then
                ' Bit 4 of the debug level turns on entry logging.
                If (ApConfigBasic.ProgDebugLevel And 4) = 4 Then ApConfigBasic.write2Log("frmInputs.Init()")
            End If

            Me.sHelpTopic = dUserFormParams.GetValueString(ApConfigWork.K_HelpTopic, "") 'if specified Optional
            Me.sHelpFileName = dUserFormParams.GetValueString(ApConfigWork.K_HelpFileName, "")

            sVal = dUserFormParams.GetValueString(ApConfigWork.K_Title, "")
            sVal = IIf(sVal = "", "Select input layers", sVal)
            Me.Text = sVal

            '28july2010, auto layout the form
            If nCols > 1 Then
                ' One left edge per column is kept for labels and one for inputs, and a single
                ' column still needs one slot.
                ReDim ilblLeft(nCols - 1)
                ReDim iInputLeft(nCols - 1)
            Else
                ReDim ilblLeft(0)
                ReDim iInputLeft(0)
            End If

            iFontSize = Me.Font.SizeInPoints
            oGraph = Nothing
            ' The longest label text is measured in the form font with an extra "A", plus one gap
            ' and one pixel. Without that text, the processor's label width is multiplied by the
            ' font size in whole points.
            If pProcessor.sMaxLabel <> "" Then
                oGraph = Me.CreateGraphics
                oSize = oGraph.MeasureString("A" & pProcessor.sMaxLabel, Me.Font)
                iLabelWidth = CInt(oSize.Width + iGap + 1)
            Else
                iLabelWidth = pProcessor.iLabelWidth * iFontSize
            End If
            If iLabelWidth < MinLabelWidth Then iLabelWidth = MinLabelWidth

            If pProcessor.sMaxInput <> "" Then
                If oGraph Is Nothing Then oGraph = Me.CreateGraphics
                ' Same measurement as for labels, with three extra characters added to the longest
                ' input text.
                oSize = oGraph.MeasureString("ABC" & pProcessor.sMaxInput, Me.Font)
                iInputControlWidth = CInt(oSize.Width + iGap + 1)
            Else
                iInputControlWidth = pProcessor.iInputWidth * iFontSize
            End If

            ' The Graphics object exists only if something was measured, so it is disposed only
            ' then.
            If oGraph IsNot Nothing Then oGraph.Dispose()
            If iInputControlWidth < MinInputWidth Then iInputControlWidth = MinInputWidth
            ''auto layout, 28july2010
            If nCols = 1 Then
                ' With a 5-pixel gap and a 100-pixel label, the label sits at 10 and the input at
                ' 115.
                ilblLeft(0) = iGap * 2
                iInputLeft(0) = iGap * 2 + iLabelWidth + iGap
            Else
                For i = 0 To nCols - 1
                    ' Each column is offset by label, gap, input and two gaps: with gap 5, label
                    ' 100 and input 150, column 1 has its label at 10 + 265 = 275 and its input at
                    ' 380.
                    ilblLeft(i) = iGap * 2 + i * (iLabelWidth + iGap + iInputControlWidth + 2 * iGap)
                    iInputLeft(i) = ilblLeft(i) + iLabelWidth + iGap
                Next
            End If

            i = 0
            ' Rows per column before wrapping: 5 layers over 2 columns gives 2. Column 0 then
            ' holds two rows, and the last column takes the remaining three because it never
            ' wraps. With fewer layers than columns iNum is 0, the wrap test never matches, and
            ' every control stays in column 0.
            iNum = Math.Floor(idx / nCols)
            iCols = 0
            idxPro = 0
            ''Present all the layers to user for mapping in a specified sub area
            For Each pLayer In pProcessor.cInputLayers.Values
                idxPro = idxPro + 1
                lblAPLabel = New Label
                lblAPLabel.Width = iLabelWidth
                lblAPLabel.Left = ilblLeft(i)
                lblAPLabel.Text = pLayer.Desc '28july2010, define the label text = label desc
                'create label whose name is lblAPLabel + idxPro
                lblAPLabel.Top = iTop
                lblAPLabel.Name = K_LBLAPINPUT & idxPro
                lblAPLabel.Font = Me.Font
                Me.Controls.Add(lblAPLabel)

                cboInput = New ComboBox
                cboInput.DropDownStyle = ComboBoxStyle.DropDownList
                cboInput.Left = iInputLeft(i)
                cboInput.Top = iTop
                cboInput.Width = iInputControlWidth
                cboInput.Name = K_CboApInput & idxPro
                Me.Controls.Add(cboInput)
                iCols = iCols + 1
                ' Wrapping moves to the next column and back to the top row, while the last column
                ' only grows downward.
                If i < nCols - 1 And iCols = iNum Then
                    i = i + 1
                    iTop = iTopStart
                    iCols = 0
                Else
                    iTop = iTop + cboInput.Height + iGap
                End If
            Next
            ' Only the name counter restarts; the output rows reuse i, iCols and iTop, so they
            ' continue the same column flow straight after the inputs.
            idxPro = 0
            'outputs
            If pProcessor.cOutputLayers.Count > 0 Then
                For Each pLayer In pProcessor.cOutputLayers.Values
                    idxPro = idxPro + 1
                    lblAPLabel = New Label
                    lblAPLabel.Width = iLabelWidth
                    lblAPLabel.Left = ilblLeft(i)
                    lblAPLabel.Text = pLayer.Desc
                    'create label whose name is lblAPLabel + idxPro
                    lblAPLabel.Top = iTop
                    lblAPLabel.Name = K_LBLAPOUTPUT & idxPro
                    lblAPLabel.Font = Me.Font
                    Me.Controls.Add(lblAPLabel)

                    txtOutput = New TextBox
                    txtOutput.Left = iInputLeft(i)
                    txtOutput.Top = iTop
                    txtOutput.Width = iInputControlWidth
                    ' The name box starts with the layer's current name for the user to edit.
                    txtOutput.Text = pLayer.Name
                    txtOutput.Name = K_TxtApOutput & idxPro
                    Me.Controls.Add(txtOutput)
                    iCols = iCols + 1
                    If i < (nCols - 1) AndAlso iCols = iNum Then
                        i = i + 1
                        iTop = iTopStart
                        iCols = 0
                    Else
                        iTop = iTop + txtOutput.Height + iGap
                    End If
                Next
            End If

            Init = New Drawing.Point
            'resize the form
            iVal = iInputLeft(iInputLeft.Length - 1) + iInputControlWidth + 3 * iGap
            Init.X = iVal
            Init.Y = iTop
        Catch ex As Exception
            ApConfigBasic.write2Log("frmInputs.Init,-194 " & ex.Message)
        End Try
        ' This sizing runs even after a layout error, and then Init still holds its default zero
        ' point.
        iVal = Init.X + 2 * iGap
        iTop = Init.Y
        ' The form is never narrower than the button group plus five gaps, and the group is
        ' centred horizontally. The 545 above becomes 555 here and 575 for the final width.
        If iVal < (Me.GroupBox1.Width + 5 * iGap) Then
            iVal = Me.GroupBox1.Width + 5 * iGap
        End If
        Me.Width = iVal
        GroupBox1.Left = (Me.Width - GroupBox1.Width - iGap) / 2
        If nCols = 1 Then
            Me.GroupBox1.Top = iTop + iGap
        Else
            Me.GroupBox1.Top = iTop + iGap * 2
        End If
        ' The form height allows nine gaps below the button group and is capped at 700 pixels.
        iTop = Me.GroupBox1.Top + Me.GroupBox1.Height + iGap * 9
        If iTop > 700 Then iTop = 700
        Me.Width = iVal + 4 * iGap
        Me.Height = iTop + 2 * iGap
        Init.X = iVal
        Init.Y = iTop
    End Function
    Public Overrides Function BeforeDisplay(ByVal dFormParams As dCollection) As Boolean
        Return True
    End Function
    Public Overrides Function BeforeUnload(Optional ByVal dFormParams_unload As dCollection = Nothing) As Boolean
        Return True
    End Function
    Private Sub cmdOK_Click(sender As Object, e As EventArgs) Handles cmdOK.Click
        Dim iResultcode%

        Try
            ' If the processor rejects the output names, the form stays open so they can be
            ' corrected.
            If pProcessor.OutputNamesOK(TxtOutputs) = False Then Exit Sub
            iResultcode = pProcessor.InputProcessor(Me)
            ' Only a zero result marks success. Any other code, 6 included, hides the form with
            ' bOk False and leaves bCancelled as Load set it, True.
            If iResultcode = 0 Then 'ap script run ok then process the result parameters to set back to tool
                bOk = True
                bCancelled = False
                Me.Hide()
            ElseIf iResultcode = 6 Then
                bOk = False
                Me.Hide()
            Else
                bOk = False
                Me.Hide()
            End If
        Catch ex As Exception
            ApConfigG.ShowMessage("frmInputs.Ok,-250 " & ex.ToString, "", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, CType(0, MessageBoxOptions), False, -1)
        End Try
    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As EventArgs) Handles cmdCancel.Click
        Try
            ' The processor's error text is cleared so that no earlier message stays with the
            ' cancelled result.
            pProcessor.sErrMsg = ""
            bOk = False
            bCancelled = True
            Me.Hide()
        Catch ex As Exception
            ApConfigG.ShowMessage("frmInputs.Cancel,-260 " & ex.ToString, "", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, CType(0, MessageBoxOptions), False, -1)
        End Try
    End Sub

    Private Sub cmdHelp_MouseUp(sender As Object, e As MouseEventArgs) Handles cmdHelp.MouseUp
        '#2-14-2011
        Dim oKeyBoard As Microsoft.VisualBasic.Devices.Keyboard = Nothing
        Try
            ' Right-click with Shift and Ctrl held shows the configuration node, help file, config
            ' settings and form size. A plain right-click does nothing, and any other button opens
            ' help; the Click handler is empty, so help depends on this handler.
            If e.Button = Windows.Forms.MouseButtons.Right Then
                oKeyBoard = New Microsoft.VisualBasic.Devices.Keyboard
                If oKeyBoard.ShiftKeyDown And oKeyBoard.CtrlKeyDown Then
                    Dim sMsg As String = "ConfigurationNode=" & pApProgMgr.ConfigNodeName
                    sMsg &= ControlChars.NewLine & "HelpFilename=" & Me.HelpFileName
                    sMsg &= ControlChars.NewLine & "ApFramework Configurations (ArcMap.exe.config):"
                    s = pApProgMgr.ListConfigSettings
                    sMsg &= ControlChars.NewLine & s
                    sMsg &= ControlChars.NewLine & "Form.Width=" & Me.Width & ", Form.Height=" & Me.Height
                    pApProgMgr.pUtils.ShowMsgBox(sMsg, Me.Text, Me, 1)
                End If
                oKeyBoard = Nothing
            Else
                GetTopicHelp()
            End If
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            If oKeyBoard IsNot Nothing Then
                oKeyBoard = Nothing
            End If
        End Try
    End Sub

    Private Sub GetTopicHelp()
        ' Bit 2 of the debug level reports the help file and topic in use. With no topic, the help
        ' file is opened without one.
        If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
            pApProgMgr.SetMsg("HelpFile=" & Me.HelpFileName & ", HelpTopic=" & sHelpTopic)
        End If
        If sHelpTopic <> "" Then
            GetHelp(Me.HelpFileName, sHelpTopic)
        Else
            Help.ShowHelp(Me, Me.HelpFileName)
        End If
    End Sub

    Private Sub cmdHelp_Click(sender As Object, e As EventArgs) Handles cmdHelp.Click
    End Sub
End Class
End Namespace
