' Picks an outlet junction for an area feature by finding geometric-network junctions inside the
' area or in a band around its boundary, tracing up- and downstream from each, and measuring how
' much of the traced edge geometry lies inside the area. OutletByIntersect keeps the junctions
' that pass the chosen length test and ranks them by in-area upstream length minus downstream
' length. It breaks exact ties by the value NetworkHelper.CalcDSLength returns, or by distance to
' the area boundary, and then reads an ID field from the winner. LineLengthsInArea supplies the
' clipped lengths used in that ranking. getFeatureIDUnderPoint is a separate lookup of a field
' value on the first feature under a point.
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.NetworkAnalysis
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.SpatialAnalyst

Partial Public Class GDBHelper
    ''' <summary>
    ''' Returns 1 and sets lOutletID from field lngJIDFld when an outlet is found. Returns -1 when
    ''' no junction is found, none passes the length test, or the tie-break and length checks give
    ''' zero. Returns -2 and sets lBadJOID to the winner's OID when its ID field is null. An
    ''' exception leaves the return value at its default of 0. Messages gathered in strJ are always
    ''' appended to sMsg in Finally.
    ''' </summary>
    Public Shared Function OutletByIntersect(ByRef lOutletID As Long, ByVal pAFeature As IFeature, ByVal pJunctionLayer As IFeatureLayer, ByVal lngJIDFld As Long, ByVal dBufferDist As Double, Optional ByVal bReqUp As Boolean = True, Optional ByVal bReqLengths As Boolean = True, Optional ByVal bOutletNearBoundary As Boolean = True, Optional ByVal bOutletWithinArea As Boolean = False, Optional ByRef lBadJOID As Long = 0, Optional ByRef sMsg As String = "") As Long
        Dim sstep As String
        Dim sProc As String
        Dim pJFeature As IFeature = Nothing
        Dim pFCursor As IFeatureCursor = Nothing
        Dim geonetwork_pFCursor As IFeatureCursor = Nothing

        Dim bLocationError As Boolean = False
        Dim gaugeinfo As GDBHelper.OutletInfo
        Dim svOutletInfo As String
        Dim j, sortorder As Long
        Dim jMin As Integer
        Dim jCollection As Collection
        Dim MsgEach, ErrorMsg As String
        Dim cntJ As Integer
        Dim iOutletEID, jEID As Long
        Dim pNetElements As INetElements
        Dim eID As Long
        Dim UOpFlag As esriFlowElements
        Dim pNEnumEID As IEnumNetEID = Nothing
        Dim pJEnumEID As IEnumNetEID
        Dim pPolyline As IPolyline
        Dim pGeometryBag As IGeometryCollection
        Dim pGeometryColl As IGeometryCollection
        Dim pTraceFlowSolver As ITraceFlowSolver
        Dim pGeometryBag2 As IGeometryCollection
        Dim ppoints() As Double
        Dim feature As IFeature
        Dim geo As IGeometry
        Dim bUSpComp As Boolean
        Dim bDSpComp As Boolean
        Dim dComparison As Double
        Dim bResult As Boolean
        Dim jOID As Object
        Dim supUpLen, supDwLen, bestUpLen As Double
        Dim bArea As IPolygon
        Dim pArea As IGeometry
        Dim inputArea As IGeometry
        Dim distFromBoundary As Double, minDistFromBoundary As Double
        Dim sideOfLine As Integer
        Dim pnt As IPoint
        Dim pSFilter As ISpatialFilter
        Dim pGeometryBag3 As Collection
        Dim jCollection_IDs As Collection
        Dim pTopo As ITopologicalOperator
        Dim dIfPnt As IGeometry
        Dim pSFilterNearArea As ISpatialFilter
        Dim nr As Integer
        Dim nc As Integer
        Dim msgTitle As String
        Dim str As String
        Dim lngJunctionClassID As Long
        Dim dSumUpDownStreamLine As Double
        Dim strJ As String
        Dim dDSLength As Double
        Dim bDSFlag As Boolean

        Try
            strJ = ""
            sstep = "obi 1"
            lngJunctionClassID = pJunctionLayer.FeatureClass.FeatureClassID
            ' Builds the search area. With bOutletNearBoundary it is the polygon outline buffered
            ' by dBufferDist. Adding bOutletWithinArea clips that buffer back to the polygon, so a
            ' distance of 10 leaves only the 10-unit band just inside the edge. Otherwise the
            ' whole polygon is used.
            pTopo = pAFeature.ShapeCopy
            If bOutletNearBoundary Then
                pTopo = pTopo.Boundary
                pArea = pTopo.Buffer(dBufferDist)
                If bOutletWithinArea Then
                    pTopo = pArea
                    pArea = pTopo.Intersect(pAFeature.ShapeCopy, esriGeometryDimension.esriGeometry2Dimension)
                End If
            Else
                pArea = pAFeature.ShapeCopy
            End If

            pSFilterNearArea = New SpatialFilter
            pSFilterNearArea.Geometry = pArea
            pSFilterNearArea.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
            pFCursor = pJunctionLayer.Search(pSFilterNearArea, False)
            ' cntJ is counted apart from the cursor because it sizes the candidate array. It is
            ' then decremented for each rejected junction, so after the loop it equals the number
            ' of stored rows.
            cntJ = pJunctionLayer.FeatureClass.FeatureCount(pSFilterNearArea)
            pJFeature = pFCursor.NextFeature
            Dim pJFlag(0) As IJunctionFlag
            sstep = "obi 2"
            'check if cntJ=0 (no junctions found within area)
            If cntJ = 0 Then
                If bOutletNearBoundary Then
                    str = "No junction found on buffered boundary for area feature " & pAFeature.OID & "."
                Else
                    str = "No junction found within area feature " & pAFeature.OID & "."
                End If
                If strJ = "" Then
                    strJ = str
                Else
                    strJ = strJ & vbCrLf & str
                End If
                If pFCursor IsNot Nothing Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCursor)
                    pFCursor = Nothing
                End If
                OutletByIntersect = -1
                Exit Function
            End If
            sstep = "obi 3"
            ' pGeometryBag3 holds, keyed by the EID as a string, every network edge that
            ' intersects the area polygon itself (not the buffered search area); traced edges
            ' outside this set are ignored.
            pGeometryBag3 = New Collection
            pSFilter = New SpatialFilter
            pSFilter.Geometry = pAFeature.ShapeCopy
            pSFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects

            Dim pGeometricNetwork As IGeometricNetwork
            Dim pEnumNetEID As IEnumNetEID
            Dim pNetwork As INetwork
            Dim lngVal(), k As Long
            Dim outFeatureClasses As IFeatureClassContainer
            ' The network is taken from the first junction found, so the junction layer's features
            ' must be network features; otherwise CType raises, the Catch runs and the result is
            ' 0.
            pGeometricNetwork = CType(pJFeature, INetworkFeature).GeometricNetwork
            Dim geonetwork_pFC As IFeatureClass
            Dim geonetwork_pFeature As IFeature

            outFeatureClasses = pGeometricNetwork
            ' Only simple and complex edge classes contribute EIDs; junction classes in the
            ' network are skipped.
            For j = 0 To outFeatureClasses.ClassCount - 1
                geonetwork_pFC = outFeatureClasses.Class(j)
                If geonetwork_pFC.FeatureType = esriFeatureType.esriFTComplexEdge Or geonetwork_pFC.FeatureType = esriFeatureType.esriFTSimpleEdge Then
                    geonetwork_pFCursor = geonetwork_pFC.Search(pSFilter, False)
                    geonetwork_pFeature = geonetwork_pFCursor.NextFeature
                    Do Until geonetwork_pFeature Is Nothing
                        pNetwork = pGeometricNetwork.Network
                        pEnumNetEID = NetworkHelper.GetFeatureEIDs(geonetwork_pFeature, esriElementType.esriETEdge, pNetwork, ErrorMsg)
                        For k = 1 To pEnumNetEID.Count
                            eID = pEnumNetEID.Next
                            pGeometryBag3.Add(eID, CStr(eID))
                        Next
                        geonetwork_pFeature = geonetwork_pFCursor.NextFeature
                    Loop
                    If geonetwork_pFCursor IsNot Nothing Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(geonetwork_pFCursor)
                        geonetwork_pFCursor = Nothing
                    End If
                End If
            Next

            ' Each row of jOID_supUpLenNDnLen holds the junction OID in column 0, the in-area
            ' upstream length in column 1 and the downstream length in column 2; jCnt is the next
            ' free row.
            Dim jOID_supUpLen(cntJ - 1) As Long
            Dim jOID_supUpLenNDnLen(cntJ - 1, 2) As Double
            Dim jCnt As Integer = 0
            sstep = "obi 4"
            Do Until pJFeature Is Nothing
                supUpLen = 0
                supDwLen = 0

                'This loop takes all junctions that intersect the area.
                'It traces both up and downstream on the network and computes the upstream and downstream lengths within the area.
                'These lengths are stored in an array.

                sstep = "obi 5"
                ' A junction whose EID is not on the network is mapped to one that is; a result of
                ' 0 means it lies on no edge, so it is dropped with a message.
                iOutletEID = NetworkHelper.GetFeatureEID(pJFeature, esriElementType.esriETJunction)
                If Not NetworkHelper.JEIDisOnNetwork(iOutletEID, pGeometricNetwork) Then iOutletEID = NetworkHelper.FindJEIDOnNetwork(iOutletEID, pGeometricNetwork)
                If iOutletEID = 0 Then
                    cntJ = cntJ - 1
                    If strJ = "" Then
                        strJ = "Junction with OID=" & pJFeature.OID & " intersecting area with OID=" & pAFeature.OID & " is not located on a HydroEdge feature."
                    Else
                        strJ = strJ & vbCrLf & "Junction with OID=" & pJFeature.OID & " intersecting area with OID=" & pAFeature.OID & " is not located on a HydroEdge feature."
                    End If
                    GoTo NextJunc
                End If

                ' The one-element flag array is reused, so each trace starts from the current
                ' junction alone.
                pJFlag(0) = NetworkHelper.MakeJFlag(iOutletEID, pGeometricNetwork)
                sstep = "obi 6"
                pTraceFlowSolver = NetworkHelper.CoreTraceSetup(pGeometricNetwork, pJFlag, 1, False, Nothing)
                If pTraceFlowSolver Is Nothing Then
                    Err.Description = "Trace Flow Solver not Initiated"
                    Err.Number = 1002
                    Err.Raise(Err.Number, , Err.Description)
                End If
                sstep = "obi 7"
                Dim pGeometryColl1 As IGeometryCollection
                pGeometryColl1 = New GeometryBag
                ' FindFlowElements fills the junction EIDs into pNEnumEID and the edge EIDs into
                ' pJEnumEID; only the edges are measured, and only those also found in
                ' pGeometryBag3.
                pTraceFlowSolver.FindFlowElements(esriFlowMethod.esriFMUpstream, esriFlowElements.esriFEJunctionsAndEdges, pNEnumEID, pJEnumEID)
                Dim juEID, jdEID, jSubID As Long
                sstep = "obi 8"
                If pJEnumEID.Count > 0 Then
                    sstep = "Line 9: Area OID: " & pAFeature.OID & "  Junction OID: " & pJFeature.OID
                    pNetElements = pGeometricNetwork.Network 'initialize net elements
                    For j = 1 To pJEnumEID.Count 'loop through the edges upstream
                        eID = pJEnumEID.Next
                        If KeyInCollection(pGeometryBag3, CStr(eID)) Then
                            pNetElements.QueryIDs(eID, esriElementType.esriETEdge, juEID, jdEID, jSubID)
                            pGeometryColl1.AddGeometry(NetworkHelper.EIDGeometry(eID, pGeometricNetwork))
                        End If
                    Next
                    sstep = "obi 16"
                    ' supUpLen is the total length of those upstream edges clipped to the area
                    ' polygon.
                    supUpLen = LineLengthsInArea(pGeometryColl1, pAFeature)
                    sstep = "obi 17"
                End If
                sstep = "obi 18"
                Dim pGeometryColl2 As IGeometryCollection
                pGeometryColl2 = New GeometryBag
                ' Same measure downstream, reusing the solver and flag set up for this junction.
                pTraceFlowSolver.FindFlowElements(esriFlowMethod.esriFMDownstream, esriFlowElements.esriFEJunctionsAndEdges, pNEnumEID, pJEnumEID)
                Dim dcnt As Integer
                dcnt = pJEnumEID.Count
                sstep = "obi 19"
                If dcnt > 0 Then
                    sstep = "Line 20: Area OID: " & pAFeature.OID & "  Junction OID: " & pJFeature.OID
                    For j = 1 To pJEnumEID.Count
                        eID = pJEnumEID.Next
                        If KeyInCollection(pGeometryBag3, CStr(eID)) Then
                            pGeometryColl2.AddGeometry(NetworkHelper.EIDGeometry(eID, pGeometricNetwork))
                        End If
                    Next
                    sstep = "obi 26"
                    supDwLen = LineLengthsInArea(pGeometryColl2, pAFeature)
                    sstep = "obi 27"
                End If
                ' Acceptance tests. bReqUp keeps a junction only when upstream strictly exceeds
                ' downstream, so 120 up and 120 down is rejected. bReqLengths, which is used only
                ' when bReqUp is off, keeps any junction with some in-area length. With both off
                ' every junction is kept.
                If bReqUp Then 'look at only points with lots of upstream line
                    If supUpLen > supDwLen Then 'require upstream len > downstream len
                        jOID_supUpLenNDnLen(jCnt, 0) = pJFeature.OID
                        jOID_supUpLenNDnLen(jCnt, 1) = supUpLen
                        jOID_supUpLenNDnLen(jCnt, 2) = supDwLen
                        jCnt = jCnt + 1
                    Else
                        cntJ = cntJ - 1
                        GoTo NextJunc
                    End If

                ElseIf bReqLengths Then
                    If supUpLen + supDwLen > 0 Then
                        jOID_supUpLenNDnLen(jCnt, 0) = pJFeature.OID
                        jOID_supUpLenNDnLen(jCnt, 1) = supUpLen
                        jOID_supUpLenNDnLen(jCnt, 2) = supDwLen
                        jCnt = jCnt + 1
                    Else
                        cntJ = cntJ - 1
                        GoTo NextJunc
                    End If
                Else 'Doesn't matter where the outlet is
                    jOID_supUpLenNDnLen(jCnt, 0) = pJFeature.OID
                    jOID_supUpLenNDnLen(jCnt, 1) = supUpLen
                    jOID_supUpLenNDnLen(jCnt, 2) = supDwLen
                    jCnt = jCnt + 1
                    GoTo NextJunc
                End If
' Every path in the loop body, kept or rejected, arrives here to advance the cursor.
NextJunc:

                pJFeature = pFCursor.NextFeature
            Loop

            If pFCursor IsNot Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If
            sstep = "obi 33"
            dSumUpDownStreamLine = 0
            ' Picks the row with the largest upstream minus downstream value, using exact Double
            ' equality for ties. Example: A(50,10)=40, then B(70,30)=40 starts a tie and makes
            ' jCollection {A,B}; then C(90,20)=70 clears bResult and C wins alone.
            ' dSumUpDownStreamLine keeps the largest up+down of rows that led or tied, here 60,
            ' 100, then 110.
            If cntJ > 0 Then
                bResult = False
                gaugeinfo.OIDValue = CLng(jOID_supUpLenNDnLen(0, 0))
                gaugeinfo.UpLength = jOID_supUpLenNDnLen(0, 1)
                gaugeinfo.DownLength = jOID_supUpLenNDnLen(0, 2)
                dSumUpDownStreamLine = gaugeinfo.UpLength + gaugeinfo.DownLength
                dComparison = gaugeinfo.UpLength - gaugeinfo.DownLength
                ' jMin remembers the current leader's OID so it can be the first member when a tie
                ' begins.
                jMin = gaugeinfo.OIDValue

                For j = 1 To cntJ - 1
                    sstep = "obi 36"
                    If dComparison < (jOID_supUpLenNDnLen(j, 1) - jOID_supUpLenNDnLen(j, 2)) Then
                        gaugeinfo.OIDValue = CLng(jOID_supUpLenNDnLen(j, 0))
                        sstep = "obi 37"
                        gaugeinfo.UpLength = jOID_supUpLenNDnLen(j, 1)
                        gaugeinfo.DownLength = jOID_supUpLenNDnLen(j, 2)
                        If dSumUpDownStreamLine < gaugeinfo.UpLength + gaugeinfo.DownLength Then dSumUpDownStreamLine = gaugeinfo.UpLength + gaugeinfo.DownLength
                        sstep = "obi 38"
                        dComparison = gaugeinfo.UpLength - gaugeinfo.DownLength
                        jMin = gaugeinfo.OIDValue
                        bResult = False
                    ElseIf dComparison = (jOID_supUpLenNDnLen(j, 1) - jOID_supUpLenNDnLen(j, 2)) Then
                        If Not bResult Then
                            jCollection = New Collection
                            jCollection.Add(jMin)
                        End If
                        bResult = True
                        gaugeinfo.OIDValue = CLng(jOID_supUpLenNDnLen(j, 0))
                        gaugeinfo.UpLength = jOID_supUpLenNDnLen(j, 1)
                        gaugeinfo.DownLength = jOID_supUpLenNDnLen(j, 2)
                        jCollection.Add(gaugeinfo.OIDValue)
                        If dSumUpDownStreamLine < gaugeinfo.UpLength + gaugeinfo.DownLength Then dSumUpDownStreamLine = gaugeinfo.UpLength + gaugeinfo.DownLength
                    End If
                Next
                ' gaugeinfo now describes the leader, or the last tied row when bResult is set.
                pJFeature = pJunctionLayer.FeatureClass.GetFeature(gaugeinfo.OIDValue)
                iOutletEID = NetworkHelper.GetFeatureEID(pJFeature, esriElementType.esriETJunction)
                sstep = "obi 39"
                'cycle through features of the same length to find the best outlet.
                If bResult Then
                    'Check distance downstream if several junctions have the same upstream and downstream lengths.
                    If dSumUpDownStreamLine > 0 Then
                        bestUpLen = 0
                        gaugeinfo.OIDValue = pJFeature.OID
                        For Each jOID In jCollection
                            'pick the junction farthest downstream
                            pJFeature = pJunctionLayer.FeatureClass.GetFeature(CInt(jOID))
                            iOutletEID = NetworkHelper.GetFeatureEID(pJFeature, esriElementType.esriETJunction)

                            If Not NetworkHelper.JEIDisOnNetwork(iOutletEID, pGeometricNetwork) Then
                                iOutletEID = NetworkHelper.FindJEIDOnNetwork(iOutletEID, pGeometricNetwork)
                            End If
                            If iOutletEID = 0 Then
                                Err.Description = "Could not find junction EID on network"
                                Err.Number = 1003
                                Err.Raise(Err.Number, , Err.Description)
                            End If
                            dDSLength = 0
                            bDSFlag = False
                            dComparison = NetworkHelper.CalcDSLength(iOutletEID, pGeometricNetwork, 2, False, Nothing, dDSLength, bDSFlag)
                            If dComparison > bestUpLen Then
                                gaugeinfo.OIDValue = pJFeature.OID
                                bestUpLen = dComparison
                            End If
                        Next
                        ' UpLength here is from the last tied row; when it and every downstream
                        ' result are zero, no outlet is reported.
                        If gaugeinfo.UpLength = 0 And bestUpLen = 0 Then
                            OutletByIntersect = -1
                            Exit Function
                        End If
                    Else
                        'pick the junction closest to the area boundary
                        minDistFromBoundary = Double.MaxValue
                        bArea = pAFeature.ShapeCopy
                        For Each jOID In jCollection
                            pJFeature = pJunctionLayer.FeatureClass.GetFeature(CInt(jOID))
                            iOutletEID = NetworkHelper.GetFeatureEID(pJFeature, esriElementType.esriETJunction)

                            If Not NetworkHelper.JEIDisOnNetwork(iOutletEID, pGeometricNetwork) Then
                                iOutletEID = NetworkHelper.FindJEIDOnNetwork(iOutletEID, pGeometricNetwork)
                            End If
                            If iOutletEID = 0 Then
                                Err.Description = "Could not find junction EID on network"
                                Err.Number = 1003
                                Err.Raise(Err.Number, , Err.Description)
                            End If

                            pnt = New Point
                            bArea.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pJFeature.ShapeCopy, False, pnt, dComparison, distFromBoundary, bResult)
                            If distFromBoundary < minDistFromBoundary Then
                                gaugeinfo.OIDValue = pJFeature.OID
                                minDistFromBoundary = distFromBoundary
                            End If
                        Next

                    End If

                    ' When the chosen junction's EID is not on the network and a substitute is
                    ' found in the same junction class with a non-null ID, that ID is used.
                    ' Otherwise the chosen feature's own field decides between 1 and -2.
                    pJFeature = pJunctionLayer.FeatureClass.GetFeature(gaugeinfo.OIDValue)
                    iOutletEID = NetworkHelper.GetFeatureEID(pJFeature, esriElementType.esriETJunction)
                    If Not NetworkHelper.JEIDisOnNetwork(iOutletEID, pGeometricNetwork) Then
                        iOutletEID = NetworkHelper.FindJEIDOnNetwork(iOutletEID, pGeometricNetwork)
                        If iOutletEID <> 0 Then
                            feature = NetworkHelper.GetFeatureFromEID(iOutletEID, esriElementType.esriETJunction, pGeometricNetwork)
                            If feature.Class.ObjectClassID = lngJunctionClassID Then
                                If Not IsDBNull(feature.Value(lngJIDFld)) Then
                                    lOutletID = feature.Value(lngJIDFld)
                                    OutletByIntersect = 1
                                    Exit Function
                                End If
                            End If
                        End If
                    End If
                    If Not IsDBNull(pJFeature.Value(lngJIDFld)) Then
                        lOutletID = pJFeature.Value(lngJIDFld)
                        OutletByIntersect = 1
                        Exit Function
                    Else
                        OutletByIntersect = -2
                        lBadJOID = pJFeature.OID
                        Exit Function
                    End If
                End If

                ' Same resolution when there was no tie; jEID falls back to the original EID when
                ' no on-network substitute exists.
                If Not NetworkHelper.JEIDisOnNetwork(iOutletEID, pGeometricNetwork) Then
                    jEID = NetworkHelper.FindJEIDOnNetwork(iOutletEID, pGeometricNetwork)
                    If jEID = 0 Then jEID = iOutletEID
                Else
                    jEID = iOutletEID
                End If
                Dim bUpLineInComp As Boolean

                ' A winner with no upstream line inside the area is still rejected with -1 when
                ' CalcDSLength also returns 0.
                bUpLineInComp = (gaugeinfo.UpLength = 0)
                dDSLength = 0
                bDSFlag = False
                If bUpLineInComp And NetworkHelper.CalcDSLength(jEID, pGeometricNetwork, 2, False, Nothing, dDSLength, bDSFlag) = 0 Then
                    OutletByIntersect = -1
                    Exit Function
                End If

                If jEID <> iOutletEID Then
                    feature = NetworkHelper.GetFeatureFromEID(jEID, esriElementType.esriETJunction, pGeometricNetwork)

                    If feature.Class.ObjectClassID = lngJunctionClassID Then
                        If Not IsDBNull(feature.Value(lngJIDFld)) Then
                            lOutletID = feature.Value(lngJIDFld)
                            OutletByIntersect = 1
                            Exit Function
                        End If
                    End If
                End If
                If Not IsDBNull(pJFeature.Value(lngJIDFld)) Then
                    lOutletID = pJFeature.Value(lngJIDFld)
                    OutletByIntersect = 1
                    Exit Function
                Else
                    OutletByIntersect = -2
                    lBadJOID = pJFeature.OID
                    Exit Function
                End If

            Else
                OutletByIntersect = -1
                Exit Function
            End If

        Catch ex As Exception
            ' The step marker in sstep is added to strJ only when Err.Number equals -2147215602,
            ' which helps place the failure within the steps above.
            If sMsg = "" Then sMsg = ex.Message Else sMsg = sMsg & vbCrLf & ex.Message
            If Err.Number <> -2147220968 Then
                If Err.Number = -2147215602 Then
                    If strJ = "" Then
                        strJ = sstep & " : " & Err.Description
                    Else
                        strJ = strJ & vbCrLf & sstep & " : " & Err.Description
                    End If
                End If
            End If
        Finally
            ' Runs on every exit, including the early Exit Function paths, so off-network and
            ' not-found messages reach the caller.
            If strJ <> "" Then
                If sMsg = "" Then
                    sMsg = strJ
                Else
                    sMsg = sMsg & vbCrLf & strJ
                End If
            End If
        End Try
        ' Every normal path leaves through Exit Function, so this is reached only after the Catch.
        ' It releases a cursor still open when the exception interrupted a loop.
        If Not pFCursor Is Nothing Then
            System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCursor)
            pFCursor = Nothing
        End If
        If Not geonetwork_pFCursor Is Nothing Then
            System.Runtime.InteropServices.Marshal.ReleaseComObject(geonetwork_pFCursor)
            geonetwork_pFCursor = Nothing
        End If
    End Function
    ''' <summary>
    ''' Sums, for each geometry in the bag, the length of its one-dimensional intersection with the
    ''' area polygon. Example: edges 100 and 50 long with 60 and 50 inside give 110, and an empty
    ''' bag gives 0. An exception stops the loop and returns the sum so far, because the total
    ''' accumulates in the function value.
    ''' </summary>
    Public Shared Function LineLengthsInArea(ByVal pLineGeoBag As IGeometryCollection, ByVal pAreaFeature As IFeature) As Double
        Dim i As Long
        Dim pPolyline As IPolyline
        Dim pPolyGon As IPolygon
        Dim dArea As IPolygon
        Dim pSPGeo As IGeometry
        Dim pTopoOperator As ITopologicalOperator2
        Try
            LineLengthsInArea = 0
            Dim boundaryArea As IGeometry
            boundaryArea = pAreaFeature.ShapeCopy
            pTopoOperator = boundaryArea
            ' Simplify works in place on the shape copy. If it throws,
            ' GeometryHelper.SimplifyGeometry replaces the area geometry instead.
            Try
                pTopoOperator.IsKnownSimple = False
                pTopoOperator.Simplify()
            Catch ex As Exception
                boundaryArea = GeometryHelper.SimplifyGeometry(boundaryArea, 100)
            End Try
            For i = 0 To pLineGeoBag.GeometryCount - 1
                pSPGeo = pLineGeoBag.Geometry(i)
                pTopoOperator = pSPGeo
                ' A line that cannot be simplified is intersected as it stands rather than being
                ' skipped.
                Try
                    pTopoOperator.IsKnownSimple = False
                    pTopoOperator.Simplify()
                Catch ex As Exception
                    pTopoOperator = pSPGeo
                End Try
                pPolyline = pTopoOperator.Intersect(boundaryArea, esriGeometryDimension.esriGeometry1Dimension)
                LineLengthsInArea = LineLengthsInArea + pPolyline.Length

            Next
        Catch ex As Exception
        End Try

    End Function
    ''' <summary>
    ''' Returns the field at intFieldIndex, as a string, from the first feature of fc that
    ''' intersects the point. Returns "" when no feature matches or on any error; a null field fails
    ''' the String conversion and takes the Catch path.
    ''' </summary>
    Public Shared Function getFeatureIDUnderPoint(ByVal pPoint As IPoint, ByVal fc As IFeatureClass, ByVal intFieldIndex As Integer) As String
        Dim pFCursor As IFeatureCursor
        Dim pFeature As IFeature
        Dim pSFilter As ISpatialFilter
        Dim lngEID As Long
        Dim lngStart As Long = Date.Now.Ticks
        Dim p As IPoint
        Try
            ' Only X and Y are copied into a fresh point, which becomes the filter geometry.
            p = New Point
            p.X = pPoint.X
            p.Y = pPoint.Y
            pSFilter = New SpatialFilter
            pSFilter.Geometry = p
            pSFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
            pSFilter.GeometryField = fc.ShapeFieldName
            pFCursor = fc.Search(pSFilter, False)
            pFeature = pFCursor.NextFeature
            If pFeature Is Nothing Then
                getFeatureIDUnderPoint = ""
            Else

                getFeatureIDUnderPoint = pFeature.Value(intFieldIndex)
            End If
        Catch ex As Exception
            getFeatureIDUnderPoint = ""
            ' lngStart lets the log entry carry the elapsed time since entry.
            ApConfig.Write2Log("getFeatureIDUnderPoint: " & ex.ToString, True, lngStart, True, "", Nothing)
        Finally

            ' The filter, cursor, point copy and found feature are all released here whether or
            ' not the search succeeded.
            If Not pSFilter Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pSFilter)
                pSFilter = Nothing
            End If
            If Not pFCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If
            If Not p Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(p)
                p = Nothing
            End If
            If Not pFeature Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeature)
                pFeature = Nothing
            End If
            ' The timing entry is written only when bit 1 of ApConfigBasic.WebDebug is set.
            If (ApConfigBasic.WebDebug And 1) = 1 Then ApConfig.Write2Log("getHucIndex execution time", False, lngStart, True, "", Nothing)
        End Try
    End Function

End Class
