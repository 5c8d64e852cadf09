Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

' Jobs of part 007 whose ApConfig helpers open and close an edit session, run from their command as the start clicks
' it, their layer form accepted. Part of the class of the jobs whose layer form is accepted (its OK, and the fresh
' session it leaves after each test).
Partial Public Class HmsConfigJoinsTests

    ' Prepare Data for Model Export on shapefiles: the edit session its edits were made in is closed (saved) when it
    ' completes, as on a geodatabase; none is left open.
    <Fact>
    Public Sub PrepareDataForModelExport_OnShapefiles_ClosesItsEditSession()
        Dim d As String = FendeToTests.NewFolder()
        Dim subbasins = FendeToTests.Shapes("Subbasin", esriGeometryType.esriGeometryPolygon, "HYDROID:I NAME:S LOSSMET:S TRANSMET:S BASEMET:S BASINCN:D",
                                            {New Object() {New Double() {0, 0, 0, 10, 10, 10, 10, 0, 0, 0}, 101, "W1", "SCS", "", "", 70.0}}, d)
        Dim rivers = FendeToTests.Shapes("River", esriGeometryType.esriGeometryPolyline, "HYDROID:I NAME:S ROUTEMET:S", {New Object() {New Double() {0, 5, 10, 5}, 201, "R1", ""}}, d)
        Dim ws As IFeatureWorkspace = CType(New ESRI.ArcGIS.DataSourcesFile.ShapefileWorkspaceFactoryClass().OpenFromFile(d, 0), IFeatureWorkspace)
        Layer(ws, "LossRate_SCS", Nothing, {"FEATUREID", "BasinCN"})
        FendeToTests.AssertSeen(FendeToTests.Run("PrepareDataForModelExport", AddressOf OK, {subbasins, rivers}), "Prepare Data for Model Export successfully completed.")
        Assert.Equal(esriEditState.esriStateNotEditing, ESRI.PRIREFEN.ApFramework.ApConfigWork.Editor.EditState)
    End Sub

End Class
