' Lets the user choose a stream-definition threshold either as a cell count or as a drainage area
' in square kilometres. The two text boxes stay in step through a km²-per-cell factor, which is
' worked out on load from the projected coordinate system's unit and the cell size. The
' constructor stores the starting threshold and the fraction it is of the maximum flow
' accumulation. Their quotient is the whole drainage area, and any new value must stay below it.
' Pressing Enter, losing focus and validation each convert the edited box into the other, while OK
' and Cancel hide the form and leave the outcome in bCancelled for the caller.
Imports ESRI.ArcGIS.Geometry
Partial Public Class frmStreamThreshold

    Private m_threshold As Double
    Private m_spatialReference As ISpatialReference
    Private m_cellSize As Double
    ''' <summary>
    ''' Fraction of the maximum flow accumulation that the initial threshold represents; threshold
    ''' divided by this gives the total drainage area in cells.
    ''' </summary>
    Private m_maxFlowAccFraction As Double
    ''' <summary>
    ''' Square kilometres per cell; it stays zero unless the spatial reference is a projected
    ''' coordinate system.
    ''' </summary>
    Private m_conversionFactor As Double
    ''' <summary>
    ''' Starts True, so the form reads as cancelled unless OK was pressed.
    ''' </summary>
    Public bCancelled As Boolean = True

    Public Sub New(ByVal spatialReference As ISpatialReference, ByVal threshold As Double, ByVal pctOfMax As Double, ByVal cellSize As Double)
        MyBase.New()
        m_spatialReference = spatialReference
        m_threshold = threshold
        m_cellSize = cellSize
        m_maxFlowAccFraction = pctOfMax
        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    Private Sub StreamThreshold_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            If Not (m_spatialReference Is Nothing) Then
                If TypeOf m_spatialReference Is IProjectedCoordinateSystem Then
                    Dim projCS As IProjectedCoordinateSystem = m_spatialReference
                    Dim linUnits As ILinearUnit
                    linUnits = projCS.CoordinateUnit
                    ' Cell side converted to metres, squared, then divided by 1,000,000 m² per
                    ' km². For example, 30-unit cells in a metre-based system give (1*30)^2/1e6 =
                    ' 0.0009 km² per cell, so a 1000-cell threshold shows 0.900000.
                    m_conversionFactor = (linUnits.MetersPerUnit * m_cellSize) ^ 2 / (1000 * 1000)
                    'cell number = threshold / m_maxFlowAccFraction, the fraction is at defined coordinate system unit
                    'area = cell number * cell size * cell size
                    txtNumberofCells.Text = Format(m_threshold, "0")
                    ' Total drainage area is threshold / fraction; for example, 1000 cells at a
                    ' fraction of 0.01 gives 100000 cells.
                    tltpCells.SetToolTip(txtNumberofCells, "Total drainage area is " & CStr(CLng(m_threshold / m_maxFlowAccFraction)) & " cells")
                    txtArea.Text = Format(m_threshold * m_conversionFactor, "0.000000")
                    ' Divides the rounded six-decimal area, so the km² total matches the displayed
                    ' threshold area divided by the fraction.
                    tltpArea.SetToolTip(txtArea, "Total drainage area is " & CStr(CDbl(Format(m_threshold * m_conversionFactor, "0.000000")) / m_maxFlowAccFraction) & " square kilometer")
                Else
                    txtNumberofCells.Text = Format(m_threshold, "0")
                    tltpCells.SetToolTip(txtNumberofCells, "Total drainage area is " & CStr(CLng(m_threshold / m_maxFlowAccFraction)) & " cells")
                    ' Without a projected linear unit no area can be derived, so only the cell
                    ' count is offered.
                    txtArea.Enabled = False
                    lblArea.Enabled = False
                End If
            Else
                txtNumberofCells.Text = Format(m_threshold, "0")
                tltpCells.SetToolTip(txtNumberofCells, "Total drainage area is " & CStr(CLng(m_threshold / m_maxFlowAccFraction)) & " cells")
                txtArea.Enabled = False
                lblArea.Enabled = False
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Copies the edited box into the other one: iUpdateType 0 reads the cell count and writes the
    ''' area, and any other value reads the area and writes the cells. Nothing happens without a
    ''' spatial reference or when the text is not numeric. A value at or below zero is replaced by
    ''' the current threshold and reported in a message box.
    ''' </summary>
    Private Sub updateArea(ByVal iUpdateType As Integer)

        Try

            Dim dValue As Double
            Dim txtChg As TextBox
            Dim sTemp As String

            If Not (m_spatialReference Is Nothing) Then

                If iUpdateType = 0 Then
                    'update the area value based on the number of cells
                    txtChg = txtNumberofCells
                Else
                    txtChg = txtArea
                End If
                sTemp = txtChg.Text()
                If IsNumeric(sTemp) = True Then
                    dValue = CDbl(sTemp)
                    If dValue <= 0 Then
                        'invalid value, stick with the old value
                        If iUpdateType = 0 Then
                            sTemp = dValue & " is not a valid cell value.  "
                            txtChg.Text = CStr(CLng(m_threshold))
                        Else
                            sTemp = dValue & " is not a valid area values. "
                            txtChg.Text = CStr(m_threshold * m_conversionFactor)
                        End If
                        MsgBox(sTemp)
                    Else
                        If iUpdateType = 0 Then
                            txtArea.Text = Format((dValue * m_conversionFactor), "0.000000")
                        Else
                            ' Cells equal area divided by the factor, rounded by CLng to the
                            ' nearest whole number with ties to even; for example, 0.45 km² at
                            ' 0.0009 km² per cell gives 500.
                            txtNumberofCells.Text = CStr(CLng(dValue / m_conversionFactor))
                        End If
                    End If
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Accepts an area only if it is above zero and below the whole drainage area (threshold area
    ''' divided by the fraction). Otherwise both boxes revert to the stored threshold, and e.Cancel
    ''' keeps focus in the box.
    ''' </summary>
    Private Sub txtArea_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles txtArea.Validating
        'check if the value input is numeric
        Try

            If IsNumeric(txtArea.Text) = True Then
                If CDbl(txtArea.Text) <= 0 Then
                    MsgBox("Enter a numeric value greater than zero for the threshold!", MsgBoxStyle.OkOnly, "Stream Threshold")
                    txtNumberofCells.Text = CStr(m_threshold)
                    txtArea.Text = Format(m_threshold * m_conversionFactor, "0.000000")
                    e.Cancel = True
                ElseIf CDbl(txtArea.Text) >= m_threshold * m_conversionFactor / m_maxFlowAccFraction Then
                    MsgBox("Enter a numeric value less than the largest drainage area!", MsgBoxStyle.OkOnly, "Stream Threshold")
                    txtNumberofCells.Text = CStr(m_threshold)
                    txtArea.Text = Format(m_threshold * m_conversionFactor, "0.000000")
                    e.Cancel = True
                End If
            Else
                MsgBox("Enter a numeric value greater than zero for the threshold!", MsgBoxStyle.OkOnly, "Stream Threshold")
                txtNumberofCells.Text = CStr(m_threshold)
                e.Cancel = True
            End If

            ' Re-derives the cell count from whatever area text remains, including the restored
            ' value after a rejection.
            If txtArea.Enabled = True Then
                txtNumberofCells.Text = CStr(CLng(CDbl(txtArea.Text) / m_conversionFactor))
            End If

        Catch ex As Exception

        End Try
    End Sub
    Private Sub txtNumberofCells_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles txtNumberofCells.Validating
        Try

            'check if the value input is numeric
            If IsNumeric(txtNumberofCells.Text) = True Then
                ' The count is rounded before both checks, so 0.4 counts as zero and is rejected.
                If Math.Round(CDbl(txtNumberofCells.Text)) <= 0 Then
                    MsgBox("Enter a numeric value greater than zero for the threshold!", MsgBoxStyle.OkOnly, "Stream Threshold")
                    txtNumberofCells.Text = CStr(m_threshold)
                    txtArea.Text = Format(m_threshold * m_conversionFactor, "0.000000")
                    e.Cancel = True
                ElseIf Math.Round(CDbl(txtNumberofCells.Text)) >= m_threshold / m_maxFlowAccFraction Then
                    MsgBox("Enter a numeric value less than the total drainage area in number of cells!", MsgBoxStyle.OkOnly, "Stream Threshold")
                    txtNumberofCells.Text = CStr(m_threshold)
                    txtArea.Text = Format(m_threshold * m_conversionFactor, "0.000000")
                    e.Cancel = True
                End If
            Else
                MsgBox("Enter a numeric value greater than zero for the threshold!", MsgBoxStyle.OkOnly, "Stream Threshold")
                txtNumberofCells.Text = CStr(m_threshold)
                e.Cancel = True
            End If

            ' The area follows the possibly restored cell count only when area entry is enabled.
            If txtArea.Enabled Then
                txtArea.Text = Format(CDbl(txtNumberofCells.Text) * m_conversionFactor, "0.000000")
            End If

        Catch ex As Exception

        End Try
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        bCancelled = True
        ' Cancel clears the shared form reference held by HMSThresholdForms, while OK leaves it
        ' set.
        HMSThresholdForms.ThresholdForm = Nothing
        Me.Hide()
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        bCancelled = False
        Me.Hide()
    End Sub

    Private Sub txtNumberofCells_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtNumberofCells.KeyPress
        ' Character code 13 is Enter, which applies the conversion without leaving the box.
        If Convert.ToInt32(e.KeyChar) = 13 Then
            updateArea(0)
        End If
    End Sub

    Private Sub txtArea_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtArea.KeyPress
        If Convert.ToInt32(e.KeyChar) = 13 Then
            updateArea(1)
        End If
    End Sub

    ''' <summary>
    ''' Leaving either box also runs the conversion, in addition to the Validating checks.
    ''' </summary>
    Private Sub txtArea_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtArea.LostFocus
        updateArea(1)
    End Sub

    Private Sub txtNumberofCells_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtNumberofCells.LostFocus
        updateArea(0)
    End Sub
End Class
