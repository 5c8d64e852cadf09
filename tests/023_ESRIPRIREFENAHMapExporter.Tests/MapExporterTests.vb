Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.AHMapExporter

Public Class MapExporterTests

    ' A point shapefile "roads" with a NAME field and the features A and B.
    Private Shared Sub MakeRoads(dir As String)
        Dim ws As IFeatureWorkspace = CType(New ShapefileWorkspaceFactoryClass().OpenFromFile(dir, 0), IFeatureWorkspace)
        Dim flds As IFieldsEdit = New FieldsClass
        Dim gd As IGeometryDefEdit = New GeometryDefClass
        gd.GeometryType_2 = esriGeometryType.esriGeometryPoint
        Dim shp As IFieldEdit = New FieldClass
        shp.Name_2 = "Shape" : shp.Type_2 = esriFieldType.esriFieldTypeGeometry : shp.GeometryDef_2 = CType(gd, IGeometryDef)
        flds.AddField(shp)
        Dim nm As IFieldEdit = New FieldClass
        nm.Name_2 = "NAME" : nm.Type_2 = esriFieldType.esriFieldTypeString : nm.Length_2 = 10
        flds.AddField(nm)
        Dim fc = ws.CreateFeatureClass("roads", flds, Nothing, Nothing, esriFeatureType.esriFTSimple, "Shape", "")
        For Each v In {"A", "B"}
            Dim f = fc.CreateFeature()
            Dim p As IPoint = New PointClass
            p.PutCoords(1, 1)
            f.Shape = p
            f.Value(fc.FindField("NAME")) = v
            f.Store()
        Next
    End Sub

    Private Shared Function AddElement(layout As IGraphicsContainer, el As IElement, name As String) As IElement
        CType(el, IElementProperties).Name = name
        layout.AddElement(el, 0)
        Return el
    End Function

    <Fact>
    Public Sub ExportMap_RepointsLayerReplacesTextAndPictureSetsExtentAndWritesPdf()
        Dim dir = IO.Path.Combine(IO.Path.GetTempPath(), "mapexp023_" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(dir)
        MakeRoads(dir)
        Dim png = IO.Path.Combine(dir, "logo.png")
        Using bmp As New Drawing.Bitmap(2, 2)
            bmp.Save(png, Drawing.Imaging.ImageFormat.Png)
        End Using
        Dim doc As New MxDocument
        Dim layer As New FeatureLayer With {.Name = "Roads"}
        doc.FocusMap.AddLayer(layer)
        Dim layout = CType(doc.PageLayout, IGraphicsContainer)
        Dim title = AddElement(layout, New TextElement With {.Text = "TITLE"}, "t1")
        Dim subt = AddElement(layout, New TextElement With {.Text = "x"}, "Sub")
        Dim oldLogo = AddElement(layout, New BmpPictureElement, "Logo")
        Dim outName = "map023_" & Guid.NewGuid().ToString("N") & ".pdf"

        Dim exporter As New MapExporter
        Dim result As String
        Using watcher As New Host.DialogWatcher()
            result = exporter.ExportMap("", outName, "Roads;" & dir & "\roads;NAME='A';NAME='B'",
                           "TITLE;Roads of A|Sub;Second line", "Logo;" & png & ";1;2;3;4", "0;0;10;10", pMxDoc:=doc)
            Assert.Equal("", String.Join("|", watcher.Seen.Select(Function(d) d.Text)))
        End Using

        ' The layer string is upper-cased on its way; the data is found as on the host's file system.
        Assert.Equal("roads", CType(layer.FeatureClass, IDataset).Name)
        Assert.Equal("NAME='A'", layer.DefinitionExpression)
        Assert.Equal(1, layer.SelectionSet.Count)
        Assert.Equal("Roads of A", CType(title, ITextElement).Text)
        Assert.Equal("Second line", CType(subt, ITextElement).Text)
        ' The template picture is replaced by the new one, sent behind the other graphics.
        layout.Reset()
        Dim first = layout.Next()
        Assert.IsType(Of BmpPictureElement)(first)
        Assert.NotSame(oldLogo, first)
        Assert.Equal("Logo", CType(first, IElementProperties).Name)
        Assert.Equal(3.0, CType(first.Geometry, IEnvelope).XMax)
        Dim ext = CType(doc.FocusMap, IActiveView).Extent
        Assert.Equal({0.0, 0.0, 10.0, 10.0}, {ext.XMin, ext.YMin, ext.XMax, ext.YMax})
        ' A bare file name goes to the temp folder; the letter page comes out at 612 x 792 points.
        Dim pdf = IO.File.ReadAllText(IO.Path.Combine(IO.Path.GetTempPath(), outName))
        Assert.StartsWith("%PDF", pdf)
        Assert.Equal(IO.Path.Combine(IO.Path.GetTempPath(), outName), result)
        Assert.Contains("/MediaBox[0 0 612 792]", pdf)
        IO.File.Delete(IO.Path.Combine(IO.Path.GetTempPath(), outName))
        IO.Directory.Delete(dir, True)
    End Sub

    <Fact>
    Public Sub ExportMap_WritesNothingForMissingTemplateUnknownFormatOrNoLayers()
        Dim exporter As New MapExporter
        Dim name = "map023_" & Guid.NewGuid().ToString("N")
        ' No document and no template file: nothing is written, the failure comes back.
        Assert.StartsWith("Cannot find the MxtFile", exporter.ExportMap(IO.Path.Combine(IO.Path.GetTempPath(), "none.mxt"), name & ".pdf", "", "", "", ""))
        Assert.False(IO.File.Exists(IO.Path.GetTempPath() & name & ".pdf"))
        ' Only the listed extensions export (".jpeg" is not one of them).
        Assert.Equal("format not recognized", exporter.ExportMap("", name & ".jpeg", "", "", "", "", pMxDoc:=New MxDocument))
        Assert.False(IO.File.Exists(IO.Path.GetTempPath() & name & ".jpeg"))
        ' Without a layer string the parsing fails and its message comes back.
        Assert.StartsWith("Object reference not set to an instance of an object", exporter.ExportMap("", name & ".pdf", Nothing, "", "", ""))
    End Sub
End Class
