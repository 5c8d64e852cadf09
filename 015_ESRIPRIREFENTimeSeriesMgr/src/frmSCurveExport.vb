' Collects the settings for exporting an S-curve to RAI: a time series type, a number of decimals
' and an output folder. initForm must be called before the form is used. It fills the type combo
' from the variable-definition layer's table, offers decimals 0 to 12 and presets the folder to
' the current map's path. The caller reads the public fields once the form is hidden. bCancelled
' stays True unless OK accepted the folder, and then OutputPath ends with a backslash.
Imports VB = Microsoft.VisualBasic
Imports System.IO
Imports System.Data.OleDb
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApFramework.ApConfig
Imports ESRI.PRIREFEN.ApFramework.ApConfigMgmt
Imports ESRI.PRIREFEN.ApFramework.ApConfigBasic
Imports ESRI.ArcGIS.Output
Imports ESRI.ArcGIS.Geodatabase

Namespace ESRI.PRIREFEN.TimeSeriesMgr
Friend Class frmSCurveExport
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Table behind the variable-definition layer; the time series types are read from it.
    ''' </summary>
    Private pTableTSType As ITable
    Private dTSTypes As dCollection
    ''' <summary>
    ''' Set only in initForm; the browse and OK handlers call through it, so they need initForm to
    ''' have run.
    ''' </summary>
    Private pProgMgr As ApProgworkMgr
    ''' <summary>
    ''' After initForm this holds what PopulateTSTypes returned; OK replaces it with the item data
    ''' of the selected type.
    ''' </summary>
    Public iTsTypeV As Integer
    Public OutputPath As String
    Public iDecimals As Short
    Public bCancelled As Boolean

    Private Sub cboDecimal_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cboDecimal.SelectedIndexChanged
        ' The text is converted implicitly to Short, which works because the combo holds only "0"
        ' to "12".
        iDecimals = cboDecimal.Text
    End Sub


    Private Sub cboTSTypeS_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cboTSTypeS.SelectedIndexChanged
        ToolTip1.SetToolTip(cboTSTypeS, cboTSTypeS.Text)
        
    End Sub
    Private Sub cmdBrowseTarget_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdBrowseTarget.Click
        Dim sStartFolder As String = ""

        ' If the map path lookup or the dialog fails, the box gets whatever start folder was
        ' found, possibly an empty one.
        On Error GoTo ErrBrowse

        sStartFolder = pProgMgr.pUtils.GetMxdPath(pProgMgr.pApp)
        'Use current map path as the start location

        Dim pFolderBrowser As System.Windows.Forms.FolderBrowserDialog = New System.Windows.Forms.FolderBrowserDialog

        'Start from the desktop folder
        pFolderBrowser.RootFolder = System.Environment.SpecialFolder.Desktop
        pFolderBrowser.SelectedPath = sStartFolder
        pFolderBrowser.Description = "Select the source directory"
        If pFolderBrowser.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            Me.txtOutput.Text = pFolderBrowser.SelectedPath
        End If
        pFolderBrowser = Nothing

        Exit Sub
ErrBrowse:
        txtOutput.Text = sStartFolder
        Exit Sub
    End Sub

    Public Sub initForm(ByRef cApLayers As ApLayers, ByRef pTSProcessor As TSProcessor, Optional ByRef DefaultFieldName As String = "DesignRainfall")
        Dim pApLayer As ApLayer
        pApLayer = cApLayers.GetApLayerByTagName(pTSProcessor.LN_VARIABLEDEFINITION)
        pProgMgr = pTSProcessor.pProgworkMgr
        pTableTSType = pApLayer.pTable

        ' Errors from the layer lookup above still propagate; from here on they are reported
        ' and setup continues.
        On Error GoTo ErrInit

        bCancelled = True

        Dim I As Short
        Dim iTSType As Integer, sTSTypeName As String

        cboTSTypeS.Items.Clear()
        dTSTypes = New dCollection

        iTsTypeV = ApConfigTSMgr.PopulateTSTypes(pApLayer.Name, pTableTSType, dTSTypes)
        ApConfigTSMgr.PopulateCombo(cboTSTypeS, dTSTypes, pProgMgr, True, True, "")

        cboDecimal.Items.Clear()
        For I = 0 To 12
            cboDecimal.Items.Add(CStr(I))
        Next
        ' Index 3 is the text "3", so three decimals is the default.
        cboDecimal.SelectedIndex = 3

        Dim sDefDir As String
        sDefDir = ""
        sDefDir = pProgMgr.pUtils.GetMxdPath(pProgMgr.pApp) 'Current path which contains current map
        'the default file path
        Me.txtOutput.Text = sDefDir

        ' This preset is overwritten only when OK accepts a folder.
        OutputPath = sDefDir

        Exit Sub
ErrInit:
        MsgBox("Cannot initialize the export settings: " & Err.Description, , "Export SCurve to RAI")
        ' Execution continues after the failing statement, so one failure does not skip the rest
        ' of the setup.
        Resume Next



    End Sub


    Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click

        bCancelled = True
        ' The form is hidden, not closed, so the caller can still read its fields.
        Me.Hide()

    End Sub


    Private Sub cmdHelp_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdHelp.Click
        Dim topicName As String = "Export SCurve to RAI"
        topicName = ApConfigBasic.ConstructHelpTopic(topicName)
        ApConfigWork.apProgMgr.pUtils.OpenHelpFile(0, ApConfig.AppPath & ApConfigTSMgr.helpFileName, topicName, "")


    End Sub

    Private Sub cmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click

        iTsTypeV = ApConfigTSMgr.GetItemData(cboTSTypeS, cboTSTypeS.SelectedIndex)
        iDecimals = cboDecimal.Text

        Dim Output As String
        Output = txtOutput.Text
        If Len(Output) = 0 Then
            MsgBox("Please enter a valid output path.", , "Export SCurve to RAI")
            Exit Sub
        End If

        ' For example, "C:\Out" becomes "C:\Out\", while "C:\Out\" is left unchanged.
        Output = VB.IIf(Microsoft.VisualBasic.Right$(Output, 1) = "\", Output, Output & "\")

        If Not pProgMgr.pUtils.pUtilsSup.DirExists(Output) Then
            ' Only Yes creates the folder. No or Cancel return to the form without hiding it.
            If MsgBox("Output path: " & txtOutput.Text & " does not exist." & vbCrLf & "Would you like to create the folder?", MsgBoxStyle.YesNoCancel, "Export SCurve to RAI") = MsgBoxResult.Yes Then
                If Not ApConfigWork.apProgMgr.pUtils.MakeSureDirectoryExist(Output, False) Then
                    MsgBox("Cannot create the folder:" & Output, , "Export SCurve to RAI")
                    Exit Sub
                End If
            Else
                Exit Sub
            End If
        End If
        OutputPath = Output
        ' This is the only place that clears the flag, so the caller treats every other exit as a
        ' cancel.
        bCancelled = False
        Me.Hide()
    End Sub


    Private Sub frmSCurveExport_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        ' Reset on load, so closing the window any way other than through OK counts as cancelled.
        bCancelled = True
        Me.chkApplySorting.CheckState = CheckState.Checked
    End Sub
End Class
End Namespace
