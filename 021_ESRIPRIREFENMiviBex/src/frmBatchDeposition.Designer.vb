<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmBatchDeposition
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.FolderBrowserDialog1 = New System.Windows.Forms.FolderBrowserDialog()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnHelp = New System.Windows.Forms.Button()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.txtOutputPath = New System.Windows.Forms.TextBox()
        Me.lblOutputDir = New System.Windows.Forms.Label()
        Me.cboIDField = New System.Windows.Forms.ComboBox()
        Me.lblID = New System.Windows.Forms.Label()
        Me.cmdBrowse = New System.Windows.Forms.Button()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.txtResolution = New System.Windows.Forms.TextBox()
        Me.lblRes = New System.Windows.Forms.Label()
        Me.ColorDialog1 = New System.Windows.Forms.ColorDialog()
        Me.lblPieChartWidth = New System.Windows.Forms.Label()
        Me.lblPieChartHeight = New System.Windows.Forms.Label()
        Me.lblExtentFactor = New System.Windows.Forms.Label()
        Me.checkZoomToFeature = New System.Windows.Forms.CheckBox()
        Me.cboFileType = New System.Windows.Forms.ComboBox()
        Me.lblFileType = New System.Windows.Forms.Label()
        Me.txtPieChartWidth = New System.Windows.Forms.TextBox()
        Me.txtPieChartHeight = New System.Windows.Forms.TextBox()
        Me.txtExpansionFactor = New System.Windows.Forms.TextBox()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.checkResultTableOnly = New System.Windows.Forms.CheckBox()
        Me.cboExtentIDField = New System.Windows.Forms.ComboBox()
        Me.lblIDExtLayer = New System.Windows.Forms.Label()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.GroupBox4 = New System.Windows.Forms.GroupBox()
        Me.chkShowSelected = New System.Windows.Forms.CheckBox()
        Me.radZoomtoExtentFeature = New System.Windows.Forms.RadioButton()
        Me.radZoomToFeature = New System.Windows.Forms.RadioButton()
        Me.chkFilter = New System.Windows.Forms.CheckBox()
        Me.lblYMax = New System.Windows.Forms.Label()
        Me.lblXMax = New System.Windows.Forms.Label()
        Me.lblYMin = New System.Windows.Forms.Label()
        Me.lblXMin = New System.Windows.Forms.Label()
        Me.txtPieChartYMax = New System.Windows.Forms.TextBox()
        Me.txtPieChartXMax = New System.Windows.Forms.TextBox()
        Me.txtPieChartYMin = New System.Windows.Forms.TextBox()
        Me.txtPieChartXMin = New System.Windows.Forms.TextBox()
        Me.lblAnchor = New System.Windows.Forms.Label()
        Me.CheckUsePieChartHeaders = New System.Windows.Forms.CheckBox()
        Me.checkAddPieChart = New System.Windows.Forms.CheckBox()
        Me.GroupBox5 = New System.Windows.Forms.GroupBox()
        Me.txtLegendMaxWidth = New System.Windows.Forms.TextBox()
        Me.lblLegend = New System.Windows.Forms.Label()
        Me.lblLegendMaxWidth = New System.Windows.Forms.Label()
        Me.lblLegendMinWidth = New System.Windows.Forms.Label()
        Me.txtLegendMinWidth = New System.Windows.Forms.TextBox()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.GroupBox4.SuspendLayout()
        Me.GroupBox5.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.btnCancel)
        Me.GroupBox1.Controls.Add(Me.btnHelp)
        Me.GroupBox1.Controls.Add(Me.btnOK)
        Me.GroupBox1.Location = New System.Drawing.Point(121, 400)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(262, 50)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(183, 10)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(58, 30)
        Me.btnCancel.TabIndex = 2
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnHelp
        '
        Me.btnHelp.Location = New System.Drawing.Point(102, 10)
        Me.btnHelp.Name = "btnHelp"
        Me.btnHelp.Size = New System.Drawing.Size(58, 30)
        Me.btnHelp.TabIndex = 1
        Me.btnHelp.Text = "Help"
        Me.btnHelp.UseVisualStyleBackColor = True
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(21, 10)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(58, 30)
        Me.btnOK.TabIndex = 0
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'txtOutputPath
        '
        Me.txtOutputPath.Location = New System.Drawing.Point(121, 12)
        Me.txtOutputPath.Name = "txtOutputPath"
        Me.txtOutputPath.Size = New System.Drawing.Size(316, 20)
        Me.txtOutputPath.TabIndex = 1
        '
        'lblOutputDir
        '
        Me.lblOutputDir.AutoSize = True
        Me.lblOutputDir.Location = New System.Drawing.Point(6, 16)
        Me.lblOutputDir.Name = "lblOutputDir"
        Me.lblOutputDir.Size = New System.Drawing.Size(84, 13)
        Me.lblOutputDir.TabIndex = 2
        Me.lblOutputDir.Text = "Output Directory"
        '
        'cboIDField
        '
        Me.cboIDField.FormattingEnabled = True
        Me.cboIDField.Location = New System.Drawing.Point(121, 45)
        Me.cboIDField.Name = "cboIDField"
        Me.cboIDField.Size = New System.Drawing.Size(149, 21)
        Me.cboIDField.Sorted = True
        Me.cboIDField.TabIndex = 3
        '
        'lblID
        '
        Me.lblID.AutoSize = True
        Me.lblID.Location = New System.Drawing.Point(6, 49)
        Me.lblID.Name = "lblID"
        Me.lblID.Size = New System.Drawing.Size(98, 13)
        Me.lblID.TabIndex = 4
        Me.lblID.Text = "Study Area ID Field"
        '
        'cmdBrowse
        '
        Me.cmdBrowse.Location = New System.Drawing.Point(454, 12)
        Me.cmdBrowse.Name = "cmdBrowse"
        Me.cmdBrowse.Size = New System.Drawing.Size(28, 20)
        Me.cmdBrowse.TabIndex = 5
        Me.cmdBrowse.Text = "..."
        Me.cmdBrowse.UseVisualStyleBackColor = True
        '
        'txtResolution
        '
        Me.txtResolution.Location = New System.Drawing.Point(69, 23)
        Me.txtResolution.Name = "txtResolution"
        Me.txtResolution.Size = New System.Drawing.Size(38, 20)
        Me.txtResolution.TabIndex = 6
        Me.txtResolution.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lblRes
        '
        Me.lblRes.AutoSize = True
        Me.lblRes.Location = New System.Drawing.Point(6, 27)
        Me.lblRes.Name = "lblRes"
        Me.lblRes.Size = New System.Drawing.Size(57, 13)
        Me.lblRes.TabIndex = 7
        Me.lblRes.Text = "Resolution"
        '
        'lblPieChartWidth
        '
        Me.lblPieChartWidth.AutoSize = True
        Me.lblPieChartWidth.Location = New System.Drawing.Point(2, 27)
        Me.lblPieChartWidth.Name = "lblPieChartWidth"
        Me.lblPieChartWidth.Size = New System.Drawing.Size(35, 13)
        Me.lblPieChartWidth.TabIndex = 8
        Me.lblPieChartWidth.Text = "Width"
        '
        'lblPieChartHeight
        '
        Me.lblPieChartHeight.AutoSize = True
        Me.lblPieChartHeight.Location = New System.Drawing.Point(2, 60)
        Me.lblPieChartHeight.Name = "lblPieChartHeight"
        Me.lblPieChartHeight.Size = New System.Drawing.Size(38, 13)
        Me.lblPieChartHeight.TabIndex = 9
        Me.lblPieChartHeight.Text = "Height"
        '
        'lblExtentFactor
        '
        Me.lblExtentFactor.AutoSize = True
        Me.lblExtentFactor.Location = New System.Drawing.Point(123, 60)
        Me.lblExtentFactor.Name = "lblExtentFactor"
        Me.lblExtentFactor.Size = New System.Drawing.Size(84, 13)
        Me.lblExtentFactor.TabIndex = 10
        Me.lblExtentFactor.Text = "Expansion Ratio"
        '
        'checkZoomToFeature
        '
        Me.checkZoomToFeature.AutoSize = True
        Me.checkZoomToFeature.Location = New System.Drawing.Point(6, 58)
        Me.checkZoomToFeature.Name = "checkZoomToFeature"
        Me.checkZoomToFeature.Size = New System.Drawing.Size(101, 17)
        Me.checkZoomToFeature.TabIndex = 12
        Me.checkZoomToFeature.Text = "Zoom to feature"
        Me.checkZoomToFeature.UseVisualStyleBackColor = True
        '
        'cboFileType
        '
        Me.cboFileType.FormattingEnabled = True
        Me.cboFileType.Items.AddRange(New Object() {"Bitmap", "GIF", "JPEG", "PDF", "PNG", "SVG", "TIFF"})
        Me.cboFileType.Location = New System.Drawing.Point(361, 79)
        Me.cboFileType.Name = "cboFileType"
        Me.cboFileType.Size = New System.Drawing.Size(75, 21)
        Me.cboFileType.Sorted = True
        Me.cboFileType.TabIndex = 13
        '
        'lblFileType
        '
        Me.lblFileType.AutoSize = True
        Me.lblFileType.Location = New System.Drawing.Point(283, 82)
        Me.lblFileType.Name = "lblFileType"
        Me.lblFileType.Size = New System.Drawing.Size(72, 13)
        Me.lblFileType.TabIndex = 14
        Me.lblFileType.Text = "Export Format"
        '
        'txtPieChartWidth
        '
        Me.txtPieChartWidth.Location = New System.Drawing.Point(60, 23)
        Me.txtPieChartWidth.Name = "txtPieChartWidth"
        Me.txtPieChartWidth.Size = New System.Drawing.Size(83, 20)
        Me.txtPieChartWidth.TabIndex = 15
        Me.txtPieChartWidth.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'txtPieChartHeight
        '
        Me.txtPieChartHeight.Location = New System.Drawing.Point(60, 56)
        Me.txtPieChartHeight.Name = "txtPieChartHeight"
        Me.txtPieChartHeight.Size = New System.Drawing.Size(83, 20)
        Me.txtPieChartHeight.TabIndex = 16
        Me.txtPieChartHeight.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'txtExpansionFactor
        '
        Me.txtExpansionFactor.Location = New System.Drawing.Point(212, 55)
        Me.txtExpansionFactor.Name = "txtExpansionFactor"
        Me.txtExpansionFactor.Size = New System.Drawing.Size(48, 20)
        Me.txtExpansionFactor.TabIndex = 17
        Me.txtExpansionFactor.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.checkResultTableOnly)
        Me.GroupBox2.Controls.Add(Me.cboExtentIDField)
        Me.GroupBox2.Controls.Add(Me.lblIDExtLayer)
        Me.GroupBox2.Controls.Add(Me.lblFileType)
        Me.GroupBox2.Controls.Add(Me.cboFileType)
        Me.GroupBox2.Controls.Add(Me.cmdBrowse)
        Me.GroupBox2.Controls.Add(Me.lblID)
        Me.GroupBox2.Controls.Add(Me.cboIDField)
        Me.GroupBox2.Controls.Add(Me.lblOutputDir)
        Me.GroupBox2.Controls.Add(Me.txtOutputPath)
        Me.GroupBox2.Location = New System.Drawing.Point(7, 2)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(493, 112)
        Me.GroupBox2.TabIndex = 18
        Me.GroupBox2.TabStop = False
        '
        'checkResultTableOnly
        '
        Me.checkResultTableOnly.AutoSize = True
        Me.checkResultTableOnly.Location = New System.Drawing.Point(286, 47)
        Me.checkResultTableOnly.Name = "checkResultTableOnly"
        Me.checkResultTableOnly.Size = New System.Drawing.Size(144, 17)
        Me.checkResultTableOnly.TabIndex = 17
        Me.checkResultTableOnly.Text = "Create Result Table Only"
        Me.checkResultTableOnly.UseVisualStyleBackColor = True
        '
        'cboExtentIDField
        '
        Me.cboExtentIDField.FormattingEnabled = True
        Me.cboExtentIDField.Location = New System.Drawing.Point(121, 79)
        Me.cboExtentIDField.Name = "cboExtentIDField"
        Me.cboExtentIDField.Size = New System.Drawing.Size(149, 21)
        Me.cboExtentIDField.TabIndex = 16
        '
        'lblIDExtLayer
        '
        Me.lblIDExtLayer.AutoSize = True
        Me.lblIDExtLayer.Location = New System.Drawing.Point(6, 82)
        Me.lblIDExtLayer.Name = "lblIDExtLayer"
        Me.lblIDExtLayer.Size = New System.Drawing.Size(105, 13)
        Me.lblIDExtLayer.TabIndex = 15
        Me.lblIDExtLayer.Text = "Extent Layer ID Field"
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.txtPieChartHeight)
        Me.GroupBox3.Controls.Add(Me.txtPieChartWidth)
        Me.GroupBox3.Controls.Add(Me.lblPieChartHeight)
        Me.GroupBox3.Controls.Add(Me.lblPieChartWidth)
        Me.GroupBox3.Location = New System.Drawing.Point(7, 120)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(173, 141)
        Me.GroupBox3.TabIndex = 19
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Pie Chart"
        '
        'GroupBox4
        '
        Me.GroupBox4.Controls.Add(Me.chkShowSelected)
        Me.GroupBox4.Controls.Add(Me.radZoomtoExtentFeature)
        Me.GroupBox4.Controls.Add(Me.radZoomToFeature)
        Me.GroupBox4.Controls.Add(Me.chkFilter)
        Me.GroupBox4.Controls.Add(Me.txtExpansionFactor)
        Me.GroupBox4.Controls.Add(Me.checkZoomToFeature)
        Me.GroupBox4.Controls.Add(Me.lblExtentFactor)
        Me.GroupBox4.Controls.Add(Me.lblRes)
        Me.GroupBox4.Controls.Add(Me.txtResolution)
        Me.GroupBox4.Location = New System.Drawing.Point(186, 120)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(314, 141)
        Me.GroupBox4.TabIndex = 20
        Me.GroupBox4.TabStop = False
        Me.GroupBox4.Text = "Map"
        '
        'chkShowSelected
        '
        Me.chkShowSelected.AutoSize = True
        Me.chkShowSelected.Location = New System.Drawing.Point(212, 25)
        Me.chkShowSelected.Name = "chkShowSelected"
        Me.chkShowSelected.Size = New System.Drawing.Size(96, 17)
        Me.chkShowSelected.TabIndex = 22
        Me.chkShowSelected.Text = "Show selected"
        Me.chkShowSelected.UseVisualStyleBackColor = True
        '
        'radZoomtoExtentFeature
        '
        Me.radZoomtoExtentFeature.AutoSize = True
        Me.radZoomtoExtentFeature.Location = New System.Drawing.Point(24, 109)
        Me.radZoomtoExtentFeature.Name = "radZoomtoExtentFeature"
        Me.radZoomtoExtentFeature.Size = New System.Drawing.Size(203, 17)
        Me.radZoomtoExtentFeature.TabIndex = 21
        Me.radZoomtoExtentFeature.Text = "Zoom to related feature in extent layer"
        Me.radZoomtoExtentFeature.UseVisualStyleBackColor = True
        '
        'radZoomToFeature
        '
        Me.radZoomToFeature.AutoSize = True
        Me.radZoomToFeature.Checked = True
        Me.radZoomToFeature.Location = New System.Drawing.Point(25, 85)
        Me.radZoomToFeature.Name = "radZoomToFeature"
        Me.radZoomToFeature.Size = New System.Drawing.Size(152, 17)
        Me.radZoomToFeature.TabIndex = 20
        Me.radZoomToFeature.TabStop = True
        Me.radZoomToFeature.Text = "Zoom to processed feature"
        Me.radZoomToFeature.UseVisualStyleBackColor = True
        '
        'chkFilter
        '
        Me.chkFilter.AutoSize = True
        Me.chkFilter.Checked = True
        Me.chkFilter.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkFilter.Location = New System.Drawing.Point(123, 25)
        Me.chkFilter.Name = "chkFilter"
        Me.chkFilter.Size = New System.Drawing.Size(84, 17)
        Me.chkFilter.TabIndex = 19
        Me.chkFilter.Text = "Filter feature"
        Me.chkFilter.UseVisualStyleBackColor = True
        '
        'lblYMax
        '
        Me.lblYMax.AutoSize = True
        Me.lblYMax.Location = New System.Drawing.Point(413, 57)
        Me.lblYMax.Name = "lblYMax"
        Me.lblYMax.Size = New System.Drawing.Size(34, 13)
        Me.lblYMax.TabIndex = 28
        Me.lblYMax.Text = "YMax"
        '
        'lblXMax
        '
        Me.lblXMax.AutoSize = True
        Me.lblXMax.Location = New System.Drawing.Point(339, 57)
        Me.lblXMax.Name = "lblXMax"
        Me.lblXMax.Size = New System.Drawing.Size(37, 13)
        Me.lblXMax.TabIndex = 27
        Me.lblXMax.Text = " XMax"
        '
        'lblYMin
        '
        Me.lblYMin.AutoSize = True
        Me.lblYMin.Location = New System.Drawing.Point(266, 57)
        Me.lblYMin.Name = "lblYMin"
        Me.lblYMin.Size = New System.Drawing.Size(31, 13)
        Me.lblYMin.TabIndex = 26
        Me.lblYMin.Text = "YMin"
        '
        'lblXMin
        '
        Me.lblXMin.AutoSize = True
        Me.lblXMin.Location = New System.Drawing.Point(191, 57)
        Me.lblXMin.Name = "lblXMin"
        Me.lblXMin.Size = New System.Drawing.Size(31, 13)
        Me.lblXMin.TabIndex = 25
        Me.lblXMin.Text = "XMin"
        '
        'txtPieChartYMax
        '
        Me.txtPieChartYMax.Location = New System.Drawing.Point(401, 74)
        Me.txtPieChartYMax.Name = "txtPieChartYMax"
        Me.txtPieChartYMax.Size = New System.Drawing.Size(59, 20)
        Me.txtPieChartYMax.TabIndex = 24
        Me.txtPieChartYMax.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'txtPieChartXMax
        '
        Me.txtPieChartXMax.Location = New System.Drawing.Point(327, 74)
        Me.txtPieChartXMax.Name = "txtPieChartXMax"
        Me.txtPieChartXMax.Size = New System.Drawing.Size(58, 20)
        Me.txtPieChartXMax.TabIndex = 23
        Me.txtPieChartXMax.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'txtPieChartYMin
        '
        Me.txtPieChartYMin.Location = New System.Drawing.Point(253, 74)
        Me.txtPieChartYMin.Name = "txtPieChartYMin"
        Me.txtPieChartYMin.Size = New System.Drawing.Size(59, 20)
        Me.txtPieChartYMin.TabIndex = 22
        Me.txtPieChartYMin.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'txtPieChartXMin
        '
        Me.txtPieChartXMin.Location = New System.Drawing.Point(179, 74)
        Me.txtPieChartXMin.Name = "txtPieChartXMin"
        Me.txtPieChartXMin.Size = New System.Drawing.Size(59, 20)
        Me.txtPieChartXMin.TabIndex = 21
        Me.txtPieChartXMin.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lblAnchor
        '
        Me.lblAnchor.AutoSize = True
        Me.lblAnchor.Location = New System.Drawing.Point(48, 74)
        Me.lblAnchor.Name = "lblAnchor"
        Me.lblAnchor.Size = New System.Drawing.Size(98, 13)
        Me.lblAnchor.TabIndex = 20
        Me.lblAnchor.Text = "Pie Chart Envelope"
        '
        'CheckUsePieChartHeaders
        '
        Me.CheckUsePieChartHeaders.AutoSize = True
        Me.CheckUsePieChartHeaders.Location = New System.Drawing.Point(51, 41)
        Me.CheckUsePieChartHeaders.Name = "CheckUsePieChartHeaders"
        Me.CheckUsePieChartHeaders.Size = New System.Drawing.Size(142, 17)
        Me.CheckUsePieChartHeaders.TabIndex = 19
        Me.CheckUsePieChartHeaders.Text = "Show Pie Chart Headers"
        Me.CheckUsePieChartHeaders.UseVisualStyleBackColor = True
        '
        'checkAddPieChart
        '
        Me.checkAddPieChart.AutoSize = True
        Me.checkAddPieChart.Checked = True
        Me.checkAddPieChart.CheckState = System.Windows.Forms.CheckState.Checked
        Me.checkAddPieChart.Location = New System.Drawing.Point(6, 18)
        Me.checkAddPieChart.Name = "checkAddPieChart"
        Me.checkAddPieChart.Size = New System.Drawing.Size(133, 17)
        Me.checkAddPieChart.TabIndex = 18
        Me.checkAddPieChart.Text = "Insert Map in Pie Chart"
        Me.checkAddPieChart.UseVisualStyleBackColor = True
        '
        'GroupBox5
        '
        Me.GroupBox5.Controls.Add(Me.txtLegendMaxWidth)
        Me.GroupBox5.Controls.Add(Me.lblLegend)
        Me.GroupBox5.Controls.Add(Me.lblLegendMaxWidth)
        Me.GroupBox5.Controls.Add(Me.lblLegendMinWidth)
        Me.GroupBox5.Controls.Add(Me.txtLegendMinWidth)
        Me.GroupBox5.Controls.Add(Me.lblYMax)
        Me.GroupBox5.Controls.Add(Me.lblXMax)
        Me.GroupBox5.Controls.Add(Me.checkAddPieChart)
        Me.GroupBox5.Controls.Add(Me.lblYMin)
        Me.GroupBox5.Controls.Add(Me.CheckUsePieChartHeaders)
        Me.GroupBox5.Controls.Add(Me.lblXMin)
        Me.GroupBox5.Controls.Add(Me.lblAnchor)
        Me.GroupBox5.Controls.Add(Me.txtPieChartYMax)
        Me.GroupBox5.Controls.Add(Me.txtPieChartXMin)
        Me.GroupBox5.Controls.Add(Me.txtPieChartXMax)
        Me.GroupBox5.Controls.Add(Me.txtPieChartYMin)
        Me.GroupBox5.Location = New System.Drawing.Point(7, 265)
        Me.GroupBox5.Name = "GroupBox5"
        Me.GroupBox5.Size = New System.Drawing.Size(493, 137)
        Me.GroupBox5.TabIndex = 21
        Me.GroupBox5.TabStop = False
        '
        'txtLegendMaxWidth
        '
        Me.txtLegendMaxWidth.Location = New System.Drawing.Point(327, 105)
        Me.txtLegendMaxWidth.Name = "txtLegendMaxWidth"
        Me.txtLegendMaxWidth.Size = New System.Drawing.Size(58, 20)
        Me.txtLegendMaxWidth.TabIndex = 33
        Me.txtLegendMaxWidth.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lblLegend
        '
        Me.lblLegend.AutoSize = True
        Me.lblLegend.Location = New System.Drawing.Point(48, 109)
        Me.lblLegend.Name = "lblLegend"
        Me.lblLegend.Size = New System.Drawing.Size(43, 13)
        Me.lblLegend.TabIndex = 32
        Me.lblLegend.Text = "Legend"
        '
        'lblLegendMaxWidth
        '
        Me.lblLegendMaxWidth.AutoSize = True
        Me.lblLegendMaxWidth.Location = New System.Drawing.Point(254, 109)
        Me.lblLegendMaxWidth.Name = "lblLegendMaxWidth"
        Me.lblLegendMaxWidth.Size = New System.Drawing.Size(58, 13)
        Me.lblLegendMaxWidth.TabIndex = 31
        Me.lblLegendMaxWidth.Text = "Max Width"
        '
        'lblLegendMinWidth
        '
        Me.lblLegendMinWidth.AutoSize = True
        Me.lblLegendMinWidth.Location = New System.Drawing.Point(118, 109)
        Me.lblLegendMinWidth.Name = "lblLegendMinWidth"
        Me.lblLegendMinWidth.Size = New System.Drawing.Size(55, 13)
        Me.lblLegendMinWidth.TabIndex = 30
        Me.lblLegendMinWidth.Text = "Min Width"
        '
        'txtLegendMinWidth
        '
        Me.txtLegendMinWidth.Location = New System.Drawing.Point(179, 105)
        Me.txtLegendMinWidth.Name = "txtLegendMinWidth"
        Me.txtLegendMinWidth.Size = New System.Drawing.Size(59, 20)
        Me.txtLegendMinWidth.TabIndex = 29
        Me.txtLegendMinWidth.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'frmBatchDeposition
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(506, 454)
        Me.Controls.Add(Me.GroupBox5)
        Me.Controls.Add(Me.GroupBox4)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmBatchDeposition"
        Me.Text = "Batch Deposition"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.GroupBox4.ResumeLayout(False)
        Me.GroupBox4.PerformLayout()
        Me.GroupBox5.ResumeLayout(False)
        Me.GroupBox5.PerformLayout()
        Me.ResumeLayout(False)

End Sub
    Friend WithEvents FolderBrowserDialog1 As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnHelp As System.Windows.Forms.Button
    Friend WithEvents txtOutputPath As System.Windows.Forms.TextBox
    Friend WithEvents lblOutputDir As System.Windows.Forms.Label
    Friend WithEvents cboIDField As System.Windows.Forms.ComboBox
    Friend WithEvents lblID As System.Windows.Forms.Label
    Friend WithEvents cmdBrowse As System.Windows.Forms.Button
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents txtResolution As System.Windows.Forms.TextBox
    Friend WithEvents lblRes As System.Windows.Forms.Label
    Friend WithEvents ColorDialog1 As System.Windows.Forms.ColorDialog
    Friend WithEvents lblPieChartWidth As System.Windows.Forms.Label
    Friend WithEvents lblPieChartHeight As System.Windows.Forms.Label
    Friend WithEvents lblExtentFactor As System.Windows.Forms.Label
    Friend WithEvents checkZoomToFeature As System.Windows.Forms.CheckBox
    Friend WithEvents cboFileType As System.Windows.Forms.ComboBox
    Friend WithEvents lblFileType As System.Windows.Forms.Label
    Friend WithEvents txtPieChartWidth As System.Windows.Forms.TextBox
    Friend WithEvents txtPieChartHeight As System.Windows.Forms.TextBox
    Friend WithEvents txtExpansionFactor As System.Windows.Forms.TextBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox4 As System.Windows.Forms.GroupBox
    Friend WithEvents checkAddPieChart As System.Windows.Forms.CheckBox
    Friend WithEvents txtPieChartXMin As System.Windows.Forms.TextBox
    Friend WithEvents lblAnchor As System.Windows.Forms.Label
    Friend WithEvents CheckUsePieChartHeaders As System.Windows.Forms.CheckBox
    Friend WithEvents txtPieChartYMin As System.Windows.Forms.TextBox
    Friend WithEvents txtPieChartYMax As System.Windows.Forms.TextBox
    Friend WithEvents txtPieChartXMax As System.Windows.Forms.TextBox
    Friend WithEvents lblXMin As System.Windows.Forms.Label
    Friend WithEvents lblYMin As System.Windows.Forms.Label
    Friend WithEvents lblYMax As System.Windows.Forms.Label
    Friend WithEvents lblXMax As System.Windows.Forms.Label
    Friend WithEvents GroupBox5 As System.Windows.Forms.GroupBox
    Friend WithEvents chkFilter As System.Windows.Forms.CheckBox
    Friend WithEvents radZoomtoExtentFeature As System.Windows.Forms.RadioButton
    Friend WithEvents radZoomToFeature As System.Windows.Forms.RadioButton
    Friend WithEvents chkShowSelected As System.Windows.Forms.CheckBox
    Friend WithEvents lblLegendMinWidth As System.Windows.Forms.Label
    Friend WithEvents txtLegendMinWidth As System.Windows.Forms.TextBox
    Friend WithEvents lblLegendMaxWidth As System.Windows.Forms.Label
    Friend WithEvents txtLegendMaxWidth As System.Windows.Forms.TextBox
    Friend WithEvents lblLegend As System.Windows.Forms.Label
    Friend WithEvents cboExtentIDField As System.Windows.Forms.ComboBox
    Friend WithEvents lblIDExtLayer As System.Windows.Forms.Label
    Friend WithEvents checkResultTableOnly As System.Windows.Forms.CheckBox
End Class
