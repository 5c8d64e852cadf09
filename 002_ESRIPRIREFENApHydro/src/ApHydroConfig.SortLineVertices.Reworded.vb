' Finds the line feature nearest a point, removes small parts from multipart polygons, and joins
' an ordered chain of polylines into one path from a start point to an end point.
' GetLinearReference buffers the point and scans the features that intersect the buffer. It keeps
' the closest one and returns that feature, with the snapped point and the offset passed back
' through its arguments. polygonCleanUpWithThreshold edits the polygon it is given by dropping
' parts below an area threshold. SortLineVertices walks the line IDs in list order, works out each
' line's direction from how it touches its neighbour, appends its vertices to one growing polyline
' and records each line's oriented piece in an output table. All three catch exceptions and log
' them through ApConfig.Write2Log instead of rethrowing, so callers receive whatever was built
' before the failure.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

<CLSCompliant(False)>
Partial Public Class ApHydroConfig
    Inherits ApConfig
#Region "Public Shared Functions"
    ''' <summary>
    ''' Returns the feature of fcLine nearest to pPoint within nSearchDist, or Nothing when no
    ''' feature intersects the search area. On a match, dAway holds the distance from the point to
    ''' the nearest location on that feature and pClosestPoint holds that location. When nothing is
    ''' found, both keep the values the caller passed in.
    ''' </summary>
    Public Shared Function GetLinearReference(pPoint As IPoint, fcLine As IFeatureClass, nSearchDist As Double, ByRef dAway As Double, ByRef pClosestPoint As IPoint) As IFeature
        Dim pTopoOp As ITopologicalOperator
        Dim pPointTemp As IPoint
        Dim pSearchCircle As IGeometry
        Dim pSpatialFilter As ISpatialFilter
        Dim pCrv As ICurve
        Dim pFtrCursor As IFeatureCursor
        Dim pClosestFeature As IFeature
        Dim pPointTemp2 As IPoint
        Dim pFeature As IFeature
        Dim dAlong As Double
        Dim dClosestDistAway As Double
        Dim bRightSide As Boolean
        ' Start time in ticks, passed to the debug Write2Log calls below.
        Dim lT1 As Long = Date.Now.Ticks

        Try
            ' The buffer is built on a fresh point that carries only pPoint's X and Y, not on
            ' pPoint itself.
            pPointTemp = New Point
            pPointTemp.X = pPoint.X
            pPointTemp.Y = pPoint.Y
            pTopoOp = pPointTemp
            ' The buffer of radius nSearchDist around the point is the search area; a feature is a
            ' candidate only if it intersects it.
            pSearchCircle = pTopoOp.Buffer(nSearchDist)

            pSpatialFilter = New SpatialFilter
            With pSpatialFilter
                .Geometry = pSearchCircle
                .GeometryField = fcLine.ShapeFieldName
                .SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
            End With
            ' Starting at Double.MaxValue makes the first candidate always become the current
            ' closest.
            dClosestDistAway = Double.MaxValue

            ' A non-recycling cursor (False) returns a separate object for each feature, so the
            ' kept pClosestFeature stays valid after the cursor moves on.
            pFtrCursor = fcLine.Search(pSpatialFilter, False)
            'for each things inside 
            If (ApFramework.ApConfigBasic.WebDebug And 1) = 1 Then ApConfig.Write2Log("GetLinearReference before next feature: ", False, lT1, True, "", Nothing)
            pFeature = pFtrCursor.NextFeature
            If (ApFramework.ApConfigBasic.WebDebug And 1) = 1 Then ApConfig.Write2Log("GetLinearReference after next feature: ", False, lT1, True, "", Nothing)
            While Not pFeature Is Nothing
                pCrv = pFeature.Shape
                pPointTemp2 = New Point
                ' Projects the original pPoint onto the curve without extending its ends. dAway is
                ' overwritten with this feature's distance on every pass and only receives the
                ' best value after the loop.
                pCrv.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPoint, False, pPointTemp2, dAlong, dAway, bRightSide)
                ' The strict less-than keeps the first of several equally close features.
                If dAway < dClosestDistAway Then
                    dClosestDistAway = dAway
                    pClosestFeature = pFeature
                    pClosestPoint = pPointTemp2
                    'if the closest reach is found then out of while loop
                    If dClosestDistAway = 0 Then
                        ' A distance of zero means the point lies on this line, so no later
                        ' feature can be closer.
                        Exit While
                    End If
                End If
                pFeature = pFtrCursor.NextFeature
            End While
            ' Needed because dAway holds the last scanned feature's distance, not the best one's.
            ' When no feature was found, dAway is left as it came in.
            If Not pClosestFeature Is Nothing Then dAway = dClosestDistAway
        Catch ex As Exception
            ApConfig.Write2Log("GetLinearReference: " + ex.ToString, True, -1, True, "", Nothing)
        Finally
            ' The cursor, filter and helper geometries are released explicitly in Finally, so this
            ' runs whether or not the search failed.
            If Not pFtrCursor Is Nothing Then Runtime.InteropServices.Marshal.ReleaseComObject(pFtrCursor) : pFtrCursor = Nothing
            If Not pSpatialFilter Is Nothing Then Runtime.InteropServices.Marshal.ReleaseComObject(pSpatialFilter) : pSpatialFilter = Nothing
            If Not pPointTemp Is Nothing Then Runtime.InteropServices.Marshal.ReleaseComObject(pPointTemp) : pPointTemp = Nothing
            If Not pTopoOp Is Nothing Then Runtime.InteropServices.Marshal.ReleaseComObject(pTopoOp) : pTopoOp = Nothing
            If Not pSearchCircle Is Nothing Then Runtime.InteropServices.Marshal.ReleaseComObject(pSearchCircle) : pSearchCircle = Nothing
            If Not pCrv Is Nothing Then Runtime.InteropServices.Marshal.ReleaseComObject(pCrv) : pCrv = Nothing
            If (ApFramework.ApConfigBasic.WebDebug And 1) = 1 Then ApConfig.Write2Log("GetLinearReference: ", False, lT1, True, "", Nothing)
        End Try
        ' Nothing when no feature intersected the search area or when an error occurred before any
        ' match.
        GetLinearReference = pClosestFeature
    End Function
    ''' <summary>
    ''' Removes from the given polygon every part whose area is below dthresholdArea, unless every
    ''' part is below it. With a threshold of zero or less, or a single-part polygon, the input
    ''' comes back unchanged. pPolygon and pGC are interfaces on the same object as pGeom, so the
    ''' edit happens in place and the returned geometry is the input itself.
    ''' </summary>
    Public Shared Function polygonCleanUpWithThreshold(pGeom As IGeometry, Optional dthresholdArea As Double = 0.0) As IGeometry
        Dim pGC As IGeometryCollection
        Dim pArea As IArea
        Dim i As Integer
        Dim pPolygon As IPolygon
        Try
            pPolygon = pGeom
            If dthresholdArea > 0 Then
                'Use the area threshold to work. Anyway this approach is based on the area of polygon of not shape length.
                Dim nCounterOutside As Long
                '' Get the PolygonPart collection
                pGC = pPolygon
                If pGC.GeometryCount > 1 Then
                    'Step 1) Count the Polygon parts that are below the threshold.
                    For i = pGC.GeometryCount - 1 To 0 Step -1
                        pArea = pGC.Geometry(i)
                        ' The count uses the signed part area, while the removal pass below
                        ' compares the absolute value.
                        If pArea.Area < dthresholdArea Then
                            nCounterOutside = nCounterOutside + 1
                        Else
                        End If
                    Next i

                    'Step 2) and delete them if they are not the only polygon part in the multi polygon.
                    If nCounterOutside < pGC.GeometryCount Then
                        ' The count guard keeps at least one part. With parts of area 5, 100 and 2
                        ' and a threshold of 10, the count is 2 of 3, so the 5 and 2 parts are
                        ' removed and 100 stays. With parts of 3 and 4, the count equals the part
                        ' count and nothing is removed. Walking down from the last index means
                        ' RemoveGeometries only shifts parts already visited, so no part is
                        ' skipped.
                        For i = (pGC.GeometryCount - 1) To 0 Step -1
                            pArea = pGC.Geometry(i)
                            If Math.Abs(pArea.Area) < dthresholdArea Then
                                pGC.RemoveGeometries(i, 1)
                            Else
                            End If
                        Next
                    End If
                End If
            Else
            End If
        Catch ex As Exception
            ' On error the input geometry is returned as it stands, possibly with some parts
            ' already removed.
            pPolygon = pGeom
            ApConfig.Write2Log("Error in cleanup: " & ex.Message, False, -1, True, "", Nothing)
        End Try

        Return pPolygon
    End Function
    ''' <summary>
    ''' Builds and returns one polyline that follows the lines in lOIDs, in list order, from
    ''' pPointFrom to pPointTo. htLines must map every listed ID to its IPolyline, and consecutive
    ''' lines must share an endpoint or lie within a small buffer of each other.
    ''' htLineVerticesSorted is recreated and receives each line's piece in travel order. bReverse
    ''' reports the direction of the last line handled, and lReversingPoint the path index where the
    ''' latest direction change starts.
    ''' </summary>
    Public Shared Function SortLineVertices(lOIDs As List(Of Long), htLines As Hashtable, pPointFrom As IPoint, pPointTo As IPoint, ByRef htLineVerticesSorted As Hashtable, Optional ByRef bReverse As Boolean = False, Optional ByRef lReversingPoint As Integer = -1) As IPolyline
        Dim pLine As IPolyline
        Dim pLineCurrent As IPolyline
        Dim pLineNext As IPolyline
        Dim pLinePrev As IPolyline
        Dim pSplittedLine As IPolyline
        Dim pSplittedLine2 As IPolyline
        Dim i As Integer
        Dim j As Integer
        Dim lVCount As Integer
        Dim pPoint As IPoint
        Dim pPointColNext As IPointCollection
        Dim pPointColPrev As IPointCollection
        Dim pPointCollTemp As IPointCollection
        Dim lOIDCurrentLine As Long
        Dim lOIDCurrentLineVertex As Long
        Dim lOIDNextLine As Long
        Dim bConnectFromFlag As Boolean
        Dim bConnectedToCurrentBeProcessed As Boolean
        Dim bPassTheFirstLine As Boolean = False
        Dim bCurrentLineReversed As Boolean
        ' Turns False once any line runs opposite to its predecessor and never returns to True.
        Dim ChkForwardResults As Boolean = True
        Dim pDummyGeom As IGeometry
        Dim dSearchDist As Double
        ' Divisor for the fallback tolerance: a neighbour of length 400 is buffered by 400 / 20 =
        ' 20 units when the endpoints do not touch exactly.
        Dim dMinSearchDist As Double = 20
        Dim sVertexID As String
        Dim pPointFromTemp As IPoint
        Dim pPointToTemp As IPoint
        Dim pTopoPointTemp As IPoint
        Dim dCurDistFrom As Double
        Dim dCurDistTo As Double
        Dim dPrevDistFrom As Double
        Dim dEnd As Double
        Dim pRelOpFrom As IRelationalOperator
        Dim pTopOp As ITopologicalOperator
        Dim zAware As IZAware
        Dim zAware2 As IZAware

        'For each line, find its connecting line and collect the vertices into one continuous line.
        Try
            htLineVerticesSorted = New Hashtable

            pLine = New Polyline
            pSplittedLine = New Polyline
            pSplittedLine2 = New Polyline

            ' pPointColPrev is the point-collection view of pLine, so every AddPoint on it extends
            ' the returned polyline.
            pPointColPrev = pLine
            'As the failure of linking lines together by a point, sorting the order of the vertices has to be generated before any one starts.
            pRelOpFrom = pPointFrom

            ' Two or more lines go through the chaining loop and a single line is clipped
            ' directly. An empty list skips both and yields an empty polyline stored under ID 0.
            Dim lTotalLines As Integer = lOIDs.Count
            If lTotalLines > 1 Then
                For j = 0 To lTotalLines - 1
                    lOIDCurrentLine = lOIDs(j)
                    pLineCurrent = htLines.Item(lOIDCurrentLine)
                    zAware = pLineCurrent
                    ' If any line carries Z values, the output is made Z-aware so it can hold
                    ' them.
                    If zAware.ZAware Then
                        zAware2 = pLine
                        zAware2.ZAware = True
                    End If

                    ' Each line is processed in its own Try, so a failure is logged and the loop
                    ' moves on, leaving that line's vertices out of the path.
                    Try
                        If j < lTotalLines - 1 Then
                            lOIDCurrentLineVertex = lOIDCurrentLine
                            lOIDNextLine = lOIDs(j + 1)
                            ' Despite its name, pLinePrev here holds the next line in the list;
                            ' the current line's direction is judged by which of its ends touches
                            ' it.
                            pLinePrev = htLines.Item(lOIDNextLine)
                            pPointFromTemp = New Point
                            pPointToTemp = New Point

                            pLineCurrent.QueryFromPoint(pPointFromTemp)
                            pLineCurrent.QueryToPoint(pPointToTemp)
                            pRelOpFrom = pLinePrev

                            'Check if the pair of lines connect at From-To or To-To points.
                            If pRelOpFrom.Disjoint(pPointFromTemp) = False Then
                                ' The From end touching the next line means travel runs from this
                                ' line's To end back to its From end, so its vertices are taken in
                                ' reverse.
                                bConnectFromFlag = True
                                bConnectedToCurrentBeProcessed = True
                            ElseIf pRelOpFrom.Disjoint(pPointToTemp) = False Then
                                ' The To end touching the next line means this line is travelled
                                ' in its stored direction.
                                bConnectedToCurrentBeProcessed = True
                                bConnectFromFlag = False
                            Else
                                bConnectedToCurrentBeProcessed = False
                            End If
                            ' set the new line to draw a continuous line from start to end
                            If bConnectedToCurrentBeProcessed = False Then
                                ' Exact contact failed, so the same test is repeated against a
                                ' buffer of the next line to tolerate small gaps between
                                ' endpoints.
                                dSearchDist = pLinePrev.Length / dMinSearchDist
                                pTopOp = pLinePrev
                                pDummyGeom = pTopOp.Buffer(dSearchDist)
                                pRelOpFrom = pDummyGeom

                                'Check if the pair of lines connect at From-To or To-To points.
                                If pRelOpFrom.Disjoint(pPointFromTemp) = False Then
                                    bConnectFromFlag = True
                                    bConnectedToCurrentBeProcessed = True
                                ElseIf pRelOpFrom.Disjoint(pPointToTemp) = False Then
                                    bConnectedToCurrentBeProcessed = True
                                    bConnectFromFlag = False
                                Else
                                    bConnectedToCurrentBeProcessed = False
                                End If
                            End If
                            'For current line, update the position sequence so that a from point to an end point constructed line can be made.
                            If bConnectedToCurrentBeProcessed = True Then
                                ' The first line contributes only a piece split off at pPointFrom
                                ' by SplitPolyline; which of the two pieces is used depends on the
                                ' direction flag.
                                If j = 0 Then
                                    'The first line is cut at the start point.
                                    pSplittedLine = SplitPolyline(pLineCurrent, pPointFrom, pSplittedLine2)

                                    pLineCurrent.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPointFrom, False, pPointFromTemp, dCurDistFrom, dEnd, bCurrentLineReversed)
                                    If bConnectFromFlag = True Then
                                        pPointCollTemp = pSplittedLine
                                    Else
                                        pPointCollTemp = pSplittedLine2
                                    End If
                                    lVCount = pPointCollTemp.PointCount - 1
                                    ' bPassTheFirstLine carries this line's direction flag to the
                                    ' next iteration, where a mismatch marks a change of
                                    ' direction.
                                    bPassTheFirstLine = bConnectFromFlag
                                    If bConnectFromFlag = False Then
                                        ' Forward travel: every vertex of the chosen piece,
                                        ' including its first, starts the path.
                                        For i = 0 To lVCount
                                            Try
                                                pPoint = pPointCollTemp.Point(i)
                                                pPointColPrev.AddPoint(pPoint)
                                            Catch ex As Exception
                                                ApConfig.Write2Log("SortLineVertices:" & ex.ToString, False, -1, True, "", Nothing)
                                            End Try
                                        Next i
                                        pLineNext = New Polyline
                                        ' For forward travel, the stored entry is the split piece
                                        ' itself.
                                        pLineNext = pSplittedLine2
                                    Else
                                        pLineNext = New Polyline
                                        pPointColNext = pLineNext
                                        ' Reverse travel: vertices are copied from last to first
                                        ' into both the path and a new polyline, which becomes
                                        ' this line's entry in htLineVerticesSorted.
                                        For i = lVCount To 0 Step -1
                                            Try
                                                pPoint = pPointCollTemp.Point(i)
                                                pPointColPrev.AddPoint(pPoint)
                                                pPointColNext.AddPoint(pPoint)
                                            Catch ex As Exception
                                                ApConfig.Write2Log("SortLineVertices:" & ex.ToString, False, -1, True, "", Nothing)
                                            End Try
                                        Next i
                                    End If
                                    ApConfig.HashtableAddValue(htLineVerticesSorted, lOIDCurrentLine, pLineNext, False)
                                ElseIf j < lTotalLines - 1 Then
                                    pLineNext = New Polyline

                                    ' In forward travel, the line object taken from htLines is
                                    ' stored as this line's entry.
                                    pLineNext = pLineCurrent
                                    pPointCollTemp = pLineCurrent
                                    lVCount = pPointCollTemp.PointCount - 1
                                    'Decide whether the points were needed to be reversed.
                                    If bConnectFromFlag = bPassTheFirstLine Then
                                    Else
                                        ' lReversingPoint becomes the index that this line's first
                                        ' added vertex will take; for example, a path holding 7
                                        ' points gives 7. Later changes overwrite it, so it ends
                                        ' up marking the last change.
                                        ChkForwardResults = False
                                        lReversingPoint = pPointColPrev.PointCount
                                    End If

                                    If bConnectFromFlag = False Then
                                        ' Starting at 1 skips the line's first vertex, which is
                                        ' expected to coincide with the last vertex added from the
                                        ' previous line.
                                        For i = 1 To lVCount
                                            Try
                                                pPoint = pPointCollTemp.Point(i)
                                                pPointColPrev.AddPoint(pPoint)
                                            Catch ex As Exception
                                                ApConfig.Write2Log("SortLineVertices:" & ex.ToString, False, -1, True, "", Nothing)
                                            End Try
                                        Next i
                                    Else
                                        If ChkForwardResults = False Then sVertexID = CType(pPointColPrev.PointCount + 1, String)
                                        pLineNext = New Polyline
                                        pPointColNext = pLineNext
                                        ' Starting at lVCount - 1 skips the last vertex, which in
                                        ' reverse travel is the one shared with the previous line.
                                        ' A line with 5 vertices adds indexes 3, 2, 1 and 0.
                                        For i = lVCount - 1 To 0 Step -1
                                            Try
                                                pPoint = pPointCollTemp.Point(i)
                                                pPointColPrev.AddPoint(pPoint)
                                                pPointColNext.AddPoint(pPoint)
                                            Catch ex As Exception
                                                ApConfig.Write2Log("SortLineVertices:" & ex.ToString, False, -1, True, "", Nothing)
                                            End Try
                                        Next i
                                    End If
                                    bPassTheFirstLine = bConnectFromFlag
                                    ApConfig.HashtableAddValue(htLineVerticesSorted, lOIDCurrentLine, pLineNext, False)
                                End If
                            End If
                        Else
                            'j = last line of lines 
                            lOIDCurrentLineVertex = lOIDCurrentLine
                            ' For the last line the neighbour is the previous line, so the flags
                            ' flip meaning. A From end touching the previous line means forward
                            ' travel, and a To end means reverse.
                            lOIDNextLine = lOIDs(j - 1)
                            pLinePrev = htLines.Item(lOIDNextLine)
                            pPointFromTemp = New Point
                            pPointToTemp = New Point

                            pLineCurrent.QueryFromPoint(pPointFromTemp)
                            pLineCurrent.QueryToPoint(pPointToTemp)
                            pRelOpFrom = pLinePrev
                            'Check if the pair of lines connect at From-To or To-To points.
                            bConnectedToCurrentBeProcessed = False
                            If pRelOpFrom.Disjoint(pPointFromTemp) = False Then
                                bConnectFromFlag = False
                                bConnectedToCurrentBeProcessed = True
                            ElseIf pRelOpFrom.Disjoint(pPointToTemp) = False Then
                                bConnectedToCurrentBeProcessed = True
                                bConnectFromFlag = True
                            Else
                                bConnectedToCurrentBeProcessed = False
                            End If
                            If bConnectedToCurrentBeProcessed = False Then
                                dSearchDist = pLinePrev.Length / dMinSearchDist
                                pTopOp = pLinePrev
                                pDummyGeom = pTopOp.Buffer(dSearchDist)
                                pRelOpFrom = pDummyGeom

                                'Check if the pair of lines connect at From-To or To-To points.
                                If pRelOpFrom.Disjoint(pPointFromTemp) = False Then
                                    bConnectFromFlag = False
                                    bConnectedToCurrentBeProcessed = True
                                ElseIf pRelOpFrom.Disjoint(pPointToTemp) = False Then
                                    bConnectedToCurrentBeProcessed = True
                                    bConnectFromFlag = True
                                Else
                                    bConnectedToCurrentBeProcessed = False
                                End If
                            End If
                            ' Without pPointTo, the last line adds nothing to the path or the
                            ' table.
                            If pPointTo Is Nothing = False Then
                                If bConnectedToCurrentBeProcessed = True Then
                                    pSplittedLine = New Polyline
                                    pSplittedLine2 = New Polyline
                                    ' The last line is split at pPointTo so the path stops there;
                                    ' which piece is used depends on the direction flag, mirroring
                                    ' the first line.
                                    pSplittedLine = SplitPolyline(pLineCurrent, pPointTo, pSplittedLine2)
                                    pLineNext = New Polyline
                                    pPointColNext = pLineNext
                                    'Determine the points of the poly line was sitting at the start and the end points.
                                    'Then decide whether the points were needed to be reversed. 
                                    If bConnectFromFlag = bPassTheFirstLine Then
                                    Else
                                        ChkForwardResults = False
                                        lReversingPoint = pPointColPrev.PointCount
                                    End If

                                    If bConnectFromFlag Then
                                        pPointCollTemp = pSplittedLine2
                                    Else
                                        pPointCollTemp = pSplittedLine
                                    End If
                                    lVCount = pPointCollTemp.PointCount - 1

                                    If bConnectFromFlag = False Then
                                        ' Forward travel skips the piece's first vertex, shared
                                        ' with the previous line; the reverse loop below skips the
                                        ' last vertex for the same reason.
                                        For i = 1 To lVCount
                                            Try
                                                pPoint = pPointCollTemp.Point(i)
                                                pPointColPrev.AddPoint(pPoint)
                                                pPointColNext.AddPoint(pPoint)
                                            Catch ex As Exception
                                                ApConfig.Write2Log("SortLineVertices:" & ex.ToString, False, -1, True, "", Nothing)
                                            End Try
                                        Next i
                                    Else
                                        For i = lVCount - 1 To 0 Step -1
                                            Try
                                                pPoint = pPointCollTemp.Point(i)
                                                pPointColPrev.AddPoint(pPoint)
                                                pPointColNext.AddPoint(pPoint)
                                            Catch ex As Exception
                                                ApConfig.Write2Log("SortLineVertices:" & ex.ToString, False, -1, True, "", Nothing)
                                            End Try
                                        Next i
                                    End If

                                    bPassTheFirstLine = bConnectFromFlag
                                    ApConfig.HashtableAddValue(htLineVerticesSorted, lOIDCurrentLine, pLineNext, False)
                                    ' The projection of pPointTo onto the last line is appended as
                                    ' the closing vertex of the path only, after the line's entry
                                    ' was stored, so the entry does not contain it.
                                    pLineCurrent.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPointTo, False, pPointToTemp, dCurDistFrom, dEnd, bCurrentLineReversed)
                                    pPointColPrev.AddPoint(pPointToTemp)
                                End If
                            End If

                        End If
                    Catch ex As Exception
                        ApConfig.Write2Log("SortLineVertices:" & ex.ToString, False, -1, True, "", Nothing)
                    End Try
                Next j
            Else
                If lTotalLines = 1 Then
                    '' note if there is only one line, then simply cut the part from pPointFrom to pPointTo from the poly line.
                    lOIDCurrentLine = lOIDs(0)
                    pLineCurrent = htLines.Item(lOIDCurrentLine)

                    pTopoPointTemp = New Point
                    pPointFromTemp = New Point
                    pPointToTemp = New Point
                    ' dCurDistFrom and dCurDistTo are distances along the line to the projections
                    ' of pPointFrom and pPointTo; their order picks the direction of travel.
                    pLineCurrent.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPointFrom, False, pPointFromTemp, dCurDistFrom, dEnd, bCurrentLineReversed)
                    pLineCurrent.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPointTo, False, pPointToTemp, dCurDistTo, dEnd, bCurrentLineReversed)

                    pPointCollTemp = pLineCurrent
                    lVCount = pPointCollTemp.PointCount - 1

                    ' Example: vertices at 0, 50, 120 and 200 along the line, with pPointFrom at
                    ' 30 and pPointTo at 150, give the path P30, 50, 120, P150; the walk stops at
                    ' the vertex at 200.
                    If dCurDistFrom < dCurDistTo Then
                        bReverse = False
                        pPointColPrev.AddPoint(pPointFromTemp)

                        ' add the middle points
                        For i = 0 To lVCount
                            Try
                                pPoint = pPointCollTemp.Point(i)
                                ' Each vertex is projected back onto the line to get its own
                                ' distance along it.
                                pLineCurrent.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPoint, False, pTopoPointTemp, dPrevDistFrom, dEnd, bCurrentLineReversed)

                                ' Only vertices strictly between the two distances are kept. The
                                ' first vertex at or past the end adds the projected end point and
                                ' stops the walk.
                                If dPrevDistFrom > dCurDistFrom AndAlso dPrevDistFrom < dCurDistTo Then
                                    pPointColPrev.AddPoint(pPoint)

                                Else
                                    If dPrevDistFrom >= dCurDistTo Then
                                        pPointColPrev.AddPoint(pPointToTemp)
                                        Exit For
                                    End If
                                End If


                            Catch ex As Exception
                                ApConfig.Write2Log("SortLineVertices:" & ex.ToString, False, -1, True, "", Nothing)
                            End Try
                        Next i
                    Else
                        ' Equal distances also land here. The walk runs from the last vertex down,
                        ' so pPointFrom at 150 and pPointTo at 30 on the same line give P150, 120,
                        ' 50, P30.
                        bReverse = True
                        pPointColPrev.AddPoint(pPointFromTemp)
                        ' add the middle points
                        For i = lVCount To 0 Step -1
                            Try
                                pPoint = pPointCollTemp.Point(i)
                                pLineCurrent.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPoint, False, pTopoPointTemp, dPrevDistFrom, dEnd, bCurrentLineReversed)

                                If dPrevDistFrom > dCurDistTo AndAlso dPrevDistFrom < dCurDistFrom Then
                                    pPointColPrev.AddPoint(pPoint)

                                Else
                                    If dPrevDistFrom <= dCurDistTo Then
                                        pPointColPrev.AddPoint(pPointToTemp)
                                        Exit For
                                    End If
                                End If


                            Catch ex As Exception
                                ApConfig.Write2Log("SortLineVertices:" & ex.ToString, False, -1, True, "", Nothing)
                            End Try
                        Next i
                    End If
                End If
                ' Duplicate trimming runs only for a single line or an empty list, and only when
                ' the path has more than 8 points. Any error while trimming is ignored.
                Try
                    If pPointColPrev.PointCount > 8 Then
                        ' Up to three times, the first point is dropped while it touches the
                        ' second; the loop stops at the first pair that does not touch.
                        For j = 0 To 2 Step 1
                            Dim bfound As Boolean = False
                            pPoint = pPointColPrev.Point(0)
                            pPointFromTemp = pPointColPrev.Point(1)
                            pRelOpFrom = pPoint
                            If pRelOpFrom.Disjoint(pPointFromTemp) = False Then
                                pPointColPrev.RemovePoints(0, 1)
                                ApConfig.Write2Log("Extral From Point Removed.", False, -1, True, "", Nothing)

                                bfound = True
                            End If
                            If bfound = False Then Exit For
                        Next j

                        ' The same trimming is applied at the end: up to three times, the last
                        ' point is dropped while it touches the one before it.
                        For j = 0 To 2 Step 1
                            Dim bfound As Boolean = False
                            lVCount = pPointColPrev.PointCount - 1
                            pPoint = pPointColPrev.Point(lVCount)
                            pPointToTemp = pPointColPrev.Point(lVCount - 1)
                            pRelOpFrom = pPoint
                            If pRelOpFrom.Disjoint(pPointToTemp) = False Then
                                pPointColPrev.RemovePoints(lVCount, 1)
                                ApConfig.Write2Log("Extral To Point Removed.", False, -1, True, "", Nothing)

                                bfound = True
                            End If
                            If bfound = False Then Exit For
                        Next j
                    End If
                Catch ex As Exception
                End Try

                ' The single-line result is recorded under its ID as the whole path object.
                pLineNext = pLine
                ApConfig.HashtableAddValue(htLineVerticesSorted, lOIDCurrentLine, pLineNext, False)
            End If
            ' For two or more lines, bReverse takes the direction flag of the last line handled; a
            ' single line keeps the value set while clipping.
            If lTotalLines <> 1 Then bReverse = bConnectFromFlag
        Catch ex As Exception
            ApConfig.Write2Log("SortLineVertices:" & ex.ToString, False, -1, True, "", Nothing)
        End Try
        ' Returned even after an error, holding whatever vertices were added before it.
        Return pLine
    End Function
#End Region

End Class
