<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormStoreAreaOutletsbyDrainagePointProximity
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
        Me.cboToleranceUnits = New System.Windows.Forms.ComboBox()
        Me.cboApInput3 = New System.Windows.Forms.ComboBox()
        Me.cboApInput2 = New System.Windows.Forms.ComboBox()
        Me.txtSearchTolerance = New System.Windows.Forms.TextBox()
        Me.cboApInput1 = New System.Windows.Forms.ComboBox()
        Me.lblSearchTolerance = New System.Windows.Forms.Label()
        Me.LBLAPINPUT3 = New System.Windows.Forms.Label()
        Me.LBLAPINPUT2 = New System.Windows.Forms.Label()
        Me.LBLAPINPUT1 = New System.Windows.Forms.Label()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.cmdHelp = New System.Windows.Forms.Button()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.cboToleranceUnits)
        Me.GroupBox1.Controls.Add(Me.cboApInput3)
        Me.GroupBox1.Controls.Add(Me.cboApInput2)
        Me.GroupBox1.Controls.Add(Me.txtSearchTolerance)
        Me.GroupBox1.Controls.Add(Me.cboApInput1)
        Me.GroupBox1.Controls.Add(Me.lblSearchTolerance)
        Me.GroupBox1.Controls.Add(Me.LBLAPINPUT3)
        Me.GroupBox1.Controls.Add(Me.LBLAPINPUT2)
        Me.GroupBox1.Controls.Add(Me.LBLAPINPUT1)
        Me.GroupBox1.Location = New System.Drawing.Point(3, 3)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(301, 181)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        '
        'cboToleranceUnits
        '
        Me.cboToleranceUnits.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboToleranceUnits.FormattingEnabled = True
        Me.cboToleranceUnits.Items.AddRange(New Object() {"Feet", "Meters", "Unknown"})
        Me.cboToleranceUnits.Location = New System.Drawing.Point(171, 145)
        Me.cboToleranceUnits.Name = "cboToleranceUnits"
        Me.cboToleranceUnits.Size = New System.Drawing.Size(121, 21)
        Me.cboToleranceUnits.TabIndex = 11
        '
        'cboApInput3
        '
        Me.cboApInput3.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboApInput3.FormattingEnabled = True
        Me.cboApInput3.Location = New System.Drawing.Point(131, 89)
        Me.cboApInput3.Name = "cboApInput3"
        Me.cboApInput3.Size = New System.Drawing.Size(161, 21)
        Me.cboApInput3.TabIndex = 10
        '
        'cboApInput2
        '
        Me.cboApInput2.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboApInput2.FormattingEnabled = True
        Me.cboApInput2.Location = New System.Drawing.Point(131, 54)
        Me.cboApInput2.Name = "cboApInput2"
        Me.cboApInput2.Size = New System.Drawing.Size(161, 21)
        Me.cboApInput2.TabIndex = 9
        '
        'txtSearchTolerance
        '
        Me.txtSearchTolerance.Location = New System.Drawing.Point(6, 146)
        Me.txtSearchTolerance.Name = "txtSearchTolerance"
        Me.txtSearchTolerance.Size = New System.Drawing.Size(146, 20)
        Me.txtSearchTolerance.TabIndex = 7
        Me.txtSearchTolerance.Text = "50"
        Me.txtSearchTolerance.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'cboApInput1
        '
        Me.cboApInput1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboApInput1.FormattingEnabled = True
        Me.cboApInput1.Location = New System.Drawing.Point(131, 16)
        Me.cboApInput1.Name = "cboApInput1"
        Me.cboApInput1.Size = New System.Drawing.Size(161, 21)
        Me.cboApInput1.TabIndex = 4
        '
        'lblSearchTolerance
        '
        Me.lblSearchTolerance.AutoSize = True
        Me.lblSearchTolerance.Location = New System.Drawing.Point(5, 130)
        Me.lblSearchTolerance.Name = "lblSearchTolerance"
        Me.lblSearchTolerance.Size = New System.Drawing.Size(92, 13)
        Me.lblSearchTolerance.TabIndex = 3
        Me.lblSearchTolerance.Text = "Search Tolerance"
        '
        'LBLAPINPUT3
        '
        Me.LBLAPINPUT3.AutoSize = True
        Me.LBLAPINPUT3.Location = New System.Drawing.Point(5, 89)
        Me.LBLAPINPUT3.Name = "LBLAPINPUT3"
        Me.LBLAPINPUT3.Size = New System.Drawing.Size(79, 13)
        Me.LBLAPINPUT3.TabIndex = 2
        Me.LBLAPINPUT3.Text = "LBLAPINPUT3"
        '
        'LBLAPINPUT2
        '
        Me.LBLAPINPUT2.AutoSize = True
        Me.LBLAPINPUT2.Location = New System.Drawing.Point(5, 54)
        Me.LBLAPINPUT2.Name = "LBLAPINPUT2"
        Me.LBLAPINPUT2.Size = New System.Drawing.Size(79, 13)
        Me.LBLAPINPUT2.TabIndex = 1
        Me.LBLAPINPUT2.Text = "LBLAPINPUT2"
        '
        'LBLAPINPUT1
        '
        Me.LBLAPINPUT1.AutoSize = True
        Me.LBLAPINPUT1.Location = New System.Drawing.Point(5, 19)
        Me.LBLAPINPUT1.Name = "LBLAPINPUT1"
        Me.LBLAPINPUT1.Size = New System.Drawing.Size(79, 13)
        Me.LBLAPINPUT1.TabIndex = 0
        Me.LBLAPINPUT1.Text = "LBLAPINPUT1"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.cmdCancel)
        Me.GroupBox2.Controls.Add(Me.cmdHelp)
        Me.GroupBox2.Controls.Add(Me.cmdOK)
        Me.GroupBox2.Location = New System.Drawing.Point(3, 190)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(301, 53)
        Me.GroupBox2.TabIndex = 1
        Me.GroupBox2.TabStop = False
        '
        'cmdCancel
        '
        Me.cmdCancel.Location = New System.Drawing.Point(199, 19)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(75, 23)
        Me.cmdCancel.TabIndex = 2
        Me.cmdCancel.Text = "Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'cmdHelp
        '
        Me.cmdHelp.Location = New System.Drawing.Point(106, 19)
        Me.cmdHelp.Name = "cmdHelp"
        Me.cmdHelp.Size = New System.Drawing.Size(75, 23)
        Me.cmdHelp.TabIndex = 1
        Me.cmdHelp.Text = "Help"
        Me.cmdHelp.UseVisualStyleBackColor = True
        '
        'cmdOK
        '
        Me.cmdOK.Location = New System.Drawing.Point(9, 19)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(75, 23)
        Me.cmdOK.TabIndex = 0
        Me.cmdOK.Text = "OK"
        Me.cmdOK.UseVisualStyleBackColor = True
        '
        'FormStoreAreaOutletsbyDrainagePointProximity
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(309, 249)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Name = "FormStoreAreaOutletsbyDrainagePointProximity"
        Me.Text = "Outlets by Drainage Point Proximity"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents txtSearchTolerance As System.Windows.Forms.TextBox
    Friend WithEvents cboApInput1 As System.Windows.Forms.ComboBox
    Friend WithEvents lblSearchTolerance As System.Windows.Forms.Label
    Friend WithEvents LBLAPINPUT3 As System.Windows.Forms.Label
    Friend WithEvents LBLAPINPUT2 As System.Windows.Forms.Label
    Friend WithEvents LBLAPINPUT1 As System.Windows.Forms.Label
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents cmdHelp As System.Windows.Forms.Button
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents cboApInput3 As System.Windows.Forms.ComboBox
    Friend WithEvents cboApInput2 As System.Windows.Forms.ComboBox
    Friend WithEvents cboToleranceUnits As System.Windows.Forms.ComboBox
End Class
