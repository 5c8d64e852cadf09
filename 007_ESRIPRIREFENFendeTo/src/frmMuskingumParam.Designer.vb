<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMuskingumParam
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents txtwidth As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents lblArea As System.Windows.Forms.Label
    Friend WithEvents lblNumberofCells As System.Windows.Forms.Label
    Friend WithEvents lblN As System.Windows.Forms.Label
    Friend WithEvents lblChannelShape As System.Windows.Forms.Label
    Friend WithEvents cboKinematicShape As System.Windows.Forms.ComboBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents cboMuskingumShape As System.Windows.Forms.ComboBox
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnHelp As System.Windows.Forms.Button
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents txtN As System.Windows.Forms.TextBox
    Friend WithEvents txtSlope As System.Windows.Forms.TextBox

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMuskingumParam))
        Me.txtwidth = New System.Windows.Forms.TextBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.lblArea = New System.Windows.Forms.Label
        Me.lblNumberofCells = New System.Windows.Forms.Label
        Me.lblN = New System.Windows.Forms.Label
        Me.cboKinematicShape = New System.Windows.Forms.ComboBox
        Me.lblChannelShape = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.cboMuskingumShape = New System.Windows.Forms.ComboBox
        Me.btnCancel = New System.Windows.Forms.Button
        Me.btnHelp = New System.Windows.Forms.Button
        Me.btnOK = New System.Windows.Forms.Button
        Me.GroupBox2 = New System.Windows.Forms.GroupBox
        Me.txtN = New System.Windows.Forms.TextBox
        Me.txtSlope = New System.Windows.Forms.TextBox
        Me.SuspendLayout()
        '
        'txtwidth
        '
        Me.txtwidth.Location = New System.Drawing.Point(197, 46)
        Me.txtwidth.Name = "txtwidth"
        Me.txtwidth.Size = New System.Drawing.Size(163, 22)
        Me.txtwidth.TabIndex = 9
        Me.txtwidth.Text = "[Current Value]"
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(19, 14)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(370, 23)
        Me.Label1.TabIndex = 8
        Me.Label1.Text = "Enter Muskingum-Cunge and Kinematic Wave parameters"
        '
        'lblArea
        '
        Me.lblArea.Location = New System.Drawing.Point(19, 83)
        Me.lblArea.Name = "lblArea"
        Me.lblArea.Size = New System.Drawing.Size(139, 23)
        Me.lblArea.TabIndex = 15
        Me.lblArea.Text = "Side Slope (xH : 1V)"
        '
        'lblNumberofCells
        '
        Me.lblNumberofCells.Location = New System.Drawing.Point(19, 46)
        Me.lblNumberofCells.Name = "lblNumberofCells"
        Me.lblNumberofCells.Size = New System.Drawing.Size(139, 23)
        Me.lblNumberofCells.TabIndex = 14
        Me.lblNumberofCells.Text = "Bottom Width (ft or m)"
        '
        'lblN
        '
        Me.lblN.Location = New System.Drawing.Point(19, 120)
        Me.lblN.Name = "lblN"
        Me.lblN.Size = New System.Drawing.Size(139, 23)
        Me.lblN.TabIndex = 17
        Me.lblN.Text = "Manning's N"
        '
        'cboKinematicShape
        '
        Me.cboKinematicShape.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboKinematicShape.Location = New System.Drawing.Point(197, 194)
        Me.cboKinematicShape.Name = "cboKinematicShape"
        Me.cboKinematicShape.Size = New System.Drawing.Size(163, 24)
        Me.cboKinematicShape.Sorted = True
        Me.cboKinematicShape.TabIndex = 22
        '
        'lblChannelShape
        '
        Me.lblChannelShape.Location = New System.Drawing.Point(19, 198)
        Me.lblChannelShape.Name = "lblChannelShape"
        Me.lblChannelShape.Size = New System.Drawing.Size(149, 24)
        Me.lblChannelShape.TabIndex = 19
        Me.lblChannelShape.Text = "Kinematic Wave Shape"
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(19, 162)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(163, 23)
        Me.Label2.TabIndex = 23
        Me.Label2.Text = "Muskingum Cunge Shape"
        '
        'cboMuskingumShape
        '
        Me.cboMuskingumShape.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboMuskingumShape.Location = New System.Drawing.Point(197, 157)
        Me.cboMuskingumShape.Name = "cboMuskingumShape"
        Me.cboMuskingumShape.Size = New System.Drawing.Size(163, 24)
        Me.cboMuskingumShape.Sorted = True
        Me.cboMuskingumShape.TabIndex = 18
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(252, 258)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(67, 28)
        Me.btnCancel.TabIndex = 26
        Me.btnCancel.Text = "Cancel"
        '
        'btnHelp
        '
        Me.btnHelp.Location = New System.Drawing.Point(161, 258)
        Me.btnHelp.Name = "btnHelp"
        Me.btnHelp.Size = New System.Drawing.Size(67, 28)
        Me.btnHelp.TabIndex = 27
        Me.btnHelp.Text = "Help"
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(65, 258)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(67, 28)
        Me.btnOK.TabIndex = 25
        Me.btnOK.Text = "OK"
        '
        'GroupBox2
        '
        Me.GroupBox2.Location = New System.Drawing.Point(55, 245)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(274, 46)
        Me.GroupBox2.TabIndex = 28
        Me.GroupBox2.TabStop = False
        '
        'txtN
        '
        Me.txtN.Location = New System.Drawing.Point(197, 120)
        Me.txtN.Name = "txtN"
        Me.txtN.Size = New System.Drawing.Size(163, 22)
        Me.txtN.TabIndex = 16
        Me.txtN.Text = "[Current Value]"
        '
        'txtSlope
        '
        Me.txtSlope.Location = New System.Drawing.Point(197, 83)
        Me.txtSlope.Name = "txtSlope"
        Me.txtSlope.Size = New System.Drawing.Size(163, 22)
        Me.txtSlope.TabIndex = 10
        Me.txtSlope.Text = "[Current Value]"
        '
        'frmMuskingumParam
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(6, 15)
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(384, 301)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnHelp)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.cboMuskingumShape)
        Me.Controls.Add(Me.lblChannelShape)
        Me.Controls.Add(Me.cboKinematicShape)
        Me.Controls.Add(Me.lblN)
        Me.Controls.Add(Me.txtN)
        Me.Controls.Add(Me.lblArea)
        Me.Controls.Add(Me.lblNumberofCells)
        Me.Controls.Add(Me.txtSlope)
        Me.Controls.Add(Me.txtwidth)
        Me.Controls.Add(Me.Label1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmMuskingumParam"
        Me.Text = "Muskingum-Cunge and Kinematic Wave Parameters"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
