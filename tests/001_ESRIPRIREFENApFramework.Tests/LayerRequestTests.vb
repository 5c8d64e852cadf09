' Exercises GetApLayersByCollection through a Request helper that builds the parameter collection
' every call needs: the config node name, the dialog title and the verify flag. The folder,
' manager, map layer and config come from the shared helpers in ApFrameworkTests, so each test
' starts a fresh manager in its own temporary folder. Host.DialogWatcher's list of seen dialogs
' shows whether the input form appeared.
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.PRIREFEN.ApFramework

' A tool's request for its layers (GetApLayersByCollection), set up as in ApFrameworkTests: a field asked for by a
' name other than its tag, and the input form's OK pressed with an output name left blank.
Public Class LayerRequestTests

    ''' <summary>
    ''' The title given here becomes the input form's caption, which is how the tests pick that form
    ''' out among the dialogs seen.
    ''' </summary>
    Private Shared Function Request(mgr As ApProgworkMgr, layers As ApLayers, title As String, verify As Integer) As dCollection
        Dim params As New dCollection
        params.Add("HydroConfig", ApConfigWork.K_ConfigNodeName)
        params.Add(title, ApConfigWork.K_Title)
        params.Add(CStr(verify), ApConfigWork.K_Verify)
        Return mgr.GetApLayersByCollection(layers, params)
    End Function

    <Fact>
    Public Sub AFieldAskedForUnderItsOwnName_IsFoundInTheMapLayer_WithoutTheForm()
        Dim dir As String = ApFrameworkTests.NewFolder()
        Dim mgr As ApProgworkMgr = ApFrameworkTests.StartManager(dir)
        Dim layer As IFeatureLayer = ApFrameworkTests.AddCatchmentLayer(dir, mgr)
        mgr.LoadXml(ApFrameworkTests.WriteHydroConfig(dir, CType(layer.FeatureClass, IDataset).Workspace.PathName))
        Dim layers As New ApLayers
        Dim input As ApLayer = layers.Create("Catchment", True, ApLayer.ApLayerType.FeatureLayer, ApLayer.ApLayerCreation.E_CanNotCreate)
        ' The field's tag is DrainageArea but its name is AREA, the field the Catchment shapefile
        ' really has; the lookup must go by name for the form to stay closed.
        input.Fields.Add(input.Fields.Create("DrainageArea", ApField.ApFieldMustExist.E_Yes, esriFieldType.esriFieldTypeDouble, "AREA"), "DrainageArea")
        layers.Add(input, input.TagName)

        Dim result As dCollection
        Using w As New Host.DialogWatcher
            result = Request(mgr, layers, "Catchment input", 0)
            Assert.Empty(w.Seen)
        End Using
        Dim field As ApField = CType(result.GetValue(0), ApLayers)("Catchment").Fields("DrainageArea")
        ' The field keeps its name AREA, and it is found under its tag.
        Assert.Equal("AREA", field.Name)
        Assert.True(field.FieldExist)
    End Sub

    <Fact>
    Public Sub OkWithAnOutputNameLeftBlank_SaysWhichOutputIsNotSet()
        Dim dir As String = ApFrameworkTests.NewFolder()
        Dim mgr As ApProgworkMgr = ApFrameworkTests.StartManager(dir)
        mgr.LoadXml(ApFrameworkTests.WriteHydroConfig(dir, dir))
        Dim layers As New ApLayers
        Dim output As ApLayer = layers.Create("Outlets", False, ApLayer.ApLayerType.FeatureLayer, ApLayer.ApLayerCreation.E_CanCreateOrAppendSilent)
        layers.Add(output, output.TagName)

        Using w As New Host.DialogWatcher
            AddHandler w.DialogSeen, Sub(d)
                                         ' The newest visible modal form is taken, and only when
                                         ' it is the input form is the first output name cleared
                                         ' and OK pressed, so the later message box does not
                                         ' trigger another click.
                                         Dim form As Form = Application.OpenForms.Cast(Of Form)().Last(Function(f) f.Visible AndAlso f.Modal)
                                         If TypeOf form Is frmInputs Then
                                             CType(form, frmInputs).TxtOutputs(0).Text = ""
                                             CType(form.Controls.Find("cmdOK", True)(0), Button).PerformClick()
                                         End If
                                     End Sub
            ' With verify 1 the input form is shown even though the output is only to be created,
            ' which gives the handler a form to edit.
            Request(mgr, layers, "Outlets output", 1)
            Assert.Contains(w.Seen, Function(d) d.Title = "Outlets output")
            Assert.Contains(w.Seen, Function(d) d.IsMessageBox AndAlso d.Text = "OutputLayer: Outlets is not set.")
        End Using
    End Sub
End Class
