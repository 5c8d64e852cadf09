Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.WshpTools

' The parameter extraction's jobs as their commands call them (ExtractParams pieces).
Public Class ExtractParamsTests

    ' A new folder with a polygon shapefile Wshed holding one watershed.
    Private Shared Function WatershedFeature(ByRef dir As String) As IFeature
        dir = IO.Path.Combine(IO.Path.GetTempPath(), "extract008_" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(dir)
        Dim ws As IFeatureWorkspace = CType(New ShapefileWorkspaceFactoryClass().OpenFromFile(dir, 0), IFeatureWorkspace)
        Dim flds As IFieldsEdit = New FieldsClass
        Dim gd As IGeometryDefEdit = New GeometryDefClass
        gd.GeometryType_2 = esriGeometryType.esriGeometryPolygon
        Dim shp As IFieldEdit = New FieldClass
        shp.Name_2 = "Shape" : shp.Type_2 = esriFieldType.esriFieldTypeGeometry : shp.GeometryDef_2 = CType(gd, IGeometryDef)
        flds.AddField(shp)
        Dim fc As IFeatureClass = ws.CreateFeatureClass("Wshed", flds, Nothing, Nothing, esriFeatureType.esriFTSimple, "Shape", "")
        Dim f As IFeature = fc.CreateFeature()
        f.Store()
        Return f
    End Function

    ' Calculate Regression (its commands show the message it returns) with a regression workbook that is not there:
    ' the message says which workbook could not be opened, instead of nothing.
    <Fact>
    Public Sub CalculateRegression_WithAMissingWorkbook_SaysWhyNothingWasExported()
        Dim dir As String = Nothing
        Dim f As IFeature = WatershedFeature(dir)
        Dim sOut As String = ""
        Dim sMsg As String = ""
        ExtractParams.CalculateRegression(f, IO.Path.Combine(dir, "regression.xls"), New ApFields, "Regression",
                                          IO.Path.Combine(dir, "wshed1.xls"), "Calculate Regression", sOut, sMsg)
        Assert.Contains("regression.xls", sMsg)
    End Sub
End Class
