''' <summary>
''' Dialog that gathers a point name and description, pre-filled through setNameDesc and titled
''' through setTitle. OK and Cancel set bOk and only hide the form, so the caller can read bOk and
''' the text boxes afterwards and reuse the same instance.
''' </summary>
Public Class frmProjectPoints
    Public m_helptopic As String = "::/GARNEMEX-GeoHMS_Users_Manual_Version_10.1.htm#Start_New_Project"
    Public bOk As Boolean = False
    Sub New()
        InitializeComponent()
    End Sub

    Public Sub setTitle(ByVal sTitle As String)
        Me.Text = sTitle
    End Sub
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        bOk = False
        ' Hiding instead of closing keeps the form and its entered values available to the caller.
        Me.Hide()
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        bOk = True
        Me.Hide()
    End Sub
    Public Sub setNameDesc(ByVal sName As String, ByVal sDesc As String)
        Me.txtPointName.Text = sName
        Me.txtDescription.Text = sDesc
    End Sub

    Private Sub btnHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnHelp.Click
        ApFramework.ApConfigWork.apProgMgr.pUtils.OpenHelpFile(0, ApConfig.AppPath & ApConfig.helpFileName & Me.m_helptopic, "", "")
    End Sub
End Class
