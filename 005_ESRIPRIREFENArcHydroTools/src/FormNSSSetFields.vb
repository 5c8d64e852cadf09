''' <summary>
''' Shows a dialog for reviewing fields and editing the percent range each one allows. init resets
''' the grid and fills it from the given ApFields, one row per field. Each row shows the field's
''' name, its value, and the DefaultRange taken from the field's additional parameters. OK checks
''' every range entry and writes valid entries back into those parameters. bCancelled starts out
''' True and becomes False only after a successful OK, so the caller reads it once the dialog has
''' closed or been hidden.
''' </summary>
Friend Class FormNSSSetFields
    Inherits System.Windows.Forms.Form
    Public bCancelled As Boolean
    Public cApFields As ApFramework.ApFields

    Private Const nEditCol As Integer = 3
    Private Sub Form_QueryUnload(ByVal Cancel As Integer, ByVal UnloadMode As Integer)

        bCancelled = True
    End Sub

    Public Sub init(ByRef cApFieldsIn As ApFramework.ApFields)
        Try

            Me.chkSameRegion.Checked = True
            ' Start out cancelled, so that any way of leaving the dialog other than a successful
            ' OK reports a cancel.
            bCancelled = True
            ' Rebuild the columns before filling the grid, so a repeated init does not stack extra
            ' columns.
            ResetdgvFields()
            cApFields = cApFieldsIn
            FilldgvFields(cApFields)
        Catch ex As Exception
        End Try
    End Sub

    Public Sub ResetdgvFields()
        ' Column order FIELD, VALUE, RANGE is fixed, because the fill, the OK check and the hover
        ' code all read cells by index 0, 1 and 2.
        With dgvFields
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
            .Columns.Clear()
            .Columns.Add("FIELD", "FIELD")
            .Columns.Add("VALUE", "VALUE")
            .Columns.Add("RANGE", "RANGE (%)")
        End With

    End Sub

    Public Sub FilldgvFields(ByVal cApFields As ApFramework.ApFields)
        Try
            Dim lrow As Integer = 0
            Dim cApField As ApFramework.ApField
            Dim strDefaultRange As String
            Dim dCol As ApFramework.dCollection
            Dim strFormat As String

            ' Add all rows at once, then fill them in order using lrow.
            dgvFields.Rows.Add(cApFields.Count)
            dgvFields.Columns(0).ReadOnly = True
            dgvFields.Columns(1).ReadOnly = True
            ' Only the RANGE column can be edited.
            dgvFields.Columns(2).ReadOnly = False

            For Each cApField In cApFields.Values
                dgvFields(0, lrow).Value = cApField.Name
                strDefaultRange = ""
                strFormat = ""
                ' Read the additional parameters as key=value pairs separated by ";". An example
                ' is "DefaultRange=10;Format=0.00".
                dCol = cApField.GetAdditionalParams("", ";", "=", False)
                If Not dCol Is Nothing Then
                    strDefaultRange = CStr(dCol.GetValueString("DefaultRange", ""))
                    strFormat = CStr(dCol.GetValueString("Format", ""))
                End If

                ' An empty or blank range is shown as NA, which the OK check accepts.
                If Trim(strDefaultRange) = "" Then strDefaultRange = "NA"
                If strFormat = "" Then strFormat = "0.0000"

                ' Numbers are shown in the field's Format, or in "0.0000" if none is set. For
                ' example, 12.3 is shown as 12.3000. Values that are not numbers are shown
                ' unchanged.
                If IsNumeric(cApField.Value) Then
                    dgvFields(1, lrow).Value = Format(CDbl(cApField.Value), strFormat)
                Else
                    dgvFields(1, lrow).Value = cApField.Value
                End If
                dgvFields(2, lrow).Value = strDefaultRange
                lrow = lrow + 1
            Next cApField

        Catch ex As Exception
        End Try

    End Sub
    Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        bCancelled = True
        Me.Hide()
    End Sub


    Private Sub cmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click
        Dim rowCount As Object
        Dim strValue As String
        Dim k As Integer

        rowCount = dgvFields.RowCount()
        Try
            Dim strField As String
            Dim bValid As Boolean

            ' Rows are checked and written back one at a time.
            For k = 0 To rowCount - 1
                bValid = True

                'tag name is key for cApFields
                strField = dgvFields(0, k).Value
                strValue = dgvFields(2, k).Value
                ' An entry is valid if it is a number above zero, or NA in any letter case. So "0"
                ' and "-5" are rejected, while "na" is accepted.
                If IsNumeric(strValue) Then
                    If CDbl(strValue) <= 0 Then
                        bValid = False
                    End If
                Else
                    If Not UCase(Trim(strValue)) = "NA" Then
                        bValid = False
                    End If
                End If

                If Not bValid Then
                    MsgBox(strValue & " is not a valid range entry. Value should be either a positive number (percent) or NA.", MsgBoxStyle.OkOnly, "Simila Gage Selection.")
                    ' Stopping here leaves the dialog open and bCancelled still True. Rows before
                    ' this one have already been written back.
                    Exit Sub
                Else
                    Dim cApField As ApFramework.ApField
                    cApField = cApFields.GetApFieldByTagName(strField)
                    Dim dCol As ApFramework.dCollection = Nothing
                    If Not cApField Is Nothing Then dCol = cApField.GetAdditionalParams("", ";", "=", False)
                    ' The range is stored exactly as typed, including NA, under the DefaultRange
                    ' key.
                    If Not dCol Is Nothing Then dCol.SetValue(strValue, "DefaultRange")

                End If
            Next k
            bCancelled = False
            ' OK closes the form, while Cancel only hides it.
            Me.Close()

        Catch ex As Exception
        End Try

    End Sub

    Private Sub CmdHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CmdHelp.Click
        Try
            ApFramework.ApConfigWork.apProgMgr.pUtils.OpenHelpFile(0, ApHydro.ApConfig.AppPath & ApConfigAHT.helpFileName, m_helptopic, "")


        Catch ex As Exception
        End Try
    End Sub

    Private m_helptopic As String = "::/ARCHYDRO_rtf/Similar_Gage_Selection"
    Private Sub dgvFields_CellMouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles dgvFields.CellMouseMove
        Try
            ' Header cells report row index -1, so they are skipped.
            If e.RowIndex > -1 Then
                Dim strName As String = dgvFields(0, e.RowIndex).Value
                If Not strName = "" Then
                    Dim cApField As ApFramework.ApField
                    cApField = cApFields.GetApFieldByTagName(strName)
                    If Not cApField Is Nothing Then
                        Me.ToolStripStatusLabel1.Text = cApField.Desc
                    End If
                End If

            End If
        Catch ex As Exception
            ' If the lookup throws, the status text is cleared instead of leaving an old
            ' description showing.
            ToolStripStatusLabel1.Text = ""
        End Try

    End Sub

End Class
