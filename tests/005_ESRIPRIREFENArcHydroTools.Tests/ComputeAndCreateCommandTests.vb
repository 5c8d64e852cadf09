' Runs Compute Line Parameters on a two-line shapefile after adding, to the loaded configuration,
' a parameter that has no custom operator. The test builds the data and its layer, then edits the
' shared XML configuration in memory. It clicks the command while a dialog watcher answers each
' modal form, and takes the added node out again in Finally. Last, it checks the recorded messages
' and reads back each feature's LENGTH.
Imports System.Windows.Forms
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro

' Compute commands of part 005 on a configuration that offers more than they can compute: as the start runs them,
' with the modal forms answered and the messages recorded by the start's DialogWatcher.
Public Class ComputeAndCreateCommandTests

    ' Compute Line Parameters offered a line parameter whose configuration names no operator (no CUSTOPNAME) before
    ' LENGTH, both selected: that parameter is left out with the command's message, and each line still gets its length.
    <Fact>
    Public Sub ComputeLineParameters_AParameterWithoutOperator_LeavesTheOthersComputed()
        Dim app As IApplication = Host.Session.Start()
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "compute005_" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(dir)
        Host.Session.OpenDocument(IO.Path.Combine(dir, "ah.mxd"))
        Dim ws As IFeatureWorkspace = CType(New ShapefileWorkspaceFactoryClass().OpenFromFile(dir, 0), IFeatureWorkspace)
        ' The lines run (0,0)-(3,4) and (0,0)-(0,2), so their lengths are 5 and 2, which the last
        ' assertion expects.
        Dim fc As IFeatureClass = Shapefile(ws, "Lines", esriGeometryType.esriGeometryPolyline, "NOOP:D LENGTH:D",
                                            {New Object() {New Double() {0, 0, 3, 4}}, New Object() {New Double() {0, 0, 0, 2}}})
        Host.Session.Document.FocusMap.ClearLayers()
        Host.LayerLoader.Add(app, IO.Path.Combine(dir, "Lines.shp"))
        ' The configuration is loaded at most once per process, so initConfig is skipped when an
        ' earlier test has already loaded it.
        If Not ApConfig.XMLLoaded("ArcHydroTools.xml") Then ApConfig.initConfig("ArcHydroTools.xml", True, "Ap", ApConfigBasic.ProgDebugLevel, "")
        Dim params As Xml.XmlNode = ApConfigWork.apProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "LineParams", "ApFields[@TagName='ApFields']", "", "")
        Dim noOperator As Xml.XmlElement = params.OwnerDocument.CreateElement("ApField")
        For Each a As String() In {({"TagName", "NOOP"}), ({"Name", "NOOP"}), ({"Type", "3"}), ({"Desc", "No operator"}), ({"AdditionalParams", "COMPMETHOD=CUSTTYPE"})}
            noOperator.SetAttribute(a(0), a(1))
        Next
        ' Prepending puts NOOP ahead of LENGTH, so the command meets the parameter without an
        ' operator first and must still go on to LENGTH.
        params.PrependChild(noOperator)
        Dim seen As IList(Of Host.DialogWatcher.Dialog)
        Try
            Using w As New Host.DialogWatcher()
                AddHandler w.DialogSeen, Sub(d)
                                             ' Message boxes are left for the watcher to record
                                             ' and close; only modal forms are answered here.
                                             If d.IsMessageBox Then Return
                                             Dim f As Form = Application.OpenForms.Cast(Of Form)().Last(Function(x) x.Visible AndAlso x.Modal)
                                             ' On the parameter form every parameter, NOOP
                                             ' included, is checked before OK.
                                             If f.GetType().Name = "FormSelectParameters" Then CType(f.Controls.Find("chkSelectAll", True)(0), CheckBox).Checked = True
                                             CType(f.Controls.Find("cmdOK", True)(0), Button).PerformClick()
                                         End Sub
                Host.Session.Commands.FindItem("ESRI.PRIREFEN.ArcHydroTools.CmdComputeLineParameter").Click()
                seen = w.Seen
            End Using
        Finally
            ' Because the removal is in Finally, the shared configuration is restored for later
            ' tests even when the command throws.
            params.RemoveChild(noOperator)
        End Try
        ' The dialog texts are joined so that one Contains check finds each message wherever it
        ' appeared.
        Dim texts As String = String.Join(" / ", seen.Select(Function(d) d.ToString()))
        Assert.Contains("Custom operation CUSTOPNAME not defined in the XML for the parameter NOOP", texts)
        Assert.Contains("Compute Line Parameters successfully completed!", texts)
        Dim lengths As New List(Of Double)
        Dim c As IFeatureCursor = fc.Search(Nothing, False)
        Dim feat As IFeature = c.NextFeature()
        While feat IsNot Nothing
            lengths.Add(CDbl(feat.Value(fc.FindField("LENGTH"))))
            feat = c.NextFeature()
        End While
        ' Cursor order: the 3-4 line gives 5 and the vertical line gives 2.
        Assert.Equal({5.0, 2.0}, lengths)
    End Sub

End Class
