' The XML exchange jobs of 004 (Export to XML, Transform XML) run as the host's geoprocessor runs them on small files
' each test makes.
Public Class ExchangeAndTransferTests

    ' Transform XML with a stylesheet that does not exist reports the missing file as an error and fails: the run
    ' does not end as a success that wrote nothing.
    <Fact>
    Public Sub TransformXML_WithAMissingStylesheet_FailsWithTheMissingFile()
        Host.Session.Start()
        Dim dir As String = ConfigurationTests.Data()
        IO.File.WriteAllText(IO.Path.Combine(dir, "in.xml"), "<a/>")
        Dim lines As List(Of String) = ConfigurationTests.Run("TransformXML", dir, "{0}\in.xml", "{0}\t.xsl", "{0}\out.txt")
        Assert.Contains(lines, Function(l) l.StartsWith("ERROR 2: ") AndAlso l.EndsWith("t.xsl does not exist!"))
        Assert.Equal("Failed to execute (TransformXML).", lines.Last())
        Assert.False(IO.File.Exists(IO.Path.Combine(dir, "out.txt")))
    End Sub

    ' Export to XML with a control file that does not exist reports the missing file as an error and fails.
    <Fact>
    Public Sub ExportToXML_WithAMissingControlFile_FailsWithTheMissingFile()
        Host.Session.Start()
        Dim dir As String = ConfigurationTests.Data()
        Dim lines As List(Of String) = ConfigurationTests.Run("ExportToXML", dir, "#", "{0}\ctl.xml", "{0}\exp.xml")
        Assert.Contains(lines, Function(l) l.StartsWith("ERROR 2: ") AndAlso l.EndsWith("ctl.xml does not exist!"))
        Assert.Equal("Failed to execute (ExportToXML).", lines.Last())
    End Sub
End Class
