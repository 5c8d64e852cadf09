Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework

Partial Public Class ApHydroConfig
    Inherits ApConfig

    ''' <summary>
    ''' This removes polygon parts whose area is below dthresholdArea. A threshold of 0 or less, or
    ''' a single-part polygon, returns the input unchanged. Parts are removed from the passed
    ''' geometry itself, since pPoly and pGeomColl refer to pGeom.
    ''' </summary>
    Public Shared Function polygonCleanUpWithThreshold(ByVal pGeom As ESRI.ArcGIS.Geometry.IGeometry, _
            Optional ByVal dthresholdArea As Double = 0) As ESRI.ArcGIS.Geometry.IGeometry

        Dim pPoly As ESRI.ArcGIS.Geometry.IPolygon
        Try
            'Main idea, this function tries to remove steps which are out of a certain threshold

            pPoly = pGeom
            If dthresholdArea > 0 Then
                Dim lcount As Long
                Dim intCount As Integer
                lcount = 0
                Dim pGeomColl As ESRI.ArcGIS.Geometry.IGeometryCollection
                pGeomColl = pPoly

                If pGeomColl.GeometryCount > 1 Then
                    'first check if number of steps can be removed, is
                    'less that total number of steps
                    For intCount = pGeomColl.GeometryCount - 1 To 0 Step -1
                        If CType(pGeomColl.Geometry(intCount), ESRI.ArcGIS.Geometry.IArea).Area < dthresholdArea Then
                            lcount = lcount + 1
                        End If
                    Next

                    'now remove threshold steps

                    If lcount < pGeomColl.GeometryCount Then
                        ' Removal runs only when fewer parts are small than exist, so a polygon
                        ' where every part counts as small is kept whole. Iterating from the last
                        ' index down keeps the indices still to visit valid after
                        ' RemoveGeometries.
                        For intCount = pGeomColl.GeometryCount - 1 To 0 Step -1
                            If System.Math.Abs(CType(pGeomColl.Geometry(intCount), ESRI.ArcGIS.Geometry.IArea).Area) < dthresholdArea Then
                                pGeomColl.RemoveGeometries(intCount, 1)
                            End If
                        Next
                    End If

                End If
            End If
        Catch ex As Exception
            ' On error the input geometry is returned, and parts removed before the error stay
            ' removed.
            pPoly = pGeom
            Call Write2Log("Error in cleanup: " & ex.Message, False, -1, True, "", Nothing)
        End Try
        Return pPoly
    End Function

    ''' <summary>
    ''' Returns a sorted polyline from a given list of lines and hashtable of polylines,
    ''' this function is very specific about sorting ordering
    ''' </summary>
    ''' <param name="lOIDs">A list of OIDs of the given polylines</param>
    ''' <param name="htLines">A hashtable with OID as key and polyline object as value</param>
    ''' <param name="pPointFrom">IPoint - The point where the polyline is starting
    ''' pPointFrom is useful in case, where the shortest polyline is in middle of the 
    ''' hashtable. 
    ''' </param>
    ''' <param name="pPointTo">IPoint - The point at which the polyline should end</param>
    ''' 
    ''' <returns>IPolyline</returns>
    ''' <history>
    ''' 12/13/2016 Current Version
    ''' </history>
    Public Shared Function SortLineVertices(ByVal lOIDs As List(Of Long), _
                                                     ByVal htLines As Hashtable, _
                                                     ByVal pPointFrom As IPoint, _
                                                     ByVal pPointTo As ESRI.ArcGIS.Geometry.IPoint, _
                                                     ByRef htLineVerticesSorted As Hashtable, _
                                                     Optional ByRef bReverse As Boolean = False, _
                                                     Optional ByRef lReversingPoint As Integer = -1 _
                                                     ) As IPolyline
        Dim pPolylineSorted As IPolyline 'container for the sorted vertices
        Try
            ' The ByRef output is replaced on every call, so entries from an earlier call are
            ' dropped.
            htLineVerticesSorted = New Hashtable 'hashtable containing oid and sorted polylines
            pPolylineSorted = New PolylineClass
            Dim pPolylineStartToTo As ESRI.ArcGIS.Geometry.IPolyline
            pPolylineStartToTo = New ESRI.ArcGIS.Geometry.PolylineClass
            Dim pPolylineEndToTo As ESRI.ArcGIS.Geometry.IPolyline
            pPolylineEndToTo = New ESRI.ArcGIS.Geometry.PolylineClass

            'pPointFrom is the point where the given polyline is starting and 
            'pPointTo is the point where the given polyline should be ending.
            'Both are required condition to come up with any kind of given orientation
            'of a polyline stream.

            Dim pPointColl As ESRI.ArcGIS.Geometry.IPointCollection
            pPointColl = pPolylineSorted

            Dim pPolylineTemp As ESRI.ArcGIS.Geometry.IPolyline, pPolylineNext As ESRI.ArcGIS.Geometry.IPolyline
            Dim lIndexCurrent As Long, lIndexNext As Long
            Dim pOfromPoint As ESRI.ArcGIS.Geometry.IPoint, pNToPoint As ESRI.ArcGIS.Geometry.IPoint
            Dim pRelationalOP As ESRI.ArcGIS.Geometry.IRelationalOperator
            pRelationalOP = pPointFrom

            Dim i As Integer, intCount As Integer, intPointCount As Integer, j As Integer
            Dim pPoint As ESRI.ArcGIS.Geometry.IPoint
            Dim bIsOkay As Boolean
            Dim pPointsinPolyline As ESRI.ArcGIS.Geometry.IPointCollection
            Dim dDistanceAlongCurve As Double
            Dim dDistanceFromCurve As Double
            Dim bRightSide As Boolean
            Dim pLength As Double
            Dim dPointDistanceAlongCurve As Double
            Dim bReverseLoop As Boolean

            Dim pPolylinePart As ESRI.ArcGIS.Geometry.IPolyline 'sorted vertices of the current polyline
            Dim pPointCollSortedEndBuffered As ESRI.ArcGIS.Geometry.IPointCollection 'temp var
            Dim dBufferSize As Double = 20 'arbitrary assumption
            Dim dLengthByBuffer As Double
            Dim bReversal As Boolean = True

            Dim bFirstTimeNoLoop As Boolean

            ' Zero or one id goes to the Else branch. The lOIDs order must be the chain order,
            ' because each line is tested only against its neighbour in the list.
            If lOIDs.Count > 1 Then 'This means, there are many lines given to the function
                For j = 0 To lOIDs.Count - 1

                    lIndexCurrent = lOIDs(j)
                    pPolylineTemp = htLines(lIndexCurrent)
                    ' Once any line is Z-aware the output is made Z-aware, before that line's
                    ' points are added.
                    If CType(pPolylineTemp, ESRI.ArcGIS.Geometry.IZAware).ZAware = True Then
                        CType(pPolylineSorted, IZAware).ZAware = True
                    End If
                    ' An error in one line is logged and the loop moves on to the next line, so
                    ' the output can lack that line's vertices.
                    Try
                        If j < lOIDs.Count - 1 Then
                            '* Note 
                            '* following ensures the starting point of the sorted
                            '* polyline sorted and vertices are ordered
                            '* This code is executed for all the polylines except the 
                            '* last polyline

                            lIndexNext = lOIDs(j + 1)
                            pPolylineNext = htLines(lIndexNext)

                            pOfromPoint = New PointClass
                            pNToPoint = New ESRI.ArcGIS.Geometry.PointClass
                            pPolylineTemp.QueryFromPoint(pOfromPoint)
                            pPolylineTemp.QueryToPoint(pNToPoint)

                            ' A from point touching the next line means this line runs against the
                            ' chain, so its vertices are taken in reverse. A touching to point
                            ' means it already runs forward. If neither touches, bIsOkay stays
                            ' False and the buffer test below decides.
                            pRelationalOP = pPolylineNext

                            '**************************************
                            '* Note that there is reasonable assumption that a polyline after a 
                            '* flip is not flipped again and again, unlike a random logic
                            '* used below. 
                            '*
                            '* Previously this logic used the hashtable and relationships
                            '* but the results were not promising
                            '**************************************

                            If pRelationalOP.Disjoint(pOfromPoint) = True Then
                                If pRelationalOP.Disjoint(pNToPoint) = False Then
                                    bIsOkay = True
                                    bReverseLoop = False
                                Else
                                    bIsOkay = False
                                End If

                            Else
                                bReverseLoop = True
                                bIsOkay = True

                            End If

                            'Attempt to find intersection with buffer, 
                            'buffer size = 1/20th of the line length
                            If bIsOkay = False Then
                                ' The buffer distance is the next line's length divided by
                                ' dBufferSize, e.g. a 400 unit line gives 20. If both ends still
                                ' miss the buffer, this line adds no vertices and gets no
                                ' hashtable entry.
                                dLengthByBuffer = pPolylineNext.Length / dBufferSize
                                pRelationalOP = CType(pPolylineNext, ESRI.ArcGIS.Geometry.ITopologicalOperator).Buffer(dLengthByBuffer)

                                If pRelationalOP.Disjoint(pOfromPoint) = True Then
                                    If pRelationalOP.Disjoint(pNToPoint) = False Then
                                        bIsOkay = True
                                        bReverseLoop = False
                                    Else
                                        bIsOkay = False
                                    End If

                                Else
                                    bReverseLoop = True
                                    bIsOkay = True

                                End If

                            End If

                            If bIsOkay = True Then

                                If j = 0 Then

                                    ' The first line is split at pPointFrom so the sorted polyline
                                    ' starts there rather than at the line's own end.
                                    pPolylineStartToTo = SplitPolyline(pPolylineTemp, pPointFrom, pPolylineEndToTo)
                                    pPolylineTemp.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPointFrom, False, pOfromPoint, dDistanceAlongCurve, dDistanceFromCurve, bRightSide)

                                    'PolylineStartToTo facing same direction as line orientation
                                    If bReverseLoop = True Then
                                        ' A reversed first line walks the StartToTo piece
                                        ' backwards, and a forward first line walks the EndToTo
                                        ' piece in order.
                                        pPointsinPolyline = pPolylineStartToTo
                                    Else
                                        pPointsinPolyline = pPolylineEndToTo
                                    End If

                                    intPointCount = pPointsinPolyline.PointCount - 1

                                    ' bFirstTimeNoLoop keeps the previous line's orientation so
                                    ' that a later line can detect the flip.
                                    bFirstTimeNoLoop = bReverseLoop
                                    'Exception for above = when both the lines are moving away from the pPointFrom
                                    If bReverseLoop = False Then
                                        For i = 0 To intPointCount Step 1
                                            Try
                                                pPoint = CType(pPointsinPolyline.Point(i), ESRI.ArcGIS.Geometry.IPoint)
                                                pPointColl.AddPoint(pPoint)
                                            Catch ex As Exception
                                                Call Write2Log("SortLineVertices:" & ex.ToString, False, -1, True, "", Nothing)
                                            End Try
                                        Next

                                        pPolylinePart = New PolylineClass
                                        pPolylinePart = pPolylineEndToTo

                                    Else
                                        pPolylinePart = New PolylineClass
                                        pPointCollSortedEndBuffered = pPolylinePart
                                        For i = intPointCount To 0 Step -1
                                            Try
                                                pPoint = CType(pPointsinPolyline.Point(i), ESRI.ArcGIS.Geometry.IPoint)
                                                pPointColl.AddPoint(pPoint)
                                                pPointCollSortedEndBuffered.AddPoint(pPoint)
                                            Catch ex As Exception
                                                Call Write2Log("SortLineVertices:" & ex.ToString, False, -1, True, "", Nothing)
                                            End Try

                                        Next

                                    End If

                                    ApConfigBasic.HashtableAddValue(htLineVerticesSorted, CType(lIndexCurrent, Object), pPolylinePart, False)

                                ElseIf j < (lOIDs.Count - 1) Then
                                    pPolylinePart = New PolylineClass
                                    ' Forward middle lines are recorded as the input polyline
                                    ' object itself, not a new geometry.
                                    pPolylinePart = pPolylineTemp
                                    pPointsinPolyline = pPolylineTemp
                                    intPointCount = pPointsinPolyline.PointCount - 1
                                    ' A change of orientation against the previous line marks the
                                    ' flip. lReversingPoint becomes the index the next vertex will
                                    ' take in the sorted polyline, e.g. 12 when 12 points are
                                    ' already in it. A later change overwrites it, so only the
                                    ' last flip is reported.
                                    If bReverseLoop <> bFirstTimeNoLoop Then
                                        bReversal = False
                                        lReversingPoint = pPointColl.PointCount
                                    End If

                                    If bReverseLoop = False Then
                                        ' This starts at 1 because vertex 0 is the point shared
                                        ' with the previous line, which is already in the sorted
                                        ' polyline.
                                        For i = 1 To intPointCount Step 1
                                            Try
                                                pPoint = CType(pPointsinPolyline.Point(i), ESRI.ArcGIS.Geometry.IPoint)
                                                pPointColl.AddPoint(pPoint)
                                            Catch ex As Exception
                                                Call Write2Log("SortLineVertices:" & ex.ToString, False, -1, True, "", Nothing)
                                            End Try
                                        Next
                                    Else
                                        If bReversal = False Then
                                            Dim strReversingPoint As String = CStr(pPointColl.PointCount + 1)
                                        End If

                                        pPolylinePart = New PolylineClass
                                        pPointCollSortedEndBuffered = pPolylinePart
                                        ' This starts one below the last vertex, which is the
                                        ' point shared with the previous line. The recorded part
                                        ' holds only the vertices added here.
                                        For i = (intPointCount - 1) To 0 Step -1
                                            Try
                                                pPoint = CType(pPointsinPolyline.Point(i), ESRI.ArcGIS.Geometry.IPoint)
                                                pPointColl.AddPoint(pPoint)
                                                pPointCollSortedEndBuffered.AddPoint(pPoint)
                                            Catch ex As Exception
                                                Call Write2Log("SortLineVertices:" & ex.ToString, False, -1, True, "", Nothing)
                                            End Try

                                        Next
                                    End If

                                    ' This is updated only when the line is used, so a skipped
                                    ' line leaves the previous orientation in place.
                                    bFirstTimeNoLoop = bReverseLoop

                                    ApConfigBasic.HashtableAddValue(htLineVerticesSorted, CType(lIndexCurrent, Object), pPolylinePart, False)

                                End If
                            End If
                        Else
                            '* Note
                            '* This next code runs corrects for last polyline
                            '* The last polyline need not be reoriented if assumption of the only one flip holds true
                            '* 
                            '* If this assumption holds false, expect one more error.
                            '* Assumption: If one flip then one flip only, and not multiple flips!

                            lIndexNext = lOIDs(j - 1)
                            ' The last line is tested against the previous line instead of a next
                            ' one, so the meaning is inverted. A touching from point means the
                            ' line runs forward, and a touching to point means it is reversed.
                            pPolylineNext = htLines(lIndexNext)

                            pOfromPoint = New PointClass
                            pNToPoint = New ESRI.ArcGIS.Geometry.PointClass
                            pPolylineTemp.QueryFromPoint(pOfromPoint)
                            pPolylineTemp.QueryToPoint(pNToPoint)

                            '*************************************************
                            '* This is the last polyline, thus just check if last polyline
                            '* has same orientation as the previous polyline
                            '*
                            '* If so do nothing just and put it in the right order
                            '* in the collection as defined by the pPolylineSorted
                            '* currently pPointColl is defined for current object
                            '* make it one point queries: one point will give us the offset between the
                            '* new and old orientation. 
                            '*
                            '* If the last polyline does not take the previous line orientation, then reverse the
                            '* vertices as desired.
                            '*************************************************
                            pRelationalOP = pPolylineNext
                            bIsOkay = False
                            If pRelationalOP.Disjoint(pOfromPoint) = True Then
                                If pRelationalOP.Disjoint(pNToPoint) = False Then
                                    bIsOkay = True
                                    bReverseLoop = True
                                Else
                                    bIsOkay = False
                                End If

                            Else
                                bReverseLoop = False
                                bIsOkay = True

                            End If

                            'Attempt to find intersection with buffer, 
                            'buffer size = 1/20th of the line length
                            If bIsOkay = False Then
                                dLengthByBuffer = pPolylineNext.Length / dBufferSize
                                pRelationalOP = CType(pPolylineNext, ESRI.ArcGIS.Geometry.ITopologicalOperator).Buffer(dLengthByBuffer)

                                If pRelationalOP.Disjoint(pOfromPoint) = True Then
                                    If pRelationalOP.Disjoint(pNToPoint) = False Then
                                        bIsOkay = True
                                        bReverseLoop = True
                                    Else
                                        bIsOkay = False
                                    End If

                                Else
                                    bReverseLoop = False
                                    bIsOkay = True

                                End If

                            End If


                            ' Without pPointTo the last line adds nothing to the sorted polyline
                            ' or the hashtable.
                            If Not pPointTo Is Nothing Then
                                If bIsOkay = True Then

                                    pPolylineStartToTo = New ESRI.ArcGIS.Geometry.PolylineClass
                                    pPolylineEndToTo = New ESRI.ArcGIS.Geometry.PolylineClass
                                    ' The last line is split at pPointTo so the output stops
                                    ' there.
                                    pPolylineStartToTo = SplitPolyline(pPolylineTemp, pPointTo, pPolylineEndToTo)

                                    pPolylinePart = New ESRI.ArcGIS.Geometry.PolylineClass
                                    pPointCollSortedEndBuffered = pPolylinePart

                                    If bReverseLoop <> bFirstTimeNoLoop Then
                                        bReversal = False
                                        lReversingPoint = pPointColl.PointCount
                                    End If

                                    If bReverseLoop = True Then
                                        pPointsinPolyline = pPolylineEndToTo
                                    Else
                                        pPointsinPolyline = pPolylineStartToTo
                                    End If


                                    intPointCount = pPointsinPolyline.PointCount - 1

                                    'now put the new vertices in a pointcollection
                                    'if reversal is found, reverse the order of the points
                                    'to be entered into the pointcollection

                                    If bReverseLoop = False Then
                                        ' Index 0 of the piece is again the shared point, so the
                                        ' forward walk starts at 1 and the reversed walk starts
                                        ' one below the end.
                                        For i = 1 To intPointCount Step 1
                                            Try
                                                pPoint = CType(pPointsinPolyline.Point(i), ESRI.ArcGIS.Geometry.IPoint)
                                                pPointColl.AddPoint(pPoint)
                                                pPointCollSortedEndBuffered.AddPoint(pPoint)
                                            Catch ex As Exception
                                                Call Write2Log("SortLineVertices:" & ex.ToString, False, -1, True, "", Nothing)
                                            End Try

                                        Next
                                    Else
                                        For i = intPointCount - 1 To 0 Step -1
                                            Try
                                                pPoint = CType(pPointsinPolyline.Point(i), ESRI.ArcGIS.Geometry.IPoint)
                                                pPointColl.AddPoint(pPoint)
                                                pPointCollSortedEndBuffered.AddPoint(pPoint)
                                            Catch ex As Exception
                                                Call Write2Log("SortLineVertices:" & ex.ToString, False, -1, True, "", Nothing)
                                            End Try

                                        Next
                                    End If

                                    bFirstTimeNoLoop = bReverseLoop

                                    ApConfigBasic.HashtableAddValue(htLineVerticesSorted, CType(lIndexCurrent, Object), pPolylinePart, False)

                                    ' The end point is snapped onto the last line and appended as
                                    ' the final vertex. It is not part of the recorded part.
                                    pPolylineTemp.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPointTo, False, _
                                                                        pNToPoint, dDistanceAlongCurve, dDistanceFromCurve, bRightSide)
                                    pPointColl.AddPoint(pNToPoint)

                                End If
                            End If

                        End If


                    Catch ex As Exception
                        Call Write2Log("SortLineVertices:" & ex.ToString, False, -1, True, "", Nothing)
                    End Try


                Next

                ' bReverse reports the orientation of the last line tested, not of the whole
                ' chain.
                bReverse = bReverseLoop
            Else 'if there is only one polyline in the list of ipolylines
                If lOIDs.Count = 1 Then
                    lIndexCurrent = lOIDs(0)
                    pPolylineTemp = htLines(lIndexCurrent)
                    Dim pPoint2distPointFrom As ESRI.ArcGIS.Geometry.IPoint = New ESRI.ArcGIS.Geometry.PointClass
                    pOfromPoint = New ESRI.ArcGIS.Geometry.PointClass
                    pNToPoint = New ESRI.ArcGIS.Geometry.PointClass
                    ' Both points are projected onto the line, and their distances along it decide
                    ' the direction, e.g. from at 15 and to at 50 runs forward.
                    pPolylineTemp.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPointFrom, False, _
                                pOfromPoint, dDistanceAlongCurve, dDistanceFromCurve, bRightSide)
                    pPolylineTemp.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPointTo, False, _
                                pNToPoint, pLength, dDistanceFromCurve, bRightSide)
                    pPointsinPolyline = pPolylineTemp
                    intPointCount = pPointsinPolyline.PointCount - 1

                    ' Equal distances take the reversed branch.
                    If dDistanceAlongCurve < pLength Then
                        bReverse = False
                        pPointColl.AddPoint(pOfromPoint)
                        For i = 0 To intPointCount Step 1
                            Try
                                pPoint = pPointsinPolyline.Point(i)
                                pPolylineTemp.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPoint, False, _
                                    pPoint2distPointFrom, dPointDistanceAlongCurve, dDistanceFromCurve, bRightSide)
                                'pointfrom = 15, topoint = 50
                                'point1 = 30
                                'point2 = 31
                                'point3 = 60
                                'add point 1 & 2 only


                                If dPointDistanceAlongCurve > dDistanceAlongCurve AndAlso dPointDistanceAlongCurve < pLength Then
                                    ' Only vertices strictly between the two distances are kept.
                                    ' The first vertex at or past the to point adds the snapped
                                    ' to point and ends the walk.
                                    pPointColl.AddPoint(pPoint)
                                ElseIf dPointDistanceAlongCurve >= pLength Then
                                    pPointColl.AddPoint(pNToPoint)
                                    Exit For
                                End If

                            Catch ex As Exception
                                Call Write2Log("SortLineVertices:" & ex.ToString, False, -1, True, "", Nothing)
                            End Try

                        Next
                    Else
                        bReverse = True
                        pPointColl.AddPoint(pOfromPoint)

                        ' This walks from the last vertex down. With from at 50, to at 15 and
                        ' vertices at 30, 31 and 60, the vertex at 60 matches neither test and is
                        ' skipped. Then 31 and 30 are added, and the first vertex at or below 15 adds
                        ' the snapped to point and stops the loop.
                        For i = intPointCount To 0 Step -1
                            Try
                                pPoint = pPointsinPolyline.Point(i)
                                pPolylineTemp.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPoint, False, _
                                    pPoint2distPointFrom, dPointDistanceAlongCurve, dDistanceFromCurve, bRightSide)
                                'pointfrom = 15, topoint = 50
                                'point1 = 30
                                'point2 = 31
                                'point3 = 60
                                'add point 3 & 2 only, in the reverse order

                                If dPointDistanceAlongCurve > pLength AndAlso dPointDistanceAlongCurve < dDistanceAlongCurve Then
                                    pPointColl.AddPoint(pPoint)
                                ElseIf dPointDistanceAlongCurve <= pLength Then
                                    pPointColl.AddPoint(pNToPoint)
                                    Exit For
                                End If
                            Catch ex As Exception
                                Call Write2Log("SortLineVertices:" & ex.ToString, False, -1, True, "", Nothing)
                            End Try

                        Next
                    End If

                End If

                ' This cleanup runs only for a single line or an empty list, and only above 8
                ' points. Any error here is ignored and the points stay as they are.
                Try
                    If pPointColl.PointCount > 8 Then
                        intCount = 0
                        Dim bNoMorePointsFound As Boolean
                        ' This removes up to three leading points: the loop stops after the third
                        ' removal or at the first point that does not touch its neighbour. The
                        ' trailing loop below works the same way from the end.
                        Do
                            bNoMorePointsFound = False
                            pOfromPoint = pPointColl.Point(0)
                            pNToPoint = pPointColl.Point(1)

                            pRelationalOP = pOfromPoint
                            ' For two points, Disjoint False means they coincide, so the first one
                            ' is a repeat.
                            If pRelationalOP.Disjoint(pNToPoint) = False Then
                                pPointColl.RemovePoints(0, 1)
                                Call Write2Log("Extral From Point Removed.", False, -1, True, "", Nothing)
                                bNoMorePointsFound = True
                            End If

                            If bNoMorePointsFound = True Then
                                intCount = intCount + 1
                            Else
                                Exit Do
                            End If
                        Loop While intCount <= 2

                        intCount = 0
                        Do
                            bNoMorePointsFound = False
                            intPointCount = pPointColl.PointCount - 1
                            pOfromPoint = pPointColl.Point(intPointCount)
                            pNToPoint = pPointColl.Point(intPointCount - 1)

                            pRelationalOP = pOfromPoint
                            If pRelationalOP.Disjoint(pNToPoint) = False Then
                                pPointColl.RemovePoints(intPointCount, 1)
                                Call Write2Log("Extral To Point Removed.", False, -1, True, "", Nothing)
                                bNoMorePointsFound = True
                            End If

                            If bNoMorePointsFound = True Then
                                intCount = intCount + 1
                            Else
                                Exit Do
                            End If
                        Loop While intCount <= 2
                    End If
                Catch ex As Exception
                End Try

                ' With an empty lOIDs, lIndexCurrent is still 0 and the empty polyline is passed
                ' under key 0.
                pPolylinePart = pPolylineSorted
                ApConfigBasic.HashtableAddValue(htLineVerticesSorted, CType(lIndexCurrent, Object), pPolylinePart, False)
            End If

        Catch ex As Exception
            Call Write2Log("SortLineVertices:" & ex.ToString, False, -1, True, "", Nothing)
        End Try
        ' On an outer error the points added so far are returned.
        Return pPolylineSorted
    End Function

End Class
