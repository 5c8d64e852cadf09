' Estimates streamflow statistics at a watershed outlet from nearby gage records. It builds a
' sorted, pipe-delimited report table and stores it in the shared parameter hashtable under
' "WeightedFlows". ComputeGagesWeightedFlows reads every input from htParams: the watershed area,
' lookup tables that give each statistic its label, category and sort offset, and each gage's
' flows, area and years of record. With both an upstream and a downstream gage it interpolates
' between them by drainage area; with one gage it blends that gage's drainage-area-ratio estimate
' with a regression estimate. getGagesNetwork separately resolves the linear-reference layer from
' configuration and stores it in the same hashtable.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports System.Runtime.InteropServices

Partial Public Class ExtractParams


    ''' <summary>
    ''' Callers get the same htParams back on every path, even after an exception, so results must
    ''' be read from its "WeightedFlows" entry and failures from its _ClassName entry. Row 0 of the
    ''' stored array is always the header, and rows 1 onward hold one statistic each.
    ''' </summary>
    Public Shared Function ComputeGagesWeightedFlows(ByVal pMap As ESRI.ArcGIS.Carto.IMap, ByVal upgage As Boolean, ByVal downgage As Boolean, ByVal htParams As Hashtable, Optional ByRef messages As IGPMessages = Nothing) As Hashtable
        Dim _DebugLevel As Long
        Dim t0 As Long = DateTime.Now.Ticks

        Dim conn As OleDb.OleDbConnection = Nothing
        Dim dr As OleDb.OleDbDataReader = Nothing

        Try
            ' The key that holds the watershed area is itself configurable through "AREATAG", so
            ' aWsArea is looked up in two steps.
            Dim aWshpAreaFld As String = ApConfigBasic.HashtableGetString(htParams, "AREATAG", WSHAREAFLD)
            Dim aWsArea As Double = CType(ApConfigBasic.HashtableGetValue(htParams, aWshpAreaFld, Nothing, True), Double)

            Dim htLableandDesc As Hashtable = CType(ApConfigBasic.HashtableGetValue(htParams, "StatLabelandDesc", Nothing, True), Hashtable)
            Dim htTypeDesc As Hashtable = CType(ApConfigBasic.HashtableGetValue(htParams, "StatTypeDesc", Nothing, True), Hashtable)
            Dim htTypeAndDesc As Hashtable = CType(ApConfigBasic.HashtableGetValue(htParams, "StatTypeAndDesc", Nothing, True), Hashtable)
            Dim htTypeValue As Hashtable = CType(ApConfigBasic.HashtableGetValue(htParams, "StatTypeValue", Nothing, True), Hashtable)

            ' Only when both flags are true does the code interpolate between two gages. Any other
            ' combination goes to the single-gage branch, where upgage alone picks the upstream
            ' keys and anything else picks the downstream ones.
            If upgage And downgage Then
                Dim dUpstreamStationArea As Double = CType(ApConfigBasic.HashtableGetValue(htParams, "UpstreamStationArea", Nothing, True), Double)
                Dim dDownstreamStationArea As Double = CType(ApConfigBasic.HashtableGetValue(htParams, "DownstreamStationArea", Nothing, True), Double)
                Dim htUpstreamStationGageFlow As Hashtable = CType(ApConfigBasic.HashtableGetValue(htParams, "UpstreamStationGageFlows", Nothing, True), Hashtable)
                Dim htDownstreamStationGageFlow As Hashtable = CType(ApConfigBasic.HashtableGetValue(htParams, "DownstreamStationGageFlows", Nothing, True), Hashtable)
                Dim htUpstreamGageYears As Hashtable = CType(ApConfigBasic.HashtableGetValue(htParams, "UpstreamGageYears", Nothing, True), Hashtable)
                Dim htDownstreamGageYears As Hashtable = CType(ApConfigBasic.HashtableGetValue(htParams, "DownstreamGageYears", Nothing, True), Hashtable)


                Dim cnt1 As Integer = 1
                Dim cnt As Integer = 0

                ' Statistics the downstream gage lists under the same name, or with a trailing "W"
                ' added or removed as the retry below accepts, are counted when sizing the arrays.
                For Each sitem As String In htUpstreamStationGageFlow.Keys
                    If htDownstreamStationGageFlow.ContainsKey(sitem) OrElse htDownstreamStationGageFlow.ContainsKey(If(sitem.EndsWith("W"), Left(sitem, Len(sitem) - 1), sitem & "W")) Then cnt += 1
                Next

                ' Arrays hold cnt + 1 slots because VB array bounds are inclusive and slot 0 is
                ' reserved for the header. A row is filled only for a statistic that was counted
                ' here, so cnt1 stays within the array.
                Dim arFlowInfo(cnt) As String
                Dim dWeightedFlows(cnt) As Double
                Dim slUp As String, slDown As String, sUpYears As String, sDownYears As String
                Dim dUpstreamStationGageFlow As Double, dDownstreamStationGageFlow As Double, dExtractParamMean As Double
                Dim slDownW As String
                Dim sComment As String
                Dim sTypeAndDesc As String, sTypeDesc As String, sTypeVal As String
                Dim htFlow As New Hashtable
                Dim sDawnstreamAR As String

                If cnt > 0 Then
                    For Each sitem As String In htUpstreamStationGageFlow.Keys
                        ' slDownW is the downstream key actually used, so the downstream gage's
                        ' flow and years are both read under the same, possibly W-toggled, name.
                        slDownW = sitem

                        slUp = ApConfigBasic.HashtableGetString(htUpstreamStationGageFlow, sitem, "")
                        slDown = ApConfigBasic.HashtableGetString(htDownstreamStationGageFlow, sitem, "")
                        ' The trailing W is toggled only when the upstream value is numeric and
                        ' the downstream value under the same name is not; for example "Q10" is
                        ' retried as "Q10W" and "Q10W" as "Q10".
                        If IsNumeric(slUp) Then
                            If Not IsNumeric(slDown) Then
                                If sitem.EndsWith("W") Then
                                    slDownW = Left(sitem, Len(sitem) - 1)
                                Else
                                    slDownW = sitem & "W"
                                End If
                            End If
                            slDown = ApConfigBasic.HashtableGetString(htDownstreamStationGageFlow, slDownW, "")
                        End If
                        sUpYears = ApConfigBasic.HashtableGetString(htUpstreamGageYears, sitem, "")
                        sDownYears = ApConfigBasic.HashtableGetString(htDownstreamGageYears, slDownW, "")

                        If IsNumeric(slUp) And IsNumeric(slDown) Then
                            dUpstreamStationGageFlow = CDbl(slUp)
                            dDownstreamStationGageFlow = CDbl(slDown)
                            ' Both areas must be positive and different, because the formula
                            ' divides by each area and by their difference; statistics that fail
                            ' this are skipped and their slots stay zero.
                            If (dUpstreamStationArea > 0 And dDownstreamStationArea > 0) And Not (dUpstreamStationArea - dDownstreamStationArea) = 0 Then
                                ' Interpolates unit flow (flow per area) linearly by drainage
                                ' area, then scales it by the watershed area. Example: Au=100,
                                ' Ad=200, A=150, Qu=50, Qd=120 gives unit flows 0.5 and 0.6 and a
                                ' fraction of 0.5, so the unit flow is 0.55 and the estimate is
                                ' 82.5.
                                dExtractParamMean = aWsArea * ((aWsArea - dUpstreamStationArea) / (dDownstreamStationArea - dUpstreamStationArea) * (dDownstreamStationGageFlow / dDownstreamStationArea - dUpstreamStationGageFlow / dUpstreamStationArea) + dUpstreamStationGageFlow / dUpstreamStationArea)

                                'Weighted equivalent years of record

                                sDawnstreamAR = ""
                                If IsNumeric(sUpYears) And IsNumeric(sDownYears) Then
                                    ' Years are weighted toward the nearer gage by area. With the
                                    ' areas above, Yd=40 and Yu=20 give (40*50 + 20*50)/100 = 30,
                                    ' and that double is stored as text for the report row.
                                    sDawnstreamAR = (CDbl(sDownYears) * (aWsArea - dUpstreamStationArea) + CDbl(sUpYears) * (dDownstreamStationArea - aWsArea)) / (dDownstreamStationArea - dUpstreamStationArea)
                                End If

                                sComment = ApConfigBasic.HashtableGetString(htLableandDesc, sitem, "")
                                sTypeAndDesc = ApConfigBasic.HashtableGetString(htTypeAndDesc, sitem, "")
                                ' The combined type-and-description key links each statistic to
                                ' its category text and to a numeric offset; the offset plus the
                                ' estimate becomes the sort key.
                                sTypeDesc = ApConfigBasic.HashtableGetString(htTypeDesc, sTypeAndDesc, "")
                                sTypeVal = ApConfigBasic.HashtableGetString(htTypeValue, sTypeAndDesc, "")
                                If IsNumeric(sTypeVal) Then
                                    dWeightedFlows(cnt1) = CDbl(sTypeVal) + dExtractParamMean
                                Else
                                    dWeightedFlows(cnt1) = dExtractParamMean
                                End If

                                ' The row text is keyed by its sort value, so after the numeric
                                ' array is sorted each row can be found again by value. Fields
                                ' follow the column order of the header written after the loop.
                                ApConfigBasic.HashtableAddValue(htFlow, dWeightedFlows(cnt1), sTypeDesc & "|" & sitem & "|" & sComment & "|" & CStr(dUpstreamStationGageFlow) & "|" & CStr(dDownstreamStationGageFlow) & "|" & CStr(dExtractParamMean) & "|" & sDawnstreamAR, False)
                                cnt1 += 1
                            End If
                        End If

                    Next
                    ' Sorts ascending by category offset plus estimate. Slot 0 and any unfilled
                    ' slots hold zero and are sorted with the rest.
                    Array.Sort(dWeightedFlows)
                    cnt1 = 1
                    Do While cnt1 <> dWeightedFlows.Length
                        ' A sort value with no stored row yields an empty string for that slot.
                        arFlowInfo(cnt1) = ApConfigBasic.HashtableGetString(htFlow, dWeightedFlows(cnt1), "")
                        cnt1 += 1
                    Loop
                End If

                ' The header is written after sorting, so it always lands in slot 0.
                arFlowInfo(0) = "Flow Category|Flow types|Flow description|Upstream gage flows|Downstream gage flows|Weighted estimates|Weighted equivalent years of record"
                ApConfigBasic.HashtableAddValue(htParams, "WeightedFlows", arFlowInfo, True)
            Else
                Dim stationPosition As String
                If upgage Then
                    stationPosition = "Upstream"
                Else
                    stationPosition = "Downstream"
                End If

                Dim cnt As Integer = 0
                Dim dgageestim As String, dRegrEstimation As String
                Dim dGageFlow As Double, dRegFlow As Double, dEstimate As Double
                ' Key names are built from the position prefix, for example "UpstreamStationArea"
                ' or "DownstreamGageEstimatedFlows". Regression flows and years are shared by both
                ' positions.
                Dim dstationarea As Double = CType(ApConfigBasic.HashtableGetValue(htParams, stationPosition & "StationArea", Nothing, True), Double)
                Dim htGageEstimFlows As Hashtable = CType(ApConfigBasic.HashtableGetValue(htParams, stationPosition & "GageEstimatedFlows", Nothing, True), Hashtable)
                Dim htRegressionEstimFlows As Hashtable = CType(ApConfigBasic.HashtableGetValue(htParams, "RegressionFlows", Nothing, True), Hashtable)
                Dim htGageYears As Hashtable = CType(ApConfigBasic.HashtableGetValue(htParams, stationPosition & "GageYears", Nothing, True), Hashtable)
                Dim htRegrYears As Hashtable = CType(ApConfigBasic.HashtableGetValue(htParams, "RegressionYears", Nothing, True), Hashtable)

                Dim cnt1 As Integer = 1
                Dim htStationNames As New Hashtable
                For Each sitem As String In htRegressionEstimFlows.Keys
                    ' When the gage table has a W-suffixed version of a regression statistic, the
                    ' suffixed name is mapped back to the regression name and the plain entry is
                    ' removed. The statistic is then counted and reported once, under its W name.
                    If htGageEstimFlows.ContainsKey(sitem & "W") Then
                        ApConfigBasic.HashtableAddValue(htStationNames, CStr(sitem & "W"), sitem, False)
                        cnt += 1
                        If htGageEstimFlows.Contains(sitem) Then htGageEstimFlows.Remove(sitem)
                    ElseIf htGageEstimFlows.Contains(sitem) Then
                        cnt += 1
                    End If
                Next
                Dim arFlowInfo(cnt) As String
                Dim dWeightedFlows(cnt) As Double
                Dim sWeightedDesc As String
                Dim sstationYears As String
                Dim ssRegyears As String
                Dim sComment As String
                Dim sTypeAndDesc As String, sTypeDesc As String, sTypeVal As String

                Dim htFlow As New Hashtable

                If cnt > 0 Then
                    ' Gage statistics with no regression counterpart get an empty regression
                    ' string and are skipped, so rows are filled only for counted statistics.
                    For Each sitem As String In htGageEstimFlows.Keys
                        dgageestim = ApConfigBasic.HashtableGetString(htGageEstimFlows, sitem, "")
                        dRegrEstimation = ApConfigBasic.HashtableGetString(htRegressionEstimFlows, CStr(ApConfigBasic.HashtableGetString(htStationNames, CStr(sitem), sitem)), "")
                        sstationYears = ApConfigBasic.HashtableGetString(htGageYears, CStr(sitem), "")
                        If IsNumeric(dgageestim) And IsNumeric(dRegrEstimation) Then
                            ' The string-to-Double conversion here is implicit, and the IsNumeric
                            ' check above keeps it from failing.
                            dGageFlow = dgageestim
                            dRegFlow = dRegrEstimation
                            If dstationarea > 0 Then
                                ' The weight moves linearly from the gage value to the regression
                                ' value as the area difference grows. Example: A=110 and a gage
                                ' area of 100 give 2*0.1 = 0.2, so the result is 0.2*Qr + 0.8*Qg;
                                ' with Qr=200 and Qg=180 that is 40 + 144 = 184. At equal areas
                                ' only the gage value counts, and at a difference of half the gage
                                ' area only the regression value counts.
                                dEstimate = 2 * Math.Abs(aWsArea - dstationarea) / dstationarea * dRegFlow + (1 - 2 * Math.Abs(aWsArea - dstationarea) / dstationarea) * dGageFlow

                                sComment = ApConfigBasic.HashtableGetString(htLableandDesc, CStr(sitem), "")

                                sstationYears = ApConfigBasic.HashtableGetString(htGageYears, CStr(sitem), "")
                                ssRegyears = ApConfigBasic.HashtableGetString(htRegrYears, CStr(ApConfigBasic.HashtableGetString(htStationNames, CStr(sitem), sitem)), "")
                                sWeightedDesc = ""
                                If IsNumeric(sstationYears) And IsNumeric(ssRegyears) Then
                                    ' Equivalent years here are the plain sum of gage and
                                    ' regression years; for example 25 and 10 give 35.
                                    sWeightedDesc = CDbl(sstationYears) + CDbl(ssRegyears)
                                End If

                                sTypeAndDesc = ApConfigBasic.HashtableGetString(htTypeAndDesc, sitem, "")
                                sTypeDesc = ApConfigBasic.HashtableGetString(htTypeDesc, sTypeAndDesc, "")
                                sTypeVal = ApConfigBasic.HashtableGetString(htTypeValue, sTypeAndDesc, "")
                                If IsNumeric(sTypeVal) Then
                                    dWeightedFlows(cnt1) = CDbl(sTypeVal) + dEstimate
                                Else
                                    dWeightedFlows(cnt1) = dEstimate
                                End If

                                ' The regression flow comes before the gage flow to match this
                                ' branch's header columns.
                                ApConfigBasic.HashtableAddValue(htFlow, dWeightedFlows(cnt1), sTypeDesc & "|" & sitem & "|" & sComment & "|" & CStr(dRegFlow) & "|" & CStr(dGageFlow) & "|" & CStr(dEstimate) & "|" & sWeightedDesc, False)
                                cnt1 += 1
                            End If
                        End If

                    Next

                    Array.Sort(dWeightedFlows)

                    cnt1 = 1
                    Do While cnt1 <> dWeightedFlows.Length
                        arFlowInfo(cnt1) = ApConfigBasic.HashtableGetString(htFlow, dWeightedFlows(cnt1), "")
                        cnt1 += 1
                    Loop
                End If

                arFlowInfo(0) = "Flow Category|Flow types|Flow description|Regression estimates|Drainage-area ratio estimates|Weighted estimates|Weighted equivalent years of record"
                ApConfigBasic.HashtableAddValue(htParams, "WeightedFlows", arFlowInfo, True)
            End If

        Catch ex As Exception
            ' The error text is stored in htParams under the class name, logged, and added as a
            ' warning when a message sink is given; execution then goes on to return htParams.
            ApConfigBasic.HashtableAddValue(htParams, _ClassName, ex.Message & "," & ex.StackTrace, False)
            ApConfig.Write2Log("ComputeGagesWeightedFlows: " & ex.ToString, False, -1L, True, "", Nothing)
            If Not messages Is Nothing Then messages.AddWarning(ex.ToString)

        Finally
            ' Bit 1 of _DebugLevel logs the elapsed time since t0. Bit 8 stores a timing message
            ' in htParams, dividing ticks by 10,000,000 to give seconds.
            If CBool(_DebugLevel And 1) Then ApConfig.Write2Log(_ClassName, True, t0, True, "", Nothing)
            If CBool(_DebugLevel And 8) Then _
               ApConfigBasic.HashtableAddValue(htParams, _ClassName & "_ds:", ApConfigBasic.GetDSMsg(t0, -1L, 10000000L, "0.00", "s"), False)

            ' The reader and connection are released only if they were assigned; the connection is
            ' closed only when open or connecting, then disposed.
            If Not dr Is Nothing Then
                If Not dr.IsClosed Then dr.Close()
                dr = Nothing
            End If

            If Not conn Is Nothing Then
                If conn.State = ConnectionState.Open _
                   OrElse conn.State = ConnectionState.Connecting _
                   Then conn.Close()
                conn.Dispose()
                conn = Nothing
            End If

        End Try

        Return htParams
    End Function

    ''' <summary>
    ''' Looks up the layers node of the "GageFlows" configuration and stores the ApLayer tagged
    ''' "LinearRefLayer" in htParams under that same name. The function returns Nothing on every
    ''' path, so callers read the result from htParams.
    ''' </summary>
    Public Function getGagesNetwork(ByVal pMap As ESRI.ArcGIS.Carto.IMap, ByVal htParams As Hashtable) As Hashtable
        Dim _DebugLevel As Long
        Dim t0 As Long = DateTime.Now.Ticks
        Try
            Dim xmlnode As Xml.XmlNode
            Dim pApLayer As ApLayer
            xmlnode = ApConfigWork.apProgMgr.GetFunctionParamNode(ApConfigWork.apProgMgr.ConfigNodeName, "GageFlows", ApConfigWork.K_LayersNode, "", "")
            ' These log lines record whether the node was found and, if so, its name.
            ApConfig.Write2Log("pxmlnode " & CStr(xmlnode Is Nothing), False, -1L, True, "", Nothing)
            If xmlnode IsNot Nothing Then ApConfig.Write2Log("xmlnode " & xmlnode.Name, False, -1L, True, "", Nothing)
            Dim sNetwork As String
            ' A missing node is reported through RETURNCODE and RETURNMSG in htParams rather than
            ' by an exception.
            If xmlnode Is Nothing Then
                ApConfigBasic.HashtableAddValue(htParams, "RETURNCODE", ApHydroConfig.EnumReturns.LayerNotFound, False)
                ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "NetworkLayers node for network " & sNetwork & " not found.", False)
                Return Nothing
            End If
            sNetwork = ApConfigBasic.HashtableGetString(htParams, "NetworkName", "")

            ' The layer is chosen from the node's layers by its tag name, using "TagName" as the
            ' tag attribute.
            pApLayer = ApConfigWork.apProgMgr.GetApLayers(xmlnode, "TagName").GetApLayerByTagName("LinearRefLayer")
            ApConfigBasic.HashtableAddValue(htParams, "LinearRefLayer", pApLayer, False)


        Catch ex As Exception
            ' Errors are recorded only in htParams and the log, so no exception reaches the
            ' caller.
            ApConfigBasic.HashtableAddValue(htParams, _ClassName, ex.Message & "," & ex.StackTrace, False)
            ApConfig.Write2Log("getGagesNetwork: " & ex.ToString, False, -1L, True, "", Nothing)
        Finally
            If CBool(_DebugLevel And 1) Then ApConfig.Write2Log(_ClassName, True, t0, True, "", Nothing)
            If CBool(_DebugLevel And 8) Then _
               ApConfigBasic.HashtableAddValue(htParams, _ClassName & "_ds:", ApConfigBasic.GetDSMsg(t0, -1L, 10000000L, "0.00", "s"), False)
        End Try

    End Function

End Class
