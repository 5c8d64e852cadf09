' Written for this part: the plain base of the dialogs that its commands and tools open but whose
' own form files are not in the tree (FormFillSinks, FormLevelDEM, FormStreamDefinition, ...).
' It lays out one drop-down per input layer (cboApInputN) and one text box per output layer
' (txtApOutputN) for 001's ApInputProcessor, the options each dialog adds, and OK/Cancel/Help.
Imports System.Windows.Forms

Public Class ApPlainForm
    Inherits ApForm

    Protected pnlLayers As New TableLayoutPanel With {.ColumnCount = 2, .AutoSize = True, .Dock = DockStyle.Top}
    Protected pnlOptions As New TableLayoutPanel With {.ColumnCount = 2, .AutoSize = True, .Dock = DockStyle.Top}
    Friend WithEvents cmdOK As New Button With {.Text = "OK", .Name = "cmdOK"}
    Friend WithEvents cmdCancel As New Button With {.Text = "Cancel", .Name = "cmdCancel"}
    Friend WithEvents cmdHelp As New Button With {.Text = "Help", .Name = "cmdHelp"}

    Public Sub New()
        MyBase.New()
        Dim pnlButtons As New FlowLayoutPanel With {.AutoSize = True, .Dock = DockStyle.Top}
        pnlButtons.Controls.AddRange(New Control() {cmdOK, cmdCancel, cmdHelp})
        Me.Controls.Add(pnlButtons)
        Me.Controls.Add(pnlOptions)
        Me.Controls.Add(pnlLayers)
        Me.AcceptButton = cmdOK
        Me.CancelButton = cmdCancel
        Me.AutoSize = True
    End Sub

    ''' <summary>Adds an option control, with a label unless the control carries its own text.</summary>
    Protected Function AddOption(Of T As Control)(ByVal sName As String, ByVal ctl As T, Optional ByVal sLabel As String = "") As T
        ctl.Name = sName
        If TypeOf ctl Is ButtonBase Then
            ctl.Text = sLabel
            ctl.AutoSize = True
            pnlOptions.Controls.Add(ctl)
            pnlOptions.SetColumnSpan(ctl, 2)
        Else
            pnlOptions.Controls.Add(New Label With {.Text = sLabel, .AutoSize = True})
            pnlOptions.Controls.Add(ctl)
        End If
        Return ctl
    End Function

    Public Overrides Function Init(ByVal dUserFormParams As dCollection, ByVal pApProgMgrIn As ApProgworkMgr,
                                   ByVal pProcessorIn As ApInputProcessor) As System.Drawing.Point
        dFormParams = dUserFormParams
        m_pProcessor = pProcessorIn
        m_pApProgMgr = pApProgMgrIn
        sHelpTopic = dUserFormParams.GetValueString(ApConfigWork.K_HelpTopic, "")
        sHelpFileName = dUserFormParams.GetValueString(ApConfigWork.K_HelpFileName, "")
        Dim sTitle As String = dUserFormParams.GetValueString(ApConfigWork.K_Title, "")
        If sTitle <> "" Then Me.Text = sTitle
        Dim i As Integer = 0
        For Each pLayer As ApLayer In pProcessorIn.cInputLayers.Values
            i += 1
            pnlLayers.Controls.Add(New Label With {.Text = pLayer.Desc, .AutoSize = True, .Name = K_LBLAPINPUT & i})
            pnlLayers.Controls.Add(New ComboBox With {.Name = K_CboApInput & i, .Width = 200, .DropDownStyle = ComboBoxStyle.DropDownList})
        Next
        i = 0
        For Each pLayer As ApLayer In pProcessorIn.cOutputLayers.Values
            i += 1
            pnlLayers.Controls.Add(New Label With {.Text = pLayer.Desc, .AutoSize = True, .Name = K_LBLAPOUTPUT & i})
            pnlLayers.Controls.Add(New TextBox With {.Name = K_TxtApOutput & i, .Width = 200, .Text = pLayer.Name})
        Next
        Return New System.Drawing.Point(Me.Width, Me.Height)
    End Function

    ''' <summary>Fills a field list with a first item and the fields of the layer chosen in input drop-down i (0-based).</summary>
    Protected Sub FillFields(ByVal cbo As ComboBox, ByVal sFirst As String, ByVal i As Integer)
        cbo.Items.Clear()
        cbo.Items.Add(sFirst)
        Try
            Dim pFLayer As ESRI.ArcGIS.Carto.IFeatureLayer = TryCast(ApConfigWork.apProgMgr.pUtils.GetpLayerByName(ApConfigWork.apProgMgr.pMap, CboInputs(i).Text, False), ESRI.ArcGIS.Carto.IFeatureLayer)
            If pFLayer IsNot Nothing Then
                For j As Integer = 0 To pFLayer.FeatureClass.Fields.FieldCount - 1
                    cbo.Items.Add(pFLayer.FeatureClass.Fields.Field(j).Name)
                Next
            End If
        Catch ex As Exception
        End Try
        cbo.SelectedIndex = 0
    End Sub

    Private Sub ApPlainForm_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        bCancelled = True
    End Sub

    ''' <summary>Dialogs opened by FindApLayers accept only inputs the processor takes; the others accept as they are.</summary>
    Protected Overridable Function InputsOK() As Boolean
        If pProcessor Is Nothing Then Return True
        Return pProcessor.OutputNamesOK(TxtOutputs) AndAlso pProcessor.InputProcessor(Me) = 0
    End Function

    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdOK.Click
        If Not InputsOK() Then Return
        bOk = True
        bCancelled = False
        Me.Hide()
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdCancel.Click
        bOk = False
        bCancelled = True
        Me.Hide()
    End Sub

    Private Sub cmdHelp_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdHelp.Click
        GetHelp(HelpFileName, sHelpTopic)
    End Sub
End Class
