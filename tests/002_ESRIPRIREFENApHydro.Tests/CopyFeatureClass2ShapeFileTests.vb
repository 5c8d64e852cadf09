Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApHydro

' ApHydroConfig's copy of a feature class's definition to a shapefile tells its caller whether the target class was there already.
Public Class CopyFeatureClass2ShapeFileTests
    Public Sub New()
        Assert.NotNull(ApHydroTests.App)
    End Sub

    <Fact>
    Public Sub CopyFeatureClass2ShapeFile_SaysTheTargetExisted()
        Dim ws As IFeatureWorkspace = TestData.ShapefileWorkspace()
        Dim fc As IFeatureClass = TestData.Shapefile(ws, "River", esriGeometryType.esriGeometryPolyline, "HYDROID:I", {})
        Dim bExist As Boolean = False
        Dim names As New Hashtable
        ' The target of the same name in the same workspace is the class itself: it is opened, not made again.
        Assert.Equal("River", CType(ApHydroConfig.CopyFeatureClass2ShapeFile(fc, CType(ws, IWorkspace), bExist, names, Nothing, Nothing), IDataset).Name)
        Assert.True(bExist)
    End Sub
End Class
