' Builds an HTML report of streamflow statistics for an ungaged site from the parameter hashtable,
' and saves the result XML next to it. The output paths are worked out first. Then come the page
' header, location, drainage-area and land-cover lines and warnings. After that the result XML
' string is parsed three times: once to save it and summarise region areas, once for the
' basin-characteristics tables, and once for the streamflow-statistics tables, which have a
' coordinated-reach, a regression and a probability layout. Region areas recorded in the first
' pass become the percentage denominators in the second. An optional water-use XML adds a monthly
' withdrawal, discharge and net table, and the caller gets the HTML path back in RDURL, or an
' error message in RETURNMSG.
Imports System.IO
Imports System.Xml
Imports ESRI.PRIREFEN.ApFramework

Partial Public Class ArcHydroOp

  ''' <summary>
  ''' Reads every input from htParams and writes the report as a UTF-8 HTML file. It returns 0 once
  ''' the page is closed, or -1 after recording the exception message and stack trace in RETURNMSG.
  ''' htParams is changed in place, because RDURL and, on failure, RETURNMSG are added to it.
  ''' </summary>
  Public Shared Function MakeHTMLResultPageForStreamstatsFlows(ByRef htParams As Hashtable) As Integer
    Dim iRet As Integer
    Dim htRegionArea As New Hashtable
    ' Maps each STREAMFLOW element's name attribute to a scenario area taken during the area
    ' summary. It is read back under the flow type's name as the denominator for the region
    ' percentages in the basin-characteristics tables, so the summary must run before those
    ' tables.
    Dim htRegionArea2 As New Hashtable
    ' Declared outside the Try so that the Catch block can still close a writer that was opened
    ' before an exception.
    Dim fso As StreamWriter = Nothing
    Try
      Dim outputFlowHtmFile As String = ApConfigBasic.HashtableGetString(htParams, "OUTPUTFLOWHTMFILE", "")
      Dim outputFlowXMLFileURL As String = ApConfigBasic.HashtableGetString(htParams, "OUTPUTFLOWXMLFILE", "")
      Dim outputFlowFileURL As String
      Dim reportdir As String
      Dim reportFileNamePre As String
      ' With no explicit XML path, both file names are built from a report directory, the drain id
      ' and a timestamp; otherwise the HTML path is derived from the XML path.
      If outputFlowXMLFileURL = "" Then
        reportdir = ApConfigBasic.HashtableGetString(htParams, "OUTFLOWXMLDIR", "")
        If reportdir = "" Then
          Dim streamstatsReportDir As String = "Reports"
          reportdir = System.IO.Path.GetTempPath
          ' reportFileNamePre gets a value only on this default-directory branch. When
          ' OUTFLOWXMLDIR is supplied it stays Nothing, and Nothing concatenates as an empty
          ' string in the file name below.
          If reportFileNamePre = "" Then reportFileNamePre = "Report"
          reportdir = reportdir & streamstatsReportDir & "\"
        End If
        ' The trailing backslash is added here because the file name is appended by plain
        ' concatenation; "C:\out" would otherwise give "C:\outFlowStats...".
        If Not reportdir.EndsWith("\") Then reportdir = reportdir + "\"
        Dim isDirExist As Boolean = False
        ' The directory is created if needed before the StreamWriter opens a file in it; the
        ' isDirExist result is not checked afterwards.
        ApConfigBasic.MakeSureDirExist(reportdir, isDirExist)
        Dim drainid As String = ApConfigBasic.HashtableGetString(htParams, "DRAINID", "")
        ' With prefix "Report" and drain id "12" the name is "FlowStatsReport12_" followed by the
        ' GetDateTimeAsString timestamp and ".htm", so each run writes a new file.
        Dim outputFlowFileName As String = "FlowStats" + reportFileNamePre + drainid + "_" + ApConfigBasic.GetDateTimeAsString(System.DateTime.Now, False, 0, 0, 0, 0, 0, 0, 0) + ".htm"
        outputFlowFileURL = reportdir & outputFlowFileName
        ' The XML copy sits beside the HTML file with the same base name; the regex swaps only a
        ' final ".htm", case-insensitively, so "A.HTM" becomes "A.xml".
        outputFlowXMLFileURL = System.Text.RegularExpressions.Regex.Replace(outputFlowFileURL, "\.htm$", ".xml", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
      Else
        ' An XML path that does not end in ".xml" is left unchanged by this replace, so the
        ' derived HTML path is then the same string.
        outputFlowFileURL = System.Text.RegularExpressions.Regex.Replace(outputFlowXMLFileURL, "\.xml$", ".htm", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
      End If

      ' OUTPUTFLOWHTMFILE overrides only the HTML path; the XML path worked out above is kept for
      ' the save below.
      If outputFlowHtmFile <> "" Then
        outputFlowFileURL = outputFlowHtmFile
      End If

      ' RDURL is stored before the file is opened, so the caller has the HTML path even when a
      ' later step fails and -1 is returned.
      ApConfigBasic.HashtableAddValue(htParams, "RDURL", outputFlowFileURL, False)

      ' FileMode.Create truncates an existing file of the same name, and Encoding.UTF8 makes the
      ' writer emit a byte-order mark at the start.
      fso = New StreamWriter(New FileStream(outputFlowFileURL, FileMode.Create), System.Text.Encoding.UTF8)

      Dim htregionnssareatag As Hashtable = ApConfigBasic.HashtableGetValue(htParams, "REGIONNSSAREATAG", Nothing, True)
      Dim onCoordReach As Boolean = False
      ' Only the exact string "1" selects the coordinated-reach layout of the drainage-area
      ' section; a missing key gives CStr(Nothing) = "", so the default layout is used.
      If CStr(ApConfigBasic.HashtableGetValue(htParams, "ONCOORDINATEDREACH", Nothing, True)) = "1" Then
        onCoordReach = True
      End If

      Dim stateName As String = ""
      Dim descr As String = ""
      Dim nnName As String = ""

      Dim regionArea As String = ""
      Dim drainArea As String = ""
      Dim drainAreaNextArea As String = ""
      Dim percUrban2001 As String = ""
      Dim percImp2001 As String = ""

      Dim latd As Integer = 0
      Dim latm As Integer = 0
      Dim slatm As Integer = 0

      Dim lond As Integer = 0
      Dim lonm As Integer = 0
      Dim slonm As Integer = 0

      Dim sLat As String = ""
      Dim sLong As String = ""

      Dim wsReachCodeString As String = ""
      Dim wsMeasureString As String = ""

      Dim hideCoordReach As Boolean

      Dim dateMon As String
      Dim idxx As Integer
      Dim ztemp As String
      Dim dShowRes As Double

      Dim mydoc As XmlDocument
      Dim strXMLFilePath As String = ""
      Dim rownodes As XmlNodeList

      Dim swudXMLString As String

      Dim regionNode As XmlElement
      Dim compstatNode As XmlElement
      Dim rowXmlNodeList As XmlNodeList
      Dim flowTypeNodes As XmlNodeList
      Dim flowTypeNode As XmlElement
      Dim flowNode As XmlElement
      Dim flowStatNodes As XmlNodeList
      Dim flowStatNode As XmlElement
      Dim paramStatNodes As XmlNodeList
      Dim statname As String
      Dim statvalue As String
      Dim sWarning As String

      Dim tmpStr As String = ""
      Dim firstPass As Boolean

      Dim statArea As String = ""
      Dim statPercent As String = ""

      Dim node As XmlNode

      Dim basinEdited As Boolean

      Dim flowtypeURL As String
      Dim CitationString As String

      ' The head disables browser caching with three meta directives and references the stylesheet
      ' and scripts by site-relative paths, which resolve only when the page is served from a web
      ' host.
      fso.WriteLine("<!DOCTYPE HTML PUBLIC ""-//W3C//DTD HTML 4.0 Transitional//EN"">")
      fso.WriteLine("<HTML xmlns=""http://www.w3.org/TR/REC-html40/strict.dtd"">")
      fso.WriteLine("<HEAD>")
      fso.WriteLine("<META HTTP-EQUIV='Pragma' CONTENT='no-cache'>")
      fso.WriteLine("<META HTTP-EQUIV='CACHE-CONTROL' CONTENT='no-cache'>")
      fso.WriteLine("<META HTTP-EQUIV='expires' content='-1'/>")

      fso.WriteLine("<link rel=STYLESHEET type=text/css href=/common/css/ss.css>")
      fso.WriteLine("<script type='application/javascript' src='http://www.velvatec.gov/scripts/analytics/velvatec-analytics.js'></script>")
      fso.WriteLine("<script type='application/javascript' src='/common/js/ga.js'></script>")

      fso.WriteLine("</HEAD>")

      Dim imgResPath As String = ApConfigBasic.HashtableGetString(htParams, "HASOUTPUT", "")
      fso.WriteLine("<body>")
      fso.WriteLine("<h2><span style='font-family:Tahoma;color:black'>Streamstats Ungaged Site Report<o:p></o:p></span></h2>")
      Dim tz As System.TimeZone = System.TimeZone.CurrentTimeZone
      Dim timezoneName As String
      ' The time-zone label follows the local machine's daylight-saving state at the moment of
      ' writing, not the site's location.
      If tz.IsDaylightSavingTime(Now) Then
        timezoneName = tz.DaylightName
      Else
        timezoneName = tz.StandardName
      End If
      ' Builds weekday abbreviation, month abbreviation, day, year, short time, then seconds
      ' padded to two digits (Right("0" & 7, 2) gives "07") and the zone name, because the
      ' short-time format drops seconds.
      dateMon = WeekdayName(Weekday(Now, vbSunday), True, vbSunday) + " " + MonthName(Month(Now), True) + " " + CStr(Now.Day) + " " + CStr(Year(Now())) + " " + FormatDateTime(Now(), vbShortTime) + ":" + Right("0" & Second(Now), 2) + " " + timezoneName
      fso.WriteLine("<p class=MsoNormal><b><span style='font-family:Tahoma;color:black;font-size:10.0pt'>Date: " + dateMon + "<br>")
      stateName = ApConfigBasic.HashtableGetString(htParams, "STATENAME", "")
      ' Lines in this block end with <br> and sit inside the bold paragraph opened above; that
      ' paragraph is closed only after the warnings from delineation further down.
      If stateName <> "" Then fso.WriteLine("Site Location: " & stateName & "<br>")

      Dim dLat As Double = 0.0
      Dim dLon As Double = 0.0
      Dim var As String

      ' LATLONGTYPE is a nested hashtable whose keys label each coordinate pair. Hashtable key
      ' order is not defined, so several pairs can appear in any order.
      Dim htLatLong As Hashtable = ApConfigBasic.HashtableGetValue(htParams, "LATLONGTYPE", Nothing, True)
      Dim arVal() As String = Nothing

      ' Each value must split on "|" into exactly two parts, latitude then longitude; any other
      ' count skips the key without output.
      Const nLatLong As Integer = 2
      If Not (htLatLong Is Nothing) Then
        ' latd, latm, slatm and the longitude parts are shared across keys, so a non-numeric part
        ' keeps the degrees, minutes and seconds from the previous key, or 0 for the first.
        For Each var In htLatLong.Keys
          sLat = ApConfigBasic.HashtableGetString(htLatLong, var, "")
          If sLat <> "" Then
            ' For example "44.123456|-93.5" splits into "44.123456" and "-93.5".
            arVal = sLat.Split("|"c)
            If Not (arVal Is Nothing) Then
              If arVal.Length = nLatLong Then
                sLat = arVal(0)
                sLong = arVal(1)
                ' ConvertDecimalDegreesToDegMinSec fills the degree, minute and second integers by
                ' reference. The decimal value is then turned back into a string so the rounding
                ' step below can format it.
                If IsNumeric(sLat) Then
                  dLat = CDbl(sLat)
                  ApHydroConfig.ConvertDecimalDegreesToDegMinSec(dLat, latd, latm, slatm)
                  sLat = dLat
                End If
                If IsNumeric(sLong) Then
                  dLon = CDbl(sLong)
                  ApHydroConfig.ConvertDecimalDegreesToDegMinSec(dLon, lond, lonm, slonm)
                  sLong = dLon
                End If
                ' Rounding to four places and formatting with four decimals turns "44.123456" into
                ' "44.1235" and "-93.5" into "-93.5000"; FormatNumber uses the current culture's
                ' separators.
                If IsNumeric(sLat) Then
                  sLat = FormatNumber(System.Math.Round(CDbl(sLat), 4), 4)
                End If
                If IsNumeric(sLong) Then
                  sLong = FormatNumber(System.Math.Round(CDbl(sLong), 4), 4)
                End If
                ' The integer parts are shown in brackets with minutes and seconds zero-padded by
                ' Format "00", so 5 minutes 3 seconds prints as "05 03".
                fso.WriteLine(var & " " + "Latitude: " + sLat + " (" & latd & " " + Format(latm, "00") + " " + Format(slatm, "00") + ")" + "<br>")
                fso.WriteLine(var & " " + "Longitude: " + sLong + " (" & lond & " " + Format(lonm, "00") + " " + Format(slonm, "00") + ")" + "<br>")
              End If
            End If
          End If
        Next
      End If

      ' HashtableGetValue can return Nothing here, and in Visual Basic Nothing compares equal to
      ' "", so a missing reach code or measure writes no line.
      wsReachCodeString = ApConfigBasic.HashtableGetValue(htParams, "WSHDREACHCODE", Nothing, True)
      wsMeasureString = ApConfigBasic.HashtableGetValue(htParams, "WSHDMEASURE", Nothing, True)
      If wsReachCodeString <> "" Then
        fso.WriteLine("ReachCode: " + wsReachCodeString + "<br>")
      End If

      If wsMeasureString <> "" Then
        If IsNumeric(wsMeasureString) Then
          ' A numeric measure is shown with two decimals, so 12.3456 prints as "12.35"; text that
          ' is not numeric is printed unchanged.
          wsMeasureString = FormatNumber(System.Math.Round(CDbl(wsMeasureString), 2), 2)
        End If
        fso.WriteLine("Measure: " + wsMeasureString + "<br>")
      End If

      ' Despite the variable name, RESULTXMLSTRING holds the XML text itself; LoadXml parses it,
      ' and a malformed string throws into the Catch, which returns -1.
      strXMLFilePath = ApConfigBasic.HashtableGetValue(htParams, "RESULTXMLSTRING", Nothing, True)
      If strXMLFilePath <> "" Then
        mydoc = New XmlDocument()

        mydoc.LoadXml(strXMLFilePath)
        ' The parsed result is written to the XML path worked out at the top, so the XML file
        ' exists before any of the HTML body that depends on it.
        mydoc.Save(outputFlowXMLFileURL)

        Dim areatag As String = ApConfigBasic.HashtableGetString(htParams, "AREATAG", "")

        ' Outside a coordinated reach, the summary lists one area per region from the NSS
        ' scenarios; on a coordinated reach it prints a single Drainage Area taken from the region
        ' parameters.
        If Not onCoordReach Then
          ' This first loop keeps the largest numeric scenario area. For areas "10", "25.3" and
          ' "7" drainArea ends as "25.3". If the first area is not numeric, no later one can
          ' replace it, because both sides must pass IsNumeric.
          rownodes = mydoc.SelectNodes("Streamstats/STREAMFLOWS/STREAMFLOW/NSSproject/NSSScenario")
          If rownodes.Count > 0 Then
            Dim nssScenarioNode As XmlElement
            For Each nssScenarioNode In rownodes
              If drainArea = "" Then
                drainArea = nssScenarioNode.GetAttribute("area")
              Else
                drainAreaNextArea = nssScenarioNode.GetAttribute("area")
                If IsNumeric(drainAreaNextArea) AndAlso IsNumeric(drainArea) AndAlso CDbl(drainAreaNextArea) > CDbl(drainArea) Then
                  drainArea = drainAreaNextArea
                End If
              End If
            Next
          End If
          ' When no scenario carries an area, the value is read from htParams under the key named
          ' by AREATAG.
          If drainArea = "" Then
            drainArea = ApConfigBasic.HashtableGetString(htParams, areatag, "")
          End If

          ' The second loop walks each STREAMFLOW and records its scenario areas. Here areaparam
          ' is the label printed, with underscores shown as spaces, and name is the key used later
          ' for percentages.
          rownodes = mydoc.SelectNodes("Streamstats/STREAMFLOWS/STREAMFLOW")
          Dim nssScenarioList As XmlNodeList
          Dim regionname As String = ""
          Dim htRegionArea3 As New Hashtable
          Dim regionname2 As String = ""
          For Each regionNode In rownodes
            regionname = regionNode.GetAttribute("areaparam")
            regionname2 = regionNode.GetAttribute("name")
            nssScenarioList = regionNode.SelectNodes("NSSproject/NSSScenario")
            For Each node In nssScenarioList
              drainAreaNextArea = CType(node, XmlElement).GetAttribute("area")
              If drainAreaNextArea <> "" Then
                ' htRegionArea3 removes duplicates by areaparam, so each label is printed once,
                ' with the first non-empty scenario area found for it.
                If ApConfigBasic.HashtableGetString(htRegionArea3, regionname, "") = "" Then
                  ApConfigBasic.HashtableAddValue(htRegionArea3, regionname, regionname, False)
                  fso.WriteLine(Replace(regionname, "_", " ") + ": " + drainAreaNextArea + " mi2 <br>")
                End If
                ' Every non-empty scenario area is offered to htRegionArea2 under the STREAMFLOW
                ' name, without the areaparam check above; which value remains for a name with
                ' several scenarios depends on how HashtableAddValue treats an existing key.
                ApConfigBasic.HashtableAddValue(htRegionArea2, regionname2, drainAreaNextArea, False)      'get side area
              End If
            Next
          Next
        Else
          ' On a coordinated reach the drainage area comes from the first region parameter whose
          ' name matches AREATAG.
          rownodes = mydoc.SelectNodes("Streamstats/STREAMFLOWS/STREAMFLOW/REGIONS/REGION/PARAMETERS/PARAMETER")
          For Each regionNode In rownodes
            ' The match ignores case and surrounding spaces, so a parameter named " drnarea "
            ' matches an AREATAG of "DRNAREA". The loop stops at the first match, whether its
            ' value is empty or not.
            If Trim(UCase(regionNode.GetAttribute("name"))) = Trim(UCase(areatag)) Then
              drainArea = regionNode.GetAttribute("value")
              If drainArea = "" Then
                Exit For
              Else
                fso.WriteLine("Drainage Area: " + drainArea + " mi2 <br>")
                Exit For
              End If
            End If
          Next
        End If

      End If

      ' The land-cover percentages are printed as given; they are also kept as strings for the
      ' threshold checks below.
      percUrban2001 = ApConfigBasic.HashtableGetString(htParams, "URBNLCD01", "")
      If percUrban2001 <> "" Then fso.WriteLine("Percent Urban: " & percUrban2001 + " %<br>")
      percImp2001 = ApConfigBasic.HashtableGetString(htParams, "IMPNLCD01", "")
      If percImp2001 <> "" Then fso.WriteLine("Percent Impervious: " & percImp2001 + " %<br>")

      Dim sWarning2 As String = ApConfigBasic.HashtableGetString(htParams, "WARNINGDEL", "")
      ' Either branch closes the bold span opened with the Date line, so exactly one of these two
      ' writes must run.
      If sWarning2 <> "" Then
        fso.WriteLine("<p>Warning from delineation: " + sWarning2 + "</b></span><p>")
      Else
        fso.WriteLine("</b></span><p>")
      End If

      ' A warning is printed only when the percentage is numeric, the threshold is numeric, the
      ' message is not blank, and the value is strictly above the threshold: 30 against 25 warns,
      ' 25 against 25 does not.
      If IsNumeric(percUrban2001) Then
        Dim percUrbanThreshold As String = ApConfigBasic.HashtableGetValue(htParams, "UrbanPercentThreshold", Nothing, True)
        Dim urbanWarningMessage As String = ApConfigBasic.HashtableGetValue(htParams, "UrbanWarningMessage", Nothing, True)
        ' Because And and AndAlso are evaluated left to right, the CDbl conversions run only after
        ' both IsNumeric checks and the blank-message check have passed.
        If IsNumeric(percUrbanThreshold) And Trim(urbanWarningMessage) <> "" AndAlso CDbl(percUrban2001) > CDbl(percUrbanThreshold) Then
          fso.WriteLine("<span style='font-family:Tahoma;color:black;font-size:10.0pt;'><b>" + "Warning:" + "</b> " + urbanWarningMessage + "</span>" + "</P>")
        End If
      End If
      If IsNumeric(percImp2001) Then
        Dim percImperviousThreshold As String = ApConfigBasic.HashtableGetValue(htParams, "ImperviousPercentThreshold", Nothing, True)
        Dim imperviousWarningMessage As String = ApConfigBasic.HashtableGetValue(htParams, "ImperviousWarningMessage", Nothing, True)
        If IsNumeric(percImperviousThreshold) And Trim(imperviousWarningMessage) <> "" AndAlso CDbl(percImp2001) > CDbl(percImperviousThreshold) Then
          fso.WriteLine("<span style='font-family:Tahoma;color:black;font-size:10.0pt;'><b>" + "Warning:" + "</b> " + imperviousWarningMessage + "</span>" + "</P>")
        End If
      End If

      Dim sreturnmsg As String

      ' With no result XML, the page shows any earlier RETURNMSG as an error in place of all
      ' result tables.
      If strXMLFilePath = "" Then
        sreturnmsg = ApConfigBasic.HashtableGetString(htParams, "RETURNMSG", "")
        If sreturnmsg <> "" Then fso.WriteLine("Error: " & sreturnmsg)
      Else
        ' The same XML text is parsed again for this pass, so this pass does not depend on the
        ' document used for the area summary.
        mydoc = New XmlDocument()
        mydoc.LoadXml(strXMLFilePath)
        tmpStr = ""
        Dim statname2 As String
        Dim statvalue2 As String
        Dim flowParam As XmlElement

        Dim statList As XmlNodeList

        ' Each child of a STREAMFLOWS element is treated as one flow type. Its name, description,
        ' type and usecoordinatedreach attributes choose what is written for it in this pass and
        ' the next.
        rownodes = mydoc.SelectNodes("Streamstats/STREAMFLOWS")
        For Each regionNode In rownodes
          statList = regionNode.ChildNodes
          ' The loop variable is an XmlElement, so every child here must be an element; a text or
          ' comment node would fail the implicit cast and send control to the Catch.
          For Each flowTypeNode In statList
            statname = flowTypeNode.GetAttribute("name")
            descr = Trim(flowTypeNode.GetAttribute("description"))
            hideCoordReach = False
            ' Only the trimmed value "1" counts; hideCoordReach is reset for each flow type so one
            ' coordinated-reach entry does not carry over to the next.
            If Trim(flowTypeNode.GetAttribute("usecoordinatedreach")) = "1" Then
              hideCoordReach = True
            End If

            ' Coordinated-reach flow types show reach identity and drainage-area bounds here
            ' instead of a basin-characteristics table.
            If hideCoordReach Then
              Dim sCoordReachCode As String = ApConfigBasic.HashtableGetString(htParams, "CoordReachCode", "")
              fso.WriteLine("<b>Coordinated Reach</b><br>")
              fso.WriteLine("ID: " + sCoordReachCode + "<br>")
              ' Reassigning rownodes does not disturb the outer loop, because For Each reads its
              ' collection once at the start; the outer loop keeps walking the STREAMFLOWS list.
              rownodes = mydoc.SelectNodes("Streamstats/COORDREACH")
              Dim reachInfo As XmlElement
              For Each reachInfo In rownodes
                fso.WriteLine("Stream Name: " + reachInfo.GetAttribute("stream") + "<br>")
                fso.WriteLine("Begin Drainage Area: " + reachInfo.GetAttribute("beginda") + "<br>")
                fso.WriteLine("End Drainage Area: " + reachInfo.GetAttribute("endda") + "<br>")
              Next
              fso.WriteLine("</b></span><p>")
            Else

              'get edited status
              basinEdited = CBool(ApConfigBasic.HashtableGetValue(htParams, "EDITED", False, True))
              ' EDITED defaults to False when absent. The notice is repeated for each
              ' non-coordinated flow type, since each gets its own table.
              If basinEdited Then
                fso.WriteLine("<span style='font-family:Tahoma;color:black;font-size:10.0pt;font-weight:bold;'>" + "Basin parameters have been edited." + "</span>" + "</P>")
              End If

              ' Each table has four columns (parameter, value, min, max), so every title and
              ' heading row below uses colspan=4.
              fso.WriteLine("<table border=1 cellspacing=3 cellpadding=0 style='mso-cellspacing:1.5pt;mso-padding-alt:0in 0in 0in 0in'>")

              fso.WriteLine("<tr>")
              fso.WriteLine("<td colspan=4>")
              fso.WriteLine("<p class=MsoNormal><b style='mso-bidi-font-weight:normal'><span")
              fso.WriteLine(" style='font-size:11.0pt;mso-bidi-font-size:9.0pt;font-family:Tahoma;")
              fso.WriteLine("color:blue'>" + descr + " Basin Characteristics<o:p></o:p></span></b></p>")
              fso.WriteLine("</td>")
              fso.WriteLine("</tr>")

              ' The children are scanned twice: first for COMPPARAMS, so the computed parameters
              ' appear directly under the title, then for REGIONS and WARNINGS in document order.
              flowStatNodes = flowTypeNode.ChildNodes
              Dim paramXMLString As String
              For Each flowStatNode In flowStatNodes
                ' Each computed parameter becomes a full-width row "name=value", with underscores
                ' in the name shown as spaces.
                If flowStatNode.Name = "COMPPARAMS" Then
                  paramStatNodes = flowStatNode.ChildNodes
                  For Each compstatNode In paramStatNodes
                    statname2 = Trim(Replace(compstatNode.GetAttribute("name"), "_", " "))
                    statvalue2 = compstatNode.GetAttribute("value")

                    fso.WriteLine("<tr>")
                    fso.WriteLine("<td colspan=4>")
                    fso.WriteLine("<p class=MsoNormal><b style='mso-bidi-font-weight:normal'><span style='font-size:9.0pt;font-family:Tahoma;")
                    fso.WriteLine("color:black'> " + statname2 + "=" + statvalue2 + "<o:p></o:p></span></b></p>")
                    fso.WriteLine("</td>")
                    fso.WriteLine("</tr>")
                  Next
                End If
              Next

              ' Second scan: each region of the flow type gets a heading row, optional
              ' borrowed-region percentages, and its parameter rows; WARNINGS children become a
              ' nested italic table.
              flowStatNodes = flowTypeNode.ChildNodes
              For Each flowStatNode In flowStatNodes
                If flowStatNode.Name = "REGIONS" Then
                  paramStatNodes = flowStatNode.ChildNodes
                  For Each compstatNode In paramStatNodes
                    paramXMLString = ApConfigBasic.HashtableGetValue(htParams, statname + "XMLSTRING", Nothing, True)
                    ApConfigBasic.HashtableAddValue(htRegionArea, statname, paramXMLString, True)

                    ' A region is hidden only when displayparams is exactly "0"; a missing
                    ' attribute reads as "", so the region is shown.
                    If compstatNode.GetAttribute("displayparams") <> "0" Then  'only show parameters when displayparam is <> 0
                      statArea = compstatNode.GetAttribute("area")

                      ' The denominator is the scenario area recorded for this flow type's name
                      ' during the area summary; without it, no percentages can be computed.
                      regionArea = ApConfigBasic.HashtableGetString(htRegionArea2, statname, "")  'for Coordinated reaches
                      statPercent = ""
                      ' For statArea 12.5 and regionArea 50 the percent is Round(12.5 / 50 × 100,
                      ' 0) = 25. A zero, missing or non-numeric regionArea leaves statPercent
                      ' empty, which avoids dividing by zero.
                      If IsNumeric(regionArea) AndAlso CDbl(regionArea) > 0 AndAlso IsNumeric(statArea) Then
                        statPercent = FormatNumber(System.Math.Round((CDbl(statArea) / CDbl(regionArea)) * 100, 0), 0)
                      End If

                      Dim statParamNode As XmlNode
                      Dim borrowregionNodeList As XmlNodeList = Nothing
                      flowParam = Nothing
                      rowXmlNodeList = Nothing
                      ' flowParam holds the first child of PARAMETERS and is used only to decide
                      ' whether the Parameter/Value/Min/Max header rows are written. When
                      ' PARAMETERS has no children, Item(0) returns Nothing and the header is
                      ' skipped.
                      For Each statParamNode In compstatNode.ChildNodes
                        If statParamNode.Name = "PARAMETERS" Then
                          flowParam = CType(statParamNode.ChildNodes.Item(0), XmlElement)
                        ElseIf statParamNode.Name = "ORIGREGIONS" Then
                          borrowregionNodeList = statParamNode.ChildNodes
                        End If
                      Next

                      Dim borrowregionNode2 As XmlElement
                      Dim tmpcomment As String = ""

                      ' A region with ORIGREGIONS children is shown as the largest region used for
                      ' the computation, and its area is replaced by the breakdown listed below.
                      If Not borrowregionNodeList Is Nothing AndAlso borrowregionNodeList.Count > 0 Then
                        tmpcomment = ", largest region used for computation"
                      End If

                      fso.WriteLine("<tr>")
                      fso.WriteLine("<td colspan=4>")
                      fso.WriteLine("<p class=MsoNormal><b style='mso-bidi-font-weight:normal'><span style='font-size:9.0pt;font-family:Tahoma;")
                      ' Three heading forms: percent, name and area when the denominator is known;
                      ' name and area otherwise; name plus the largest-region note when
                      ' ORIGREGIONS is present.
                      If tmpcomment = "" Then
                        If IsNumeric(regionArea) AndAlso CDbl(regionArea) > 0 Then      'for coordinate reaches
                          fso.WriteLine("color:black'> " + statPercent + "% " + Replace(compstatNode.GetAttribute("name"), "_", " ") + " (" + statArea + " mi2)" + "<o:p></o:p></span></b>")
                        Else
                          fso.WriteLine("color:black'> " + Replace(compstatNode.GetAttribute("name"), "_", " ") + " (" + statArea + " mi2)" + "<o:p></o:p></span></b>")

                        End If
                      Else
                        fso.WriteLine("color:black'> " + Replace(compstatNode.GetAttribute("name"), "_", " ") + tmpcomment + "<o:p></o:p></span></b>")

                      End If

                      ' The borrowed regions go into the same cell, separated by commas after the
                      ' first, each with its own share of regionArea.
                      If Not borrowregionNodeList Is Nothing AndAlso borrowregionNodeList.Count > 0 Then
                        fso.WriteLine("<br>")
                        fso.WriteLine("Regions within the watershed: ")

                        Dim firstRegion As Boolean = True

                        For Each borrowregionNode2 In borrowregionNodeList
                          Dim pctarea As String = Trim(borrowregionNode2.GetAttribute("area"))
                          Dim sPerc As String = ""
                          ' For an original-region area of 30 and a regionArea of 120 the share is
                          ' 25. Without a positive numeric regionArea the share is blank and the
                          ' line reads "% name".
                          If IsNumeric(regionArea) AndAlso CDbl(regionArea) > 0 AndAlso IsNumeric(pctarea) Then
                            sPerc = FormatNumber(System.Math.Round((CDbl(pctarea) / CDbl(regionArea)) * 100, 0), 0)
                          End If

                          If firstRegion Then
                            firstRegion = False
                            fso.WriteLine(sPerc + "% " + Replace(borrowregionNode2.GetAttribute("name"), "_", " "))
                          Else
                            fso.WriteLine(", " + sPerc + "% " + Replace(borrowregionNode2.GetAttribute("name"), "_", " "))
                          End If
                        Next

                      End If

                      fso.WriteLine("</p>")
                      fso.WriteLine("</td>")
                      fso.WriteLine("</tr>")

                      ' The two header rows share a layout: Parameter and Value span both rows,
                      ' and the valid-range cell spans Min and Max in the second row.
                      If Not flowParam Is Nothing Then
                        fso.WriteLine("<tr>")
                        fso.WriteLine("<td rowspan=2>")
                        fso.WriteLine("<p class=MsoNormal><b><span style='font-size:9.0pt;font-family:Tahoma;")
                        fso.WriteLine("color:black'>&nbsp;Parameter<o:p></o:p></span></b></p>")
                        fso.WriteLine("</td>")
                        fso.WriteLine("<td rowspan=2 valign=top align=middle>")
                        fso.WriteLine("<p class=MsoNormal>&nbsp;<b><span")
                        fso.WriteLine("style='font-size:9.0pt;font-family:Tahoma;color:black'>Value<o:p></o:p></span></b></p>")
                        fso.WriteLine("</td>")
                        fso.WriteLine("<td valign=top align=middle colspan=2>")
                        fso.WriteLine("<p class=MsoNormal>&nbsp;<b><span")
                        fso.WriteLine("style='font-size:9.0pt;font-family:Tahoma;color:black'>Regression Equation Valid Range<o:p></o:p></span></b></p>")
                        fso.WriteLine("</td>")
                        fso.WriteLine("</tr>")

                        fso.WriteLine("<tr>")
                        fso.WriteLine("<td valign=top align=middle>")
                        fso.WriteLine("<p class=MsoNormal>&nbsp;<b><span")
                        fso.WriteLine("style='font-size:9.0pt;font-family:Tahoma;color:black'>Min<o:p></o:p></span></b></p>")
                        fso.WriteLine("</td>")
                        fso.WriteLine("<td valign=top align=middle>")
                        fso.WriteLine("<p class=MsoNormal>&nbsp;<b><span")
                        fso.WriteLine("style='font-size:9.0pt;font-family:Tahoma;color:black'>Max<o:p></o:p></span></b></p>")
                        fso.WriteLine("</td>")
                        fso.WriteLine("</tr>")

                      End If

                      ' The parameter rows come from a fresh scan of the children; if several
                      ' PARAMETERS elements exist, the last one's children are listed.
                      For Each statParamNode In compstatNode.ChildNodes
                        If statParamNode.Name = "PARAMETERS" Then
                          rowXmlNodeList = statParamNode.ChildNodes
                        End If
                      Next

                      ' One row per parameter: name with units, value with any warning in
                      ' brackets, then the min and max attributes as given.
                      If Not (rowXmlNodeList Is Nothing) Then

                        Dim flowXMLNode As XmlElement
                        For Each flowXMLNode In rowXmlNodeList
                          nnName = flowXMLNode.GetAttribute("name")
                          'remove "_" in name string to blank
                          nnName = Replace(nnName, "_", " ")

                          Dim units As String = ""

                          ' GetAttribute returns an empty string, not DBNull, for a missing
                          ' attribute, so a missing units attribute leaves units empty and no
                          ' bracket is added.
                          If Not IsDBNull(flowXMLNode.GetAttribute("units")) Then units = flowXMLNode.GetAttribute("units")

                          ' Unit codes are rewritten for display: "ft_Per_mi" becomes " (ft/mi)",
                          ' and a "_Percent" suffix becomes "%".
                          If units <> "" Then
                            units = Replace(units, "_Per_", "/")
                            units = Replace(units, "_Percent", "%")
                            units = " (" + units + ")"
                          End If
                          nnName = nnName + units

                          Dim nnValue As String = flowXMLNode.GetAttribute("value")
                          ' A non-empty warning attribute is appended to the value, so "12.3" with
                          ' warning "out of range" shows as "12.3 (out of range)".
                          If Not IsDBNull(flowXMLNode.GetAttribute("warning")) Then
                            If flowXMLNode.GetAttribute("warning") <> "" Then
                              nnValue += " (" + flowXMLNode.GetAttribute("warning") + ")"
                            End If
                          End If

                          fso.WriteLine("<tr>")
                          fso.WriteLine("<td valign=top style = 'padding:.75pt .75pt .75pt .75pt'>")
                          fso.WriteLine("<p class=MsoNormal align=right style='text-align:left'><span")
                          fso.WriteLine("style='font-size:9.0pt;font-family:Tahoma;color:black'>&nbsp;" + nnName + "<o:p></o:p></span></p>")
                          fso.WriteLine("</td>")
                          fso.WriteLine("<td  valign=top style = 'padding:.75pt .75pt .75pt .75pt'>")
                          fso.WriteLine("<p class=MsoNormal align=right style='text-align:right'><![if !supportEmptyParas]>&nbsp;<![endif]><span")
                          fso.WriteLine("style='font-size:9.0pt;font-family:Tahoma;color:black'>" + nnValue + "<o:p></o:p></span></p>")
                          fso.WriteLine("</td>")
                          fso.WriteLine("<td valign=top>")
                          fso.WriteLine("<p class=MsoNormal align=right style='text-align:right'><![if !supportEmptyParas]>&nbsp;<![endif]><span")
                          fso.WriteLine("style='font-size:9.0pt;font-family:Tahoma;color:black'>" + flowXMLNode.GetAttribute("min") + "<o:p></o:p></span></p>")
                          fso.WriteLine("</td>")
                          fso.WriteLine("<td valign=top>")
                          fso.WriteLine("<p class=MsoNormal align=right style='text-align:right'><![if !supportEmptyParas]>&nbsp;<![endif]><span")
                          fso.WriteLine("style='font-size:9.0pt;font-family:Tahoma;color:black'>" + flowXMLNode.GetAttribute("max") + "<o:p></o:p></span></p>")
                          fso.WriteLine("</td>")
                          fso.WriteLine("</tr>")
                        Next
                      End If
                    End If
                  Next
                ElseIf flowStatNode.Name = "WARNINGS" Then
                  ' Each WARNINGS child contributes its msg attribute as one italic row of a table
                  ' nested inside the current four-column table.
                  Dim subrowXmlNodeList As XmlNodeList = flowStatNode.ChildNodes
                  fso.WriteLine("<table>")
                  Dim parameterNode As XmlElement
                  For Each parameterNode In subrowXmlNodeList
                    fso.WriteLine("<tr><td><i>")
                    fso.WriteLine(parameterNode.GetAttribute("msg"))
                    fso.WriteLine("</i></td></tr>")
                  Next
                  fso.WriteLine("</table>")

                End If
              Next
              ' Closes the flow type's basin-characteristics table opened above, followed by two
              ' line breaks of spacing.
              fso.WriteLine("</table>")
              fso.WriteLine("<br>")
              fso.WriteLine("<br>")
            End If
          Next
        Next
        'end basin characteristics

        'streamflow statistics table  for ungaged sites
        mydoc = New XmlDocument()
        ' Third pass over the same XML text: the streamflow-statistics tables, written per flow
        ' type in document order after all basin characteristics.
        mydoc.LoadXml(strXMLFilePath)
        tmpStr = ""
        rownodes = mydoc.SelectNodes("Streamstats/STREAMFLOWS")
        firstPass = True

        For Each regionNode In rownodes
          flowTypeNodes = regionNode.ChildNodes
          ' flowtypeURL and CitationString are cleared for each flow type, so a URL or citation is
          ' printed only under the flow type that supplied it.
          For Each flowTypeNode In flowTypeNodes
            'reset used in coord reach stuff
            hideCoordReach = False
            flowtypeURL = ""
            CitationString = ""
            If Trim(flowTypeNode.GetAttribute("usecoordinatedreach")) = "1" Then
              hideCoordReach = True
            End If

            ' Coordinated-reach flow types get a four-column table of statistic, flow, a coef and
            ' b coef for each FLOWTYPE under FLOWS.
            If hideCoordReach Then
              If ApConfigBasic.HashtableGetValue(htParams, "EDITED", False, True) Then
                fso.WriteLine("<span style='font-family:Tahoma;color:black;font-size:10.0pt;font-weight:bold;'>" + "Basin parameters have been edited." + "</span>")
              End If

              statname = flowTypeNode.GetAttribute("name")
              statvalue = flowTypeNode.GetAttribute("type")
              descr = Trim(flowTypeNode.GetAttribute("description"))

              ' Only FLOWS children are read in this layout; URL and CITATION elements are not
              ' collected for coordinated-reach flow types.
              flowStatNodes = flowTypeNode.ChildNodes

              For Each flowStatNode In flowStatNodes

                If flowStatNode.Name = "FLOWS" Then
                  paramStatNodes = flowStatNode.ChildNodes
                  For Each flowNode In paramStatNodes
                    If flowNode.Name = "FLOWTYPE" Then
                      rowXmlNodeList = flowNode.ChildNodes

                      ' firstPass is reset for each FLOWTYPE, so the title and heading rows are
                      ' written once, before the first statistic row; a FLOWTYPE with no children
                      ' writes no heading.
                      firstPass = True
                      Dim statParamNodes As XmlElement
                      For Each statParamNodes In rowXmlNodeList

                        If firstPass Then
                          fso.WriteLine("<table border=1 cellspacing=3 cellpadding=0 style='mso-cellspacing:1.5pt;")
                          fso.WriteLine("mso-padding-alt:0in 0in 0in 0in'>")
                          fso.WriteLine("<tr>")
                          fso.WriteLine("<td colspan=4>")
                          fso.WriteLine("<p class=MsoNormal><b style='mso-bidi-font-weight:normal'><span")
                          fso.WriteLine(" style='font-size:11.0pt;mso-bidi-font-size:9.0pt;font-family:Tahoma;")
                          fso.WriteLine("color:blue'>Streamflow Statistics using Coordinated Reach " + Replace(flowNode.GetAttribute("name"), "_", " ") + "<o:p></o:p></span></b></p>")
                          fso.WriteLine("</td>")
                          fso.WriteLine("</tr>")

                          fso.WriteLine("<tr>")
                          fso.WriteLine("<td rowspan=2>")
                          fso.WriteLine("<p class=MsoNormal><b style='mso-bidi-font-weight:normal'><span")
                          fso.WriteLine("style='font-size:9.0pt;font-family:Tahoma;color:black'>Statistic<o:p></o:p></span></b></p>")
                          fso.WriteLine("</td>")

                          fso.WriteLine("<td rowspan=2 align=middle>")
                          fso.WriteLine("<p class=MsoNormal><b style='mso-bidi-font-weight:normal'><span")
                          fso.WriteLine("style='font-size:9.0pt;font-family:Tahoma;color:black'>Flow (ft<sup>3</sup>/s)<o:p></o:p></span></b></p>")
                          fso.WriteLine("</td>")

                          fso.WriteLine("<td rowspan=2 align=middle>")
                          fso.WriteLine("<p class=MsoNormal><b style='mso-bidi-font-weight:normal'><span")
                          fso.WriteLine("style='font-size:9.0pt;font-family:Tahoma;color:black'> a coef<o:p></o:p></span></b></p>")
                          fso.WriteLine("</td>")

                          fso.WriteLine("<td rowspan=2 valign=top align=middle>")
                          fso.WriteLine("<p class=MsoNormal><b style='mso-bidi-font-weight:normal'><span")
                          fso.WriteLine("style='font-size:9.0pt;font-family:Tahoma;color:black'>b coef")
                          fso.WriteLine("<o:p></o:p></span></b></p>")
                          fso.WriteLine("</td>")
                          fso.WriteLine("</tr>")

                          fso.WriteLine("<tr>")
                          firstPass = False
                        End If
                        fso.WriteLine("<tr>")
                        fso.WriteLine("<td style = 'padding:.75pt .75pt .75pt .75pt'>")
                        fso.WriteLine("<p class=MsoNormal><span style='font-size:9.0pt;font-family:Tahoma;")
                        fso.WriteLine("color:black'>&nbsp;" + statParamNodes.GetAttribute("name") + "<o:p></o:p></span></p>")
                        fso.WriteLine("</td>")
                        fso.WriteLine("<td valign=top style='padding:.75pt .75pt .75pt .75pt'>")
                        fso.WriteLine("<p class=MsoNormal align=right style='text-align:right'><span")
                        fso.WriteLine("style='font-size:9.0pt;font-family:Tahoma;color:black'>&nbsp;" + statParamNodes.GetAttribute("value") + "<o:p></o:p></span></p>")
                        fso.WriteLine("</td>")
                        fso.WriteLine("<td valign=top style = 'padding:.75pt .75pt .75pt .75pt'>")
                        fso.WriteLine("<p class=MsoNormal align=right style='text-align:right'><![if !supportEmptyParas]>&nbsp;<![endif]><span")
                        fso.WriteLine("style='font-size:9.0pt;font-family:Tahoma;color:black'>" + statParamNodes.GetAttribute("acoef") + "<o:p></o:p></span></p>")
                        fso.WriteLine("</td>")
                        fso.WriteLine("<td valign=top style = 'padding:.75pt .75pt .75pt .75pt'>")
                        fso.WriteLine("<p class=MsoNormal align=right style='text-align:right'><![if !supportEmptyParas]>&nbsp;<![endif]><span")
                        fso.WriteLine("style='font-size:9.0pt;font-family:Tahoma;color:black'>" + statParamNodes.GetAttribute("bcoef") + "<o:p></o:p></span></p>")
                        fso.WriteLine("</td>")
                        fso.WriteLine("</tr>")

                      Next

                      fso.WriteLine("</table>")
                      fso.WriteLine("<p>")

                    End If
                  Next
                End If
              Next

            Else
              ' The type attribute chooses the layout: "Probability" gets a three-column
              ' statistic/value/error table, and every other type gets the regression table with
              ' error and optional prediction intervals.
              statname = flowTypeNode.GetAttribute("name")
              statvalue = flowTypeNode.GetAttribute("type")
              descr = Trim(flowTypeNode.GetAttribute("description"))

              If statvalue <> "Probability" Then
                flowStatNodes = flowTypeNode.ChildNodes
                For Each flowStatNode In flowStatNodes

                  If flowStatNode.Name = "FLOWS" Then
                    paramStatNodes = flowStatNode.ChildNodes
                    For Each flowNode In paramStatNodes
                      If flowNode.Name = "FLOWTYPE" Then
                        rowXmlNodeList = flowNode.ChildNodes
                        ' The heading is written lazily on the first statistic, so the column
                        ' count is known from the FLOWTYPE attributes before any cell is written.
                        firstPass = True

                        Dim statParamNodes As XmlElement
                        For Each statParamNodes In rowXmlNodeList

                          If firstPass Then
                            fso.WriteLine("<table border=1 cellspacing=3 cellpadding=0 style='mso-cellspacing:1.5pt;")
                            fso.WriteLine("mso-padding-alt:0in 0in 0in 0in'>")
                            fso.WriteLine("<tr>")
                            ' The title colspan equals the column count: Statistic, Value, Unit,
                            ' error, Equivalent years, Minimum and Maximum make 7. errortypeplus
                            ' adds 1 for 8. "Area-Averaged" drops the two prediction-interval
                            ' columns, giving 5, or 6 with errortypeplus.
                            If Trim(flowNode.GetAttribute("name")) <> "Area-Averaged" Then
                              If flowNode.HasAttribute("errortypeplus") Then
                                fso.WriteLine("<td colspan=8>")
                              Else
                                fso.WriteLine("<td colspan=7>")
                              End If

                            Else
                              If flowNode.HasAttribute("errortypeplus") Then
                                fso.WriteLine("<td colspan=6>")
                              Else
                                fso.WriteLine("<td colspan=5>")
                              End If

                            End If

                            fso.WriteLine("<p class=MsoNormal><b style='mso-bidi-font-weight:normal'><span")
                            fso.WriteLine(" style='font-size:11.0pt;mso-bidi-font-size:9.0pt;font-family:Tahoma;")
                            fso.WriteLine("color:blue'>" + descr + " Streamflow Statistics " + Replace(flowNode.GetAttribute("name"), "_", " ") + "<o:p></o:p></span></b></p>")
                            fso.WriteLine("</td>")
                            fso.WriteLine("</tr>")

                            fso.WriteLine("<tr>")
                            fso.WriteLine("<td rowspan=2>")
                            fso.WriteLine("<p class=MsoNormal><b style='mso-bidi-font-weight:normal'><span")
                            fso.WriteLine("style='font-size:9.0pt;font-family:Tahoma;color:black'>Statistic<o:p></o:p></span></b></p>")
                            fso.WriteLine("</td>")

                            fso.WriteLine("<td rowspan=2 align=middle>")
                            fso.WriteLine("<p class=MsoNormal><b style='mso-bidi-font-weight:normal'><span")
                            fso.WriteLine("style='font-size:9.0pt;font-family:Tahoma;color:black'>Value<o:p></o:p></span></b></p>")
                            fso.WriteLine("</td>")

                            fso.WriteLine("<td rowspan=2 align=middle>")
                            fso.WriteLine("<p class=MsoNormal><b style='mso-bidi-font-weight:normal'><span")
                            fso.WriteLine("style='font-size:9.0pt;font-family:Tahoma;color:black'>Unit<o:p></o:p></span></b></p>")
                            fso.WriteLine("</td>")

                            fso.WriteLine("<td rowspan=2 align=middle>")
                            fso.WriteLine("<p class=MsoNormal><b style='mso-bidi-font-weight:normal'><span")
                            fso.WriteLine("style='font-size:9.0pt;font-family:Tahoma;color:black'> " + flowNode.GetAttribute("errortype") + " (percent)<o:p></o:p></span></b></p>")
                            fso.WriteLine("</td>")

                            ' The extra error column appears only when the FLOWTYPE has an
                            ' errortypeplus attribute. Each row then adds its cell only if that
                            ' row has errorplus, so both must be present together for the columns
                            ' to line up.
                            If flowNode.HasAttribute("errortypeplus") Then

                              fso.WriteLine("<td rowspan=2 align=middle>")
                              fso.WriteLine("<p class=MsoNormal><b style='mso-bidi-font-weight:normal'><span")
                              fso.WriteLine("style='font-size:9.0pt;font-family:Tahoma;color:black'> " + flowNode.GetAttribute("errortypeplus") + " (percent)<o:p></o:p></span></b></p>")
                              fso.WriteLine("</td>")

                            End If

                            fso.WriteLine("<td width=90 rowspan=2 valign=top align=middle>")
                            fso.WriteLine("<p class=MsoNormal><b style='mso-bidi-font-weight:normal'><span")
                            fso.WriteLine("style='font-size:9.0pt;font-family:Tahoma;color:black'>Equivalent years of")
                            fso.WriteLine("record<o:p></o:p></span></b></p>")
                            fso.WriteLine("</td>")

                            ' The prediction-interval heading spans two columns and is followed by
                            ' a second header row with Minimum and Maximum; "Area-Averaged" tables
                            ' leave out both.
                            If Trim(flowNode.GetAttribute("name")) <> "Area-Averaged" Then

                              fso.WriteLine("<td colspan=2 align=middle>")
                              fso.WriteLine("<p class=MsoNormal><b style='mso-bidi-font-weight:normal'><span")
                              fso.WriteLine("style='font-size:9.0pt;font-family:Tahoma;color:black'>90-Percent Prediction")
                              fso.WriteLine("Interval<o:p></o:p></span></b></p>")
                              fso.WriteLine("</td>")

                            End If
                            fso.WriteLine("</tr>")

                            fso.WriteLine("<tr>")
                            If Trim(flowNode.GetAttribute("name")) <> "Area-Averaged" Then

                              fso.WriteLine("<td align=middle>")
                              fso.WriteLine("<p class=MsoNormal><b style='mso-bidi-font-weight:normal'><span")
                              fso.WriteLine("style='font-size:9.0pt;font-family:Tahoma;color:black'>Minimum<o:p></o:p></span></b></p>")
                              fso.WriteLine("</td>")

                              fso.WriteLine("<td valign=top align=middle>")
                              fso.WriteLine("<p class=MsoNormal><b style='mso-bidi-font-weight:normal'><span")
                              fso.WriteLine("style='font-size:9.0pt;font-family:Tahoma;color:black'>Maximum<o:p></o:p></span></b></p>")
                              fso.WriteLine("</td>")

                            End If
                            fso.WriteLine("</tr>")

                          End If

                          Dim statistic As String = flowTypeNode.GetAttribute("name")
                          Dim tmpmsg As String = ""
                          tmpStr = tmpmsg
                          firstPass = False
                          If tmpStr <> "" Then
                            fso.WriteLine("<tr>")
                            If Trim(flowNode.GetAttribute("name")) <> "Area-Averaged" Then
                              fso.WriteLine("<td colspan=7>")
                            Else
                              fso.WriteLine("<td colspan=5>")
                            End If
                            fso.WriteLine("<p class=MsoNormal><b style='mso-bidi-font-weight:normal'><span style='font-size:9.0pt;font-family:Tahoma;")
                            fso.WriteLine("color:black'>" + tmpStr + "<o:p></o:p></span></b></p>")
                            fso.WriteLine("</td>")
                            fso.WriteLine("</tr>")
                          End If
                          ' Each statistic row writes name, value, unit and error, then the
                          ' optional errorplus, equivalent years and, except for "Area-Averaged",
                          ' the low and high prediction-interval bounds.
                          fso.WriteLine("<tr>")
                          fso.WriteLine("<td style = 'padding:.75pt .75pt .75pt .75pt'>")
                          fso.WriteLine("<p class=MsoNormal><span style='font-size:9.0pt;font-family:Tahoma;")
                          fso.WriteLine("color:black'>&nbsp;" + statParamNodes.GetAttribute("name") + "<o:p></o:p></span></p>")
                          fso.WriteLine("</td>")
                          fso.WriteLine("<td valign=top style='padding:.75pt .75pt .75pt .75pt'>")
                          fso.WriteLine("<p class=MsoNormal align=right style='text-align:right'>")
                          fso.WriteLine("<span style='font-size:9.0pt;font-family:Tahoma;color:black'>&nbsp;" + statParamNodes.GetAttribute("value") + "<o:p></o:p></span></p>")
                          fso.WriteLine("</td>")
                          fso.WriteLine("<td valign=top style='padding:.75pt .75pt .75pt .75pt'>")
                          fso.WriteLine("<p class=MsoNormal align=right style='text-align:right'>")
                          fso.WriteLine("<span style='font-size:9.0pt;font-family:Tahoma;color:black'>&nbsp;" + statParamNodes.GetAttribute("unit") + "<o:p></o:p></span></p>")
                          fso.WriteLine("</td>")
                          fso.WriteLine("<td valign=top style = 'padding:.75pt .75pt .75pt .75pt'>")
                          fso.WriteLine("<p class=MsoNormal align=right style='text-align:right'><![if !supportEmptyParas]>&nbsp;<![endif]><span")
                          fso.WriteLine("style='font-size:9.0pt;font-family:Tahoma;color:black'>" + statParamNodes.GetAttribute("error") + "<o:p></o:p></span></p>")
                          fso.WriteLine("</td>")

                          ' HasAttribute separates a missing errorplus from an empty one: an empty
                          ' attribute still writes an empty cell and keeps the row aligned with an
                          ' errortypeplus heading.
                          If statParamNodes.HasAttribute("errorplus") Then
                            fso.WriteLine("<td valign=top style = 'padding:.75pt .75pt .75pt .75pt'>")
                            fso.WriteLine("<p class=MsoNormal align=right style='text-align:right'><![if !supportEmptyParas]>&nbsp;<![endif]><span")
                            fso.WriteLine("style='font-size:9.0pt;font-family:Tahoma;color:black'>" + statParamNodes.GetAttribute("errorplus") + "<o:p></o:p></span></p>")
                            fso.WriteLine("</td>")

                          End If

                          fso.WriteLine("<td valign=top style = 'padding:.75pt .75pt .75pt .75pt'>")
                          fso.WriteLine("<p class=MsoNormal align=right style='text-align:right'><![if !supportEmptyParas]>&nbsp;<![endif]><span")
                          fso.WriteLine("style='font-size:9.0pt;font-family:Tahoma;color:black'>" + statParamNodes.GetAttribute("equivyears") + "<o:p></o:p></span></p>")
                          fso.WriteLine("</td>")

                          ' This test must match the heading tests on the same name, or the row
                          ' would have two more or fewer cells than the heading.
                          If Trim(flowNode.GetAttribute("name")) <> "Area-Averaged" Then
                            fso.WriteLine("<td valign=top style ='padding:.75pt .75pt .75pt .75pt'>")
                            fso.WriteLine("<p class=MsoNormal align=right style='text-align:right'><![if !supportEmptyParas]>&nbsp;<![endif]><span")
                            fso.WriteLine("style='font-size:9.0pt;font-family:Tahoma;color:black'>" + statParamNodes.GetAttribute("lowpredint") + "<o:p></o:p></span></p>")
                            fso.WriteLine("</td>")

                            fso.WriteLine("<td valign=top style='padding:.75pt .75pt .75pt .75pt'>")
                            fso.WriteLine("<p class=MsoNormal align=right style='text-align:right'><![if !supportEmptyParas]>&nbsp;<![endif]><span")
                            fso.WriteLine("style='font-size:9.0pt;font-family:Tahoma;color:black'>" + statParamNodes.GetAttribute("highpredint") + "<o:p></o:p></span></p>")
                            fso.WriteLine("</td>")

                          End If
                          fso.WriteLine("</tr>")

                        Next

                        fso.WriteLine("</table>")
                      ElseIf flowNode.Name = "URL" Then
                        ' URL and CITATION elements sit beside the FLOWTYPE elements; their text
                        ' is kept and written only after all children of FLOWS have been handled.
                        flowtypeURL = flowNode.InnerText

                      ElseIf flowNode.Name = "CITATION" Then

                        CitationString = flowNode.InnerText
                        ' The citation is passed through StringReplaceChars with "_" and ","
                        ' before it is written.
                        CitationString = ApConfigWork.StringReplaceChars(CitationString, "_", ",")

                      End If
                    Next
                    ' The URL is written as both link target and link text, unquoted inside href,
                    ' followed by the citation and a paragraph break.
                    If flowtypeURL <> "" Then
                      fso.WriteLine("<a href=" + flowtypeURL + ">" + flowtypeURL + "</a>")
                      fso.WriteLine("<br>")
                    End If
                    If CitationString <> "" Then
                      fso.WriteLine(CitationString)
                    End If
                    fso.WriteLine("<p>")
                  End If

                Next
              Else
                ' Probability flow types use the same FLOWS/FLOWTYPE/URL/CITATION structure, but
                ' with a three-column table of statistic, value and error.
                flowStatNodes = flowTypeNode.ChildNodes
                For Each flowStatNode In flowStatNodes

                  If flowStatNode.Name = "FLOWS" Then
                    paramStatNodes = flowStatNode.ChildNodes
                    For Each flowNode In paramStatNodes
                      If flowNode.Name = "FLOWTYPE" Then
                        rowXmlNodeList = flowNode.ChildNodes
                        firstPass = True

                        Dim statParamNodes As XmlElement
                        For Each statParamNodes In rowXmlNodeList

                          ' The heading title spans colspan=4 although each row has three cells;
                          ' the second header row is left empty.
                          If firstPass Then
                            fso.WriteLine("<span style='font-family:Tahoma;color:black;font-size:10.0pt'>" + sWarning + "</span>")
                            fso.WriteLine("<p>")
                            fso.WriteLine("<table border=1 cellspacing=3 cellpadding=0 style='mso-cellspacing:1.5pt;")
                            fso.WriteLine("mso-padding-alt:0in 0in 0in 0in'>")
                            fso.WriteLine("<tr>")
                            fso.WriteLine("<td colspan=4>")
                            fso.WriteLine("<p class=MsoNormal><b style='mso-bidi-font-weight:normal'><span")
                            fso.WriteLine(" style='font-size:11.0pt;mso-bidi-font-size:9.0pt;font-family:Tahoma;")
                            fso.WriteLine("color:blue'>" + descr + " Statistics " + Replace(flowNode.GetAttribute("name"), "_", " ") + "<o:p></o:p></span></b></p>")
                            fso.WriteLine("</td>")
                            fso.WriteLine("</tr>")

                            fso.WriteLine("<tr>")
                            fso.WriteLine("<td rowspan=2>")
                            fso.WriteLine("<p class=MsoNormal><b style='mso-bidi-font-weight:normal'><span")
                            fso.WriteLine(" style='font-size:9.0pt;font-family:Tahoma;color:black'>Statistic<o:p></o:p></span></b></p>")
                            fso.WriteLine("</td>")

                            fso.WriteLine("<td rowspan=2 align=middle>")
                            fso.WriteLine("<p class=MsoNormal><b style='mso-bidi-font-weight:normal'><span")
                            fso.WriteLine(" style='font-size:9.0pt;font-family:Tahoma;color:black'>Value<o:p></o:p></span></b></p>")
                            fso.WriteLine("</td>")

                            fso.WriteLine("<td rowspan=2 align=middle>")
                            fso.WriteLine("<p class=MsoNormal><b style='mso-bidi-font-weight:normal'><span")
                            fso.WriteLine(" style='font-size:9.0pt;font-family:Tahoma;color:black'> " + flowNode.GetAttribute("errortype") + " (percent)<o:p></o:p></span></b></p>")
                            fso.WriteLine("</td>")
                            fso.WriteLine("</tr>")

                            fso.WriteLine("<tr>")
                            fso.WriteLine("</tr>")
                          End If

                          Dim statistic As String = flowTypeNode.GetAttribute("name")
                          Dim tmpmsg As String = ""
                          tmpStr = tmpmsg
                          firstPass = False
                          If tmpStr <> "" Then
                            fso.WriteLine("<tr>")
                            fso.WriteLine("<td colspan=4>")
                            fso.WriteLine("<p class=MsoNormal><b style='mso-bidi-font-weight:normal'><span style='font-size:9.0pt;font-family:Tahoma;")
                            fso.WriteLine("color:black'>" + tmpStr + "<o:p></o:p></span></b></p>")
                            fso.WriteLine("</td>")
                            fso.WriteLine("</tr>")
                          End If
                          fso.WriteLine("<tr>")
                          fso.WriteLine("<td style = 'padding:.75pt .75pt .75pt .75pt'>")
                          fso.WriteLine("<p class=MsoNormal><span style='font-size:9.0pt;font-family:Tahoma;")
                          fso.WriteLine("color:black'>&nbsp;" + statParamNodes.GetAttribute("name") + "<o:p></o:p></span></p>")
                          fso.WriteLine("</td>")
                          fso.WriteLine("<td valign=top style='padding:.75pt .75pt .75pt .75pt'>")
                          fso.WriteLine("<p class=MsoNormal align=right style='text-align:right'><span")
                          fso.WriteLine("style='font-size:9.0pt;font-family:Tahoma;color:black'>&nbsp;" + statParamNodes.GetAttribute("value") + "<o:p></o:p></span></p>")
                          fso.WriteLine("</td>")
                          fso.WriteLine("<td valign=top style = 'padding:.75pt .75pt .75pt .75pt'>")
                          fso.WriteLine("<p class=MsoNormal align=right style='text-align:right'><![if !supportEmptyParas]>&nbsp;<![endif]><span")
                          fso.WriteLine("style='font-size:9.0pt;font-family:Tahoma;color:black'>" + statParamNodes.GetAttribute("error") + "<o:p></o:p></span></p>")
                          fso.WriteLine("</td>")
                          fso.WriteLine("</tr>")

                        Next

                        fso.WriteLine("</table>")
                      ElseIf flowNode.Name = "URL" Then
                        flowtypeURL = flowNode.InnerText

                      ElseIf flowNode.Name = "CITATION" Then

                        CitationString = flowNode.InnerText
                        CitationString = ApConfigWork.StringReplaceChars(CitationString, "_", ",")

                      End If
                    Next
                    If flowtypeURL <> "" Then
                      fso.WriteLine("<a href=" + flowtypeURL + ">" + flowtypeURL + "</a>")
                      fso.WriteLine("<br>")
                    End If
                    If CitationString <> "" Then
                      fso.WriteLine(CitationString)
                    End If
                    fso.WriteLine("<p>")
                  End If

                Next
              End If
            End If
          Next
        Next
        ' The parsed document is released here; the water-use section below parses its own XML.
        mydoc = Nothing
      End If

      '************************************************************************************************* endofstreamstats part of ungaged report
      fso.WriteLine("<p class=MsoNormal><span style='color:black'><![if !supportEmptyParas]>&nbsp;<![endif]><o:p></o:p></span></p>")

      ' A missing SWUDXML key gives Nothing, which compares equal to "", so the water-use report
      ' is left out entirely.
      swudXMLString = ApConfigBasic.HashtableGetValue(htParams, "SWUDXML", Nothing, True)
      If swudXMLString <> "" Then
        mydoc = New XmlDocument()

        mydoc.LoadXml(swudXMLString)

        fso.WriteLine("<h2><span style='font-family:Tahoma;color:black'>Water-Use Report<o:p></o:p></span></h2>")
        Dim tableNode, tmpNode As XmlNode
        ' A FAILURE element replaces the whole water-use table with its inner XML as a heading.
        tableNode = mydoc.SelectSingleNode("SWUDS/FAILURE")

        If Not tableNode Is Nothing Then
          fso.WriteLine("<h3>" + tableNode.InnerXml + "</h3>")
        Else
          Dim year As String
          ' Without a Year element, year stays Nothing and the heading ends after "for ".
          tmpNode = mydoc.SelectSingleNode("SWUDS/SWUDSSummary/SITESSUMMARY/Year")
          If Not tmpNode Is Nothing Then
            year = tmpNode.InnerXml
          End If
          fso.WriteLine("<h3>Withdrawal-Discharge Summary Report for " + year + "</h2>")
          fso.WriteLine("<h3>[values are in million gallons per day except the annual sum is in million gallons]</h2>")

          fso.WriteLine("<table border=1 cellspacing=3 cellpadding=0 style='mso-cellspacing:1.5pt;")
          fso.WriteLine("mso-padding-alt:0in 0in 0in 0in'>")
          fso.WriteLine("<tr>")

          fso.WriteLine("<td>")
          fso.WriteLine("<p class=MsoNormal><b style='mso-bidi-font-weight:normal'>")
          fso.WriteLine("<span style='font-size:11.0pt;mso-bidi-font-size:9.0pt;font-family:Tahoma;color:black'>&nbsp;Totals<o:p></o:p></span></p>")
          fso.WriteLine("</td>")
          ' The header row has 15 cells: the row label, the twelve month names from MonthName,
          ' then annual mean and annual sum. Each data row below writes the same 15 cells.
          For idxx = 1 To 12
            fso.WriteLine("<td>")
            fso.WriteLine("<p class=MsoNormal><b style='mso-bidi-font-weight:normal'>")
            fso.WriteLine("<span style='font-size:11.0pt;mso-bidi-font-size:9.0pt;font-family:Tahoma;color:black'>&nbsp;" + MonthName(idxx) + "<o:p></o:p></span></p>")
            fso.WriteLine("</td>")
          Next

          fso.WriteLine("<td>")
          fso.WriteLine("<p class=MsoNormal><b style='mso-bidi-font-weight:normal'>")
          fso.WriteLine("<span style='font-size:11.0pt;mso-bidi-font-size:9.0pt;font-family:Tahoma;color:black'>&nbsp;Annual mean<o:p></o:p></span></p>")
          fso.WriteLine("</td>")
          fso.WriteLine("<td>")
          fso.WriteLine("<p class=MsoNormal><b style='mso-bidi-font-weight:normal'>")
          fso.WriteLine("<span style='font-size:11.0pt;mso-bidi-font-size:9.0pt;font-family:Tahoma;color:black'>&nbsp;Annual sum<o:p></o:p></span></p>")
          fso.WriteLine("</td>")

          fso.WriteLine("</tr>")
          ' The monthly values are read by direct paths under SWUDS/SWUDSSummary/SITESSUMMARY;
          ' this node list is not used by the loops below.
          rownodes = mydoc.SelectNodes("SWUDS/SWUDSSummary/SITESSUMMARY")
          ' totalsum is a day-weighted total of monthly withdrawal rates, which gives the annual
          ' withdrawal volume.
          Dim totalsum As Double = 0
          Dim withdrawaltab As New Hashtable
          fso.WriteLine("<tr>")
          fso.WriteLine("<td>")
          fso.WriteLine("<p class=MsoNormal><b style='mso-bidi-font-weight:normal'>")
          fso.WriteLine("<span style='font-size:11.0pt;mso-bidi-font-size:9.0pt;font-family:Tahoma;color:black'>&nbsp;Withdrawals<o:p></o:p></span></p>")
          fso.WriteLine("</td>")

          Dim ixx As Integer
          Dim fileMonth As String
          Dim daysOfthisMonth As Integer
          ' The day counts assume a 365-day year with a 28-day February, and they add up to the
          ' 365 used as the divisor for the annual mean.
          For ixx = 1 To 12
            If ixx = 2 Then
              daysOfthisMonth = 28
            ElseIf ixx = 1 Or ixx = 3 Or ixx = 5 Or ixx = 7 Or ixx = 8 Or ixx = 10 Or ixx = 12 Then
              daysOfthisMonth = 31
            Else
              daysOfthisMonth = 30
            End If
            ' Months are padded to two digits so the element names run from "M01WDSum" to
            ' "M12WDSum"; discharges use "M01DCSum" to "M12DCSum".
            If ixx < 10 Then
              fileMonth = "0" + CStr(ixx)
            Else
              fileMonth = CStr(ixx)
            End If
            tmpNode = mydoc.SelectSingleNode("SWUDS/SWUDSSummary/SITESSUMMARY/M" + fileMonth + "WDSum")
            ztemp = ""
            If Not tmpNode Is Nothing Then
              ztemp = tmpNode.InnerXml
            End If
            ' The raw text is stored before rounding, so the net row subtracts unrounded monthly
            ' values.
            ApConfigBasic.HashtableAddValue(withdrawaltab, CStr(ixx), ztemp, False)
            If IsNumeric(ztemp) Then
              ' A January rate of 2.0 adds 2.0 × 31 = 62 to totalsum. A missing or non-numeric
              ' month adds nothing and shows a blank cell, but the divisors stay 365 and 12.
              totalsum += CDbl(ztemp) * daysOfthisMonth
              ztemp = CStr(System.Math.Round(CDbl(ztemp), 4))
            End If
            fso.WriteLine("<td valign=top style='padding:.75pt .75pt .75pt .75pt'>")
            fso.WriteLine("<p class=MsoNormal align=right style='text-align:right'>")
            fso.WriteLine("<span style='font-size:9.0pt;font-family:Tahoma;color:black'>&nbsp;" + ztemp + "<o:p></o:p></span></p>")
            fso.WriteLine("</td>")
          Next
          fso.WriteLine("<td valign=top style='padding:.75pt .75pt .75pt .75pt'>")
          fso.WriteLine("<p class=MsoNormal align=right style='text-align:right'>")
          ' Annual mean withdrawal is totalsum / 365: with 2.0 in every month totalsum is 730, so
          ' the mean is 2.0, rounded to four places.
          fso.WriteLine("<span style='font-size:9.0pt;font-family:Tahoma;color:black'>&nbsp;" + CStr(System.Math.Round(CDbl(totalsum / 365), 4)) + "<o:p></o:p></span></p>")
          fso.WriteLine("</td>")

          fso.WriteLine("<td valign=top style='padding:.75pt .75pt .75pt .75pt'>")
          fso.WriteLine("<p class=MsoNormal align=right style='text-align:right'>")
          ' The annual sum is the day-weighted total itself, 730 in the example above.
          fso.WriteLine("<span style='font-size:9.0pt;font-family:Tahoma;color:black'>&nbsp;" + CStr(System.Math.Round(totalsum, 4)) + "<o:p></o:p></span></p>")
          fso.WriteLine("</td>")
          fso.WriteLine("</tr>")

          Dim dischargetab As New Hashtable
          Dim dischargetotal As Double = 0

          fso.WriteLine("<tr>")
          fso.WriteLine("<td>")
          fso.WriteLine("<p class=MsoNormal><b style='mso-bidi-font-weight:normal'>")
          fso.WriteLine("<span style='font-size:11.0pt;mso-bidi-font-size:9.0pt;font-family:Tahoma;color:black'>&nbsp;Discharges<o:p></o:p></span></p>")
          fso.WriteLine("</td>")

          ' Discharges are read with the same month padding as withdrawals but are totalled
          ' without day weighting.
          For ixx = 1 To 12
            If ixx < 10 Then
              fileMonth = "0" + CStr(ixx)
            Else
              fileMonth = CStr(ixx)
            End If
            tmpNode = mydoc.SelectSingleNode("SWUDS/SWUDSSummary/SITESSUMMARY/M" + fileMonth + "DCSum")
            ztemp = ""
            If Not tmpNode Is Nothing Then
              ztemp = tmpNode.InnerXml
            End If
            ApConfigBasic.HashtableAddValue(dischargetab, CStr(ixx), ztemp, False)
            If IsNumeric(ztemp) Then
              ' Discharge values are added directly, so twelve months of 3.0 give dischargetotal
              ' 36, an annual mean of 36 / 12 = 3.0 and an annual sum of 36.
              dischargetotal += CDbl(ztemp)
              ztemp = CStr(System.Math.Round(CDbl(ztemp), 4))
            End If
            fso.WriteLine("<td valign=top style='padding:.75pt .75pt .75pt .75pt'>")
            fso.WriteLine("<p class=MsoNormal align=right style='text-align:right'>")
            fso.WriteLine("<span style='font-size:9.0pt;font-family:Tahoma;color:black'>&nbsp;" + ztemp + "<o:p></o:p></span></p>")
            fso.WriteLine("</td>")

          Next

          fso.WriteLine("<td valign=top style='padding:.75pt .75pt .75pt .75pt'>")
          fso.WriteLine("<p class=MsoNormal align=right style='text-align:right'>")
          fso.WriteLine("<span style='font-size:9.0pt;font-family:Tahoma;color:black'>&nbsp;" + CStr(System.Math.Round(CDbl(dischargetotal / 12), 4)) + "<o:p></o:p></span></p>")
          fso.WriteLine("</td>")

          fso.WriteLine("<td valign=top style='padding:.75pt .75pt .75pt .75pt'>")
          fso.WriteLine("<p class=MsoNormal align=right style='text-align:right'>")
          fso.WriteLine("<span style='font-size:9.0pt;font-family:Tahoma;color:black'>&nbsp;" + CStr(System.Math.Round(dischargetotal, 4)) + "<o:p></o:p></span></p>")
          fso.WriteLine("</td>")

          fso.WriteLine("</tr>")

          fso.WriteLine("<tr>")
          fso.WriteLine("<td>")
          fso.WriteLine("<p class=MsoNormal><b style='mso-bidi-font-weight:normal'>")
          fso.WriteLine("<span style='font-size:11.0pt;mso-bidi-font-size:9.0pt;font-family:Tahoma;color:black'>&nbsp;Net<o:p></o:p></span></p>")
          fso.WriteLine("</td>")

          ' Each net cell is that month's discharge minus withdrawal, read back from the two
          ' hashtables by month number.
          For idxx = 1 To 12
            Dim tmptmp As String = ApConfigBasic.HashtableGetString(dischargetab, CStr(idxx), "")
            Dim tmptmp2 As String = ApConfigBasic.HashtableGetString(withdrawaltab, CStr(idxx), "")
            Dim netStr As String = ""
            ' Both monthly values must be numeric; a discharge of 3.2 and a withdrawal of 1.7 show
            ' 1.5, and if either month is blank the net cell is blank.
            If IsNumeric(tmptmp) And IsNumeric(tmptmp2) Then
              dShowRes = CDbl(tmptmp) - CDbl(tmptmp2)
              netStr = CStr(System.Math.Round(dShowRes, 4))
            End If
            fso.WriteLine("<td valign=top style='padding:.75pt .75pt .75pt .75pt'>")
            fso.WriteLine("<p class=MsoNormal align=right style='text-align:right'>")
            fso.WriteLine("<span style='font-size:9.0pt;font-family:Tahoma;color:black'>&nbsp;" + netStr + "<o:p></o:p></span></p>")
            fso.WriteLine("</td>")
          Next

          fso.WriteLine("<td valign=top style='padding:.75pt .75pt .75pt .75pt'>")
          fso.WriteLine("<p class=MsoNormal align=right style='text-align:right'>")
          ' The net annual mean is the discharge annual mean less the withdrawal annual mean. The
          ' net annual sum subtracts the day-weighted withdrawal sum from the plain discharge sum
          ' computed above.
          fso.WriteLine("<span style='font-size:9.0pt;font-family:Tahoma;color:black'>&nbsp;" + CStr(System.Math.Round(CDbl((dischargetotal / 12) - (totalsum / 365)), 4)) + "<o:p></o:p></span></p>")
          fso.WriteLine("</td>")

          fso.WriteLine("<td valign=top style='padding:.75pt .75pt .75pt .75pt'>")
          fso.WriteLine("<p class=MsoNormal align=right style='text-align:right'>")
          fso.WriteLine("<span style='font-size:9.0pt;font-family:Tahoma;color:black'>&nbsp;" + CStr(System.Math.Round(CDbl(dischargetotal - totalsum), 4)) + "<o:p></o:p></span></p>")
          fso.WriteLine("</td>")

          fso.WriteLine("</tr>")

          fso.WriteLine("</table>")
          fso.WriteLine("<p>")

          mydoc = Nothing
        End If

      End If

      ' The page is closed only on the success path; after an exception the Catch closes the
      ' writer and leaves the file as far as it was written.
      fso.WriteLine("</body>")
      fso.WriteLine("</HTML>")
      ' Flush and Close push the buffered UTF-8 text to disk; a writer that is not closed would
      ' leave the file incomplete and still open.
      fso.Flush()
      fso.Close()
      iRet = 0

    Catch ex As Exception
      ' The message and stack trace replace any earlier RETURNMSG, so the caller sees the failure
      ' that ended this run.
      ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", ex.Message & ", " & ex.StackTrace, False)
      iRet = -1
      ' fso is still Nothing if the exception came before the file was opened, for example while
      ' working out the paths.
      If Not fso Is Nothing Then fso.Close()
    End Try

    ' The caller checks for 0 or -1; on -1, RETURNMSG holds the details and RDURL may already
    ' point to a partial or missing file.
    Return iRet
  End Function

End Class
