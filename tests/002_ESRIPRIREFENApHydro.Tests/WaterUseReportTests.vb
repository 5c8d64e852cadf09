Imports ESRI.PRIREFEN.ApHydro

' The water-use table of MakeHTMLResultPageForStreamstatsFlows: withdrawals of 1 and discharges of 3 million gallons a
' day in every month of the year.
Public Class WaterUseReportTests
    <Fact>
    Public Sub NetAnnualMean_IsTheDischargeMeanLessTheWithdrawalMean()
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "wur002_" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(dir)
        Dim months As New Text.StringBuilder
        For m As Integer = 1 To 12
            months.AppendFormat("<M{0:00}WDSum>1</M{0:00}WDSum><M{0:00}DCSum>3</M{0:00}DCSum>", m)
        Next
        Dim htParams As New Hashtable From {{"OUTPUTFLOWXMLFILE", IO.Path.Combine(dir, "flows.xml")},
            {"SWUDXML", "<SWUDS><SWUDSSummary><SITESSUMMARY><Year>2010</Year>" & months.ToString() & "</SITESSUMMARY></SWUDSSummary></SWUDS>"}}
        Assert.Equal(0, ArcHydroOp.MakeHTMLResultPageForStreamstatsFlows(htParams))
        Dim html As String = IO.File.ReadAllText(IO.Path.Combine(dir, "flows.htm"))
        Dim net As Text.RegularExpressions.MatchCollection = Text.RegularExpressions.Regex.Matches(html.Substring(html.IndexOf("&nbsp;Net<")), "&nbsp;([-0-9.]*)<o:p>")
        ' Twelve monthly nets of 2, the annual mean, then the annual sum (36 less the 365 withdrawn).
        Assert.Equal({"2", "2", "2", "2", "2", "2", "2", "2", "2", "2", "2", "2", "2", "-329"}, net.Cast(Of Text.RegularExpressions.Match)().Take(14).Select(Function(c) c.Groups(1).Value).ToArray())
    End Sub
End Class
