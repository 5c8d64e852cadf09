' Written for the build: the designer part of frmSelectSources (see frmSelectSources.vb).
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSelectSources
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then components.Dispose()
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.grpSources = New System.Windows.Forms.GroupBox()
        Me.radSlice = New System.Windows.Forms.RadioButton()
        Me.cboSlicesSources = New System.Windows.Forms.ComboBox()
        Me.radContributors = New System.Windows.Forms.RadioButton()
        Me.lbContributors = New System.Windows.Forms.ListBox()
        Me.lbGroupsSources = New System.Windows.Forms.ListBox()
        Me.lblBnd = New System.Windows.Forms.Label()
        Me.cboBndSource = New System.Windows.Forms.ComboBox()
        Me.grpDomain = New System.Windows.Forms.GroupBox()
        Me.radSliceDomain = New System.Windows.Forms.RadioButton()
        Me.cboSlicesDomain = New System.Windows.Forms.ComboBox()
        Me.radDomain = New System.Windows.Forms.RadioButton()
        Me.lbDomain = New System.Windows.Forms.ListBox()
        Me.lbGroupsDomain = New System.Windows.Forms.ListBox()
        Me.chkRange = New System.Windows.Forms.CheckBox()
        Me.grpChart = New System.Windows.Forms.GroupBox()
        Me.chkChart = New System.Windows.Forms.CheckBox()
        Me.lblTitle = New System.Windows.Forms.Label()
        Me.txtChartTitle = New System.Windows.Forms.TextBox()
        Me.radValue = New System.Windows.Forms.RadioButton()
        Me.radPct = New System.Windows.Forms.RadioButton()
        Me.grpMapOptions = New System.Windows.Forms.GroupBox()
        Me.chkMap = New System.Windows.Forms.CheckBox()
        Me.grpMap = New System.Windows.Forms.Panel()
        Me.lblMethod = New System.Windows.Forms.Label()
        Me.cboClassMethod = New System.Windows.Forms.ComboBox()
        Me.lblClasses = New System.Windows.Forms.Label()
        Me.cboClasses = New System.Windows.Forms.ComboBox()
        Me.btnColor1 = New System.Windows.Forms.Button()
        Me.btnColor3 = New System.Windows.Forms.Button()
        Me.btnColor2 = New System.Windows.Forms.Button()
        Me.radUpdateAllLegend = New System.Windows.Forms.RadioButton()
        Me.radKeepLegend = New System.Windows.Forms.RadioButton()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.ColorDialog1 = New System.Windows.Forms.ColorDialog()
        Me.SuspendLayout()
        Me.grpSources.Location = New System.Drawing.Point(8, 8)
        Me.grpSources.Size = New System.Drawing.Size(300, 270)
        Me.grpSources.Name = "grpSources"
        Me.grpSources.Text = "Sources to chart"
        Me.radSlice.Location = New System.Drawing.Point(8, 20)
        Me.radSlice.Size = New System.Drawing.Size(160, 20)
        Me.radSlice.Name = "radSlice"
        Me.radSlice.Text = "Number of top contributors"
        Me.radSlice.Checked = True
        Me.cboSlicesSources.Location = New System.Drawing.Point(180, 20)
        Me.cboSlicesSources.Size = New System.Drawing.Size(60, 21)
        Me.cboSlicesSources.Name = "cboSlicesSources"
        Me.cboSlicesSources.Text = "5"
        Me.cboSlicesSources.Items.AddRange(New Object() {"3", "4", "5", "6"})
        Me.radContributors.Location = New System.Drawing.Point(8, 46)
        Me.radContributors.Size = New System.Drawing.Size(160, 20)
        Me.radContributors.Name = "radContributors"
        Me.radContributors.Text = "Selected contributors"
        Me.lbContributors.Location = New System.Drawing.Point(8, 70)
        Me.lbContributors.Size = New System.Drawing.Size(140, 150)
        Me.lbContributors.Name = "lbContributors"
        Me.lbContributors.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        Me.lbGroupsSources.Location = New System.Drawing.Point(154, 70)
        Me.lbGroupsSources.Size = New System.Drawing.Size(138, 150)
        Me.lbGroupsSources.Name = "lbGroupsSources"
        Me.lbGroupsSources.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        Me.lblBnd.Location = New System.Drawing.Point(8, 232)
        Me.lblBnd.Size = New System.Drawing.Size(60, 20)
        Me.lblBnd.Name = "lblBnd"
        Me.lblBnd.Text = "Boundary"
        Me.cboBndSource.Location = New System.Drawing.Point(70, 230)
        Me.cboBndSource.Size = New System.Drawing.Size(222, 21)
        Me.cboBndSource.Name = "cboBndSource"
        Me.cboBndSource.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.grpDomain.Location = New System.Drawing.Point(316, 8)
        Me.grpDomain.Size = New System.Drawing.Size(300, 270)
        Me.grpDomain.Name = "grpDomain"
        Me.grpDomain.Text = "Domain"
        Me.radSliceDomain.Location = New System.Drawing.Point(8, 20)
        Me.radSliceDomain.Size = New System.Drawing.Size(160, 20)
        Me.radSliceDomain.Name = "radSliceDomain"
        Me.radSliceDomain.Text = "Number of top sources"
        Me.cboSlicesDomain.Location = New System.Drawing.Point(180, 20)
        Me.cboSlicesDomain.Size = New System.Drawing.Size(60, 21)
        Me.cboSlicesDomain.Name = "cboSlicesDomain"
        Me.cboSlicesDomain.Text = "10"
        Me.cboSlicesDomain.Items.AddRange(New Object() {"5", "10", "20", "50"})
        Me.radDomain.Location = New System.Drawing.Point(8, 46)
        Me.radDomain.Size = New System.Drawing.Size(160, 20)
        Me.radDomain.Name = "radDomain"
        Me.radDomain.Text = "Selected sources"
        Me.radDomain.Checked = True
        Me.lbDomain.Location = New System.Drawing.Point(8, 70)
        Me.lbDomain.Size = New System.Drawing.Size(140, 150)
        Me.lbDomain.Name = "lbDomain"
        Me.lbDomain.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        Me.lbGroupsDomain.Location = New System.Drawing.Point(154, 70)
        Me.lbGroupsDomain.Size = New System.Drawing.Size(138, 150)
        Me.lbGroupsDomain.Name = "lbGroupsDomain"
        Me.lbGroupsDomain.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        Me.chkRange.Location = New System.Drawing.Point(8, 232)
        Me.chkRange.Size = New System.Drawing.Size(200, 20)
        Me.chkRange.Name = "chkRange"
        Me.chkRange.Text = "Show boundary range"
        Me.grpChart.Location = New System.Drawing.Point(8, 284)
        Me.grpChart.Size = New System.Drawing.Size(300, 110)
        Me.grpChart.Name = "grpChart"
        Me.grpChart.Text = "Chart"
        Me.chkChart.Location = New System.Drawing.Point(8, 20)
        Me.chkChart.Size = New System.Drawing.Size(120, 20)
        Me.chkChart.Name = "chkChart"
        Me.chkChart.Text = "Plot chart"
        Me.chkChart.Checked = True
        Me.lblTitle.Location = New System.Drawing.Point(8, 46)
        Me.lblTitle.Size = New System.Drawing.Size(40, 20)
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.Text = "Title"
        Me.txtChartTitle.Location = New System.Drawing.Point(50, 44)
        Me.txtChartTitle.Size = New System.Drawing.Size(240, 20)
        Me.txtChartTitle.Name = "txtChartTitle"
        Me.radValue.Location = New System.Drawing.Point(8, 74)
        Me.radValue.Size = New System.Drawing.Size(90, 20)
        Me.radValue.Name = "radValue"
        Me.radValue.Text = "Values"
        Me.radValue.Checked = True
        Me.radPct.Location = New System.Drawing.Point(100, 74)
        Me.radPct.Size = New System.Drawing.Size(90, 20)
        Me.radPct.Name = "radPct"
        Me.radPct.Text = "Percent"
        Me.grpMapOptions.Location = New System.Drawing.Point(316, 284)
        Me.grpMapOptions.Size = New System.Drawing.Size(300, 140)
        Me.grpMapOptions.Name = "grpMapOptions"
        Me.grpMapOptions.Text = "Map"
        Me.chkMap.Location = New System.Drawing.Point(8, 20)
        Me.chkMap.Size = New System.Drawing.Size(160, 20)
        Me.chkMap.Name = "chkMap"
        Me.chkMap.Text = "Visualize on the grid"
        Me.chkMap.Checked = True
        Me.grpMap.Location = New System.Drawing.Point(4, 40)
        Me.grpMap.Size = New System.Drawing.Size(292, 96)
        Me.grpMap.Name = "grpMap"
        Me.lblMethod.Location = New System.Drawing.Point(4, 4)
        Me.lblMethod.Size = New System.Drawing.Size(60, 20)
        Me.lblMethod.Name = "lblMethod"
        Me.lblMethod.Text = "Method"
        Me.cboClassMethod.Location = New System.Drawing.Point(70, 2)
        Me.cboClassMethod.Size = New System.Drawing.Size(150, 21)
        Me.cboClassMethod.Name = "cboClassMethod"
        Me.cboClassMethod.Text = "Natural Breaks (Jenks)"
        Me.cboClassMethod.Items.AddRange(New Object() {"Natural Breaks (Jenks)", "Equal Interval", "Quantile", "Geometrical Interval"})
        Me.lblClasses.Location = New System.Drawing.Point(224, 4)
        Me.lblClasses.Size = New System.Drawing.Size(20, 20)
        Me.lblClasses.Name = "lblClasses"
        Me.lblClasses.Text = "#"
        Me.cboClasses.Location = New System.Drawing.Point(244, 2)
        Me.cboClasses.Size = New System.Drawing.Size(44, 21)
        Me.cboClasses.Name = "cboClasses"
        Me.cboClasses.Text = "4"
        Me.cboClasses.Items.AddRange(New Object() {"3", "4", "5", "6", "7", "8", "9", "10"})
        Me.btnColor1.Location = New System.Drawing.Point(4, 30)
        Me.btnColor1.Size = New System.Drawing.Size(60, 23)
        Me.btnColor1.Name = "btnColor1"
        Me.btnColor1.Text = "Start"
        Me.btnColor1.BackColor = System.Drawing.Color.Lime
        Me.btnColor3.Location = New System.Drawing.Point(70, 30)
        Me.btnColor3.Size = New System.Drawing.Size(60, 23)
        Me.btnColor3.Name = "btnColor3"
        Me.btnColor3.Text = "Middle"
        Me.btnColor3.BackColor = System.Drawing.Color.Yellow
        Me.btnColor2.Location = New System.Drawing.Point(136, 30)
        Me.btnColor2.Size = New System.Drawing.Size(60, 23)
        Me.btnColor2.Name = "btnColor2"
        Me.btnColor2.Text = "End"
        Me.btnColor2.BackColor = System.Drawing.Color.Red
        Me.radUpdateAllLegend.Location = New System.Drawing.Point(4, 60)
        Me.radUpdateAllLegend.Size = New System.Drawing.Size(130, 20)
        Me.radUpdateAllLegend.Name = "radUpdateAllLegend"
        Me.radUpdateAllLegend.Text = "Update legend"
        Me.radUpdateAllLegend.Checked = True
        Me.radKeepLegend.Location = New System.Drawing.Point(140, 60)
        Me.radKeepLegend.Size = New System.Drawing.Size(140, 20)
        Me.radKeepLegend.Name = "radKeepLegend"
        Me.radKeepLegend.Text = "Keep legend"
        Me.btnOK.Location = New System.Drawing.Point(450, 436)
        Me.btnOK.Size = New System.Drawing.Size(75, 23)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Text = "OK"
        Me.btnCancel.Location = New System.Drawing.Point(536, 436)
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Controls.Add(Me.grpSources)
        Me.grpSources.Controls.Add(Me.radSlice)
        Me.grpSources.Controls.Add(Me.cboSlicesSources)
        Me.grpSources.Controls.Add(Me.radContributors)
        Me.grpSources.Controls.Add(Me.lbContributors)
        Me.grpSources.Controls.Add(Me.lbGroupsSources)
        Me.grpSources.Controls.Add(Me.lblBnd)
        Me.grpSources.Controls.Add(Me.cboBndSource)
        Me.Controls.Add(Me.grpDomain)
        Me.grpDomain.Controls.Add(Me.radSliceDomain)
        Me.grpDomain.Controls.Add(Me.cboSlicesDomain)
        Me.grpDomain.Controls.Add(Me.radDomain)
        Me.grpDomain.Controls.Add(Me.lbDomain)
        Me.grpDomain.Controls.Add(Me.lbGroupsDomain)
        Me.grpDomain.Controls.Add(Me.chkRange)
        Me.Controls.Add(Me.grpChart)
        Me.grpChart.Controls.Add(Me.chkChart)
        Me.grpChart.Controls.Add(Me.lblTitle)
        Me.grpChart.Controls.Add(Me.txtChartTitle)
        Me.grpChart.Controls.Add(Me.radValue)
        Me.grpChart.Controls.Add(Me.radPct)
        Me.Controls.Add(Me.grpMapOptions)
        Me.grpMapOptions.Controls.Add(Me.chkMap)
        Me.grpMapOptions.Controls.Add(Me.grpMap)
        Me.grpMap.Controls.Add(Me.lblMethod)
        Me.grpMap.Controls.Add(Me.cboClassMethod)
        Me.grpMap.Controls.Add(Me.lblClasses)
        Me.grpMap.Controls.Add(Me.cboClasses)
        Me.grpMap.Controls.Add(Me.btnColor1)
        Me.grpMap.Controls.Add(Me.btnColor3)
        Me.grpMap.Controls.Add(Me.btnColor2)
        Me.grpMap.Controls.Add(Me.radUpdateAllLegend)
        Me.grpMap.Controls.Add(Me.radKeepLegend)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnCancel)
        Me.AcceptButton = Me.btnOK
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(624, 468)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmSelectSources"
        Me.Text = "Select Sources"
        Me.ResumeLayout(False)
    End Sub
    Friend WithEvents grpSources As System.Windows.Forms.GroupBox
    Friend WithEvents radSlice As System.Windows.Forms.RadioButton
    Friend WithEvents cboSlicesSources As System.Windows.Forms.ComboBox
    Friend WithEvents radContributors As System.Windows.Forms.RadioButton
    Friend WithEvents lbContributors As System.Windows.Forms.ListBox
    Friend WithEvents lbGroupsSources As System.Windows.Forms.ListBox
    Friend WithEvents lblBnd As System.Windows.Forms.Label
    Friend WithEvents cboBndSource As System.Windows.Forms.ComboBox
    Friend WithEvents grpDomain As System.Windows.Forms.GroupBox
    Friend WithEvents radSliceDomain As System.Windows.Forms.RadioButton
    Friend WithEvents cboSlicesDomain As System.Windows.Forms.ComboBox
    Friend WithEvents radDomain As System.Windows.Forms.RadioButton
    Friend WithEvents lbDomain As System.Windows.Forms.ListBox
    Friend WithEvents lbGroupsDomain As System.Windows.Forms.ListBox
    Friend WithEvents chkRange As System.Windows.Forms.CheckBox
    Friend WithEvents grpChart As System.Windows.Forms.GroupBox
    Friend WithEvents chkChart As System.Windows.Forms.CheckBox
    Friend WithEvents lblTitle As System.Windows.Forms.Label
    Friend WithEvents txtChartTitle As System.Windows.Forms.TextBox
    Friend WithEvents radValue As System.Windows.Forms.RadioButton
    Friend WithEvents radPct As System.Windows.Forms.RadioButton
    Friend WithEvents grpMapOptions As System.Windows.Forms.GroupBox
    Friend WithEvents chkMap As System.Windows.Forms.CheckBox
    Friend WithEvents grpMap As System.Windows.Forms.Panel
    Friend WithEvents lblMethod As System.Windows.Forms.Label
    Friend WithEvents cboClassMethod As System.Windows.Forms.ComboBox
    Friend WithEvents lblClasses As System.Windows.Forms.Label
    Friend WithEvents cboClasses As System.Windows.Forms.ComboBox
    Friend WithEvents btnColor1 As System.Windows.Forms.Button
    Friend WithEvents btnColor3 As System.Windows.Forms.Button
    Friend WithEvents btnColor2 As System.Windows.Forms.Button
    Friend WithEvents radUpdateAllLegend As System.Windows.Forms.RadioButton
    Friend WithEvents radKeepLegend As System.Windows.Forms.RadioButton
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents ColorDialog1 As System.Windows.Forms.ColorDialog
End Class
