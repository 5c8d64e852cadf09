' Faults of Export to Excel and Transfer Field Values that a run shows.
Partial Public Class ApUtilitiesTests

    ' Unconfigured export of a layer, then a table without a selection: the table's own rows are exported.
    <Fact>
    Public Sub ExportToExcel_ExportsATableAfterALayer()
        ' AddPolygons writes each layer as a shapefile in this folder and adds it to the map, so
        ' "Parcels" holds three squares and "Rows" holds two.
        Dim dir As String = NewFolder()
        Dim app As ESRI.ArcGIS.Framework.IApplication = StartApp(dir)
        AddPolygons(app, dir, "Parcels", "A", "B", "C")
        AddPolygons(app, dir, "Rows", "D", "E")
        Dim map As ESRI.ArcGIS.Carto.IMap = CType(app.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument).FocusMap
        ' The map's layers are copied into a list by index so that the entries below can pick them
        ' out by name.
        Dim lyrs = Enumerable.Range(0, map.LayerCount).Select(Function(i) map.Layer(i)).ToList()
        Dim layers As New ESRI.PRIREFEN.ApFramework.ApLayers
        ' "Parcels" is registered with its map layer.
        layers.Add(New ESRI.PRIREFEN.ApFramework.ApLayer With {.Name = "Parcels", .pLayer = lyrs.First(Function(l) l.Name = "Parcels")}, "Parcels")
        ' "Rows" is registered with only its feature class, cast to ITable, and no layer, so the
        ' export has to take the table branch for it.
        layers.Add(New ESRI.PRIREFEN.ApFramework.ApLayer With {.Name = "Rows", .pTable = CType(CType(lyrs.First(Function(l) l.Name = "Rows"), ESRI.ArcGIS.Carto.IFeatureLayer).FeatureClass, ESRI.ArcGIS.Geodatabase.ITable)}, "Rows")
        ' The watcher records the dialogs shown while it is in use. The last one must report 2
        ' records, which is the row count of "Rows" and not the 3 features of "Parcels".
        Using w As New Host.DialogWatcher()
            ESRI.PRIREFEN.ApUtilities.ApConfigUtils.Export2ExcelSimpleR(layers)
            Assert.StartsWith("2 Recs exported.", w.Seen.Last().Text)
        End Using
    End Sub

    ' Sources "SourceA;NAME;4|SourceB;NAME": SourceA touches the target (relation 4), SourceB, with no relation, takes intersects.
    <Fact>
    Public Sub TransferFieldValues_ASourceWithoutRelationTakesIntersects()
        Dim dir As String = NewFolder()
        Dim app As ESRI.ArcGIS.Framework.IApplication = StartApp(dir)
        ' The target is one square at x 1–11 with an empty NAME. SourceA has an empty square on
        ' the same spot and "from A" in the next square, which shares the edge at x 11. SourceB's
        ' single "from B" square lies exactly on the target.
        AddPolygons(app, dir, "TargetLayer", "")
        AddPolygons(app, dir, "SourceA", "", "from A")
        AddPolygons(app, dir, "SourceB", "from B")
        ' The configuration must be loaded before apProgMgr can return the TransferFieldValues
        ' parameter nodes.
        ESRI.PRIREFEN.ApUtilities.ApConfig.initConfig("ApUtilitiesConfig.xml")
        Dim mgr As ESRI.PRIREFEN.ApFramework.ApProgworkMgr = ESRI.PRIREFEN.ApFramework.ApConfigWork.apProgMgr
        ' This is the first ApLayer element under the function's layers node. Only its in-memory
        ' AdditionalParams attribute is rewritten for this run.
        Dim lyr As System.Xml.XmlElement = CType(mgr.GetFunctionParamNode(ESRI.PRIREFEN.ApUtilities.ApConfig.ConfigNodeName("ApUtilitiesConfig.xml"), "TransferFieldValues", mgr.GetResString(ESRI.PRIREFEN.ApFramework.ApConfigWork.ApKeyConstants.E_LayersNode), "", "").SelectSingleNode("ApLayer"), System.Xml.XmlElement)
        ' The configured value is kept so that the Finally block can put it back for the other
        ' tests that read the same loaded configuration.
        Dim given As String = lyr.GetAttribute("AdditionalParams")
        lyr.SetAttribute("AdditionalParams", "SourceA;NAME;4|SourceB;NAME")
        Try
            ' The callback handles only the layer input form. It selects, in each combo box, the
            ' item named by the box's Tag when that item is present, then presses OK.
            Click(New ESRI.PRIREFEN.ApUtilities.ApTransferFieldValues, app, Sub(form)
                                                      If Not TypeOf form Is ESRI.PRIREFEN.ApFramework.frmInputs Then Return
                                                      For Each c As System.Windows.Forms.ComboBox In CType(form, ESRI.PRIREFEN.ApFramework.frmInputs).CboInputs
                                                          If c.Tag IsNot Nothing AndAlso c.Items.Contains(c.Tag.Name) Then c.SelectedItem = c.Tag.Name
                                                      Next
                                                      CType(form.Controls.Find("cmdOK", True)(0), System.Windows.Forms.Button).PerformClick()
                                                  End Sub)
        Finally
            lyr.SetAttribute("AdditionalParams", given)
        End Try
        ' The target is reopened from the folder so that the assertion reads the value stored in
        ' the shapefile. Feature 0 is its only square.
        Dim fc As ESRI.ArcGIS.Geodatabase.IFeatureClass = CType(New ESRI.ArcGIS.DataSourcesFile.ShapefileWorkspaceFactoryClass().OpenFromFile(dir, 0), ESRI.ArcGIS.Geodatabase.IFeatureWorkspace).OpenFeatureClass("TargetLayer")
        Assert.Equal("from B", CStr(fc.GetFeature(0).Value(fc.FindField("NAME"))))
    End Sub

End Class
