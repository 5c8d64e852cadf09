Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.WshpTools

' 008's ApConfig copies of a feature class's definition tell their caller whether the target class was there already.
Public Class CopyFeatureClassTests

    <Fact>
    Public Sub CopyFeatureClass_AndCopyFeatureClassRoot_SayTheTargetExisted()
        Host.Session.Start()
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "copyfc008_" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(dir)
        Dim ws As IFeatureWorkspace = CType(New ShapefileWorkspaceFactoryClass().OpenFromFile(dir, 0), IFeatureWorkspace)
        Dim flds As IFieldsEdit = New FieldsClass
        Dim gd As IGeometryDefEdit = New GeometryDefClass
        gd.GeometryType_2 = esriGeometryType.esriGeometryPolyline
        flds.AddField(New FieldClass With {.Name_2 = "Shape", .Type_2 = esriFieldType.esriFieldTypeGeometry, .GeometryDef_2 = gd})
        flds.AddField(New FieldClass With {.Name_2 = "HYDROID", .Type_2 = esriFieldType.esriFieldTypeInteger})
        Dim fc As IFeatureClass = ws.CreateFeatureClass("River", flds, Nothing, Nothing, esriFeatureType.esriFTSimple, "Shape", "")
        Dim bExist As Boolean = False
        ' The target of the same name in the same workspace is the class itself: it is opened, not made again.
        Assert.Equal("River", CType(ApConfig.CopyFeatureClass(fc, CType(ws, IWorkspace), bExist, Nothing, Nothing), IDataset).Name)
        Assert.True(bExist)
        bExist = False
        Assert.Equal("River", CType(ApConfig.CopyFeatureClassRoot(fc, CType(ws, IWorkspace), bExist, Nothing, Nothing), IDataset).Name)
        Assert.True(bExist)
    End Sub
End Class
