' Written for the build: the source selection dialog of the deposition commands (its files are not in the tree),
' with the controls and fields its callers use. The callers fill the source, boundary and group lists, show it
' modally, then read the choices; m_bCancel stays True unless OK closes it.
Imports ESRI.PRIREFEN.ApFramework

Public Class frmSelectSources
    Public m_bCancel As Boolean = True
    Public m_sourceDescList As SortedList
    Public m_sourceValueList As SortedList
    Public m_bndDescList As SortedList
    Public m_groupValueList As SortedList
    Public m_groupSourceIDRef As SortedList

    Private Sub frmSelectSources_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Try
            ' Defaults from the MiviBex section of the config, where set.
            Dim sNode As String = ApConfig.ConfigNodeName(ApConfigIXDEZO.XML_CONFIG)
            Dim s As String
            s = Param(sNode, ApConfigIXDEZO.K_EPAXMLPLOTCHART) : If s <> "" Then chkChart.Checked = CBool(s)
            s = Param(sNode, ApConfigIXDEZO.K_EPAXMLVISUALIZEMAP) : If s <> "" Then chkMap.Checked = CBool(s)
            s = Param(sNode, ApConfigIXDEZO.K_EPAXMLCLASSIFICATIONMETHOD) : If cboClassMethod.Items.Contains(s) Then cboClassMethod.SelectedItem = s
            s = Param(sNode, ApConfigIXDEZO.K_EPAXMLBREAKCOUNT) : If IsNumeric(s) Then cboClasses.Text = s
            s = Param(sNode, ApConfigIXDEZO.K_EPAXMLDISPLAYVALUEAS) : If UCase(s) = "PERCENT" Then radPct.Checked = True
            s = Param(sNode, ApConfigIXDEZO.K_EPAXMLUPDATELEGEND) : If s <> "" Then radUpdateAllLegend.Checked = CBool(s) : radKeepLegend.Checked = Not CBool(s)
            s = Param(sNode, ApConfigIXDEZO.K_EPAXMLDISPLAYBACKGROUNDRANGE) : If s <> "" Then chkRange.Checked = CBool(s)
            SetColor(btnColor1, Param(sNode, ApConfigIXDEZO.K_EPAXMLSTARTCOLOR))
            SetColor(btnColor3, Param(sNode, ApConfigIXDEZO.K_EPAXMLMIDDLECOLOR))
            SetColor(btnColor2, Param(sNode, ApConfigIXDEZO.K_EPAXMLENDCOLOR))
        Catch ex As Exception
        End Try
        If cboBndSource.Items.Count > 0 AndAlso cboBndSource.SelectedIndex < 0 Then cboBndSource.SelectedIndex = 0
        UpdateControls()
    End Sub

    Private Function Param(ByVal sNode As String, ByVal sName As String) As String
        If ApConfigWork.apProgMgr Is Nothing Then Return ""
        Return ApConfigWork.apProgMgr.GetFunctionParam(sNode, ApConfigIXDEZO.K_EPAXMLFUNCTIONNAME, sName, "", "")
    End Function

    ''' <summary>A colour setting is "R,G,B".</summary>
    Private Sub SetColor(ByVal btn As Button, ByVal sRGB As String)
        Dim parts() As String = Split(sRGB, ",")
        If parts.Length = 3 AndAlso IsNumeric(parts(0)) AndAlso IsNumeric(parts(1)) AndAlso IsNumeric(parts(2)) Then
            btn.BackColor = Color.FromArgb(CInt(parts(0)), CInt(parts(1)), CInt(parts(2)))
        End If
    End Sub

    ''' <summary>The count boxes go with their options; the range needs a boundary other than None.</summary>
    Private Sub UpdateControls() Handles radSlice.CheckedChanged, radContributors.CheckedChanged, radSliceDomain.CheckedChanged, radDomain.CheckedChanged, cboBndSource.SelectedIndexChanged, chkMap.CheckedChanged
        cboSlicesSources.Enabled = radSlice.Checked
        lbContributors.Enabled = radContributors.Checked
        lbGroupsSources.Enabled = radContributors.Checked
        cboSlicesDomain.Enabled = radSliceDomain.Checked
        lbDomain.Enabled = radDomain.Checked
        lbGroupsDomain.Enabled = radDomain.Checked
        chkRange.Enabled = cboBndSource.Text <> "" AndAlso cboBndSource.Text <> "None"
        grpMap.Enabled = chkMap.Checked
    End Sub
    Private Sub btnColor_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnColor1.Click, btnColor2.Click, btnColor3.Click
        Dim btn As Button = CType(sender, Button)
        ColorDialog1.Color = btn.BackColor
        If ColorDialog1.ShowDialog() = DialogResult.OK Then btn.BackColor = ColorDialog1.Color
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOK.Click
        m_bCancel = False
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnCancel.Click
        m_bCancel = True
        Me.Close()
    End Sub
End Class
