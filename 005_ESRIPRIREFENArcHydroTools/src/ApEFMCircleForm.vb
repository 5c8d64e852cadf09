' Dialog form that collects inputs for a processing step: a raster layer chosen in cboApInput2, an
' angle from 0 to 360, and a distance that defaults from the chosen raster's cell size. Init
' stores the parameter collection, processor and manager, and sets the help topic and the window
' title. BeforeDisplay selects the first layer, and changing the selected layer refills txtDist.
' OK passes the form to the processor and Cancel marks the run as cancelled. Both only hide the
' form, leaving bOk and bCancelled for the caller to read.
Option Strict Off
Option Explicit On
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.Carto

Public Class ApEFMCircleForm

    Inherits ApForm

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    Private Sub ApUserForm_Load(ByVal sender As System.Object, _
                               ByVal e As System.EventArgs) _
                               Handles MyBase.Load
        ' Clearing first keeps a repeated Load from doubling the list; the loop adds 361 entries,
        ' 0 through 360 inclusive, and index 0 selects angle 0.
        cboAngles.Items.Clear()
        Dim i As Integer
        For i = 0 To 360
            cboAngles.Items.Add(i)
        Next i
        cboAngles.SelectedIndex = 0

    End Sub

    Private Sub cmdHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdHelp.Click
        '---shows the help for this form
        GetHelp(HelpFileName, sHelpTopic)
    End Sub

    Public Overrides Function BeforeDisplay(ByVal dFormParams As ESRI.PRIREFEN.ApFramework.dCollection) As Boolean
        '-- sets  default selected index for dropdown box
        If Me.cboApInput2.Items.Count > 0 Then
            ' Moving the selection to the first entry raises cboApInput2_SelectedIndexChanged,
            ' which fills the distance box before the form is shown.
            Me.cboApInput2.SelectedIndex = 0
        End If
        Return True

    End Function

    Public Overrides Function BeforeUnload(Optional ByVal dFormParams_unload As ESRI.PRIREFEN.ApFramework.dCollection = Nothing) As Boolean
        '---do nothing
        Return True

    End Function

    Public Overrides Function Init(ByVal dUserFormParams As ESRI.PRIREFEN.ApFramework.dCollection,
                                   ByVal pApProgMgrIn As ApProgworkMgr,
                                   ByVal pProcessorIn As ESRI.PRIREFEN.ApFramework.ApInputProcessor) _
                                   As System.Drawing.Point
        Dim ptPos As System.Drawing.Point
        Dim sWinTitle As String

        dFormParams = dUserFormParams
        m_pProcessor = pProcessorIn
        m_pApProgMgr = pApProgMgrIn

        If Not Me.pApProgMgr Is Nothing Then
            ' Logging happens only when bit 4 of the debug level is set, so level 6 logs and level
            ' 3 does not.
            If (ApConfigBasic.ProgDebugLevel And 4) = 4 Then
                ApConfigBasic.write2Log(Me.GetType().ToString() + ", in Init()")
            End If
        End If

        sHelpTopic = dUserFormParams.GetValueString(ApConfigWork.K_HelpTopic, "")
        sHelpFileName = dUserFormParams.GetValueString(ApConfigWork.K_HelpFileName, "")

        sWinTitle = dUserFormParams.GetValueString(ApConfigWork.K_Title, "")
        ' A missing or empty title falls back to the default caption.
        sWinTitle = IIf(sWinTitle = "", "Select input layers", sWinTitle)
        Me.Text = sWinTitle

        ' ptPos is never assigned, so the returned point is (0, 0).
        Return ptPos

    End Function

    Private Sub cboApInput2_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cboApInput2.SelectedIndexChanged
        Try

            ' The layer comes from the combo's Tag; a Tag that is not an ApLayer throws, and the
            ' empty Catch below swallows that like any other failure, leaving txtDist unchanged.
            Dim pApLayer As ApLayer = cboApInput2.Tag
            '--check the candidate layers for this input.
            If Not pApLayer Is Nothing AndAlso Not pApLayer.CandidateLayers Is Nothing _
                AndAlso pApLayer.CandidateLayers.Count > 0 Then

                ''--set text box to cell size times 10
                Dim pRasterLayer As IRasterLayer = pApLayer.CandidateLayers.GetApLayerByName(Me.cboApInput2.Items(cboApInput2.SelectedIndex).ToString()).pLayer
                Dim pSR As ESRI.ArcGIS.Geometry.ISpatialReference = Nothing
                Dim pEnv As ESRI.ArcGIS.Geometry.IEnvelope = Nothing
                Dim dCellSize As Double = 0.0
                Dim zUnits As Double = 0.0
                ' The value returned by GetCellSize is kept as a Double, with its fractional part,
                ' before the times ten. For example, 30.4 gives "304" and 2.5 gives "25".
                Dim dCellx10 As Double = CDbl(ApConfig.GetCellSize(pRasterLayer, pSR, pEnv, dCellSize, zUnits))
                ' The multiplication by ten happens here, and the Double becomes text through an
                ' implicit conversion allowed by Option Strict Off; a cell size of 30 shows "300".
                Me.txtDist.Text = dCellx10 * 10

            End If
        Catch ex As Exception
        End Try

    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Try
            '-----Check the consistency of the output names
            If Not pProcessor.OutputNamesOK(Me.TxtOutputs) Then Exit Sub

            ' Only a return of 0 counts as success; any other value hides the form with bOk False
            ' while bCancelled keeps its value, which lets the caller tell a failure from a
            ' cancel.
            If pProcessor.InputProcessor(Me) = 0 Then
                bOk = True
                Me.Hide()
            Else
                Me.Hide()
                bOk = False
            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg(Me.GetType().ToString() + ", " + ex.ToString())
        End Try

    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Try
            ' Clearing the error message keeps a message from an earlier attempt from being
            ' reported after a cancel.
            pProcessor.sErrMsg = ""
            bOk = False
            bCancelled = True
            Me.Hide()
        Catch ex As Exception
            ApConfigBasic.ShowMsg(Me.GetType().ToString() + ", " + ex.ToString())
        End Try

    End Sub
End Class
