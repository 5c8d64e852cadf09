' Dialog that lets the user pick one time series type ID: Init fills the combo box from the
' workspace through the TSProcessor and keeps the caller's collection, then the confirm button
' appends the chosen value to that collection and raises TypeIDSet(True) before closing, while
' cancel raises TypeIDSet(False).
Option Strict Off
Option Explicit On
Namespace ESRI.PRIREFEN.TimeSeriesMgr
Friend Class frmTypeID
	Inherits System.Windows.Forms.Form
    Public Event TypeIDSet(ByRef bSet As Boolean)
	
    Dim pTSProcessor As TSProcessor
    Dim cTypeIds As Collection

	<System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
		MyBase.New()
		'This call is required by the Windows Form Designer.
		InitializeComponent()
	End Sub

    Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        RaiseEvent TypeIDSet(False)
        Me.Close()
    End Sub
	
    Private Sub cmdTSTypeID_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdTSTypeID.Click
        'current selection added into the collection
        Dim lVarID As VarID
        lVarID = cboTSTypeID.Items(cboTSTypeID.SelectedIndex)

        Call cTypeIds.Add(lVarID.value)

        RaiseEvent TypeIDSet(True)

        Me.Close()
    End Sub

    ''' <summary>
    ''' Must be called before the form is shown, since the confirm handler adds to cTypeIds, which
    ''' is only set here.
    ''' </summary>
    Public Sub Init(ByRef pTSProc As TSProcessor, ByRef cTypeIdsIn As Collection, ByRef pWSKS As ESRI.ArcGIS.Geodatabase.IWorkspace)

        Dim bSkipErr As Boolean
        bSkipErr = True

        pTSProcessor = pTSProc
        cTypeIds = cTypeIdsIn


        Call pTSProcessor.LoadUniqueTSTypeIDToCbo(cboTSTypeID, bSkipErr, "", "", pWSKS)

    End Sub
    Private Sub frmTypeID_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load


    End Sub
End Class
End Namespace
