''' <summary>
''' Lets the user pick which ApFields are required through a checked list, with a Select All box
''' kept in step with the items. init fills the list from the fields and saves each field's original
''' Required value by TagName. Changing the selection writes Required back immediately, OK writes it
''' again for every item, and Cancel restores the saved values. Item labels may carry a padded
''' description after "[", so tag names are recovered by cutting at that bracket and trimming.
''' biniIndividual stops the Select All handler from overwriting the list while the box is being
''' synced to it.
''' </summary>
Friend Class FormSelectParameters
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Set True on load, so closing the form any way other than OK reads as cancelled.
    ''' </summary>
    Public bCancelled As Boolean
    Public cApFields As ApFramework.ApFields
    ''' <summary>
    ''' True only while the list handler updates Select All, so that update does not re-check or
    ''' uncheck every item.
    ''' </summary>
    Dim biniIndividual As Boolean
    Dim CallerID As Short
    ''' <summary>
    ''' Number of checked items recorded on OK; set to 0 when OK is refused.
    ''' </summary>
    Public selectionCount As Integer = 0
    ''' <summary>
    ''' Required value each field had when init ran, keyed by TagName, used to undo edits on Cancel.
    ''' </summary>
    Private origRequired As New System.Collections.Generic.Dictionary(Of String, Boolean)
    Private Sub chkSelectAll_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkSelectAll.CheckStateChanged
        Dim nItem, nItems As Short
        Dim brequired As Boolean

        ' Skipped during the list handler's sync; otherwise changing the box would force every
        ' item to its state.
        If Not biniIndividual Then
            If chkSelectAll.CheckState = System.Windows.Forms.CheckState.Checked Then
                brequired = True
            Else
                brequired = False
            End If
            ' setting all required values
            nItems = lstFields.Items.Count
            If nItems > 0 Then
                For nItem = 0 To nItems - 1
                    lstFields.SetItemChecked(nItem, brequired)
                Next
            End If
        End If

    End Sub

    Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        bCancelled = True
        RestoreRequired()
        Me.Hide()
    End Sub

    ''' <summary>
    ''' Needed because selection changes set Required on the fields right away. Restoring returns
    ''' them to their init values and empties the saved copy.
    ''' </summary>
    Private Sub RestoreRequired()
        If cApFields Is Nothing Then Return
        For Each cApField As ApFramework.ApField In cApFields.Values
            If origRequired.ContainsKey(cApField.TagName) Then cApField.Required = origRequired(cApField.TagName)
        Next
        origRequired.Clear()
    End Sub

    Public Function init(ByRef cApFieldsIn As ApFramework.ApFields, Optional ByRef CallerIDIn As Short = 0, _
                                      Optional ByRef bSelectAllFields As Boolean = False) As Boolean
        Dim nSpace As Short
        Dim cApField As ApFramework.ApField
        Dim index As Integer

        cApFields = cApFieldsIn
        lstFields.Items.Clear()
        origRequired.Clear()
        Dim bChkAll As Boolean = True
        CallerID = CallerIDIn

        ' And populate checklist box with corresponding names
        For Each cApField In cApFields.Values
            origRequired(cApField.TagName) = cApField.Required
            If cApField.Desc <> "" And cApField.Desc <> cApField.TagName Then
                ' Pads the tag to 25 characters before the description: a 4-character tag gets 21
                ' spaces, and a tag longer than 25 gets 5.
                nSpace = 25 - Len(cApField.TagName)
                If nSpace < 0 Then nSpace = 5
                index = lstFields.Items.Add(cApField.TagName & Space(nSpace) & " [" & cApField.Desc & "]")
            Else
                index = lstFields.Items.Add(cApField.TagName)
            End If
            ' In select-all mode every field is checked except IMPERV2MI (compared trimmed and
            ' uppercased), which stays unchecked as a new item.
            If Not bSelectAllFields Then
                lstFields.SetItemChecked(index, cApField.Required)
            Else ' need to exclude this one
                If UCase(Trim(cApField.TagName)) <> "IMPERV2MI" Then
                    lstFields.SetItemChecked(index, True)
                End If
            End If

            If Not lstFields.GetItemChecked(index) Then bChkAll = False

        Next


        ' The box is checked only if every added item ended up checked.
        chkSelectAll.Checked = bChkAll
    End Function

    Private Sub cmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click
        Dim nItem, nItems, nRequired As Short
        Dim tagName As String
        Dim parse() As String
        nRequired = 0
        ' An empty selection is refused only for CallerID 0; other callers may accept no
        ' parameters.
        If lstFields.CheckedItems.Count = 0 And CallerID = 0 Then
            selectionCount = 0
            MsgBox("You need to select at least one parameter.")
            Exit Sub
        End If
        nItems = lstFields.Items.Count - 1
        For nItem = 0 To nItems
            ' setting all required values
            If lstFields.GetItemChecked(nItem) Then
                nRequired = nRequired + 1
            End If

            tagName = lstFields.Items(nItem)
            ' Splits the label at "[" and trims it, so "AREA" plus padding plus " [desc]" yields
            ' "AREA" for the field lookup.
            Dim i As Short = ApFramework.ApConfigBasic.StringParser(tagName, "[", parse)
            tagName = Trim(parse(0))
            '8/12/2010 for AHP2.0
            cApFields.GetApFieldByTagName(tagName).Required = lstFields.GetItemChecked(nItem)
        Next
        selectionCount = nRequired
        bCancelled = False
        Me.Close()
    End Sub

    Private Sub frmSelection_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        bCancelled = True
        biniIndividual = False
    End Sub

    Private Sub lstFields_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles lstFields.SelectedIndexChanged

        Dim tagName As String
        Dim parse() As String
        tagName = lstFields.Text
        Dim i As Short = ApFramework.ApConfigBasic.StringParser(tagName, "[", parse)
        tagName = Trim(parse(0))
        ' Writes the selected item's checked state to its field at once, then syncs Select All
        ' with biniIndividual set so the box change does not cascade back into the list.
        cApFields.GetApFieldByTagName(tagName).Required = lstFields.GetItemChecked(lstFields.SelectedIndex)
        biniIndividual = True
        chkSelectAll.Checked = AllItemsSelected()
        biniIndividual = False
    End Sub

    Private Sub chkSelectAll_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkSelectAll.CheckedChanged

    End Sub
    Private Function AllItemsSelected() As Boolean

        If lstFields.CheckedItems.Count = lstFields.Items.Count Then
            Return True
        Else
            Return False
        End If

    End Function

End Class
