' Shows the keys of the given hashtable as gage names in a drop-down list and selects the first
' one. OK sets bOK and only hides the form, so the caller can still read the chosen gage. Cancel,
' or closing the form by hand, sets the shared HMSGageSelectionForms.GageSelectionForm reference
' to Nothing.
Imports ESRI.PRIREFEN.ApFramework

Public Class frmGageSelection
    Private m_hash As Hashtable
    Public bOK As Boolean

    Private m_helptopic As String = "::/GARNEMEX-GeoHMS_Users_Manual_Version_10.1.htm#Design_Gage"
    Public Sub New( _
        ByVal hash As System.Collections.Hashtable)

        m_hash = hash
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        Dim s As String
        For Each s In hash.Keys
            Me.cboGages.Items.Add(s)
        Next s
        ' An empty table leaves the list empty, so the first gage is selected only when there is one.
        If Me.cboGages.Items.Count > 0 Then
            Me.cboGages.SelectedIndex = 0
        End If
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        bOK = True
        ' Hiding instead of closing keeps the form and its selection alive for the caller.
        Me.Hide()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        HMSGageSelectionForms.GageSelectionForm = Nothing
        Me.Close()
    End Sub

    Private Sub btnHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnHelp.Click
        apProgMgr.pUtils.OpenHelpFile(0, AppPath() & helpFileName & m_helptopic, "", "")
    End Sub

    Private Sub GageSelection_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Closes started by the program or the system leave the shared reference set.
        If e.CloseReason = CloseReason.UserClosing Then
            HMSGageSelectionForms.GageSelectionForm = Nothing
        End If
    End Sub
End Class
