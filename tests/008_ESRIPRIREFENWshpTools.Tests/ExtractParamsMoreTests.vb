Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.WshpTools

' Jobs of ExtractParams on plain input: the network path and profile lines of the batch points, and the NSS
' project that the batch regression hands to the NSS server.
Public Class ExtractParamsMoreTests

    ' A shapefile in a new folder with the given fields (name, type), as a layer of the given tag.
    Private Shared Function Layer(layers As ApLayers, tag As String, type As esriGeometryType, ParamArray fields As Object()) As IFeatureClass
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "epmore008_" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(dir)
        Dim ws As IFeatureWorkspace = CType(New ShapefileWorkspaceFactoryClass().OpenFromFile(dir, 0), IFeatureWorkspace)
        Dim flds As IFieldsEdit = New FieldsClass
        Dim gd As IGeometryDefEdit = New GeometryDefClass
        gd.GeometryType_2 = type
        Dim shp As IFieldEdit = New FieldClass
        shp.Name_2 = "Shape" : shp.Type_2 = esriFieldType.esriFieldTypeGeometry : shp.GeometryDef_2 = CType(gd, IGeometryDef)
        flds.AddField(shp)
        For i As Integer = 0 To fields.Length - 1 Step 2
            Dim f As IFieldEdit = New FieldClass
            f.Name_2 = CStr(fields(i)) : f.Type_2 = CType(fields(i + 1), esriFieldType) : f.Length_2 = 10
            flds.AddField(f)
        Next
        Dim fc As IFeatureClass = ws.CreateFeatureClass(tag, flds, Nothing, Nothing, esriFeatureType.esriFTSimple, "Shape", "")
        Dim l As ApLayer = layers.Create(tag, True, ApLayer.ApLayerType.FeatureLayer, ApLayer.ApLayerCreation.E_CanNotCreate)
        l.pLayer = New FeatureLayerClass With {.FeatureClass = fc, .Name = tag}
        layers.Add(l, tag)
        Return fc
    End Function

    ' An inlet and an outlet of the group "A" (a text GROUPID): the pair gets its line in Line3D.
    <Fact>
    Public Sub NetworkPathAndProfile_WithATextGroupId_StoresTheLineOfThePair()
        Host.Session.Start()
        Dim layers As New ApLayers
        Dim lines As IFeatureClass = Layer(layers, "Line3D", esriGeometryType.esriGeometryPolyline, "GROUPID", esriFieldType.esriFieldTypeString)
        Dim points As IFeatureClass = Layer(layers, "BatchPoint", esriGeometryType.esriGeometryPoint, "SRCTYPE", esriFieldType.esriFieldTypeDouble, "GROUPID", esriFieldType.esriFieldTypeString)
        For Each p As Double() In {New Double() {1, 1, 1}, New Double() {0, 2, 2}}
            Dim f As IFeature = points.CreateFeature()
            f.Shape = New PointClass With {.X = p(1), .Y = p(2)}
            f.Value(points.FindField("SRCTYPE")) = p(0)
            f.Value(points.FindField("GROUPID")) = "A"
            f.Store()
        Next
        ExtractParams.doStreamstatsShowNetworkPathandProfile(layers, "", New Hashtable, 0)
        Assert.Equal(1, lines.FeatureCount(Nothing))
    End Sub

    ' The batch regression writes the regions of the watershed into the NSS project XML: a region named with an
    ' ampersand reaches the NSS server under its name.
    <Fact>
    Public Sub NssProject_OfARegionNamedWithAnAmpersand_IsReadByTheServer()
        Dim fields As New ApFields
        Dim area As ApField = fields.Create("AREA2MI", ApField.ApFieldMustExist.E_Check, esriFieldType.esriFieldTypeDouble)
        area.Desc = "Drainage_Area" : area.Value = 12.5
        fields.Add(area, "AREA2MI")
        Dim dParams As New dCollection, dAreas As New dCollection, dRegions As New dCollection
        dParams.Add(fields, "7") : dAreas.Add("12.5", "7") : dRegions.Add("Rock & Fox Basin", "7")
        Dim project As New libStreamstatsDB.nssProject
        ExtractParams.CalculatePeakFlow(ExtractParams.GetXMLString(dParams, dAreas, dRegions, 12.5, "7"), project, Nothing, Nothing, Nothing, Nothing)
        Assert.Equal(1, project.RuralScenarios.Count)
        Dim scenario As libStreamstatsDB.nssScenario = CType(project.RuralScenarios(0), libStreamstatsDB.nssScenario)
        Assert.Equal("Rock & Fox Basin", CType(scenario.UserRegions(0), libStreamstatsDB.nssUserRegion).Region.Name)
    End Sub
End Class
