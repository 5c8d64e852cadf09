' Checks that the Create New Road tool can run from the command table without the GRAIP Lite panel
' being opened first. The test starts a session on roads.mxd in a new temp folder and builds
' roads.gdb beside it. It adds a GLAlternatives row that points at the Roads layer, and puts that
' layer in the focus map. It then queues a drawn polyline for RubberLine and fires the tool's
' mouse-down, which must store the road with no dialog shown.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SystemUI

' Create New Road on its own in a session (the GRAIP Lite panel not opened first): with the configuration's empty
' VectorLocation it works in the work geodatabase beside the saved map document, as the panel does.
Public Class CreateRoadTests

    <Fact>
    Public Sub GLCreateRoad_WithoutThePanel_AddsTheDrawnRoadToTheTargetLayerOfTheDocumentsGeodatabase()
        Host.Session.Start()
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "cfg014_" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(IO.Path.Combine(dir, "roads.gdb"))
        Host.Session.OpenDocument(IO.Path.Combine(dir, "roads.mxd"))
        Dim ws As IFeatureWorkspace = CType(New FileGDBWorkspaceFactoryClass().OpenFromFile(IO.Path.Combine(dir, "roads.gdb"), 0), IFeatureWorkspace)
        Dim map As IMap = Host.Session.Document.FocusMap
        ' The alternative is named after the focus map and its target layer is Roads, the layer
        ' added to the map below.
        Layer(ws, "GLAlternatives", Nothing, {"AlternativeID", "AlternativeName$", "TargetLayer$"}, {1, map.Name, "Roads"})
        Layer(ws, "Roads", esriGeometryType.esriGeometryPolyline, {"NAME$"})
        Dim roads As IFeatureLayer = New FeatureLayerClass With {.Name = "Roads"}
        roads.FeatureClass = ws.OpenFeatureClass("Roads")
        map.AddLayer(roads)
        Dim tool As Host.CommandItem = Host.Session.Commands.FindItem("ESRI.PRIREFEN.GRAIPLite.GLCreateRoad")
        Using w As New Host.DialogWatcher
            tool.Click()
            Dim line As IPointCollection = New PolylineClass
            line.AddPoint(New PointClass With {.X = 1, .Y = 1})
            line.AddPoint(New PointClass With {.X = 5, .Y = 3})
            ' The line is queued before the mouse-down, which is where the tool takes the drawn
            ' line.
            RubberLine.Pending.Enqueue(CType(line, IPolyline))
            CType(tool.Command, ITool).OnMouseDown(1, 0, 10, 10)
            ' An empty Seen list means the click and the draw raised no dialog at all.
            Assert.Empty(w.Seen)
        End Using
        ' Exactly one feature shows the drawn road was stored in the target layer.
        Assert.Equal(1, roads.FeatureClass.FeatureCount(Nothing))
    End Sub

End Class
