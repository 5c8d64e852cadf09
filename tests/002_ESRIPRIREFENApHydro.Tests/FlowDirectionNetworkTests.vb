' Builds a feature dataset holding one simple-edge polyline class with a FLOWDIR field, registers
' it as the HydroEdge layer, and runs either SetFlowDirection or StoreFlowDirection on it. The
' theory runs once per operation. Each run checks that the message passed back by reference and
' the returned string are the same no-network text.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro

' Set and Store Flow Direction on an edge class whose feature dataset holds no geometric network: the call says so
' and edits nothing (the stand-in's feature datasets hold no networks).
Public Class FlowDirectionNetworkTests
    ' ApHydroTests starts the application and loads the configuration that the operations' utilities need.
    Private Shared ReadOnly Started As New ApHydroTests

    <Theory>
    <InlineData("Set")>
    <InlineData("Store")>
    Public Sub AnEdgeClassWithoutNetwork_IsReportedAsSuch(op As String)
        ' A new GUID-named folder per run keeps the two theory cases, and any repeated run, from
        ' finding each other's files; the folder name ends in .gdb, but it is opened with the
        ' shapefile workspace factory.
        Dim gdb As String = IO.Path.Combine(IO.Path.GetTempPath(), "flowdir002_" & Guid.NewGuid().ToString("N"), "Hydro.gdb")
        IO.Directory.CreateDirectory(gdb)
        Dim ws As IFeatureWorkspace = CType(New ShapefileWorkspaceFactoryClass().OpenFromFile(gdb, 0), IFeatureWorkspace)
        Dim fds As IFeatureDataset = ws.CreateFeatureDataset("Layers", New UnknownCoordinateSystemClass())
        Dim flds As IFieldsEdit = New FieldsClass
        flds.AddField(New FieldClass With {.Name_2 = "Shape", .Type_2 = esriFieldType.esriFieldTypeGeometry,
                                           .GeometryDef_2 = New GeometryDefClass With {.GeometryType_2 = esriGeometryType.esriGeometryPolyline}})
        flds.AddField(New FieldClass With {.Name_2 = "FLOWDIR", .Type_2 = esriFieldType.esriFieldTypeInteger})
        ' The class is created as a simple edge class inside the dataset, so it has a feature
        ' dataset in which the operations can look for a network.
        Dim fc As IFeatureClass = fds.CreateFeatureClass("HydroEdge", flds, Nothing, Nothing, esriFeatureType.esriFTSimpleEdge, "Shape", "")
        Dim pc As IPointCollection = New PolylineClass
        pc.AddPoint(New PointClass With {.X = 0, .Y = 0})
        pc.AddPoint(New PointClass With {.X = 10, .Y = 0})
        ' One stored edge from (0, 0) to (10, 0) gives the class a row, so the outcome does not
        ' rest on an empty class.
        Dim f As IFeature = fc.CreateFeature()
        f.Shape = CType(pc, IGeometry)
        f.Store()

        Dim layers As New ApLayers
        Dim lyr As ApLayer = layers.Create("HydroEdge")
        lyr.pLayer = New FeatureLayerClass With {.FeatureClass = fc}
        layers.Add(lyr, "HydroEdge")
        Dim msg As String = Nothing
        Dim result As String
        If op = "Set" Then
            result = ArcHydroOp.SetFlowDirection(layers, "WITH_DIGITIZED", "", 0, Nothing, Nothing, msg)
        Else
            result = ArcHydroOp.StoreFlowDirection(layers, "FLOWDIR", 0, Nothing, Nothing, msg)
        End If
        Assert.Equal("No network found for feature class HydroEdge.", msg)
        Assert.Equal(msg, result)
    End Sub

End Class
