' Connectivity jobs of 025 clicked first in a session's document (no other command of the part before them):
' they load their configuration themselves, and their output tables get a row per pair, also after a second run.
Partial Public Class AHConnectivityTests

    ' Drainage Area Junction Connectivity: OK on its layer form writes one DAJnConn row (FEATUREID = the area's
    ' HYDROID, JUNCTIONID = the junction's) for each junction inside a drainage area.
    <Fact>
    Public Sub CatJunctionConnectivity_WritesTheJunctionOfEachDrainageArea()
        Dim dir As String = Connectivity("DrainageArea")
        Dim t As ESRI.ArcGIS.Geodatabase.ITable = Workspace(IO.Path.Combine(dir, "c.gdb")).OpenTable("DAJnConn")
        Assert.Equal({"301:101", "302:102"}, Pairs(t, "FEATUREID", "JUNCTIONID"))
    End Sub

    ' Edge Junction Connectivity: OK on its layer form writes one EdgeJnConn row per edge with the junctions at its
    ' ends (FROMJNID, TOJNID).
    <Fact>
    Public Sub EdgeJunctionConnectivity_WritesTheJunctionsAtTheEndsOfEachEdge()
        Dim dir As String = Connectivity("HydroEdge")
        Dim t As ESRI.ArcGIS.Geodatabase.ITable = Workspace(IO.Path.Combine(dir, "c.gdb")).OpenTable("EdgeJnConn")
        Assert.Equal({"201:101", "201:102"}, Pairs(t, "FEATUREID", "FROMJNID").Concat(Pairs(t, "FEATUREID", "TOJNID")))
    End Sub

    ' A document c.mxd beside its geodatabase c.gdb, a map of the junctions at (1,1) and (3,1) and of the layer named
    ' (drainage areas 301 and 302 around them, or edge 201 from one to the other), and the command of that layer
    ' clicked twice (a run on the same data again) with its layer form accepted.
    Private Shared Function Connectivity(layer As String) As String
        Host.Session.Start()
        Dim dir As String = Folder()
        Host.Session.OpenDocument(IO.Path.Combine(dir, "c.mxd"))
        IO.Directory.CreateDirectory(IO.Path.Combine(dir, "c.gdb"))
        Dim junctions As ESRI.ArcGIS.Geodatabase.IFeatureClass = Shapefile(dir, "HydroJunction", 1, "HYDROID:1")
        For Each j As Integer() In {New Integer() {1, 101}, New Integer() {3, 102}}
            Dim f As ESRI.ArcGIS.Geodatabase.IFeature = junctions.CreateFeature()
            f.Shape = New ESRI.ArcGIS.Geometry.PointClass With {.X = j(0), .Y = 1} : f.Value(junctions.FindField("HYDROID")) = j(1) : f.Store()
        Next
        Dim other As ESRI.ArcGIS.Geodatabase.IFeatureClass = Shapefile(dir, layer, If(layer = "HydroEdge", 3, 4), "HYDROID:1")
        Dim shapes As Double()() = If(layer = "HydroEdge", {New Double() {201, 1, 1, 3, 1}}, {New Double() {301, 0, 0, 2, 0, 2, 2, 0, 2, 0, 0}, New Double() {302, 2, 0, 4, 0, 4, 2, 2, 2, 2, 0}})
        For Each s As Double() In shapes
            Dim pc As ESRI.ArcGIS.Geometry.IPointCollection = If(layer = "HydroEdge", CType(New ESRI.ArcGIS.Geometry.PolylineClass, ESRI.ArcGIS.Geometry.IPointCollection), New ESRI.ArcGIS.Geometry.PolygonClass)
            For i As Integer = 1 To s.Length - 1 Step 2
                pc.AddPoint(New ESRI.ArcGIS.Geometry.PointClass With {.X = s(i), .Y = s(i + 1)})
            Next
            Dim f As ESRI.ArcGIS.Geodatabase.IFeature = other.CreateFeature()
            f.Shape = CType(pc, ESRI.ArcGIS.Geometry.IGeometry) : f.Value(other.FindField("HYDROID")) = CInt(s(0)) : f.Store()
        Next
        Host.Session.Document.FocusMap.ClearLayers()
        For Each n As String In {"HydroJunction", layer}
            Host.LayerLoader.Add(Host.Session.Application, IO.Path.Combine(dir, n & ".shp"))
        Next
        Using w As Host.DialogWatcher = AcceptingTheLayerForm()
            For i As Integer = 1 To 2
                Host.Session.Commands.FindItem(P & If(layer = "HydroEdge", "EdgeJunctionConnectivity", "CatJunctionConnectivity")).Click()
            Next
        End Using
        Return dir
    End Function

    ' The rows of a table as "a:b" of two of its fields, in order.
    Private Shared Function Pairs(t As ESRI.ArcGIS.Geodatabase.ITable, a As String, b As String) As List(Of String)
        Dim list As New List(Of String)
        Dim c As ESRI.ArcGIS.Geodatabase.ICursor = t.Search(Nothing, False)
        Dim r As ESRI.ArcGIS.Geodatabase.IRow = c.NextRow()
        Do Until r Is Nothing
            list.Add(CStr(r.Value(t.FindField(a))) & ":" & CStr(r.Value(t.FindField(b))))
            r = c.NextRow()
        Loop
        Return list
    End Function

End Class
