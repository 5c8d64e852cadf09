' Tests ApUtilsGen on shapefile data made in a fresh folder. NewWorkspace opens a shapefile
' workspace, and NewLineLayer creates a polyline class in it and wraps that class in a feature
' layer. Each test then hands a map, a layer or a field list to ApUtilsGen and checks what comes
' back. The group test puts a raster layer first, so the workspace has to come from the feature
' layer behind it. The table test watches for host dialogs while the table is built.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework

' ApUtilsGen on the map's layers and on a new table: the workspace found through a group layer, the file behind a
' renamed shapefile layer, and the field widths of a table built from "name,type,width,precision" entries.
Public Class LayerSourceAndTableUtilsTests
    ''' <summary>
    ''' Opens a shapefile workspace on the folder that ApFrameworkTests.NewFolder returns, so the
    ''' shapefiles a test creates go into that folder.
    ''' </summary>
    Private Shared Function NewWorkspace() As IFeatureWorkspace
        Return CType(New ShapefileWorkspaceFactoryClass().OpenFromFile(ApFrameworkTests.NewFolder(), 0), IFeatureWorkspace)
    End Function

    ' A line shapefile in ws, put into a feature layer of the given name.
    Private Shared Function NewLineLayer(ws As IFeatureWorkspace, fileName As String, layerName As String) As IFeatureLayer
        ' The geometry field is the only field. A shapefile class gets its geometry type through a
        ' GeometryDef, which is polyline here.
        Dim flds As IFieldsEdit = New FieldsClass
        Dim gd As IGeometryDefEdit = New GeometryDefClass
        gd.GeometryType_2 = esriGeometryType.esriGeometryPolyline
        Dim shp As IFieldEdit = New FieldClass
        shp.Name_2 = "Shape" : shp.Type_2 = esriFieldType.esriFieldTypeGeometry : shp.GeometryDef_2 = CType(gd, IGeometryDef)
        flds.AddField(shp)
        Dim layer As IFeatureLayer = New FeatureLayerClass
        ' The file is named after fileName and the layer name is set separately, so a test can
        ' give the layer a name unlike its file.
        layer.FeatureClass = ws.CreateFeatureClass(fileName, flds, Nothing, Nothing, esriFeatureType.esriFTSimple, "Shape", "")
        layer.Name = layerName
        Return layer
    End Function

    <Fact>
    Public Sub GetWorkSpace_AGroupWithARasterLayerAheadOfItsFeatureLayer_GivesTheFeatureLayersWorkspace()
        Dim ws As IFeatureWorkspace = NewWorkspace()
        Dim group As New GroupLayer With {.Name = "Hydro"}
        ' The raster layer goes in ahead of the feature layer, so the workspace has to come from
        ' the group's second member.
        group.Add(New RasterLayer With {.Name = "DEM"})
        group.Add(NewLineLayer(ws, "Streams", "Streams"))
        Dim map As IMap = New Map
        map.AddLayer(group)

        Dim found As IWorkspace = New ApUtilsGen().GetWorkSpace(map)
        Assert.NotNull(found)
        ' The workspaces are compared by PathName, since the test needs the same folder, not the
        ' same workspace object.
        Assert.Equal(CType(ws, IWorkspace).PathName, found.PathName)
    End Sub

    <Fact>
    Public Sub GetLayerPath_ARenamedShapefileLayer_GivesTheShapefilesPath()
        Dim ws As IFeatureWorkspace = NewWorkspace()
        ' "Main streams" differs from the file name "Streams", so the path can't come from the
        ' layer's name.
        Dim layer As IFeatureLayer = NewLineLayer(ws, "Streams", "Main streams")

        Dim path As String = New ApUtilsGen().GetLayerPath(CType(layer, ILayer))
        Assert.EndsWith("Streams.shp", path)
        ' File.Exists shows that the result is a full path to a file on disk; the path doubles as
        ' the failure message.
        Assert.True(IO.File.Exists(path), path)
    End Sub

    <Fact>
    Public Sub CreatepTable_AnEntryWithoutWidth_GetsTheDefaultWidthNotThePreviousEntrys()
        Dim ws As IFeatureWorkspace = NewWorkspace()
        ' Each entry reads name, type, width, precision. NAME gives width 35 and CODE leaves its
        ' width empty; both use type 4 and precision 0.
        Dim fields As New List(Of String)(New String() {"NAME,4,35,0", "CODE,4,,0"})

        Dim table As ITable
        ' Seen collects any dialog raised while the watcher is open; it must stay empty through
        ' CreatepTable.
        Using w As New Host.DialogWatcher
            table = New ApUtilsGen().CreatepTable(ws, "Codes", fields)
            Assert.Empty(w.Seen)
        End Using
        Assert.Equal(35, table.Fields.Field(table.FindField("NAME")).Length)
        ' 10 is the width expected for an entry with an empty width; 35 here would mean NAME's
        ' width had been carried over.
        Assert.Equal(10, table.Fields.Field(table.FindField("CODE")).Length)
    End Sub
End Class
