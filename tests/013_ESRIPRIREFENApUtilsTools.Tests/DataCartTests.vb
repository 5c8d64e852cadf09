' The data cart tools take only the rows the user selected, and an unreadable cart file fails the download.
' Runs after the other tests of the part, alone: each run of a tool starts the session anew, which empties the map.
<CollectionDefinition("DataCart", DisableParallelization:=True)>
Public Class DataCartCollection
End Class

<Collection("DataCart")>
Public Class DataCartTests

    Private Shared Function NewDir() As String
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "datacart_" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(dir)
        Return dir
    End Function

    ' A shapefile "sites" in dir: one point a site code.
    Private Shared Sub MakeSites(dir As String, ParamArray codes As String())
        Dim ws As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace = CType(New ESRI.ArcGIS.DataSourcesFile.ShapefileWorkspaceFactoryClass().OpenFromFile(dir, 0), ESRI.ArcGIS.Geodatabase.IFeatureWorkspace)
        Dim flds As ESRI.ArcGIS.Geodatabase.IFieldsEdit = New ESRI.ArcGIS.Geodatabase.FieldsClass
        Dim gd As ESRI.ArcGIS.Geodatabase.IGeometryDefEdit = New ESRI.ArcGIS.Geodatabase.GeometryDefClass
        gd.GeometryType_2 = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint
        Dim shp As ESRI.ArcGIS.Geodatabase.IFieldEdit = New ESRI.ArcGIS.Geodatabase.FieldClass
        shp.Name_2 = "Shape" : shp.Type_2 = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeGeometry : shp.GeometryDef_2 = CType(gd, ESRI.ArcGIS.Geodatabase.IGeometryDef)
        flds.AddField(shp)
        Dim code As ESRI.ArcGIS.Geodatabase.IFieldEdit = New ESRI.ArcGIS.Geodatabase.FieldClass
        code.Name_2 = "SITECODE" : code.Type_2 = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString
        flds.AddField(code)
        Dim fc As ESRI.ArcGIS.Geodatabase.IFeatureClass = ws.CreateFeatureClass("sites", flds, Nothing, Nothing, ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTSimple, "Shape", "")
        For i As Integer = 0 To codes.Length - 1
            Dim f As ESRI.ArcGIS.Geodatabase.IFeature = fc.CreateFeature()
            f.Shape = New ESRI.ArcGIS.Geometry.PointClass With {.X = i, .Y = 0}
            f.Value(fc.FindField("SITECODE")) = codes(i)
            f.Store()
        Next
    End Sub

    ' Starts the session, puts the sites into the map with the features of the where clause selected, then runs the tool
    ' on the layer by its name as the start's geoprocessor does (without starting the session again).
    Private Shared Function RunOnSelection(dir As String, where As String, tool As String, ParamArray values As String()) As String
        Host.Session.Start()
        Dim layer As ESRI.ArcGIS.Carto.IFeatureSelection = CType(Host.LayerLoader.Add(Host.Session.Application, IO.Path.Combine(dir, "sites.shp")), ESRI.ArcGIS.Carto.IFeatureSelection)
        layer.SelectFeatures(New ESRI.ArcGIS.Geodatabase.QueryFilter With {.WhereClause = where}, ESRI.ArcGIS.Carto.esriSelectionResultEnum.esriSelectionResultNew, False)
        Dim lines As New List(Of String)
        Try
            Host.Geoprocessor.Run(tool, values, AddressOf lines.Add)
        Finally
            Host.Session.Document.FocusMap.ClearLayers()
        End Try
        Return String.Join(vbLf, lines)
    End Function

    <Fact>
    Public Sub DataCartTools_TakeOnlyTheSelectedFeaturesOfALayer()
        Dim dir As String = NewDir()
        MakeSites(dir, "S1", "S2", "S3")
        Dim xmlPath As String = IO.Path.Combine(dir, "cart.xml")
        Dim msgs As String = RunOnSelection(dir, "SITECODE = 'S2'", "ExportDataCartToXML", "sites", xmlPath)
        Assert.Contains("1 record(s) saved to", msgs)
        Dim doc As New Xml.XmlDocument
        doc.Load(xmlPath)
        Assert.Equal({"S2"}, doc.SelectNodes("/DataCart/DataItem/SITECODE").Cast(Of Xml.XmlNode).Select(Function(n) n.InnerText))

        ' the download's request is made of the same rows
        msgs = RunOnSelection(dir, "SITECODE = 'S2'", "DownloadTimeSeriesData", "Layer/Table", "sites", "#", IO.Path.Combine(dir, "out.mdb"))
        Assert.Contains("Processing 1 record(s) from sites", msgs)
    End Sub

    <Fact>
    Public Sub DownloadTimeSeriesData_AnUnreadableCartFileFails()
        Dim dir As String = NewDir()
        Dim cart As String = IO.Path.Combine(dir, "cart.xml")
        IO.File.WriteAllText(cart, "S1;Q")
        Host.Session.Start()
        Dim lines As New List(Of String)
        Host.Geoprocessor.Run("DownloadTimeSeriesData", {"XML File", "#", cart, IO.Path.Combine(dir, "out.mdb")}, AddressOf lines.Add)
        Assert.Contains("Failed to execute (DownloadTimeSeriesData).", lines)
    End Sub
End Class
