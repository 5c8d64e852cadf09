' Offers the hashtable's keys in a combo box so the user can pick one; OK sets bOK and only hides
' the form, while Cancel or a user close clears the shared HMSParamSelectionForms.SelectLookupForm
' reference.
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.PRIREFEN.ApFramework

Public Class frmSelectLookupParam
    Dim m_hash As Hashtable
    Public bOK As Boolean
    Public sHelpTopic As String

    Public Sub New(ByVal hash As Hashtable)
        m_hash = hash

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        Dim sLookupFile As String
        ' Hashtable keys come back in no fixed order, so the list order, and which entry is
        ' selected first, is not predictable.
        For Each sLookupFile In hash.Keys
            Me.cboParam.Items.Add(sLookupFile)
        Next
        ' An empty hashtable makes this throw, because index 0 does not exist.
        Me.cboParam.SelectedIndex = 0
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        bOK = True
        ' Hiding keeps the form and its selection alive for whoever holds the shared reference.
        Me.Hide()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        HMSParamSelectionForms.SelectLookupForm = Nothing
        Me.Close()
    End Sub

    Private Sub btnHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnHelp.Click
        ' sHelpTopic is appended directly to the help file path, so the caller must set it before
        ' Help is clicked.
        apProgMgr.pUtils.OpenHelpFile(0, ApConfig.AppPath() & ApConfig.helpFileName & sHelpTopic, "", "")
    End Sub

    Private Sub SelectLookupParam_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles MyBase.FormClosing
        If (e.CloseReason = CloseReason.UserClosing) Then
            HMSParamSelectionForms.SelectLookupForm = Nothing
        End If
    End Sub
End Class
