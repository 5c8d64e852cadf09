' A dialog form that runs an input processor when OK is pressed and records the outcome in bOk and
' bCancelled, hiding itself rather than closing. Init must run before OK, since it stores the
' processor that the OK handler calls. Loading the form sets bCancelled, so a form dismissed
' without either button still reads as cancelled.
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing

Public Class FormSlope
    Inherits ApFramework.ApForm

#Region " Windows Form Designer generated code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

#End Region

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Dim t1 = System.DateTime.Now.Ticks
        Try
            ' If the output names are rejected, the handler returns without touching bOk or
            ' bCancelled and the form stays open.
            If pProcessor.OutputNamesOK(TxtOutputs) = False Then
                Return
            End If
            ' A return of 0 counts as success; any other value leaves the form visible with bOk
            ' False so the user can correct the inputs.
            If pProcessor.InputProcessor(Me) = 0 Then
                bOk = True
                bCancelled = False
                Me.Hide()
            Else
                bOk = False
            End If

        Catch ex As Exception
            Call ApConfigBasic.ShowMsg(Me.GetType.ToString & ", " & ex.ToString)
        End Try
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Try
            ' Clears the processor's error message before the form is marked cancelled.
            pProcessor.sErrMsg = ""
            bOk = False
            Me.bCancelled = True
            Me.Hide()
        Catch ex As Exception
            Call ApConfigBasic.ShowMsg(Me.GetType.ToString & ", " & ex.ToString)
        End Try
    End Sub

    Private Sub cmdHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdHelp.Click
        GetHelp(HelpFileName, sHelpTopic)
    End Sub
    ''' <summary>
    ''' Stores the form parameters and processor, reads the help settings
    ''' and sets the form title.
    ''' </summary>
    Overrides Function Init(ByVal dUserFormParams As ApFramework.dCollection, _
                            ByVal pApProgMgrIn As ApFramework.ApProgworkMgr, _
                            ByVal pProcessorIn As ApFramework.ApInputProcessor) As System.Drawing.Point
        dFormParams = dUserFormParams
        m_pProcessor = pProcessorIn
        m_pApProgMgr = pApProgMgrIn
        If Not pApProgMgr Is Nothing Then
            ' Bit 4 of the debug level gates this log line; for example, level 5 (1+4) logs it,
            ' but level 3 does not.
            If (ApConfigBasic.ProgDebugLevel And 4) = 4 Then
                ApConfigBasic.write2Log(Me.GetType.ToString & ", in Init()")
            End If
        End If

        sHelpTopic = dUserFormParams.GetValueString(ApConfigWork.K_HelpTopic, "")
        sHelpFileName = dUserFormParams.GetValueString(ApConfigWork.K_HelpFileName, "")
        Dim sTitle As String = dUserFormParams.GetValueString(ApConfigWork.K_Title, "")
        ' An empty or missing title falls back to "Select input layers".
        sTitle = IIf(sTitle = "", "Select input layers", sTitle)
        Me.Text = sTitle

    End Function

    Private Sub FormSlope_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        ' Starts out cancelled; only a successful OK clears this flag.
        bCancelled = True
    End Sub
End Class
