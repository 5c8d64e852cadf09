' A dialog for impact delineation. OK and Cancel both only hide the form, so the caller can still
' read bCancel afterwards, and Help opens the configured help file at the delineation topic.
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro

Public Class frmImpactDelineation

    ''' <summary>
    ''' Starts True and is cleared only by OK, so Cancel or any other dismissal leaves it True.
    ''' </summary>
    Public bCancel As Boolean = True
    Private m_helptopic As String = "::/ARCHYDRO_rtf/Impact_Delineation"
    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Me.Hide()
    End Sub

    Private Sub cmdHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdHelp.Click
        apProgMgr.pUtils.OpenHelpFile(0, ApConfig.AppPath() + ApConfig.helpFileName, _
                    m_helptopic, "")
    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        bCancel = False
        Me.Hide()
    End Sub
End Class
