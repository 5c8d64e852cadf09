' Builds paths from a cost line to river features and gathers geometry and network results for
' hydrologic tracing. GetLine2River2 and GetLine2River3 cut a polyline at a river crossing and
' report the crossing and its fractional position through ByRef arguments. GetLine2River2 uses any
' river that crosses the line, while GetLine2River3 first narrows to at most three rivers whose
' start points lie closest to the line's start. The network helpers turn trace element IDs into
' object IDs of one feature class. MergePolyShapeA unions a polygon with the aggregated watershed
' matching the catchment that contains an outlet point. Most errors are caught and logged or
' ignored, so callers must check for Nothing results.
Imports System.Math
Imports System.Runtime.InteropServices
Imports ESRI.PRIREFEN.ApFramework.ApConfigBasic
Imports ESRI.PRIREFEN.ApHydro.ApConfig
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.ArcGIS.NetworkAnalysis
<CLSCompliant(False)>
Public Class ApHydroConfig
    Inherits ApConfig

    ''' <summary>
    ''' Finds the crossing of pLineCost with a river feature that lies nearest the line's start and
    ''' returns a copy of the line cut off there. QueryPointAndDistance is called with asRatio True,
    ''' so dMinDist comes back as a fraction of the line's length (0 at start, 1 at end), not a map
    ''' distance. With no crossing, dMinDist stays Double.MaxValue and pPointIntersect keeps the
    ''' caller's value; if that value was Nothing, the result is Nothing.
    ''' </summary>
    Public Shared Function GetLine2River2(ByVal pFCRiver As IFeatureClass, ByVal pLineCost As IPolyline, ByRef pPointIntersect As IPoint, ByRef dMinDist As Double) As IPolyline
        Dim pFCur As IFeatureCursor
        Dim pNewLine1 As IPolyline
        Dim bool1, bool2 As Boolean
        Dim dblRadius1, dblRadius2 As Double
        Dim lngStart As Double = DateTime.Now.Ticks
        Dim dPtsDist As Double
        Dim pSpatialFilter As ISpatialFilter
        Dim pTopoOp As ITopologicalOperator
        Dim pRelOp As IRelationalOperator
        Dim pFNext As IFeature
        Dim pPtsIntersect As IPointCollection
        Dim pPoint As IPoint
        Dim sMsg As String
        Dim PolylineCopy As IPolyline
        Dim pGeoClone As IClone
        Dim i As Integer
        Dim iPtsCnt As Integer
        Dim pPt1, pToPoint1 As IPointCollection
        Dim pPoint1, pLastPoint As IPoint


        Try
            pTopoOp = pLineCost

            pRelOp = pLineCost
            ' Starting at MaxValue makes the first crossing found always win.
            dMinDist = Double.MaxValue
            pSpatialFilter = New SpatialFilter
            pSpatialFilter.Geometry = pLineCost
            pSpatialFilter.GeometryField = pFCRiver.ShapeFieldName
            pSpatialFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
            ' Only rivers touching the line come back, so the intersection below runs on
            ' candidates alone.
            pFCur = pFCRiver.Search(pSpatialFilter, False)
            pFNext = pFCur.NextFeature
            pPoint1 = New PointClass

            Do While Not pFNext Is Nothing
                Try
                    PolylineCopy = pFNext.Shape
                    ' A 0-dimension intersection yields the crossing points; a feature whose
                    ' geometry fails here is skipped by the empty Catch.
                    pPtsIntersect = pTopoOp.Intersect(PolylineCopy, esriGeometryDimension.esriGeometry0Dimension)
                    iPtsCnt = pPtsIntersect.PointCount
                    If iPtsCnt > 0 Then
                        For i = 0 To iPtsCnt - 1
                            pPoint = pPtsIntersect.Point(i)
                            ' pPoint1 receives the snapped point and dblRadius2 the offset from
                            ' the line; only dPtsDist, the fraction along the line, is used.
                            pLineCost.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPoint, True, pPoint1, dPtsDist, dblRadius2, bool2)
                            ' Strict less-than keeps the first of several crossings at the same
                            ' fraction.
                            If dPtsDist < dMinDist Then
                                dMinDist = dPtsDist
                                pPointIntersect = pPoint
                            End If
                        Next i
                    End If
                Catch ex As Exception
                End Try
                pFNext = pFCur.NextFeature
            Loop

            If Not pPointIntersect Is Nothing Then
                pPt1 = pLineCost
                pNewLine1 = New PolylineClass
                pToPoint1 = pNewLine1
                pPt1 = pLineCost
                iPtsCnt = pPt1.PointCount

                ' Copies vertices from the start until the first one beyond dMinDist, then appends
                ' the crossing and stops. Example: vertices at fractions 0, 0.3, 0.6 and 1.0 with
                ' crossings at 0.45 and 0.8 give dMinDist 0.45; vertices 0 and 0.3 are copied, 0.6
                ' triggers adding the crossing, and the result has three points. If every vertex
                ' lies at or before the fraction, the crossing is not appended.
                For i = 0 To iPtsCnt - 1
                    Try
                        pPoint = pPt1.Point(i)
                        pLineCost.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPoint, True, pPoint1, dPtsDist, dblRadius2, bool2)
                        If dPtsDist <= dMinDist Then
                            pToPoint1.AddPoint(pPoint)
                        Else
                            pToPoint1.AddPoint(pPointIntersect)
                            Exit For
                        End If
                    Catch ex As Exception
                    End Try
                Next
            End If
        Catch ex As Exception
        Finally
            ' The cursor is a COM object and is released here on every exit path.
            If pFCur IsNot Nothing Then
                Marshal.ReleaseComObject(pFCur)
                pFCur = Nothing
            End If
            ' Elapsed time since lngStart is logged only when bit 1 of ProgDebugLevel is set.
            If (ApConfigBasic.ProgDebugLevel And 1) = 1 Then
                ApConfig.Write2Log("doRaindropTrace: ", True, lngStart, True, "", Nothing)
            End If
        End Try
        Return pNewLine1
    End Function


    ''' <summary>
    ''' Like GetLine2River2, but looks for crossings only on the up to three rivers whose start
    ''' points are nearest, in map units, to the start of pLineCost. On return dMinDist is again a
    ''' fraction along pLineCost, and pPointIntersect is taken from the river geometry rather than
    ''' from the raw crossing.
    ''' </summary>
    Public Shared Function GetLine2River3(ByVal pFCRiver As IFeatureClass, ByVal pLineCost As IPolyline, ByRef pPointIntersect As IPoint, ByRef dMinDist As Double) As IPolyline
        Dim pFCur As IFeatureCursor
        Dim pNewLine1 As IPolyline
        Dim bool1, bool2 As Boolean
        Dim dblRadius1, dblRadius2 As Double
        Dim dPtsDist As Double
        Dim dMinDist1 As Double = Double.MaxValue
        Dim dMinDist2 As Double = Double.MaxValue
        Dim pSpatialFilter As ISpatialFilter
        Dim pTopoOp As ITopologicalOperator
        Dim pRelOp As IRelationalOperator
        Dim pFNext As IFeature
        Dim pPtsIntersect As IPointCollection
        Dim pPoint, pPointFrom As IPoint
        Dim sMsg As String
        Dim PolylineCopy As IPolyline
        Dim pGeoClone As IClone
        Dim i As Integer
        Dim iPtsCnt As Integer
        Dim pPt1, pToPoint1 As IPointCollection
        Dim pLastPoint As IPoint
        Dim pPtFrom As IPoint = New PointClass
        Dim pFeaturesHT As New Hashtable
        Dim lngStart As Double = DateTime.Now.Ticks
        Dim pRiverFeature As IPolyline


        Try
            pTopoOp = pLineCost

            pRelOp = pLineCost
            dMinDist = Double.MaxValue
            ' pPtFrom is the cost line's start point, compared below with each river's start
            ' point.
            pLineCost.QueryFromPoint(pPtFrom)
            pSpatialFilter = New SpatialFilter
            pSpatialFilter.Geometry = pLineCost
            pSpatialFilter.GeometryField = pFCRiver.ShapeFieldName
            pSpatialFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
            pFCur = pFCRiver.Search(pSpatialFilter, False)
            pFNext = pFCur.NextFeature
            pPointFrom = New PointClass

            Do While Not pFNext Is Nothing
                Try
                    pRiverFeature = pFNext.Shape
                    pRiverFeature.QueryFromPoint(pPointFrom)
                    dPtsDist = GetPointsDistance(pPointFrom, pPtFrom)
                    ' The positive test drops rivers that start exactly at the line's start, and
                    ' also the -9999 that GetPointsDistance returns on failure.
                    If dPtsDist > 0 Then
                        ' Slots 1 to 3 keep the three nearest features; a nearer one takes its
                        ' slot and the earlier holders move down one slot. In this pass
                        ' dMinDist is a map distance.
                        If dPtsDist < dMinDist Then
                            ' Example with start distances 50, 30 and 40 for rivers A, B and C: A
                            ' takes slot 1; B takes slot 1 and pushes A to slot 2; C is under 50
                            ' but not under 30, so A moves to slot 3 and C takes slot 2, leaving
                            ' B, C, A.
                            dMinDist2 = dMinDist1
                            dMinDist1 = dMinDist
                            dMinDist = dPtsDist
                            If pFeaturesHT.ContainsKey(2) Then HashtableAddValue(pFeaturesHT, 3, pFeaturesHT(2), True)
                            If pFeaturesHT.ContainsKey(1) Then HashtableAddValue(pFeaturesHT, 2, pFeaturesHT(1), True)
                            HashtableAddValue(pFeaturesHT, 1, pRiverFeature, True)
                        ElseIf dPtsDist < dMinDist1 Then
                            dMinDist2 = dMinDist1
                            dMinDist1 = dPtsDist
                            If pFeaturesHT.ContainsKey(2) Then HashtableAddValue(pFeaturesHT, 3, pFeaturesHT(2), True)
                            HashtableAddValue(pFeaturesHT, 2, pRiverFeature, True)
                        ElseIf dPtsDist < dMinDist2 Then
                            dMinDist2 = dPtsDist
                            HashtableAddValue(pFeaturesHT, 3, pRiverFeature, True)
                        End If
                    End If
                Catch ex As Exception
                End Try
                pFNext = pFCur.NextFeature
            Loop
            ' Reset so that the second pass compares fractions along the line, not the map
            ' distances used above.
            dMinDist = Double.MaxValue

            ' Hashtable values do not come back in slot order, so among crossings at exactly the
            ' same fraction, the one kept depends on enumeration order.
            For Each pRiverFeature In pFeaturesHT.Values
                Try
                    pPtsIntersect = pTopoOp.Intersect(pRiverFeature, esriGeometryDimension.esriGeometry0Dimension)
                    iPtsCnt = pPtsIntersect.PointCount
                    If iPtsCnt > 0 Then
                        For i = 0 To iPtsCnt - 1
                            pPoint = pPtsIntersect.Point(i)
                            ' pPointFrom is reused here as the output point; dPtsDist is the
                            ' fraction along pLineCost.
                            pLineCost.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPoint, True, pPointFrom, dPtsDist, dblRadius2, bool2)
                            If dPtsDist < dMinDist Then
                                dMinDist = dPtsDist
                                ' The point on the river nearest the crossing is written into
                                ' pPointIntersect; dPtsDist is overwritten, but dMinDist already
                                ' holds the fraction used for cutting.
                                pRiverFeature.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPoint, True, pPointIntersect, dPtsDist, dblRadius2, bool2)
                            End If
                        Next i
                    End If
                Catch ex As Exception
                End Try
            Next

            If Not pPointIntersect Is Nothing Then
                pPt1 = pLineCost
                pNewLine1 = New PolylineClass
                pToPoint1 = pNewLine1
                pPt1 = pLineCost
                iPtsCnt = pPt1.PointCount

                ' The same cut as in GetLine2River2: vertices up to dMinDist, then the crossing
                ' point, then stop.
                For i = 0 To iPtsCnt - 1
                    Try
                        pPoint = pPt1.Point(i)
                        pLineCost.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPoint, True, pPointFrom, dPtsDist, dblRadius2, bool2)
                        If dPtsDist <= dMinDist Then
                            pToPoint1.AddPoint(pPoint)
                        Else
                            pToPoint1.AddPoint(pPointIntersect)
                            Exit For
                        End If
                    Catch ex As Exception
                    End Try
                Next
            End If
        Catch ex As Exception
        Finally
            If pFCur IsNot Nothing Then
                Marshal.ReleaseComObject(pFCur)
                pFCur = Nothing
            End If
            If (ApConfigBasic.ProgDebugLevel And 1) = 1 Then
                ApConfig.Write2Log("doRaindropTrace: ", True, lngStart, True, "", Nothing)
            End If
        End Try
        Return pNewLine1
    End Function

    ''' <summary>
    ''' Planar Euclidean distance from X and Y only; points (0,0) and (3,4) give 5. Any exception,
    ''' such as a Nothing point, returns -9999.0 instead, so callers must treat a negative result as
    ''' failure.
    ''' </summary>
    Public Shared Function GetPointsDistance(ByVal pPoint1 As IPoint, ByVal pPoint2 As IPoint) As Double
        Dim dX, dY As Double
        Dim e As Exception
        Try
            dX = pPoint1.X - pPoint2.X
            dY = pPoint1.Y - pPoint2.Y
            Return Math.Sqrt(dX * dX + dY * dY)
        Catch ex As Exception
            e = ex
            Return -9999.0
        End Try
    End Function
    ''' <summary>
    ''' Returns the crossing points of the two polylines as a point collection; on failure it logs
    ''' the error and returns Nothing.
    ''' </summary>
    Public Shared Function GetIntersectPoints(ByVal pPolyLine1 As IPolyline, ByVal pPolyLine2 As IPolyline, ByVal bOnlyOne As Boolean, ByVal htParams As Hashtable) As IPointCollection
        Dim valueRet As IPointCollection
        Try
            Dim pTopo As ITopologicalOperator = pPolyLine1
            valueRet = pTopo.Intersect(pPolyLine2, esriGeometryDimension.esriGeometry0Dimension)
        Catch ex As Exception
            Write2Log("GetIntersectPoints:" & ex.ToString, True, -1, True, "", Nothing)
        End Try
        Return valueRet
    End Function

    ''' <summary>
    ''' Maps network element IDs from a trace to object IDs of one feature class. Each element is
    ''' read as a junction or as an edge according to bIsJunction, and elements of other classes are
    ''' dropped.
    ''' </summary>
    Public Shared Function GetNetFeaturesForTrace(ByVal pGeoNet As IGeometricNetwork, ByVal pEnumNetEID As IEnumNetEID, ByVal pFeatureClass As IFeatureClass, ByVal bIsJunction As Boolean) As List(Of Long)
        Dim lngStart As Long = DateTime.Now.Ticks
        Dim pNetElements As INetElements
        Dim lngClassID As Long
        Dim lngFCID As Integer
        Dim lngSourceID As Long
        Dim lngOID As Long
        Dim dblValue As Double
        Dim lngEID As Long

        Dim pFeaturesHT As New Hashtable
        Dim lngSeqNumber As Long
        Dim pFeaturesList As New List(Of Long)

        Try
            pNetElements = CType(pGeoNet.Network, INetElements)
            lngSeqNumber = 0

            ' Reading starts wherever pEnumNetEID currently stands, since it is not reset here,
            ' and an EID of 0 ends the loop.
            lngEID = pEnumNetEID.Next
            lngFCID = pFeatureClass.FeatureClassID

            Do While lngEID <> 0
                lngSeqNumber += 1
                If bIsJunction Then
                    pNetElements.QueryIDs(lngEID, esriElementType.esriETJunction, lngClassID, lngOID, lngSourceID)

                Else
                    pNetElements.QueryIDs(lngEID, esriElementType.esriETEdge, lngClassID, lngOID, lngSourceID)
                End If
                If lngClassID = lngFCID Then
                    ' OIDs keep enumerator order, and repeats are not removed.
                    pFeaturesList.Add(lngOID)
                End If
                lngEID = pEnumNetEID.Next

            Loop

        Catch ex As Exception
            ' On error the list gathered so far is still returned.
            ApConfig.Write2Log("GetNetFeaturesForTrace:" & ex.ToString, True, -1, True, "", Nothing)
        Finally
            ' Timing is logged only when bit 1 of WebDebug is set.
            If (ApConfigBasic.WebDebug And 1) = 1 Then
                ApConfig.Write2Log("GetNetFeaturesForTrace", False, lngStart, True, "", Nothing)
            End If
        End Try
        Return pFeaturesList
    End Function

    ''' <summary>
    ''' Does the same lookup as GetNetFeaturesForTrace but returns a Hashtable from string sequence
    ''' numbers to OIDs, numbering only the elements of the given class.
    ''' </summary>
    Public Shared Function GetNetFeaturesForNHDTrace(ByVal pGeoNet As IGeometricNetwork, ByVal pEnumNetEID As IEnumNetEID, ByVal pFeatureClass As IFeatureClass, ByVal bIsJunction As Boolean, Optional ByVal bMissInitialEdge As Boolean = False) As Hashtable

        Dim pNetElements As INetElements
        Dim lngClassID As Long
        Dim lngFCID As Integer
        Dim lngSourceID As Long
        Dim lngOID As Long
        Dim dblValue As Double
        Dim lngEID As Long
        Dim pFeaturesHT As New Hashtable
        Dim lngSeqNumber As Long

        Try
            pNetElements = CType(pGeoNet.Network, INetElements)
            lngSeqNumber = 0

            lngEID = pEnumNetEID.Next
            lngFCID = pFeatureClass.FeatureClassID
            ' bMissInitialEdge starts numbering at 1, which leaves key "0" absent. Example:
            ' matching OIDs 10 then 12 give {"0":10, "1":12}, or {"1":10, "2":12} with the flag
            ' set.
            If bMissInitialEdge Then
                lngSeqNumber = 1
            End If
            Do While lngEID <> 0
                If bIsJunction Then
                    pNetElements.QueryIDs(lngEID, esriElementType.esriETJunction, lngClassID, lngOID, lngSourceID)

                Else
                    pNetElements.QueryIDs(lngEID, esriElementType.esriETEdge, lngClassID, lngOID, lngSourceID)
                End If
                If lngClassID = lngFCID Then
                    HashtableAddValue(pFeaturesHT, CStr(lngSeqNumber), lngOID, False)
                    ' The counter advances only on a match, so the keys stay contiguous.
                    lngSeqNumber += 1
                End If
                lngEID = pEnumNetEID.Next

            Loop

        Catch ex As Exception
            ApConfig.Write2Log("GetNetFeatures:" & ex.ToString, True, -1, True, "", Nothing)
        Finally
            ' Releases the INetElements wrapper taken from pGeoNet.Network and forces a garbage
            ' collection on every call.
            If pNetElements IsNot Nothing Then
                Marshal.ReleaseComObject(pNetElements)
                pNetElements = Nothing
            End If
            GC.Collect()
        End Try
        Return pFeaturesHT
    End Function
    ''' <summary>
    ''' Unions pFeature's polygon with the aggregated watershed whose ID matches the catchment in
    ''' pWshFC that contains pFeaturePnt. strMsg is appended to on the success path but replaced
    ''' when no aggregated feature is found or an exception occurs. Returns Nothing when no
    ''' catchment contains the point, when sWshIDFld is not a field, or on error.
    ''' </summary>
    Public Shared Function MergePolyShapeA(ByVal pWshFC As IFeatureClass,
                                        ByVal pAggWshFC As IFeatureClass,
                                        ByVal pFeature As IFeature,
                                        ByVal pFeaturePnt As IFeature,
                                        ByVal sWshIDFld As String,
                                        ByVal sAggWshIDFld As String,
                                        ByRef strMsg As String) As IGeometry
        Dim pFCur As IFeatureCursor
        Dim lngCatchID As Long
        Dim lngColIndex As Integer
        Dim pSpatialFilter As ISpatialFilter
        Dim pQueryFilter As IQueryFilter
        Dim pAggWshPoly As IPolygon
        Try
            Dim pAggWshFeature As IFeature
            ' find catchment polygon that contains outlet pt
            pSpatialFilter = New SpatialFilter
            With pSpatialFilter
                .Geometry = pFeaturePnt.Shape
                .GeometryField = pWshFC.ShapeFieldName
                ' Within is tested with the filter geometry as the subject, so this selects
                ' catchments that the outlet point lies in; only the first match is used.
                .SpatialRel = esriSpatialRelEnum.esriSpatialRelWithin
            End With

            pFCur = pWshFC.Search(pSpatialFilter, False)
            Dim pWshFeature As IFeature
            pWshFeature = pFCur.NextFeature()
            If pWshFeature Is Nothing Then
                strMsg = "No catchment found."
                Return Nothing
            End If
            ' The first cursor is released before pFCur is reused for the attribute query.
            If Not pFCur Is Nothing Then
                Marshal.ReleaseComObject(pFCur)
                pFCur = Nothing
            End If
            lngColIndex = pWshFC.FindField(sWshIDFld)
            If lngColIndex >= 0 Then
                ' A non-numeric ID leaves lngCatchID at 0, so the query then looks for ID 0.
                If IsNumeric(pWshFeature.Value(lngColIndex)) Then
                    lngCatchID = CType(pWshFeature.Value(lngColIndex), Long)
                End If
                pQueryFilter = New QueryFilter
                ' The ID goes into the where clause as an unquoted number.
                pQueryFilter.WhereClause = sAggWshIDFld & " = " & CStr(lngCatchID)
                pFCur = pAggWshFC.Search(pQueryFilter, False)
                pAggWshFeature = pFCur.NextFeature()
                If Not pAggWshFeature Is Nothing Then
                    strMsg += "pAggWshFeature " & pAggWshFeature.OID
                    Dim pAggWshFDS As IFeatureDataset
                    Dim pAggWshGeoDS As IGeoDataset
                    ' The spatial reference comes from the feature dataset when the class has one,
                    ' otherwise from the class itself.
                    pAggWshFDS = pAggWshFC.FeatureDataset
                    If pAggWshFDS Is Nothing Then
                        pAggWshGeoDS = pAggWshFC
                    Else
                        pAggWshGeoDS = pAggWshFDS
                    End If

                    Dim pAggWshSpatRef As ISpatialReference = pAggWshGeoDS.SpatialReference
                    ' ShapeCopy lets the geometry be simplified and re-referenced without changing
                    ' the stored feature.
                    Dim pFeatureClone As IGeometry = pFeature.ShapeCopy
                    Dim pFeatureClone1 As ITopologicalOperator = pFeatureClone
                    Try
                        ' Marking the geometry as not known simple makes Simplify do its work; a
                        ' failure is only logged and noted in strMsg, and the unsimplified copy is
                        ' still used.
                        pFeatureClone1.IsKnownSimple_2 = False
                        pFeatureClone1.Simplify()
                    Catch
                        Write2Log("simplify1 error", False, -1, True, "", Nothing)
                        strMsg += " simplify1 error"
                    End Try
                    ' Both copies get the same spatial reference and are snapped to its grid
                    ' before the union, so their coordinates line up.
                    pFeatureClone.SpatialReference = pAggWshSpatRef
                    pFeatureClone.SnapToSpatialReference()
                    Dim pAggWshClone As IGeometry = pAggWshFeature.ShapeCopy
                    Dim pAggWshClone1 As ITopologicalOperator = pAggWshClone
                    Try
                        pAggWshClone1.IsKnownSimple_2 = False
                        pAggWshClone1.Simplify()
                    Catch
                        Write2Log("simplify2 error", False, -1, True, "", Nothing)
                        strMsg += " simplify2 error"
                    End Try
                    pAggWshClone.SpatialReference = pAggWshSpatRef
                    pAggWshClone.SnapToSpatialReference()
                    'Union into one multipart polygon
                    Dim pUnionPoly As IGeometry = pAggWshClone1.Union(pFeatureClone)
                    strMsg += "set to union"
                    pAggWshPoly = pUnionPoly
                Else

                    ' Without a matching aggregated watershed, the input polygon is returned on
                    ' its own.
                    pAggWshPoly = pFeature.ShapeCopy
                    strMsg = "pAggWshFeature is nothing"
                End If

            End If
        Catch ex As Exception
            Write2Log("MergePolyShape " & Err.Description, False, -1, True, "", Nothing)
            ' On error strMsg holds the full exception text, and the result is Nothing unless the
            ' polygon had already been set.
            strMsg = ex.ToString
        Finally
            ' The cursor and both filters are COM objects released here on every exit path,
            ' including the early return when no catchment is found.
            If pFCur IsNot Nothing Then
                Marshal.ReleaseComObject(pFCur)
                pFCur = Nothing
            End If
            If pSpatialFilter IsNot Nothing Then
                Marshal.ReleaseComObject(pSpatialFilter)
                pSpatialFilter = Nothing
            End If
            If pQueryFilter IsNot Nothing Then
                Marshal.ReleaseComObject(pQueryFilter)
                pQueryFilter = Nothing
            End If
        End Try
        Return pAggWshPoly
    End Function

End Class
