Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro

' The report block of a region on a coordinated reach, as the flow computation calls for it: the drainage area
' parameter (AREATAG) is the one parameter listed, and the last region closes the report.
Public Class CoordReachResultXMLTests
    Public Sub New()
        Assert.NotNull(ApHydroTests.App)
    End Sub

    <Fact>
    Public Sub TheRegionBlock_NamesItsAreaParameter()
        Dim htParams As New Hashtable From {{"AREATAG", "DRNAREA"}, {"DRNAREA", 12.5}, {"LASTREGION", -1}}
        Dim region As New ApLayers
        Dim layer As ApLayer = region.Create("Region1", True)
        layer.Desc = "Upper basin"
        ArcHydroOp.BuildCoordReachResultXML(htParams, "DRNAREA", Nothing, 1, 2, "Region1", layer)

        Dim doc As New Xml.XmlDocument
        doc.LoadXml(CStr(htParams("RESULTXMLSTRING")))
        Dim block As Xml.XmlElement = CType(doc.SelectSingleNode("Streamstats/STREAMFLOWS/STREAMFLOW"), Xml.XmlElement)
        Assert.Equal("REGION1", block.GetAttribute("name"))
        Assert.Equal("DRNAREA", block.GetAttribute("areaparam"))
        Assert.Equal("DRNAREA", CType(htParams("REGIONNSSAREATAG"), Hashtable)("REGION1"))
    End Sub
End Class
