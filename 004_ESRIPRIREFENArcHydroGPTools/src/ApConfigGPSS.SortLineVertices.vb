' Gathers and orders line geometry for a network trace. GetNetFeaturesForNHDTrace turns traced
' network element IDs into the object IDs of one feature class. SortLineVertices joins an ordered
' list of lines into one polyline that runs from a start point to an end point. It decides each
' line's direction by testing which of its ends touches its neighbour in the list, and records the
' oriented piece for each OID in a table the caller passes by reference. InsertPoints densifies a
' list of distance-tagged points along a polyline. The methods share no state, and each logs
' errors through Write2Log and returns whatever it had built before the error.
Imports System.Runtime.InteropServices.Marshal
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.PRIREFEN.ArcHydroGPTools.ApConfig
Imports ESRI.PRIREFEN.ApFramework


Partial Public Class ApConfigGPSS
    Inherits ApConfigGP


    ''' <summary>
    ''' Walks the enumerator and asks the network for the class ID, user ID and sub ID of each
    ''' element. bIsJunction makes one call read every EID as the same element type, either junction
    ''' or edge. Only elements whose class ID equals pFeatureClass's ID are kept. The user ID is
    ''' used as both key and value of the returned hashtable.
    ''' </summary>
    Public Shared Function GetNetFeaturesForNHDTrace(ByVal pGeoNet As IGeometricNetwork, _
                                       ByVal pEnumNetEID As IEnumNetEID, ByVal pFeatureClass As IFeatureClass, ByVal bIsJunction As Boolean) As Hashtable

        Dim ppNetElement As INetElements = Nothing
        Dim EdgeFCID, EdgeUserID, EdgeSubID As Long
        Dim nCount As Long
        Dim FCID As Integer
        Dim lEID As Long
        Dim htEdges As New Hashtable

        Try
            ppNetElement = pGeoNet.Network
            nCount = 0
            lEID = pEnumNetEID.Next
            FCID = pFeatureClass.FeatureClassID
            ' An EID of 0 ends the enumeration, so an empty enumerator gives an empty table.
            Do Until lEID = 0
                nCount = nCount + 1
                If bIsJunction Then
                    ppNetElement.QueryIDs(CInt(lEID), esriElementType.esriETJunction, _
                   EdgeFCID, EdgeUserID, EdgeSubID)
                Else
                    ppNetElement.QueryIDs(CInt(lEID), esriElementType.esriETEdge, _
                   EdgeFCID, EdgeUserID, EdgeSubID)
                End If

                ' Elements that belong to any other feature class in the trace are skipped here.
                If EdgeFCID = FCID Then
                    ApConfigBasic.HashtableAddValue(htEdges, EdgeUserID, EdgeUserID, False)
                End If

                lEID = pEnumNetEID.Next
            Loop

        Catch ex As Exception
            ' On an error the loop stops, and the table returned below holds only the IDs gathered
            ' before it.
            Write2Log("GetNetFeatures:" + ex.ToString(), True, -1L, True, "", Nothing)
        Finally
            ' The INetElements reference taken from pGeoNet.Network is released here, whether or
            ' not the loop finished.
            If ppNetElement IsNot Nothing Then
                ReleaseComObject(ppNetElement)
                ppNetElement = Nothing
            End If
            ' A full garbage collection runs after every call, successful or not.
            GC.Collect()
        End Try

        Return htEdges

    End Function

    ''' <summary>
    ''' Returns lPoints with extra points placed between each pair of consecutive points whose S
    ''' values differ by more than dCellSize. S is read as a distance along pPolyline, and each new
    ''' point takes X, Y and, for Z-aware lines, Z from the polyline at that distance. An input with
    ''' fewer than two points gives an empty list.
    ''' </summary>
    Private Shared Function InsertPoints(ByVal pPolyline As IPolyline, ByVal lPoints As List(Of PointElev), ByVal nIntervals As Integer, ByVal dCellSize As Double) As List(Of PointElev)

        Dim pPoint As IPoint = New PointClass
        Dim lPointsNew As List(Of PointElev) = New List(Of PointElev)
        Dim dInterval, dS As Double
        Dim nPointCount, i, j As Integer
        Dim bIsZAware As Boolean = False

        Try

            If CType(pPolyline, IZAware).ZAware Then
                bIsZAware = True
            End If

            ' A zero or negative count falls back to 5 pieces per gap.
            If nIntervals <= 0 Then  ' Too small cell size
                nIntervals = 5
            End If
            lPointsNew = New List(Of PointElev)
            'Loop through the existing 2D points of the line and insert new points between them
            nPointCount = lPoints.Count
            ' The count is reduced per segment below, so the requested value is kept here and
            ' restored at the start of each gap.
            Dim nIntervalsAsked As Integer = nIntervals
            For i = 0 To nPointCount - 2
                Try
                    Dim pNewPoint As PointElev
                    Dim pPoint1 As PointElev = lPoints.Item(i)
                    Dim pPoint2 As PointElev = lPoints.Item(i + 1) 'Next verties of the line

                    'add the first point to the collection
                    lPointsNew.Add(pPoint1)
                    dS = pPoint1.S
                    ' For example, S values 0 and 100 with dCellSize 30 and 5 intervals give 100/5
                    ' = 20, which is below 30. The count then becomes Floor(100/30) = 3 with a
                    ' step of 33.33, and new points go in at S 33.33 and 66.67.
                    dInterval = pPoint2.S - dS

                    ' A gap no longer than one cell gets no new points, and its two ends are
                    ' simply copied.
                    If dInterval > dCellSize Then
                        nIntervals = nIntervalsAsked
                        Dim dInt As Double = dInterval / nIntervals
                        If dInt < dCellSize Then
                            ' The reduced count holds for this segment only.
                            nIntervals = CInt(Math.Floor(dInterval / dCellSize))
                            ' Because dInterval exceeds dCellSize here, Floor gives at least 1.
                            ' When it gives exactly 1, for example a gap of 50 with a cell of 30,
                            ' the whole gap is one piece and the check below inserts nothing.
                            dInt = dInterval / nIntervals
                        End If
                        If dInt >= dCellSize Then

                            If nIntervals > 1 Then
                                For j = 1 To nIntervals - 1
                                    Dim dSNew As Double = dS + dInt * j
                                    ' With asRatio False, dSNew is a distance along the line.
                                    ' pPoint is one object that every query overwrites, so its
                                    ' coordinates are copied into a new PointElev each time.
                                    pPolyline.QueryPoint(esriSegmentExtension.esriNoExtension, dSNew, False, pPoint)
                                    pNewPoint = New PointElev
                                    pNewPoint.S = dSNew
                                    pNewPoint.X = pPoint.X
                                    pNewPoint.Y = pPoint.Y
                                    If bIsZAware Then 'Add Z
                                        pNewPoint.Z = pPoint.Z
                                    End If
                                    ' Inserted points carry IsUserPoint False, while input points
                                    ' keep whatever flag they already had.
                                    pNewPoint.IsUserPoint = False
                                    lPointsNew.Add(pNewPoint)
                                Next
                            End If
                        End If
                    End If
                    'add the last point
                    If i = nPointCount - 2 Then
                        ' The second point of each pair is otherwise added only as the first point
                        ' of the next pair, so the final input point is appended once, on the last
                        ' pair.
                        lPointsNew.Add(pPoint2)
                    End If

                Catch ex1 As Exception
                    ' A failing pair is logged and skipped, and its first point may already be in
                    ' the list.
                    Write2Log("InertPoints:" + ex1.ToString(), False, -1L, True, "", Nothing)
                End Try
            Next

        Catch ex As Exception
            Write2Log("InertPoints:" + ex.ToString(), False, -1L, True, "", Nothing)

        End Try

        Return lPointsNew
    End Function

    ''' <summary>
    ''' Joins the lines named by lOIDs, in list order, into one polyline from pPointFrom to
    ''' pPointTo, taking each line's geometry from htLines by OID. With several lines, the first is
    ''' cut at pPointFrom, the last is cut at pPointTo, and lines in between are taken whole; each
    ''' line read against its stored direction is reversed, and htLineVerticesSorted receives each
    ''' oriented piece under its OID. With one line, only the stretch between the projections of the
    ''' two points is kept. The table passed in is replaced by a new one.
    ''' </summary>
    Public Shared Function SortLineVertices(ByVal lOIDs As List(Of Long), _
                                        ByVal htLines As Hashtable, _
                                        ByVal pPointFrom As IPoint, _
                                        ByVal pPointTo As IPoint, _
                                        ByRef htLineVerticesSorted As Hashtable) As IPolyline

        Dim pReturnPolyLine As IPolyline = Nothing
        Try
            htLineVerticesSorted = New Hashtable
            pReturnPolyLine = New PolylineClass
            Dim LineSegmentLeft As IPolyline = New PolylineClass
            Dim LineSegmentRight As IPolyline = New PolylineClass
            Dim pReturnPointCollection As IPointCollection = pReturnPolyLine
            Dim m_UseSingularPart As Boolean
            Dim dOID As Long
            Dim pSortedLine As IPolyline
            Dim dDistFrom, dDistTo, dDistFromCurve, dVertexDistance As Double
            Dim bRight As Boolean

            Dim pRelationOps As IRelationalOperator = pPointFrom
            Dim n As Integer = lOIDs.Count
            If n > 1 Then
                For i As Integer = 0 To n - 1
                    dOID = lOIDs.Item(i)
                    ' A missing OID gives Nothing, which fails at the Z-aware test. That test sits
                    ' outside the per-line Try, so the outer handler catches the error and the
                    ' whole walk ends.
                    Dim idLine As IPolyline = htLines.Item(dOID)

                    ' The result becomes Z-aware as soon as any line in the chain is Z-aware, and
                    ' it is never switched back.
                    If CType(idLine, IZAware).ZAware Then
                        CType(pReturnPolyLine, IZAware).ZAware = True
                    End If

                    Dim pPointFrom1 As IPoint
                    Dim pPointTo1 As IPoint
                    Dim bConnected As Boolean
                    Try
                        ' Every line except the last is oriented by how it meets the next line;
                        ' the last is oriented by how it meets the previous one.
                        If i < n - 1 Then
                            Dim dOidNext As Long = lOIDs.Item(i + 1)
                            Dim pNextLine As IPolyline = htLines.Item(dOidNext)
                            pPointFrom1 = New PointClass
                            pPointTo1 = New PointClass
                            idLine.QueryFromPoint(pPointFrom1)
                            idLine.QueryToPoint(pPointTo1)
                            pRelationOps = pNextLine
                            ' If this line's from point touches the next line, the line runs
                            ' backwards along the chain and is read in reverse, with
                            ' m_UseSingularPart True. If only its to point touches, the line is
                            ' read as stored.
                            If pRelationOps.Disjoint(pPointFrom1) Then
                                If Not pRelationOps.Disjoint(pPointTo1) Then
                                    bConnected = True
                                    m_UseSingularPart = False
                                Else
                                    bConnected = False
                                End If
                            Else
                                m_UseSingularPart = True
                                bConnected = True
                            End If

                            ' When neither end touches, both ends are retried against a buffer of
                            ' one twentieth of the next line's length, for example 25 units around
                            ' a 500-unit line.
                            If Not bConnected Then

                                Dim dBuffer As Double = pNextLine.Length / 20
                                pRelationOps = CType(pNextLine, ITopologicalOperator).Buffer(dBuffer)
                                If pRelationOps.Disjoint(pPointFrom1) Then
                                    If Not pRelationOps.Disjoint(pPointTo1) Then
                                        bConnected = True
                                        m_UseSingularPart = False
                                    Else
                                        bConnected = False
                                    End If
                                Else
                                    m_UseSingularPart = True
                                    bConnected = True
                                End If

                            End If

                            ' A line whose ends reach the next line neither directly nor through
                            ' the buffer adds nothing to the result or to the table.
                            If bConnected Then
                                If i = 0 Then
                                    ' The first line is cut at the start point. A forward line
                                    ' continues with LineSegmentRight read in order, and a
                                    ' reversed line continues with LineSegmentLeft read backwards.
                                    LineSegmentLeft = SplitPolyline(idLine, pPointFrom, LineSegmentRight)
                                    ' Snaps pPointFrom onto the line and writes the snapped point
                                    ' into pPointFrom1, replacing the line's from point queried
                                    ' above.
                                    idLine.QueryPointAndDistance( _
                                        esriSegmentExtension.esriNoExtension, _
                                        pPointFrom, False, _
                                        pPointFrom1, _
                                        dDistFrom, dDistFromCurve, bRight)
                                    Dim pCollection As IPointCollection
                                    If m_UseSingularPart Then
                                        pCollection = LineSegmentLeft
                                    Else
                                        pCollection = LineSegmentRight
                                    End If
                                    Dim np As Integer = pCollection.PointCount - 1
                                    If Not m_UseSingularPart Then
                                        For p As Integer = 0 To np
                                            Try
                                                Dim pRevPoint As IPoint = pCollection.Point(p)
                                                pReturnPointCollection.AddPoint(pRevPoint)
                                            Catch ex2 As Exception
                                                Write2Log("SortLineVertices:" + ex2.ToString(), False, -1L, True, "", Nothing)
                                            End Try
                                        Next
                                        pSortedLine = New PolylineClass
                                        ' For a forward first line, the table stores the
                                        ' LineSegmentRight object itself, not a copy.
                                        pSortedLine = LineSegmentRight
                                    Else
                                        ' For a reversed line, a new polyline is filled in the
                                        ' same reversed order as the result, so the table entry
                                        ' and the result agree.
                                        pSortedLine = New PolylineClass
                                        Dim pdesPointCollection As IPointCollection = pSortedLine
                                        For p As Integer = np To 0 Step -1
                                            Try
                                                Dim pRevPoint As IPoint = pCollection.Point(p)
                                                pReturnPointCollection.AddPoint(pRevPoint)
                                                pdesPointCollection.AddPoint(pRevPoint)
                                            Catch ex2 As Exception
                                                Write2Log("SortLineVertices:" + ex2.ToString(), False, -1L, True, "", Nothing)
                                            End Try
                                        Next
                                    End If
                                    ApConfigBasic.HashtableAddValue(htLineVerticesSorted, dOID, pSortedLine, False)
                                ElseIf i < n - 1 Then
                                    pSortedLine = New PolylineClass
                                    ' For a forward line, the table stores the idLine object taken
                                    ' from htLines itself.
                                    pSortedLine = idLine
                                    Dim pCollection As IPointCollection = idLine
                                    Dim np As Integer = pCollection.PointCount - 1
                                    If Not m_UseSingularPart Then
                                        For p As Integer = 0 To np
                                            Try
                                                Dim pRevPoint As IPoint = pCollection.Point(p)
                                                pReturnPointCollection.AddPoint(pRevPoint)
                                            Catch ex2 As Exception
                                                Write2Log("SortLineVertices:" + ex2.ToString(), False, -1L, True, "", Nothing)
                                            End Try
                                        Next
                                    Else
                                        pSortedLine = New PolylineClass
                                        Dim pdesPointCollection As IPointCollection = pSortedLine
                                        For p As Integer = np To 0 Step -1
                                            Try
                                                Dim pRevPoint As IPoint = pCollection.Point(p)
                                                pReturnPointCollection.AddPoint(pRevPoint)
                                                pdesPointCollection.AddPoint(pRevPoint)
                                            Catch ex2 As Exception
                                                Write2Log("SortLineVertices:" + ex2.ToString(), False, -1L, True, "", Nothing)
                                            End Try
                                        Next
                                    End If
                                    ApConfigBasic.HashtableAddValue(htLineVerticesSorted, dOID, pSortedLine, False)
                                End If
                            End If
                        Else
                            ' The last line uses the mirror of the test above. If its to point
                            ' touches the previous line, it runs backwards (m_UseSingularPart
                            ' True); if its from point touches, it runs forward.
                            Dim dOidPrev As Long = lOIDs.Item(i - 1)
                            Dim pPrevLine As IPolyline = htLines.Item(dOidPrev)
                            pPointFrom1 = New PointClass
                            pPointTo1 = New PointClass
                            idLine.QueryFromPoint(pPointFrom1)
                            idLine.QueryToPoint(pPointTo1)
                            pRelationOps = pPrevLine
                            bConnected = False
                            If pRelationOps.Disjoint(pPointFrom1) Then
                                If Not pRelationOps.Disjoint(pPointTo1) Then
                                    bConnected = True
                                    m_UseSingularPart = True
                                Else
                                    bConnected = False
                                End If
                            Else
                                m_UseSingularPart = False
                                bConnected = True
                            End If
                            If Not bConnected Then

                                ' This is the same one-twentieth buffer fallback as above,
                                ' measured on the previous line.
                                Dim dBuffer As Double = pPrevLine.Length / 20
                                pRelationOps = CType(pPrevLine, ITopologicalOperator).Buffer(dBuffer)
                                If pRelationOps.Disjoint(pPointFrom1) Then
                                    If Not pRelationOps.Disjoint(pPointTo1) Then
                                        bConnected = True
                                        m_UseSingularPart = True
                                    Else
                                        bConnected = False
                                    End If
                                Else
                                    m_UseSingularPart = False
                                    bConnected = True
                                End If

                            End If
                            If bConnected Then
                                LineSegmentLeft = New PolylineClass
                                LineSegmentRight = New PolylineClass
                                ' The last line is cut at the end point. A reversed line is read
                                ' from LineSegmentRight backwards, and a forward line from
                                ' LineSegmentLeft in order.
                                LineSegmentLeft = SplitPolyline(idLine, pPointTo, LineSegmentRight)
                                pSortedLine = New PolylineClass
                                Dim pdesPointCollection As IPointCollection = pSortedLine

                                Dim pCollection As IPointCollection
                                If m_UseSingularPart Then
                                    pCollection = LineSegmentRight

                                Else
                                    pCollection = LineSegmentLeft
                                End If
                                Dim np As Integer = pCollection.PointCount - 1
                                If Not m_UseSingularPart Then
                                    For p As Integer = 0 To np
                                        Try
                                            Dim pRevPoint As IPoint = pCollection.Point(p)
                                            pReturnPointCollection.AddPoint(pRevPoint)
                                            pdesPointCollection.AddPoint(pRevPoint)

                                        Catch ex2 As Exception
                                            Write2Log("SortLineVertices:" + ex2.ToString(), False, -1L, True, "", Nothing)
                                        End Try
                                    Next
                                Else
                                    For p As Integer = np To 0 Step -1
                                        Try
                                            Dim pRevPoint As IPoint = pCollection.Point(p)
                                            pReturnPointCollection.AddPoint(pRevPoint)
                                            pdesPointCollection.AddPoint(pRevPoint)

                                        Catch ex2 As Exception
                                            Write2Log("SortLineVertices:" + ex2.ToString(), False, -1L, True, "", Nothing)
                                        End Try
                                    Next
                                End If
                                ApConfigBasic.HashtableAddValue(htLineVerticesSorted, dOID, pSortedLine, False)
                                ' Snaps pPointTo onto the line and appends the snapped point as
                                ' the final vertex of the chain, after the vertices of the cut
                                ' piece.
                                idLine.QueryPointAndDistance( _
                                       esriSegmentExtension.esriNoExtension, _
                                       pPointTo, False, _
                                       pPointTo1, _
                                       dDistFrom, dDistFromCurve, bRight)

                                pReturnPointCollection.AddPoint(pPointTo1)

                            End If

                        End If
                    Catch ex As Exception
                        ' An error on one line is logged and the walk goes on to the next line, so
                        ' the result can skip that line.
                        Write2Log("SortLineVertices:" + ex.ToString(), False, -1L, True, "", Nothing)
                    End Try
                Next

            Else
                ' An empty list skips this block and yields an empty polyline.
                If n = 1 Then
                    dOID = lOIDs.Item(0)
                    Dim idLine As IPolyline = htLines.Item(dOID)

                    Dim pPointIn As IPoint = New PointClass
                    Dim pPointFrom1 As IPoint = New PointClass
                    Dim pPointTo1 As IPoint = New PointClass
                    Dim nVertices As Integer
                    Dim np As Integer
                    ' With asRatio False, dDistFrom and dDistTo are distances along the line of
                    ' the two projected points, and their order decides whether the vertices are
                    ' walked forward or backward.
                    idLine.QueryPointAndDistance( _
                           esriSegmentExtension.esriNoExtension, _
                           pPointFrom, False, _
                           pPointFrom1, _
                           dDistFrom, dDistFromCurve, bRight)
                    idLine.QueryPointAndDistance( _
                         esriSegmentExtension.esriNoExtension, _
                         pPointTo, False, _
                         pPointTo1, _
                         dDistTo, dDistFromCurve, bRight)

                    Dim pVertexCollection As IPointCollection = idLine
                    nVertices = pVertexCollection.PointCount - 1

                    ' Example: vertices lie at distances 0, 30, 60 and 100, the start projects to
                    ' 10 and the end to 70. The result is the snapped start, the vertices at 30
                    ' and 60, and then the snapped end, added when the vertex at 100 is reached.
                    If dDistFrom < dDistTo Then
                        pReturnPointCollection.AddPoint(pPointFrom1)

                        For np = 0 To nVertices
                            Try
                                Dim pRevPoint As IPoint = pVertexCollection.Point(np)
                                ' Each vertex is projected back onto the line so that its distance
                                ' along the line can be compared with the two projections.
                                idLine.QueryPointAndDistance( _
                                     esriSegmentExtension.esriNoExtension, _
                                     pRevPoint, False, _
                                     pPointIn, _
                                     dVertexDistance, dDistFromCurve, bRight)

                                ' Only vertices strictly between the two projections are added.
                                ' The first vertex at or beyond dDistTo appends the snapped end
                                ' point and ends the walk.
                                If dVertexDistance > dDistFrom And dVertexDistance < dDistTo Then
                                    pReturnPointCollection.AddPoint(pRevPoint)
                                ElseIf dVertexDistance >= dDistTo Then
                                    pReturnPointCollection.AddPoint(pPointTo1)
                                    Exit For
                                End If
                            Catch ex2 As Exception
                                Write2Log("SortLineVertices:" + ex2.ToString(), False, -1L, True, "", Nothing)
                            End Try
                        Next

                    Else
                        ' Equal distances also land here. The walk then adds no vertex and appends
                        ' the snapped end at the first vertex at or before that distance, which
                        ' gives two coincident points.
                        pReturnPointCollection.AddPoint(pPointFrom1)
                        For np = nVertices To 0 Step -1
                            Try
                                Dim pRevPoint As IPoint = pVertexCollection.Point(np)
                                idLine.QueryPointAndDistance( _
                                     esriSegmentExtension.esriNoExtension, _
                                     pRevPoint, False, _
                                     pPointIn, _
                                     dVertexDistance, dDistFromCurve, bRight)

                                ' This mirrors the forward walk: the snapped end point is
                                ' appended at the first vertex at or before dDistTo.
                                If dVertexDistance > dDistTo And dVertexDistance < dDistFrom Then
                                    pReturnPointCollection.AddPoint(pRevPoint)
                                ElseIf dVertexDistance <= dDistTo Then
                                    pReturnPointCollection.AddPoint(pPointTo1)
                                    Exit For
                                End If
                            Catch ex2 As Exception
                                Write2Log("SortLineVertices:" + ex2.ToString(), False, -1L, True, "", Nothing)
                            End Try
                        Next
                    End If

                End If
                'remove extral possible duplicate points
                Try
                    ' Trimming runs only in the one-line or empty case, and only for results of
                    ' more than 8 points. Up to three leading points that touch the point after
                    ' them are removed, then up to three trailing points that touch the point
                    ' before them. The counter stops each loop after its third removal.
                    If pReturnPointCollection.PointCount > 8 Then

                        Dim nn As Integer = 0
                        Do
                            Dim bRemovedExtralFromPoint As Boolean = False

                            Dim pFrom As IPoint = pReturnPointCollection.Point(0)
                            Dim pNext As IPoint = pReturnPointCollection.Point(1)
                            pRelationOps = pFrom
                            If Not pRelationOps.Disjoint(pNext) Then
                                pReturnPointCollection.RemovePoints(0, 1)
                                Write2Log("Extral From Point Removed.", False, -1L, True, "", Nothing)
                                bRemovedExtralFromPoint = True
                            End If
                            If Not bRemovedExtralFromPoint Then  'finished removing duplicate point
                                Exit Do
                            Else
                                nn = nn + 1
                            End If
                        Loop While (nn <= 2)

                        ' The counter is reset so that the tail gets its own limit of three
                        ' removals.
                        nn = 0
                        Do
                            Dim bRemovedExtralToPoint As Boolean = False
                            Dim np As Integer = pReturnPointCollection.PointCount - 1
                            Dim pTo As IPoint = pReturnPointCollection.Point(np)
                            Dim pPrevious As IPoint = pReturnPointCollection.Point(np - 1)
                            pRelationOps = pTo
                            If Not pRelationOps.Disjoint(pPrevious) Then
                                pReturnPointCollection.RemovePoints(np, 1)
                                Write2Log("Extral To Point Removed.", False, -1L, True, "", Nothing)
                                bRemovedExtralToPoint = True
                            End If
                            If Not bRemovedExtralToPoint Then
                                Exit Do
                            Else
                                nn = nn + 1
                            End If
                        Loop While (nn <= 2)

                    End If
                Catch ex3 As Exception
                End Try
                ' Only this path stores the whole result in the table. With an empty list dOID is
                ' still 0, so the empty polyline is passed under key 0.
                pSortedLine = pReturnPolyLine
                ApConfigBasic.HashtableAddValue(htLineVerticesSorted, dOID, pSortedLine, False)
            End If
        Catch ex As Exception
            ' An error outside the per-line handlers is logged, and the polyline built up to that
            ' point is returned.
            Write2Log("SortLineVertices:" + ex.ToString(), False, -1L, True, "", Nothing)
        End Try
        Return pReturnPolyLine

    End Function


End Class
