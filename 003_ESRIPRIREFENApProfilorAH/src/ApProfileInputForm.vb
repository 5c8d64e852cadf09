Imports ESRI.PRIREFEN.ApFramework

''' <summary>
''' Written for the build (the project's own form was missing; members from its caller ApToolLineProfile.FindLayers):
''' the layer form of the Polyline Profile tool. Besides the layers (laid out by frmInputs) it lets the user choose
''' the model whose fields hold the flows (each flow item takes its name and short name, so e.g. "B" reads B_Q100),
''' the return periods to profile (a flow item's Selected) and whether the lines run from downstream.
''' </summary>
Public Class ApProfileInputForm
    Inherits frmInputs

    Public lFlowItems As List(Of ApFlowItem)
    Public lModelNames As List(Of ApFlowModelName)
    Friend WithEvents chkFromDownStream As New CheckBox With {.Text = "From downstream", .AutoSize = True, .Left = 8, .Top = 84}
    Friend WithEvents cboModel As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Left = 60, .Top = 4, .Width = 150}
    Friend WithEvents clbReturnYears As New CheckedListBox With {.Left = 8, .Top = 30, .Width = 202, .Height = 50, .MultiColumn = True, .CheckOnClick = True}
    Private ReadOnly pnlProfile As New Panel With {.Dock = DockStyle.Bottom, .Height = 108}

    Public Sub New()
        MyBase.New()
        pnlProfile.Controls.Add(New Label With {.Text = "Model", .Left = 8, .Top = 7, .AutoSize = True})
        pnlProfile.Controls.Add(cboModel)
        pnlProfile.Controls.Add(clbReturnYears)
        pnlProfile.Controls.Add(chkFromDownStream)
        Me.Controls.Add(pnlProfile)
    End Sub

    Public Overrides Function Init(ByVal dUserFormParams As dCollection, ByVal pApProgMgrIn As ApProgworkMgr, ByVal pProcessorIn As ApInputProcessor) As System.Drawing.Point
        Init = MyBase.Init(dUserFormParams, pApProgMgrIn, pProcessorIn)
        Me.Height = Me.Height + pnlProfile.Height
        cboModel.Items.Clear()
        If lModelNames IsNot Nothing Then
            For Each oModel As ApFlowModelName In lModelNames
                cboModel.Items.Add(oModel.Name)
            Next
        End If
        clbReturnYears.Items.Clear()
        If lFlowItems IsNot Nothing Then
            For Each oItem As ApFlowItem In lFlowItems
                clbReturnYears.Items.Add(oItem.FlowName, oItem.Selected)
            Next
        End If
        If cboModel.Items.Count > 0 Then cboModel.SelectedIndex = 0
    End Function

    Private Sub cboModel_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cboModel.SelectedIndexChanged
        If cboModel.SelectedIndex < 0 OrElse lFlowItems Is Nothing Then Exit Sub
        Dim oModel As ApFlowModelName = lModelNames(cboModel.SelectedIndex)
        For Each oItem As ApFlowItem In lFlowItems
            oItem.ModelName = oModel.Name
            oItem.ModelShortName = oModel.ShortName
        Next
    End Sub

    Private Sub clbReturnYears_ItemCheck(ByVal sender As Object, ByVal e As ItemCheckEventArgs) Handles clbReturnYears.ItemCheck
        lFlowItems(e.Index).Selected = (e.NewValue = CheckState.Checked)
    End Sub
End Class
