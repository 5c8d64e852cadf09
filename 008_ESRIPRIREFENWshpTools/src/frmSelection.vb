' A checked-list dialog lets the user choose which ApFields are marked Required. init fills the
' list with one entry per field and sets the initial checks; item changes and OK copy each check
' back into its field's Required flag. The select-all box is kept in step through the
' biniIndividual guard, so that syncing it never re-checks every item. bCancelled is set at load
' and by Cancel, and is cleared only by a successful OK.
Option Explicit On
Friend Class frmSelection
    Inherits System.Windows.Forms.Form

    Public bCancelled As Boolean
    Public cApFields As ApFramework.ApFields
    ''' <summary>
    ''' While True, a programmatic change to chkSelectAll only shows state and is not pushed to the
    ''' items.
    ''' </summary>
    Private biniIndividual As Boolean
    Private CallerID As Short

    Private Sub chkSelectAll_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkSelectAll.CheckStateChanged

        Dim bCheck As Boolean

        ' Only a user click on the box copies its state onto every item.
        If biniIndividual = False Then
            If chkSelectAll.CheckState = System.Windows.Forms.CheckState.Checked Then
                bCheck = True
            Else
                bCheck = False
            End If
            Dim iCount As Short = CShort(lstFields.Items.Count)
            Dim i As Short
            If iCount > 0 Then
                For i = 0 To iCount - 1
                    Me.lstFields.SetItemChecked(i, bCheck)
                Next
            End If
        End If

    End Sub

    Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        bCancelled = True
        Me.Hide()

    End Sub


    Function init(ByRef cApFieldsIn As ApFramework.ApFields, _
                  Optional ByRef CallerIDIn As Short = 0, _
                  Optional ByRef bSelectAllFields As Boolean = False) As Boolean

        cApFields = cApFieldsIn
        Me.lstFields.Items.Clear()
        CallerID = CallerIDIn


        Dim cF As ApFramework.ApField
        Dim iCount As Short
        Dim i As Integer
        For Each cF In cApFields.Values
            If cF.Desc <> "" And cF.Desc <> cF.TagName Then
                ' Pads the tag to 25 characters so the descriptions line up: an 8-character tag
                ' gets 17 spaces, and a tag longer than 25 gets a fixed 5.
                iCount = CShort(25 - Len(cF.TagName))
                If iCount < 0 Then iCount = 5
                i = Me.lstFields.Items.Add(cF.TagName + Space(iCount) + " [" & cF.Desc & "]")
            Else
                i = Me.lstFields.Items.Add(cF.TagName)
            End If

            If Not bSelectAllFields Then
                Me.lstFields.SetItemChecked(i, cF.Required)
            Else
                ' In select-all mode every field except IMPERV2MI is checked; the match ignores
                ' case and outer spaces.
                If Not UCase(Trim(cF.TagName)) = "IMPERV2MI" Then
                    Me.lstFields.SetItemChecked(i, True)
                End If
            End If

            If Me.lstFields.GetItemChecked(i) = True Then i = i

        Next cF
        ' Raises the guard so that syncing the box does not overwrite the checks set above.
        biniIndividual = True
        Me.chkSelectAll.Checked = AllItemsSelected()
        biniIndividual = False
    End Function

    Private Sub cmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click
        Dim i, iCount As Short
        Dim sTag As String
        Dim sStr() As String = Nothing

        iCount = 0
        For i = 0 To lstFields.Items.Count - 1
            If lstFields.GetItemChecked(i) Then iCount = CShort(iCount + 1)

            sTag = CStr(lstFields.Items.Item(i))
            ' Splitting at "[" and trimming the first part recovers the tag from either label
            ' form.
            Dim iC As Short = ApFramework.ApConfigBasic.StringParser(sTag, "[", sStr)
            sTag = Trim(sStr(0))
            cApFields.GetApFieldByTagName(sTag).Required = lstFields.GetItemChecked(i)
        Next i

        ' At least one checked item is required only when CallerID is 0; the dialog stays open
        ' after the message.
        If iCount = 0 And CallerID = 0 Then
            MsgBox("You need to select at least one parameter.", MsgBoxStyle.OkOnly)
            Exit Sub
        Else
            bCancelled = False
            Me.Close()
        End If

    End Sub

    Private Sub frmSelection_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        ' Starts as cancelled, so closing the form any way but a successful OK reads as a cancel.
        bCancelled = True
        biniIndividual = False

    End Sub

    Private Sub lstFields_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles lstFields.SelectedIndexChanged

        Dim sTag As String
        Dim sStr() As String = Nothing

        ' Writes the selected item's current check state into its field, then resyncs the
        ' select-all box under the guard.
        sTag = CStr(Me.lstFields.Text)
        Dim iC As Short = ApFramework.ApConfigBasic.StringParser(sTag, "[", sStr)
        sTag = Trim(sStr(0))
        cApFields.GetApFieldByTagName(sTag).Required = Me.lstFields.GetItemChecked(Me.lstFields.SelectedIndex)

        biniIndividual = True
        Me.chkSelectAll.Checked = AllItemsSelected()
        biniIndividual = False

    End Sub

    Private Sub chkSelectAll_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles chkSelectAll.CheckedChanged

    End Sub

    Private Function AllItemsSelected() As Boolean
        ' An empty list also counts as all selected, because 0 equals 0.
        AllItemsSelected = (Me.lstFields.CheckedItems.Count = Me.lstFields.Items.Count)
    End Function
End Class
