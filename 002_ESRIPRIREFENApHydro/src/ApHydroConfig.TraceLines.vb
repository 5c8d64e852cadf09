' Traces and cuts hydrologic line networks with ArcObjects. TraceConnected1 asks a trace flow
' solver for the path between two edges of a geometric network. GetNetFeatures turns the path's
' edge or junction EIDs back into features of one class, keyed by OID. GetTracePolylines gathers
' line shapes by OID and cuts those touching a raindrop point with SplitPolyline, and MergeLines
' joins OID-keyed lines into one polyline. GetLine2River clips a line at the first river it
' crosses. The tables are Hashtables keyed by boxed Long OIDs, so Long lookups such as those in
' MergeLines match keys built the same way.
Imports ESRI.PRIREFEN
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.NetworkAnalysis

Partial Public Class ApHydroConfig
    Inherits ApConfig

    ''' <summary>
    ''' Trace connected network elements, 
    ''' </summary>
    ''' <param name="pGeoNet">input geometric network</param>
    ''' <param name="lUserClassID">input element user class id </param>
    ''' <param name="lEdgeFromOID">input edge from oid</param>
    ''' <param name="lEdgeToOID">input edge to oid</param>
    ''' <param name="pMap">input pMap</param>
    ''' <param name="FlowMethod">input trace method down or up</param>
    ''' <param name="FlowElements">input  FlowElements</param>
    ''' <param name="dSnapDist">input snap distance in map unit</param>
    ''' <param name="pJunctionEIDs">output junctioneids</param>
    ''' <param name="pEdgeEIDs">output EdgeEIDs</param>
    ''' <param name="lEIDFrom">output nearest EIDFrom</param>
    ''' <param name="lEIDTo">nearest EIDTo</param>
    ''' <param name="sMsg">output error msg. Note if msg is returned then trace failed</param>
    ''' <returns>number of traced elements, -1 if failed</returns>
    Shared Function TraceConnected1(ByVal pGeoNet As ESRI.ArcGIS.Geodatabase.IGeometricNetwork, _
                             ByVal lUserClassID As Integer, _
                             ByVal lEdgeFromOID As Integer, _
                             ByVal lEdgeToOID As Integer, _
                             ByVal pMap As ESRI.ArcGIS.Carto.IMap, _
                             ByVal FlowMethod As ESRI.ArcGIS.NetworkAnalysis.esriFlowMethod, _
                             ByVal FlowElements As ESRI.ArcGIS.NetworkAnalysis.esriFlowElements, _
                             ByVal dSnapDist As Double, _
                             ByRef pJunctionEIDs As ESRI.ArcGIS.Geodatabase.IEnumNetEID, _
                             ByRef pEdgeEIDs As ESRI.ArcGIS.Geodatabase.IEnumNetEID, _
                             ByRef lEIDFrom As Integer, ByVal lEIDTo As Integer, _
                             Optional ByRef sMsg As String = "") As Long
        ' lCount is the function's result: the element count of the found path, or -1 once any
        ' step throws.
        Dim lCount As Integer

        Dim lClassID As Integer
        Dim lFeatureID As Long, lSubID As Long
        ' Start ticks, passed to the timing log in Finally when bit 1 of ProgDebugLevel is set.
        Dim tkTemp1 As Long = System.DateTime.Now.Ticks
        Try
            Dim pTraceFlowSolverGEN As ITraceFlowSolverGEN

            Dim pNetwork As ESRI.ArcGIS.Geodatabase.INetwork
            Dim pNetSolver As ESRI.ArcGIS.NetworkAnalysis.INetSolver
            pNetwork = pGeoNet.Network
            ' The TraceFlowSolver is used through two interfaces: INetSolver to bind the network,
            ' and ITraceFlowSolverGEN to place origins and find the path. The source network is
            ' set before any flags are placed.
            pNetSolver = New ESRI.ArcGIS.NetworkAnalysis.TraceFlowSolver()
            pTraceFlowSolverGEN = CType(pNetSolver, ESRI.ArcGIS.NetworkAnalysis.ITraceFlowSolverGEN)
            ' Set source network for the solver
            pNetSolver.SourceNetwork = pNetwork
            ' Two-slot arrays: index 0 holds the from edge and index 1 the to edge, and FindPath
            ' searches between these two origins.
            Dim pEdgeFlags(1) As ESRI.ArcGIS.NetworkAnalysis.IEdgeFlag
            Dim pJuncFlags(1) As ESRI.ArcGIS.NetworkAnalysis.IJunctionFlag
            Dim pNetElements As ESRI.ArcGIS.Geodatabase.INetElements
            pNetElements = pNetwork
            ' Both OIDs are looked up in the same user class with sub ID -1. Only positive EIDs
            ' are treated as found.
            lEIDFrom = pNetElements.GetEID(lUserClassID, lEdgeFromOID, -1, ESRI.ArcGIS.Geodatabase.esriElementType.esriETEdge)
            lEIDTo = pNetElements.GetEID(lUserClassID, lEdgeToOID, -1, ESRI.ArcGIS.Geodatabase.esriElementType.esriETEdge)
            ' If either EID is missing, the Else branch throws, so the Catch returns -1 and puts
            ' the message in sMsg.
            If lEIDFrom > 0 And lEIDTo > 0 Then
                ' define the minimum required query values
                pNetElements.QueryIDs(lEIDFrom, ESRI.ArcGIS.Geodatabase.esriElementType.esriETEdge, lUserClassID, lFeatureID, lSubID)
                Dim pEdgeFlag1 As ESRI.ArcGIS.NetworkAnalysis.INetFlag = New ESRI.ArcGIS.NetworkAnalysis.EdgeFlagClass()
                pEdgeFlag1.UserClassID = lUserClassID
                pEdgeFlag1.UserID = lFeatureID
                pEdgeFlag1.UserSubID = lSubID
                pEdgeFlag1.Label = "Edge"
                pEdgeFlags(0) = pEdgeFlag1
                pNetElements.QueryIDs(lEIDTo, ESRI.ArcGIS.Geodatabase.esriElementType.esriETEdge, lUserClassID, lFeatureID, lSubID)
                Dim pEdgeFlag2 As ESRI.ArcGIS.NetworkAnalysis.INetFlag = New ESRI.ArcGIS.NetworkAnalysis.EdgeFlagClass()
                pEdgeFlag2.UserClassID = lUserClassID
                pEdgeFlag2.UserID = lFeatureID
                pEdgeFlag2.UserSubID = lSubID
                pEdgeFlag2.Label = "Edge"
                pEdgeFlags(1) = pEdgeFlag2

                ' put the origins into the solver
                pTraceFlowSolverGEN.PutEdgeOrigins(pEdgeFlags)
            Else
                Write2Log("TraceConnected: No nearby network element is found. From:ToElem=" & CStr(lEIDFrom) & ":" & CStr(lEIDTo), False, -1, True, "", Nothing)
                Throw New Exception("No nearby network element is found.")
            End If

            ' One-slot array for segment costs; lCount is set to 1 to match its length before
            ' FindPath.
            Dim EdgeElements(0) As Object

            ' Always true here, since the other case threw above.
            If lEIDFrom > 0 AndAlso lEIDTo > 0 Then
                lCount = 1
                ' MinSum asks for the path of least total weight under the given FlowMethod. The
                ' junction and edge EIDs of that path come back through the ByRef enumerators.
                pTraceFlowSolverGEN.FindPath(FlowMethod, esriShortestPathObjFn.esriSPObjFnMinSum, _
                                             pJunctionEIDs, pEdgeEIDs, lCount, EdgeElements)
            End If
            ' The result counts junctions plus edges, and an enumerator left as Nothing counts as
            ' 0. For example, a path over 2 edges through 3 junctions returns 5.
            If pJunctionEIDs IsNot Nothing Then
                lCount = pJunctionEIDs.Count
            Else
                lCount = 0
            End If
            If pEdgeEIDs IsNot Nothing Then
                lCount = lCount + pEdgeEIDs.Count
            End If
        Catch ex As Exception
            ' Every exception above, including the missing-element case, ends here: the message
            ' goes to the caller and the count becomes -1.
            sMsg = ex.Message
            Write2Log("TraceConnected: " & ex.ToString(), False, -1, True, "", Nothing)
            lCount = -1
        Finally
            If (ProgDebugLevel And 1) = 1 Then
                Write2Log("TraceConnected:", False, tkTemp1, True, "", Nothing)
            End If
        End Try


        Return lCount

    End Function

    ''' <summary>
    ''' Get the features of a feature class among the given network elements
    ''' </summary>
    ''' <param name="pGeoNet">input pGeoNet</param>
    ''' <param name="pEnumNetEID">input pEnumNetEID</param>
    ''' <param name="pFeatureClass">input pFeatureClass </param>
    ''' <param name="bIsJunction">input blnIsJunction</param>
    ''' <returns>a table with feature OIDs as keys and network features as values</returns>
    Shared Function GetNetFeatures(pGeoNet As ESRI.ArcGIS.Geodatabase.IGeometricNetwork, _
                                   pEnumNetEID As ESRI.ArcGIS.Geodatabase.IEnumNetEID, _
                                   pFeatureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass, _
                                   bIsJunction As Boolean) As Hashtable
        ' Holds only features whose class matches pFeatureClass. It is returned even when an error
        ' stops the loop part way, holding the features found so far.
        Dim htNetFeatures As New Hashtable
        Dim llNo As Long, lClass As Long, lFID As Long, lSub As Long
        Try
            Dim pNetElements As ESRI.ArcGIS.Geodatabase.INetElements
            pNetElements = pGeoNet.Network
            Dim i As Long = 0
            ' Reading begins at the enumerator's current position with no Reset, so an enumerator
            ' that was already read yields only its remaining EIDs. Next returns 0 when the
            ' enumerator is exhausted, which ends the loop.
            Dim eid As Long = pEnumNetEID.Next
            Dim lClassID As Integer = pFeatureClass.FeatureClassID
            Dim pFeature As ESRI.ArcGIS.Geodatabase.INetworkFeature
            Dim lID As Long
            While eid <> 0
                i = i + 1
                ' The element type must match the enumerator's contents: junction EIDs with
                ' bIsJunction True, edge EIDs otherwise.
                If bIsJunction Then
                    pNetElements.QueryIDs(eid, esriElementType.esriETJunction, lClass, lFID, lSub)
                Else
                    pNetElements.QueryIDs(eid, esriElementType.esriETEdge, lClass, lFID, lSub)
                End If
                ' EIDs belonging to other classes in the same network are skipped.
                If lClass = lClassID Then
                    pFeature = pFeatureClass.GetFeature(lFID)
                    ' The key is a boxed Long OID, so later lookups must also use Long values.
                    lID = lFID
                    HashtableAddValue(htNetFeatures, lID, pFeature, False)
                End If

                eid = pEnumNetEID.Next
            End While

        Catch ex As Exception
            Write2Log("GetNetFeatures:" & ex.ToString(), True, -1, True, "", Nothing)
        Finally
            ' Logged on every exit, whether the loop succeeded or failed.
            Write2Log("EndD of GetNetFeatures", True, -1, True, "", Nothing)
        End Try
        Return htNetFeatures
    End Function
    ''' <summary>
    ''' Function to merge list of lines in hashtable with OID as key
    ''' </summary>
    ''' <param name="htLines">input line hashtable</param>
    ''' <param name="lOIDS">input list of OID to merge</param>
    Shared Function MergeLines(htLines As Hashtable, lOIDS As List(Of Long)) As IPolyline
        Dim pMergedLine As IPolyline

        Try
            ' Lines are merged in the order of lOIDS, each one's vertices appended after those
            ' already added. The list order therefore sets the vertex order of the result.
            pMergedLine = New PolylineClass()
            Dim pPointColl As IPointCollection = pMergedLine
            For i As Long = 0 To lOIDS.Count - 1
                Try
                    Dim lOID As Long = lOIDS.Item(i)
                    ' Hashtable keys compare by boxed type, so the table must have Long keys to
                    ' match these Long OIDs. A failed lookup or cast is logged and that OID is
                    ' skipped, while the rest are still merged.
                    Dim pPointColl2 As IPointCollection = DirectCast(htLines.Item(lOID), IPolyline)
                    pPointColl.AddPointCollection(pPointColl2)
                Catch ex As Exception
                    Write2Log("MergeLines : " & ex.ToString(), False, -1, True, "", Nothing)
                End Try
            Next
            Write2Log("ppointcol count " & CStr(pPointColl.PointCount), False, -1, True, "", Nothing)
        Catch ex As Exception
            Write2Log("MergeLines:" & ex.ToString(), False, -1, True, "", Nothing)
        End Try
        Return pMergedLine
    End Function
    ''' <summary>
    ''' Get traced catchment polylines. These are the inflow polyline going into the raindrop
    ''' </summary>
    ''' <param name="pPoint">in raindrop point</param>
    ''' <param name="pFC">input pFC</param>
    ''' <param name="lOIDs">input lOIDs</param>
    ''' <param name="ApplyBuffer">input is to apply a small buffer to the point</param>
    ''' <param name="SplitFirstLine">input is to split the line that meets the point</param>
    ''' <returns>return hashtable with catchment OID as key and catchmentpolyline as values</returns>
    ''' <remarks>Returned polyline should start from the catchment first to outlet</remarks>
    Public Shared Function GetTracePolylines(pPoint As IPoint, _
                                            pFC As IFeatureClass, _
                                            lOIDs As List(Of Long), _
                                             Optional ApplyBuffer As Boolean = False, _
                                             Optional SplitFirstLine As Boolean = True) As Hashtable
        Dim pPolyline As IPolyline
        Dim lOID As Long, dBuf As Double = 0
        Dim pFeature As IFeature
        Dim pGeoBuf As IGeometry
        Dim pRelOp As IRelationalOperator
        Dim htPLines As Hashtable = New Hashtable
        Dim pPolylineOut As IPolyline
        ' The buffer only widens which lines count as touching the point; each cut is still made
        ' at the point itself.
        If ApplyBuffer Then
            'set a small buffer
            'apply a v small buffer around that point then use that in the intersect subroutine
            Try
                ' The buffer radius is 1/80 of the length of the first non-empty line found in
                ' lOIDs; for example, 400 map units gives 5. Missing, empty or failing features
                ' are passed over until a positive radius appears.
                For Each lOID In lOIDs
                    Try
                        pFeature = pFC.GetFeature(lOID)
                        If Not pFeature Is Nothing Then
                            If Not pFeature.Shape.IsEmpty Then
                                pPolyline = pFeature.Shape
                                dBuf = pPolyline.Length / 80
                            End If
                        End If
                        If dBuf > 0 Then Exit For
                    Catch ex As Exception
                    End Try
                Next
            Catch ex As Exception
                ' If no radius was found, dBuf stays 0 and the buffer is taken at zero distance.
                dBuf = 0
            End Try
            pGeoBuf = CType(pPoint, ITopologicalOperator).Buffer(dBuf)
        Else
            pGeoBuf = pPoint
        End If
        ' Either the buffer polygon or the bare point serves as the test geometry for the Disjoint
        ' check below.
        pRelOp = pGeoBuf
        pPolylineOut = New PolylineClass
        For Each lOID In lOIDs
            Try
                pFeature = pFC.GetFeature(lOID)
                If Not pFeature Is Nothing Then
                    If Not pFeature.Shape.IsEmpty Then
                        ' ShapeCopy gives a geometry that can be cut without touching the
                        ' feature's stored shape.
                        pPolyline = pFeature.ShapeCopy
                        ' When splitting is off, every non-empty line goes in whole.
                        If Not SplitFirstLine Then
                            HashtableAddValue(htPLines, lOID, pPolyline, True)
                        Else
                            ' Lines clear of the test geometry are kept whole. Every line touching
                            ' it is split, not only the first one.
                            If pRelOp.Disjoint(pPolyline) Then
                                HashtableAddValue(htPLines, lOID, pPolyline, True)
                            Else
                                If SplitFirstLine Then
                                    pPolylineOut = New PolylineClass
                                    ' SplitPolyline returns the part before the point and fills
                                    ' pPolylineOut with the part from the point to the line's end.
                                    ' The stored value is that remainder, and the first part is
                                    ' dropped.
                                    pPolyline = SplitPolyline(pPolyline, pPoint, pPolylineOut)
                                Else
                                    pPolylineOut = pPolyline
                                End If

                                'Catch pPolylineOut and add ton end of per catchment
                                HashtableAddValue(htPLines, lOID, pPolylineOut, True)
                            End If
                        End If
                    End If
                End If
            Catch ex As Exception
                ' A failing OID is logged and left out of the table, while the rest still go in.
                Write2Log("GetTracePolyline: " & ex.ToString(), False, -1, True, "", Nothing)
            End Try
        Next
        Return htPLines
    End Function
    ''' <summary>
    ''' Helper function to split a polyline at a point
    ''' </summary>
    ''' <param name="pPolyLine">input pPolyLine</param>
    ''' <param name="pPoint">input pPoint</param>
    ''' <param name="pLine2">output remainder of the line after the point</param>
    ''' <returns>the part of the line up to the point</returns>
    Shared Function SplitPolyline(ByVal pPolyLine As IPolyline, _
                ByVal pPoint As IPoint, ByRef pLine2 As IPolyline) As IPolyline
        Dim pQueryPoint As IPoint, pNewPoint As IPoint
        Dim pNewPolyline1 As IPolyline = New PolylineClass
        Dim pToPntCol As IPointCollection
        Dim pFromPntCol As IPointCollection
        Dim pPntCol As IPointCollection
        Dim pPolylineTemp As IPolyline
        Dim pPoint1 As IPoint
        Dim dDistAlongCurve As Double, dDistFromCurve As Double, bRightSide As Boolean
        Dim i As Integer, pNewPoint2 As IPoint, dDistAlongCurve2 As Double
        Try
            pQueryPoint = New PointClass()
            ' asRatio is True, so dDistAlongCurve is a fraction of the line's length, 0 at the
            ' start and 1 at the end. For example, a point 30 units along a 100-unit line gives
            ' 0.3.
            pPolyLine.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPoint, True, pQueryPoint, dDistAlongCurve, dDistFromCurve, bRightSide)
            ' From here on, pPoint is the point snapped onto the line and serves as the cut vertex
            ' for both halves. The caller's reference is unaffected, since the parameter is ByVal.
            pPoint = pQueryPoint
            pPntCol = pPolyLine
            ' A new polyline is made when the caller passes none; otherwise the remainder is
            ' appended to the points already in pLine2.
            If pLine2 Is Nothing Then pLine2 = New PolylineClass
            pFromPntCol = pLine2
            pToPntCol = pNewPolyline1
            Dim iCount As Integer = pPntCol.PointCount
            Dim lPartIndex As Integer
            Dim bPointFound As Boolean = False
            pNewPoint = New PointClass
            'Loop through point collection and build up new polyline
            For lPartIndex = 0 To iCount - 1
                Try
                    pPoint1 = pPntCol.Point(lPartIndex)
                    If bPointFound = False Then
                        pPolyLine.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPoint1, True, pNewPoint, dDistAlongCurve2, dDistFromCurve, bRightSide)
                        '========Looking for where pPoint meets polyline
                        If dDistAlongCurve2 <= dDistAlongCurve Then
                            ' A vertex exactly at the cut ratio stays in the first part. When the
                            ' point snaps to the line's end, every vertex lands here and the
                            ' remainder gets no new points.
                            pToPntCol.AddPoint(pPoint1)
                        Else
                            pToPntCol.AddPoint(pPoint)
                            'remainder of line
                            pFromPntCol.AddPoint(pPoint)
                            pFromPntCol.AddPoint(pPoint1)
                            bPointFound = True
                        End If
                    Else
                        pFromPntCol.AddPoint(pPoint1)
                    End If
                Catch ex As Exception
                    ' A vertex that fails is logged and skipped, and the walk continues.
                    Write2Log("SplitPolyline: " & ex.ToString(), False, -1, True, "", Nothing)
                End Try
            Next
        Catch ex As Exception
            Write2Log("SplitPolyline: " & ex.ToString(), False, -1, True, "", Nothing)
        End Try
        ' Only the first part is returned; the remainder reaches the caller through pLine2.
        Return pNewPolyline1
    End Function

    ''' <summary>
    ''' Function to find where a line first reaches a river in the featureclass
    ''' </summary>
    ''' <param name="pFCRiver">river feature class</param>
    ''' <param name="pLineCost">input line to intersect with the rivers</param>
    ''' <param name="pPointIntersect">output point found on the river</param>
    ''' <param name="dMinDist">output distance along the line to the river</param>
    ''' <param name="iReachCodeFld">index of the reach code field, -1 for none</param>
    ''' <param name="sReachCode">output reach code</param>
    ''' <param name="pPointsIntersect">output intersection points</param>
    ''' <param name="lEdgeID">output OID of the river feature</param>
    ''' <returns>part of the input line from its start to the river</returns>
    Public Shared Function GetLine2River(pFCRiver As IFeatureClass, _
                                  pLineCost As IPolyline, _
                            ByRef pPointIntersect As IPoint, _
                            ByRef dMinDist As Double, _
                        iReachCodeFld As Integer, ByRef sReachCode As String, ByRef pPointsIntersect As IPointCollection, _
                        Optional ByRef lEdgeID As Integer = -1) As IPolyline
        Dim tkTemp1 As Long = System.DateTime.Now.Ticks
        ' Stays Nothing when no river crossing is found or an error occurs before the clip.
        Dim pLRet As IPolyline = Nothing
        Dim pFeatCursor As IFeatureCursor = Nothing
        Try
            Dim pTopo As ITopologicalOperator = pLineCost
            Dim pPntO As IPoint = New PointClass
            Dim pPointColl As IPointCollection
            Dim pPoint As IPoint = New PointClass
            Dim iCount As Integer, iPointCount As Integer
            Dim pFeature As IFeature
            Dim dDistAlong As Double, dDistFromCurve As Double, bRightSide As Boolean
            Dim pLine As IPolyline
            Dim pPointSnap As IPoint
            Dim pPointNear As IPoint
            Dim pSFilter As ISpatialFilter
            Dim pDict As Hashtable = New Hashtable

            pPointNear = New PointClass()
            pLineCost.QueryFromPoint(pPntO)
            ' dMinDist first holds the smallest ratio at which a river's end point lies along
            ' pLineCost. It is reset later for the crossing search.
            dMinDist = Double.MaxValue
            pPntO = GeometryHelper.projectGeo(CType(pPntO, IGeometry2), DirectCast(pFCRiver, IGeoDataset).SpatialReference,
                                              "", "")

            pSFilter = New SpatialFilterClass
            pSFilter.Geometry = pLineCost
            pSFilter.GeometryField = pFCRiver.ShapeFieldName
            pSFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
            ' The cursor is non-recycling (False) because features are kept in pDict after the
            ' cursor moves on. A recycling cursor would reuse one feature object for every row.
            pFeatCursor = pFCRiver.Search(pSFilter, False)
            pFeature = pFeatCursor.NextFeature
            pPointSnap = New PointClass
            ' Candidate keys: 1 for the first feature at the current minimum, then 2, 3 and so on
            ' for ties.
            iCount = 2
            While Not pFeature Is Nothing
                Try
                    pLine = CType(pFeature.Shape, IPolyline)
                    pLine.QueryToPoint(pPointSnap)
                    ' Each river's end point is located on pLineCost as a ratio. Only positive
                    ' ratios count: a new minimum replaces the table, and an equal one adds a tie.
                    ' For example, end points at 0.3, 0.5 and 0.3 leave the first and third
                    ' features under keys 1 and 2.
                    pLineCost.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPointSnap, True, pPoint, dDistAlong, dDistFromCurve, bRightSide)
                    If dDistAlong > 0 Then
                        If dDistAlong < dMinDist Then 'check length from the projected point
                            dMinDist = dDistAlong
                            pDict = New Hashtable
                            iCount = 2
                            HashtableAddValue(pDict, 1, pFeature, True)
                        ElseIf dDistAlong = dMinDist Then
                            HashtableAddValue(pDict, iCount, pFeature, True)
                            iCount = iCount + 1
                        End If
                    End If
                Catch ex As Exception
                    Write2Log("GetLine2River:" & ex.ToString(), False, -1, True, "", Nothing)
                End Try
                pFeature = pFeatCursor.NextFeature
            End While

            ' The cursor is released here once the loop is done; Finally releases it only if an
            ' error left it open.
            If Not pFeatCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCursor)
                pFeatCursor = Nothing
            End If

            dMinDist = Double.MaxValue
            For Each pFeature In pDict.Values
                Try
                    pLine = CType(pFeature.Shape, IPolyline)
                    ' The actual crossings are the point intersections of pLineCost with each
                    ' candidate river. Each crossing is again measured as a ratio along pLineCost.
                    pPointColl = pTopo.Intersect(pLine, esriGeometryDimension.esriGeometry0Dimension)
                    iPointCount = pPointColl.PointCount
                    If iPointCount > 0 Then
                        For iCount = 0 To iPointCount - 1
                            pPoint = pPointColl.Point(iCount)
                            pLineCost.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPoint, True, pPointSnap, dDistAlong, dDistFromCurve, bRightSide)
                            ' The nearest crossing over all candidates wins. Its snapped point,
                            ' the river's OID, the nearest point on that river and the river's
                            ' whole intersection set are recorded together.
                            If dDistAlong < dMinDist Then 'check length from the projected point
                                dMinDist = dDistAlong
                                pPointIntersect = pPointSnap
                                lEdgeID = pFeature.OID
                                pLine.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPoint, True, pPointNear, dDistAlong, dDistFromCurve, bRightSide)
                                pPointsIntersect = pPointColl
                            End If
                        Next
                    End If
                    ' The reach code is read only while the current feature holds lEdgeID, so
                    ' sReachCode ends up taken from the river that wins last.
                    If iReachCodeFld >= 0 AndAlso pFeature.OID = lEdgeID Then
                        sReachCode = CStr("" & pFeature.Value(iReachCodeFld))
                    End If
                Catch ex As Exception
                    Write2Log("GetLine2River: 1 " & ex.ToString(), False, -1, True, "", Nothing)
                End Try
            Next
            ' pPointIntersect is the only sign that a crossing was found. The clip runs from ratio
            ' 0 to dMinDist; for example, 0.25 returns the first quarter of the line.
            If Not pPointIntersect Is Nothing Then
                pLRet = New PolylineClass
                pLineCost.GetSubcurve(0, dMinDist, True, pLRet)
            End If

            ' The returned point is moved onto the winning river itself. pPointNear stays empty
            ' when no crossing was measured, which leaves pPointIntersect as set above.
            If Not pPointNear Is Nothing Then
                If Not pPointNear.IsEmpty Then
                    pPointIntersect = pPointNear
                End If
            End If

        Catch ex As Exception
            Write2Log("GetLine2River: 3" & ex.ToString(), False, -1, True, "", Nothing)
        Finally
            ' Releases the cursor only on paths where an exception skipped the release above.
            If Not pFeatCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCursor)
                pFeatCursor = Nothing
            End If
            If (ProgDebugLevel And 1) = 1 Then
                Write2Log("doRaindropTrace: ", True, tkTemp1, True, "", Nothing)
            End If
        End Try
        Return pLRet
    End Function
End Class
