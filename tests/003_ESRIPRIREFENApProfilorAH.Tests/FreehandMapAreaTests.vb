Imports System.Reflection
Imports ESRI.ArcGIS.SystemUI

' The freehand profile tool used on the start program's map area: a drag and a double-click draw the line.
Partial Public Class ApProfilorTests

    ' The map area's own mouse event, as the user's mouse raises it.
    Private Shared Sub Raise(area As Control, name As String, e As EventArgs)
        GetType(Control).GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(area, {e})
    End Sub

    <Fact>
    Public Sub Freehand_ADragAndDoubleClickOnTheMapArea_ProfilesTheDrawnLine()
        Dim dir As String = StartSession()
        AddDem(dir, "HydroDEM")
        ShowMapOneToOne()
        Using main As New Host.MainForm
            main.Show()
            ClickTool("ESRI.PRIREFEN.ApProfilorAH.ApProfileFreehand", "Hand-draw a polyline to profile")
            Dim area As Control = main.Controls.OfType(Of Panel)().Single()
            ' Pressed at map (5, 5), released at (45, 5), then a double-click there.
            area.BeginInvoke(New Action(Sub()
                                            Raise(area, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, 45, 595, 0))
                                            Raise(area, "OnDoubleClick", EventArgs.Empty)
                                        End Sub))
            Raise(area, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 5, 595, 0))

            Dim profile As Steema.TeeChart.Styles.Series = ProfileOnTheWindow()
            Assert.Equal({0.0, 10.0, 20.0, 30.0, 40.0}, Enumerable.Range(0, profile.Count).Select(Function(i) profile(i).X))
            Assert.Equal({10.0, 11.0, 12.0, 13.0, 14.0}, Enumerable.Range(0, profile.Count).Select(Function(i) profile(i).Y))
            ProfileWindow().Show(False)
        End Using
    End Sub

End Class
