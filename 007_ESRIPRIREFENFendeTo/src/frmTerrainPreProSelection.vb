' Lets the user choose a terrain preprocessing method and enter a stream threshold. The caller
' must fill m_hash before loading, because its keys become the method choices. OK returns only
' with a numeric threshold, then hides the form so bOK and the inputs stay readable.
Imports System.Windows.Forms

Public Class frmTerrainPreProSelection

    Public m_hash As Hashtable
    Public bOK As Boolean

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click

        ' IsNumeric accepts values such as "1.5" or "-3", so whole numbers are not enforced here.
        If Not IsNumeric(txtCells.Text) Then
            MsgBox("Enter a numeric value for stream threshold!")
            Exit Sub
        End If

        bOK = True
        Me.Hide()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        HMSTerrainPreproSelectionForms.TerrainMethodForm = Nothing
        Me.Close()
    End Sub

    Private Sub btnHelp_Click(sender As System.Object, e As System.EventArgs) Handles btnHelp.Click
        ApFramework.ApConfigWork.apProgMgr.pUtils.OpenHelpFile(0, ApConfig.AppPath & ApConfig.helpFileName, "Terrain Preprocessing", "")
    End Sub

    Private Sub TerrainPreProSelection_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        'Load the combo box with the extraction methods
        Dim sMethod As String
        ' Hashtable keys come out in no set order, so the list order and the default first entry
        ' need not match insertion order.
        Dim ValuesCollection As ICollection = m_hash.Keys
        For Each sMethod In ValuesCollection
            cboMethods.Items.Add(sMethod)
        Next
        cboMethods.SelectedIndex = 0

    End Sub

End Class
