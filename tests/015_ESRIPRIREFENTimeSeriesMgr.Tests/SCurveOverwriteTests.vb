' Scale Design SCurve with "Overwrite Existing" unchecked on its form appends to the target table and keeps its rows
' of the target type, those of areas not in the run too.
Partial Public Class TimeSeriesMgrTests

    <Fact>
    Public Sub SCurve_WithOverwriteUnchecked_AppendsAndKeepsTheTargetRows()
        Dim dir As String = NewFolder()
        Dim app As ESRI.ArcGIS.Framework.IApplication = StartSession(dir)
        ' One area, HYDROID 5, with design rain 2.0 and region 1.
        AddPolygons(app, dir, "HydroResponseUnit", {"HYDROID", "DESIGNRAIN", "REGION"}, {TestData.Square(0, 0, 10), 5, 2.0, 1})
        ' The source series of type 2: two daily values, 0.25 and 0.5.
        AddTable(app, dir, "TSTABLE", TSFields, New Object() {1, 2, #1/1/2020#, 0.25}, New Object() {1, 2, #1/2/2020#, 0.5})
        AddTable(app, dir, "VariableDefinition", {"HYDROID", ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger, "VARNAME", ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString},
                 New Object() {2, "Design rain"}, New Object() {4, "Scaled rain"})
        IO.Directory.CreateDirectory(IO.Path.Combine(dir, "ts.gdb"))
        ' The target already holds two type-4 rows, one of them for HYDROID 99, an area not in the
        ' run; with overwrite off, both must remain.
        Dim target As ESRI.ArcGIS.Geodatabase.ITable = AddTable(app, IO.Path.Combine(dir, "ts.gdb"), "TSTARGET", TSFields,
                                                                 New Object() {99, 4, #12/31/2019#, 1.0}, New Object() {5, 4, #12/30/2019#, 2.0})
        ' The target table stays in ts.gdb but is taken out of the focus map's table collection.
        CType(CType(app.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument).FocusMap, ESRI.ArcGIS.Carto.ITableCollection).RemoveTable(target)

        ' As ClickItem, with the form's "Overwrite Existing" unchecked (its check state, as a click sets it) before OK.
        Dim seen As IList(Of Host.DialogWatcher.Dialog)
        Using w As New Host.DialogWatcher
            AddHandler w.DialogSeen,
                Sub(d)
                    ' The dialog just raised is taken to be the last visible modal form.
                    Dim form As System.Windows.Forms.Form = System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form)().Last(Function(f) f.Visible AndAlso f.Modal)
                    If d.IsMessageBox Then
                        ' The prompt to open the log file is answered No; any other message box
                        ' just returns and stays in Seen for the assertions.
                        If d.Text.Contains("open the logfile") Then FindControls(form).OfType(Of System.Windows.Forms.Button)().First(Function(b) b.Text.Replace("&", "") = "No").PerformClick()
                        Return
                    End If
                    If TypeOf form Is ESRI.PRIREFEN.ApFramework.frmInputs Then
                        For Each c As System.Windows.Forms.ComboBox In CType(form, ESRI.PRIREFEN.ApFramework.frmInputs).CboInputs
                            ' Each input combo whose Tag names an item it offers selects that
                            ' item.
                            If c.Tag IsNot Nothing AndAlso c.Items.Contains(c.Tag.Name) Then c.SelectedItem = c.Tag.Name
                        Next
                    Else
                        ' Name and value pairs for the SCurve form, which the loop below reads two
                        ' at a time.
                        Dim answers As String() = {"cboTSTypeS", "2 [Design rain]", "cboTSTypeT", "4 [Scaled rain]", "cboDesignFields", "DESIGNRAIN", "cboRegionID", "REGION"}
                        For i As Integer = 0 To answers.Length - 1 Step 2
                            CType(FindControls(form).First(Function(x) x.Name = answers(i)), System.Windows.Forms.ComboBox).SelectedItem = answers(i + 1)
                        Next
                        CType(FindControls(form).First(Function(x) x.Name = "chkOverwrite"), System.Windows.Forms.CheckBox).CheckState = System.Windows.Forms.CheckState.Unchecked
                    End If
                    FindControls(form).OfType(Of System.Windows.Forms.Button)().First(Function(b) b.Name = "cmdOK").PerformClick()
                End Sub
            Host.Session.Commands.FindItem("ESRI.PRIREFEN.TimeSeriesMgr.CmdSCurve").Click()
            seen = w.Seen
        End Using

        ' The success message must be the last dialog seen.
        Assert.StartsWith("Scale Design SCurve operation successfully completed.", seen.Last().Text)
        ' Both existing type-4 rows are kept and two are appended for area 5, each equal to a
        ' source value times DESIGNRAIN 2.0: 0.25 becomes 0.5 and 0.5 becomes 1.
        Assert.Equal({"99 4 12/31 1", "5 4 12/30 2", "5 4 01/01 0.5", "5 4 01/02 1"}, TargetRows(dir))
    End Sub
End Class
