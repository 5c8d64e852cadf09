Imports System.Windows.Forms
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SystemUI

' Assign Related Identifier by map clicks: the click finds features within the document's search
' tolerance (3 pixels of the map's display), and the tool's selection takes one feature.
Public Class AssignRelatedIdentifierTests

    ' Drainage points 601 and 602 lie one map unit apart (10 pixels); a click on 602, then a right click on catchment
    ' 202 and its menu's command: 202 takes 602.
    <Fact>
    Public Sub AssignRelatedIdentifier_AClickOnAPointRelatesThatPointToTheCatchment()
        Dim app As ESRI.ArcGIS.Framework.IApplication = Host.Session.Start()
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "assignrelated_" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(dir)
        Host.Session.OpenDocument(IO.Path.Combine(dir, "ah.mxd"))
        Dim ws As IFeatureWorkspace = CType(New ESRI.ArcGIS.DataSourcesFile.ShapefileWorkspaceFactoryClass().OpenFromFile(dir, 0), IFeatureWorkspace)
        Shapefile(ws, "DrainagePoint", esriGeometryType.esriGeometryPoint, "HydroID:I",
                  {New Object() {New Double() {30, 31}, 601}, New Object() {New Double() {31, 31}, 602}, New Object() {New Double() {30, 1}, 603}})
        Dim cats = Shapefile(ws, "Catchment", esriGeometryType.esriGeometryPolygon, "HydroID:I DrainID:I",
                             {New Object() {New Double() {0, 30, 0, 60, 30, 60, 30, 30, 0, 30}, 201, 0}, New Object() {New Double() {30, 30, 30, 60, 60, 60, 60, 30, 30, 30}, 202, 0},
                              New Object() {New Double() {0, 0, 0, 30, 60, 30, 60, 0, 0, 0}, 203, 0}})
        For Each n As String In {"DrainagePoint", "Catchment"}
            Host.LayerLoader.Add(app, IO.Path.Combine(dir, n & ".shp"))
        Next
        ' The view shows x 0..80, y 0..60 on its 800 x 600 pixels.
        Dim env As New Envelope
        env.PutCoords(0, 0, 80, 60)
        CType(Host.Session.Document.FocusMap, ESRI.ArcGIS.Carto.IActiveView).ScreenDisplay.DisplayTransformation.VisibleBounds = env
        Using w As New Host.DialogWatcher()
            AddHandler w.DialogSeen, Sub(d)
                                         Dim f As Form = Application.OpenForms.Cast(Of Form)().Last(Function(x) x.Visible AndAlso x.Modal)
                                         If f.GetType().Name <> "FormAssignRelatedIdentifier" Then Return
                                         For Each pick As String() In {({"cboApInput1", "DrainagePoint"}), ({"cboSourceField", "HydroID"}), ({"cboApInput2", "Catchment"}), ({"cboTargetField", "DrainID"})}
                                             CType(f.Controls.Find(pick(0), True)(0), ComboBox).SelectedItem = pick(1)
                                         Next
                                         CType(f.Controls.Find("cmdOK", True)(0), Button).PerformClick()
                                     End Sub
            Dim item = Host.Session.Commands.FindItem("ESRI.PRIREFEN.ArcHydroTools.ToolAssignRelatedIdentifier")
            item.Click()
            Dim tool As ITool = CType(item.Command, ITool)
            tool.OnMouseDown(1, 0, 310, 290)
            tool.OnMouseUp(1, 0, 310, 290)
            Assert.True(tool.OnContextMenu(450, 150))
            Host.Session.Commands.FindItem("ESRI.PRIREFEN.ArcHydroTools.CmdAssignRelatedIdentifier").Click()
            ' Another tool taken, as the host then deactivates this one (it drops the features it keeps).
            tool.Deactivate()
        End Using
        Dim drain As New Dictionary(Of Integer, Integer)
        Dim c As IFeatureCursor = cats.Search(Nothing, False)
        Dim feat As IFeature = c.NextFeature()
        While feat IsNot Nothing
            drain(CInt(feat.Value(cats.FindField("HydroID")))) = CInt(feat.Value(cats.FindField("DrainID")))
            feat = c.NextFeature()
        End While
        Assert.Equal(602, drain(202))
    End Sub

End Class
