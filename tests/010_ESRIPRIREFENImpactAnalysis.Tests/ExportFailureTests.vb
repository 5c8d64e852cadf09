' The part's export and configuration code on a failing export, run as the host runs the jobs.
Partial Public Class ImpactAnalysisTests

    ' The user edits the sites while exporting; the export of a profile that names two key layers fails (it is
    ' defined around one). The failure is told, and the user's own edit session, which the export never started,
    ' stays open with its edits.
    <Fact>
    Public Sub AHExportData_WhenTheExportFails_LeavesTheUsersEditSessionOpen()
        Dim uid As New ESRI.ArcGIS.esriSystem.UID With {.Value = "ESRI.PRIREFEN.ApFramework.ApProgWorkMgr"}
        Dim exports As Xml.XmlNode = CType(App.FindExtensionByCLSID(uid), ESRI.PRIREFEN.ApFramework.ApProgworkMgr).XMLMgr.GetNodeByName(
            "FrameworkConfig/ArcHydroTools/ProgParams/ApFunctions/ApFunction[@TagName='ExportData']/ApExports", Nothing)
        Dim two As Xml.XmlNode = exports.OwnerDocument.ImportNode(New Xml.XmlDocument With {.InnerXml =
            "<ApExport TagName=""Two""><ApLayers>" &
            "<ApLayer TagName=""Sites"" Name=""Sites"" LayerType=""0"" ShapeType=""1""><ApFields><ApField TagName=""NAME"" Name=""NAME""/></ApFields></ApLayer>" &
            "<ApLayer TagName=""Others"" Name=""Sites"" LayerType=""0"" ShapeType=""1""><ApFields><ApField TagName=""NAME"" Name=""NAME""/></ApFields></ApLayer>" &
            "</ApLayers></ApExport>"}.DocumentElement, True)
        exports.AppendChild(two)
        exports.Attributes("ActiveNode").Value = "Two"
        Dim editor As ESRI.ArcGIS.Editor.IEditor = ESRI.PRIREFEN.ApFramework.ApConfigWork.Editor
        editor.StartEditing(CType(Sites.FeatureClass, ESRI.ArcGIS.Geodatabase.IDataset).Workspace)
        Try
            SelectSites("NAME = 'Beta'")
            Dim seen = Click(New ESRI.PRIREFEN.ImpactAnalysis.AHExportData, AddressOf PressOK)
            Assert.Contains(seen, Function(d) d.Title = "Export Data" AndAlso d.Text.Contains("Exception"))
            Assert.Equal(ESRI.ArcGIS.Editor.esriEditState.esriStateEditing, editor.EditState)
        Finally
            editor.StopEditing(False)
            exports.RemoveChild(two)
            exports.Attributes("ActiveNode").Value = "Sites"
        End Try
    End Sub
End Class
