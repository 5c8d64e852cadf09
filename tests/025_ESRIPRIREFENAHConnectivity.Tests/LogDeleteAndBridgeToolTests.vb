' The log of Edge Junction Connectivity, the edit session of the HEP Editor's Delete and leaving the bridge tool.
Partial Public Class AHConnectivityTests

    ' A normal run (no edge end on two junctions) closes its log, so the log holds its heading lines.
    <Fact>
    Public Sub EdgeJunctionConnectivity_WritesItsLogOnANormalRun()
        Connectivity("HydroEdge")
        Dim log As String = New IO.DirectoryInfo(IO.Path.GetTempPath()).GetFiles("EdgeJnConnectivity*.log").OrderBy(Function(f) f.LastWriteTimeUtc).Last().FullName
        Using s As New IO.FileStream(log, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite), r As New IO.StreamReader(s)
            Assert.StartsWith("Edge Junction Connectivity", r.ReadToEnd())
        End Using
    End Sub

    ' Delete with every tick of the HEP Editor cleared deletes nothing and leaves no edit session open on the layer.
    <Fact>
    Public Sub DeleteHep_WithNoTickDeletesNothingAndLeavesNoEditSession()
        Host.Session.Start()
        Dim dir As String = Folder()
        Dim fc As ESRI.ArcGIS.Geodatabase.IFeatureClass = Shapefile(dir, "HEP_LINE", 3, "HYDROCODE:4", "SUBELEMENTID:1")
        Dim feat As ESRI.ArcGIS.Geodatabase.IFeature = fc.CreateFeature()
        feat.Shape = Line(1) : feat.Value(fc.FindField("HYDROCODE")) = "HEP1" : feat.Store()
        Dim layer As ESRI.ArcGIS.Carto.IFeatureLayer = CType(Host.LayerLoader.Add(Host.Session.Application, IO.Path.Combine(dir, "HEP_LINE.shp")), ESRI.ArcGIS.Carto.IFeatureLayer)
        Dim editor As ESRI.PRIREFEN.AHConnectivity.frmDeleteHEPs = CType(Host.Session.DockableWindows.Single(Function(d) d.Type Is GetType(ESRI.PRIREFEN.AHConnectivity.DeleteHEPWin)).UserData, ESRI.PRIREFEN.AHConnectivity.frmDeleteHEPs)
        Using w As Host.DialogWatcher = AcceptingTheLayerForm()
            Host.Session.Commands.FindItem(P & "HEPLayersList").Click()
            CType(layer, ESRI.ArcGIS.Carto.IFeatureSelection).SelectFeatures(Nothing, ESRI.ArcGIS.Carto.esriSelectionResultEnum.esriSelectionResultNew, False)
            Host.Session.Commands.FindItem(P & "DeleteHEP").Click()
        End Using
        Dim grid As System.Windows.Forms.DataGridView = CType(editor.Controls.Find("DataGridViewSelLayer", True).Single(), System.Windows.Forms.DataGridView)
        grid.Rows(0).Cells(0).Value = 0
        CType(editor.Controls.Find("btnDelete", True).Single(), System.Windows.Forms.Button).PerformClick()
        Assert.Equal(1, fc.FeatureCount(Nothing))
        Assert.False(CType(CType(layer.FeatureClass, ESRI.ArcGIS.Geodatabase.IDataset).Workspace, ESRI.ArcGIS.Geodatabase.IWorkspaceEdit).IsBeingEdited())
    End Sub

    ' Leaving the bridge tool with two pending deck points: Yes to the question deletes them and lets the tool go.
    <Fact>
    Public Sub CreateHepBridge_LeftWithPendingPoints_DeletesThemAndDeactivates()
        Host.Session.Start()
        ESRI.PRIREFEN.AHConnectivity.ApConfigLANVANEX.FRM_HEPLIST = Nothing
        Dim dir As String = Folder()
        Dim gdb As String = IO.Path.Combine(dir, "hep.gdb")
        IO.Directory.CreateDirectory(gdb)
        IO.File.WriteAllText(IO.Path.Combine(dir, "RawDEM.asc"), "ncols 1" & vbLf & "nrows 1" & vbLf & "xllcorner 0" & vbLf & "yllcorner 0" & vbLf & "cellsize 20" & vbLf & "NODATA_value -9999" & vbLf & "3" & vbLf)
        Dim hep As ESRI.ArcGIS.Geodatabase.IFeatureClass = Shapefile(gdb, "HYDRAULIC_ELEMENT_POINT", 1, "HYDROCODE:4", "SUBELEMENT_TYPE:1", "POINT_TYPE_DESC:4", "SUBELEMENT_INDEX_CNT:1", "ELEMENTZ:3", "SUBELEMENTID:1")
        Dim subtypes As ESRI.ArcGIS.Geodatabase.ISubtypes = CType(hep, ESRI.ArcGIS.Geodatabase.ISubtypes)
        subtypes.SubtypeFieldName = "SUBELEMENT_TYPE"
        subtypes.AddSubtype(1, "WEIR") : subtypes.AddSubtype(3, "BRIDGE DECK") : subtypes.DefaultSubtypeCode = 1
        Dim junctions As ESRI.ArcGIS.Geodatabase.IFeatureClass = Shapefile(gdb, "HydroJunction", 1, "HYDROID:1", "HYDROCODE:4")
        Dim j As ESRI.ArcGIS.Geodatabase.IFeature = junctions.CreateFeature()
        j.Shape = New ESRI.ArcGIS.Geometry.PointClass With {.X = 10, .Y = 10} : j.Value(junctions.FindField("HYDROCODE")) = "J1" : j.Store()
        For Each f As String In {IO.Path.Combine(dir, "RawDEM.asc"), IO.Path.Combine(gdb, "HydroJunction.shp"), IO.Path.Combine(gdb, "HYDRAULIC_ELEMENT_POINT.shp")}
            Dim layer As ESRI.ArcGIS.Carto.ILayer = Host.LayerLoader.Add(Host.Session.Application, f)
            If layer.Name = "HydroJunction" Then CType(layer, ESRI.ArcGIS.Carto.IFeatureSelection).SelectFeatures(Nothing, ESRI.ArcGIS.Carto.esriSelectionResultEnum.esriSelectionResultNew, False)
        Next
        Dim bounds As New ESRI.ArcGIS.Geometry.EnvelopeClass
        bounds.PutCoords(0, 0, 20, 20)
        CType(Host.Session.Application, ESRI.ArcGIS.ArcMapUI.IMxApplication).Display.FocusScreen.DisplayTransformation.VisibleBounds = bounds
        Using w As Host.DialogWatcher = AcceptingTheLayerForm()
            Host.Session.Commands.FindItem(P & "HEPList").Click()
            Combo(ESRI.PRIREFEN.AHConnectivity.ApConfigLANVANEX.FRM_HEPLIST, "cboHEP").SelectedItem = "BRIDGE DECK"
            Host.Session.Commands.FindItem(P & "CreateHEPBridge").Click()
            Dim tool As ESRI.ArcGIS.SystemUI.ITool = CType(Host.Session.Commands.FindItem(P & "CreateHEPBridge").Command, ESRI.ArcGIS.SystemUI.ITool)
            tool.OnMouseDown(1, 0, 200, 450)
            tool.OnMouseDown(1, 0, 600, 450)
            Assert.Equal(2, hep.FeatureCount(Nothing))
            Assert.True(tool.Deactivate())
        End Using
        Assert.Equal(0, hep.FeatureCount(Nothing))
    End Sub

End Class
