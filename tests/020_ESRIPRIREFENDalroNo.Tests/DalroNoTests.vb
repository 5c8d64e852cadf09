' These tests cover the DalroNo helpers one by one: date conversion, time-step parsing, zipping,
' DataItem naming, field building and the XML round trip of ApWebFields. A last test runs the
' generated MapServer SOAP proxy against a local HttpListener. That listener answers one request
' on a background task while the test thread makes the call.
Imports System.IO
Imports System.Net
Imports System.Text
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.PRIREFEN.DalroNo

Public Class DalroNoTests

    Private Shared Function TempDir() As String
        ' The GUID in "N" form gives each call its own folder, so tests never share files.
        Dim dir As String = Path.Combine(Path.GetTempPath(), "dalrono_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    <Fact>
    Public Sub WaterOneFlowDates_AreWrittenAndReadBack()
        ' The time part is dropped: both a Date and month/day/year text give yyyy-MM-dd.
        Assert.Equal("2009-03-05", ApConfigWSAO.ToWaterOneFlowDate(New Date(2009, 3, 5, 14, 30, 0)))
        Assert.Equal("2009-03-05", ApConfigWSAO.ToWaterOneFlowDate("3/5/2009 2:30:00 PM"))
        Assert.Equal("2009-12-31", ApConfigWSAO.ToWaterOneFlowDate("12/31/2009"))
        ' A text that is not month/day/year comes back as it was.
        Assert.Equal("2009-03-05", ApConfigWSAO.ToWaterOneFlowDate("2009-03-05"))
        ' Without the flag, only the date before "T" is kept. With True, the time is kept as well,
        ' joined by a space.
        Assert.Equal("2009-03-05", ApConfigWSAO.FromWaterOneFlowDate("2009-03-05T14:30:00"))
        Assert.Equal("2009-03-05 14:30:00", ApConfigWSAO.FromWaterOneFlowDate("2009-03-05T14:30:00", True))
    End Sub

    <Fact>
    Public Sub StringToTSUnits_SplitsHeadStepAndUnit()
        Dim sHead As String = "", sStep As String = "", sUnit As String = ""
        ' "DV1DAY" splits into the leading letters "DV", the number "1" and the trailing unit
        ' "DAY".
        Assert.True(ApConfigWSAO.StringToTSUnits("DV1DAY", sHead, sStep, sUnit))
        Assert.Equal("DV", sHead)
        Assert.Equal("1", sStep)
        Assert.Equal("DAY", sUnit)
        sHead = "" : sStep = "" : sUnit = ""
        ' When the text starts with a number, as in "0.5H", the letter after it lands in sHead and
        ' sUnit stays empty.
        ApConfigWSAO.StringToTSUnits("0.5H", sHead, sStep, sUnit)
        Assert.Equal("H", sHead)
        Assert.Equal("0.5", sStep)
        Assert.Equal("", sUnit)
    End Sub

    <Fact>
    Public Sub AddToZip_ZipsTheFileBesideIt_AndAMissingFileIsReported()
        Dim dir As String = TempDir()
        File.WriteAllText(Path.Combine(dir, "data.csv"), "a,b" & vbCrLf & "1,2")
        Dim sMsg As String = ""
        ' With True, the CSV is zipped into data.zip under its bare file name, and the original
        ' file is deleted.
        Assert.Equal("data.zip", ApConfigWSAO.AddToZip(dir, "data.csv", True, sMsg))
        Assert.Equal("", sMsg)
        Assert.False(File.Exists(Path.Combine(dir, "data.csv")))
        Using zf As New ICSharpCode.SharpZipLib.Zip.ZipFile(Path.Combine(dir, "data.zip"))
            Dim ze As ICSharpCode.SharpZipLib.Zip.ZipEntry = zf.GetEntry("data.csv")
            Assert.NotNull(ze)
            Using r As New StreamReader(zf.GetInputStream(ze))
                Assert.Equal("a,b" & vbCrLf & "1,2", r.ReadToEnd())
            End Using
        End Using

        ' For a missing file, the input name comes back unchanged, sMsg is filled and no zip is
        ' created.
        Assert.Equal("none.csv", ApConfigWSAO.AddToZip(dir, "none.csv", False, sMsg))
        Assert.NotEqual("", sMsg)
        Assert.False(File.Exists(Path.Combine(dir, "none.zip")))
    End Sub

    <Fact>
    Public Sub DataItem_QualifiesLocationAndVariable()
        ' For a site code, both Location and Variable are prefixed with ServCode.
        Dim di As New DataItem With {.ServCode = "NWISDV", .SiteCode = "01646500", .VarCode = "00060", .LocType = DataItem.LocType_SiteCode}
        Assert.Equal("NWISDV:01646500", di.Location)
        Assert.Equal("NWISDV:00060", di.Variable)
        ' Once Vocabulary is set, it replaces ServCode in Location, and a VarCode that already has
        ' a prefix is kept as given.
        di.Vocabulary = "NWIS"
        di.VarCode = "X:00060"
        Assert.Equal("NWIS:01646500", di.Location)
        Assert.Equal("X:00060", di.Variable)
        ' A latitude/longitude item becomes a WKT point written longitude first: POINT(-97.5
        ' 30.2).
        di.LocType = DataItem.LocType_LatLongPoint
        di.Latitude = "30.2" : di.Longitude = "-97.5"
        Assert.Equal("GEOM:POINT(-97.5 30.2)", di.Location)
    End Sub

    <Fact>
    Public Sub ApFields_CreatedFields_BecomeGeodatabaseFields()
        Dim pApFields As New ApFields
        ' An empty ApFields gives Nothing rather than an empty field set.
        Assert.Null(pApFields.ToIFields())
        Dim f As ApField = pApFields.Create("FROMZ", ApField.ApFieldMustExist.E_Yes, esriFieldType.esriFieldTypeDouble)
        pApFields.Add(f, f.TagName)
        f = pApFields.Create("SITE", ApField.ApFieldMustExist.E_Yes, esriFieldType.esriFieldTypeString, "SiteCode", "", 20)
        pApFields.Add(f, f.TagName)

        ' The double field gets precision 15 and length 8. The string field is found as
        ' "SiteCode", so the fourth argument of Create becomes its geodatabase name, and its
        ' length is 20.
        Dim pFields As IFields = pApFields.ToIFields()
        Assert.Equal(2, pFields.FieldCount)
        Dim pZ As IField = pFields.Field(pFields.FindField("FROMZ"))
        Assert.Equal(esriFieldType.esriFieldTypeDouble, pZ.Type)
        Assert.Equal(15, pZ.Precision)
        Assert.Equal(8, pZ.Length)
        Dim pSite As IField = pFields.Field(pFields.FindField("SiteCode"))
        Assert.Equal(esriFieldType.esriFieldTypeString, pSite.Type)
        Assert.Equal(20, pSite.Length)
    End Sub

    <Fact>
    Public Sub ApWebFields_WritesItsFieldsAndReadsItsOwnSettings()
        Dim pFields As New ApWebFields With {.Name = "Gages", .Desc = "Gage fields"}
        Dim pField As New ApWebField With {.Name = "SITECODE", .FieldAlias = "Site", .FieldOrder = 2}
        pFields.Add(pField.Name, pField)
        Dim sXML As String = pFields.ToXMLString()
        Dim doc As New Xml.XmlDocument
        doc.LoadXml(sXML)
        Assert.Equal("Gages", doc.DocumentElement.Attributes("Name").Value)
        Dim pNode As Xml.XmlNode = doc.SelectSingleNode("ApWebFields/ApWebField")
        Assert.Equal("Site", pNode.Attributes("FieldAlias").Value)
        Assert.Equal("2", pNode.Attributes("FieldOrder").Value)

        Dim pBack As New ApWebFields
        Assert.True(pBack.LoadXMLString(sXML))
        Assert.Equal("Gages", pBack.Name)
        Assert.Equal("Gage fields", pBack.Desc)
        ' Malformed XML makes LoadXMLString return False instead of throwing.
        Assert.False(New ApWebFields().LoadXMLString("<ApWebFields"))
    End Sub

    <Fact>
    Public Sub MapServerProxy_SendsItsSoapRequest_AndReadsTheAnswer()
        Dim listener As New HttpListener
        Dim port As Integer = 0
        ' Ports 18600 to 18700 are tried in turn, and Exit For keeps the first listener that
        ' starts.
        For port = 18600 To 18700
            Try
                listener = New HttpListener
                listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
                listener.Start()
                Exit For
            Catch ex As HttpListenerException
            End Try
        Next
        Dim sRequest As String = Nothing
        ' The server task handles exactly one request. It stores the request body in sRequest and
        ' replies with a fixed SOAP envelope whose Result is 3.
        Dim server As Threading.Tasks.Task = Threading.Tasks.Task.Run(
            Sub()
                Dim ctx As HttpListenerContext = listener.GetContext()
                Using r As New StreamReader(ctx.Request.InputStream)
                    sRequest = r.ReadToEnd()
                End Using
                Dim sAnswer As String = "<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body>" &
                    "<GetMapCountResponse xmlns=""http://www.esri.com/schemas/ArcGIS/9.3""><Result xmlns="""">3</Result></GetMapCountResponse></soap:Body></soap:Envelope>"
                Dim b As Byte() = Encoding.UTF8.GetBytes(sAnswer)
                ctx.Response.ContentType = "text/xml; charset=utf-8"
                ' The length is the count of UTF-8 bytes being written, not the character count of
                ' the answer.
                ctx.Response.ContentLength64 = b.Length
                ctx.Response.OutputStream.Write(b, 0, b.Length)
                ctx.Response.Close()
            End Sub)
        Try
            Dim proxy As New ValdeRo.CUAHSI_NWISDV_MapServer
            proxy.Url = "http://127.0.0.1:" & port & "/arcgis/services/CUAHSI_NWISDV/MapServer"
            proxy.Timeout = 20000
            Assert.Equal(3, proxy.GetMapCount())
            ' Waiting for the task makes sure sRequest has been assigned before it is inspected.
            Assert.True(server.Wait(20000))
            Assert.Contains("<GetMapCount xmlns=""http://www.esri.com/schemas/ArcGIS/9.3""", sRequest)
        Finally
            ' The listener is closed even when an assertion fails, so the port is released.
            listener.Close()
        End Try
    End Sub

End Class
