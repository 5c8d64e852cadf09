' Drives the Regions Prepro command end to end through the host. It builds a temporary folder with
' an empty r.gdb directory, an r.mxd document, a 2 x 1 grid and a CUPolygon shapefile holding one
' named rectangle. It loads both datasets into the cleared focus map and selects the rectangle
' before clicking, because the command works on that selection. A dialog watcher presses OK on the
' input form while the click runs, and afterwards the test reads the output table back from r.gdb.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

' Jobs of 008 whose outputs were declared under names the framework would not create.
Partial Public Class WshpToolsTests

    ' Regions Prepro: OK on its layer form creates the HUCRegionTable output (its fields) in the document's
    ' geodatabase; the zonal statistics of the selected catalog unit then need the Spatial Analyst extension, which is
    ' not available here, and the command says so.
    <Fact>
    Public Sub RegionsPrepro_CreatesTheHUCRegionTable_AndEndsAtTheSpatialAnalyst()
        Host.Session.Start()
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "wshp_" & Guid.NewGuid().ToString("N"))
        ' r.gdb is only a plain directory; it is read back below with the shapefile factory, so
        ' the output table is found there as a dBASE table.
        IO.Directory.CreateDirectory(IO.Path.Combine(dir, "r.gdb"))
        Host.Session.OpenDocument(IO.Path.Combine(dir, "r.mxd"))
        ' Two columns of cellsize 10 cover x 0 to 20 and y 0 to 10, exactly the polygon drawn
        ' below, with region values 1 and 2.
        IO.File.WriteAllText(IO.Path.Combine(dir, "RegionGrid.asc"), "ncols 2" & vbLf & "nrows 1" & vbLf & "xllcorner 0" & vbLf & "yllcorner 0" & vbLf &
                             "cellsize 10" & vbLf & "NODATA_value -9999" & vbLf & "1 2" & vbLf)
        Dim ws As IFeatureWorkspace = CType(New ShapefileWorkspaceFactoryClass().OpenFromFile(dir, 0), IFeatureWorkspace)
        Dim flds As IFieldsEdit = New FieldsClass
        Dim gd As IGeometryDefEdit = New GeometryDefClass
        gd.GeometryType_2 = esriGeometryType.esriGeometryPolygon
        Dim shp As IFieldEdit = New FieldClass
        shp.Name_2 = "Shape" : shp.Type_2 = esriFieldType.esriFieldTypeGeometry : shp.GeometryDef_2 = CType(gd, IGeometryDef)
        flds.AddField(shp)
        Dim nm As IFieldEdit = New FieldClass
        nm.Name_2 = "NAME" : nm.Type_2 = esriFieldType.esriFieldTypeString : nm.Length_2 = 20
        flds.AddField(nm)
        Dim fc As IFeatureClass = ws.CreateFeatureClass("CUPolygon", flds, Nothing, Nothing, esriFeatureType.esriFTSimple, "Shape", "")
        Dim pg As IPointCollection = New PolygonClass
        ' The ring is closed by repeating (0, 0) at the end.
        For Each xy As Double() In {New Double() {0, 0}, New Double() {0, 10}, New Double() {20, 10}, New Double() {20, 0}, New Double() {0, 0}}
            pg.AddPoint(New PointClass With {.X = xy(0), .Y = xy(1)})
        Next
        Dim f As IFeature = fc.CreateFeature()
        f.Shape = CType(pg, IGeometry) : f.Value(fc.FindField("NAME")) = "HUC1" : f.Store()
        ' Clearing the map first leaves only the grid and the polygon layer loaded next for the
        ' command to see.
        Host.Session.Document.FocusMap.ClearLayers()
        Host.LayerLoader.Add(Host.Session.Application, IO.Path.Combine(dir, "RegionGrid.asc"))
        Dim cu As IFeatureLayer = CType(Host.LayerLoader.Add(Host.Session.Application, IO.Path.Combine(dir, "CUPolygon.shp")), IFeatureLayer)
        ' The feature is read again by its OID so that the stored row goes into the layer's
        ' selection.
        CType(cu, IFeatureSelection).Add(fc.GetFeature(f.OID))
        ' The watcher exists before the click because the dialogs appear while Click is still
        ' running; its handler runs for each dialog seen.
        Using w As New Host.DialogWatcher
            AddHandler w.DialogSeen, Sub(d)
                                         ' The last visible modal form is the topmost one; only
                                         ' frmInputs gets OK pressed, so other dialogs, such as
                                         ' the message asserted below, are left unclicked.
                                         Dim form = System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form)().Last(Function(x) x.Visible AndAlso x.Modal)
                                         If TypeOf form Is ESRI.PRIREFEN.ApFramework.frmInputs Then CType(form.Controls.Find("cmdOK", True)(0), System.Windows.Forms.Button).PerformClick()
                                     End Sub
            Host.Session.Commands.FindItem("ESRI.PRIREFEN.WshpTools.CmdRegionsPrepro").Click()
            Assert.Contains("Regions Prepro: The Spatial Analyst extension is not available: no licence for it here.", w.Seen.Select(Function(d) d.ToString()))
        End Using
        ' FindField returns -1 for a missing name, so All holds only when the three fields exist.
        Dim t As ITable = CType(New ShapefileWorkspaceFactoryClass().OpenFromFile(IO.Path.Combine(dir, "r.gdb"), 0), IFeatureWorkspace).OpenTable("HUCRegionTable")
        Assert.True({"HUCOID", "HUCNAME", "REGIONID"}.All(Function(n) t.FindField(n) >= 0))
    End Sub

End Class
