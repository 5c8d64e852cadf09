Imports ESRI.PRIREFEN.ApFramework

Public Class frmHMSUnitSelection
    Private m_unitDomain As ESRI.ArcGIS.Geodatabase.ICodedValueDomain
    Public bok As Boolean
    Private m_helptopic As String = "::/GARNEMEX-GeoHMS_Users_Manual_Version_10.1.htm#Map to HMS Units"
    Public Sub New( _
    ByVal unitDomain As ESRI.ArcGIS.Geodatabase.ICodedValueDomain)

        ' The domain is kept here and read on Load, so the list fills when the form is first
        ' shown.
        m_unitDomain = unitDomain
        bok = False
        ' This call is required by the Windows Form Designer.
        InitializeComponent()


    End Sub

    Private Sub HMSUnitSelection_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If e.CloseReason = CloseReason.UserClosing Then
            HMSUnitSelectionForms.UnitSelectionForm = Nothing
        End If
    End Sub

    Private Sub HMSUnitSelection_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim functions As New HMSFunctions
        If Not m_unitDomain Is Nothing Then
            functions.PopulateComboBoxFromDomain(m_unitDomain, Me.cboUnits)
        End If
        ' A null domain leaves the list empty, and selecting index 0 on an empty list throws,
        ' so the first item is selected only when the list has one.
        If cboUnits.Items.Count > 0 Then
            cboUnits.SelectedIndex = 0
        End If
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        bok = True
        ' Hide keeps the form and the chosen unit alive for the caller; bok records that OK was
        ' pressed.
        Me.Hide()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        HMSUnitSelectionForms.UnitSelectionForm = Nothing
        Me.Close()
    End Sub

    Private Sub btnHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnHelp.Click
        apProgMgr.pUtils.OpenHelpFile(0, AppPath() & helpFileName & m_helptopic, "", "")
    End Sub
End Class
