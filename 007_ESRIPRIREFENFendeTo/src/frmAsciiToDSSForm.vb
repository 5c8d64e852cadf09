' Windows Forms dialog that collects an ASCII grid input path, a DSS output path and four option
' lists, then hands them back to the caller. The constructor stores two default folders, and the
' browse buttons open their file dialogs there. Load fills the option lists from configuration
' nodes. OK checks that both paths are non-empty, sets bOK and hides the form so the caller can
' still read the controls. Cancel and user closes clear the shared
' HMSASCIIToDSSForms.AsciiToDSSForm reference.
Imports ESRI.PRIREFEN.ApFramework
Imports System.Xml

Public Class frmAsciiToDSSForm

    ''' <summary>
    ''' Default folders from the constructor; they are read only when a browse button is clicked, as
    ''' the dialog's starting directory.
    ''' </summary>
    Dim m_defaultDSSPath As String
    Dim m_defaultASCIIPath As String

    Public Sub New(defaultDSSPath As String, defaultASCIIPath As String)
        MyBase.New()
        m_defaultDSSPath = defaultDSSPath
        m_defaultASCIIPath = defaultASCIIPath

        'This call is required by the Windows Form Designer.
        InitializeComponent()
        'Add any initialization after the InitializeComponent() call

    End Sub

    Private Sub cmdASCII_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdASCII.Click
        Dim FileName As String

        ' FilterIndex is 1-based, so the *.asc entry is selected first.
        With OpenFileDialogASCII
            .Filter = "ASCII files (*.asc)|*.asc|all files (*.*)|*.*"
            .FilterIndex = 1
            .InitialDirectory = m_defaultASCIIPath
            .Title = "Select an ASCII grid to export"
        End With

        Dim result As DialogResult = OpenFileDialogASCII.ShowDialog()
        ' Only an OK result changes txtASCII; cancelling the dialog keeps any earlier path.
        If result = DialogResult.OK Then
            FileName = OpenFileDialogASCII.FileName
            If FileName Is Nothing Then
                MsgBox("Please sellect an ASCII grid file")
            Else
                Me.txtASCII.Text = FileName
            End If
        End If
    End Sub

    Private Sub cmdDSS_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDSS.Click
        Dim FileName As String

        With SaveFileDialogDSS
            ' DefaultExt adds .dss when the user types a name without an extension, and
            ' OverwritePrompt asks before an existing file is chosen.
            .DefaultExt = "dss"
            .Filter = "DSS files (*.dss)|*.dss|all files (*.*)|*.*"
            .FilterIndex = 1
            .InitialDirectory = m_defaultDSSPath
            .OverwritePrompt = True
            .Title = "Specify a file name for DSS file"
        End With

        Dim result As DialogResult = SaveFileDialogDSS.ShowDialog()
        If result = DialogResult.OK Then
            FileName = SaveFileDialogDSS.FileName
            If FileName Is Nothing Then
                MsgBox("Please define a file name for the DSS file")
            Else
                Me.txtDSS.Text = FileName
            End If
        End If
    End Sub
    ''' <summary>
    ''' Topic anchor appended to the help file path when Help is pressed.
    ''' </summary>
    Dim m_helptopic As String = "::/GARNEMEX-GeoHMS_Users_Manual_Version_10.1.htm#Generate_DSS_from_ASCII_Grid"
    Private Sub btnHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnHelp.Click
        ApConfigWork.apProgMgr.pUtils.OpenHelpFile(0, ApConfig.AppPath + ApConfig.helpFileName + m_helptopic, "", "")
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' Clears the shared form reference before closing; FormClosing clears it again for the
        ' same close.
        HMSASCIIToDSSForms.AsciiToDSSForm = Nothing
        Me.Close()
    End Sub
    ''' <summary>
    ''' Set only by OK after both path boxes are filled; it stays False when the form is cancelled
    ''' or closed.
    ''' </summary>
    Public bOK As Boolean

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        ' Only emptiness is checked, so a typed path is accepted without testing that the file
        ' exists.
        If Me.txtASCII.Text = "" Then
            MsgBox("Specify a valid ASCII Grid file!")
            Return
        End If

        If Me.txtDSS.Text = "" Then
            MsgBox("Specify a valid DSS file!")
            Return
        End If

        bOK = True
        ' Hiding instead of closing keeps the form and its selections alive for the caller, and
        ' the shared reference is left in place.
        Me.Hide()

    End Sub

    Private Sub AsciiToDSSForm_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        ' Both the Cancel button's Close call and the title-bar close report UserClosing; other
        ' reasons, such as application shutdown, leave the reference set.
        If e.CloseReason = CloseReason.UserClosing Then
            HMSASCIIToDSSForms.AsciiToDSSForm = Nothing
        End If
    End Sub

    Private Sub AsciiToDSSForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim GarnemexConfigHashTable As New Hashtable
        ' Declared as Object, so the member calls on it are resolved late, at run time.
        Dim hmsCnofig As Object

        Dim settingNode As XmlNode
        Dim iChild As Integer
        Dim Node As XmlNode

        '-----------------------------------------------
        'Initialize data type combobox
        '-----------------------------------------------
        hmsCnofig = New HMSConfig
        ' Each child of the returned node adds one item, taken from the InnerXml of its first
        ' attribute, in document order; three child nodes give three entries.
        settingNode = hmsCnofig.apProgMgr.GetFunctionParamNode(hmsCnofig.HMSConfigNodeName, "ASCIIToDSSParameters", "DTypes")

        For iChild = 0 To settingNode.ChildNodes.Count - 1
            Node = settingNode.ChildNodes.Item(iChild)
            Me.cboDType.Items.Add(Node.Attributes(0).InnerXml)
        Next

        '-----------------------------------------------
        'Initialize data unit combobox
        '-----------------------------------------------
        settingNode = hmsCnofig.apProgMgr.GetFunctionParamNode(hmsCnofig.HMSConfigNodeName, "ASCIIToDSSParameters", "DUnits")

        For iChild = 0 To settingNode.ChildNodes.Count - 1
            Node = settingNode.ChildNodes.Item(iChild)
            Me.cboDUnits.Items.Add(Node.Attributes(0).InnerXml)
        Next
        '-----------------------------------------------
        'Initialize C combobox
        '-----------------------------------------------
        settingNode = hmsCnofig.apProgMgr.GetFunctionParamNode(hmsCnofig.HMSConfigNodeName, "ASCIIToDSSParameters", "CValues")

        For iChild = 0 To settingNode.ChildNodes.Count - 1
            Node = settingNode.ChildNodes.Item(iChild)
            Me.cboC.Items.Add(Node.Attributes(0).InnerXml)
        Next

        '-----------------------------------------------
        'Initialize GridType combobox
        '-----------------------------------------------
        settingNode = hmsCnofig.apProgMgr.GetFunctionParamNode(hmsCnofig.HMSConfigNodeName, "ASCIIToDSSParameters", "GRIDTypes")

        For iChild = 0 To settingNode.ChildNodes.Count - 1
            Node = settingNode.ChildNodes.Item(iChild)
            Me.cboGridType.Items.Add(Node.Attributes(0).InnerXml)
        Next

        ' An index is set only when the list has items, because setting SelectedIndex to 0 on an
        ' empty list raises an exception.
        If Me.cboDType.Items.Count > 0 Then
            Me.cboDType.SelectedIndex = 0
        End If
        If Me.cboDUnits.Items.Count > 0 Then
            Me.cboDUnits.SelectedIndex = 0
        End If
        If Me.cboC.Items.Count > 0 Then
            Me.cboC.SelectedIndex = 0
        End If
        If Me.cboGridType.Items.Count > 0 Then
            Me.cboGridType.SelectedIndex = 0
        End If
    End Sub

End Class
