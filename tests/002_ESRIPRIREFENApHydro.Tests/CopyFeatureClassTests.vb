Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApHydro

' ApConfig's copies of a feature class's definition, and ApHydroConfig's copy to a shapefile, tell their caller whether the
' target class was there already (the target of the same name in the same workspace is the class itself: it is opened,
' not made again).
Public Class CopyFeatureClassTests
    Public Sub New()
        Assert.NotNull(ApHydroTests.App)
    End Sub

    <Fact>
    Public Sub CopyFeatureClass_Root_AndToShapeFile_SayTheTargetExisted()
        Dim ws As IFeatureWorkspace = TestData.ShapefileWorkspace()
        Dim fc As IFeatureClass = TestData.Shapefile(ws, "River", esriGeometryType.esriGeometryPolyline, "HYDROID:I", {})
        Dim bExist As Boolean = False
        Assert.Equal("River", CType(ApConfig.CopyFeatureClass(fc, CType(ws, IWorkspace), bExist, Nothing, Nothing), IDataset).Name)
        Assert.True(bExist)
        bExist = False
        Assert.Equal("River", CType(ApConfig.CopyFeatureClassRoot(fc, CType(ws, IWorkspace), bExist, Nothing, Nothing), IDataset).Name)
        Assert.True(bExist)
        bExist = False
        Assert.Equal("River", CType(ApHydroConfig.CopyFeatureClass2ShapeFile(fc, CType(ws, IWorkspace), bExist, New Hashtable, Nothing, Nothing), IDataset).Name)
        Assert.True(bExist)
    End Sub
End Class
