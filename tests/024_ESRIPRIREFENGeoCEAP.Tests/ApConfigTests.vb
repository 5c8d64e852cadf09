' 024's ApConfig on small shapefiles.
Public Class ApConfigTests

    ' A closed line, the first one and a later one whose ends are not yet nodes, starts and ends at one node.
    <Fact>
    Public Sub SetFromToNode_GivesAClosedLineOneNode()
        Host.Session.Start()
        Dim fc As ESRI.ArcGIS.Geodatabase.IFeatureClass = TestData.Shapefile(TestData.ShapefileWorkspace(), "Reach",
            ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline, "FROM_NODE:I TO_NODE:I",
            {New Object() {TestData.Square(0, 0)}, New Object() {TestData.Square(50, 0)}})
        ESRI.PRIREFEN.GeoCEAP.ApConfig.SetFromToNode(fc)
        Dim cur As ESRI.ArcGIS.Geodatabase.IFeatureCursor = fc.Search(Nothing, False)
        Dim nodes As New List(Of Integer)
        Dim feat As ESRI.ArcGIS.Geodatabase.IFeature = cur.NextFeature()
        While feat IsNot Nothing
            nodes.Add(CInt(feat.Value(fc.FindField("FROM_NODE"))))
            nodes.Add(CInt(feat.Value(fc.FindField("TO_NODE"))))
            feat = cur.NextFeature()
        End While
        Assert.Equal({1, 1, 2, 2}, nodes)
    End Sub

End Class
