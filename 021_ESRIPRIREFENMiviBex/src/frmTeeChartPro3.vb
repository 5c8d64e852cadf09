''' <summary>
''' Fills a chart with values and labels passed as parallel lists, ordered from largest to smallest
''' value, and sets the header and subheader text. SetValues copies the values into an array and
''' gets an index permutation from SortByValue instead of moving the data. It then adds points to
''' the first series in that order. Any exception ends the call silently, which can leave the chart
''' only partly updated.
''' </summary>
Public Class frmTeeChartPro3
    'Creates the initial chart or updates the chart
    Public Sub SetValues(ByVal arrayValues As ArrayList, ByVal arrayText As ArrayList, ByVal headerTitle As String, ByVal subHeaderTitle As String, ByVal subHeaderrange As String)
        Dim i As Long
        Dim strCaption As String
        Dim strQName As String
        Dim dValue As Double
        Try
            'Reset after previous search
            Me.TChartDeposition.Series(0).Clear()
            ' An empty list gives nTop = -1 and empty arrays; SortByValue then throws on its first
            ' write and the outer Catch returns, leaving the series cleared.
            Dim nTop As Long = arrayValues.Count - 1
            Dim plSortedIndex(nTop) As Long
            Dim pdValue(nTop) As Double
            For i = 0 To nTop
                pdValue(i) = arrayValues(i)
            Next
            Me.SortByValue(pdValue, plSortedIndex, CLng(nTop + 1), -1) 'descending order -1
            strCaption = ""
            'Form the chart and the caption string
            For i = 0 To arrayValues.Count - 1
                ' plSortedIndex maps rank i to an original position, so arrayText must line up
                ' index for index with arrayValues.
                strQName = arrayText(plSortedIndex(i))
                dValue = pdValue(plSortedIndex(i))
                Me.TChartDeposition.Series(0).Add(dValue, strQName)
                strCaption = strCaption & vbCrLf & dValue & ", " & strQName
            Next
            Try
                'Set the text for the chart
                Me.TChartDeposition.Panel.Color = Color.White
                With Me.TChartDeposition.Header
                    .Text = headerTitle
                    .AdjustFrame = True
                    .Alignment = StringAlignment.Center
                    .Color = Color.Yellow
                    .Gradient.StartColor = Color.Yellow
                    .Gradient.EndColor = Color.White
                End With

                With Me.TChartDeposition.SubHeader
                    .Visible = True
                    .Alignment = StringAlignment.Far
                    .Color = Color.Black
                    ' The range goes on a second line only when it is non-empty.
                    If subHeaderrange = "" Then
                        .Text = subHeaderTitle
                    Else
                        .Text = subHeaderTitle & vbCrLf & subHeaderrange
                    End If
                End With
                Me.Pie1.Marks.Style = Steema.TeeChart.Styles.MarksStyles.Value
                Me.Pie1.AutoMarkPosition = True
                Me.TChartDeposition.Show()
                Me.TChartDeposition.Refresh()
            Catch ex As Exception
                Return
            End Try
        Catch ex As Exception
            Return
        End Try
    End Sub

    '
    '   Sorting utility routines
    '
    Sub SortByValue(ByVal inValue() As Double, ByVal srtIndex() As Long, ByVal n As Long, ByVal Asc As Integer)
        ' The arrays are passed ByVal, but array variables are references, so the writes to
        ' srtIndex fill the caller's index array.
        Dim i As Long
        Dim j As Long
        'Asc =-1  descending order
        '    = 1  ascending order
        srtIndex(0) = 0
        ' Insertion sort on indices: earlier entries shift right until one scaled by Asc is
        ' smaller than value j. With Asc = -1 and values 3, 5, 4, the order ends as 1, 2, 0, that
        ' is 5, 4, 3. Equal values shift, so the later index comes first.
        For j = 1 To n - 1
            For i = j To 1 Step -1
                If (Asc * inValue(srtIndex(i - 1)) < Asc * inValue(j)) Then Exit For
                srtIndex(i) = srtIndex(i - 1)
            Next
            ' After Exit For, i is the slot where j belongs; if no entry stops the loop, i ends at
            ' 0.
            srtIndex(i) = j
        Next j
    End Sub

End Class
