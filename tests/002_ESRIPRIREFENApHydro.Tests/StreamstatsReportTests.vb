Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro

' The reports of a Streamstats trace and of gage flows: the JSON of the traced layers, and the HTML page written
' beside the XML results.
Public Class StreamstatsReportTests

    Private Shared Sub UseProgMgr()
        If ApConfigWork.pApProgMgr Is Nothing Then ApConfigWork.pApProgMgr = New ApProgworkMgr
    End Sub

    ' The trace report of one layer given by its list entry (NHDLAYERS or RELATEDLAYERS) with the rows under its key.
    Private Shared Function TraceReport(listKey As String, name As String, rowsKey As String, rows As String()) As String
        UseProgMgr()
        Dim ht As New Hashtable
        ht(listKey) = name
        ht(rowsKey) = rows
        Return ArcHydroOp.MakeTraceResultStringforStreamstats(ht)
    End Function

    <Fact>
    Public Sub TraceReport_ATracedLayerWithOnlyItsHeaderRow_ClosesNoFeaturesArray()
        Assert.EndsWith("{""layer"":""Flowline"",""fields"":[{""name"":""NAME""},{""name"":""LENGTH""}]}]}",
                        TraceReport("NHDLAYERS", "Flowline", "FLOWLINEFields", {"NAME|LENGTH"}))
    End Sub

    <Fact>
    Public Sub TraceReport_ARelatedTableWithOnlyItsHeaderRow_ClosesNoFeaturesArray()
        Assert.EndsWith("{""layer"":""Gages"",""fields"":[{""name"":""STAID""},{""name"":""NAME""}]}]}",
                        TraceReport("RELATEDLAYERS", "Gages", "Gages", {"STAID|NAME"}))
    End Sub

    <Fact>
    Public Sub GageFlowsPage_ForAnXmlFileInAFolderNamedXml_IsWrittenBesideIt()
        UseProgMgr()
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "gageflows_" & Guid.NewGuid().ToString("N"), "xmlout")
        IO.Directory.CreateDirectory(dir)
        Dim ht As New Hashtable
        ht("OUTPUTFLOWXMLFILE") = IO.Path.Combine(dir, "flows.xml")
        ht("RESULTXMLSTRING") = "<Flows/>"
        Assert.Equal(0, ArcHydroOp.MakeHTMLResultPageForStreamstatsGageFlows(ht))
        Assert.Equal(IO.Path.Combine(dir, "flows.htm"), ht("RDURL"))
        Assert.True(IO.File.Exists(IO.Path.Combine(dir, "flows.htm")))
    End Sub

End Class
