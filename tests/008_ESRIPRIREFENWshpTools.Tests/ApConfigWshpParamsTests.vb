Imports System.Windows.Forms
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework

' Regions Prepro after OK on the layer form, on layers the user picks there.
Public Class ApConfigWshpParamsTests

    ' A new folder with the region grid RegionGrid.asc, the cataloging-unit shapefile CUPolygon (field NAME, no
    ' features) and the table HUCRegionTable.dbf, all put in the map.
    Private Shared Function RegionData() As String
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "reg008_" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(dir)
        IO.File.WriteAllText(IO.Path.Combine(dir, "RegionGrid.asc"), "ncols 2" & vbLf & "nrows 2" & vbLf & "xllcorner 0" & vbLf & "yllcorner 0" & vbLf & "cellsize 1" & vbLf & "NODATA_value -9999" & vbLf & "1 1" & vbLf & "2 2" & vbLf)
        Dim ws As IFeatureWorkspace = CType(New ShapefileWorkspaceFactoryClass().OpenFromFile(dir, 0), IFeatureWorkspace)
        Dim flds As IFieldsEdit = New FieldsClass
        Dim gd As IGeometryDefEdit = New GeometryDefClass
        gd.GeometryType_2 = esriGeometryType.esriGeometryPolygon
        flds.AddField(New FieldClass With {.Name_2 = "Shape", .Type_2 = esriFieldType.esriFieldTypeGeometry, .GeometryDef_2 = gd})
        flds.AddField(New FieldClass With {.Name_2 = "NAME", .Type_2 = esriFieldType.esriFieldTypeString})
        ws.CreateFeatureClass("CUPolygon", flds, Nothing, Nothing, esriFeatureType.esriFTSimple, "Shape", "")
        Dim tflds As IFieldsEdit = New FieldsClass
        For Each f As String In {"HUCOID", "REGIONID"}
            tflds.AddField(New FieldClass With {.Name_2 = f, .Type_2 = esriFieldType.esriFieldTypeInteger})
        Next
        tflds.AddField(New FieldClass With {.Name_2 = "HUCNAME", .Type_2 = esriFieldType.esriFieldTypeString})
        tflds.AddField(New FieldClass With {.Name_2 = "AREAINREGION", .Type_2 = esriFieldType.esriFieldTypeDouble})
        ws.CreateTable("HUCRegionTable", tflds, Nothing, Nothing, "")
        Host.LayerLoader.Add(Host.Session.Application, IO.Path.Combine(dir, "RegionGrid.asc"))
        Host.LayerLoader.Add(Host.Session.Application, IO.Path.Combine(dir, "CUPolygon.shp"))
        Host.LayerLoader.Add(Host.Session.Application, IO.Path.Combine(dir, "HUCRegionTable.dbf"))
        Return dir
    End Function

    ' Clicks the command; the layer form is answered with the layers of the same names and OK.
    Private Shared Function ClickWithLayers(progId As String) As IList(Of Host.DialogWatcher.Dialog)
        Using w As New Host.DialogWatcher
            AddHandler w.DialogSeen, Sub(d)
                                         Dim form As Form = Application.OpenForms.Cast(Of Form)().Last(Function(f) f.Visible AndAlso f.Modal)
                                         If Not TypeOf form Is frmInputs Then Return
                                         For Each c As ComboBox In CType(form, frmInputs).CboInputs
                                             If c.Tag IsNot Nothing AndAlso c.Items.Contains(c.Tag.Name) Then c.SelectedItem = c.Tag.Name
                                         Next
                                         CType(form.Controls.Find("cmdOK", True)(0), Button).PerformClick()
                                     End Sub
            Host.Session.Commands.FindItem(progId).Click()
            Return w.Seen
        End Using
    End Function

    ' With no cataloging unit to process, nothing is written and the run ends as a success (no edit session was
    ' opened, so none is stopped).
    <Fact>
    Public Sub RegionsPrepro_WithNoCatalogingUnit_EndsAsASuccess()
        Host.Session.Start()
        RegionData()
        Dim seen = ClickWithLayers("ESRI.PRIREFEN.WshpTools.CmdRegionsPrepro")
        Assert.Equal("Regions Prepro successfully completed.", seen.Last().Text)
    End Sub

End Class
