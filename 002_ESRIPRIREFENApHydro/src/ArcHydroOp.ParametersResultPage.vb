' Builds an HTML report page, plus a saved XML copy, from a results XML string and settings
' carried in a shared parameter hashtable. The one shared function reads every input from
' htParams, decides where the HTML and XML files go, and writes a page header. It then writes, for
' each WATERSHED node, location lines, status notes and a parameter/value table. Which parameters
' appear, in what order and under which labels depends on the optional display-order list together
' with the PARAMFIELDS and REPORTPARAMS tables. Results also flow back through htParams: RDURL
' receives the HTML path and any error text is appended to RETURNMSG, while the return value is 0
' or -1.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Xml
Imports System.Collections
Imports System.Runtime.InteropServices


Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog ' ICatalogTreeItem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.EditorExt
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.NetworkAnalysis
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB

Imports System.Text.RegularExpressions

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApUniqueIDMgr

Partial Public Class ArcHydroOp

#Region "SSURGO Soils Downloader"

#Region "HTML Output"

    ''' <summary>
    ''' Returns 0 when the page was written and -1 when the output file cannot be created or any
    ''' later step throws. htParams is both input and output, so callers read RDURL and RETURNMSG
    ''' from it afterwards.
    ''' </summary>
    Public Shared Function MakeHTMLResultPageForParameters(ByRef htParams As Hashtable) As Integer

        Dim nErrorCode As Integer

        Dim nStartTicks As Long
        nStartTicks = DateTime.Now.Ticks

        Dim errStr As String

        Dim fs As FileStream
        Dim writer As TextWriter

        Dim RDURL As String

        Dim sFileName As String
        Dim sOutputParamsDir As String
        Dim sShortFileName As String
        Dim sResultsXMLString As String

        Dim bSuccessful As Boolean

        Dim rdDoc As Xml.XmlDocument
        Dim xmlNodes As Xml.XmlNodeList
        Dim xmlNodes2 As Xml.XmlNodeList
        Dim xmlElem As Xml.XmlElement
        Dim xmlElem2 As Xml.XmlElement
        Dim xmlElem3 As Xml.XmlElement
        Dim xmlNodes3 As Xml.XmlNodeList
        Dim sName As String
        Dim sDesc As String
        Dim sValue As String
        Dim sParameter As String
        Dim sDisplayName As String
        Dim sParamDisplayOrder As String
        Dim asDisplayOrderArr() As String = Nothing
        Dim nArr As Integer = 0
        Dim nNdx As Integer = 0

        Dim sFieldDate As String
        Dim sToday As String

        Dim sMessage As String
        Dim sFoundMatch As String

        Dim htParamFields As Hashtable
        Dim htReportParams As Hashtable
        Dim sShortName As String
        Dim sLongName As String
        Dim sDefinition As String
        Dim sUnits As String
        Dim sRangeMin As String
        Dim sRangeMax As String

        Dim sOutputParamsHTMFile As String
        Dim sOutputParamsXMLFile As String

        Dim sExtension As String

        Dim nDatasetCount As Integer
        Dim tLastEntry As String

        Dim sBasinFilename As String
        Dim sDrainID As String
        Dim sUniqueID As String

        Dim sTemp As String
        Dim sReturnMsg As String
        Dim sHasOutput As String

        Dim sReachCode As String
        Dim sMeasure As String
        Dim bEdited As Boolean
        Dim htLatLong As Hashtable
        Dim sLatLongNameArr() As String
        Dim nDegree, nMinute, nSeconds As Integer
        Dim nDegree2, nMinute2, nSeconds2 As Integer
        Dim dDegrees As Double
        Dim sLatitude, sLongitude As String


        Dim sLatLongName As String
        Dim sLatLongValue As String
        Try
            ' A missing PARAMFIELDS table is only logged; the report is still produced.
            htParamFields = ApConfigBasic.HashtableGetValue(htParams, "PARAMFIELDS", Nothing, True)
            If IsNothing(htParamFields) Then
                ApConfig.Write2Log("ParamFields not found in htParams - about line 493, ComputeParams.aspx.vb", False, -1L, True, "", Nothing)
            End If
            htReportParams = ApConfigBasic.HashtableGetValue(htParams, "REPORTPARAMS", Nothing, True)
            sParamDisplayOrder = ApConfigBasic.HashtableGetValue(htParams, "ParamsDisplayOrder", Nothing, True)
            If sParamDisplayOrder <> "" Then
                ' The comma-separated order is normalised to trimmed upper case, e.g. "DrnArea,
                ' precip" becomes {"DRNAREA", "PRECIP"}. This matters because the same strings are
                ' later matched against name attributes by XPath.
                asDisplayOrderArr = sParamDisplayOrder.Split(",")
                If Not asDisplayOrderArr Is Nothing Then
                    ' nArr stays 0 when no order was supplied, which selects the document-order
                    ' branch inside the parameter loop.
                    nArr = asDisplayOrderArr.Length
                    For nNdx = 0 To nArr - 1
                        asDisplayOrderArr(nNdx) = Trim(UCase(asDisplayOrderArr(nNdx)))
                    Next
                End If
            End If

            ' Path rules: if no XML path is given, a new HTML name is generated and the XML path
            ' is derived from it. If an XML path is given, the HTML path is derived from it. A
            ' supplied HTM path then overrides the HTML name only.
            sOutputParamsHTMFile = ApConfigBasic.HashtableGetString(htParams, "OUTPUTPARAMSHTMFILE", "")
            sOutputParamsXMLFile = ApConfigBasic.HashtableGetString(htParams, "OUTPUTPARAMSXMLFILE", "")
            If sOutputParamsXMLFile = "" Then
                '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                ' Create new output params directory if necessary
                ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                sOutputParamsDir = ApConfigBasic.HashtableGetString(htParams, "OUTPARAMSDIR", "")
                ' With no folder configured, the system temp path (which ends in a separator) plus
                ' "Reports\" is used.
                If sOutputParamsDir = "" Then
                    Dim sDirName As String
                    sDirName = "Reports"
                    sOutputParamsDir = System.IO.Path.GetTempPath()
                    ' sShortName has not been assigned before this point, so on this branch it
                    ' always becomes "Report"; when OUTPARAMSDIR is supplied it stays Nothing and
                    ' adds nothing to the name.
                    If sShortName = "" Then
                        sShortName = "Report"
                    End If
                    sOutputParamsDir = sOutputParamsDir & sDirName & "\"
                End If
                ' check for "\" at end of path
                If Not sOutputParamsDir.EndsWith("\") Then
                    sOutputParamsDir = sOutputParamsDir + "\"
                End If
                ' Creates the folder when absent so the FileStream below can be opened inside it.
                ApConfigBasic.MakeSureDirExist(sOutputParamsDir, bSuccessful)
                sDrainID = ApConfigBasic.HashtableGetString(htParams, "DRAINID", "")
                ' Example: with no OUTPARAMSDIR and DRAINID "12" the name is "ParamsReport12_"
                ' plus the timestamp string plus ".htm"; with OUTPARAMSDIR set it would be
                ' "Params12_" plus the timestamp and ".htm".
                sShortFileName = "Params" & sShortName & sDrainID & "_" & ApConfigBasic.GetDateTimeAsString(DateTime.Now, False, 0, 0, 0, 0, 0, 0, 0) & ".htm"
                sFileName = sOutputParamsDir & sShortFileName
                ' Make XML from fileName
                sOutputParamsXMLFile = Regex.Replace(sFileName, "\.htm$", ".xml", RegexOptions.IgnoreCase)
            Else
                ' Reverse derivation, e.g. "out\p.XML" gives "out\p.htm".
                sFileName = Regex.Replace(sOutputParamsXMLFile, "\.xml$", ".htm", RegexOptions.IgnoreCase)
            End If
            If sOutputParamsHTMFile <> "" Then
                sFileName = sOutputParamsHTMFile
            End If
            ' RDURL is published before the file is opened, so the caller sees the intended path
            ' even if creation then fails.
            ApConfigBasic.HashtableAddValue(htParams, "RDURL", sFileName, False)
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            'Create File and writer
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            Try
                ' FileMode.Create overwrites an existing file of the same name.
                fs = New FileStream(sFileName, FileMode.Create)
            Catch ex As Exception
                errStr = "The file " & sFileName & " cannot be created."
                nErrorCode = -1
                ' Exit Function still runs the outer Finally, which appends errStr to RETURNMSG
                ' before the -1 is returned.
                MakeHTMLResultPageForParameters = nErrorCode
                Exit Function
            End Try
            writer = New StreamWriter(fs)

            sResultsXMLString = ApConfigBasic.HashtableGetValue(htParams, "RESULTXMLSTRING", Nothing, True)
            ' In VB, comparing with "" is also true for Nothing, so a missing key skips the whole
            ' body. The file is then left empty, and the function still returns 0.
            If sResultsXMLString <> "" Then     ' Must have results
                ' Parse response and build results table
                rdDoc = New Xml.XmlDocument
                ' Malformed XML throws here and is caught by the outer Catch, giving -1.
                rdDoc.LoadXml(sResultsXMLString)
                ' The XML copy is saved before any HTML is written, so it exists even if page
                ' writing fails later.
                rdDoc.Save(sOutputParamsXMLFile)
                writer.WriteLine("<!DOCTYPE HTML PUBLIC ""-//W3C//DTD HTML 4.0 Transitional//EN"">")
                writer.WriteLine("<HTML xmlns=""http://www.w3.org/TR/REC-html40/strict.dtd"">")
                writer.WriteLine("<HEAD>")
                writer.WriteLine("<META HTTP-EQUIV='Pragma' CONTENT='no-cache'>")

                writer.WriteLine("<META HTTP-EQUIV='CACHE-CONTROL' CONTENT='no-cache'>")
                writer.WriteLine("<META HTTP-EQUIV='expires' content='-1'/>")
                writer.WriteLine("<link rel=STYLESHEET type=text/css href=/common/css/ss.css>")
                writer.WriteLine("<script type='application/javascript' src='http://analytics.example/scripts/analytics/site-analytics.js'></script>")
                writer.WriteLine("<script type='application/javascript' src='/common/js/ga.js'></script>")
                writer.WriteLine("</HEAD>")

                sHasOutput = ApConfigBasic.HashtableGetString(htParams, "HASOUTPUT", "")
                writer.WriteLine("<body>")
                writer.WriteLine("<h2><span style='font-family:Tahoma;color:black'>Streamstats Ungaged Site Report" & _
                     "<o:p></o:p></span></h2>")
                Dim sDayLightName As String
                Dim objTimeZone As System.TimeZone = System.TimeZone.CurrentTimeZone
                ' The zone label follows whether daylight saving is in effect at this moment.
                If objTimeZone.IsDaylightSavingTime(Now) = True Then
                    sDayLightName = objTimeZone.DaylightName
                Else
                    sDayLightName = objTimeZone.StandardName
                End If

                ' Produces abbreviated weekday, abbreviated month, day, year, short time, then ":"
                ' and two-digit seconds, then the zone name. Seconds 7 become "07" via Right("0" &
                ' 7, 2).
                sToday = WeekdayName(Weekday(Now, FirstDayOfWeek.Sunday), True, FirstDayOfWeek.Sunday) & " " & MonthName(Month(Now), True) & " " & _
                        Now.Day & " " & Year(Now) & " " & FormatDateTime(Now, DateFormat.ShortTime) & ":" & Microsoft.VisualBasic.Right("0" & Second(Now), 2) & _
                        " " & sDayLightName

                writer.WriteLine("<p class=MsoNormal><b><span style='font-family:Tahoma;color:black;font-size:10.0pt'>Date:" & _
                       " " & sToday & "<br>")
                writer.WriteLine("</b></span>")
                ' Each WATERSHED gets its own block. The location, reach and status lines come
                ' from htParams, not from the node, so they repeat unchanged for every watershed.
                xmlNodes = rdDoc.SelectNodes("Streamstats/WATERSHEDS/WATERSHED")
                For Each xmlElem2 In xmlNodes
                    ' LatLong table
                    Dim htLatLongType As Hashtable
                    ' LATLONGTYPE maps a label to a "latitude|longitude" string, and each entry
                    ' yields one labelled pair of lines.
                    htLatLongType = ApConfigBasic.HashtableGetValue(htParams, "LATLONGTYPE", Nothing, True)
                    Dim sKey As String
                    Dim sLatLongArr() As String = Nothing
                    If Not IsNothing(htLatLongType) Then
                        For Each sKey In htLatLongType.Keys
                            sLatLongValue = ApConfigBasic.HashtableGetString(htLatLongType, sKey, "")
                            If sLatLongValue <> "" Then
                                sLatLongArr = sLatLongValue.Split("|")
                                If Not sLatLongArr Is Nothing Then
                                    ' Entries that do not split into exactly two parts are skipped
                                    ' silently.
                                    If sLatLongArr.Length = 2 Then
                                        sLatitude = sLatLongArr(0)
                                        sLongitude = sLatLongArr(1)
                                        If IsNumeric(sLatitude) Then
                                            dDegrees = CDbl(sLatitude)
                                            ' Fills the degree, minute and second integers shown
                                            ' in parentheses; sLatitude then takes dDegrees as it
                                            ' stands after the call.
                                            ApHydroConfig.ConvertDecimalDegreesToDegMinSec(dDegrees, nDegree, nMinute, nSeconds)
                                            sLatitude = dDegrees
                                        End If
                                        If IsNumeric(sLongitude) Then
                                            dDegrees = CDbl(sLongitude)
                                            ApHydroConfig.ConvertDecimalDegreesToDegMinSec(dDegrees, nDegree2, nMinute2, nSeconds2)
                                            sLongitude = dDegrees
                                        End If
                                        If IsNumeric(sLatitude) Then
                                            ' Rounded to four places, e.g. "44.123456" becomes
                                            ' "44.1235". FormatNumber also applies the machine's
                                            ' digit grouping.
                                            sLatitude = FormatNumber(Math.Round(CDbl(sLatitude), 4), 4)
                                        End If
                                        If IsNumeric(sLongitude) Then
                                            sLongitude = FormatNumber(Math.Round(CDbl(sLongitude), 4), 4)
                                        End If
                                        ' Minutes and seconds are zero-padded, so 7 minutes prints
                                        ' as "07".
                                        writer.WriteLine("<b> " & sKey & " Latitude: " & sLatitude & " (" & nDegree & " " & _
                                                         Format(nMinute, "00") & " " & Format(nSeconds, "00") & ")<br>")
                                        writer.WriteLine(sKey & " Longitude: " & sLongitude & " (" _
                                        & nDegree2 & " " & _
                                        Format(nMinute2, "00") & " " & Format(nSeconds2, "00") & ")<br>")
                                    End If
                                End If
                            End If
                        Next
                    End If
                    ' Reachcode and measure 
                    sReachCode = ApConfigBasic.HashtableGetValue(htParams, "REACHCODE", Nothing, True)
                    ' A numeric measure is rounded to two places, e.g. "12.3456" becomes "12.35";
                    ' non-numeric text is printed as it is.
                    sMeasure = ApConfigBasic.HashtableGetValue(htParams, "REACHMEASURE", Nothing, True)
                    If sReachCode <> "" Then
                        writer.WriteLine("ReachCode: " & sReachCode & "<br>")
                    End If
                    If sMeasure <> "" Then
                        If IsNumeric(sMeasure) Then
                            sMeasure = FormatNumber(Math.Round(CDbl(sMeasure), 2), 2)
                        End If
                        writer.WriteLine("Measure: " & sMeasure & "<br>")
                    End If
                    writer.WriteLine("</b></span><p>")
                    ' If the key is absent and Nothing comes back, Option Strict Off lets it
                    ' convert to False, so no edited notice is written.
                    bEdited = ApConfigBasic.HashtableGetValue(htParams, "EDITED", Nothing, True)
                    If bEdited = True Then
                        writer.WriteLine("<span style='font-family:Tahoma;color:black;font-size:10.0pt;font-weight:bold;'>Basin has been edited.</span><p>")
                    End If
                    ' At this point RETURNMSG holds only what the caller put there, and it is
                    ' shown in the page.
                    sReturnMsg = ApConfigBasic.HashtableGetString(htParams, "RETURNMSG", "")
                    If sReturnMsg <> "" Then
                        writer.WriteLine("Error Message: " & sReturnMsg & "<p>")
                    End If
                    ' Header row of the two-column Parameter/Value table; data rows follow for
                    ' each PARAMETERS element.
                    writer.WriteLine("<table border=1 cellspacing=3 cellpadding=0 style='mso-cellspacing:1.5pt;mso-padding-alt:0in 0in 0in 0in'>")
                    writer.WriteLine("<tr>")

                    writer.WriteLine("<td>")
                    writer.WriteLine("<p class=MsoNormal><b><span style='font-size:9.0pt;font-family:Tahoma;")
                    writer.WriteLine("color:black'>&nbsp;Parameter<o:p></o:p></span></b></p>")
                    writer.WriteLine("</td>")
                    writer.WriteLine("<td valign=top align=middle>")
                    writer.WriteLine("<p class=MsoNormal>&nbsp;<b><span")
                    writer.WriteLine("style='font-size:9.0pt;font-family:Tahoma;color:black'>Value<o:p></o:p></span></b></p>")
                    writer.WriteLine("</td>")
                    writer.WriteLine("</tr>")


                    ' Create XMLNodeList and loop through each node
                    xmlNodes2 = xmlElem2.SelectNodes("PARAMETERS")
                    For Each xmlElem In xmlNodes2
                        ' With a display order, rows follow that order; otherwise they follow the
                        ' XML.
                        If nArr > 0 Then
                            For nNdx = 0 To nArr - 1
                                sParameter = Trim(UCase(asDisplayOrderArr(nNdx)))
                                ' A row needs a non-empty PARAMFIELDS entry as a filter and a
                                ' non-empty REPORTPARAMS entry, which supplies the label text.
                                sDisplayName = ApConfigBasic.HashtableGetString(htParamFields, sParameter, "")
                                If sDisplayName <> "" Then
                                    sDisplayName = ApConfigBasic.HashtableGetString(htReportParams, sParameter, "")
                                    If sDisplayName <> "" Then
                                        If sDisplayName Is Nothing Or sDisplayName = "" Then
                                            sDisplayName = sParameter
                                        End If
                                        ' The attribute match is exact. A name such as "drnarea"
                                        ' in the XML does not match the upper-cased "DRNAREA", and
                                        ' parameters that are listed but absent produce no row.
                                        xmlElem3 = xmlElem.SelectSingleNode("PARAMETER[@name='" & sParameter & "']")
                                        If Not xmlElem3 Is Nothing Then
                                            writer.WriteLine("<tr>")
                                            writer.WriteLine("<td valign=top style = 'padding:.75pt .75pt .75pt .75pt'>")
                                            writer.WriteLine("<p class=MsoNormal align=right style='text-align:left'><span")
                                            writer.WriteLine("style='font-size:9.0pt;font-family:Tahoma;color:black'>&nbsp;" & sDisplayName & "<o:p></o:p></span></p>")
                                            writer.WriteLine("</td>")
                                            writer.WriteLine("<td  valign=top style = 'padding:.75pt .75pt .75pt .75pt'>")
                                            writer.WriteLine("<p class=MsoNormal align=right style='text-align:right'><![if !supportEmptyParas]>&nbsp;<![endif]><span")
                                            ' The value attribute is written exactly as stored in
                                            ' the XML, with no rounding.
                                            writer.WriteLine("style='font-size:9.0pt;font-family:Tahoma;color:black'>" & xmlElem3.GetAttribute("value") & "<o:p></o:p></span></p>")
                                            writer.WriteLine("</td>")
                                            writer.WriteLine("</tr>")
                                        End If
                                    End If
                                End If
                            Next
                        Else
                            ' Without a display order, children are visited in document order and
                            ' their name attribute is used unchanged for both lookups.
                            xmlNodes3 = xmlElem.ChildNodes
                            For Each xmlElem3 In xmlNodes3
                                sParameter = xmlElem3.GetAttribute("name")
                                sDisplayName = ApConfigBasic.HashtableGetString(htParamFields, sParameter, "")
                                If sDisplayName <> "" Then
                                    sDisplayName = ApConfigBasic.HashtableGetString(htReportParams, sParameter, "")
                                    If sDisplayName <> "" Then
                                        writer.WriteLine("<tr>")
                                        writer.WriteLine("<td valign=top style = 'padding:.75pt .75pt .75pt .75pt'>")
                                        writer.WriteLine("<p class=MsoNormal align=right style='text-align:left'><span")
                                        writer.WriteLine("style='font-size:9.0pt;font-family:Tahoma;color:black'>&nbsp;" & sDisplayName & "<o:p></o:p></span></p>")
                                        writer.WriteLine("</td>")
                                        writer.WriteLine("<td  valign=top style = 'padding:.75pt .75pt .75pt .75pt'>")
                                        writer.WriteLine("<p class=MsoNormal align=right style='text-align:right'><![if !supportEmptyParas]>&nbsp;<![endif]><span")
                                        writer.WriteLine("style='font-size:9.0pt;font-family:Tahoma;color:black'>" & xmlElem3.GetAttribute("value") & "<o:p></o:p></span></p>")
                                        writer.WriteLine("</td>")
                                        writer.WriteLine("</tr>")
                                    End If
                                End If
                            Next
                        End If

                    Next
                    ' Closes this watershed's table before the next watershed starts.
                    writer.WriteLine("</table>")
                    writer.WriteLine("<p>")
                Next
                rdDoc = Nothing

                writer.WriteLine("<p class=MsoNormal><span style='color:black'><![if !supportEmptyParas]>&nbsp;<![endif]><o:p></o:p></span></p>")
                writer.WriteLine("</body>")
                writer.WriteLine("</HTML>")
            End If

            ' Flushing then closing the writer also closes the underlying FileStream.
            writer.Flush()

            writer.Close()
            nErrorCode = 0  ' success
        Catch ex As Exception
            errStr = ex.Message
            nErrorCode = -1
        Finally
            ' Closing the writer closes fs as well. The ElseIf covers a failure after the stream
            ' opened but before the writer was built.
            If Not writer Is Nothing Then
                writer.Close()
            ElseIf Not fs Is Nothing Then
                fs.Close()
            End If
            ' Error text is appended to any existing message on a new line, e.g. "A" plus "B"
            ' becomes "A" & vbCrLf & "B", so earlier messages are kept.
            If errStr <> "" Then
                sTemp = ApConfigBasic.HashtableGetString(htParams, "RETURNMSG", "")
                If sTemp <> "" Then
                    sTemp = sTemp & vbCrLf & errStr
                Else
                    sTemp = errStr
                End If
                ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", sTemp, True)
            End If
        End Try
        ' Reached only when the early Exit Function was not taken.
        MakeHTMLResultPageForParameters = nErrorCode
    End Function


#End Region

#End Region

End Class
