Imports System.Windows.Forms
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.FendeTo

' The part's input forms as their commands open them: what their OK lets through is what the run goes on with.
Public Class HmsFormsTests
    Implements IDisposable

    ' A fresh session; the features form its command keeps (accepted, so hidden) is let go.
    Public Sub Dispose() Implements IDisposable.Dispose
        HMSFeaturesToRasterForms.FeaturesSelection = Nothing
        FendeToTests.StartApp()
    End Sub

    ' Create HMS Project: a simulation that ends before it starts is refused on the form, and no control file is written.
    <Fact>
    Public Sub CreateHMSProject_EndBeforeStart_IsRefusedAndWritesNoControlFile()
        Dim src As String = FendeToTests.NewFolder(), hms As String = FendeToTests.NewFolder()
        For Each f As String In {"storm.met", "hms.basin", "storm.gage"}
            IO.File.WriteAllText(IO.Path.Combine(src, f), "End:" & vbCrLf)
        Next
        Dim seen = FendeToTests.Run("CreateHMSProject", Sub(f)
                                                            If Not TypeOf f Is frmCreateHMSProject Then Return
                                                            CType(f.Controls.Find("dtStart", True)(0), DateTimePicker).Value = New Date(2000, 1, 2)
                                                            CType(f.Controls.Find("dtEnd", True)(0), DateTimePicker).Value = New Date(2000, 1, 1)
                                                            FendeToTests.Fill(f, "btnOK", "txtHMSLocation", hms,
                                                                "txtMetFile", IO.Path.Combine(src, "storm.met"), "txtBasinFile", IO.Path.Combine(src, "hms.basin"),
                                                                "txtGageFile", IO.Path.Combine(src, "storm.gage"), "txtRunName", "Run1", "cboInterval", "60")
                                                        End Sub)
        FendeToTests.AssertSeen(seen, "Specify a simulation end date later than the start date!")
        Assert.False(IO.File.Exists(IO.Path.Combine(hms, "Run1_control.control")))
    End Sub

    ' Features to Raster: a row other than the current one without its value field is refused; once filled, OK goes
    ' on to the conversion (the grid's empty new row is no row of the user's).
    <Fact>
    Public Sub FeaturesToRaster_RowWithoutItsField_IsRefusedUntilFilled()
        Dim soils = FendeToTests.Shapes("Soils", esriGeometryType.esriGeometryPolygon, "CN:D", {New Object() {Square(0, 0), 70.0}})
        Dim seen = FendeToTests.Run("FeaturesToRaster", Sub(f)
                                                            If Not TypeOf f Is frmFeaturesToRaster Then Return
                                                            Dim g As DataGridView = CType(f.Controls.Find("dgrdFeatures", True)(0), DataGridView)
                                                            Dim tags = CType(g.Columns(0), DataGridViewComboBoxColumn).Items
                                                            g.Rows.Add(tags(0), soils, "CN", "cngrid")
                                                            g.Rows.Add(tags(1), soils, Nothing, "impgrid")
                                                            g.CurrentCell = g.Rows(0).Cells(1)
                                                            CType(f.Controls.Find("btnOK", True)(0), Button).PerformClick()
                                                            g.Rows(1).Cells(2).Value = "CN"
                                                            CType(f.Controls.Find("btnOK", True)(0), Button).PerformClick()
                                                        End Sub)
        Assert.Equal(1, seen.Where(Function(d) d.Text = "Values can not be empty!").Count())
        FendeToTests.AssertSeen(seen, "FeatureToRaster_conversion")
    End Sub
End Class
