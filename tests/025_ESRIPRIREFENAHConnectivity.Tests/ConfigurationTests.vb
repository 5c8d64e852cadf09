Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.AHConnectivity

' The connectivity commands that read the shared configuration (ArcHydroTools.xml) in a fresh session: each loads it
' itself, so their layers, tables and settings come from it.
Public Class ConfigurationTests

    Private Const P As String = "ESRI.PRIREFEN.AHConnectivity."

    ' A saved map document in a new folder; its work geodatabase (<document>.gdb) and a geodatabase of layers beside it.
    Private Shared Function NewDocument() As String
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "cfg025_" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(IO.Path.Combine(dir, "data.gdb"))
        Host.Session.Start()
        Host.Session.OpenDocument(IO.Path.Combine(dir, "c.mxd"))
        Return dir
    End Function

    Private Shared Function AddLayer(ws As IFeatureWorkspace, name As String) As IFeatureLayer
        Dim layer As IFeatureLayer = New FeatureLayerClass
        layer.FeatureClass = ws.OpenFeatureClass(name)
        layer.Name = name
        Host.Session.Document.FocusMap.AddLayer(layer)
        Return layer
    End Function

    Private Shared Function Pt(x As Double, y As Double) As IGeometry
        Return New PointClass With {.X = x, .Y = y}
    End Function

    ' Answers the layer form with each input the map layer of its name, and the snapping tolerance form with 1.
    Private Shared Function Answering() As Host.DialogWatcher
        Dim w As New Host.DialogWatcher
        AddHandler w.DialogSeen, Sub(d)
                                     Dim form As System.Windows.Forms.Form = System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form)().Last(Function(f) f.Visible AndAlso f.Modal)
                                     If TypeOf form Is ESRI.PRIREFEN.ApFramework.frmInputs Then
                                         For Each c As System.Windows.Forms.ComboBox In CType(form, ESRI.PRIREFEN.ApFramework.frmInputs).CboInputs
                                             If c.Tag IsNot Nothing AndAlso c.Items.Contains(c.Tag.Name) Then c.SelectedItem = c.Tag.Name
                                         Next
                                         CType(form.Controls.Find("cmdOK", True)(0), System.Windows.Forms.Button).PerformClick()
                                     ElseIf TypeOf form Is frmSnap Then
                                         form.Controls.Find("txtSnap", True)(0).Text = "1"
                                         CType(form.Controls.Find("btnOK", True)(0), System.Windows.Forms.Button).PerformClick()
                                     End If
                                 End Sub
        Return w
    End Function

    ' Drainage Area Junction Connectivity makes its connectivity table DAJnConn in the document's work geodatabase.
    <Fact>
    Public Sub CatJunctionConnectivity_MakesItsTableInTheDocumentsGeodatabase()
        Dim dir As String = NewDocument()
        Dim ws As IFeatureWorkspace = CType(New ESRI.ArcGIS.DataSourcesGDB.FileGDBWorkspaceFactoryClass().OpenFromFile(IO.Path.Combine(dir, "data.gdb"), 0), IFeatureWorkspace)
        Layer(ws, "HydroJunction", esriGeometryType.esriGeometryPoint, {"HYDROID"}, {Pt(1, 1), 101})
        Layer(ws, "DrainageArea", esriGeometryType.esriGeometryPolygon, {"HYDROID"}, {Square(0, 0, 2), 301})
        AddLayer(ws, "HydroJunction") : AddLayer(ws, "DrainageArea")
        Using w As Host.DialogWatcher = Answering()
            Host.Session.Commands.FindItem(P & "CatJunctionConnectivity").Click()
            Assert.Equal("Drainage Area Junction Connectivity: HydroJunction | Drainage Area | DAJnConn | DAJnConn", w.Seen(0).ToString())
        End Using
        Assert.True(IO.File.Exists(IO.Path.Combine(dir, "c.gdb", "DAJnConn.dbf")))
    End Sub

    ' Snap HydroJunctions moves the junctions of the configured types (SnapType LAKE), placed by hand or not placed,
    ' onto the nearest drainage boundary within the tolerance; the others stay.
    <Fact>
    Public Sub SnapJunctions_MovesTheJunctionsOfTheConfiguredTypeOntoTheBoundary()
        Dim dir As String = NewDocument()
        Dim ws As IFeatureWorkspace = CType(New ESRI.ArcGIS.DataSourcesGDB.FileGDBWorkspaceFactoryClass().OpenFromFile(IO.Path.Combine(dir, "data.gdb"), 0), IFeatureWorkspace)
        Dim line As IPointCollection = New PolylineClass
        line.AddPoint(CType(Pt(2, 0), IPoint)) : line.AddPoint(CType(Pt(2, 4), IPoint))
        Layer(ws, "DrainageBoundary", esriGeometryType.esriGeometryPolyline, {"HYDROID"}, {CType(line, IGeometry), 401})
        Layer(ws, "HydroJunction", esriGeometryType.esriGeometryPoint, {"HYDROID", "HYDRAULIC_TYPE_DESC$", "INCLUDECONNECT_DESC", "JUNCTION_PLACEMENT_DESC$"},
              {Pt(1.5, 1), 31, "LAKE", 1, "MAN"}, {Pt(2.5, 3), 32, "MAN", 1, "MAN"})
        AddLayer(ws, "DrainageBoundary")
        Dim junctions As IFeatureClass = AddLayer(ws, "HydroJunction").FeatureClass
        Using w As Host.DialogWatcher = Answering()
            Host.Session.Commands.FindItem(P & "SnapJunctions").Click()
            Assert.Equal("1 HydroJunction(s) processed.", w.Seen.Last().Text)
        End Using
        Assert.Equal(2.0, CType(junctions.GetFeature(1).Shape, IPoint).X)
        Assert.Equal(2.5, CType(junctions.GetFeature(2).Shape, IPoint).X)
    End Sub

End Class
