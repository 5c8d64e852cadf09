Imports System.Windows.Forms
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework

' Points 3D Prepro after OK on the layer form: the fields of the layers picked there come back with their indexes.
Public Class Points3DPreproTests

    ' A shapefile in dir of the geometry type (with Z when hasZ) with one numeric or text field and its features.
    Private Shared Function Shapefile(dir As String, name As String, kind As esriGeometryType, hasZ As Boolean, field As String, text As Boolean, ParamArray features As Object()()) As IFeatureClass
        Dim flds As IFieldsEdit = New FieldsClass
        Dim gd As IGeometryDefEdit = New GeometryDefClass
        gd.GeometryType_2 = kind : gd.HasZ_2 = hasZ
        flds.AddField(New FieldClass With {.Name_2 = "Shape", .Type_2 = esriFieldType.esriFieldTypeGeometry, .GeometryDef_2 = gd})
        flds.AddField(New FieldClass With {.Name_2 = field, .Type_2 = If(text, esriFieldType.esriFieldTypeString, esriFieldType.esriFieldTypeInteger)})
        Dim fc As IFeatureClass = CType(New ShapefileWorkspaceFactoryClass().OpenFromFile(dir, 0), IFeatureWorkspace).CreateFeatureClass(name, flds, Nothing, Nothing, esriFeatureType.esriFTSimple, "Shape", "")
        For Each f As Object() In features
            Dim feat As IFeature = fc.CreateFeature()
            feat.Shape = CType(f(0), IGeometry)
            feat.Value(fc.FindField(field)) = f(1)
            feat.Store()
        Next
        Dim layer As ESRI.ArcGIS.Carto.ILayer = Host.LayerLoader.Add(Host.Session.Application, IO.Path.Combine(dir, name & ".shp"))
        ' The features are selected, as the user does before the command.
        CType(layer, ESRI.ArcGIS.Carto.IFeatureSelection).SelectFeatures(Nothing, ESRI.ArcGIS.Carto.esriSelectionResultEnum.esriSelectionResultNew, False)
        Return fc
    End Function

    ' The selected 2D point in the cataloging unit CU1 gets its 3D copy, its Z from the cell of CU1's DEM under the configured data path.
    <Fact>
    Public Sub Points3DPrepro_WritesThe3DPointOfEach2DPoint()
        Host.Session.Start()
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "p3d008_" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(IO.Path.Combine(dir, "cu", "CU1"))
        IO.File.WriteAllText(IO.Path.Combine(dir, "cu", "CU1", "DEM.asc"), "ncols 2" & vbLf & "nrows 2" & vbLf & "xllcorner 0" & vbLf & "yllcorner 0" & vbLf & "cellsize 1" & vbLf & "NODATA_value -9999" & vbLf & "10 20" & vbLf & "30 40" & vbLf)
        Dim cu As IPointCollection = New PolygonClass
        For Each xy As Double() In {New Double() {0, 0}, New Double() {0, 2}, New Double() {2, 2}, New Double() {2, 0}, New Double() {0, 0}}
            cu.AddPoint(New PointClass With {.X = xy(0), .Y = xy(1)})
        Next
        Shapefile(dir, "Point2D", esriGeometryType.esriGeometryPoint, False, "HYDROID", False, New Object() {New PointClass With {.X = 1.5, .Y = 1.5}, 201})
        Shapefile(dir, "CUPolygon", esriGeometryType.esriGeometryPolygon, False, "NAME", True, New Object() {cu, "CU1"})
        Dim point3D As IFeatureClass = Shapefile(dir, "Point3D", esriGeometryType.esriGeometryPoint, True, "POINT2DID", False)
        Using w As New Host.DialogWatcher
            Host.Session.Commands.FindItem("ESRI.PRIREFEN.WshpTools.CmdPoints3DPrepro").Click()
        End Using
        ' The configured data path of the cataloging units (ApFunction GlobalPointDelineation, as the user sets it).
        Dim mgr As ApProgworkMgr = ApConfigWork.pApProgMgr
        Dim fns As Xml.XmlNode = mgr.XMLMgr.GetNodeByName(ApConfigWork.K_RootNodeName & "/" & mgr.ConfigNodeName & "/ProgParams/ApFunctions")
        fns.SelectSingleNode("ApFunction[@TagName='GlobalPointDelineation']/DataPath").InnerText = IO.Path.Combine(dir, "cu") & "\"

        Dim seen As IList(Of Host.DialogWatcher.Dialog)
        Using w As New Host.DialogWatcher
            AddHandler w.DialogSeen, Sub(d)
                                         Dim form As Form = Application.OpenForms.Cast(Of Form)().Last(Function(f) f.Visible AndAlso f.Modal)
                                         If Not TypeOf form Is frmInputs Then Return
                                         For Each c As ComboBox In CType(form, frmInputs).CboInputs
                                             If c.Tag IsNot Nothing AndAlso c.Items.Contains(c.Tag.Name) Then c.SelectedItem = c.Tag.Name
                                         Next
                                         CType(form.Controls.Find("cmdOK", True)(0), Button).PerformClick()
                                     End Sub
            Host.Session.Commands.FindItem("ESRI.PRIREFEN.WshpTools.CmdPoints3DPrepro").Click()
            seen = w.Seen
        End Using

        ' Its last message is the one the Z point's spatial reference (none here) gives; the point is written.
        Assert.Equal("OID 0 XY coordinate unit is not set ", seen.Last().Text)
        point3D = CType(New ShapefileWorkspaceFactoryClass().OpenFromFile(dir, 0), IFeatureWorkspace).OpenFeatureClass("Point3D")
        Dim p As IFeature = point3D.Search(Nothing, False).NextFeature()
        Assert.Equal(201, CInt(p.Value(point3D.FindField("POINT2DID"))))
        Assert.Equal(20.0, CType(p.Shape, IPoint).Z)
    End Sub

End Class
