Imports System.IO
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.PRIREFEN.DalroNo

' A field read back from its XML keeps its width and type, a merge takes in the new elements of
' another document, a found node is saved, and a key set again in another case keeps the keys in step.
Public Class FieldXmlMergeAndKeyTests

    <Fact>
    Public Sub ApField_ReadBackFromItsXml_KeepsItsWidthAndType()
        Dim f As ApField = New ApFields().Create("SITE", ApField.ApFieldMustExist.E_Yes, esriFieldType.esriFieldTypeString, "SiteCode", "", 20)
        Dim doc As New Xml.XmlDocument
        doc.LoadXml(f.ToXMLString())
        Dim pBack As New ApField
        pBack.LoadXMLNode(doc.DocumentElement)
        Assert.Equal(20S, pBack.FieldWidth)
        Assert.Equal(esriFieldType.esriFieldTypeString, pBack.FieldType)
    End Sub

    <Fact>
    Public Sub ApXmlMgr_MergesAnotherDocument_AndSavesAFoundNode()
        Dim mgr As New ApXmlMgr
        mgr.XMLDoc = New Xml.XmlDocument
        mgr.XMLDoc.LoadXml("<Config><Layer TagName=""A"" Color=""red""/></Config>")
        Dim incoming As New Xml.XmlDocument
        incoming.LoadXml("<Config><Layer TagName=""A"" Color=""blue""/><Layer TagName=""B""/></Config>")
        mgr.Merge(incoming)
        Assert.Equal("<Config><Layer TagName=""A"" Color=""blue"" /><Layer TagName=""B"" /></Config>", mgr.XMLDoc.OuterXml)

        Dim sFile As String = Path.Combine(Path.GetTempPath(), "fieldxml_" & Guid.NewGuid().ToString("N") & ".xml")
        Assert.True(mgr.SaveNode2File(sFile, "Config"))
        Assert.Contains("TagName=""B""", File.ReadAllText(sFile))
    End Sub

    <Fact>
    Public Sub dCollection_KeySetAgainInOtherCase_KeepsKeysInStep()
        Dim d As New dCollection
        d.Add("x", "")
        d.Add("1", "Width")
        d.SetValue("2", "WIDTH")
        Assert.Equal(",WIDTH", d.ReturnKeysAsString())
    End Sub

End Class
