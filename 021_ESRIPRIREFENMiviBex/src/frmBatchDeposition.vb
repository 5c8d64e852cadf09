' Runs an options dialog for batch deposition and reports back through the public m_cancel flag
' whether the user confirmed it. The browse button fills the output path text box. The OK button
' checks that path, and only when it is valid does it clear m_cancel and close the form. Three
' check boxes each enable or disable a dependent set of controls, so settings that do not apply
' cannot be edited.
Imports System.IO
Imports ESRI.PRIREFEN.ApFramework

Public Class frmBatchDeposition

    ''' <summary>
    ''' Starts True so that Cancel, the window's close box and any failed OK check all leave the
    ''' dialog reporting cancellation; only btnOK_Click sets it False.
    ''' </summary>
    Public m_cancel As Boolean = True

    Dim m_helptopic As String = "::/ARCHYDRO_rtf/Batch_Deposition"

    Private Sub cmdBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdBrowse.Click

        Try

            FolderBrowserDialog1.Description = "Select export directory"
            ' Cancel, or an empty SelectedPath, keeps whatever path the text box already holds.
            If FolderBrowserDialog1.ShowDialog() = System.Windows.Forms.DialogResult.OK AndAlso FolderBrowserDialog1.SelectedPath <> "" Then

                txtOutputPath.Text = FolderBrowserDialog1.SelectedPath

            End If

            ' The tooltip carries the full path, which may be wider than the box; it is refreshed
            ' even when the dialog was cancelled, so it always matches the current text.
            ToolTip1.SetToolTip(Me.txtOutputPath, Me.txtOutputPath.Text)


        Catch ex As Exception
        End Try

    End Sub


    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Try
            Dim exportLocation As String = txtOutputPath.Text

            ' An empty path is rejected here because a DirectoryInfo built from an empty string
            ' throws, which would otherwise fall into the catch below and show raw exception text.
            If exportLocation = "" Then

                MsgBox("You need to specify an Output Directory.", vbOKOnly, "Batch Deposition")
                Exit Sub

            End If

            Dim exportDir As New DirectoryInfo(exportLocation)

            ' Existence is checked only at click time; on either rejection m_cancel stays True and
            ' the form stays open for another try.
            If exportDir.Exists() = False Then

                MsgBox("The specified Output Directory does not exist. Please select a valid export location.", vbOKOnly, "Batch Deposition")
                Exit Sub

            End If

            'the exportDir exists, we can close this form
            m_cancel = False
            ' m_cancel must be set before Close so that whatever reads it after the dialog ends
            ' sees the confirmed state.
            Me.Close()

        Catch Ex As Exception

            MsgBox("Onclick error: " & Ex.ToString)

        End Try

    End Sub

    Private Sub btnHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnHelp.Click

        ' The help file path is AppPath and helpFileName joined directly, with no separator added.
        ApConfigWork.apProgMgr.pUtils.OpenHelpFile(0, ApConfig.AppPath & ApConfig.helpFileName, m_helptopic, "")

    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click

        Me.Close()

    End Sub

    Private Sub lblFileType_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblFileType.Click

    End Sub

    Private Sub checkResultTableOnly_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles checkResultTableOnly.CheckedChanged

        ' Result-table-only mode disables groups 3 to 5 and the file type choice; this runs only
        ' on a change, so the starting state comes from the designer.
        If checkResultTableOnly.Checked Then

            GroupBox3.Enabled = False
            GroupBox4.Enabled = False
            GroupBox5.Enabled = False

            lblFileType.Enabled = False
            cboFileType.Enabled = False

        Else

            GroupBox3.Enabled = True
            GroupBox4.Enabled = True
            GroupBox5.Enabled = True

            lblFileType.Enabled = True
            cboFileType.Enabled = True

        End If

    End Sub

    Private Sub checkZoomToFeature_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles checkZoomToFeature.CheckedChanged

        ' Zoom-to-feature gates the expansion factor box and both zoom radio buttons together.
        If checkZoomToFeature.Checked Then

            lblExtentFactor.Enabled = True
            txtExpansionFactor.Enabled = True

            radZoomtoExtentFeature.Enabled = True
            radZoomToFeature.Enabled = True

        Else

            lblExtentFactor.Enabled = False
            txtExpansionFactor.Enabled = False

            radZoomtoExtentFeature.Enabled = False
            radZoomToFeature.Enabled = False

        End If

    End Sub

    Private Sub checkAddPieChart_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles checkAddPieChart.CheckedChanged

        ' Pie chart mode toggles the anchor coordinate boxes, their labels and the legend width
        ' boxes as one set.
        If checkAddPieChart.Checked Then

            CheckUsePieChartHeaders.Enabled = True
            lblAnchor.Enabled = True
            txtPieChartXMax.Enabled = True
            txtPieChartXMin.Enabled = True
            txtPieChartYMax.Enabled = True
            txtPieChartYMin.Enabled = True
            lblXMax.Enabled = True
            lblXMin.Enabled = True
            lblYMax.Enabled = True
            lblYMin.Enabled = True

            lblLegendMaxWidth.Enabled = True
            lblLegendMinWidth.Enabled = True
            lblLegend.Enabled = True
            txtLegendMaxWidth.Enabled = True
            txtLegendMinWidth.Enabled = True

        Else

            CheckUsePieChartHeaders.Enabled = False
            lblAnchor.Enabled = False
            txtPieChartXMax.Enabled = False
            txtPieChartXMin.Enabled = False
            txtPieChartYMax.Enabled = False
            txtPieChartYMin.Enabled = False
            lblXMax.Enabled = False
            lblXMin.Enabled = False
            lblYMax.Enabled = False
            lblYMin.Enabled = False

            lblLegendMaxWidth.Enabled = False
            lblLegendMinWidth.Enabled = False
            lblLegend.Enabled = False
            txtLegendMaxWidth.Enabled = False
            txtLegendMinWidth.Enabled = False

        End If

    End Sub

End Class
