<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormAccumulateAttributes
    Inherits ESRI.PRIREFEN.ApFramework.ApForm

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
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.cboTargetField = New System.Windows.Forms.ComboBox()
        Me.cboTargetFC = New System.Windows.Forms.ComboBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.chkUseSelected = New System.Windows.Forms.CheckBox()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.cboSourceField = New System.Windows.Forms.ComboBox()
        Me.cboSourceFC = New System.Windows.Forms.ComboBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.cboWeightedAvgField = New System.Windows.Forms.ComboBox()
        Me.optWeightAvg = New System.Windows.Forms.RadioButton()
        Me.optStandardDeviation = New System.Windows.Forms.RadioButton()
        Me.optMode = New System.Windows.Forms.RadioButton()
        Me.optMedian = New System.Windows.Forms.RadioButton()
        Me.optCount = New System.Windows.Forms.RadioButton()
        Me.optMax = New System.Windows.Forms.RadioButton()
        Me.optMin = New System.Windows.Forms.RadioButton()
        Me.optAverage = New System.Windows.Forms.RadioButton()
        Me.optSum = New System.Windows.Forms.RadioButton()
        Me.GroupBox4 = New System.Windows.Forms.GroupBox()
        Me.cmdHelp = New System.Windows.Forms.Button()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.GroupBox5 = New System.Windows.Forms.GroupBox()
        Me.cboNextDownField = New System.Windows.Forms.ComboBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.cboNextDownFC = New System.Windows.Forms.ComboBox()
        Me.cboNetworkFC = New System.Windows.Forms.ComboBox()
        Me.radNextDownID = New System.Windows.Forms.RadioButton()
        Me.radNetwork = New System.Windows.Forms.RadioButton()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.GroupBox4.SuspendLayout()
        Me.GroupBox5.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.cboTargetField)
        Me.GroupBox1.Controls.Add(Me.cboTargetFC)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Location = New System.Drawing.Point(7, 413)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(402, 90)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Target for Accumulation"
        '
        'cboTargetField
        '
        Me.cboTargetField.FormattingEnabled = True
        Me.cboTargetField.Location = New System.Drawing.Point(183, 57)
        Me.cboTargetField.Name = "cboTargetField"
        Me.cboTargetField.Size = New System.Drawing.Size(206, 21)
        Me.cboTargetField.TabIndex = 4
        '
        'cboTargetFC
        '
        Me.cboTargetFC.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboTargetFC.FormattingEnabled = True
        Me.cboTargetFC.Location = New System.Drawing.Point(183, 23)
        Me.cboTargetFC.Name = "cboTargetFC"
        Me.cboTargetFC.Size = New System.Drawing.Size(206, 21)
        Me.cboTargetFC.TabIndex = 3
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(67, 62)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(63, 13)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "Target Field"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(24, 29)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(106, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Target Feature Layer"
        '
        'chkUseSelected
        '
        Me.chkUseSelected.AutoSize = True
        Me.chkUseSelected.Checked = True
        Me.chkUseSelected.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkUseSelected.Location = New System.Drawing.Point(4, 128)
        Me.chkUseSelected.Name = "chkUseSelected"
        Me.chkUseSelected.Size = New System.Drawing.Size(151, 17)
        Me.chkUseSelected.TabIndex = 2
        Me.chkUseSelected.Text = "Use selected features only"
        Me.chkUseSelected.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.cboSourceField)
        Me.GroupBox2.Controls.Add(Me.cboSourceFC)
        Me.GroupBox2.Controls.Add(Me.Label4)
        Me.GroupBox2.Controls.Add(Me.Label3)
        Me.GroupBox2.Location = New System.Drawing.Point(7, 169)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(402, 96)
        Me.GroupBox2.TabIndex = 1
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Source for Accumulation"
        '
        'cboSourceField
        '
        Me.cboSourceField.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboSourceField.FormattingEnabled = True
        Me.cboSourceField.Location = New System.Drawing.Point(181, 54)
        Me.cboSourceField.Name = "cboSourceField"
        Me.cboSourceField.Size = New System.Drawing.Size(206, 21)
        Me.cboSourceField.TabIndex = 3
        '
        'cboSourceFC
        '
        Me.cboSourceFC.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboSourceFC.FormattingEnabled = True
        Me.cboSourceFC.Location = New System.Drawing.Point(181, 20)
        Me.cboSourceFC.Name = "cboSourceFC"
        Me.cboSourceFC.Size = New System.Drawing.Size(206, 21)
        Me.cboSourceFC.TabIndex = 2
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(22, 62)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(66, 13)
        Me.Label4.TabIndex = 1
        Me.Label4.Text = "Source Field"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(22, 28)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(109, 13)
        Me.Label3.TabIndex = 0
        Me.Label3.Text = "Source Feature Layer"
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.cboWeightedAvgField)
        Me.GroupBox3.Controls.Add(Me.optWeightAvg)
        Me.GroupBox3.Controls.Add(Me.optStandardDeviation)
        Me.GroupBox3.Controls.Add(Me.optMode)
        Me.GroupBox3.Controls.Add(Me.optMedian)
        Me.GroupBox3.Controls.Add(Me.optCount)
        Me.GroupBox3.Controls.Add(Me.optMax)
        Me.GroupBox3.Controls.Add(Me.optMin)
        Me.GroupBox3.Controls.Add(Me.optAverage)
        Me.GroupBox3.Controls.Add(Me.optSum)
        Me.GroupBox3.Location = New System.Drawing.Point(7, 271)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(402, 136)
        Me.GroupBox3.TabIndex = 2
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Accumulation Type"
        '
        'cboWeightedAvgField
        '
        Me.cboWeightedAvgField.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboWeightedAvgField.FormattingEnabled = True
        Me.cboWeightedAvgField.Location = New System.Drawing.Point(190, 100)
        Me.cboWeightedAvgField.Name = "cboWeightedAvgField"
        Me.cboWeightedAvgField.Size = New System.Drawing.Size(195, 21)
        Me.cboWeightedAvgField.TabIndex = 9
        '
        'optWeightAvg
        '
        Me.optWeightAvg.AutoSize = True
        Me.optWeightAvg.Location = New System.Drawing.Point(20, 104)
        Me.optWeightAvg.Name = "optWeightAvg"
        Me.optWeightAvg.Size = New System.Drawing.Size(153, 17)
        Me.optWeightAvg.TabIndex = 8
        Me.optWeightAvg.Text = "Weighted Average by Field"
        Me.optWeightAvg.UseVisualStyleBackColor = True
        '
        'optStandardDeviation
        '
        Me.optStandardDeviation.AutoSize = True
        Me.optStandardDeviation.Location = New System.Drawing.Point(269, 68)
        Me.optStandardDeviation.Name = "optStandardDeviation"
        Me.optStandardDeviation.Size = New System.Drawing.Size(116, 17)
        Me.optStandardDeviation.TabIndex = 7
        Me.optStandardDeviation.Text = "Standard Deviation"
        Me.optStandardDeviation.UseVisualStyleBackColor = True
        '
        'optMode
        '
        Me.optMode.AutoSize = True
        Me.optMode.Location = New System.Drawing.Point(190, 68)
        Me.optMode.Name = "optMode"
        Me.optMode.Size = New System.Drawing.Size(52, 17)
        Me.optMode.TabIndex = 6
        Me.optMode.Text = "Mode"
        Me.optMode.UseVisualStyleBackColor = True
        '
        'optMedian
        '
        Me.optMedian.AutoSize = True
        Me.optMedian.Location = New System.Drawing.Point(101, 68)
        Me.optMedian.Name = "optMedian"
        Me.optMedian.Size = New System.Drawing.Size(60, 17)
        Me.optMedian.TabIndex = 5
        Me.optMedian.Text = "Median"
        Me.optMedian.UseVisualStyleBackColor = True
        '
        'optCount
        '
        Me.optCount.AutoSize = True
        Me.optCount.Location = New System.Drawing.Point(20, 68)
        Me.optCount.Name = "optCount"
        Me.optCount.Size = New System.Drawing.Size(53, 17)
        Me.optCount.TabIndex = 4
        Me.optCount.Text = "Count"
        Me.optCount.UseVisualStyleBackColor = True
        '
        'optMax
        '
        Me.optMax.AutoSize = True
        Me.optMax.Location = New System.Drawing.Point(269, 32)
        Me.optMax.Name = "optMax"
        Me.optMax.Size = New System.Drawing.Size(45, 17)
        Me.optMax.TabIndex = 3
        Me.optMax.Text = "Max"
        Me.optMax.UseVisualStyleBackColor = True
        '
        'optMin
        '
        Me.optMin.AutoSize = True
        Me.optMin.Location = New System.Drawing.Point(190, 32)
        Me.optMin.Name = "optMin"
        Me.optMin.Size = New System.Drawing.Size(42, 17)
        Me.optMin.TabIndex = 2
        Me.optMin.Text = "Min"
        Me.optMin.UseVisualStyleBackColor = True
        '
        'optAverage
        '
        Me.optAverage.AutoSize = True
        Me.optAverage.Location = New System.Drawing.Point(101, 32)
        Me.optAverage.Name = "optAverage"
        Me.optAverage.Size = New System.Drawing.Size(65, 17)
        Me.optAverage.TabIndex = 1
        Me.optAverage.Text = "Average"
        Me.optAverage.UseVisualStyleBackColor = True
        '
        'optSum
        '
        Me.optSum.AutoSize = True
        Me.optSum.Checked = True
        Me.optSum.Location = New System.Drawing.Point(20, 32)
        Me.optSum.Name = "optSum"
        Me.optSum.Size = New System.Drawing.Size(46, 17)
        Me.optSum.TabIndex = 0
        Me.optSum.TabStop = True
        Me.optSum.Text = "Sum"
        Me.optSum.UseVisualStyleBackColor = True
        '
        'GroupBox4
        '
        Me.GroupBox4.Controls.Add(Me.cmdHelp)
        Me.GroupBox4.Controls.Add(Me.cmdOK)
        Me.GroupBox4.Controls.Add(Me.cmdCancel)
        Me.GroupBox4.Location = New System.Drawing.Point(7, 509)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(402, 68)
        Me.GroupBox4.TabIndex = 3
        Me.GroupBox4.TabStop = False
        '
        'cmdHelp
        '
        Me.cmdHelp.Location = New System.Drawing.Point(164, 28)
        Me.cmdHelp.Name = "cmdHelp"
        Me.cmdHelp.Size = New System.Drawing.Size(75, 23)
        Me.cmdHelp.TabIndex = 4
        Me.cmdHelp.Text = "Help"
        Me.cmdHelp.UseVisualStyleBackColor = True
        '
        'cmdOK
        '
        Me.cmdOK.Location = New System.Drawing.Point(42, 28)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(75, 23)
        Me.cmdOK.TabIndex = 3
        Me.cmdOK.Text = "OK"
        Me.cmdOK.UseVisualStyleBackColor = True
        '
        'cmdCancel
        '
        Me.cmdCancel.Location = New System.Drawing.Point(286, 28)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(75, 23)
        Me.cmdCancel.TabIndex = 2
        Me.cmdCancel.Text = "Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'GroupBox5
        '
        Me.GroupBox5.Controls.Add(Me.cboNextDownField)
        Me.GroupBox5.Controls.Add(Me.Label5)
        Me.GroupBox5.Controls.Add(Me.cboNextDownFC)
        Me.GroupBox5.Controls.Add(Me.cboNetworkFC)
        Me.GroupBox5.Controls.Add(Me.radNextDownID)
        Me.GroupBox5.Controls.Add(Me.radNetwork)
        Me.GroupBox5.Controls.Add(Me.chkUseSelected)
        Me.GroupBox5.Location = New System.Drawing.Point(7, 2)
        Me.GroupBox5.Name = "GroupBox5"
        Me.GroupBox5.Size = New System.Drawing.Size(402, 161)
        Me.GroupBox5.TabIndex = 4
        Me.GroupBox5.TabStop = False
        Me.GroupBox5.Text = "Trace Type"
        '
        'cboNextDownField
        '
        Me.cboNextDownField.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboNextDownField.FormattingEnabled = True
        Me.cboNextDownField.Location = New System.Drawing.Point(181, 92)
        Me.cboNextDownField.Name = "cboNextDownField"
        Me.cboNextDownField.Size = New System.Drawing.Size(121, 21)
        Me.cboNextDownField.TabIndex = 6
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(59, 95)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(96, 13)
        Me.Label5.TabIndex = 5
        Me.Label5.Text = "NextDownID Field:"
        '
        'cboNextDownFC
        '
        Me.cboNextDownFC.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboNextDownFC.FormattingEnabled = True
        Me.cboNextDownFC.Location = New System.Drawing.Point(181, 57)
        Me.cboNextDownFC.Name = "cboNextDownFC"
        Me.cboNextDownFC.Size = New System.Drawing.Size(204, 21)
        Me.cboNextDownFC.TabIndex = 4
        '
        'cboNetworkFC
        '
        Me.cboNetworkFC.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboNetworkFC.FormattingEnabled = True
        Me.cboNetworkFC.Location = New System.Drawing.Point(181, 20)
        Me.cboNetworkFC.Name = "cboNetworkFC"
        Me.cboNetworkFC.Size = New System.Drawing.Size(204, 21)
        Me.cboNetworkFC.TabIndex = 3
        '
        'radNextDownID
        '
        Me.radNextDownID.AutoSize = True
        Me.radNextDownID.Location = New System.Drawing.Point(4, 57)
        Me.radNextDownID.Name = "radNextDownID"
        Me.radNextDownID.Size = New System.Drawing.Size(179, 17)
        Me.radNextDownID.TabIndex = 1
        Me.radNextDownID.Text = "Feature Layer with NextDownID:"
        Me.radNextDownID.UseVisualStyleBackColor = True
        '
        'radNetwork
        '
        Me.radNetwork.AutoSize = True
        Me.radNetwork.Checked = True
        Me.radNetwork.Location = New System.Drawing.Point(4, 20)
        Me.radNetwork.Name = "radNetwork"
        Me.radNetwork.Size = New System.Drawing.Size(97, 17)
        Me.radNetwork.TabIndex = 0
        Me.radNetwork.TabStop = True
        Me.radNetwork.Text = "Network Layer:"
        Me.radNetwork.UseVisualStyleBackColor = True
        '
        'FormAccumulateAttributes
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(415, 589)
        Me.Controls.Add(Me.GroupBox5)
        Me.Controls.Add(Me.GroupBox4)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Name = "FormAccumulateAttributes"
        Me.Text = "Accumulate Attributes"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.GroupBox4.ResumeLayout(False)
        Me.GroupBox5.ResumeLayout(False)
        Me.GroupBox5.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents cboTargetField As System.Windows.Forms.ComboBox
    Friend WithEvents cboTargetFC As System.Windows.Forms.ComboBox
    Friend WithEvents chkUseSelected As System.Windows.Forms.CheckBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents cboSourceField As System.Windows.Forms.ComboBox
    Friend WithEvents cboSourceFC As System.Windows.Forms.ComboBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents cboWeightedAvgField As System.Windows.Forms.ComboBox
    Friend WithEvents optWeightAvg As System.Windows.Forms.RadioButton
    Friend WithEvents optStandardDeviation As System.Windows.Forms.RadioButton
    Friend WithEvents optMode As System.Windows.Forms.RadioButton
    Friend WithEvents optMedian As System.Windows.Forms.RadioButton
    Friend WithEvents optCount As System.Windows.Forms.RadioButton
    Friend WithEvents optMax As System.Windows.Forms.RadioButton
    Friend WithEvents optMin As System.Windows.Forms.RadioButton
    Friend WithEvents optAverage As System.Windows.Forms.RadioButton
    Friend WithEvents optSum As System.Windows.Forms.RadioButton
    Friend WithEvents GroupBox4 As System.Windows.Forms.GroupBox
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents cmdHelp As System.Windows.Forms.Button
    Friend WithEvents GroupBox5 As System.Windows.Forms.GroupBox
    Friend WithEvents cboNextDownField As System.Windows.Forms.ComboBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents cboNextDownFC As System.Windows.Forms.ComboBox
    Friend WithEvents cboNetworkFC As System.Windows.Forms.ComboBox
    Friend WithEvents radNextDownID As System.Windows.Forms.RadioButton
    Friend WithEvents radNetwork As System.Windows.Forms.RadioButton
End Class
