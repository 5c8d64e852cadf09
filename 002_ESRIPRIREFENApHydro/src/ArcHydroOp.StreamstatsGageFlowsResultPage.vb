' Builds an HTML report of flow estimates at a user-selected stream site and writes it to disk,
' optionally saving a result XML file beside it. A single shared function reads every input from
' the parameter hashtable: output paths, location, reach and area details, two gage tables,
' per-direction drainage-area ratio tables, a weighted-flow table and land-cover warning
' thresholds. It writes each section to one text writer in a fixed order, with the page header
' first and the closing tags last. Each table arrives as a String array whose element 0 is a
' pipe-delimited header row and whose later elements are pipe-delimited data rows. The final
' report path goes back into the same hashtable under RDURL. On any exception the function returns
' -1 and stores the error text under RETURNMSG.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.PRIREFEN.ApFramework.ApBatchTool
Imports ESRI.PRIREFEN.ApFramework
Imports System.IO

Partial Public Class ArcHydroOp

#Region " 4.7 Create HTML file for disaply "
    ''' <summary>
    ''' Returns 0 when the page is written and -1 when any step throws. htParams is both input and
    ''' output: the caller reads the report path from RDURL afterwards and any error text from
    ''' RETURNMSG.
    ''' </summary>
    Public Shared Function MakeHTMLResultPageForStreamstatsGageFlows(ByRef htParams As Hashtable) As Integer
        Dim drainageArea As String = ""
        Dim arrValue As String()
        Dim UpstreamDownstream As String
        Dim writer As TextWriter = Nothing
        Try
            ' Both explicit output paths are optional. An explicit HTML path overrides any derived
            ' HTML name, while the XML path decides whether names are generated or derived.
            Dim outHTMLFile As String = ApConfigBasic.HashtableGetString(htParams, "OUTPUTFLOWHTMFILE", "")
            Dim outputXMLFile As String = ApConfigBasic.HashtableGetString(htParams, "OUTPUTFLOWXMLFILE", "")

            Dim htmlFile As String
            Dim outPath As String
            Dim outFileName As String
            Dim resultName As String
            ' With no XML path given, a fresh file name is built in the configured or temp
            ' directory, and the XML name is then taken from it so that both files share one base
            ' name.
            If outputXMLFile = "" Then
                outPath = ApConfigBasic.HashtableGetString(htParams, "OUTFLOWXMLDIR", "")
                If outPath = "" Then
                    'use a temp directory for output
                    Dim reportFolder As String = "Reports"
                    ' The temp directory returned by GetTempPath ends with a separator, so
                    ' appending the folder name and a backslash gives a Reports subfolder under
                    ' it.
                    outPath = System.IO.Path.GetTempPath
                    If resultName = "" Then resultName = "Report"
                    outPath = outPath & reportFolder & "\"
                End If

                ' Guarantees a trailing backslash so the file name can be concatenated directly,
                ' for example a configured directory C:\Out becomes C:\Out\.
                If Not outPath.EndsWith("\") Then
                    outPath = outPath & "\"
                End If
                Dim bPathCreated As Boolean
                ' Creates the output folder if needed before the FileStream below opens a file
                ' inside it.
                ApConfigBasic.MakeSureDirExist(outPath, bPathCreated)

                Dim drainageID As String = ApConfigBasic.HashtableGetString(htParams, "DRAINID", "")
                ' The name joins a fixed prefix, the result name, the DRAINID value and a
                ' timestamp string. For example, with no directory configured and DRAINID 12, it
                ' is StreamgageFlowsReport12_ followed by the timestamp and .htm. The timestamp
                ' keeps repeated runs from reusing a name.
                outFileName = "StreamgageFlows" & resultName & drainageID & "_" & ApConfigBasic.GetDateTimeAsString(DateTime.Now, False, 0, 0, 0, 0, 0, 0, 0) & ".htm"
                htmlFile = outPath & outFileName

                outputXMLFile = System.Text.RegularExpressions.Regex.Replace(htmlFile, "\.htm$", ".xml", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            Else
                ' When the caller supplies the XML path, the HTML path is that path with a
                ' trailing .xml (any case) replaced by .htm.
                htmlFile = System.Text.RegularExpressions.Regex.Replace(outputXMLFile, "\.xml$", ".htm", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            End If
            ' An explicit OUTPUTFLOWHTMFILE wins over the derived HTML name but leaves
            ' outputXMLFile unchanged, so the two files can then have different base names.
            If Not outHTMLFile = "" Then htmlFile = outHTMLFile

            ' The path is published before any writing starts, so RDURL is already set even if a
            ' later step throws.
            ApConfigBasic.HashtableAddValue(htParams, "RDURL", htmlFile, False)

            ' FileMode.Create truncates an existing file of the same name rather than appending to
            ' it.
            writer = New StreamWriter(New FileStream(htmlFile, FileMode.Create))

            ' When a result XML string is present, it is parsed and saved to outputXMLFile.
            ' Malformed XML throws here and goes to the Catch block, which leaves the just-created
            ' HTML file empty.
            Dim xmlString As String = ApConfigBasic.HashtableGetValue(htParams, "RESULTXMLSTRING", Nothing, True)
            If xmlString <> "" Then
                Dim xmlDoc As System.Xml.XmlDocument
                xmlDoc = New System.Xml.XmlDocument
                xmlDoc.LoadXml(xmlString)
                xmlDoc.Save(outputXMLFile)
            End If

            ' Html entetes for matching the rest of site
            writer.WriteLine("<!DOCTYPE HTML PUBLIC ""-//W3C//DTD HTML 4.0 Transitional//EN"">")
            writer.WriteLine("<HTML xmlns=""http://www.w3.org/TR/REC-html40/strict.dtd"">")
            writer.WriteLine("<HEAD>")
            writer.WriteLine("<META HTTP-EQUIV='Pragma' CONTENT='no-cache'>")
            writer.WriteLine("<META HTTP-EQUIV='CACHE-CONTROL' CONTENT='no-cache'>")
            writer.WriteLine("<META HTTP-EQUIV='expires' content='-1'/>")
            ' These stylesheet and script references are root-relative, so they resolve only when
            ' the page is served from the hosting web site.
            writer.WriteLine("<link rel=STYLESHEET type=text/css href=/common/css/ss.css>")
            writer.WriteLine("<script type='application/javascript' src='http://www.agency.example/scripts/analytics/site-analytics.js'></script>")
            writer.WriteLine("<script type='application/javascript' src='/common/js/ga.js'></script>")
            writer.WriteLine("</HEAD>")

            Dim stationName As String
            stationName = ApConfigBasic.HashtableGetString(htParams, "HASOUTPUT", "")

            writer.WriteLine("<body>")

            ' Report Heading
            writer.WriteLine("<h2><span style='font-family:Tahoma;color:black'>Flow Estimates Based on Flows at Nearby Streamgaging Stations<o:p></o:p></span></h2>")

            Dim strTimeZone As String
            ' Chooses the daylight or standard zone name by whether daylight saving time is in
            ' effect at this moment, so the label matches the printed time.
            Dim tzCurrent As TimeZone = TimeZone.CurrentTimeZone
            If tzCurrent.IsDaylightSavingTime(Now) Then
                strTimeZone = tzCurrent.DaylightName
            Else
                strTimeZone = tzCurrent.StandardName
            End If
            Dim dateResult As String
            ' Builds the stamp from an abbreviated weekday and month, the day, the year and the
            ' short time, which has no seconds. The seconds are appended after a colon and padded
            ' through Right("0" & s, 2), so 7 seconds prints as 07.
            dateResult = WeekdayName(Weekday(Now), True, FirstDayOfWeek.Sunday) & " " & MonthName(Month(Now), True) & " " & CStr(Now.Day) & " " & CStr(Year(Now)) & " " & FormatDateTime(Now, DateFormat.ShortTime) & ":" & Microsoft.VisualBasic.Right("0" & CStr(Second(Now)), 2) & " " & strTimeZone
            ' The bold span opened here stays open across the site details below and is closed
            ' only by the tags written after the delineation-warning check near the end.
            writer.WriteLine("<p class=MsoNormal><b><span style='font-family:Tahoma;color:black;font-size:10.0pt'>Date: " & dateResult & "<br>")

            Dim watershedArea As String = ""
            Dim reachCode As String = ApConfigBasic.HashtableGetString(htParams, "LinearRefCode", "")
            ' LinearRefCode is preferred, and REACHCODE is used only when LinearRefCode is empty.
            If reachCode = "" Then reachCode = ApConfigBasic.HashtableGetString(htParams, "REACHCODE", "")
            Dim measure As String = ApConfigBasic.HashtableGetString(htParams, "Measure", "")
            Dim networkName As String = ApConfigBasic.HashtableGetString(htParams, "NetworkName", "")
            Dim layerName As String = ApConfigBasic.HashtableGetString(htParams, "LinearRefLayerName", "")
            Dim lat As String, longi As String

            Dim strField As String
            Dim arrStr() As String

            ' LATLONGTYPE maps a point label to a "lat|long" string, and each entry produces one
            ' latitude line and one longitude line. Hashtable key order is not defined, so the
            ' order of labels on the page can vary.
            Dim htValues As Hashtable = CType(ApConfigBasic.HashtableGetValue(htParams, "LATLONGTYPE", Nothing, True), Hashtable)
            ' These degree, minute and second parts are set only when the matching coordinate text
            ' is numeric, so the conversion calls below are the only place they change.
            Dim degLat, minuteLat, secondLat As Integer
            Dim degLong, minuteLong, secondLong As Integer

            arrStr = Nothing
            If Not htValues Is Nothing Then
                For Each strkey As String In htValues.Keys
                    strField = ApConfigBasic.HashtableGetString(htValues, strkey, "") ' lat|long
                    If strField <> "" Then
                        arrStr = strField.Split("|"c)
                        ' Entries that do not split into exactly two parts are skipped without
                        ' output.
                        If arrStr Is Nothing OrElse arrStr.Length <> 2 Then
                        Else
                            lat = arrStr(0)
                            longi = arrStr(1)
                            If IsNumeric(lat) Then
                                Dim dDegrees As Double = CType(lat, Double)
                                ' The three integer arguments receive the parts that the output
                                ' line prints in parentheses after the decimal value.
                                ApHydroConfig.ConvertDecimalDegreesToDegMinSec(dDegrees, degLat, minuteLat, secondLat)
                                lat = dDegrees
                            End If
                            If IsNumeric(longi) Then
                                Dim dDegrees As Double = CType(longi, Double)
                                ApHydroConfig.ConvertDecimalDegreesToDegMinSec(dDegrees, degLong, minuteLong, secondLong)
                                longi = dDegrees
                            End If
                            If IsNumeric(lat) Then
                                ' Rounds to four decimals and formats with FormatNumber, for
                                ' example 38.123456 becomes 38.1235. Text that is not numeric is
                                ' printed as given.
                                lat = FormatNumber(Math.Round(CType(lat, Double), 4), 4)
                            End If
                            If IsNumeric(longi) Then
                                longi = FormatNumber(Math.Round(CType(longi, Double), 4), 4)
                            End If
                            ' The label and value are HTML-encoded. Minutes and seconds are
                            ' zero-padded to two digits with Format "00", so a line reads like
                            ' "Site Latitude: 38.1235 (38 07 24)".
                            writer.WriteLine(System.Net.WebUtility.HtmlEncode(strkey) & " Latitude: " & System.Net.WebUtility.HtmlEncode(lat) & " (" & degLat & " " & Microsoft.VisualBasic.Format(minuteLat, "00") & " " & Microsoft.VisualBasic.Format(secondLat, "00") & ")<br>")
                            writer.WriteLine(System.Net.WebUtility.HtmlEncode(strkey) & " Longitude: " & System.Net.WebUtility.HtmlEncode(longi) & " (" & degLong & " " & Microsoft.VisualBasic.Format(minuteLong, "00") & " " & Microsoft.VisualBasic.Format(secondLong, "00") & ")<br>")
                        End If
                    End If
                Next
            End If

            ' Missing reach code and measure are shown as N/A instead of an empty value.
            If reachCode = "" Then reachCode = "N/A"
            writer.WriteLine("<b>ReachCode</b>: " & System.Net.WebUtility.HtmlEncode(reachCode) & "<br>")
            If measure <> "" Then
                If IsNumeric(measure) Then
                    ' The measure is rounded to two decimals, so 45.678 prints as 45.68.
                    measure = FormatNumber(Math.Round(CType(measure, Double), 2), 2)
                End If
            Else
                measure = "N/A"
            End If
            writer.WriteLine("<b>Measure</b>: " & System.Net.WebUtility.HtmlEncode(measure) & "<br>")

            Dim areaTag As String
            ' AREATAG is an indirection: its value is the name of another key. If AREATAG holds K,
            ' the area is read from htParams(K). A blank tag leaves the area empty.
            areaTag = ApConfigBasic.HashtableGetString(htParams, "AREATAG", "")
            If Trim(areaTag) <> "" Then
                watershedArea = ApConfigBasic.HashtableGetString(htParams, areaTag, "")
            End If
            writer.WriteLine("<b>User-Selected Site Watershed Area, in square miles:</b> " & System.Net.WebUtility.HtmlEncode(watershedArea) & "<br>")

            Dim strRegulatedStation As String
            ' CBool of a missing value (Nothing) is False, so an absent flag prints No.
            If CBool(ApConfigBasic.HashtableGetValue(htParams, "UseRegulatedStation", Nothing, True)) Then
                strRegulatedStation = "Yes"
            Else
                strRegulatedStation = "No"
            End If
            writer.WriteLine("<b>Use Regulated Station:</b> " & strRegulatedStation & "<br>")

            writer.WriteLine("<P>")
            ' The optional LABELMSG text is shown as an encoded warning between the two paragraph
            ' breaks.
            Dim labelMsg As String = ApConfigBasic.HashtableGetString(htParams, "LABELMSG", "")
            If labelMsg <> "" Then
                writer.WriteLine("<b>Warning:</b><br>" & System.Net.WebUtility.HtmlEncode(labelMsg) & "<br>")
            End If
            writer.WriteLine("<P>")

            Dim arrStreamgages As New ArrayList
            ' Two passes are made, one per label. Each label is used as the ReportLayer name in
            ' the configuration and also as the htParams key of that gage table.
            arrStreamgages = ApConfigBasic.String2ArrayList("Upstream Gage,Downstream Gage", ",")

            For Each UpstreamDownstreamGage As String In arrStreamgages
                Dim nodeURLFields As Hashtable
                nodeURLFields = New Hashtable
                Dim streamgageDfs As Hashtable
                streamgageDfs = New Hashtable
                ' The lookup reads the GageFlows function parameters for the layer whose TagName
                ' equals the network name, then the ReportLayer whose Name equals the current gage
                ' label.
                Dim nodeLayer As System.Xml.XmlNode
                ' Find the Field and URL
                nodeLayer = ApConfigWork.apProgMgr.GetFunctionParamNode( _
                             ApConfig.ConfigNodeName(""), _
                                "GageFlows", ApConfigWork.K_LayersNode & "[@TagName='" & networkName & "']/ReportLayers/ReportLayer[@Name='" & UpstreamDownstreamGage & "']", "", "")
                If Not nodeLayer Is Nothing AndAlso Not nodeLayer.Attributes("URLFields") Is Nothing Then
                    strField = nodeLayer.Attributes("URLFields").InnerText

                    ' URLFields holds entries separated by semicolons, each in the form
                    ' column,prefix,suffix. nodeURLFields maps the column name to "prefix,suffix",
                    ' and a missing prefix or suffix is stored as empty.
                    arrStr = strField.Split(";"c)
                    For jjj As Integer = 0 To arrStr.Length - 1
                        strField = arrStr(jjj)
                        Dim arrStrField() As String
                        arrStrField = strField.Split(","c)
                        Dim strUrl As String
                        Dim strTitle As String
                        Dim strNoNeeded As String
                        strUrl = arrStrField(0)
                        If arrStrField.Length > 1 Then
                            strTitle = arrStrField(1)
                        Else
                            strTitle = ""
                        End If
                        If arrStrField.Length > 2 Then
                            strNoNeeded = arrStrField(2)
                        Else
                            strNoNeeded = ""
                        End If
                        ApConfigBasic.HashtableAddValue(nodeURLFields, strUrl, strTitle & "," & strNoNeeded, False)
                    Next
                End If

                ' One table is written per gage label, and it is closed after the pass even when
                ' it contains no rows.
                writer.WriteLine("<table border=1 cellspacing=3 cellpadding=0 style='mso-cellspacing:1.5pt;mso-padding-alt:0in 0in 0in 0in'>")
                If UpstreamDownstreamGage <> "" Then

                    ' The gage table is read from htParams under the label itself as a String
                    ' array, with element 0 as the header row.
                    arrValue = CType(ApConfigBasic.HashtableGetValue(htParams, UpstreamDownstreamGage, Nothing, True), String())
                    If Not arrValue Is Nothing Then

                        strField = arrValue(0)
                        Dim arrTitle As System.Array
                        arrTitle = strField.Split("|")

                        ' Bulid title line
                        writer.WriteLine("<tr>")
                        ' The colspan equals the header column count so the title cell spans the
                        ' whole table.
                        writer.WriteLine("<td colspan=" & arrTitle.Length & ";padding:.75pt .75pt .75pt .75pt'>")
                        writer.WriteLine("<b>")
                        writer.WriteLine(UpstreamDownstreamGage & "(s)")
                        writer.WriteLine("</b>")
                        writer.WriteLine("</td>")
                        writer.WriteLine("</tr>")
                        Dim jjj As Integer
                        Dim ii As Long
                        ' nRatio holds the 1-based position of the RATIO column because it is set
                        ' after ii is incremented. It stays 0 when no such column exists, and
                        ' since ii is always at least 1 at the comparison, no cell is then
                        ' ratio-formatted.
                        Dim nRatio As Integer = 0
                        ' Row 0 is the header row: its cells are printed bold and checked for link
                        ' columns. Every later row is data.
                        For jjj = 0 To arrValue.Length - 1
                            writer.WriteLine("<tr>")
                            strField = arrValue(jjj)
                            arrTitle = strField.Split("|")

                            ii = 0
                            Do While ii <> arrTitle.Length
                                strField = arrTitle(ii)
                                ' ii is incremented before the cell is used, so ii - 1 is the
                                ' zero-based column index used as the link-map key both when
                                ' adding and when looking up.
                                ii = ii + 1
                                If jjj = 0 Then
                                    ' Only the printed header text changes to show square miles;
                                    ' the data cells are untouched.
                                    If strField = "AREA" Then
                                        strField = "AREA (mi<sup>2</sup>)"
                                    End If

                                    If strField = "RATIO" Then
                                        nRatio = ii
                                    End If

                                    writer.WriteLine("<td>")
                                    writer.WriteLine("<p class=MsoNormal><b><span style='font-size:9.0pt;font-family:Tahoma;")
                                    writer.WriteLine("color:black'>&nbsp;" & strField & "<o:p></o:p></span></b></p>")
                                    writer.WriteLine("</td>")

                                    If nodeURLFields.ContainsKey(strField) Then
                                        ' streamgageDfs maps a column index to "prefix,suffix".
                                        ' The key is always ii - 1 of type Long, and the lookups
                                        ' below use the same expression, so the boxed keys compare
                                        ' equal. An Integer key would not equal a Long key in a
                                        ' Hashtable.
                                        ApConfigBasic.HashtableAddValue(streamgageDfs, ii - 1, ApConfigBasic.HashtableGetString(nodeURLFields, strField, ""), True)
                                    End If
                                Else
                                    If ii = nRatio AndAlso IsNumeric(strField) Then
                                        ' Ratio values are rounded to four decimals, for example
                                        ' 0.456789 becomes 0.4568.
                                        strField = FormatNumber(Math.Round(CType(strField, Double), 4), 4)
                                    End If

                                    writer.WriteLine("<td valign=top style = 'padding:.75pt .75pt .75pt .75pt'>")
                                    writer.WriteLine("<p class=MsoNormal align=right style='text-align:right'><![if !supportEmptyParas]>&nbsp;<![endif]><span")
                                    If Not streamgageDfs.ContainsKey(ii - 1) Then
                                        writer.WriteLine("style='font-size:9.0pt;font-family:Tahoma;color:black'>&nbsp;" & strField & "<o:p></o:p></span></p>")
                                    Else
                                        Dim tmp As System.Array
                                        ' The stored value was built as prefix & "," & suffix, and
                                        ' the prefix and suffix come from a comma split, so this
                                        ' split always yields exactly two parts.
                                        tmp = ApConfigBasic.HashtableGetString(streamgageDfs, ii - 1, "").Split(",")
                                        Dim strFirst As String = tmp(0)
                                        Dim strEnd As String = tmp(1)
                                        ' The cell text is wrapped in a link whose target is
                                        ' prefix + value + suffix. With prefix pre and suffix
                                        ' post, a value of 01234 links to pre01234post.
                                        writer.WriteLine("style='font-size:9.0pt;font-family:Tahoma;color:black'>&nbsp;<a href=" & strFirst & strField & strEnd & ">" & strField & "</a><o:p></o:p></span></p>")
                                    End If
                                    writer.WriteLine("</td>")
                                End If
                            Loop
                            writer.WriteLine("</tr>")
                        Next
                    Else
                        ' With no table for this label, the section shows the label and a "No
                        ' records found." row instead.
                        writer.WriteLine("<tr>")
                        writer.WriteLine("<td padding:.75pt .75pt .75pt .75pt'>")
                        writer.WriteLine("<b>")
                        writer.WriteLine(UpstreamDownstreamGage)
                        writer.WriteLine("</b>")
                        writer.WriteLine("</td>")
                        writer.WriteLine("</tr>")
                        writer.WriteLine("<tr>")
                        writer.WriteLine("<td valign=top style = 'padding:.75pt .75pt .75pt .75pt'>")
                        writer.WriteLine("<p class=MsoNormal align=right style='text-align:left'><span")
                        writer.WriteLine("style='font-size:9.0pt;font-family:Tahoma;color:black'>&nbsp;No records found.<o:p></o:p></span></p>")
                        writer.WriteLine("</td>")
                        writer.WriteLine("</tr>")
                    End If
                End If
                writer.WriteLine("</table>")
                writer.WriteLine("<p>")
            Next

            'Ungaged flows by drainage-area ratio
            Dim arrUpstreamDownstream As New ArrayList
            ' Each direction reads three keys: direction & "UngagedFlows" for the table, direction
            ' & "StationID" for the source station, and the direction word itself for the intro
            ' text.
            arrUpstreamDownstream = ApConfigBasic.String2ArrayList("Upstream,Downstream", ",")
            ' Counts the directions whose ungaged table exists, even when it has only a header
            ' row. The weighted section uses this count to choose its wording: 1 means regression
            ' weighting and 2 means interpolation between the upstream and downstream gages.
            Dim iCountUngaged As Integer = 0
            For Each UpstreamDownstream In arrUpstreamDownstream
                If UpstreamDownstream <> "" Then

                    arrValue = CType(ApConfigBasic.HashtableGetValue(htParams, UpstreamDownstream & "UngagedFlows", Nothing, True), String())
                    If Not arrValue Is Nothing Then
                        iCountUngaged = iCountUngaged + 1
                        ' The intro sentence and the table appear only when the array has at least
                        ' one data row beyond the header.
                        If arrValue.Length > 1 Then
                            writer.WriteLine("The following flows were estimated based on the closest " & LCase(UpstreamDownstream) & " streamgage for the selected ungaged site.<p>")
                        End If
                    End If

                    If Not arrValue Is Nothing AndAlso (UpstreamDownstream <> "" And arrValue.Length > 1) Then
                        writer.WriteLine("<table border=1 cellspacing=3 cellpadding=0 style='mso-cellspacing:1.5pt;mso-padding-alt:0in 0in 0in 0in'>")

                        If Not arrValue Is Nothing Then

                            strField = arrValue(0)
                            Dim arrTitle As System.Array
                            arrTitle = strField.Split("|")

                            ' Bulid title line
                            writer.WriteLine("<tr>")
                            writer.WriteLine("<td colspan=" & arrTitle.Length & ";padding:.75pt .75pt .75pt .75pt'>")
                            writer.WriteLine("<b>")
                            Dim stationID As String
                            stationID = CType(ApConfigBasic.HashtableGetValue(htParams, UpstreamDownstream & "StationID", Nothing, True), String)
                            writer.WriteLine(UpstreamDownstream & " drainage-area ratio estimates based on station " & System.Net.WebUtility.HtmlEncode(stationID))
                            writer.WriteLine("</b>")
                            writer.WriteLine("</td>")
                            writer.WriteLine("</tr>")

                            Dim jjj As Integer
                            Dim ii As Long
                            ' Any of these headers that is missing leaves its index at 0, so
                            ' column 0 then takes that role.
                            Dim nFlowCategory As Integer, nFlowFactor As Integer, nUngagedFlow As Integer

                            strField = arrValue(0)
                            If strField Is Nothing Then
                            Else
                                arrTitle = strField.Split("|")

                                ' Header names are compared case-insensitively to find the
                                ' category, factor and ungaged-flow columns by position.
                                For ii = 0 To arrTitle.Length - 1
                                    strField = arrTitle(ii)
                                    If UCase(strField) = "FLOW CATEGORY" Then
                                        nFlowCategory = ii
                                    ElseIf UCase(strField) = "FLOW FACTOR" Then
                                        nFlowFactor = ii
                                    ElseIf UCase(strField) = "STREAMGAGE FLOWS" Then
                                        strField = strField & " ft<sup>3</sup>/s"
                                    ElseIf UCase(strField) = "ESTIMATED UNGAGED FLOWS" Then
                                        strField = strField & " ft<sup>3</sup>/s"
                                        nUngagedFlow = ii
                                    End If
                                Next
                            End If

                            ' jField remembers the flow category of the previous row. A subheading
                            ' is written whenever the category changes, so rows are expected to
                            ' arrive grouped by category. For example, categories Peak, Peak, Low
                            ' give two subheadings.
                            Dim jField As String = ""

                            For jjj = 1 To arrValue.Length - 1
                                strField = arrValue(jjj)

                                If strField Is Nothing Then
                                Else
                                    arrTitle = strField.Split("|")

                                    If arrTitle(nFlowCategory) <> jField Then
                                        jField = arrTitle(nFlowCategory)
                                        writer.WriteLine("<tr>")
                                        writer.WriteLine("<td colspan=" & arrTitle.Length & ";padding:.75pt .75pt .75pt .75pt'>")
                                        writer.WriteLine("<b>")
                                        writer.WriteLine(jField)
                                        writer.WriteLine("</b>")
                                        writer.WriteLine("</td>")
                                        writer.WriteLine("</tr>")

                                        ' Repeats the header row under each category subheading,
                                        ' leaving out the category column because the subheading
                                        ' already shows it.
                                        writer.WriteLine("<tr>")
                                        Dim arrTitleSmall As System.Array
                                        Dim strTitleLine As String
                                        strTitleLine = arrValue(0)
                                        If Not strTitleLine Is Nothing Then
                                            arrTitleSmall = strTitleLine.Split("|")
                                            For ii = 0 To arrTitleSmall.Length - 1
                                                strTitleLine = arrTitleSmall(ii)
                                                If ii = nFlowCategory Then
                                                Else
                                                    writer.WriteLine("<td>")
                                                    writer.WriteLine("<p class=MsoNormal><b><span style='font-size:9.0pt;font-family:Tahoma;")
                                                    writer.WriteLine("color:black'>&nbsp;" & strTitleLine & "<o:p></o:p></span></b></p>")
                                                    writer.WriteLine("</td>")
                                                End If
                                            Next
                                        End If
                                    End If

                                    writer.WriteLine("<tr>")
                                    For ii = 0 To arrTitle.Length - 1
                                        strField = arrTitle(ii)
                                        ' The flow factor is shown with four decimals.
                                        If ii = nFlowFactor Then
                                            If IsNumeric(strField) Then
                                                strField = FormatNumber(Math.Round(CType(strField, Double), 4), 4)
                                            End If
                                        ElseIf ii = nUngagedFlow Then
                                            ' Decimals shrink as the flow grows: 0.0046 becomes
                                            ' 0.005, 3.456 becomes 3.46, 45.67 becomes 45.7 and
                                            ' 456.7 becomes 457. Values of 1000 or more go to
                                            ' SignificantDigits with 3.
                                            If IsNumeric(strField) Then
                                                Dim dStr As Double
                                                dStr = CType(strField, Double)
                                                If dStr < 0.01 Then
                                                    strField = FormatNumber(Math.Round(dStr, 3), 3)

                                                ElseIf 0.01 <= dStr And dStr < 10 Then  ' for [0.01 to 10) Display the Discharge value with 2 digits after the decimal point 
                                                    strField = FormatNumber(Math.Round(dStr, 2), 2)

                                                ElseIf 10 <= dStr And dStr < 100 Then  ' for [10 to 100) Display the Discharge value with 1 digit after the decimal point 
                                                    strField = FormatNumber(Math.Round(dStr, 1), 1)

                                                ElseIf 100 <= dStr And dStr < 1000 Then ' for [100 to 1000) Display the Discharge value with 0 digit after the decimal point 
                                                    strField = FormatNumber(Math.Round(dStr, 0), 0)
                                                Else
                                                    strField = ApHydroConfig.SignificantDigits(dStr, 3)
                                                End If
                                            End If
                                        End If
                                        ' The category column is left out of each data row, which
                                        ' keeps rows aligned with the repeated header above.
                                        If ii <> nFlowCategory Then
                                            writer.WriteLine("<td valign=top style = 'padding:.75pt .75pt .75pt .75pt'>")
                                            writer.WriteLine("<p class=MsoNormal align=right style='text-align:right'><![if !supportEmptyParas]>&nbsp;<![endif]><span")
                                            writer.WriteLine("style='font-size:9.0pt;font-family:Tahoma;color:black'>&nbsp;" & strField & "<o:p></o:p></span></p>")
                                            writer.WriteLine("</td>")
                                        End If
                                    Next

                                    writer.WriteLine("</tr>")
                                End If
                            Next
                        Else
                            writer.WriteLine("<tr>")
                            writer.WriteLine("<td padding:.75pt .75pt .75pt .75pt'>")
                            writer.WriteLine("<b>")
                            writer.WriteLine(UpstreamDownstream)
                            writer.WriteLine("</b>")
                            writer.WriteLine("</td>")
                            writer.WriteLine("</tr>")
                            writer.WriteLine("<tr>")
                            writer.WriteLine("<td valign=top style = 'padding:.75pt .75pt .75pt .75pt'>")
                            writer.WriteLine("<p class=MsoNormal align=right style='text-align:left'><span")
                            writer.WriteLine("style='font-size:9.0pt;font-family:Tahoma;color:black'>&nbsp;No records found.<o:p></o:p></span></p>")
                            writer.WriteLine("</td>")
                            writer.WriteLine("</tr>")
                        End If
                        writer.WriteLine("</table>")
                    End If
                End If
                writer.WriteLine("<p>")
            Next

            ' The weighted table uses the same header-plus-rows layout, read from WeightedFlows.
            arrValue = CType(ApConfigBasic.HashtableGetValue(htParams, "WeightedFlows", Nothing, True), String())
            If Not arrValue Is Nothing Then
                If arrValue.Length > 1 Then
                    ' The intro sentence depends on how many directional ungaged tables were
                    ' found. With a count of 0 no intro is written.
                    If iCountUngaged = 1 Then
                        writer.WriteLine("Estimated flows for the user-selected site determined by weighting of regression equation-based estimates and nearby streamgaging station estimates.<p>")
                    ElseIf iCountUngaged = 2 Then
                        writer.WriteLine("Estimated flows and equivalent years of record presented below for the user-selected site were determined by linear interpolation between the flow estimates based on the above upstream and downsteam gaging stations, based on a method described by Doe, J.A., and Roe, R.B., 2006.<p>")
                    End If
                End If
                ' These indexes start at -1 so that a missing column never matches a loop index,
                ' which is always 0 or more.
                Dim nWeight As Integer = -1
                Dim nDrainageRatio As Integer = -1
                Dim nUpstreamGage As Integer = -1
                Dim nDownstreamGage As Integer = -1
                Dim nFlowCategory As Integer
                nFlowCategory = -1
                Dim nEquivYR As Integer = -1

                ' The table tags are written whenever WeightedFlows exists, so a header-only array
                ' produces an empty table.
                writer.WriteLine("<table border=1 cellspacing=3 cellpadding=0 style='mso-cellspacing:1.5pt;mso-padding-alt:0in 0in 0in 0in'>")

                If Not arrValue Is Nothing AndAlso arrValue.Length > 1 Then
                    If Not arrValue Is Nothing Then

                        strField = arrValue(0)
                        Dim arrTitle As System.Array
                        arrTitle = strField.Split("|")

                        ' Bulid title line
                        writer.WriteLine("<tr>")
                        ' The title colspan here is one more than the header column count.
                        writer.WriteLine("<td colspan=" & (arrTitle.Length + 1) & ";padding:.75pt .75pt .75pt .75pt'>")
                        writer.WriteLine("<b>")
                        If iCountUngaged = 1 Then
                            writer.WriteLine("Weighted flows based on regression and gage station estimates")
                        ElseIf iCountUngaged = 2 Then
                            writer.WriteLine("Weighted flows estimates based on the closest upstream and downstream gage stations")
                        End If
                        writer.WriteLine("</b>")
                        writer.WriteLine("</td>")
                        writer.WriteLine("</tr>")
                        Dim ii As Long

                        ' Scans the header case-insensitively to record which positions hold the
                        ' weighted, drainage-area ratio, upstream, downstream, category and
                        ' equivalent-years columns.
                        For ii = 0 To arrTitle.Length - 1
                            strField = arrTitle(ii)
                            If UCase(strField) = "FLOW CATEGORY" Then
                                nFlowCategory = ii
                            ElseIf UCase(strField) = "WEIGHTED ESTIMATES" Then
                                strField = strField & " ft<sup>3</sup>/s"
                                nWeight = ii
                            ElseIf UCase(strField) = "DRAINAGE-AREA RATIO ESTIMATES" Then
                                strField = strField & " ft<sup>3</sup>/s"
                                nDrainageRatio = ii
                            ElseIf UCase(strField) = "REGRESSION ESTIMATES" Then
                                strField = strField & " ft<sup>3</sup>/s"
                            ElseIf UCase(strField) = "UPSTREAM GAGE FLOWS" Then
                                strField = strField & " ft<sup>3</sup>/s"
                                nUpstreamGage = ii
                            ElseIf UCase(strField) = "DOWNSTREAM GAGE FLOWS" Then
                                strField = strField & " ft<sup>3</sup>/s"
                                nDownstreamGage = ii
                            ElseIf UCase(strField) = "WEIGHTED EQUIVALENT YEARS OF RECORD" Then
                                nEquivYR = ii
                            End If

                        Next
                        Dim jjj As Integer

                        Dim jField As String = ""

                        For jjj = 1 To arrValue.Length - 1
                            strField = arrValue(jjj)

                            If strField Is Nothing Then
                            Else
                                arrTitle = strField.Split("|")

                                ' Category grouping works as in the ungaged tables: a new
                                ' subheading and a repeated header row appear whenever the
                                ' category value changes from the previous row.
                                If arrTitle(nFlowCategory) <> jField Then
                                    jField = arrTitle(nFlowCategory)
                                    writer.WriteLine("<tr>")
                                    writer.WriteLine("<td colspan=" & arrTitle.Length & ";padding:.75pt .75pt .75pt .75pt'>")
                                    writer.WriteLine("<b>")
                                    writer.WriteLine(jField)
                                    writer.WriteLine("</b>")
                                    writer.WriteLine("</td>")
                                    writer.WriteLine("</tr>")

                                    writer.WriteLine("<tr>")
                                    Dim arrTitleSmall As System.Array
                                    Dim strTitleLine As String
                                    strTitleLine = arrValue(0)
                                    If Not strTitleLine Is Nothing Then
                                        arrTitleSmall = strTitleLine.Split("|")
                                        For ii = 0 To arrTitleSmall.Length - 1
                                            strTitleLine = arrTitleSmall(ii)
                                            If ii = nFlowCategory Then
                                            Else
                                                writer.WriteLine("<td>")
                                                writer.WriteLine("<p class=MsoNormal><b><span style='font-size:9.0pt;font-family:Tahoma;")
                                                writer.WriteLine("color:black'>&nbsp;" & strTitleLine & "<o:p></o:p></span></b></p>")
                                                writer.WriteLine("</td>")
                                            End If

                                        Next
                                    End If

                                End If

                                writer.WriteLine("<tr>")
                                arrTitle = strField.Split("|")
                                For ii = 0 To arrTitle.Length - 1
                                    strField = arrTitle(ii)
                                    ' All four flow columns use the same tiered rounding as the
                                    ' ungaged flows: below 0.01 gets three decimals, up to 10 gets
                                    ' two, up to 100 gets one, up to 1000 gets none, and larger
                                    ' values get three significant digits.
                                    If ii = nWeight Or ii = nDrainageRatio Or ii = nUpstreamGage Or ii = nDownstreamGage Then
                                        If IsNumeric(strField) Then
                                            Dim dStr As Double = CType(strField, Double)
                                            If dStr < 0.01 Then
                                                strField = FormatNumber(Math.Round(dStr, 3), 3)

                                            ElseIf 0.01 <= dStr And dStr < 10 Then  ' for [0.01 to 10) Display the Discharge value with 2 digits after the decimal point 
                                                strField = FormatNumber(Math.Round(dStr, 2), 2)

                                            ElseIf 10 <= dStr And dStr < 100 Then ' for [10 to 100) Display the Discharge value with 1 digit after the decimal point 
                                                strField = FormatNumber(Math.Round(dStr, 1), 1)

                                            ElseIf 100 <= dStr And dStr < 1000 Then ' for [100 to 1000) Display the Discharge value with 0 digit after the decimal point 
                                                strField = FormatNumber(Math.Round(dStr, 0), 0)
                                            Else
                                                strField = ApHydroConfig.SignificantDigits(dStr, 3)
                                            End If
                                        End If
                                    ElseIf ii = nEquivYR Then  ' Weighted Equivalent Years of Record
                                        ' Equivalent years of record are shown with one decimal,
                                        ' for example 12.34 becomes 12.3.
                                        If IsNumeric(strField) Then
                                            strField = FormatNumber(Math.Round(CType(strField, Double), 1), 1)
                                        End If
                                    End If

                                    If ii <> nFlowCategory Then
                                        writer.WriteLine("<td valign=top style = 'padding:.75pt .75pt .75pt .75pt'>")
                                        writer.WriteLine("<p class=MsoNormal align=right style='text-align:right'><![if !supportEmptyParas]>&nbsp;<![endif]><span")
                                        writer.WriteLine("style='font-size:9.0pt;font-family:Tahoma;color:black'>&nbsp;" & strField & "<o:p></o:p></span></p>")
                                        writer.WriteLine("</td>")
                                    End If
                                Next

                                writer.WriteLine("</tr>")
                            End If
                        Next
                    Else
                        writer.WriteLine("<tr>")
                        writer.WriteLine("<td padding:.75pt .75pt .75pt .75pt'>")
                        writer.WriteLine("<b>")
                        writer.WriteLine(UpstreamDownstream)
                        writer.WriteLine("</b>")
                        writer.WriteLine("</td>")
                        writer.WriteLine("</tr>")
                        writer.WriteLine("<tr>")
                        writer.WriteLine("<td valign=top style = 'padding:.75pt .75pt .75pt .75pt'>")
                        writer.WriteLine("<p class=MsoNormal align=right style='text-align:left'><span")
                        writer.WriteLine("style='font-size:9.0pt;font-family:Tahoma;color:black'>&nbsp;No records found.<o:p></o:p></span></p>")
                        writer.WriteLine("</td>")
                        writer.WriteLine("</tr>")
                    End If
                End If
                writer.WriteLine("</table>")
                writer.WriteLine("<p>")
            End If

            Dim stateName As String
            ' Optional site attributes follow, and each is written only when its key has a value.
            stateName = ApConfigBasic.HashtableGetString(htParams, "STATENAME", "")
            If stateName <> "" Then
                writer.WriteLine("Site Location: " & System.Net.WebUtility.HtmlEncode(stateName) & "<br>")
            End If

            If drainageArea <> "" Then
                writer.WriteLine("Drainage Area: " & drainageArea & " mi2 <br>")
            End If

            Dim urbanLCD As String
            ' URBNLCD01 holds the percent urban value and IMPNLCD01 the percent impervious value.
            ' The threshold checks below use them again.
            urbanLCD = ApConfigBasic.HashtableGetString(htParams, "URBNLCD01", "")
            If urbanLCD <> "" Then
                writer.WriteLine("Percent Urban: " & System.Net.WebUtility.HtmlEncode(urbanLCD) & " %<br>")
            End If

            Dim imperviousnessLCD As String
            imperviousnessLCD = ApConfigBasic.HashtableGetString(htParams, "IMPNLCD01", "")
            If imperviousnessLCD <> "" Then
                writer.WriteLine("Percent Impervious: " & System.Net.WebUtility.HtmlEncode(imperviousnessLCD) & " %<br>")
            End If

            Dim dWarning As String
            dWarning = ApConfigBasic.HashtableGetString(htParams, "WARNINGDEL", "")
            If dWarning <> "" Then
                ' Both branches write the closing bold and span tags that pair with the tags
                ' opened on the date line, so the attribute block ends formatted the same way with
                ' or without a warning.
                writer.WriteLine("<p>Warning from delineation: " & System.Net.WebUtility.HtmlEncode(dWarning) & "</b></span><p>")
            Else
                writer.WriteLine("</b></span><p>")
            End If


            ' An urban warning appears only when the value and the threshold are both numeric, the
            ' message is not blank, and the value is strictly above the threshold. For example, 35
            ' against 30 warns, while 30 against 30 does not.
            If IsNumeric(urbanLCD) Then
                Dim thresholdNumber3 As String
                Dim urbanWarningMessage As String
                ' The values come back as Object and are assigned to String, which Option Strict
                ' Off allows through late conversion.
                thresholdNumber3 = ApConfigBasic.HashtableGetValue(htParams, "UrbanPercentThreshold", Nothing, True)
                urbanWarningMessage = ApConfigBasic.HashtableGetValue(htParams, "UrbanWarningMessage", Nothing, True)
                If IsNumeric(thresholdNumber3) And Trim(urbanWarningMessage) <> "" Then
                    If CType(urbanLCD, Double) > CType(thresholdNumber3, Double) Then
                        writer.WriteLine("<span style='font-family:Tahoma;color:black;font-size:10.0pt;'><b>Warning:</b> " & System.Net.WebUtility.HtmlEncode(urbanWarningMessage) & "</span></P>")
                    End If
                End If
            End If

            ' The impervious check uses the same rule as the urban check, with its own threshold
            ' and message keys.
            If IsNumeric(imperviousnessLCD) Then
                Dim thresholdNumber3 As String
                Dim imperviousWarningMessage As String
                thresholdNumber3 = ApConfigBasic.HashtableGetValue(htParams, "ImperviousPercentThreshold", Nothing, True)
                imperviousWarningMessage = ApConfigBasic.HashtableGetValue(htParams, "ImperviousWarningMessage", Nothing, True)
                If IsNumeric(thresholdNumber3) And Trim(imperviousWarningMessage) <> "" Then
                    If CType(imperviousnessLCD, Double) > CType(thresholdNumber3, Double) Then
                        writer.WriteLine("<span style='font-family:Tahoma;color:black;font-size:10.0pt;'><b>Warning:</b> " & System.Net.WebUtility.HtmlEncode(imperviousWarningMessage) & "</span></P>")
                    End If
                End If
            End If

            ' The RETURNMSG error line is shown only when there is no XML result string.
            If xmlString = "" Then
                Dim returnMessage As String = ApConfigBasic.HashtableGetString(htParams, "RETURNMSG", "")
                If returnMessage <> "" Then
                    writer.WriteLine("Error: " & System.Net.WebUtility.HtmlEncode(returnMessage))
                End If
            Else
                Dim xmlDoc As New System.Xml.XmlDocument
                xmlDoc.LoadXml(xmlString)
            End If

            writer.WriteLine("<p class=MsoNormal><span style='color:black'><![if !supportEmptyParas]>&nbsp;<![endif]><o:p></o:p></span></p>")
            writer.WriteLine("</body>")
            writer.WriteLine("</HTML>")

            ' Flushing and closing the StreamWriter also closes the FileStream under it, so the
            ' file is complete and released before the function returns.
            writer.Flush()
            writer.Close()

            Return 0
        Catch ex As Exception
            ' Stores the exception message and stack trace in the shared hashtable under RETURNMSG
            ' for the caller to report.
            ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", ex.Message & ", " & ex.StackTrace, False)
            ' Closes the writer so the file handle is released, leaving whatever was written so
            ' far on disk.
            If Not writer Is Nothing Then writer.Close()
            Return -1
        End Try


    End Function

#End Region

End Class
