Partial Class frmAsciiToDSSForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents cboGridType As System.Windows.Forms.ComboBox
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents OpenFileDialogASCII As System.Windows.Forms.OpenFileDialog
    Friend WithEvents SaveFileDialogDSS As System.Windows.Forms.SaveFileDialog
    Friend WithEvents txtASCII As System.Windows.Forms.TextBox
    Friend WithEvents cmdASCII As System.Windows.Forms.Button
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtDSS As System.Windows.Forms.TextBox
    Friend WithEvents cmdDSS As System.Windows.Forms.Button
    Friend WithEvents btnHelp As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents cboC As System.Windows.Forms.ComboBox
    Friend WithEvents txtA As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents txtD As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents txtE As System.Windows.Forms.TextBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents txtF As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents cboDUnits As System.Windows.Forms.ComboBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents cboDType As System.Windows.Forms.ComboBox
    Friend WithEvents txtB As System.Windows.Forms.TextBox
    Friend WithEvents Label10 As System.Windows.Forms.Label
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmAsciiToDSSForm))
        Me.Label1 = New System.Windows.Forms.Label
        Me.txtASCII = New System.Windows.Forms.TextBox
        Me.cmdASCII = New System.Windows.Forms.Button
        Me.OpenFileDialogASCII = New System.Windows.Forms.OpenFileDialog
        Me.SaveFileDialogDSS = New System.Windows.Forms.SaveFileDialog
        Me.Label2 = New System.Windows.Forms.Label
        Me.txtDSS = New System.Windows.Forms.TextBox
        Me.cmdDSS = New System.Windows.Forms.Button
        Me.btnHelp = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.btnOK = New System.Windows.Forms.Button
        Me.GroupBox2 = New System.Windows.Forms.GroupBox
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.Label10 = New System.Windows.Forms.Label
        Me.txtB = New System.Windows.Forms.TextBox
        Me.txtF = New System.Windows.Forms.TextBox
        Me.Label7 = New System.Windows.Forms.Label
        Me.txtE = New System.Windows.Forms.TextBox
        Me.Label6 = New System.Windows.Forms.Label
        Me.txtD = New System.Windows.Forms.TextBox
        Me.Label5 = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me.txtA = New System.Windows.Forms.TextBox
        Me.cboC = New System.Windows.Forms.ComboBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.Label8 = New System.Windows.Forms.Label
        Me.cboDUnits = New System.Windows.Forms.ComboBox
        Me.Label9 = New System.Windows.Forms.Label
        Me.cboDType = New System.Windows.Forms.ComboBox
        Me.cboGridType = New System.Windows.Forms.ComboBox
        Me.Label11 = New System.Windows.Forms.Label
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(7, 21)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(93, 28)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Select ASCII grid:"
        '
        'txtASCII
        '
        Me.txtASCII.Location = New System.Drawing.Point(120, 21)
        Me.txtASCII.Name = "txtASCII"
        Me.txtASCII.Size = New System.Drawing.Size(273, 20)
        Me.txtASCII.TabIndex = 1
        '
        'cmdASCII
        '
        Me.cmdASCII.Image = CType(resources.GetObject("cmdASCII.Image"), System.Drawing.Image)
        Me.cmdASCII.Location = New System.Drawing.Point(400, 21)
        Me.cmdASCII.Name = "cmdASCII"
        Me.cmdASCII.Size = New System.Drawing.Size(33, 21)
        Me.cmdASCII.TabIndex = 2
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(13, 16)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(114, 21)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "Save DSS file as :"
        '
        'txtDSS
        '
        Me.txtDSS.Location = New System.Drawing.Point(113, 16)
        Me.txtDSS.Name = "txtDSS"
        Me.txtDSS.Size = New System.Drawing.Size(260, 20)
        Me.txtDSS.TabIndex = 4
        '
        'cmdDSS
        '
        Me.cmdDSS.Image = CType(resources.GetObject("cmdDSS.Image"), System.Drawing.Image)
        Me.cmdDSS.Location = New System.Drawing.Point(387, 16)
        Me.cmdDSS.Name = "cmdDSS"
        Me.cmdDSS.Size = New System.Drawing.Size(33, 21)
        Me.cmdDSS.TabIndex = 5
        '
        'btnHelp
        '
        Me.btnHelp.Location = New System.Drawing.Point(211, 275)
        Me.btnHelp.Name = "btnHelp"
        Me.btnHelp.Size = New System.Drawing.Size(56, 24)
        Me.btnHelp.TabIndex = 26
        Me.btnHelp.Text = "Help"
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(294, 275)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(56, 24)
        Me.btnCancel.TabIndex = 25
        Me.btnCancel.Text = "Cancel"
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(127, 275)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(57, 24)
        Me.btnOK.TabIndex = 24
        Me.btnOK.Text = "OK"
        '
        'GroupBox2
        '
        Me.GroupBox2.Location = New System.Drawing.Point(121, 261)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(240, 48)
        Me.GroupBox2.TabIndex = 27
        Me.GroupBox2.TabStop = False
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.Label10)
        Me.GroupBox1.Controls.Add(Me.txtB)
        Me.GroupBox1.Controls.Add(Me.txtF)
        Me.GroupBox1.Controls.Add(Me.Label7)
        Me.GroupBox1.Controls.Add(Me.txtE)
        Me.GroupBox1.Controls.Add(Me.Label6)
        Me.GroupBox1.Controls.Add(Me.txtD)
        Me.GroupBox1.Controls.Add(Me.Label5)
        Me.GroupBox1.Controls.Add(Me.txtDSS)
        Me.GroupBox1.Controls.Add(Me.Label4)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Controls.Add(Me.txtA)
        Me.GroupBox1.Controls.Add(Me.cboC)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Controls.Add(Me.cmdDSS)
        Me.GroupBox1.Location = New System.Drawing.Point(7, 49)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(433, 117)
        Me.GroupBox1.TabIndex = 28
        Me.GroupBox1.TabStop = False
        '
        'Label10
        '
        Me.Label10.Location = New System.Drawing.Point(13, 76)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(20, 21)
        Me.Label10.TabIndex = 13
        Me.Label10.Text = "B:"
        '
        'txtB
        '
        Me.txtB.Location = New System.Drawing.Point(40, 84)
        Me.txtB.Name = "txtB"
        Me.txtB.Size = New System.Drawing.Size(73, 20)
        Me.txtB.TabIndex = 12
        '
        'txtF
        '
        Me.txtF.Location = New System.Drawing.Point(333, 84)
        Me.txtF.Name = "txtF"
        Me.txtF.Size = New System.Drawing.Size(87, 20)
        Me.txtF.TabIndex = 11
        '
        'Label7
        '
        Me.Label7.Location = New System.Drawing.Point(307, 83)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(20, 21)
        Me.Label7.TabIndex = 10
        Me.Label7.Text = "F:"
        '
        'txtE
        '
        Me.txtE.Location = New System.Drawing.Point(333, 49)
        Me.txtE.Name = "txtE"
        Me.txtE.Size = New System.Drawing.Size(87, 20)
        Me.txtE.TabIndex = 9
        '
        'Label6
        '
        Me.Label6.Location = New System.Drawing.Point(307, 49)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(20, 20)
        Me.Label6.TabIndex = 8
        Me.Label6.Text = "E:"
        '
        'txtD
        '
        Me.txtD.Location = New System.Drawing.Point(147, 83)
        Me.txtD.Name = "txtD"
        Me.txtD.Size = New System.Drawing.Size(153, 20)
        Me.txtD.TabIndex = 7
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(127, 83)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(20, 21)
        Me.Label5.TabIndex = 6
        Me.Label5.Text = "D:"
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(127, 49)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(20, 20)
        Me.Label4.TabIndex = 5
        Me.Label4.Text = "C:"
        '
        'txtA
        '
        Me.txtA.Location = New System.Drawing.Point(40, 49)
        Me.txtA.Name = "txtA"
        Me.txtA.Size = New System.Drawing.Size(73, 20)
        Me.txtA.TabIndex = 2
        '
        'cboC
        '
        Me.cboC.Location = New System.Drawing.Point(148, 48)
        Me.cboC.Name = "cboC"
        Me.cboC.Size = New System.Drawing.Size(153, 21)
        Me.cboC.TabIndex = 1
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(13, 49)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(20, 20)
        Me.Label3.TabIndex = 0
        Me.Label3.Text = "A:"
        '
        'Label8
        '
        Me.Label8.Location = New System.Drawing.Point(7, 180)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(53, 21)
        Me.Label8.TabIndex = 30
        Me.Label8.Text = "Data Unit"
        '
        'cboDUnits
        '
        Me.cboDUnits.Location = New System.Drawing.Point(80, 180)
        Me.cboDUnits.Name = "cboDUnits"
        Me.cboDUnits.Size = New System.Drawing.Size(133, 21)
        Me.cboDUnits.TabIndex = 29
        '
        'Label9
        '
        Me.Label9.Location = New System.Drawing.Point(227, 180)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(73, 21)
        Me.Label9.TabIndex = 32
        Me.Label9.Text = "Data Type"
        '
        'cboDType
        '
        Me.cboDType.Location = New System.Drawing.Point(300, 180)
        Me.cboDType.Name = "cboDType"
        Me.cboDType.Size = New System.Drawing.Size(140, 21)
        Me.cboDType.TabIndex = 31
        '
        'cboGridType
        '
        Me.cboGridType.Location = New System.Drawing.Point(80, 221)
        Me.cboGridType.Name = "cboGridType"
        Me.cboGridType.Size = New System.Drawing.Size(133, 21)
        Me.cboGridType.TabIndex = 33
        '
        'Label11
        '
        Me.Label11.Location = New System.Drawing.Point(7, 224)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(73, 21)
        Me.Label11.TabIndex = 34
        Me.Label11.Text = "Grid Type"
        '
        'AsciiToDSSForm
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(448, 320)
        Me.Controls.Add(Me.Label11)
        Me.Controls.Add(Me.cboGridType)
        Me.Controls.Add(Me.Label9)
        Me.Controls.Add(Me.cboDType)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.cboDUnits)
        Me.Controls.Add(Me.btnHelp)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.cmdASCII)
        Me.Controls.Add(Me.txtASCII)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.GroupBox1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "AsciiToDSSForm"
        Me.Text = "ASCII Grid To DSS "
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
