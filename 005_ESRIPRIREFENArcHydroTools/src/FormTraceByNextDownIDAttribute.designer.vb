<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormTraceByNextDownIDAttribute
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
        Me.lstRelatedLayers = New System.Windows.Forms.ListBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.optBoth = New System.Windows.Forms.RadioButton()
        Me.optDownstream = New System.Windows.Forms.RadioButton()
        Me.optUpstream = New System.Windows.Forms.RadioButton()
        Me.GroupBox4 = New System.Windows.Forms.GroupBox()
        Me.cmdHelp = New System.Windows.Forms.Button()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.GroupBox5 = New System.Windows.Forms.GroupBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.cboNextDownFC = New System.Windows.Forms.ComboBox()
        Me.cboMap = New System.Windows.Forms.ComboBox()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.radRelated = New System.Windows.Forms.RadioButton()
        Me.radShowAll = New System.Windows.Forms.RadioButton()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.GroupBox4.SuspendLayout()
        Me.GroupBox5.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.lstRelatedLayers)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Location = New System.Drawing.Point(7, 202)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(267, 90)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Related Layer"
        '
        'lstRelatedLayers
        '
        Me.lstRelatedLayers.FormattingEnabled = True
        Me.lstRelatedLayers.Location = New System.Drawing.Point(104, 15)
        Me.lstRelatedLayers.Name = "lstRelatedLayers"
        Me.lstRelatedLayers.SelectionMode = System.Windows.Forms.SelectionMode.MultiSimple
        Me.lstRelatedLayers.Size = New System.Drawing.Size(143, 69)
        Me.lstRelatedLayers.Sorted = True
        Me.lstRelatedLayers.TabIndex = 4
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(15, 26)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(66, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Select Layer"
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.optBoth)
        Me.GroupBox3.Controls.Add(Me.optDownstream)
        Me.GroupBox3.Controls.Add(Me.optUpstream)
        Me.GroupBox3.Location = New System.Drawing.Point(7, 106)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(267, 90)
        Me.GroupBox3.TabIndex = 2
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Trace Type"
        '
        'optBoth
        '
        Me.optBoth.AutoSize = True
        Me.optBoth.Location = New System.Drawing.Point(16, 65)
        Me.optBoth.Name = "optBoth"
        Me.optBoth.Size = New System.Drawing.Size(47, 17)
        Me.optBoth.TabIndex = 2
        Me.optBoth.Text = "Both"
        Me.optBoth.UseVisualStyleBackColor = True
        '
        'optDownstream
        '
        Me.optDownstream.AutoSize = True
        Me.optDownstream.Location = New System.Drawing.Point(16, 42)
        Me.optDownstream.Name = "optDownstream"
        Me.optDownstream.Size = New System.Drawing.Size(84, 17)
        Me.optDownstream.TabIndex = 1
        Me.optDownstream.Text = "Downstream"
        Me.optDownstream.UseVisualStyleBackColor = True
        '
        'optUpstream
        '
        Me.optUpstream.AutoSize = True
        Me.optUpstream.Checked = True
        Me.optUpstream.Location = New System.Drawing.Point(16, 19)
        Me.optUpstream.Name = "optUpstream"
        Me.optUpstream.Size = New System.Drawing.Size(70, 17)
        Me.optUpstream.TabIndex = 0
        Me.optUpstream.TabStop = True
        Me.optUpstream.Text = "Upstream"
        Me.optUpstream.UseVisualStyleBackColor = True
        '
        'GroupBox4
        '
        Me.GroupBox4.Controls.Add(Me.cmdHelp)
        Me.GroupBox4.Controls.Add(Me.cmdOK)
        Me.GroupBox4.Controls.Add(Me.cmdCancel)
        Me.GroupBox4.Location = New System.Drawing.Point(7, 355)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(267, 47)
        Me.GroupBox4.TabIndex = 3
        Me.GroupBox4.TabStop = False
        '
        'cmdHelp
        '
        Me.cmdHelp.Location = New System.Drawing.Point(96, 15)
        Me.cmdHelp.Name = "cmdHelp"
        Me.cmdHelp.Size = New System.Drawing.Size(75, 23)
        Me.cmdHelp.TabIndex = 4
        Me.cmdHelp.Text = "Help"
        Me.cmdHelp.UseVisualStyleBackColor = True
        '
        'cmdOK
        '
        Me.cmdOK.Location = New System.Drawing.Point(10, 15)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(75, 23)
        Me.cmdOK.TabIndex = 3
        Me.cmdOK.Text = "OK"
        Me.cmdOK.UseVisualStyleBackColor = True
        '
        'cmdCancel
        '
        Me.cmdCancel.Location = New System.Drawing.Point(182, 15)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(75, 23)
        Me.cmdCancel.TabIndex = 2
        Me.cmdCancel.Text = "Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'GroupBox5
        '
        Me.GroupBox5.Controls.Add(Me.Label3)
        Me.GroupBox5.Controls.Add(Me.Label5)
        Me.GroupBox5.Controls.Add(Me.cboNextDownFC)
        Me.GroupBox5.Controls.Add(Me.cboMap)
        Me.GroupBox5.Location = New System.Drawing.Point(7, 2)
        Me.GroupBox5.Name = "GroupBox5"
        Me.GroupBox5.Size = New System.Drawing.Size(267, 98)
        Me.GroupBox5.TabIndex = 4
        Me.GroupBox5.TabStop = False
        Me.GroupBox5.Text = "Setup Data"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(15, 57)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(33, 13)
        Me.Label3.TabIndex = 6
        Me.Label3.Text = "Layer"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(15, 26)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(28, 13)
        Me.Label5.TabIndex = 5
        Me.Label5.Text = "Map"
        '
        'cboNextDownFC
        '
        Me.cboNextDownFC.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboNextDownFC.FormattingEnabled = True
        Me.cboNextDownFC.Location = New System.Drawing.Point(104, 57)
        Me.cboNextDownFC.Name = "cboNextDownFC"
        Me.cboNextDownFC.Size = New System.Drawing.Size(143, 21)
        Me.cboNextDownFC.TabIndex = 4
        '
        'cboMap
        '
        Me.cboMap.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboMap.FormattingEnabled = True
        Me.cboMap.Location = New System.Drawing.Point(104, 19)
        Me.cboMap.Name = "cboMap"
        Me.cboMap.Size = New System.Drawing.Size(143, 21)
        Me.cboMap.TabIndex = 3
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.radRelated)
        Me.GroupBox2.Controls.Add(Me.radShowAll)
        Me.GroupBox2.Location = New System.Drawing.Point(7, 298)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(267, 51)
        Me.GroupBox2.TabIndex = 5
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Show Selection"
        '
        'radRelated
        '
        Me.radRelated.AutoSize = True
        Me.radRelated.Location = New System.Drawing.Point(147, 20)
        Me.radRelated.Name = "radRelated"
        Me.radRelated.Size = New System.Drawing.Size(84, 17)
        Me.radRelated.TabIndex = 1
        Me.radRelated.Text = "Related only"
        Me.radRelated.UseVisualStyleBackColor = True
        '
        'radShowAll
        '
        Me.radShowAll.AutoSize = True
        Me.radShowAll.Checked = True
        Me.radShowAll.Location = New System.Drawing.Point(45, 20)
        Me.radShowAll.Name = "radShowAll"
        Me.radShowAll.Size = New System.Drawing.Size(36, 17)
        Me.radShowAll.TabIndex = 0
        Me.radShowAll.TabStop = True
        Me.radShowAll.Text = "All"
        Me.radShowAll.UseVisualStyleBackColor = True
        '
        'FormTraceByNextDownIDAttribute
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(282, 406)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox5)
        Me.Controls.Add(Me.GroupBox4)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.GroupBox1)
        Me.Name = "FormTraceByNextDownIDAttribute"
        Me.Text = "Trace By NextDownID Attribute"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.GroupBox4.ResumeLayout(False)
        Me.GroupBox5.ResumeLayout(False)
        Me.GroupBox5.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents optBoth As System.Windows.Forms.RadioButton
    Friend WithEvents optDownstream As System.Windows.Forms.RadioButton
    Friend WithEvents optUpstream As System.Windows.Forms.RadioButton
    Friend WithEvents GroupBox4 As System.Windows.Forms.GroupBox
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents cmdHelp As System.Windows.Forms.Button
    Friend WithEvents GroupBox5 As System.Windows.Forms.GroupBox
    Friend WithEvents cboNextDownFC As System.Windows.Forms.ComboBox
    Friend WithEvents cboMap As System.Windows.Forms.ComboBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents lstRelatedLayers As System.Windows.Forms.ListBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents radRelated As System.Windows.Forms.RadioButton
    Friend WithEvents radShowAll As System.Windows.Forms.RadioButton

End Class
