' ApConfigGP's numeric field list and river order on small shapefiles, as 004's tools call them. Runs
' alone, after the other tests of the part: each starts the session anew.
<CollectionDefinition("ApConfigGP", DisableParallelization:=True)>
Public Class ApConfigGPCollection
End Class

<Collection("ApConfigGP")>
Public Class ApConfigGPTests

    ' The numeric fields offered for a feature class include its long integer fields.
    <Fact>
    Public Sub ReturnNumericFields_TakesLongIntegerFields()
        Dim fc As ESRI.ArcGIS.Geodatabase.IFeatureClass = Shapefile(ShapefileWorkspace(), "Riv", ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline,
            "HYDROID:I LENGTH:D NAME", {New Object() {New Double() {0, 0, 1, 1}, 1, 1.5, "A"}})
        Dim names As New ESRI.PRIREFEN.ApFramework.dCollection
        Assert.True(ESRI.PRIREFEN.GeoCEAP.ApConfigGP.ReturnNumericFields(fc, names))
        Assert.Contains("HYDROID", names.Cast(Of Object).Select(Function(n) CStr(n)))
    End Sub

    ' The next-down field is the one given: two headwaters (order 1) join into reach 3 (order 2).
    <Fact>
    Public Sub AssignRiverOrder_ReadsTheNextDownFieldGiven()
        Dim mgr As ESRI.PRIREFEN.ApFramework.ApProgworkMgr = Manager()
        Dim t As ESRI.ArcGIS.Geodatabase.ITable = CType(Shapefile(ShapefileWorkspace(), "Riv", ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline,
            "HYDROID:I DOWNID:I RIVERORDER:I", {New Object() {New Double() {0, 9, 5, 5}, 1, 3, 0}, New Object() {New Double() {9, 9, 5, 5}, 2, 3, 0},
            New Object() {New Double() {5, 5, 5, 0}, 3, -1, 0}}), ESRI.ArcGIS.Geodatabase.ITable)
        Dim splitters As ESRI.ArcGIS.Geodatabase.ITable = Nothing
        Dim fld As String = "DOWNID"
        Assert.True(ESRI.PRIREFEN.GeoCEAP.ApConfigGP.AssignRiverOrder(mgr, t, splitters, "RIVERORDER", NextDownFld:=fld))
        Assert.Equal({"1 1", "2 1", "3 2"}, Values(t, "HYDROID RIVERORDER"))
    End Sub

    Private Shared Function Manager() As ESRI.PRIREFEN.ApFramework.ApProgworkMgr
        Host.Session.Start()
        Return ESRI.PRIREFEN.ApFramework.ApConfigWork.pApProgMgr
    End Function

    ' The rows of the table, each the values of the fields joined by spaces.
    Private Shared Function Values(t As ESRI.ArcGIS.Geodatabase.ITable, fields As String) As List(Of String)
        Dim found As New List(Of String)
        Dim c As ESRI.ArcGIS.Geodatabase.ICursor = t.Search(Nothing, False)
        Dim r As ESRI.ArcGIS.Geodatabase.IRow = c.NextRow()
        While r IsNot Nothing
            found.Add(String.Join(" ", fields.Split(" "c).Select(Function(f) CStr(r.Value(t.FindField(f))))))
            r = c.NextRow()
        End While
        Return found
    End Function
End Class
