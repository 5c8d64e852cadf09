Option Strict Off
Option Explicit On

Partial Class frmCreateHMSProject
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
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents dlgMetFile As System.Windows.Forms.OpenFileDialog
    Friend WithEvents txtMetFile As System.Windows.Forms.TextBox
    Friend WithEvents cmdMetFile As System.Windows.Forms.Button
    Friend WithEvents btnHelp As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents cmdBasinFile As System.Windows.Forms.Button
    Friend WithEvents txtBasinFile As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtHMSLocation As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents cmdHMSLocation As System.Windows.Forms.Button
    Friend WithEvents dlgHMSFolder As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents txtRunName As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents dtStart As System.Windows.Forms.DateTimePicker
    Friend WithEvents dtEnd As System.Windows.Forms.DateTimePicker
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents dlgBasinFile As System.Windows.Forms.OpenFileDialog
    Friend WithEvents cmdGageFile As System.Windows.Forms.Button
    Friend WithEvents txtGageFile As System.Windows.Forms.TextBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents dlgGageFile As System.Windows.Forms.OpenFileDialog
    Friend WithEvents cboInterval As System.Windows.Forms.ComboBox
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmCreateHMSProject))
        Me.Label1 = New System.Windows.Forms.Label
        Me.txtMetFile = New System.Windows.Forms.TextBox
        Me.cmdMetFile = New System.Windows.Forms.Button
        Me.dlgMetFile = New System.Windows.Forms.OpenFileDialog
        Me.btnHelp = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.btnOK = New System.Windows.Forms.Button
        Me.GroupBox2 = New System.Windows.Forms.GroupBox
        Me.cmdBasinFile = New System.Windows.Forms.Button
        Me.txtBasinFile = New System.Windows.Forms.TextBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.txtHMSLocation = New System.Windows.Forms.TextBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.cmdHMSLocation = New System.Windows.Forms.Button
        Me.dlgHMSFolder = New System.Windows.Forms.FolderBrowserDialog
        Me.txtRunName = New System.Windows.Forms.TextBox
        Me.Label4 = New System.Windows.Forms.Label
        Me.Label5 = New System.Windows.Forms.Label
        Me.dtStart = New System.Windows.Forms.DateTimePicker
        Me.dtEnd = New System.Windows.Forms.DateTimePicker
        Me.Label6 = New System.Windows.Forms.Label
        Me.Label7 = New System.Windows.Forms.Label
        Me.dlgBasinFile = New System.Windows.Forms.OpenFileDialog
        Me.cmdGageFile = New System.Windows.Forms.Button
        Me.txtGageFile = New System.Windows.Forms.TextBox
        Me.Label8 = New System.Windows.Forms.Label
        Me.dlgGageFile = New System.Windows.Forms.OpenFileDialog
        Me.cboInterval = New System.Windows.Forms.ComboBox
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(8, 68)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(93, 28)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Select Met File"
        '
        'txtMetFile
        '
        Me.txtMetFile.Location = New System.Drawing.Point(160, 68)
        Me.txtMetFile.Name = "txtMetFile"
        Me.txtMetFile.Size = New System.Drawing.Size(351, 20)
        Me.txtMetFile.TabIndex = 5
        '
        'cmdMetFile
        '
        Me.cmdMetFile.Image = CType(resources.GetObject("cmdMetFile.Image"), System.Drawing.Image)
        Me.cmdMetFile.Location = New System.Drawing.Point(518, 68)
        Me.cmdMetFile.Name = "cmdMetFile"
        Me.cmdMetFile.Size = New System.Drawing.Size(33, 21)
        Me.cmdMetFile.TabIndex = 6
        '
        'btnHelp
        '
        Me.btnHelp.Location = New System.Drawing.Point(251, 248)
        Me.btnHelp.Name = "btnHelp"
        Me.btnHelp.Size = New System.Drawing.Size(57, 24)
        Me.btnHelp.TabIndex = 15
        Me.btnHelp.Text = "Help"
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(334, 248)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(56, 24)
        Me.btnCancel.TabIndex = 14
        Me.btnCancel.Text = "Cancel"
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(169, 248)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(56, 24)
        Me.btnOK.TabIndex = 13
        Me.btnOK.Text = "OK"
        '
        'GroupBox2
        '
        Me.GroupBox2.Location = New System.Drawing.Point(153, 234)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(251, 45)
        Me.GroupBox2.TabIndex = 27
        Me.GroupBox2.TabStop = False
        '
        'cmdBasinFile
        '
        Me.cmdBasinFile.Image = CType(resources.GetObject("cmdBasinFile.Image"), System.Drawing.Image)
        Me.cmdBasinFile.Location = New System.Drawing.Point(518, 42)
        Me.cmdBasinFile.Name = "cmdBasinFile"
        Me.cmdBasinFile.Size = New System.Drawing.Size(33, 21)
        Me.cmdBasinFile.TabIndex = 4
        '
        'txtBasinFile
        '
        Me.txtBasinFile.Location = New System.Drawing.Point(160, 42)
        Me.txtBasinFile.Name = "txtBasinFile"
        Me.txtBasinFile.Size = New System.Drawing.Size(351, 20)
        Me.txtBasinFile.TabIndex = 3
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(8, 42)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(107, 28)
        Me.Label2.TabIndex = 35
        Me.Label2.Text = "Select Basin File"
        '
        'txtHMSLocation
        '
        Me.txtHMSLocation.Location = New System.Drawing.Point(160, 16)
        Me.txtHMSLocation.Name = "txtHMSLocation"
        Me.txtHMSLocation.Size = New System.Drawing.Size(351, 20)
        Me.txtHMSLocation.TabIndex = 1
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(8, 18)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(157, 21)
        Me.Label3.TabIndex = 38
        Me.Label3.Text = "Select HMS Project Location"
        '
        'cmdHMSLocation
        '
        Me.cmdHMSLocation.Image = CType(resources.GetObject("cmdHMSLocation.Image"), System.Drawing.Image)
        Me.cmdHMSLocation.Location = New System.Drawing.Point(517, 16)
        Me.cmdHMSLocation.Name = "cmdHMSLocation"
        Me.cmdHMSLocation.Size = New System.Drawing.Size(33, 21)
        Me.cmdHMSLocation.TabIndex = 2
        '
        'txtRunName
        '
        Me.txtRunName.Location = New System.Drawing.Point(160, 120)
        Me.txtRunName.Name = "txtRunName"
        Me.txtRunName.Size = New System.Drawing.Size(351, 20)
        Me.txtRunName.TabIndex = 9
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(8, 120)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(85, 13)
        Me.Label4.TabIndex = 42
        Me.Label4.Text = "HMS Run Name"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(8, 149)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(132, 13)
        Me.Label5.TabIndex = 44
        Me.Label5.Text = "Simulation Start Date Time"
        '
        'dtStart
        '
        Me.dtStart.CustomFormat = "MM/dd/yyyy:HH:mm:ss"
        Me.dtStart.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtStart.Location = New System.Drawing.Point(160, 147)
        Me.dtStart.Name = "dtStart"
        Me.dtStart.Size = New System.Drawing.Size(351, 20)
        Me.dtStart.TabIndex = 10
        Me.dtStart.Value = New Date(2000, 1, 1, 0, 0, 0, 0)
        '
        'dtEnd
        '
        Me.dtEnd.CustomFormat = "MM/dd/yyyy:HH:mm:ss"
        Me.dtEnd.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtEnd.Location = New System.Drawing.Point(160, 176)
        Me.dtEnd.Name = "dtEnd"
        Me.dtEnd.Size = New System.Drawing.Size(351, 20)
        Me.dtEnd.TabIndex = 11
        Me.dtEnd.Value = New Date(2000, 1, 2, 0, 0, 0, 0)
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(8, 177)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(129, 13)
        Me.Label6.TabIndex = 46
        Me.Label6.Text = "Simulation End Date Time"
        '
        'Label7
        '
        Me.Label7.Location = New System.Drawing.Point(8, 204)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(132, 27)
        Me.Label7.TabIndex = 48
        Me.Label7.Text = "Time Interval (Minutes)"
        '
        'dlgBasinFile
        '
        Me.dlgBasinFile.FileName = "OpenFileDialog1"
        '
        'cmdGageFile
        '
        Me.cmdGageFile.Image = CType(resources.GetObject("cmdGageFile.Image"), System.Drawing.Image)
        Me.cmdGageFile.Location = New System.Drawing.Point(518, 92)
        Me.cmdGageFile.Name = "cmdGageFile"
        Me.cmdGageFile.Size = New System.Drawing.Size(33, 22)
        Me.cmdGageFile.TabIndex = 8
        '
        'txtGageFile
        '
        Me.txtGageFile.Location = New System.Drawing.Point(160, 94)
        Me.txtGageFile.Name = "txtGageFile"
        Me.txtGageFile.Size = New System.Drawing.Size(351, 20)
        Me.txtGageFile.TabIndex = 7
        '
        'Label8
        '
        Me.Label8.Location = New System.Drawing.Point(8, 94)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(121, 28)
        Me.Label8.TabIndex = 50
        Me.Label8.Text = "Select Gage File"
        '
        'cboInterval
        '
        Me.cboInterval.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboInterval.FormattingEnabled = True
        Me.cboInterval.Items.AddRange(New Object() {"1", "2", "3", "4", "5", "6", "10", "15", "20", "30", "60", "120", "180", "240", "360", "480", "720", "1440 "})
        Me.cboInterval.Location = New System.Drawing.Point(160, 204)
        Me.cboInterval.Name = "cboInterval"
        Me.cboInterval.Size = New System.Drawing.Size(121, 21)
        Me.cboInterval.TabIndex = 12
        '
        'frmCreateHMSProject
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(563, 289)
        Me.Controls.Add(Me.cboInterval)
        Me.Controls.Add(Me.cmdGageFile)
        Me.Controls.Add(Me.txtGageFile)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.dtEnd)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.dtStart)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.txtRunName)
        Me.Controls.Add(Me.txtHMSLocation)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.cmdHMSLocation)
        Me.Controls.Add(Me.cmdBasinFile)
        Me.Controls.Add(Me.txtBasinFile)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.btnHelp)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.cmdMetFile)
        Me.Controls.Add(Me.txtMetFile)
        Me.Controls.Add(Me.Label1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmCreateHMSProject"
        Me.Text = "Create HMS Project"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
