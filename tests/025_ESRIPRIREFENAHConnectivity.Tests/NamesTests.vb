' Jobs of 025 whose outputs were declared under names the framework would not create.
Partial Public Class AHConnectivityTests

    ' Edge Junction Connectivity: OK on its layer form creates the EdgeJnConn table with the connectivity fields
    ' (FEATUREID, FROMJNID, TOJNID) in the document's geodatabase, where the edges' junction pairs go.
    <Fact>
    Public Sub EdgeJunctionConnectivity_CreatesItsConnectivityTable()
        Host.Session.Start()
        Dim dir As String = Folder()
        Host.Session.OpenDocument(IO.Path.Combine(dir, "c.mxd"))
        IO.Directory.CreateDirectory(IO.Path.Combine(dir, "c.gdb"))
        Dim edges As ESRI.ArcGIS.Geodatabase.IFeatureClass = Shapefile(dir, "HydroEdge", 3, "HYDROID:1")
        Dim edge As ESRI.ArcGIS.Geodatabase.IFeature = edges.CreateFeature()
        edge.Shape = Line(5) : edge.Value(edges.FindField("HYDROID")) = 7 : edge.Store()
        Shapefile(dir, "HydroJunction", 1, "HYDROID:1")
        Host.Session.Document.FocusMap.ClearLayers()
        For Each n As String In {"HydroJunction", "HydroEdge"}
            Host.LayerLoader.Add(Host.Session.Application, IO.Path.Combine(dir, n & ".shp"))
        Next
        Using w As Host.DialogWatcher = AcceptingTheLayerForm()
            Host.Session.Commands.FindItem(P & "HEPList").Click()
            Host.Session.Commands.FindItem(P & "EdgeJunctionConnectivity").Click()
        End Using
        Dim t As ESRI.ArcGIS.Geodatabase.ITable = Workspace(IO.Path.Combine(dir, "c.gdb")).OpenTable("EdgeJnConn")
        Assert.True({"FEATUREID", "FROMJNID", "TOJNID"}.All(Function(f) t.FindField(f) >= 0))
    End Sub

End Class
