' These tests exercise ApXmlMgr on small documents loaded straight into its XMLDoc. They cover
' search with an empty root section, Merge and MergeAll, and GetSectionNode given a separate
' document. Each test builds its own manager, so no state carries over between tests.
Imports ESRI.PRIREFEN.DalroNo

' ApXmlMgr searches the whole document for an empty root section, merges text beside a
' keyless element, keeps a custom key at every level, and creates section levels in the given document.
Public Class ApXmlMgrSearchAndMergeTests

    <Fact>
    Public Sub ApXmlMgr_EmptyRootSection_SearchesTheWholeDocument()
        Dim mgr As New ApXmlMgr
        mgr.XMLDoc.LoadXml("<Config><Layer TagName=""A""/><Layer TagName=""B""/></Config>")
        ' An empty section name makes the search cover the whole document, so the second Layer is
        ' found.
        Dim pNode As Xml.XmlNode = mgr.GetNodeByAttributeValue("", "TagName", "B")
        Assert.NotNull(pNode)
        Assert.Equal("B", pNode.Attributes("TagName").Value)
        ' The lowercase "a" still matches TagName "A" exactly once, so the comparison ignores
        ' case.
        Dim col As Collection = mgr.GetNodesByAttributeValue("", "TagName", "a")
        Assert.NotNull(col)
        Assert.Equal(1, col.Count)
    End Sub

    <Fact>
    Public Sub ApXmlMgr_Merges_TextBesideKeylessElement_AndCustomKeyAtDeeperLevels()
        Dim mgr As New ApXmlMgr
        mgr.XMLDoc.LoadXml("<Config><Layer TagName=""A""><Color/></Layer></Config>")
        Dim incoming As New Xml.XmlDocument
        ' The incoming Layer has only text and no Color child, and after the merge the existing
        ' Color child must still be there.
        incoming.LoadXml("<Config><Layer TagName=""A"">Roads</Layer></Config>")
        mgr.Merge(incoming)
        Assert.NotNull(mgr.XMLDoc.SelectSingleNode("/Config/Layer/Color"))

        Dim target As New Xml.XmlDocument
        target.LoadXml("<Config><Layers><Layer Name=""A"" Color=""red""/><Layer Name=""B"" Color=""red""/></Layers></Config>")
        Dim source As New Xml.XmlDocument
        source.LoadXml("<Config><Layers><Layer Name=""B"" Color=""blue""/></Layers></Config>")
        ' Elements are matched on Name: B's Color becomes blue and A stays as it was.
        mgr.MergeAll(source, target, "Name")
        Assert.Equal("<Config><Layers><Layer Name=""A"" Color=""red"" /><Layer Name=""B"" Color=""blue"" /></Layers></Config>", target.OuterXml)
    End Sub

    <Fact>
    Public Sub ApXmlMgr_GetSectionNode_CreatesMissingLevelsInTheGivenDocument()
        Dim mgr As New ApXmlMgr
        mgr.XMLDoc.LoadXml("<Config/>")
        Dim given As New Xml.XmlDocument
        given.LoadXml("<Config/>")
        ' The missing Layers level is created in the given document, and mgr.XMLDoc stays
        ' unchanged.
        Dim pNode As Xml.XmlNode = mgr.GetSectionNode("Config/Layers", given)
        Assert.Same(given, pNode.OwnerDocument)
        Assert.NotNull(given.SelectSingleNode("/Config/Layers"))
        Assert.Null(mgr.XMLDoc.SelectSingleNode("/Config/Layers"))
    End Sub

End Class
