Imports System.Windows.Forms
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApUtilities

' The XML Manager's node view, Create UniqueID Tables and Transfer Field Values, run as the other jobs of the part.
Partial Public Class ApUtilitiesTests

    ' A polygon shapefile in dir with the text field NAME, one square per value (each 10 wide, side by side), added to the map.
    Private Shared Sub AddPolygons(app As IApplication, dir As String, name As String, ParamArray values As String())
        Dim ws As IFeatureWorkspace = CType(New ESRI.ArcGIS.DataSourcesFile.ShapefileWorkspaceFactoryClass().OpenFromFile(dir, 0), IFeatureWorkspace)
        Dim flds As IFieldsEdit = New FieldsClass
        Dim gd As IGeometryDefEdit = New GeometryDefClass
        gd.GeometryType_2 = esriGeometryType.esriGeometryPolygon
        flds.AddField(New FieldClass With {.Name_2 = "Shape", .Type_2 = esriFieldType.esriFieldTypeGeometry, .GeometryDef_2 = gd})
        flds.AddField(New FieldClass With {.Name_2 = "NAME", .Type_2 = esriFieldType.esriFieldTypeString, .Length_2 = 20})
        Dim fc As IFeatureClass = ws.CreateFeatureClass(name, flds, Nothing, Nothing, esriFeatureType.esriFTSimple, "Shape", "")
        For i As Integer = 0 To values.Length - 1
            Dim pc As IPointCollection = New PolygonClass
            For Each xy As Double() In {New Double() {0, 0}, New Double() {0, 10}, New Double() {10, 10}, New Double() {10, 0}, New Double() {0, 0}}
                pc.AddPoint(New PointClass With {.X = xy(0) + 10 * i + 1, .Y = xy(1) + 1})
            Next
            Dim f As IFeature = fc.CreateFeature()
            f.Shape = CType(pc, IGeometry)
            f.Value(fc.FindField("NAME")) = values(i)
            f.Store()
        Next
        Host.LayerLoader.Add(app, IO.Path.Combine(dir, name & ".shp"))
    End Sub

    ' Clicking a node in the XML Manager's tree opens its attributes in the node view (and nothing opens before).
    <Fact>
    Public Sub XMLEditor_PickingANodeShowsItsAttributes()
        Dim app As IApplication = StartApp(NewFolder())
        Click(New ApXMLEditor, app)
        Dim f As Form = OpenWindow("XMLViewer - ApUtilities")
        Dim tree As TreeView = FindControls(f).OfType(Of TreeView)().Single()
        Dim node As TreeNode = tree.Nodes(0).Nodes.Cast(Of TreeNode)().First(Function(n) n.Text.StartsWith("ApUtilities"))
        Application.DoEvents()
        Assert.DoesNotContain(Application.OpenForms.Cast(Of Form)(), Function(x) x.Text.StartsWith("Attributes of"))
        ' The tree's own click on the node, as the user's mouse raises it.
        GetType(TreeView).GetMethod("OnNodeMouseClick", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(tree, {New TreeNodeMouseClickEventArgs(node, MouseButtons.Left, 1, 0, 0)})
        Dim view As Form = OpenWindow("Attributes of ApUtilities")
        Assert.NotNull(view)
        view.Close()
        f.Close()
    End Sub

    ' The unique ID tables are made in the workspace of the map's feature layer.
    <Fact>
    Public Sub CreateIDTables_MakesTheUniqueIDTablesBesideTheLayer()
        Dim dir As String = NewFolder()
        Dim app As IApplication = StartApp(dir)
        AddPolygons(app, dir, "Parcels", "A")
        Dim seen = Click(New ApCreateIDTables, app)
        Assert.StartsWith("APUNIQUEID and LAYERKEYTABLE are in ", seen.Single().Text)
        Assert.True(IO.File.Exists(IO.Path.Combine(dir, "APUNIQUEID.dbf")))
    End Sub

    ' The configured target layer takes NAME from the source layer's feature it lies in.
    <Fact>
    Public Sub TransferFieldValues_WritesTheSourceValuesIntoTheTarget()
        Dim dir As String = NewFolder()
        Dim app As IApplication = StartApp(dir)
        AddPolygons(app, dir, "TargetLayer", "")
        AddPolygons(app, dir, "SourceLayer", "from source")
        ' OK on the layer form, with the configured layer picked.
        Dim seen = Click(New ApTransferFieldValues, app, Sub(form)
                                                             If Not TypeOf form Is ESRI.PRIREFEN.ApFramework.frmInputs Then Return
                                                             For Each c As ComboBox In CType(form, ESRI.PRIREFEN.ApFramework.frmInputs).CboInputs
                                                                 If c.Tag IsNot Nothing AndAlso c.Items.Contains(c.Tag.Name) Then c.SelectedItem = c.Tag.Name
                                                             Next
                                                             CType(form.Controls.Find("cmdOK", True)(0), Button).PerformClick()
                                                         End Sub)
        Assert.Contains("Total = 1", seen.Last().Text)
        Dim fc As IFeatureClass = CType(CType(New ESRI.ArcGIS.DataSourcesFile.ShapefileWorkspaceFactoryClass().OpenFromFile(dir, 0), IFeatureWorkspace).OpenFeatureClass("TargetLayer"), IFeatureClass)
        Assert.Equal("from source", CStr(fc.GetFeature(0).Value(fc.FindField("NAME"))))
    End Sub

End Class
