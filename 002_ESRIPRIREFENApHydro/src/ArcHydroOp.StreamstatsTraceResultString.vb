' Builds the Streamstats trace report as one JSON string from the values in a parameter hashtable.
' The root object holds a name, a local timestamp, the network, the linear reference layer and the
' trace direction, plus the reach code and measure when they are given, followed by a "layers"
' array. Each NHD layer, and then each related or uploaded layer, adds one object to that array. A
' layer's rows come from htParams as pipe-delimited strings: the first string holds the column
' names and each later string holds one feature. Columns listed in the network's GageFlows
' ReportLayer configuration are written as HTML links. One isFirst flag is shared by both loops so
' that commas fall only between layer objects, and every value passes through EscapeJson.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.GeoAnalyst

Imports ESRI.ArcGIS.NetworkAnalysis

Imports System
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.Xml
Imports System.Diagnostics

Imports ESRI.PRIREFEN.ApFramework

Imports ESRI.PRIREFEN.ApUniqueIDMgr

Partial Public Class ArcHydroOp

#Region "apHydroTools interface implementation"

  ''' <summary>
  ''' Create trace report string (JSON) for Streamstats
  ''' </summary>
    Public Shared Function MakeTraceResultStringforStreamstats(htParams As Hashtable) As String


        Dim nhdLayerNames As New ArrayList()

        Dim strOutputString As String = ""

        Dim sb As System.Text.StringBuilder = New System.Text.StringBuilder

        Dim isFirst = True

        Try

            Dim strNHDLayerNames As String

            Dim strNAme As String

            Dim strName1 As String

            Dim iLastApostrophe As Integer

            Dim lCount As Integer

            Dim cLayerFields() As String

            Dim aFields As ArrayList

            Dim strFieldNames As List(Of String())

            Dim strFieldName As System.Array

            Dim strFieldname1 As String

            Dim vTemp As System.Array

            Dim l As Long

            Dim strInputLayerNames As String

            Dim strRelatedLayerNames As String

            Dim strUploadedLayerName As String

            ' Opens the root object; the matching closing brace is appended in the Finally block,
            ' so it is added whether or not an exception occurs.
            sb.Append("{""Name"":""TraceReport""")

            ' NHDLAYERS and RELATEDLAYERS are comma-separated lists of layer names, and each name
            ' doubles as part of the key that holds that layer's rows. UPLOADEDLAYER may carry
            ' extra pipe-separated parts, which are trimmed off further down.
            strNHDLayerNames = ApConfig.HashtableGetString(htParams, "NHDLAYERS", "")
            strRelatedLayerNames = ApConfig.HashtableGetString(htParams, "RELATEDLAYERS", "")
            strUploadedLayerName = ApConfig.HashtableGetString(htParams, "UPLOADEDLAYER", "")
            nhdLayerNames = ApConfig.String2ArrayList(strNHDLayerNames, ",")

            ''only do this for getting field names for the layers
            If (Not nhdLayerNames Is Nothing) Then
                For Each strNAme In nhdLayerNames
                    If (strNAme <> "") Then
                        Dim fieldsIDs() As Integer = ApConfig.HashtableGetValue(htParams, strNAme, Nothing, True)

                        If Not fieldsIDs Is Nothing Then
                            Dim fieldsSize As Integer = fieldsIDs.Length
                        End If
                    End If
                Next
            End If

            Dim outputDateTimeStamp As String
            Dim strTimeZone As String
            ' The zone name is the daylight or standard name in effect right now, so the label
            ' changes with the season.
            Dim tz As TimeZone = TimeZone.CurrentTimeZone
            If tz.IsDaylightSavingTime(Now) Then
                strTimeZone = tz.DaylightName
            Else
                strTimeZone = tz.StandardName
            End If
            ' Produces the abbreviated weekday and month, the day, the year, the short time and
            ' then the seconds, padded to two digits by prefixing "0" and keeping the last two
            ' characters (7 becomes "07", 42 stays "42"), followed by the zone name.
            outputDateTimeStamp = WeekdayName(Weekday(Now, FirstDayOfWeek.Sunday), True, FirstDayOfWeek.Sunday) & " " & MonthName(Month(Now), True) & " " & Now.Day & " " & Year(Now) & " " & _
             FormatDateTime(Now, DateFormat.ShortTime) & ":" & _
             Microsoft.VisualBasic.Right("0" & Second(Now), 2) & " " & strTimeZone
            sb.Append(",""Date"":""" & outputDateTimeStamp & """")

            Dim strReachCode As String = ApConfig.HashtableGetString(htParams, "REACHCODE", "")
            Dim strMeasure As String = ApConfig.HashtableGetString(htParams, "Measure", "")
            Dim strNetworkName As String = ApConfig.HashtableGetString(htParams, "NetworkName", "")
            Dim strFeatureLinearRef As String = ApConfig.HashtableGetString(htParams, "LinearRefLayerName", "")
            Dim strTraceDirection As String = ApConfig.HashtableGetString(htParams, "TRACEDIR", "")
            ' Codes 1, 2 and 3 become readable words; any other value, including an empty one, is
            ' written unchanged.
            Select Case strTraceDirection
                Case "1"
                    strTraceDirection = "Upstream"
                Case "2"
                    strTraceDirection = "Downstream"
                Case "3"
                    strTraceDirection = "Both"
            End Select
            sb.Append(", ""Network"":""" & EscapeJson(strNetworkName) & """")
            sb.Append(", ""Linear Reference Layer"":""" & EscapeJson(strFeatureLinearRef) & """")
            sb.Append(", ""Trace direction"":""" & EscapeJson(strTraceDirection) & """")

            If strReachCode <> "" Then
                sb.Append(", ""ReachCode"":""" & EscapeJson(strReachCode) & """")
            End If
            If strMeasure <> "" Then
                ' A numeric measure is rounded to two decimals and formatted with the regional
                ' defaults, so "1234.5" becomes "1,234.50" where digit grouping is on; a
                ' non-numeric measure is written as given.
                If IsNumeric(strMeasure) Then
                    strMeasure = FormatNumber(Math.Round(CDbl(strMeasure), 2), 2)
                End If
                sb.Append(", ""Measure"":""" & EscapeJson(strMeasure) & """")
            End If

            sb.Append(",""layers"":[")

            If (Not nhdLayerNames Is Nothing) Then
                For Each strNAme In nhdLayerNames
                    ' Keeps the text after the last dot, so "owner.NHDFlowline" is reported as
                    ' "NHDFlowline". A name with no dot, or whose only dot is the first character,
                    ' is kept whole.
                    iLastApostrophe = strNAme.LastIndexOf(".")
                    If iLastApostrophe > 0 Then
                        strName1 = strNAme.Substring(iLastApostrophe + 1)
                    Else
                        strName1 = strNAme
                    End If
                    If strNAme <> "" Then
                        Dim sAlias As New Hashtable
                        Dim sAttrib As New Hashtable
                        ' Finds the ReportLayer element for this layer under the layers node
                        ' tagged with the current network name, inside the GageFlows function
                        ' configuration.
                        Dim pNodeFunction As XmlNode = ApConfigWork.apProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName(""), "GageFlows", ApConfigWork.K_LayersNode + "[@TagName='" + strNetworkName + "']/" + "ReportLayers/ReportLayer[@Name='" & strNAme & "']", "", "")
                        If (Not pNodeFunction Is Nothing) AndAlso pNodeFunction.Attributes.ItemOf("URLFields") IsNot Nothing Then
                            ' URLFields is a semicolon-separated list of entries such as "F,A,B".
                            ' Each entry maps column F to "A,B", where A and B are later placed
                            ' before and after the cell value to build the link target. A missing
                            ' second or third item becomes empty, so "F" alone maps to ",".
                            strFieldname1 = pNodeFunction.Attributes.ItemOf("URLFields").InnerText
                            Dim apairs As String() = strFieldname1.Split(";"c)
                            For Each strFieldname1 In apairs
                                Dim avalues As String() = strFieldname1.Split(","c)
                                Dim sUrlName As String = avalues(0)
                                Dim sAliasName As String, sAttriName As String
                                If avalues.Length > 1 Then
                                    sAliasName = avalues(1)
                                Else
                                    sAliasName = ""
                                End If
                                If avalues.Length > 2 Then
                                    sAttriName = avalues(2)
                                Else
                                    sAttriName = ""
                                End If
                                ApConfig.HashtableAddValue(sAlias, sUrlName, sAliasName & "," & sAttriName, False)
                            Next
                        End If
                        ' Rows are looked up under the trimmed, upper-cased layer name plus
                        ' "Fields". For example, "NHDFlowline" reads the key "NHDFLOWLINEFields".
                        ' Element 0 holds the column names and every later element holds one
                        ' feature.
                        cLayerFields = ApConfig.HashtableGetValue(htParams, Trim(UCase(strNAme)) + "Fields", Nothing, True)

                        ''If DBF elected print attributes from the table.
                        If Not cLayerFields Is Nothing Then

                            ' strFieldName keeps the header's column names so that each feature
                            ' value can be paired by position with its column name.
                            strFieldname1 = cLayerFields(0)
                            strFieldName = strFieldname1.Split("|")
                            vTemp = strFieldname1.Split("|")
                            If isFirst Then
                                isFirst = False
                            Else
                                sb.Append(",")
                            End If

                            sb.Append("{""layer"":""" & EscapeJson(strName1) & """")

                            ' Row 0 writes the "fields" array, and rows 1 and up write the
                            ' "features" array. Because the header is handled first, sAttrib is
                            ' complete before any feature row needs it.
                            For lCount = 0 To cLayerFields.Length - 1

                                strFieldname1 = cLayerFields(lCount)

                                vTemp = strFieldname1.Split("|")

                                l = 0
                                While l <> vTemp.Length
                                    strFieldname1 = vTemp(l)
                                    l = l + 1

                                    ' For the header row, the first column opens "fields", later
                                    ' columns are preceded by a comma, and the last column closes
                                    ' the array.
                                    If (lCount = 0) Then
                                        If (l = 1) Then
                                            sb.Append(",""fields"":[")
                                        Else
                                            sb.Append(",")
                                        End If
                                        sb.Append("{""name"":""" & EscapeJson(strFieldname1) & """}")
                                        If (l = vTemp.Length) Then
                                            sb.Append("]")
                                        End If
                                        ' Records link columns by their zero-based position,
                                        ' because feature rows only know a value's index and not
                                        ' its column name.
                                        If sAlias.ContainsKey(strFieldname1) Then
                                            ApConfig.HashtableAddValue(sAttrib, l - 1, ApConfig.HashtableGetString(sAlias, strFieldname1, ""), True)
                                        End If
                                    Else
                                        ' The features array opens at the first value of row 1.
                                        ' Each row from row 2 onward is preceded by a comma so
                                        ' that the row objects are separated.
                                        If (lCount = 1) And (l = 1) Then
                                            sb.Append(",""features"":[")
                                        End If
                                        If (l = 1) Then
                                            If lCount > 1 Then
                                                sb.Append(",")
                                            End If
                                            sb.Append("{""attributes"":{")
                                        Else
                                            sb.Append(",")
                                        End If
                                        If Not sAttrib.ContainsKey(l - 1) Then
                                            ' Plain values pair the header name with the cell
                                            ' text. Header "ID|NAME" with row "7|Creek" gives
                                            ' {"attributes":{"ID":"7","NAME":"Creek"}}.
                                            sb.Append("""" & EscapeJson(strFieldName(l - 1)) & """" & ":" & """" & EscapeJson(strFieldname1) & """")
                                        Else
                                            Dim validvalues As System.Array = ApConfig.HashtableGetString(sAttrib, l - 1, "").Split(",")
                                            Dim vUrlprepart As String = validvalues(0)
                                            Dim vUrlendpart As String = validvalues(1)
                                            sb.Append("""" & EscapeJson(strFieldName(l - 1)) & """" & ":" & """" & EscapeJson("<a href=""" & System.Net.WebUtility.HtmlEncode(vUrlprepart & strFieldname1 & vUrlendpart) & """>" & System.Net.WebUtility.HtmlEncode(strFieldname1) & "</a>") & """")
                                        End If
                                        ' The last value of a row closes both the attributes
                                        ' object and the row object.
                                        If (l = vTemp.Length) Then
                                            sb.Append("}}")
                                        End If
                                    End If

                                End While
                            Next

                            ' The features array is closed only when at least one feature row
                            ' exists, since it is opened only by row 1. A header-only layer gets
                            ' just its "fields".
                            If cLayerFields.Length > 1 Then sb.Append("]")
                            sb.Append("}")
                        Else
                            If isFirst Then
                                isFirst = False
                            Else
                                sb.Append(",")
                            End If
                            sb.Append("{""layer"":""" & EscapeJson(strName1) & """")
                            ' A per-layer warning is read from the upper-cased name plus
                            ' "Warning". A missing value compares equal to "" in Visual Basic, so
                            ' both missing and empty warnings fall back to the default text.
                            Dim warning As String = ApConfig.HashtableGetValue(htParams, Trim(UCase(strNAme)) + "Warning", Nothing, True)
                            If warning = "" Then
                                warning = "No features found."
                            End If
                            sb.Append(",""warningmsg"":""" & EscapeJson(warning) & """")
                            sb.Append("}")
                        End If
                    End If
                Next
            End If

            ' create tabels related to tag values of each row of flowline or flowlinevaa table 
            Dim aRelatedLayerNames As New ArrayList 'format "catalogtableName|relationshipTableName|HydroIDField|RelatedInfoFields"

            ' Only the part of the uploaded layer name before the first pipe is kept, and it is
            ' appended to the related-layer list so that it is reported like any related table.
            If Trim(strUploadedLayerName) <> "" Then
                strUploadedLayerName = Split(strUploadedLayerName, "|")(0)
                If Trim(strRelatedLayerNames) = "" Then
                    strRelatedLayerNames = strUploadedLayerName
                Else
                    strRelatedLayerNames = strRelatedLayerNames & "," & strUploadedLayerName
                End If
            End If

            aRelatedLayerNames = ApConfig.String2ArrayList(strRelatedLayerNames, ",")

            If (Not aRelatedLayerNames Is Nothing) Then
                For Each strNAme In aRelatedLayerNames
                    If (strNAme <> "") Then
                        iLastApostrophe = strNAme.LastIndexOf(".")

                        If iLastApostrophe > 0 Then
                            ' Names ending in a DBF extension keep their full name, so "gages.dbf"
                            ' stays "gages.dbf". Other dotted names lose everything up to the last
                            ' dot, for example "owner.Table" becomes "Table".
                            If UCase(strNAme.Substring(iLastApostrophe + 1)) = "DBF" Then
                                strName1 = strNAme
                            Else
                                strName1 = strNAme.Substring(iLastApostrophe + 1)
                            End If
                        Else
                            strName1 = strNAme
                        End If

                        Dim sAlias As New Hashtable
                        Dim sAttrib As New Hashtable
                        Dim pNodeFunction As XmlNode = ApConfigWork.apProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName(""), "GageFlows", ApConfigWork.K_LayersNode + "[@TagName='" + strNetworkName + "']/" + "ReportLayers/ReportLayer[@Name='" & strNAme & "']", "", "")
                        If (Not pNodeFunction Is Nothing) AndAlso pNodeFunction.Attributes.ItemOf("URLFields") IsNot Nothing Then
                            strFieldname1 = pNodeFunction.Attributes.ItemOf("URLFields").InnerText
                            Dim apairs As String() = strFieldname1.Split(";"c)
                            For Each strFieldname1 In apairs
                                Dim avalues As String() = strFieldname1.Split(","c)
                                Dim sUrlName As String = avalues(0)
                                Dim sAliasName As String, sAttriName As String
                                If avalues.Length > 1 Then
                                    sAliasName = avalues(1)
                                Else
                                    sAliasName = ""
                                End If
                                If avalues.Length > 2 Then
                                    sAttriName = avalues(2)
                                Else
                                    sAttriName = ""
                                End If
                                ApConfig.HashtableAddValue(sAlias, sUrlName, sAliasName & "," & sAttriName, False)
                            Next
                        End If

                        ' Unlike the NHD loop, related rows are keyed by the raw layer name,
                        ' without upper-casing or a "Fields" suffix. The same layout applies:
                        ' element 0 is the header and each later element is a row.
                        cLayerFields = ApConfig.HashtableGetValue(htParams, strNAme, Nothing, True)

                        If Not cLayerFields Is Nothing Then

                            strFieldname1 = cLayerFields(0)
                            strFieldName = strFieldname1.Split("|")
                            vTemp = strFieldname1.Split("|")
                            If isFirst Then
                                isFirst = False
                            Else
                                sb.Append(",")
                            End If

                            sb.Append("{""layer"":""" & EscapeJson(strName1) & """")

                            For lCount = 0 To cLayerFields.Length - 1

                                strFieldname1 = cLayerFields(lCount)

                                vTemp = strFieldname1.Split("|")

                                l = 0
                                While l <> vTemp.Length
                                    strFieldname1 = vTemp(l)
                                    l = l + 1

                                    If (lCount = 0) Then
                                        If (l = 1) Then
                                            sb.Append(",""fields"":[")
                                        Else
                                            sb.Append(",")
                                        End If
                                        sb.Append("{""name"":""" & EscapeJson(strFieldname1) & """}")
                                        If (l = vTemp.Length) Then
                                            sb.Append("]")
                                        End If
                                        If sAlias.ContainsKey(strFieldname1) Then
                                            ApConfig.HashtableAddValue(sAttrib, l - 1, ApConfig.HashtableGetString(sAlias, strFieldname1, ""), True)
                                        End If
                                    Else
                                        ' Same row layout as the NHD loop: the features array
                                        ' opens at row 1, and each later row is separated by a
                                        ' comma.
                                        If (lCount = 1) And (l = 1) Then
                                            sb.Append(",""features"":[")
                                        End If
                                        If (l = 1) Then
                                            If lCount > 1 Then
                                                sb.Append(",")
                                            End If
                                            sb.Append("{""attributes"":{")
                                        Else
                                            sb.Append(",")
                                        End If
                                        If Not sAttrib.ContainsKey(l - 1) Then
                                            sb.Append("""" & EscapeJson(strFieldName(l - 1)) & """" & ":" & """" & EscapeJson(strFieldname1) & """")
                                        Else
                                            ' The stored "prefix,suffix" pair is split back into
                                            ' the two parts that wrap the cell value in the link
                                            ' target.
                                            Dim validvalues As System.Array = ApConfig.HashtableGetString(sAttrib, l - 1, "").Split(",")
                                            Dim vUrlprepart As String = validvalues(0)
                                            Dim vUrlendpart As String = validvalues(1)
                                            sb.Append("""" & EscapeJson(strFieldName(l - 1)) & """" & ":" & """" & EscapeJson("<a href=""" & System.Net.WebUtility.HtmlEncode(vUrlprepart & strFieldname1 & vUrlendpart) & """>" & System.Net.WebUtility.HtmlEncode(strFieldname1) & "</a>") & """")
                                        End If
                                        If (l = vTemp.Length) Then
                                            sb.Append("}}")
                                        End If
                                    End If

                                End While
                            Next

                            If cLayerFields.Length > 1 Then sb.Append("]")
                            sb.Append("}")
                        Else
                            If isFirst Then
                                isFirst = False
                            Else
                                sb.Append(",")
                            End If
                            sb.Append("{""layer"":""" & EscapeJson(strName1) & """")
                            ' Related-layer warnings use the raw name plus "Warning", and the
                            ' default text speaks of records rather than features.
                            Dim warning As String = ApConfig.HashtableGetValue(htParams, strNAme + "Warning", Nothing, True)
                            If warning = "" Then
                                warning = "No records found."
                            End If
                            sb.Append(",""warningmsg"":""" & EscapeJson(warning) & """")
                            sb.Append("}")
                        End If
                    End If
                Next
            End If

            ' Closes the layers array; the root object is closed in Finally.
            sb.Append("]")

        Catch ex As Exception
            ' On failure, the error is logged and the message with its stack trace is left in
            ' htParams under RETURNMSG for the caller to read. The returned string then holds
            ' whatever was built before the failure, followed by a single closing brace.
            ApConfig.Write2Log("MakeHTMLTraceResultPage error: " & ex.Message, False, -1, True, "", Nothing)
            ApConfig.HashtableAddValue(htParams, "RETURNMSG", ex.Message & ", " & ex.StackTrace, False)
        Finally
            ' Runs on success and on failure, so the result always ends with the root object's
            ' closing brace.
            If Not sb Is Nothing Then
                sb.Append("}")
                strOutputString = sb.ToString()
            End If
        End Try
        Return strOutputString
    End Function

    Private Shared Function EscapeJson(value As String) As String
        If value Is Nothing Then Return ""
        Dim esb As New System.Text.StringBuilder(value.Length)
        For Each c As Char In value
            Select Case c
                Case """"c
                    esb.Append("\""")
                Case "\"c
                    esb.Append("\\")
                Case ControlChars.Cr
                    esb.Append("\r")
                Case ControlChars.Lf
                    esb.Append("\n")
                Case ControlChars.Tab
                    esb.Append("\t")
                Case Else
                    If AscW(c) < 32 OrElse c = "<"c OrElse c = ">"c OrElse c = "&"c OrElse AscW(c) = &H2028 OrElse AscW(c) = &H2029 Then
                        esb.Append("\u").Append(AscW(c).ToString("x4"))
                    Else
                        esb.Append(c)
                    End If
            End Select
        Next
        Return esb.ToString()
    End Function

#End Region

End Class
