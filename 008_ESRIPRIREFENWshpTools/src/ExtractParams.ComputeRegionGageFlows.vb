' Two shared helpers build up results in the caller's parameter Hashtable.
' BuildParamsResultXMLForMultipleFeatures adds one WATERSHED element to the XML text kept under
' RESULTXMLSTRING on each call, so calling it once per feature grows a single Streamstats
' document. ComputeRegionGageFlows opens the OLE DB region database and reads a drainage-area
' exponent for each statistic label of the given regions. It then scales each upstream and
' downstream gage flow by the ratio of the site's drainage area to the gage's area, raised to that
' exponent. It writes pipe-delimited report rows sorted by adjusted flow, plus keyed tables of
' estimated flows, measured flows and record years, back into the same Hashtable, which both
' functions return.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports System.Xml
Imports System.Data.OleDb

Partial Public Class ExtractParams


    ''' <summary>
    ''' Reads the site values and the parameter names in sParams from htparams and builds a
    ''' WATERSHED fragment. It appends the fragment under Streamstats/WATERSHEDS of the stored
    ''' document, creating an empty skeleton when none is stored yet. Any exception is swallowed, so
    ''' htparams then comes back with RESULTXMLSTRING unchanged.
    ''' </summary>
    Public Shared Function BuildParamsResultXMLForMultipleFeatures(ByRef htparams As Hashtable, _
                ByVal sParams As String, _
                ByVal lOID As Long, ByVal mOID As Long) As Hashtable
        'sample of parameter xml strig
        '<?xml version="1.0"?;
        '<Streamstats DrainID="Area1" measureOnStream="0" Point_X="456175.719178346" Point_Y="4521321.28108796" DrainArea="1" RiverClass="Major River">
        '<WATERSHEDS>
        '   <WATERSHED id="1_0" hasOutput="True" ilat="42" ilong="89">
        '       <PARAMETERS>
        '               <PARAMETER name="DRNAREA" value="8"/>
        '       </PARAMETERS>
        '   </WATERSHED>
        '   <WATERSHED id="1_1">
        '       <PARAMETERS>
        '               <PARAMETER name="DRNAREA" value="20"/>
        '       </PARAMETERS>
        '   </WATERSHED>
        '</Streamstats>
        Dim i As Integer
        ' sXml starts as Nothing, and VB string concatenation treats it as empty, so the first
        ' append yields text that begins with a line break.
        Dim sXml As String
        Dim sAry() As String
        Dim pxmlDoc As XmlDocument
        Try
            Dim sLat As String, sLong As String
            Dim sHydroID As String, sHasOutput As String, sXmlStr As String
            Dim sReachCode As String
            Dim sMeasure As String

            ' Missing keys come back as the "" default, so the matching element is written empty
            ' rather than left out.
            sLat = ApConfigBasic.HashtableGetString(htparams, "LAT", "")
            sLong = ApConfigBasic.HashtableGetString(htparams, "LON", "")
            sHydroID = ApConfigBasic.HashtableGetString(htparams, "DRAINID", "")
            sHasOutput = ApConfigBasic.HashtableGetString(htparams, "HASOUTPUT", "")
            sReachCode = ApConfigBasic.HashtableGetString(htparams, "REACHCODE", "")
            sMeasure = ApConfigBasic.HashtableGetString(htparams, "REACHMEASURE", "")

            ' Output of earlier calls: each call parses it, adds one WATERSHED and stores it back,
            ' so the watersheds appear in the order the calls were made.
            sXmlStr = ApConfigBasic.HashtableGetString(htparams, "RESULTXMLSTRING", "")
            If sXmlStr = "" Then

                ' Skeleton for the first call; WATERSHEDS must exist because the fragment is only
                ' appended when Streamstats/WATERSHEDS is found.
                sXmlStr = "<?xml version=""1.0""?>"
                sXmlStr &= vbCrLf & "<Streamstats>"

                sXmlStr &= vbCrLf & "<WATERSHEDS>"
                sXmlStr &= vbCrLf & "</WATERSHEDS>"
                sXmlStr &= vbCrLf & "</Streamstats>"
            End If

            ' The fragment becomes the InnerXml of a new WATERSHED element, so these values end up
            ' as nested elements such as <OID>5</OID>, not as attributes.
            sXml = sXml & vbCrLf & "<OID>" & lOID & "</OID>"
            sXml = sXml & vbCrLf & "<MOID>" & mOID & "</MOID>"
            sXml = sXml & vbCrLf & "<HYDROID>" & sHydroID & "</HYDROID>"
            sXml = sXml & vbCrLf & "<HASOUTPUT>" & sHasOutput & "</HASOUTPUT>"
            sXml = sXml & vbCrLf & "<LAT>" & sLat & "</LAT>"
            sXml = sXml & vbCrLf & "<LON>" & sLong & "</LON>"
            sXml = sXml & vbCrLf & "<REACHCODE>" & sReachCode & "</REACHCODE>"
            sXml = sXml & vbCrLf & "<REACHMEASURE>" & sMeasure & "</REACHMEASURE>"

            sXml = sXml & vbCrLf & "<PARAMETERS>"
            With ApConfigWork.apProgMgr.pUtilsSup
                ' StringParser splits sParams on commas into sAry, and its returned count bounds
                ' the loop; with Option Strict Off the CStr text is turned back into a number for
                ' the subtraction. For example, "DRNAREA,PRECIP" gives two PARAMETER elements.
                For i = 0 To CStr(.StringParser(sParams, ",", sAry)) - 1
                    ' Names and values are joined in without escaping, so one that holds a quote,
                    ' "<" or "&" makes the fragment malformed. InnerXml then throws, and the catch
                    ' drops the whole feature.
                    sXml = sXml & vbCrLf & "<PARAMETER name= """ & sAry(i) & """ value=""" & ApConfigBasic.HashtableGetValue(htparams, sAry(i)) & Chr(34) & "/>"
                Next
            End With
            sXml = sXml & vbCrLf & "</PARAMETERS>"

            Dim pnodelist As XmlNode
            pxmlDoc = New XmlDocument
            ' With no resolver, the parse does not fetch external entities or DTDs named in the
            ' stored text.
            pxmlDoc.XmlResolver = Nothing
            pxmlDoc.LoadXml(sXmlStr)
            ' If the stored text lacks this path, the fragment is not added, but the document is
            ' still serialized and stored again.
            pnodelist = pxmlDoc.SelectSingleNode("Streamstats/WATERSHEDS")
            If Not pnodelist Is Nothing Then
                Dim pParamnode As XmlNode
                ' Created with no namespace, so the new element matches the unprefixed WATERSHEDS
                ' it joins.
                pParamnode = pxmlDoc.CreateNode(XmlNodeType.Element, "WATERSHED", Nothing)

                ' Assigning InnerXml parses the fragment in this document's context; its top-level
                ' elements, OID through PARAMETERS, become children of WATERSHED.
                pParamnode.InnerXml = sXml
                pnodelist.AppendChild(pParamnode)
            End If

            ' The serialized text, declaration included, is what the next call loads.
            sXmlStr = pxmlDoc.OuterXml
            ApConfigBasic.HashtableAddValue(htparams, "RESULTXMLSTRING", sXmlStr, True)

        Catch ex As Exception
        Finally
            If pxmlDoc Is Nothing = False Then pxmlDoc = Nothing
        End Try

        ' htparams is passed ByRef, and the return value is that same table.
        Return htparams
    End Function
    ''' <summary>
    ''' Expects htParams to hold the drainage area under the key named by AREATAG, the upstream and
    ''' downstream station flows, years and areas, and the StatLabel, StatLabelDesc, StatType,
    ''' StatTypeDesc and StatTypeValue lookup tables. Results are added to htParams. When no
    ''' connection can be opened, RETURNMSG carries the reason; any other exception is stored under
    ''' _ClassName.
    ''' </summary>
    Public Shared Function ComputeRegionGageFlows(ByVal pMap As IMap, ByVal sRegionIDList As String, ByVal htParams As Hashtable, Optional ByRef messages As IGPMessages = Nothing) As Hashtable
        Dim lMsgLevel As Long
        ' Start time in ticks, used by the timing log and GetDSMsg in Finally.
        Dim lf As Long = Now.Ticks
        Dim sNSSConn As String
        Dim nssConn As OleDb.OleDbConnection = Nothing
        Dim dr As OleDbDataReader
        Dim sSQL As String
        Try
            Dim nss As New ExtractParams
            Dim sNSSParam As String
            ' Configured database path; a blank value falls back to StreamStatsDB.mdb in the
            ' application folder.
            sNSSParam = ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName, "WshParams", "NSSDBDataPath")

            sNSSConn = ""
            If sNSSConn = "" Then
                ' The ACE 12.0 provider is tried first; if Open fails, the Jet 4.0 provider is
                ' tried with the same path.
                sNSSConn = "Provider=Microsoft.ACE.OLEDB.12.0;"
                If Trim(sNSSParam) = "" Then sNSSParam = ApConfig.AppPath() & "StreamStatsDB.mdb"
                sNSSConn &= "Data Source=" & sNSSParam
            End If
            If (lMsgLevel And Message_Type.Msg_DebugString) = Message_Type.Msg_DebugString Then
                ApConfig.Write2Log("NSSConnection string: " & sNSSConn)
            End If

            nssConn = New OleDb.OleDbConnection()
            nssConn.ConnectionString = sNSSConn
            Try
                nssConn.Open()
            Catch ex As Exception
                Try
                    sNSSConn = "Provider=Microsoft.Jet.OLEDB.4.0;"
                    sNSSConn &= "Data Source=" & sNSSParam
                    ' The failed connection is disposed before a new one is made, so only the Jet
                    ' connection reaches the cleanup in Finally.
                    nssConn.Dispose()
                    nssConn = New OleDb.OleDbConnection()
                    nssConn.ConnectionString = sNSSConn
                    nssConn.Open()
                Catch ex1 As Exception
                    Dim sMsg As String = "Could not open connection " & sNSSConn & "." & vbCrLf &
                        "Check the XML parameter " & ApConfigWork.K_ApFunction & "(WshParams)/NSSDBDataPath."
                    ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "Compute Region Gage Flows: " & sMsg, False)
                    ' Returns htParams with the failure text under RETURNMSG. Finally still
                    ' disposes the connection.
                    Return htParams
                End Try
            End Try

            ' Maps STATISTICLABELID to its EXPDA text ("" when null); this is the exponent looked
            ' up for each flow key below.
            Dim statCodes As New Hashtable
            Dim statKey As String = ""
            Dim mgcl As String = ""
            Dim sExpDa As String = ""
            ' True after any successful Open, since a failed Open throws instead.
            If nssConn.State = ConnectionState.Open Then
                'get mainstem gage statistic labels
                Dim sInList As New List(Of String)
                Dim Cmd As New OleDb.OleDbCommand()
                ' Builds an IN list of positional "?" placeholders. OleDb binds parameters by
                ' position, so each AddWithValue must follow the same order as its "?". For
                ' example, "'12', 'AB'" gives IN (?,?) bound to 12.0 and "AB". A list with no
                ' non-empty IDs leaves nothing between the parentheses.
                For Each sItem As String In Split(sRegionIDList, ",")
                    Dim sRegionID As String = Trim(sItem).Trim("'"c)
                    If sRegionID = "" Then Continue For
                    sInList.Add("?")
                    ' Numeric IDs are bound as Double and all others as strings.
                    Cmd.Parameters.AddWithValue("?", If(IsNumeric(sRegionID), CObj(CDbl(sRegionID)), CObj(sRegionID)))
                Next
                sSQL = "SELECT DEPVARID,STATISTICLABELID,EXPDA FROM DEPVARS WHERE REGIONID in (" & String.Join(",", sInList) & ")"
                Cmd.CommandText = sSQL
                Cmd.Connection = nssConn
                dr = Cmd.ExecuteReader()
                While dr.Read()
                    statKey = dr("DEPVARID")
                    sExpDa = If(IsDBNull(dr("EXPDA")), "", CStr(dr("EXPDA")))
                    mgcl = dr("STATISTICLABELID")
                    ' Keyed by label rather than by DEPVARID, matching the keys of the station
                    ' flow tables read below.
                    ApConfigBasic.HashtableAddValue(statCodes, mgcl, sExpDa, False)

                End While

                ' The reader is closed once the exponents are read; Finally checks again in case
                ' an exception came first.
                If dr Is Nothing = False Then
                    If dr.IsClosed = False Then dr.Close()
                    dr = Nothing
                End If

                Dim sAreaTag As String = ""
                ' AREATAG names which key of htParams holds the site drainage area; it defaults to
                ' WSHAREAFLD.
                sAreaTag = ApConfigBasic.HashtableGetString(htParams, "AREATAG", WSHAREAFLD)
                Dim drainArea As Double
                drainArea = ApConfigBasic.HashtableGetValue(htParams, sAreaTag)

                Dim exp As Double
                Dim upstUnGagedArea As Double
                Dim dnstUnGagedArea As Double

                'since there may be duplicated stats from all drainages, we need to use STATISTICLABEL as the unique key
                Dim statLabels As Hashtable = ApConfigBasic.HashtableGetValue(htParams, "StatLabel")
                ' StatLabel, StatLabelDesc and StatType are keyed by statistic label ID, while
                ' StatTypeDesc and StatTypeValue are keyed by statistic type. Together they supply
                ' the report columns and the amount added before sorting.
                Dim statLabelDescs As Hashtable = ApConfigBasic.HashtableGetValue(htParams, "StatLabelDesc")
                Dim statTypes As Hashtable = ApConfigBasic.HashtableGetValue(htParams, "StatType")
                Dim statTypeDescs As Hashtable = ApConfigBasic.HashtableGetValue(htParams, "StatTypeDesc")
                Dim statTypeValues As Hashtable = ApConfigBasic.HashtableGetValue(htParams, "StatTypeValue")

                'ugaged flows
                Dim ugFlow As Double
                ' Estimated flow plus the type value; it is used only as the sort key and never
                ' written to the report.
                Dim adjFlow As Double
                Dim ugFlowDesc As String
                Dim ugFlowValue As String
                Dim sFlowType As String
                Dim sFlowMinType As String, sFlowMinTypeValue As String

                'get upst gage flows and years
                Dim ustreamGageFlows As Hashtable = ApConfigBasic.HashtableGetValue(htParams, "UpstreamStationFlows")
                ' Keyed by statistic label ID, like the flow table.
                Dim ustreamGageYears As Hashtable = ApConfigBasic.HashtableGetValue(htParams, "UpstreamStationYears")

                'upstream gaged drainage area
                upstUnGagedArea = ApConfigBasic.HashtableGetValue(htParams, "UpstreamStationArea")

                Dim segElements() As String
                Dim pk As Double '(sort key)
                Dim flow As String
                Dim segValueText As String
                Dim segIndex As Integer
                Dim segFlows() As Double
                ' segOrder carries each slot's first index through the sort, so the row text in
                ' aHt, keyed by that index, can be found again.
                Dim segOrder() As Integer
                Dim aHt As Hashtable
                Dim flowYears As Hashtable
                Dim estFlows As Hashtable 'upstream estimated flows
                Dim flowKey As String 'flow key
                Dim sYear As String = ""
                Dim measuredFlows As Hashtable  'cache the measured flows of each gage, used in flow report

                If ustreamGageFlows Is Nothing = False AndAlso ustreamGageFlows.Count > 0 Then
                    ' Count+1 slots: slot 0 holds the header row, and slots 1 to Count hold one
                    ' gage statistic each, in key order.
                    segElements = New String(ustreamGageFlows.Count) {}
                    segFlows = New Double(ustreamGageFlows.Count) {}
                    segOrder = New Integer(ustreamGageFlows.Count) {}

                    aHt = New Hashtable() 'report flow
                    estFlows = New Hashtable() 'upstream estimated flows
                    flowYears = New Hashtable() 'flow gaging years
                    measuredFlows = New Hashtable() 'cache the measured flows of each gage

                    segIndex = 1
                    For Each flowKey In ustreamGageFlows.Keys 'get station's gaged flow
                        mgcl = flowKey 'get the STATISTICLABELID
                        sExpDa = ApConfigBasic.HashtableGetString(statCodes, mgcl)
                        ' A missing or non-numeric exponent defaults to 1, making the factor the
                        ' plain area ratio.
                        If IsNumeric(sExpDa) = False Then sExpDa = "1"
                        ' Factor = (site area / gage area) ^ exponent. For example, site 50, gage
                        ' 25 and EXPDA 0.8 give 2^0.8 ≈ 1.741, so a gage flow of 100 becomes
                        ' 174.1. A gage area of 0 gives Infinity (NaN if both areas are 0) rather
                        ' than an exception, because this is Double division.
                        exp = ((drainArea / upstUnGagedArea) ^ sExpDa)
                        flow = ApConfigBasic.HashtableGetString(ustreamGageFlows, flowKey)
                        ' The output tables are keyed by the StatLabel value for this label ID,
                        ' not by the ID itself.
                        statKey = ApConfigBasic.HashtableGetString(statLabels, mgcl)
                        sFlowType = ApConfigBasic.HashtableGetString(statLabelDescs, mgcl)
                        sYear = ApConfigBasic.HashtableGetString(ustreamGageYears, mgcl)

                        sFlowMinType = ApConfigBasic.HashtableGetString(statTypes, mgcl) 'if no type is given at downstream measure point, use upstream type
                        ugFlowDesc = ApConfigBasic.HashtableGetString(statTypeDescs, sFlowMinType)

                        ' The Double is stored into a String, so the IsNumeric test below checks
                        ' its text form.
                        sFlowMinTypeValue = ApConfigBasic.HashtableGetDouble(statTypeValues, sFlowMinType)

                        ' Non-numeric flows get no table entries and no row, but the slot index
                        ' still advances at the end of the loop.
                        If IsNumeric(flow) Then
                            ugFlow = CDbl(flow) * exp
                            ApConfigBasic.HashtableAddValue(estFlows, statKey, ugFlow, True) 'save unadjusted estimated flows
                            ApConfigBasic.HashtableAddValue(measuredFlows, statKey, CDbl(flow), True) 'measured flow
                            ApConfigBasic.HashtableAddValue(flowYears, statKey, sYear, True)

                            If IsNumeric(sFlowMinTypeValue) Then
                                ' For example, a type value of 10 and an estimate of 174.1 give a
                                ' sort key of 184.1.
                                adjFlow = CDbl(sFlowMinTypeValue) + ugFlow
                            Else
                                adjFlow = ugFlow
                            End If

                            ' After the loop, Array.Sort over indexes 1 to Count orders segFlows
                            ' ascending and moves segOrder with it, leaving header slot 0
                            ' untouched.
                            segFlows(segIndex) = adjFlow
                            segOrder(segIndex) = segIndex
                            ' The slot index is the key that links each sorted value back to
                            ' its row text. The seven pipe fields match the header columns.
                            ApConfigBasic.HashtableAddValue(aHt, segIndex, ugFlowDesc & "|" & statKey & "|" & sFlowType & "|" & exp & "|" & flow & "|" & sYear & "|" & ugFlow, False)
                        End If
                        ' This also advances for skipped rows, so their slots keep flow 0 and
                        ' order 0. They sort before any positive flow and look up key 0, which aHt
                        ' never holds.
                        segIndex += 1
                    Next

                    'sort flow by value
                    Array.Sort(segFlows, segOrder, 1, segFlows.Length - 1)
                    ' Rebuilds the rows in sorted order by fetching each slot's text through its
                    ' first index.
                    For segIndex = 1 To segFlows.Length - 1
                        pk = segFlows(segIndex)
                        segValueText = ApConfigBasic.HashtableGetString(aHt, segOrder(segIndex))
                        segElements(segIndex) = segValueText
                    Next
                    ' Header row whose seven columns match the seven pipe fields of each row.
                    segElements(0) = "Flow Category|Flow types|Flow description|Flow factor|Streamgage flows|Streamgage years of record|Estimated ungaged flows"

                    ' The row array and the three tables keyed by statistic label are the upstream
                    ' results.
                    ApConfigBasic.HashtableAddValue(htParams, "UpstreamUngagedFlows", segElements, False)
                    ApConfigBasic.HashtableAddValue(htParams, "UpstreamGageEstimatedFlows", estFlows, False)
                    ApConfigBasic.HashtableAddValue(htParams, "UpstreamStationGageFlows", measuredFlows, False)
                    ApConfigBasic.HashtableAddValue(htParams, "UpstreamGageYears", flowYears, False)
                End If

                Dim dnstreamGageFlows As Hashtable
                Dim dnstreamGageYears As Hashtable
                ' The downstream pass repeats the upstream steps with the downstream gage area,
                ' flows and years.
                dnstUnGagedArea = ApConfigBasic.HashtableGetValue(htParams, "DownstreamStationArea")
                dnstreamGageFlows = ApConfigBasic.HashtableGetValue(htParams, "DownstreamStationFlows")
                dnstreamGageYears = ApConfigBasic.HashtableGetValue(htParams, "DownstreamStationYears")
                ' Fresh tables, so the downstream results never include upstream entries already
                ' stored in htParams.
                measuredFlows = New Hashtable() 'cache the measured flows of each gage
                flowYears = New Hashtable()
                If dnstreamGageFlows Is Nothing = False AndAlso dnstreamGageFlows.Count > 0 Then
                    segElements = New String(dnstreamGageFlows.Count) {}
                    segFlows = New Double(dnstreamGageFlows.Count) {}
                    segOrder = New Integer(dnstreamGageFlows.Count) {}

                    aHt = New Hashtable()
                    estFlows = New Hashtable()
                    segIndex = 1
                    For Each flowKey In dnstreamGageFlows.Keys
                        mgcl = flowKey

                        sExpDa = ApConfigBasic.HashtableGetString(statCodes, mgcl)
                        If IsNumeric(sExpDa) = False Then sExpDa = "1"
                        exp = ((drainArea / dnstUnGagedArea) ^ sExpDa)
                        flow = ApConfigBasic.HashtableGetString(dnstreamGageFlows, flowKey)
                        statKey = ApConfigBasic.HashtableGetString(statLabels, mgcl)
                        sFlowType = ApConfigBasic.HashtableGetString(statLabelDescs, mgcl)
                        sYear = ApConfigBasic.HashtableGetString(dnstreamGageYears, mgcl)
                        sFlowMinType = ApConfigBasic.HashtableGetString(statTypes, mgcl)
                        ugFlowDesc = ApConfigBasic.HashtableGetString(statTypeDescs, sFlowMinType)
                        ' Read as text here, whereas the upstream pass reads the same lookup as a
                        ' Double; both are tested with IsNumeric.
                        ugFlowValue = ApConfigBasic.HashtableGetString(statTypeValues, sFlowMinType)

                        If IsNumeric(flow) Then
                            ugFlow = CDbl(flow) * exp
                            ApConfigBasic.HashtableAddValue(estFlows, statKey, ugFlow, True) 'save unadjusted estimated flows
                            ApConfigBasic.HashtableAddValue(measuredFlows, statKey, CDbl(flow), True)
                            ApConfigBasic.HashtableAddValue(flowYears, statKey, sYear, True)

                            If IsNumeric(ugFlowValue) Then
                                adjFlow = CDbl(ugFlowValue) + ugFlow
                            Else
                                adjFlow = ugFlow
                            End If
                            segFlows(segIndex) = adjFlow
                            segOrder(segIndex) = segIndex

                            ApConfigBasic.HashtableAddValue(aHt, segIndex, ugFlowDesc & "|" & statKey & "|" & sFlowType & "|" & exp & "|" & flow & "|" & sYear & "|" & ugFlow, False)
                        End If
                        segIndex += 1
                    Next

                    ' Same sort over slots 1 to Count by adjusted flow; segOrder moves with it.
                    Array.Sort(segFlows, segOrder, 1, segFlows.Length - 1)
                    For segIndex = 1 To segFlows.Length - 1
                        pk = segFlows(segIndex)
                        segValueText = ApConfigBasic.HashtableGetString(aHt, segOrder(segIndex))
                        segElements(segIndex) = segValueText
                    Next
                    segElements(0) = "Flow Category|Flow types|Flow description|Flow factor|Streamgage flows|Streamgage years of record|Estimated ungaged flows"

                    ' Same four outputs as upstream, under Downstream names.
                    ApConfigBasic.HashtableAddValue(htParams, "DownstreamUngagedFlows", segElements, False)
                    ApConfigBasic.HashtableAddValue(htParams, "DownstreamGageEstimatedFlows", estFlows, False)
                    ApConfigBasic.HashtableAddValue(htParams, "DownstreamStationGageFlows", measuredFlows, False)
                    ApConfigBasic.HashtableAddValue(htParams, "DownstreamGageYears", flowYears, False)
                End If
            End If

        Catch ex As Exception
            ' Any other failure ends here. The warning goes to the geoprocessing messages when
            ' they are given, and the message and stack trace are stored under _ClassName. Results
            ' already stored stay in htParams.
            If Not messages Is Nothing Then messages.AddWarning(ex.ToString)
            ApConfigBasic.HashtableAddValue(htParams, _ClassName, ex.Message & "," & ex.StackTrace, False)
            ApConfig.Write2Log("ComputeRegionGageFlows: " & ex.ToString())
        Finally
            ' Flags in lMsgLevel choose the timing output: a log line, a timing message stored
            ' under _ClassName & "_ds:", or both.
            If (lMsgLevel And DebugFlagOptions.Debug_Ds) = DebugFlagOptions.Debug_Ds Then
                ApConfig.Write2Log(_ClassName, True, lf)
            End If
            If (lMsgLevel And Message_Type.Msg_DS) = Message_Type.Msg_DS Then
                ApConfigBasic.HashtableAddValue(htParams, _ClassName & "_ds:", ApConfigBasic.GetDSMsg(lf), False)
            End If
            'reset global variables
            If dr Is Nothing = False Then
                ' Also covers an exception thrown while the reader was still open.
                If dr.IsClosed = False Then dr.Close()
                dr = Nothing
            End If
            If nssConn Is Nothing = False Then
                ' Closes only an open or connecting connection, then always disposes it; this also
                ' runs after the early Return on a connection failure.
                If nssConn.State = ConnectionState.Open OrElse nssConn.State = ConnectionState.Connecting Then
                    nssConn.Close()
                End If
                nssConn.Dispose()
                nssConn = Nothing
            End If
        End Try
        ' htParams is the caller's table, so the results can be read through it even when the
        ' return value is ignored.
        Return htParams
    End Function

End Class
