' Writes an HTML trace report from values collected in a parameter hashtable, returning 0 on
' success and -1 on failure. The output path comes from OUTPUTFLOWHTMFILE, or is built from a
' timestamped name in a configured or temporary directory. A header block shows the date, network,
' linear reference layer, trace direction, reach code and measure. Next comes one table per layer
' in NHDLAYERS, then one per related or uploaded layer. Each table's rows come from pipe-delimited
' strings stored under a per-layer key, and columns listed in the layer's URLFields configuration
' attribute are rendered as links.
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.System
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Controls
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.EditorExt 
Imports System.Math
Imports Microsoft.Win32
Imports RD = RAS41
Imports System.IO
Imports System.Xml
Imports System.Net
Imports ESRI.PRIREFEN.ApFramework

Imports SDF2XML

Partial Public Class ArcHydroOp

    ''' <summary>
    ''' Declared without an As clause, so the Integer status is returned as Object. htParams must
    ''' not be Nothing: it is read throughout and also gains RDURL and, on failure, RETURNMSG
    ''' entries.
    ''' </summary>
    Public Shared Function MakeHTMLTraceResultPageforStreamstats(ByVal htParams As Hashtable)

        Dim iStatus As Integer
        ' Starts as Nothing so the Catch block can tell whether the file was opened before it
        ' tries to close it.
        Dim sw As TextWriter = Nothing

        Dim sFile As String
        Dim sPDir, sLoc As String
        Dim NewDir As String

        Dim sNHDLayers As String
        Dim sRelatedLayers As String
        Dim slayer As String
        Dim arrLayers As New ArrayList

        Dim sAlias As String
        Dim iDot As Integer
        Dim i As Integer
        Dim iVal As Integer
        Dim aryFields() As String
        Dim it As System.Array
        Dim k As Long
        Dim htFields, htURLFields As Hashtable
        Dim sField1 As String
        Dim s1, s2, s3, s4 As String
        Dim ItemValue() As String
        Dim UploadLayer As String
        Try

            ' An explicit output path wins. Otherwise the directory is OUTFLOWXMLDIR, or the temp
            ' path plus "Reports\", e.g. "C:\Temp\" becomes "C:\Temp\Reports\".
            sFile = ApConfigBasic.HashtableGetString(htParams, "OUTPUTFLOWHTMFILE", "")
            If sFile = "" Then
                NewDir = ApConfigBasic.HashtableGetString(htParams, "OUTFLOWXMLDIR", "")
                If NewDir = "" Then
                    sPDir = "Reports"
                    NewDir = System.IO.Path.GetTempPath()
                    ' sLoc is still unset here, and in VB an unset string equals "". So only the
                    ' temp-directory route gives the name the "Report" part.
                    If sLoc = "" Then sLoc = "Report"
                    NewDir = NewDir & sPDir & "\"
                End If
                ' Without the trailing backslash, "D:\out" plus the file name would fuse into one
                ' path segment.
                If Not NewDir.EndsWith("\") Then NewDir = NewDir & "\"
                ' The directory must exist before FileMode.Create opens the file, or opening would
                ' throw and land in the Catch.
                ApConfigBasic.MakeSureDirExist(NewDir, False)

                ' With the temp directory the name is "NHDAdhocTraceReport_<stamp>.htm". With
                ' OUTFLOWXMLDIR it is "NHDAdhocTrace_<stamp>.htm", because an unset sLoc
                ' concatenates as empty.
                sLoc = "NHDAdhocTrace" & sLoc & "_" & ApConfigBasic.GetDateTimeAsString(DateTime.Now, False, 0, 0, 0, 0, 0, 0, 0) & ".htm"
                sFile = NewDir & sLoc
            End If

            ' Stores the generated file name under RDURL. When OUTPUTFLOWHTMFILE was supplied, no
            ' name was generated, so the stored value is empty.
            ApConfigBasic.HashtableAddValue(htParams, "RDURL", s1 & sLoc, False)

            ' FileMode.Create truncates any existing file of the same name. The writer stays open
            ' until the normal close at the end or the close in the Catch.
            sw = New StreamWriter(New FileStream(sFile, FileMode.Create))
            sw.WriteLine("<!DOCTYPE HTML PUBLIC ""-//W3C//DTD HTML 4.0 Transitional//EN"">")
            sw.WriteLine("<HTML xmlns=""http://www.w3.org/TR/REC-html40/strict.dtd"">")
            sw.WriteLine("<HEAD>")
            ' These cache headers make a browser fetch the report again instead of showing an
            ' older copy with the same name.
            sw.WriteLine("<META HTTP-EQUIV='Pragma' CONTENT='no-cache'>")
            sw.WriteLine("<META HTTP-EQUIV='CACHE-CONTROL' CONTENT='no-cache'>")
            sw.WriteLine("<META HTTP-EQUIV='expires' content='-1'/>")
            sw.WriteLine("<link rel=STYLESHEET type=text/css href=/common/css/ss.css>")
            sw.WriteLine("<script type='application/javascript' src='http://www.velvatec.gov/scripts/analytics/velvatec-analytics.js'></script>")
            sw.WriteLine("<script type='application/javascript' src='/common/js/ga.js'></script>")
            sw.WriteLine("</HEAD>")
            ' NHDLAYERS and RELATEDLAYERS are comma-separated layer lists. UPLOADEDLAYER is
            ' pipe-separated, and only its first segment is used further down.
            sNHDLayers = ApConfigBasic.HashtableGetString(htParams, "NHDLAYERS", "")
            sRelatedLayers = ApConfigBasic.HashtableGetString(htParams, "RELATEDLAYERS", "")
            UploadLayer = ApConfigBasic.HashtableGetString(htParams, "UPLOADEDLAYER", "")

            arrLayers = ApConfigBasic.String2ArrayList(sNHDLayers, ",")
            ' String2ArrayList can yield Nothing, so both layer loops are guarded.
            If Not arrLayers Is Nothing Then
                For Each slayer In arrLayers
                    If slayer = "" Then Continue For
                    Dim arr As Integer()
                    arr = ApConfigBasic.HashtableGetValue(htParams, slayer, Nothing, True)

                    If Not arr Is Nothing Then
                        iVal = arr.Length
                    End If
                Next
            End If
            sw.WriteLine("<body>")
            sw.WriteLine("<h2><span style='font-family:Tahoma;color:black'>Trace Report<o:p></o:p></span></h2>")
            Dim localzone As TimeZone
            localzone = TimeZone.CurrentTimeZone
            Dim standardabbr As String
            ' Picks the daylight or the standard zone name, so the label matches the offset in
            ' effect at report time.
            If localzone.IsDaylightSavingTime(Now) Then
                standardabbr = localzone.DaylightName
            Else
                standardabbr = localzone.StandardName
            End If
            Dim sDateTime As String
            ' Builds weekday and month abbreviations, day, year and short time, then appends
            ' seconds padded to two digits. Second 7 gives Right("07",2) = "07"; second 42 gives
            ' Right("042",2) = "42".
            sDateTime = WeekdayName(Weekday(Now, FirstDayOfWeek.Sunday), True, FirstDayOfWeek.Sunday) & " " & MonthName(Month(Now), True) & " " & Now.Day & " " & Year(Now) & " " & FormatDateTime(Now, DateFormat.ShortTime) & ":" & Strings.Right("0" & Second(Now), 2) & " " & standardabbr

            sw.WriteLine("<p class=MsoNormal><b><span style='font-family:Tahoma;color:black;font-size:10.0pt'>Date: " & sDateTime & "<br></b>")

            Dim lLinearRefCode As String
            Dim lLinearRefLayerName As String
            Dim lMeasure As String
            Dim lTraceDir As String
            Dim lNetworkName As String

            lLinearRefCode = ApConfigBasic.HashtableGetString(htParams, "LinearRefCode", "")
            lMeasure = ApConfigBasic.HashtableGetString(htParams, "Measure", "")
            lNetworkName = ApConfigBasic.HashtableGetString(htParams, "NetworkName", "")
            lLinearRefLayerName = ApConfigBasic.HashtableGetString(htParams, "LinearRefLayerName", "")
            lTraceDir = ApConfigBasic.HashtableGetString(htParams, "TRACEDIR", "")
            ' Codes 1, 2 and 3 become words. Any other value, including empty, is printed as
            ' passed in.
            Select Case lTraceDir
                Case "1"
                    lTraceDir = "Upstream"
                Case "2"
                    lTraceDir = "Downstream"
                Case "3"
                    lTraceDir = "Both"
            End Select
            ' Values are HTML-encoded so names containing < or & cannot break the markup.
            sw.WriteLine("<b>Network: " & WebUtility.HtmlEncode(lNetworkName) & "</b><br>")
            sw.WriteLine("<b>Linear Reference Layer: " & WebUtility.HtmlEncode(lLinearRefLayerName) & "</b><br>")
            sw.WriteLine("<b>Trace direction: " & WebUtility.HtmlEncode(lTraceDir) & "</b><br>")
            ' Reach code and measure lines appear only when a value was supplied.
            If lLinearRefCode <> "" Then
                sw.WriteLine("<b>ReachCode: " & WebUtility.HtmlEncode(lLinearRefCode) & "</b><br>")
            End If
            If lMeasure <> "" Then
                ' Numeric measures are rounded and shown with two decimals and regional grouping,
                ' e.g. 1234.567 becomes "1,234.57" under US settings. Non-numeric text is printed
                ' unchanged.
                If IsNumeric(lMeasure) Then
                    lMeasure = FormatNumber(Round(CDbl(lMeasure), 2), 2)
                End If
                sw.WriteLine("<b>Measure: " & WebUtility.HtmlEncode(lMeasure) & "</b><br>")
            End If
            sw.WriteLine("<p>")


            If Not arrLayers Is Nothing Then

                For Each slayer In arrLayers
                    ' The alias is the text after the last dot, e.g. "gdb.Flowline" becomes
                    ' "Flowline". A name with no dot, or whose only dot is at position 0, is kept
                    ' whole.
                    iDot = slayer.LastIndexOf(".")
                    If iDot > 0 Then
                        sAlias = slayer.Substring(iDot + 1)
                    Else
                        sAlias = slayer
                    End If

                    ' Empty list entries get no table, but still emit the separating paragraph
                    ' further down.
                    If slayer <> "" Then
                        sw.WriteLine("<table border=1 cellspacing=3 cellpadding=0 style='mso-cellspacing:1.5pt;mso-padding-alt:0in 0in 0in 0in'>")


                        ' Both tables are recreated per layer so link settings cannot carry over
                        ' between layers. htFields maps a field name to "prefix,terminator";
                        ' htURLFields maps a column index to that same string.
                        htFields = New Hashtable
                        htURLFields = New Hashtable

                        ' Finds the ReportLayer config node matching the network's TagName and
                        ' this layer's name. If no node is found, htFields stays empty and no
                        ' column in this table becomes a link.
                        Dim xmlReportLayers As XmlNode 'Node
                        'seems 5.3.1 use tagname attribute for Layer instead of name in the 9.3. They are values like 'Gage
                        'have to do this lookup based on layer name?
                        xmlReportLayers = ApConfigWork.apProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName, "GageFlows", ApConfigWork.K_LayersNode _
                                 & "[@TagName='" & lNetworkName & "']/ReportLayers/ReportLayer[@Name='" & slayer & "']", "", "")
                        If Not xmlReportLayers Is Nothing Then
                            If xmlReportLayers.Attributes("URLFields") IsNot Nothing Then

                                sField1 = xmlReportLayers.Attributes("URLFields").InnerText
                                ' URLFields holds ";"-separated entries of
                                ' "field,prefix,terminator", with missing parts filled as "".
                                ' "GAGE,pre,post" stores "pre,post"; "GAGE" alone stores ",". A
                                ' prefix or terminator therefore cannot contain a comma or
                                ' semicolon.
                                aryFields = sField1.Split(";")
                                For Each s1 In aryFields
                                    ItemValue = s1.Split(",")
                                    s2 = ItemValue(0)
                                    If ItemValue.Length > 1 Then
                                        s3 = ItemValue(1)
                                    Else
                                        s3 = ""
                                    End If

                                    If ItemValue.Length > 2 Then
                                        s4 = ItemValue(2)
                                    Else
                                        s4 = ""
                                    End If
                                    ApConfigBasic.HashtableAddValue(htFields, s2, s3 & "," & s4, False)
                                Next
                            End If
                        End If


                        ' Rows are looked up under the trimmed, upper-cased layer name plus
                        ' "Fields", e.g. "Flowline" becomes "FLOWLINEFields". Element 0 is the
                        ' header row and the rest are data rows, all pipe-delimited.
                        aryFields = ApConfigBasic.HashtableGetValue(htParams, Trim(UCase(slayer)) & "Fields", Nothing, True)
                        If Not aryFields Is Nothing Then
                            s1 = aryFields(0)
                            ' The header's column count sets the span of the title row.
                            it = s1.Split("|")

                            sw.WriteLine("<tr>")
                            sw.WriteLine("<td colspan=" & it.Length & ";padding:.75pt .75pt .75pt .75pt'>")
                            sw.WriteLine("<b>")
                            sw.WriteLine(WebUtility.HtmlEncode(sAlias))
                            sw.WriteLine("</b>")
                            sw.WriteLine("</td>")
                            sw.WriteLine("</tr>")

                            ' Row 0 must be processed first: it writes the header cells and
                            ' records which column positions are link columns. The data rows then
                            ' look up those positions by index.
                            For i = 0 To aryFields.Length - 1
                                sw.WriteLine("<tr>")
                                s1 = aryFields(i)
                                it = s1.Split("|")

                                k = 0
                                While k <> it.Length
                                    s1 = it(k)

                                    ' k is advanced before the cell is written, so k - 1 is the
                                    ' current zero-based column index.
                                    k = k + 1

                                    If i = 0 Then
                                        sw.WriteLine("<td>")
                                        sw.WriteLine("<p class=MsoNormal><b><span style='font-size:9.0pt;font-family:Tahoma;")
                                        sw.WriteLine("color:black'>" & "&nbsp;" & WebUtility.HtmlEncode(s1) & "<o:p></o:p></span></b></p>")
                                        sw.WriteLine("</td>")
                                        If htFields.ContainsKey(s1) Then
                                            ' For header "Name|GAGE|Flow" with GAGE configured,
                                            ' column 1 gets "pre,post", so every data cell in
                                            ' column 1 becomes a link.
                                            ApConfigBasic.HashtableAddValue(htURLFields, k - 1, ApConfigBasic.HashtableGetString(htFields, s1, ""), True)
                                        End If

                                    Else

                                        sw.WriteLine("<td valign=top style = 'padding:.75pt .75pt .75pt .75pt'>")
                                        sw.WriteLine("<p class=MsoNormal align=right style='text-align:right'><![if !supportEmptyParas]>" & "&nbsp;" & "<![endif]><span")
                                        ' Columns without link settings show the encoded cell text
                                        ' only.
                                        If Not htURLFields.ContainsKey(k - 1) Then

                                            sw.WriteLine("style='font-size:9.0pt;font-family:Tahoma;color:black'>" & "&nbsp;" & WebUtility.HtmlEncode(s1) & "<o:p></o:p></span></p>")
                                        Else
                                            Dim ss1 As String
                                            Dim sa As System.Array
                                            Dim sTerminator As String
                                            ss1 = ApConfigBasic.HashtableGetString(htURLFields, k - 1, "")
                                            ' The stored value always contains the comma added
                                            ' when htFields was filled, so sa(1) exists. Cell "01
                                            ' A" with "pre,post" yields href "pre01%20Apost",
                                            ' HTML-encoded once more for the attribute.
                                            sa = ss1.Split(",")
                                            s2 = sa(0)
                                            sTerminator = sa(1)

                                            sw.WriteLine("style='font-size:9.0pt;font-family:Tahoma;" _
                                                        & "color:black'>" & "&nbsp;" _
                                                       & "<a href=""" & WebUtility.HtmlEncode(s2 & Uri.EscapeDataString(s1) & sTerminator) & """>" & WebUtility.HtmlEncode(s1) & "</a>" _
                                                       & "<o:p></o:p></span></p>")
                                        End If

                                        sw.WriteLine("</td>")


                                    End If
                                End While
                                sw.WriteLine("</tr>")
                            Next
                        Else
                            'this part is for reach trace
                            sw.WriteLine("<tr>")
                            sw.WriteLine("<td padding:.75pt .75pt .75pt .75pt'>")
                            sw.WriteLine("<b>")
                            sw.WriteLine(WebUtility.HtmlEncode(sAlias))
                            sw.WriteLine("</b>")
                            sw.WriteLine("</td>")
                            sw.WriteLine("</tr>")
                            sw.WriteLine("<tr>")
                            sw.WriteLine("<td valign=top style = 'padding:.75pt .75pt .75pt .75pt'>")
                            sw.WriteLine("<p class=MsoNormal align=right style='text-align:left'><span")

                            Dim sWarning As String
                            ' The warning key is the upper-cased layer name plus "Warning". A
                            ' missing or empty entry compares equal to "" and falls back to the
                            ' default text.
                            sWarning = ApConfigBasic.HashtableGetValue(htParams, Trim(UCase(slayer)) & "Warning", Nothing, True)
                            If sWarning = "" Then
                                sWarning = "No features found."
                            End If

                            sw.WriteLine("style='font-size:9.0pt;font-family:Tahoma;color:black'>" & "&nbsp;" & WebUtility.HtmlEncode(sWarning) & "<o:p></o:p></span></p>")
                            sw.WriteLine("</td>")
                            sw.WriteLine("</tr>")

                        End If
                        ' The table for this layer is closed here; the paragraph written after it
                        ' separates consecutive tables.
                        sw.WriteLine("</table>")
                    End If
                    sw.WriteLine("<p>")
                Next
            End If

            Dim arrRelatedTables As New ArrayList

            'add the feature layers that's uploaded
            If Trim(UploadLayer) <> "" Then
                ' Only the text before the first pipe is used, and it is appended to the related
                ' list, e.g. "A,B" plus "Wells|x" gives "A,B,Wells".
                UploadLayer = Split(UploadLayer, "|")(0)
                If Trim(sRelatedLayers) = "" Then
                    sRelatedLayers = UploadLayer
                Else
                    sRelatedLayers = sRelatedLayers & "," & UploadLayer
                End If
            End If

            arrRelatedTables = ApConfigBasic.String2ArrayList(sRelatedLayers, ",")
            If Not arrRelatedTables Is Nothing Then

                For Each slayer In arrRelatedTables
                    If slayer <> "" Then
                        sw.WriteLine("<table border=1 cellspacing=3 cellpadding=0 style='mso-cellspacing:1.5pt;mso-padding-alt:0in 0in 0in 0in'>")

                        ' For related entries, a ".dbf" suffix in any case keeps the full file
                        ' name as the alias, so "flows.dbf" stays whole, while "db.Gages" becomes
                        ' "Gages".
                        iDot = slayer.LastIndexOf(".")
                        If iDot > 0 Then
                            If UCase(slayer.Substring(iDot + 1)) = "DBF" Then
                                sAlias = slayer
                            Else
                                sAlias = slayer.Substring(iDot + 1)
                            End If
                        Else
                            sAlias = slayer
                        End If
                        ' As with the NHD layers, link settings are reset per table and filled
                        ' from the same ReportLayer configuration path.
                        htFields = New Hashtable
                        htURLFields = New Hashtable

                        Dim xmlReportTables As XmlNode 'Node
                        xmlReportTables = ApConfigWork.apProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName, "GageFlows", ApConfigWork.K_LayersNode _
                                 & "[@TagName='" & lNetworkName & "']/ReportLayers/ReportLayer[@Name='" & slayer & "']", "", "")
                        If Not xmlReportTables Is Nothing Then
                            If xmlReportTables.Attributes("URLFields") IsNot Nothing Then

                                sField1 = xmlReportTables.Attributes("URLFields").InnerText
                                aryFields = sField1.Split(";")
                                For Each s1 In aryFields
                                    ItemValue = s1.Split(",")
                                    s2 = ItemValue(0)
                                    If ItemValue.Length > 1 Then
                                        s3 = ItemValue(1)
                                    Else
                                        s3 = ""
                                    End If

                                    If ItemValue.Length > 2 Then
                                        s4 = ItemValue(2)
                                    Else
                                        s4 = ""
                                    End If
                                    ApConfigBasic.HashtableAddValue(htFields, s2, s3 & "," & s4, False)
                                Next
                            End If
                        End If
                        ' Unlike the NHD layers, rows are stored under the layer name exactly as
                        ' listed, with no "Fields" suffix and no upper-casing.
                        aryFields = ApConfigBasic.HashtableGetValue(htParams, slayer, Nothing, True)
                        If Not aryFields Is Nothing Then
                            s1 = aryFields(0)
                            it = s1.Split("|")

                            sw.WriteLine("<tr>")
                            sw.WriteLine("<td colspan=" & it.Length & ";padding:.75pt .75pt .75pt .75pt'>")
                            sw.WriteLine("<b>")
                            sw.WriteLine(WebUtility.HtmlEncode(sAlias))
                            sw.WriteLine("</b>")
                            sw.WriteLine("</td>")
                            sw.WriteLine("</tr>")

                            For i = 0 To aryFields.Length - 1
                                sw.WriteLine("<tr>")
                                s1 = aryFields(i)
                                it = s1.Split("|")

                                k = 0
                                While k <> it.Length
                                    s1 = it(k)

                                    k = k + 1

                                    ' Same header-first pass as above: header cells record their
                                    ' link column indexes for the data rows below.
                                    If i = 0 Then
                                        sw.WriteLine("<td>")
                                        sw.WriteLine("<p class=MsoNormal><b><span style='font-size:9.0pt;font-family:Tahoma;")
                                        sw.WriteLine("color:black'>" & "&nbsp;" & WebUtility.HtmlEncode(s1) & "<o:p></o:p></span></b></p>")
                                        sw.WriteLine("</td>")

                                        If htFields.ContainsKey(s1) Then
                                            ApConfigBasic.HashtableAddValue(htURLFields, k - 1, ApConfigBasic.HashtableGetString(htFields, s1, ""), True)
                                        End If
                                    Else

                                        sw.WriteLine("<td valign=top style = 'padding:.75pt .75pt .75pt .75pt'>")
                                        sw.WriteLine("<p class=MsoNormal align=right style='text-align:right'><![if !supportEmptyParas]>" & "&nbsp;" & "<![endif]><span")
                                        If Not htURLFields.ContainsKey(k - 1) Then

                                            sw.WriteLine("style='font-size:9.0pt;font-family:Tahoma;color:black'>" & "&nbsp;" & WebUtility.HtmlEncode(s1) & "<o:p></o:p></span></p>")
                                        Else
                                            Dim ss1 As String
                                            Dim sa As System.Array
                                            Dim sTerminator As String
                                            ss1 = ApConfigBasic.HashtableGetString(htURLFields, k - 1, "")
                                            ' Splits the stored "prefix,terminator" pair; the cell
                                            ' value is URL-escaped between them before HTML
                                            ' encoding.
                                            sa = ss1.Split(",")
                                            s2 = sa(0)
                                            sTerminator = sa(1)

                                            sw.WriteLine("style='font-size:9.0pt;font-family:Tahoma;" _
                                                        & "color:black'>" & "&nbsp;" _
                                                       & "<a href=""" & WebUtility.HtmlEncode(s2 & Uri.EscapeDataString(s1) & sTerminator) & """>" & WebUtility.HtmlEncode(s1) & "</a>" _
                                                       & "<o:p></o:p></span></p>")
                                        End If

                                        sw.WriteLine("</td>")


                                    End If
                                End While
                                sw.WriteLine("</tr>")
                            Next
                        Else
                            sw.WriteLine("<tr>")
                            sw.WriteLine("<td padding:.75pt .75pt .75pt .75pt'>")
                            sw.WriteLine("<b>")
                            sw.WriteLine(WebUtility.HtmlEncode(sAlias))
                            sw.WriteLine("</b>")
                            sw.WriteLine("</td>")
                            sw.WriteLine("</tr>")
                            sw.WriteLine("<tr>")
                            sw.WriteLine("<td valign=top style = 'padding:.75pt .75pt .75pt .75pt'>")
                            sw.WriteLine("<p class=MsoNormal align=right style='text-align:left'><span")
                            Dim sWarning As String
                            ' Key is the raw layer name plus "Warning". When that entry is missing
                            ' or empty, "No records found." is shown.
                            sWarning = ApConfigBasic.HashtableGetValue(htParams, slayer & "Warning", Nothing, True)
                            If sWarning = "" Then
                                sWarning = "No records found."
                            End If

                            sw.WriteLine("style='font-size:9.0pt;font-family:Tahoma;color:black'>" & "&nbsp;" & WebUtility.HtmlEncode(sWarning) & "<o:p></o:p></span></p>")
                            sw.WriteLine("</td>")
                            sw.WriteLine("</tr>")
                        End If
                        sw.WriteLine("</table>")
                    End If
                    sw.WriteLine("<p>")
                Next
            End If

            sw.WriteLine("<p class=MsoNormal><span style='color:black'><![if !supportEmptyParas]>" & "&nbsp;" & "<![endif]><o:p></o:p></span></p>")
            sw.WriteLine("</body>")
            sw.WriteLine("</HTML>")
            ' Flush and close happen only on the success path.
            sw.Flush()
            sw.Close()
            iStatus = 0
        Catch ex As Exception
            ' The error is logged, and the message plus stack trace go into RETURNMSG for the
            ' caller. The writer is closed if it was opened, and any partly written file stays on
            ' disk.
            ApConfig.Write2Log("MakeHTMLTraceResultPage error: " & ex.Message, False, -1, True, "", Nothing)
            ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", ex.Message & ", " & ex.StackTrace, False)
            iStatus = -1
            If Not sw Is Nothing Then sw.Close()
        End Try
        ' Returns 0 when the whole page was written and -1 after any exception.
        Return iStatus
    End Function
End Class
