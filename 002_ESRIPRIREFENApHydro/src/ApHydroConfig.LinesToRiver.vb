' Traces cost lines and network elements against river and catchment data, and merges catchment
' polygons, all as shared helpers on the partial configuration class. GetLine2River2 and
' GetLine2River3 search the river feature class for features crossing a cost polyline, find the
' crossing reached earliest along that line, and return the line cut off at that crossing.
' GetLine2River3 first narrows the rivers to three candidates using GetPointsDistance. The two
' network helpers walk an element-ID enumerator and keep the feature IDs that belong to one
' feature class, as a list or as a numbered Hashtable. MergePolyShapeA finds the catchment under a
' point feature, looks up its aggregated catchment by ID and unions the two polygons.
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.EditorExt
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.DataSourcesRaster
Imports System.Collections.Generic
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.DataSourcesFile
Imports System.Math
Imports ESRI.ArcGIS.DataSourcesGDB
Imports VB = Microsoft.VisualBasic
Imports System.Windows.Forms
Partial Public Class ApHydroConfig : Inherits ApConfig

    ''' <summary>
    ''' Returns the leading part of pLineCost, from its start to the first place it crosses any
    ''' river. Through the ByRef arguments it also returns that crossing point and its position
    ''' along pLineCost, given as a ratio. Every river feature found by an intersects search is
    ''' tested, and the crossing with the smallest ratio along the cost line wins.
    ''' </summary>
    Public Shared Function GetLine2River2(ByVal pFCRiver As IFeatureClass, ByVal pLineCost As IPolyline, ByRef pPointIntersect As IPoint, ByRef dMinDist As Double) As IPolyline
        Dim pLine2River As IPolyline
        Dim dTick As Double = System.DateTime.Now.Ticks
        Dim pFeature As IFeature
        Dim pTopoOp As ITopologicalOperator
        pTopoOp = pLineCost
        Dim pRelationOp As IRelationalOperator
        pRelationOp = pLineCost
        Dim pFeatureCursor As IFeatureCursor
        Dim nNumPoint As Integer
        Dim pPoints As IPointCollection
        Dim pPointCol As IPointCollection
        Dim pPointIntersect2 As IPoint
        Dim pPointCol2 As IPointCollection
        Dim pPolyLine2 As IPolyline
        Dim nIndex As Integer
        Dim nIndex2 As Integer
        Dim dPartDistAlong As Double
        Dim dDistFromStart As Double
        Dim bIsRHS As Boolean
        Dim i As Integer
        Dim pPointIntersect3 As IPoint
        Dim pSpatialFiter As ISpatialFilter
        ' Starting at Double.MaxValue lets the first crossing found always win. If no river
        ' crosses the line, dMinDist is still MaxValue when the function returns.
        dMinDist = Double.MaxValue
        pSpatialFiter = New SpatialFilterClass
        pSpatialFiter.Geometry = pLineCost
        pSpatialFiter.GeometryField = pFCRiver.ShapeFieldName
        pSpatialFiter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
        pFeatureCursor = pFCRiver.Search(pSpatialFiter, False)
        pFeature = pFeatureCursor.NextFeature
        pPointIntersect3 = New PointClass
        Do Until pFeature Is Nothing
            ' An exception on one river feature is swallowed and skips only that feature; the
            ' cursor moves on to the next one.
            Try
                pPolyLine2 = pFeature.Shape
                ' A 0-dimension intersection gives the discrete crossing points of the cost line
                ' and the river, possibly several per river.
                pPoints = pTopoOp.Intersect(pPolyLine2, esriGeometryDimension.esriGeometry0Dimension)
                nNumPoint = pPoints.PointCount
                If nNumPoint > 0 Then
                    For i = 0 To nNumPoint - 1
                        pPointIntersect2 = pPoints.Point(i)
                        ' Because asRatio is True, dPartDistAlong is the fraction of the cost
                        ' line's length before the crossing (0 at its start, 1 at its end), not a
                        ' map distance.
                        pLineCost.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPointIntersect2, True, pPointIntersect3, dPartDistAlong, dDistFromStart, bIsRHS)
                        ' The strict comparison keeps the first crossing met when two crossings
                        ' have the same ratio.
                        If dPartDistAlong < dMinDist Then
                            dMinDist = dPartDistAlong
                            pPointIntersect = pPointIntersect2
                        End If
                    Next
                End If
            Catch ex As Exception

            End Try

            pFeature = pFeatureCursor.NextFeature()
        Loop
        Try
            ' When nothing crossed and pPointIntersect came in as Nothing, this block is skipped
            ' and the function returns Nothing.
            If pPointIntersect IsNot Nothing Then
                pPointCol = pLineCost
                pLine2River = New PolylineClass
                pPointCol2 = pLine2River
                ' Verschiedene Laengen testen
                pPointCol = pLineCost
                nNumPoint = pPointCol.PointCount
                ' Copies the cost line's vertices in order while they lie at or before the
                ' crossing. The first vertex beyond it is replaced by the crossing point, and
                ' copying stops there. Example: vertices at ratios 0, 0.3, 0.7 and 1 with dMinDist
                ' 0.5 give a line through vertices 0 and 0.3, ending at the crossing.
                For i = 0 To nNumPoint - 1
                    Try
                        pPointIntersect2 = pPointCol.Point(i)
                        pLineCost.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPointIntersect2, True, pPointIntersect3, dPartDistAlong, dDistFromStart, bIsRHS)
                        If dPartDistAlong <= dMinDist Then
                            pPointCol2.AddPoint(pPointIntersect2)
                        Else
                            pPointCol2.AddPoint(pPointIntersect)
                            Exit For
                        End If
                    Catch ex As Exception

                    End Try

                Next
            End If

        Catch ex As Exception

        Finally
            ' The search cursor is a COM object, so it is released here explicitly on every exit
            ' path instead of being left to garbage collection.
            If pFeatureCursor IsNot Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
            ' Bit 1 of ProgDebugLevel turns on a timing log entry, which is given the tick count
            ' taken at entry.
            If (ProgDebugLevel And 1) = 1 Then
                ' write time used
                Write2Log("doRaindropTrace: ", True, dTick, True)
            End If
        End Try
        Return pLine2River
    End Function

    ''' <summary>
    ''' Like GetLine2River2, but it first keeps only the three intersecting rivers whose start
    ''' points lie nearest the cost line's start point, then looks for the earliest crossing among
    ''' those. The returned crossing point is the matching point projected onto the river itself.
    ''' </summary>
    Public Shared Function GetLine2River3(ByVal pFCRiver As IFeatureClass, ByVal pLineCost As IPolyline, ByRef pPointIntersect As IPoint, ByRef dMinDist As Double) As IPolyline
        Dim pLine2River As IPolyline
        Dim dTick As Double = System.DateTime.Now.Ticks
        Dim pFeature As IFeature
        Dim pTopoOp As ITopologicalOperator
        pTopoOp = pLineCost
        Dim pRelationOp As IRelationalOperator
        pRelationOp = pLineCost
        Dim pFeatureCursor As IFeatureCursor
        Dim nNumPoint As Integer
        Dim pPoints As IPointCollection
        Dim pPointCol As IPointCollection
        Dim pPointIntersect2 As IPoint
        Dim pPointCol2 As IPointCollection
        Dim pPolyLine2 As IPolyline
        Dim nIndex As Integer
        Dim nIndex2 As Integer
        Dim dPartDistAlong As Double
        Dim dDistFromStart As Double
        Dim bIsRHS As Boolean
        Dim i As Integer
        Dim pPointIntersect3 As IPoint
        Dim pSpatialFiter As ISpatialFilter
        Dim dMinDist2 As Double = Double.MaxValue
        Dim dMinDist3 As Double = Double.MaxValue
        Dim pPointJunc As IPoint = New PointClass
        dMinDist = Double.MaxValue
        Dim dDist As Double
        ' The junction point is the cost line's start point. Candidate rivers are ranked by how
        ' far their own start point lies from it.
        pLineCost.QueryFromPoint(pPointJunc)
        Dim htLine As New Hashtable
        pSpatialFiter = New SpatialFilterClass
        pSpatialFiter.Geometry = pLineCost
        pSpatialFiter.GeometryField = pFCRiver.ShapeFieldName
        pSpatialFiter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
        pFeatureCursor = pFCRiver.Search(pSpatialFiter, False)
        pFeature = pFeatureCursor.NextFeature
        pPointIntersect3 = New PointClass
        Do Until pFeature Is Nothing
            Try
                pPolyLine2 = pFeature.Shape
                pPolyLine2.QueryFromPoint(pPointIntersect3)
                ' Plain planar distance from this river's first point to the junction.
                dDist = GetPointsDistance(pPointIntersect3, pPointJunc)
                ' A zero distance (the river starts exactly at the junction) is excluded here. So
                ' is the -9999 that GetPointsDistance returns on failure.
                If dDist > 0 Then
                    ' Keeps up to three candidate rivers under keys 1, 2 and 3. A new nearer
                    ' line takes its key and the previous holders move down one key.
                    If dDist < dMinDist Then
                        ' Worked trace for distances arriving as 5, 3, 8, 1. After 5, key 1 holds
                        ' the river at 5. After 3, key 1 is 3 and key 2 is 5. After 8, key 3 is 8.
                        ' After 1, keys 1, 2 and 3 are 1, 3 and 5, and 8 drops out.
                        dMinDist3 = dMinDist2
                        dMinDist2 = dMinDist
                        dMinDist = dDist
                        If htLine.ContainsKey(2) Then ApHydroConfig.HashtableAddValue(htLine, 3, htLine(2), True)
                        If htLine.ContainsKey(1) Then ApHydroConfig.HashtableAddValue(htLine, 2, htLine(1), True)
                        ApHydroConfig.HashtableAddValue(htLine, 1, pPolyLine2, True)
                    ElseIf dDist < dMinDist2 Then
                        dMinDist3 = dMinDist2
                        dMinDist2 = dDist
                        If htLine.ContainsKey(2) Then ApHydroConfig.HashtableAddValue(htLine, 3, htLine(2), True)
                        ApHydroConfig.HashtableAddValue(htLine, 2, pPolyLine2, True)
                    ElseIf dDist < dMinDist3 Then
                        dMinDist3 = dDist
                        ApHydroConfig.HashtableAddValue(htLine, 3, pPolyLine2, True)
                    End If
                End If
            Catch ex As Exception

            End Try
            pFeature = pFeatureCursor.NextFeature()
        Loop
        ' dMinDist is reset because from here on it holds a ratio along the cost line rather than
        ' a point distance.
        dMinDist = Double.MaxValue

        ' Hashtable values come back in no fixed key order. Only the minimum ratio is kept, so
        ' that order matters only when two crossings tie.
        For Each pPolyLine2 In htLine.Values
            Try
                pPoints = pTopoOp.Intersect(pPolyLine2, esriGeometryDimension.esriGeometry0Dimension)
                nNumPoint = pPoints.PointCount
                If nNumPoint > 0 Then
                    For i = 0 To nNumPoint - 1
                        pPointIntersect2 = pPoints.Point(i)
                        pLineCost.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPointIntersect2, True, pPointIntersect3, dPartDistAlong, dDistFromStart, bIsRHS)
                        If dPartDistAlong < dMinDist Then
                            dMinDist = dPartDistAlong
                            ' This fills pPointIntersect with the point on the river nearest the
                            ' crossing. The call also replaces dPartDistAlong with a ratio along
                            ' the river, but only after dMinDist has already been updated.
                            pPolyLine2.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPointIntersect2, True, pPointIntersect, dPartDistAlong, dDistFromStart, bIsRHS)
                        End If
                    Next
                End If
            Catch ex As Exception

            End Try
        Next


        Try
            If pPointIntersect IsNot Nothing Then
                pPointCol = pLineCost
                pLine2River = New PolylineClass
                pPointCol2 = pLine2River
                ' Verschiedene Laengen testen
                pPointCol = pLineCost
                nNumPoint = pPointCol.PointCount
                ' Builds the cut line exactly as GetLine2River2 does: vertices up to the crossing
                ' ratio, then the crossing point.
                For i = 0 To nNumPoint - 1
                    Try
                        pPointIntersect2 = pPointCol.Point(i)
                        pLineCost.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPointIntersect2, True, pPointIntersect3, dPartDistAlong, dDistFromStart, bIsRHS)
                        If dPartDistAlong <= dMinDist Then
                            pPointCol2.AddPoint(pPointIntersect2)
                        Else
                            pPointCol2.AddPoint(pPointIntersect)
                            Exit For
                        End If
                    Catch ex As Exception
                    End Try
                Next
            End If

        Catch ex As Exception

        Finally
            ' Releases the COM cursor and writes the optional timing entry, the same as in
            ' GetLine2River2.
            If pFeatureCursor IsNot Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
            If (ProgDebugLevel And 1) = 1 Then
                ' write time used
                Write2Log("doRaindropTrace: ", True, dTick, True)
            End If
        End Try
        Return pLine2River
    End Function

    ''' <summary>
    ''' Returns the straight-line planar distance between two points from their X and Y differences.
    ''' Example: (0,0) and (3,4) give Sqrt(9 + 16) = 5. Any exception, such as a Nothing point,
    ''' gives -9999 instead, so callers must treat negative results as failures.
    ''' </summary>
    Public Shared Function GetPointsDistance(ByVal pPoint1 As IPoint, ByVal pPoint2 As IPoint) As Double
        Dim dDist As Double
        Dim dx As Double
        Dim dy As Double
        Try
            dx = pPoint1.X - pPoint2.X
            dy = pPoint1.Y - pPoint2.Y
            dDist = Sqrt((dx * dx) + (dy * dy))
        Catch ex As Exception
            dDist = -9999.0#
        Finally

        End Try
        Return dDist

    End Function

    ''' <summary>
    ''' Returns the point intersections of two polylines through a 0-dimension topological
    ''' intersect. On an exception the error is logged and Nothing is returned.
    ''' </summary>
    Public Shared Function GetIntersectPoints(ByVal pPolyLine1 As IPolyline, pPolyLine2 As IPolyline, bOnlyOne As Boolean, htParams As Hashtable) As IPointCollection
        Dim pPoints As IPointCollection
        Dim pTopoOp As ITopologicalOperator
        Try
            pTopoOp = pPolyLine1
            pPoints = pTopoOp.Intersect(pPolyLine2, esriGeometryDimension.esriGeometry0Dimension)
        Catch ex As Exception
            Write2Log("GetIntersectPoints:" & ex.ToString(), True)
        Finally

        End Try
        Return pPoints
    End Function


    ''' <summary>
    ''' Turns a trace result's element IDs into the user feature IDs of one feature class. Each
    ''' element is resolved as a junction or an edge, depending on bIsJunction. The list keeps one
    ''' entry per matching element, in enumeration order, so a feature made up of several elements
    ''' appears once for each of them.
    ''' </summary>
    Public Shared Function GetNetFeaturesForTrace(pGeoNet As IGeometricNetwork, pEnumNetEID As IEnumNetEID, ByVal pFeatureClass As IFeatureClass,
                                      ByVal bIsJunction As Boolean) As List(Of Long)
        Dim lFeatureID As Long
        Dim lFCID As Long
        Dim lEdgeUserID As Long
        Dim lJunctionUserID As Long
        Dim lTicks As Long = System.DateTime.Now.Ticks
        Dim htParams As New Hashtable
        Dim pNetElements As INetElements
        Dim lFlowCount As Long
        Dim lFCIndex As Integer
        Dim lNetFID As Long
        Dim lstNetFIDs As New List(Of Long)
        Try
            pNetElements = pGeoNet.Network
            lFlowCount = 0
            lNetFID = pEnumNetEID.Next
            lFCIndex = pFeatureClass.FeatureClassID
            ' The enumerator is read from its current position (no Reset is called), and a
            ' returned ID of 0 marks its end.
            Do Until lNetFID = 0
                lFlowCount = lFlowCount + 1

                If bIsJunction = True Then ' Startpunkte als Juntions ausgeben
                    ' QueryIDs fills in the feature class ID, the user feature ID and the sub ID.
                    ' For junctions the feature ID goes into lJunctionUserID, and for edges into
                    ' lEdgeUserID.
                    pNetElements.QueryIDs(lNetFID, esriElementType.esriETJunction, lFCID, lJunctionUserID, lEdgeUserID)
                    lFeatureID = lJunctionUserID
                Else ' Ouput is edge features
                    pNetElements.QueryIDs(lNetFID, esriElementType.esriETEdge, lFCID, lEdgeUserID, lJunctionUserID)
                    lFeatureID = lEdgeUserID
                End If

                ' Check if FeatureClass ID equals to the specific network layer
                If lFCID = lFCIndex Then
                    ' Elements from other classes in the same network are dropped, because their
                    ' user IDs would collide with this class's IDs.
                    lstNetFIDs.Add(lFeatureID)
                End If

                lNetFID = pEnumNetEID.Next
            Loop

        Catch ex As Exception
            ' After an exception, the IDs collected so far are still returned.
            Write2Log("GetNetFeaturesForTrace:" & ex.ToString(), True)
        Finally
            ' Bit 1 of WebDebug logs the elapsed time from lTicks.
            If (WebDebug And 1) = 1 Then
                Write2Log("GetNetFeaturesForTrace", False, lTicks)
            End If
        End Try
        Return lstNetFIDs
    End Function


    ''' <summary>
    ''' Like GetNetFeaturesForTrace, but it returns a Hashtable whose keys are running counters
    ''' stored as strings, which keeps the trace order. Counting starts at "0", or at "1" when
    ''' bMissInitialEdge is set.
    ''' </summary>
    Public Shared Function GetNetFeaturesForNHDTrace(pGeoNet As IGeometricNetwork, pEnumNetEID As IEnumNetEID, ByVal pFeatureClass As IFeatureClass,
                                      ByVal bIsJunction As Boolean, Optional ByVal bMissInitialEdge As Boolean = False) As Hashtable
        Dim lFeatureID As Long
        Dim lFCID As Long
        Dim lEdgeUserID As Long
        Dim lJunctionUserID As Long
        Dim htRs As New Hashtable
        Dim pNetElements As INetElements
        Dim lFlowCount As Long
        Dim lFCIndex As Integer
        Dim lNetFID As Long
        Try
            pNetElements = pGeoNet.Network
            lFlowCount = 0
            lNetFID = pEnumNetEID.Next
            lFCIndex = pFeatureClass.FeatureClassID
            If bMissInitialEdge = True Then
                lFlowCount = 1
            End If
            Do Until lNetFID = 0
                If bIsJunction = True Then ' Startpunkte als Juntions ausgeben
                    pNetElements.QueryIDs(lNetFID, esriElementType.esriETJunction, lFCID, lJunctionUserID, lEdgeUserID)
                    lFeatureID = lJunctionUserID
                Else ' Ouput is edge features
                    pNetElements.QueryIDs(lNetFID, esriElementType.esriETEdge, lFCID, lEdgeUserID, lJunctionUserID)
                    lFeatureID = lEdgeUserID
                End If

                ' Check if FeatureClass ID equals to the specific network layer
                If lFCID = lFCIndex Then
                    ' The counter advances only for matching elements. Example: with
                    ' bMissInitialEdge True and matching features 10 and 20, the table holds
                    ' "1"→10 and "2"→20.
                    ApHydroConfig.HashtableAddValue(htRs, CStr(lFlowCount), lFeatureID, False)
                    lFlowCount = lFlowCount + 1
                End If

                lNetFID = pEnumNetEID.Next
            Loop

        Catch ex As Exception
            Write2Log("GetNetFeatures:" & ex.ToString(), True)
        Finally
            ' The network elements interface is released explicitly and a garbage collection is
            ' forced, so COM references are freed promptly after a long trace.
            If pNetElements IsNot Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pNetElements)
                pNetElements = Nothing
            End If
            GC.Collect()

        End Try
        Return htRs
    End Function


    ''' <summary>
    ''' Builds a merged polygon for a point feature. It finds the catchment in pWshFC that contains
    ''' the point, reads that catchment's ID, and fetches the aggregated catchment with the same ID
    ''' from pAggWshFC. If one is found, it returns the union of pFeature's shape and the aggregated
    ''' shape. Status and error text are reported through strMsg.
    ''' </summary>
    Public Shared Function MergePolyShapeA(ByVal pWshFC As IFeatureClass, ByVal pAggWshFC As IFeatureClass,
           ByVal pFeature As IFeature, pFeaturePnt As IFeature, ByVal sWshIDFld As String, ByVal sAggWshIDFld As String, ByRef strMsg As String) As IGeometry
        Dim nWshID As Long
        Dim pFeatureCursor As IFeatureCursor
        Dim pFeatureCursor2 As IFeatureCursor
        Dim pQureyFilter As IQueryFilter
        Dim pGeometry As IGeometry
        Dim pGeometry2 As IGeometry
        Dim pGeometryNew As IGeometry
        Dim pTopo As ITopologicalOperator
        Dim pTopo2 As ITopologicalOperator
        Dim pSpatialRef As ISpatialReference
        Dim pAggWshFeature As IFeature
        Dim pWshFeature As IFeature
        Dim pSpatialFilter As ISpatialFilter
        Try
            pSpatialFilter = New SpatialFilterClass
            pSpatialFilter.Geometry = pFeaturePnt.Shape
            pSpatialFilter.GeometryField = pWshFC.ShapeFieldName
            ' With a point as the query geometry, Within selects catchment polygons that contain
            ' the point; only the first match is used.
            pSpatialFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelWithin
            pFeatureCursor = pWshFC.Search(pSpatialFilter, False)
            pWshFeature = pFeatureCursor.NextFeature
            ' With no containing catchment, the function returns Nothing and gives strMsg a fixed
            ' message.
            If pWshFeature Is Nothing Then
                strMsg = "No catchment found."
                Return Nothing
            End If

            ' The first cursor is released before the variable is reused for the second search;
            ' the Finally block then releases only the second cursor.
            If pFeatureCursor IsNot Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If


            Dim nFld As Integer = pWshFC.FindField(sWshIDFld)
            If nFld >= 0 Then
                ' A non-numeric ID leaves nWshID at 0, so the aggregated search then looks for ID
                ' 0.
                If IsNumeric(pWshFeature.Value(nFld)) Then
                    nWshID = pWshFeature.Value(nFld)
                End If
                pQureyFilter = New QueryFilterClass
                ' The ID is put into the where clause unquoted, which assumes the aggregated ID
                ' field is numeric.
                pQureyFilter.WhereClause = sAggWshIDFld & " = " & nWshID
                pFeatureCursor = pAggWshFC.Search(pQureyFilter, False)
                pAggWshFeature = pFeatureCursor.NextFeature
                If pAggWshFeature IsNot Nothing Then
                    strMsg = strMsg & "pAggWshFeature " & pAggWshFeature.OID
                    Dim pDataset As IFeatureDataset = pAggWshFC.FeatureDataset
                    Dim pSpatial1 As ESRI.ArcGIS.Geodatabase.IGeoDataset
                    ' The spatial reference comes from the feature dataset when the aggregated
                    ' class belongs to one, otherwise from the class itself.
                    If pDataset Is Nothing Then
                        pSpatial1 = CType(pAggWshFC, ESRI.ArcGIS.Geodatabase.IGeoDataset)
                    Else
                        pSpatial1 = CType(pDataset, ESRI.ArcGIS.Geodatabase.IGeoDataset)
                    End If
                    pSpatialRef = pSpatial1.SpatialReference

                    pGeometry = pFeature.ShapeCopy

                    pTopo = pGeometry
                    Try
                        ' Clearing IsKnownSimple (late bound through CObj) makes Simplify actually
                        ' repair the geometry instead of trusting an earlier simple flag. A
                        ' failure is logged and noted in strMsg, and the merge still goes on.
                        CObj(pTopo).IsKnownSimple_2 = False
                        pTopo.Simplify()
                    Catch ex As Exception
                        Write2Log("simplify1 error")
                        strMsg = strMsg & " simplify1 error"
                    End Try
                    ' Both shapes get the aggregated class's spatial reference and are snapped to
                    ' its grid before the union, so the two operands share one coordinate
                    ' precision.
                    pGeometry.SpatialReference = pSpatialRef
                    pGeometry.SnapToSpatialReference()
                    pGeometry2 = pAggWshFeature.ShapeCopy

                    pTopo2 = pGeometry2
                    Try
                        CObj(pTopo2).IsKnownSimple_2 = False
                        pTopo2.Simplify()
                    Catch ex As Exception
                        Write2Log("simplify2 error")
                        strMsg = strMsg & " simplify2 error"
                    End Try
                    pGeometry2.SpatialReference = pSpatialRef
                    pGeometry2.SnapToSpatialReference()
                    ' The union is called on the aggregated shape's copy. ShapeCopy is used for
                    ' both shapes, so the stored features are not changed.
                    pGeometryNew = pTopo2.Union(pGeometry)
                    strMsg = strMsg & "set to union"
                    Return pGeometryNew
                End If
            End If
            ' This replaces any earlier strMsg text. The point feature's own shape is returned
            ' when the ID field is missing or no aggregated catchment matches.
            strMsg = "pAggWshFeature is nothing"
            Return pFeature.ShapeCopy

        Catch ex As Exception
            ' After an exception, strMsg holds the exception text and the function ends without a
            ' Return, so it yields Nothing.
            Write2Log("MergePolyShape " & Err.Description)
            strMsg = ex.ToString()
        Finally
            ' The Finally block releases the cursor and both filters whichever way the function
            ' exits, including the early Return Nothing.
            If pFeatureCursor IsNot Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
            If pSpatialFilter IsNot Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pSpatialFilter)
                pSpatialFilter = Nothing
            End If

            If pQureyFilter IsNot Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pQureyFilter)
                pQureyFilter = Nothing
            End If
        End Try
    End Function


End Class
