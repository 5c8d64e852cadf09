' Collects the inputs for a new HMS project and checks them before returning control to the
' caller. The inputs are a project folder, basin, met and gage files, a run name, simulation start
' and end, and an interval. The browse buttons fill the text boxes from folder and file dialogs
' that all open at the path given to the constructor. OK validates the inputs and, when every
' check passes, sets bOK and hides the form so the caller can still read the controls. Cancel and
' a user-initiated close clear the shared HMSCreateHMSProjectForms.CreateHMSProject reference.
Option Strict Off
Option Explicit On

Imports ESRI.PRIREFEN.FendeTo.HMSCreateHMSProjectForms
Public Class frmCreateHMSProject

    Private m_defaultPath As String
    ''' <summary>
    ''' Set True only in btnOK_Click, after every validation passes; the caller reads it once the
    ''' form is hidden.
    ''' </summary>
    Public bOK As Boolean
    ''' <summary>
    ''' A topic anchor appended after the application path and help file name when Help is clicked.
    ''' </summary>
    Private m_helptopic As String = "::/GARNEMEX-GeoHMS_Users_Manual_Version_10.1.htm#Create_HMS_Project"

    ''' <summary>
    ''' The path is kept for the folder dialog and all three file dialogs, which open there.
    ''' </summary>
    Public Sub New(ByVal defaultPath As String)
        MyBase.New()

        m_defaultPath = defaultPath

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    Private Sub btnHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnHelp.Click
        ApFramework.ApConfigWork.apProgMgr.pUtils.OpenHelpFile(0, ApConfig.AppPath & ApConfig.helpFileName & m_helptopic, "", "")
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        HMSCreateHMSProjectForms.CreateHMSProject = Nothing
        Me.Close()
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        ' The following properties will be passed to form
        'frmCreateHMSProject.txtHMSLocation.Text - A string. when the button is clicked
        'frmCreateHMSProject.txtBasinFile.Text - A string. Specify the Basin file
        'frmCreateHMSProject.txtMetFile.Text - A string. Specify the met file
        'frmCreateHMSProject.txtGageFile.Text - A string. Specify the gage file
        'frmCreateHMSProject.txtRunName.Text - A string. Specify the Run Name for HMS
        'frmCreateHMSProject.dtStart.Text - Text String. Specify the simulation Start DateTime. Text format 01/01/2000:00:00 
        'frmCreateHMSProject.dtEnd.Text - Text String. Specify the simulation End DateTime. Text format 01/02/2000:00:00 
        'frmCreateHMSProject.cboInterval.Text - A integer value, in minutes.

        If System.IO.Directory.Exists(Me.txtHMSLocation.Text) = False Then
            ' Checks run in order and stop at the first failure, leaving the form open and bOK
            ' unchanged.
            MsgBox("Specify a valid directory for HMS project location!")
            Exit Sub
        End If

        If System.IO.File.Exists(Me.txtBasinFile.Text) = False Then
            MsgBox("Specify a valid basin file!")
            Exit Sub
        End If

        If System.IO.File.Exists(Me.txtMetFile.Text) = False Then
            MsgBox("Specify a valid met file!")
            Exit Sub
        End If

        If System.IO.File.Exists(Me.txtGageFile.Text) = False Then
            MsgBox("Specify a valid gage file!")
            Exit Sub
        End If

        ' Only an empty name is rejected; a name of spaces passes.
        If txtRunName.Text = "" Then
            MsgBox("Specify a valid run name!")
            Exit Sub
        End If

        ' Equal times are rejected: start and end both 01/01/2000 00:00 fails, while an end one
        ' minute later passes.
        If dtEnd.Value <= dtStart.Value Then
            MsgBox("Specify a simulation end date later than the start date!")
            Exit Sub
        End If

        bOK = True
        ' Hiding rather than closing keeps the control values readable by the caller and does not
        ' raise FormClosing, so the shared reference stays set.
        Me.Hide()

    End Sub

    Private Sub frmCreateHMSProject_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        ' Only a close the user starts clears the shared reference; closes for other reasons leave
        ' it as it is.
        If e.CloseReason = CloseReason.UserClosing Then
            HMSCreateHMSProjectForms.CreateHMSProject = Nothing
        End If
    End Sub

    Private Sub cmdHMSLocation_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdHMSLocation.Click
        'Create the dialog

        dlgHMSFolder.Description = "Select Root Directory to Store HMS Project File"
        dlgHMSFolder.SelectedPath = m_defaultPath

        'Get the user selection
        Dim sFolder As String

        If dlgHMSFolder.ShowDialog() = Windows.Forms.DialogResult.OK Then
            sFolder = dlgHMSFolder.SelectedPath
            ' An empty selection leaves any earlier location in the text box.
            If sFolder <> "" Then
                txtHMSLocation.Text = sFolder
            End If
        End If
    End Sub

    Private Sub cmdMetFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdMetFile.Click
        With dlgMetFile
            ' The filter limits only what the dialog lists; btnOK_Click later checks that the file
            ' exists, not its extension.
            .Filter = "Met files (*.met)|*.met"
            .FilterIndex = 1
            .InitialDirectory = m_defaultPath
            .Title = "Select a met file"
        End With

        If dlgMetFile.ShowDialog() = Windows.Forms.DialogResult.OK Then

            Dim sFileName As String
            sFileName = dlgMetFile.FileName

            If sFileName Is Nothing Then
                MsgBox("Please select a met file")
            Else
                txtMetFile.Text = sFileName
            End If
        End If


    End Sub

    Private Sub cmdBasinFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdBasinFile.Click
        With dlgBasinFile
            ' Same pattern as the met file dialog: filter, start at the default path, and copy the
            ' chosen name into its text box.
            .Filter = "basin files (*.basin)|*.basin"
            .FilterIndex = 1
            .InitialDirectory = m_defaultPath
            .Title = "Select a basin file"
        End With

        If dlgBasinFile.ShowDialog() = Windows.Forms.DialogResult.OK Then

            Dim sFileName As String
            sFileName = dlgBasinFile.FileName

            If sFileName Is Nothing Then
                MsgBox("Please select a basin file")
            Else
                txtBasinFile.Text = sFileName
            End If
        End If
    End Sub

    Private Sub cmdGageFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdGageFile.Click
        With dlgGageFile
            ' Same pattern again for the gage file, filling txtGageFile.
            .Filter = "Gage files (*.gage)|*.gage"
            .FilterIndex = 1
            .InitialDirectory = m_defaultPath
            .Title = "Select a gage file"
        End With

        If dlgGageFile.ShowDialog() = Windows.Forms.DialogResult.OK Then

            Dim sFileName As String
            sFileName = dlgGageFile.FileName

            If sFileName Is Nothing Then
                MsgBox("Please select a gage file")
            Else
                txtGageFile.Text = sFileName
            End If
        End If
    End Sub

    Private Sub frmCreateHMSProject_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Selects the eleventh entry of the interval list, so the interval has a value even if the
        ' user never touches it.
        cboInterval.SelectedIndex = 10
    End Sub
End Class
