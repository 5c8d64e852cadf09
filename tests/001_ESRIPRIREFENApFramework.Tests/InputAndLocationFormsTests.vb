' Drives two framework forms from code. frmInputs is built directly from an ApLayers set and an
' ApInputProcessor, with no manager involved. frmBrowseLocation is reached through
' VerifyTargetLocation on a manager started by hand. Host.DialogWatcher reports each dialog as it
' appears, and a handler on DialogSeen acts on the open form before the call under test returns.
Imports System.Windows.Forms
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.PRIREFEN.ApFramework

' The input form's layout and the target location form's OK, as a user meets them.
Public Class InputAndLocationFormsTests

    <Fact>
    Public Sub InputForm_WithZeroColumnsConfigured_StillShowsTheInputControls()
        Dim layers As New ApLayers
        Dim input As ApLayer = layers.Create("Catchment", True, ApLayer.ApLayerType.FeatureLayer, ApLayer.ApLayerCreation.E_CanNotCreate)
        layers.Add(input, input.TagName)
        Dim processor As New ApInputProcessor With {.cLayers = layers, .cInputLayers = layers, .cOutputLayers = New ApLayers}
        Dim params As New dCollection
        ' An nCols of 0 is the edge case: the form must still lay out the combo box for the first
        ' input, named K_CboApInput plus 1.
        params.Add("0", "nCols")
        Using form As New frmInputs
            form.Init(params, Nothing, processor)
            Assert.Single(form.Controls.Find(ApForm.K_CboApInput & "1", True))
        End Using
    End Sub

    <Fact>
    Public Sub LocationForm_OKWithABlankVectorLocation_IsRefused()
        Dim dir As String = ApFrameworkTests.NewFolder()
        AppRef.Reset()
        Dim app As New AppRef
        AppRef.SetDocumentPath(IO.Path.Combine(dir, "flood.mxd"))
        ' The manager is started in the same order the shared helper uses: Startup with the
        ' application, then Load, once the document path is set.
        Dim mgr As New ApProgworkMgr
        mgr.Startup(CObj(app))
        CType(mgr, IPersistVariant).Load(Nothing)
        Dim config As String = IO.Path.Combine(dir, "hydroconfig.xml")
        IO.File.WriteAllText(config, String.Format("<HydroConfig TagName='HydroConfig'><ProgParams><VectorLocation>{0}</VectorLocation>" &
                                                   "<RasterLocation>{0}</RasterLocation></ProgParams></HydroConfig>", dir))
        mgr.LoadXml(config)

        Using w As New Host.DialogWatcher
            ' The user clears the vector location, keeps the raster folder and presses OK.
            AddHandler w.DialogSeen,
                Sub(d)
                    Dim form As Form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Text = d.Title AndAlso TypeOf f Is frmBrowseLocation)
                    ' Dialogs other than the location form with the matching caption, such as the
                    ' refusal message, pass through untouched.
                    If form Is Nothing Then Return
                    form.Controls.Find("txtVectorLocation", True)(0).Text = ""
                    CType(form.Controls.Find("cmdOK", True)(0), Button).PerformClick()
                End Sub
            ' After the refused OK, VerifyTargetLocation returns False, and the refusal shows as a
            ' message with the exact text checked below.
            Assert.False(mgr.VerifyTargetLocation(1, "HydroConfig"))
            Assert.Contains(w.Seen, Function(d) d.Text = "Vectorlocation cannot be blank.")
        End Using
    End Sub
End Class
