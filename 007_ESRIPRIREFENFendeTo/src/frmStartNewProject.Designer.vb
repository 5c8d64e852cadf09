Partial Class frmStartNewProject
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
        m_app = Nothing
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents lblName As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents ExtractionMethod As System.Windows.Forms.Label
    Friend WithEvents cboMethod As System.Windows.Forms.ComboBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents txtMetadata As System.Windows.Forms.TextBox
    Friend WithEvents fldrDlg As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents txtDescription As System.Windows.Forms.TextBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents cboProjectName As System.Windows.Forms.ComboBox
    Friend WithEvents btnHelp As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents rdoOutside As System.Windows.Forms.RadioButton
    Friend WithEvents rdoInside As System.Windows.Forms.RadioButton
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtTarget As System.Windows.Forms.TextBox
    Friend WithEvents btnBrowse As System.Windows.Forms.Button
    Friend WithEvents cmdShowProjects As System.Windows.Forms.Button
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmStartNewProject))
        Me.lblName = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.txtDescription = New System.Windows.Forms.TextBox
        Me.ExtractionMethod = New System.Windows.Forms.Label
        Me.cboMethod = New System.Windows.Forms.ComboBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.btnBrowse = New System.Windows.Forms.Button
        Me.txtTarget = New System.Windows.Forms.TextBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.rdoOutside = New System.Windows.Forms.RadioButton
        Me.rdoInside = New System.Windows.Forms.RadioButton
        Me.txtMetadata = New System.Windows.Forms.TextBox
        Me.fldrDlg = New System.Windows.Forms.FolderBrowserDialog
        Me.GroupBox2 = New System.Windows.Forms.GroupBox
        Me.btnHelp = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.btnOK = New System.Windows.Forms.Button
        Me.cboProjectName = New System.Windows.Forms.ComboBox
        Me.cmdShowProjects = New System.Windows.Forms.Button
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblName
        '
        Me.lblName.Location = New System.Drawing.Point(5, 18)
        Me.lblName.Name = "lblName"
        Me.lblName.Size = New System.Drawing.Size(101, 24)
        Me.lblName.TabIndex = 4
        Me.lblName.Text = "Project Name"
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(5, 51)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(105, 18)
        Me.Label1.TabIndex = 5
        Me.Label1.Text = "Description"
        '
        'txtDescription
        '
        Me.txtDescription.Location = New System.Drawing.Point(144, 46)
        Me.txtDescription.MaxLength = 32
        Me.txtDescription.Name = "txtDescription"
        Me.txtDescription.Size = New System.Drawing.Size(216, 22)
        Me.txtDescription.TabIndex = 2
        '
        'ExtractionMethod
        '
        Me.ExtractionMethod.Location = New System.Drawing.Point(5, 83)
        Me.ExtractionMethod.Name = "ExtractionMethod"
        Me.ExtractionMethod.Size = New System.Drawing.Size(115, 19)
        Me.ExtractionMethod.TabIndex = 7
        Me.ExtractionMethod.Text = "Extraction Method"
        '
        'cboMethod
        '
        Me.cboMethod.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboMethod.Location = New System.Drawing.Point(144, 78)
        Me.cboMethod.Name = "cboMethod"
        Me.cboMethod.Size = New System.Drawing.Size(216, 24)
        Me.cboMethod.TabIndex = 3
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(8, 118)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(173, 18)
        Me.Label2.TabIndex = 10
        Me.Label2.Text = "Metadata for Project:"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.btnBrowse)
        Me.GroupBox1.Controls.Add(Me.txtTarget)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Controls.Add(Me.rdoOutside)
        Me.GroupBox1.Controls.Add(Me.rdoInside)
        Me.GroupBox1.Location = New System.Drawing.Point(8, 269)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(365, 129)
        Me.GroupBox1.TabIndex = 13
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Project Data Location"
        '
        'btnBrowse
        '
        Me.btnBrowse.Location = New System.Drawing.Point(288, 55)
        Me.btnBrowse.Name = "btnBrowse"
        Me.btnBrowse.Size = New System.Drawing.Size(34, 28)
        Me.btnBrowse.TabIndex = 11
        Me.btnBrowse.Text = "..."
        '
        'txtTarget
        '
        Me.txtTarget.Location = New System.Drawing.Point(62, 92)
        Me.txtTarget.Name = "txtTarget"
        Me.txtTarget.ReadOnly = True
        Me.txtTarget.Size = New System.Drawing.Size(293, 22)
        Me.txtTarget.TabIndex = 10
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(10, 97)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(48, 18)
        Me.Label3.TabIndex = 9
        Me.Label3.Text = "Target:"
        '
        'rdoOutside
        '
        Me.rdoOutside.Location = New System.Drawing.Point(19, 55)
        Me.rdoOutside.Name = "rdoOutside"
        Me.rdoOutside.Size = New System.Drawing.Size(255, 28)
        Me.rdoOutside.TabIndex = 6
        Me.rdoOutside.Text = "Outside MainView Geodatabase"
        '
        'rdoInside
        '
        Me.rdoInside.Checked = True
        Me.rdoInside.Location = New System.Drawing.Point(19, 23)
        Me.rdoInside.Name = "rdoInside"
        Me.rdoInside.Size = New System.Drawing.Size(231, 23)
        Me.rdoInside.TabIndex = 5
        Me.rdoInside.TabStop = True
        Me.rdoInside.Text = "Inside MainView Geodatabase"
        '
        'txtMetadata
        '
        Me.txtMetadata.Location = New System.Drawing.Point(8, 140)
        Me.txtMetadata.MaxLength = 255
        Me.txtMetadata.Multiline = True
        Me.txtMetadata.Name = "txtMetadata"
        Me.txtMetadata.Size = New System.Drawing.Size(365, 115)
        Me.txtMetadata.TabIndex = 4
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.btnHelp)
        Me.GroupBox2.Controls.Add(Me.btnCancel)
        Me.GroupBox2.Controls.Add(Me.btnOK)
        Me.GroupBox2.Location = New System.Drawing.Point(47, 407)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(288, 56)
        Me.GroupBox2.TabIndex = 15
        Me.GroupBox2.TabStop = False
        '
        'btnHelp
        '
        Me.btnHelp.Location = New System.Drawing.Point(110, 18)
        Me.btnHelp.Name = "btnHelp"
        Me.btnHelp.Size = New System.Drawing.Size(68, 28)
        Me.btnHelp.TabIndex = 8
        Me.btnHelp.Text = "Help"
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(197, 18)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(67, 28)
        Me.btnCancel.TabIndex = 9
        Me.btnCancel.Text = "Cancel"
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(24, 18)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(67, 28)
        Me.btnOK.TabIndex = 7
        Me.btnOK.Text = "OK"
        '
        'cboProjectName
        '
        Me.cboProjectName.Location = New System.Drawing.Point(144, 14)
        Me.cboProjectName.MaxLength = 20
        Me.cboProjectName.Name = "cboProjectName"
        Me.cboProjectName.Size = New System.Drawing.Size(173, 24)
        Me.cboProjectName.TabIndex = 1
        '
        'cmdShowProjects
        '
        Me.cmdShowProjects.Location = New System.Drawing.Point(331, 14)
        Me.cmdShowProjects.Name = "cmdShowProjects"
        Me.cmdShowProjects.Size = New System.Drawing.Size(29, 23)
        Me.cmdShowProjects.TabIndex = 16
        Me.cmdShowProjects.Text = "..."
        '
        'frmStartNewProject
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(6, 15)
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(382, 468)
        Me.Controls.Add(Me.cmdShowProjects)
        Me.Controls.Add(Me.cboProjectName)
        Me.Controls.Add(Me.txtMetadata)
        Me.Controls.Add(Me.txtDescription)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.cboMethod)
        Me.Controls.Add(Me.ExtractionMethod)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.lblName)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.GroupBox2)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmStartNewProject"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Define a New Project"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
