' Finds and reshapes hydrologic paths on ArcGIS data. It runs a shortest-path trace between two
' edges of a geometric network, maps the resulting network element IDs back to features, and cuts,
' merges and clips polylines around a point or a least cost path. The methods can be chained:
' GetTracePolylines builds a table of polylines keyed by Long object IDs, splitting the lines that
' touch a start point through SplitPolyline, and MergeLines reads that table in a given ID order.
' GetLine2River separately finds where a least cost path first crosses a river reach and returns
' the path up to that crossing. All methods are Shared and keep no fields of their own, and most
' failures are logged through Write2Log and turned into a partial or sentinel result instead of
' being thrown.
Option Explicit On

Imports ESRI.PRIREFEN.ApFramework.ApConfigBasic
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.NetworkAnalysis
Imports System.Runtime.InteropServices.Marshal
Imports System.Reflection
Imports System.IO

<CLSCompliant(False)>
Public Class ApHydroConfig
    Inherits ApConfig

    ''' <summary>
    ''' based on trace connected in Hydrology extension
    ''' </summary>
    Public Shared Function TraceConnected1(ByVal pGeoNet As IGeometricNetwork, ByVal lUserClassID As Int32, ByVal lEdgeFromOID As Int32, ByVal lEdgeToOID As Int32, ByVal pMap As IMap, FlowMethod As esriFlowMethod, FlowElements As esriFlowElements, ByVal dSnapDist As Double, ByRef pJunctionEIDs As IEnumNetEID, ByRef pEdgeEIDs As IEnumNetEID, ByRef lEIDFrom As Int32, ByVal lEIDTo As Int32, Optional ByRef sMsg As String = "") As Long
        Dim ldbtest As Long
        Dim ldbUserID As Long
        ' Start ticks are passed to Write2Log in the Finally block only when bit 1 of
        ' ProgDebugLevel is set; other calls pass -1 in that position.
        Dim ldt As Long = DateTime.Now.Ticks
        Try
            Dim pNet As INetwork = pGeoNet.Network
            ' One TraceFlowSolver object is used through three interfaces: INetSolver attaches the
            ' network, and ITraceFlowSolverGEN sets the origins and runs FindPath.
            Dim pTraceFL As ITraceFlowSolver = New TraceFlowSolver
            Dim pFlowGEN As ITraceFlowSolverGEN = CType(pTraceFL, ITraceFlowSolverGEN)
            Dim pNetSolver As INetSolver = CType(pTraceFL, INetSolver)
            pNetSolver.SourceNetwork = pNet
            Dim pNetElements As INetElements = CType(pNet, INetElements)
            ' Both object IDs are resolved as edges of the one user class, and the code treats a
            ' non-positive EID as not found, which sends control to the Else branch.
            lEIDFrom = pNetElements.GetEID(lUserClassID, lEdgeFromOID, -1, esriElementType.esriETEdge)
            lEIDTo = pNetElements.GetEID(lUserClassID, lEdgeToOID, -1, esriElementType.esriETEdge)
            If lEIDFrom > 0 And lEIDTo > 0 Then
                ' QueryIDs writes back the user class, user ID and sub ID of the edge element, and
                ' these three values place the flag for the solver.
                pNetElements.QueryIDs(lEIDFrom, esriElementType.esriETEdge, lUserClassID, ldbUserID, ldbtest)
                Dim lEdgeFlag1 As IEdgeFlag = New EdgeFlag
                lEdgeFlag1.UserClassID = lUserClassID
                lEdgeFlag1.UserID = CInt(ldbUserID)
                lEdgeFlag1.UserSubID = CInt(ldbtest)
                lEdgeFlag1.Label = "Edge"

                pNetElements.QueryIDs(lEIDTo, esriElementType.esriETEdge, lUserClassID, ldbUserID, ldbtest)
                Dim lEdgeFlag2 As IEdgeFlag = New EdgeFlag
                lEdgeFlag2.UserClassID = lUserClassID
                lEdgeFlag2.UserID = CInt(ldbUserID)
                lEdgeFlag2.UserSubID = CInt(ldbtest)
                lEdgeFlag2.Label = "Edge"
                ' Two origin flags, one per edge, so that FindPath looks for a path between them.
                Dim bFlags(1) As IEdgeFlag
                bFlags(0) = lEdgeFlag1
                bFlags(1) = lEdgeFlag2
                pFlowGEN.PutEdgeOrigins(bFlags)
            Else
                Write2Log("TraceConnected: No nearby network element is found. From:ToElem=" & lEIDFrom & ":" & lEIDTo, False, -1, True, "", Nothing)
                ' The exception is caught below, so the caller gets -1 and this message in sMsg.
                Throw New Exception("No nearby network element is found.")
            End If
            Dim bFlows(0) As Object
            Dim lE As Int32
            ' Reached only when both EIDs are positive, since the other branch throws.
            If (lEIDFrom > 0 AndAlso lEIDTo > 0) Then
                lE = 1
                ' lE = 1 is the entry count of bFlows passed to FindPath, and esriSPObjFnMinSum
                ' asks for the path with the least summed weight. The junction and edge
                ' enumerations come back through the ByRef parameters.
                pFlowGEN.FindPath(FlowMethod, esriShortestPathObjFn.esriSPObjFnMinSum, pJunctionEIDs, pEdgeEIDs, lE, bFlows)
            End If
            ' The result is the number of network elements on the path: for example, 4 junctions
            ' and 3 edges give 7. An enumeration that is Nothing counts as 0, and any exception
            ' returns -1.
            If Not pJunctionEIDs Is Nothing Then lE = pJunctionEIDs.Count Else lE = 0
            If Not pEdgeEIDs Is Nothing Then lE = lE + pEdgeEIDs.Count
            TraceConnected1 = lE
        Catch ex As Exception
            sMsg = ex.Message
            Write2Log("TraceConnected: " & ex.ToString, False, -1, True, "", Nothing)
            TraceConnected1 = -1
        Finally
            If (ProgDebugLevel And 1) = 1 Then Write2Log("TraceConnected:", False, ldt, True, "", Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Get features from a given feature class, by entities from geometric network
    ''' </summary>
    ''' <param name="pGeoNet">pGeoNet, geomtric network </param>
    ''' <param name="pEnumNetEID">pEnumNetEID, entity enumeration generated for keeping selection of junctions or edges returned by trace algorithm </param>
    ''' <param name="pFeatureClass">feature class to collect features from, either junction or edge feature class</param>
    ''' <param name="bIsJunction">bIsJunction=ture for junction feature class, false for edge feature class</param>
    ''' <returns>Hashtable </returns>
    Public Shared Function GetNetFeatures(ByVal pGeoNet As IGeometricNetwork, ByVal pEnumNetEID As IEnumNetEID, ByVal pFeatureClass As IFeatureClass, ByVal bIsJunction As Boolean) As Hashtable
        Dim htReturn As New Hashtable
        Dim ldbCount, lEID, lFID, lClassID, lTemp As Long
        Dim lFCID As Int32
        Dim pENs As INetElements
        Dim pNetFeatures As INetworkFeature
        Try
            pENs = CType(pGeoNet.Network, INetElements)
            ldbCount = 0
            ' The loop treats an EID of 0 as the end, and no Reset is called, so reading starts
            ' wherever the enumerator currently stands.
            lEID = pEnumNetEID.Next
            lFCID = pFeatureClass.FeatureClassID
            While (lEID <> 0)
                ldbCount += 1
                If (bIsJunction) Then
                    ' The element type has to match what the enumeration holds, and QueryIDs fills
                    ' the class ID and object ID for the EID.
                    pENs.QueryIDs(CInt(lEID), esriElementType.esriETJunction, lClassID, lFID, lTemp)
                Else
                    pENs.QueryIDs(CInt(lEID), esriElementType.esriETEdge, lClassID, lFID, lTemp)
                End If
                ' Elements of other feature classes in the same network are skipped, so the table
                ' holds only features of pFeatureClass, added with their object IDs.
                If lClassID = lFCID Then
                    pNetFeatures = CType(pFeatureClass.GetFeature(CInt(lFID)), INetworkFeature)
                    HashtableAddValue(htReturn, lFID, pNetFeatures, False)
                End If
                lEID = pEnumNetEID.Next
            End While
        Catch ex As Exception
            ' On failure, the features gathered so far are still returned.
            Write2Log("GetNetFeatures:" & ex.ToString, True, -1, True, "", Nothing)
        Finally
            Write2Log("EndD of GetNetFeatures", True, -1, True, "", Nothing)
        End Try
        GetNetFeatures = htReturn
    End Function

    ''' <summary>
    ''' Concatenates the vertices of the polylines in htLines into one new polyline, taking them in
    ''' the order of lOIDS; an empty list gives an empty polyline.
    ''' </summary>
    Public Shared Function MergeLines(ByVal htLines As Hashtable, lOIDS As Generic.List(Of Long)) As IPolyline

        Dim ldbIndex As Long
        Dim iNrLines As Int32
        Dim lID As Int64
        Dim pLine As IPolyline
        Dim pLineZ As IPolyline = Nothing
        Dim pPointCol As IPointCollection
        Dim pPtColFrom As IPointCollection

        Try
            pLineZ = New Polyline
            pPointCol = CType(pLineZ, IPointCollection)
            iNrLines = lOIDS.Count - 1
            For ldbIndex = 0 To iNrLines
                Try
                    ' The lookup key is a boxed Int64, and Hashtable compares boxed values by type
                    ' as well, so entries stored under Int32 keys would not be found;
                    ' GetTracePolylines passes Long OIDs as keys.
                    lID = lOIDS(CInt(ldbIndex))
                    pLine = CType(htLines(lID), IPolyline)
                    pPtColFrom = CType(pLine, IPointCollection)
                    ' AddPointCollection appends this line's vertices after those already
                    ' collected, so the order of lOIDS decides the vertex order of the result. A
                    ' failure for one ID is logged and that line is skipped.
                    pPointCol.AddPointCollection(pPtColFrom)
                Catch ex As Exception
                    Write2Log("MergeLines : " & ex.ToString, False, -1, True, "", Nothing)
                End Try
            Next
            Write2Log("ppointcol count " & pPointCol.PointCount, False, -1, True, "", Nothing)
        Catch ex As Exception
            Write2Log("MergeLines:" & ex.ToString, False, -1, True, "", Nothing)
        End Try


        Return pLineZ

    End Function

    ''' <summary>
    ''' Collects copies of the given features' polylines keyed by object ID. When SplitFirstLine is
    ''' True, each line that touches pPoint, or its buffer, is replaced by the part beyond the
    ''' point.
    ''' </summary>
    Public Shared Function GetTracePolylines(pPoint As IPoint, pFC As IFeatureClass, lOIDs As Generic.List(Of Long), Optional ApplyBuffer As Boolean = False, Optional SplitFirstLine As Boolean = True) As Hashtable
        Dim dBufferDist As Double = 0
        Dim htLineList As New Hashtable
        Dim lOID As Long
        Dim pFeat As IFeature
        Dim pSplitPolygonGeometry As IGeometry
        Dim pLine As IPolyline

        If ApplyBuffer Then
            Try
                For Each lOID In lOIDs
                    Try
                        pFeat = pFC.GetFeature(CInt(lOID))
                        If Not pFeat Is Nothing AndAlso Not pFeat.Shape.IsEmpty Then
                            pLine = CType(pFeat.Shape, IPolyline)
                            ' The buffer radius is 1/80 of the first non-empty line's length, so a
                            ' length of 400 map units gives 5. If no feature yields a shape, the
                            ' radius stays 0.
                            dBufferDist = pLine.Length / 80
                        End If
                        If dBufferDist > 0 Then Exit For
                    Catch ex1 As Exception
                    End Try
                Next
            Catch ex As Exception
                dBufferDist = 0
            End Try
            ' The buffer widens the touch test below, so lines passing near the point are split
            ' and not only those passing exactly through it.
            Dim pTopo As ITopologicalOperator = CType(pPoint, ITopologicalOperator)
            pSplitPolygonGeometry = pTopo.Buffer(dBufferDist)
        Else
            ' Without a buffer the test uses the point itself, so only lines the point lies on
            ' count as touching.
            pSplitPolygonGeometry = pPoint
        End If

        Dim pRelOper As IRelationalOperator
        pRelOper = CType(pSplitPolygonGeometry, IRelationalOperator)
        Dim pLine2 As IPolyline = New Polyline
        For Each lOID In lOIDs
            Try
                pFeat = pFC.GetFeature(CInt(lOID))
                If Not pFeat Is Nothing Then
                    If Not pFeat.Shape.IsEmpty Then
                        ' ShapeCopy gives a geometry separate from the feature's stored shape.
                        pLine = CType(pFeat.ShapeCopy, IPolyline)
                        ' With SplitFirstLine False, every line is stored whole.
                        If Not SplitFirstLine Then
                            HashtableAddValue(htLineList, lOID, pLine, True)
                        Else
                            ' Lines that do not touch the split geometry are stored unchanged.
                            If pRelOper.Disjoint(pLine) Then
                                HashtableAddValue(htLineList, lOID, pLine, True)
                            Else
                                If SplitFirstLine Then
                                    pLine2 = New Polyline
                                    ' SplitPolyline returns the part before the point and appends
                                    ' the part after it to pLine2. Only pLine2 is stored, so each
                                    ' touching line is cut down to the stretch from the point
                                    ' onward, and a fresh polyline is needed each time.
                                    pLine = SplitPolyline(pLine, pPoint, pLine2)
                                Else
                                    pLine2 = pLine
                                End If
                                HashtableAddValue(htLineList, lOID, pLine2, True)
                            End If
                        End If
                    End If
                End If
            Catch ex As Exception
                ' A failing feature is logged and left out of the table; features that are Nothing
                ' or have an empty shape are also left out.
                Write2Log("GetTracePolyline: " & ex.ToString, False, -1, True, "", Nothing)

            End Try

        Next

        Return htLineList

    End Function

    ''' <summary>
    ''' Cuts a polyline at the point on it nearest pPoint. The returned line holds the vertices up
    ''' to the cut, and pLine2 receives the cut point followed by the remaining vertices.
    ''' </summary>
    Public Shared Function SplitPolyline(ByVal pPolyLine As IPolyline, pPoint As IPoint, ByRef pLine2 As IPolyline) As IPolyline
        Dim pLine1 As IPolyline
        Dim i As Int32
        Dim dCur, d, j As Double
        Dim part As Int32
        Dim bRightSide As Boolean
        Dim pPointCol1 As IPointCollection
        Dim pPointCol2 As IPointCollection
        Dim pTmpPointCol As IPointCollection
        Dim pTmpPoint2 As IPoint
        Dim pTmpPoint As IPoint
        Dim bInLine As Boolean

        pLine1 = New Polyline
        Try
            pTmpPoint = New ESRI.ArcGIS.Geometry.Point
            ' With asRatio True, d is the cut point's position as a fraction from 0 to 1 of the
            ' line's length, and pTmpPoint is pPoint snapped onto the line.
            pPolyLine.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPoint, True, pTmpPoint, d, j, bRightSide)
            ' Only the local reference changes, because pPoint is passed ByVal.
            pPoint = pTmpPoint

            pTmpPointCol = CType(pPolyLine, IPointCollection) ' convert polyline to point collection
            ' Points are appended to pLine2, so a caller passing an existing polyline gets the new
            ' points added after its own.
            If pLine2 Is Nothing Then pLine2 = New Polyline
            pPointCol2 = CType(pLine2, IPointCollection)
            pPointCol1 = CType(pLine1, IPointCollection)
            part = pTmpPointCol.PointCount
            bInLine = False
            Dim pCurPoint As IPoint
            pTmpPoint2 = New ESRI.ArcGIS.Geometry.Point
            For i = 0 To part - 1
                Try
                    pCurPoint = pTmpPointCol.Point(i)
                    If Not bInLine Then ' searching for hit point on the line
                        pPolyLine.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pCurPoint, True, pTmpPoint2, dCur, j, bRightSide)
                        ' A vertex exactly at the cut stays in the first part. If d is 1, no
                        ' vertex passes the test, so pLine2 stays empty and the cut point is never
                        ' added.
                        If dCur <= d Then ' pCurPoint lies before the hit point along the line
                            pPointCol1.AddPoint(pCurPoint, Missing.Value, Missing.Value) 'pointcol1 held all points before hit point
                        Else  ' found it 
                            pPointCol1.AddPoint(pPoint, Missing.Value, Missing.Value) ' add point in pointcol1
                            pPointCol2.AddPoint(pPoint, Missing.Value, Missing.Value) ' add point in pointcol2
                            pPointCol2.AddPoint(pCurPoint, Missing.Value, Missing.Value) ' add curpoint in pointcol2
                            ' After the first vertex past the cut no more measuring is done, and
                            ' every later vertex goes to the second part.
                            bInLine = True
                        End If
                    Else ' add the rest of points in pointcol2
                        pPointCol2.AddPoint(pCurPoint, Missing.Value, Missing.Value)
                    End If
                Catch ex As Exception
                    ' A failing vertex is logged and skipped, which leaves it out of whichever
                    ' part it belonged to.
                    Write2Log("SplitPolyline: " & ex.ToString, False, -1, True, "", Nothing)
                End Try
            Next
        Catch ex As Exception
            Write2Log("SplitPolyline: " & ex.ToString, False, -1, True, "", Nothing)
        End Try
        SplitPolyline = pLine1
    End Function

    ''' <summary>
    ''' Get river reaches connected to a least cost path
    ''' </summary>
    ''' <param name="pFCRiver">river layer in feature class</param>
    ''' <param name="pLineCost">polyline of least cost path</param>
    ''' <param name="pPointIntersect">point of intersection between least cost path and river reaches connected</param>
    ''' <param name="dMinDist">distance between original point and connected point, also for comparison</param>
    ''' <param name="iReachCodeFld">GNIS ID or simular field in river polyline</param>
    ''' <param name="sReachCode">GNIS ID or simular id value</param>
    ''' <param name="lEdgeID">objectid of polyline in pFCRiver </param>
    Public Shared Function GetLine2River(ByVal pFCRiver As IFeatureClass, ByVal pLineCost As IPolyline, ByRef pPointIntersect As IPoint, ByRef dMinDist As Double, ByVal iReachCodeFld As Int32, ByRef sReachCode As String, ByRef pPointsIntersect As IPointCollection, Optional ByRef lEdgeID As Int32 = -1) As IPolyline
        Dim pLineRiver As IPolyline
        Dim pFCursor As IFeatureCursor = Nothing
        Dim pFeatureRiver As IFeature
        Dim pPointLeastCost As IPoint = New ESRI.ArcGIS.Geometry.Point
        Dim pPolylineLeast As IPolyline = Nothing
        Dim dblAngle As Double
        Dim dblDistance As Double
        Dim bRight As Boolean
        Dim htReaches As New Hashtable
        Dim lIndex, lCount As Int32

        Dim pPointIntersectTmp As IPoint
        Dim pPointIntersect2 As IPointCollection
        Dim pTopoOpr As ITopologicalOperator
        Dim pPointFlowOut As IPoint = New ESRI.ArcGIS.Geometry.Point
        Dim pPointIntersectTmp1 As IPoint = New ESRI.ArcGIS.Geometry.Point
        Dim ldbTime As Double = DateTime.Now.Ticks
        Dim pSpatialFilter As ISpatialFilter
        Try ' Check where the raingage point is located compare to the least cost line
            pTopoOpr = CType(pLineCost, ITopologicalOperator)
            ' dMinDist is a running minimum in two passes. Because QueryPointAndDistance is called
            ' with asRatio True, its final value is a fraction along pLineCost, not a map
            ' distance.
            dMinDist = System.Double.MaxValue

            pLineCost.QueryFromPoint(pPointFlowOut)
            Dim pGeoDataSet As IGeoDataset = CType(pFCRiver, IGeoDataset)
            pPointFlowOut = CType(GeometryHelper.projectGeo(CType(pPointFlowOut, IGeometry2), pGeoDataSet.SpatialReference, "", ""), IPoint)

            pSpatialFilter = New SpatialFilter
            pSpatialFilter.Geometry = pLineCost
            pSpatialFilter.GeometryField = pFCRiver.ShapeFieldName
            pSpatialFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
            ' Only river reaches that intersect the cost line are candidates.
            pFCursor = pFCRiver.Search(pSpatialFilter, False)
            pFeatureRiver = pFCursor.NextFeature
            pPointIntersectTmp = New ESRI.ArcGIS.Geometry.Point
            lIndex = 2

            Do While Not pFeatureRiver Is Nothing
                Try
                    pLineRiver = CType(pFeatureRiver.Shape, IPolyline)
                    Call pLineRiver.QueryToPoint(pPointIntersectTmp)
                    ' Each candidate is ranked by where its end point projects onto the cost line,
                    ' as a fraction measured from the cost line's start.
                    pLineCost.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPointIntersectTmp, True, pPointLeastCost, dblDistance, dblAngle, bRight)
                    ' A reach whose end point projects onto the very start of the cost line, at
                    ' fraction 0, is skipped.
                    If dblDistance > 0 Then
                        ' A new minimum discards earlier candidates and restarts keys at 1, while
                        ' equal fractions are kept under keys 2, 3 and so on. htReaches therefore
                        ' ends with every reach tied for the smallest positive fraction.
                        If dblDistance < dMinDist Then
                            dMinDist = dblDistance
                            htReaches = New Hashtable
                            lIndex = 2
                            HashtableAddValue(htReaches, 1, pFeatureRiver, True)
                        ElseIf dblDistance = dMinDist Then
                            HashtableAddValue(htReaches, lIndex, pFeatureRiver, True)
                            lIndex += 1
                        End If
                    End If
                Catch ex As Exception
                    Write2Log("GetLine2River:" & ex.ToString, False, -1, True, "", Nothing)
                End Try
                pFeatureRiver = pFCursor.NextFeature
            Loop
            If Not pFCursor Is Nothing Then
                ' The cursor is released here and set to Nothing, so the Finally block does not
                ' release it a second time.
                Call ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If
            ' find line reaches intersected with the least cost line
            dMinDist = System.Double.MaxValue
            For Each pFeatureRiver In htReaches.Values
                Try
                    pLineRiver = CType(pFeatureRiver.Shape, IPolyline)

                    ' A 0-dimension intersection yields the crossing points between the cost line
                    ' and this reach.
                    pPointIntersect2 = CType(pTopoOpr.Intersect(pLineRiver, esriGeometryDimension.esriGeometry0Dimension), IPointCollection)
                    lCount = pPointIntersect2.PointCount
                    If lCount > 0 Then
                        For lIndex = 0 To lCount - 1
                            pPointLeastCost = pPointIntersect2.Point(lIndex)
                            pLineCost.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPointLeastCost, True, pPointIntersectTmp, dblDistance, dblAngle, bRight)
                            ' Among all crossings of all tied reaches, the one nearest the cost
                            ' line's start wins, and the edge ID, reach code and crossing points
                            ' are updated together with it.
                            If dblDistance < dMinDist Then
                                dMinDist = dblDistance
                                pPointIntersect = pPointIntersectTmp
                                lEdgeID = pFeatureRiver.OID
                                ' Set together with lEdgeID, so both refer to the same reach.
                                If iReachCodeFld >= 0 Then sReachCode = "" & pFeatureRiver.Value(iReachCodeFld)
                                ' pPointIntersectTmp1 gets the crossing snapped onto the river
                                ' reach, and it later replaces pPointIntersect.
                                pLineRiver.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPointLeastCost, True, pPointIntersectTmp1, dblDistance, dblAngle, bRight)
                                ' pPointsIntersect receives every crossing of the winning reach,
                                ' not only the chosen one.
                                pPointsIntersect = pPointIntersect2
                            End If
                        Next
                    End If

                Catch ex As Exception
                    Write2Log("GetLine2River: 1 " & ex.ToString, False, -1, True, "", Nothing)
                End Try
            Next

            ' pPointIntersect is ByRef and is assigned only in the loop, so it signals a found
            ' crossing only if the caller passes Nothing.
            If Not pPointIntersect Is Nothing Then ' found least cost line intersected
                pPolylineLeast = New Polyline
                ' Since dMinDist is a fraction, the result is the cost line from its start to the
                ' chosen crossing: for example, 0.25 of a 1000-unit line gives its first 250
                ' units.
                pLineCost.GetSubcurve(0.0#, dMinDist, True, pPolylineLeast)
            End If
            If Not pPointIntersectTmp1 Is Nothing Then
                ' pPointIntersectTmp1 starts as an empty point, so this check leaves
                ' pPointIntersect unchanged when no crossing was found.
                If Not pPointIntersectTmp1.IsEmpty Then pPointIntersect = pPointIntersectTmp1
            End If

        Catch ex As Exception
            Write2Log("GetLine2River: 3" + ex.ToString, False, -1, True, "", Nothing)
        Finally
            If Not pFCursor Is Nothing Then
                Call ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If
            If (ProgDebugLevel And 1) = 1 Then Write2Log("doRaindropTrace: ", True, ldbTime, True, "", Nothing)
        End Try
        ' Nothing is returned when no crossing was found.
        Return pPolylineLeast
    End Function

End Class
