Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.GeoCEAP

' 024's ApConfig copies of a feature class's definition tell their caller whether the target class was there already.
Public Class CopyFeatureClassTests

    <Fact>
    Public Sub CopyFeatureClass_AndCopyFeatureClassRoot_SayTheTargetExisted()
        Host.Session.Start()
        Dim ws As IFeatureWorkspace = TestData.ShapefileWorkspace()
        Dim fc As IFeatureClass = TestData.Shapefile(ws, "River", esriGeometryType.esriGeometryPolyline, "HYDROID:I", {})
        Dim bExist As Boolean = False
        ' The target of the same name in the same workspace is the class itself: it is opened, not made again.
        Assert.Equal("River", CType(ApConfig.CopyFeatureClass(fc, CType(ws, IWorkspace), bExist, Nothing, Nothing), IDataset).Name)
        Assert.True(bExist)
        bExist = False
        Assert.Equal("River", CType(ApConfig.CopyFeatureClassRoot(fc, CType(ws, IWorkspace), bExist, Nothing, Nothing), IDataset).Name)
        Assert.True(bExist)
    End Sub
End Class
