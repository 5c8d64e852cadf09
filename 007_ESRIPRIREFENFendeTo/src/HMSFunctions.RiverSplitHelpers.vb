' Traces river networks and builds flow lines over rasters with ArcObjects geometry and Spatial
' Analyst. TracingConnectedRiver follows rivers whose ends touch, copying each one into a
' temporary feature class under one drain id. getSurPoints builds a square ring of points around a
' cell. LineExtInFlowDir2 runs cost paths from those ring points and keeps the one that reaches
' the centre. Line2River uses GetIntersectPoints to find the first river a cost line meets and
' cuts the line there. Several methods read the program manager and map from a shared htParams
' hashtable keyed by HMSConfig constants.
Imports System.IO

Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster

Imports ESRI.PRIREFEN.ApFramework

Partial Public Class HMSFunctions
    Inherits ApFunctions

    ''' <summary>
    ''' Recursively copies every listed river connected to pLineThis in one direction into
    ''' pFcRiverTmp, each stamped with iDrainIDThis. iLoopCnt is passed ByRef, so it counts calls
    ''' across the whole recursion tree, not depth. Once it reaches K_MAXLoops, further calls return
    ''' True without doing anything. Apart from that counter, the only guard against revisiting is
    ''' the HYDROID check against the immediate caller. Two rivers touching each other can therefore
    ''' be copied again and again until the counter stops it. Returns False if any call in the tree
    ''' hit an exception.
    ''' </summary>
    Private Shared Function TracingConnectedRiver(ByRef pFcRiverTmp As IFeatureClass, pLineThis As IPolyline, iHydroIDThis As Integer, _
                                                  iDrainIDThis As Integer, bUpStream As Boolean, htRivers As Hashtable, lstRiverIds As List(Of Integer), _
                                                  ByVal dBuffDist As Double, ByRef iLoopCnt As Integer) As Boolean
        'this function is used to trickover boundary rivers in case of delineating area with multiple subbasins.
        'htRivers: all rivers within catchment (plug boundary rivers)
        'lstRiverIds: rivers to be processed
        'start from the selected river, trace up or down (by setting bUpStream) till there is no rivers next or when loop is longer than setting value (K_MAXLoops)

        Dim bContinue As Boolean = True
        Dim iHydroIDNext As Integer
        Dim pDEntryRiver As DictionaryEntry
        Dim pFeatCurrent As IFeature, pFeatNext As IFeature
        Dim pGeomBuff As IGeometry
        Dim pPLNext As IPolyline
        Dim pPointThis As IPoint, pPointEnd As New PointClass
        Dim pRelOpBuffer As IRelationalOperator
        Dim pTopOperator As ITopologicalOperator

        Try
            ' The increment happens before any work, so a call that finds no neighbours still uses
            ' up one of the K_MAXLoops allowed calls.
            If iLoopCnt < K_MAXLoops Then
                iLoopCnt += 1

                If htRivers.Count > 0 And lstRiverIds.Count > 0 Then
                    'upstream direction
                    If bUpStream Then
                        ' Upstream uses the line's from-point and downstream its to-point, so the
                        ' direction depends on how the river lines are digitised.
                        pLineThis.QueryFromPoint(pPointEnd)
                    Else
                        pLineThis.QueryToPoint(pPointEnd)
                    End If

                    'find river connected
                    pPointThis = New PointClass
                    ' Only X and Y are copied into a fresh point, so the buffer is built from a
                    ' plain 2D point whatever Z or M the end point carries.
                    pPointThis.X = pPointEnd.X
                    pPointThis.Y = pPointEnd.Y

                    pTopOperator = pPointThis
                    ' A buffer of dBuffDist around the end point tolerates small gaps between
                    ' lines that do not share an exact vertex.
                    pGeomBuff = pTopOperator.Buffer(dBuffDist)
                    pRelOpBuffer = pGeomBuff

                    For Each pDEntryRiver In htRivers
                        ' htRivers keys are compared as integers against lstRiverIds, so rivers
                        ' outside that list are never traced even if they touch.
                        If lstRiverIds.Contains(CType(pDEntryRiver.Key, Integer)) Then
                            pFeatNext = pDEntryRiver.Value
                            iHydroIDNext = pFeatNext.Value(pFeatNext.Fields.FindField("HYDROID"))
                            ' This only skips the river the trace came from; it does not stop a
                            ' branch from reaching a river already copied by another branch.
                            If iHydroIDNext <> iHydroIDThis Then 'not looping on the same one
                                pPLNext = pFeatNext.Shape
                                If Not pRelOpBuffer.Disjoint(pPLNext) Then
                                    pFeatCurrent = pFcRiverTmp.CreateFeature
                                    pFeatCurrent.Value(pFeatCurrent.Fields.FindField("HYDROID")) = iHydroIDNext
                                    pFeatCurrent.Value(pFeatCurrent.Fields.FindField("DRAINID")) = iDrainIDThis
                                    pFeatCurrent.Shape = pPLNext
                                    ' The copy is stored before the recursive call, so each river
                                    ' is written before anything found beyond it.
                                    pFeatCurrent.Store()
                                    'recursive call
                                    bContinue = TracingConnectedRiver(pFcRiverTmp, pPLNext, iHydroIDNext, iDrainIDThis, bUpStream, htRivers, lstRiverIds, dBuffDist, iLoopCnt) And bContinue
                                End If
                            End If
                        End If
                    Next
                End If
            End If

        Catch ex As Exception
            ' Errors are logged and turned into a False result rather than rethrown, so the
            ' caller's loop over htRivers ends at the first failure in this call.
            ApConfig.Write2Log("TracingConnectedRiver: " & ex.Message, False, -1, True, "")
            bContinue = False
        End Try
        Return bContinue
    End Function
    ''' <summary>
    ''' Returns the points on the perimeter of a square of half-width dCellSize*nSteps centred on
    ''' pPointUser, spaced one cell apart and ordered counterclockwise from the lower-left corner.
    ''' Each corner appears once, giving 8*nSteps points. For nSteps=1, cellsize 10 and centre
    ''' (100,100), the result is (90,90), (100,90), (110,90), (110,100), (110,110), (100,110),
    ''' (90,110), (90,100), which are the eight neighbours. With nSteps=0 only the centre itself is
    ''' returned. On an exception it returns the points gathered so far.
    ''' </summary>
    Public Shared Function getSurPoints(pPointUser As IPoint, dCellSize As Double, nSteps As Integer) As ArrayList
        Dim arPoints As New ArrayList

        Dim nCount As Integer, dDistCheck As Double
        Try

            dDistCheck = dCellSize * nSteps

            Dim pPoint As IPoint
            Dim dx As Double, dy As Double

            dy = pPointUser.Y - dDistCheck 'start from lower left cell
            dx = pPointUser.X - dDistCheck
            'bottom row
            For nCount = 0 To 2 * nSteps
                pPoint = New PointClass
                pPoint.X = dx + nCount * dCellSize
                pPoint.Y = dy
                arPoints.Add(pPoint)
            Next

            'right column
            dx = pPointUser.X + dDistCheck
            ' Starts at 1 because the lower-right corner was already added by the bottom row. It
            ' runs up to and including the upper-right corner.
            For nCount = 1 To 2 * nSteps
                pPoint = New PointClass
                pPoint.X = dx
                pPoint.Y = dy + nCount * dCellSize
                arPoints.Add(pPoint)
            Next

            'top row
            dy = pPointUser.Y + dDistCheck
            dx = pPointUser.X - dDistCheck
            ' Runs right to left and starts one cell short of the right edge, because the
            ' upper-right corner came from the right column. It ends on the upper-left corner.
            For nCount = 2 * nSteps - 1 To 0 Step -1
                pPoint = New PointClass
                pPoint.X = dx + dCellSize * nCount
                pPoint.Y = dy
                arPoints.Add(pPoint)
            Next

            'left column
            dy = pPointUser.Y + dDistCheck
            dx = pPointUser.X - dDistCheck
            ' Stops one cell above the bottom, because both left corners are already in the list.
            For nCount = 1 To nSteps * 2 - 1
                pPoint = New PointClass
                pPoint.X = dx
                pPoint.Y = dy - dCellSize * nCount
                arPoints.Add(pPoint)
            Next
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "")
        End Try
        Return arPoints

    End Function


    ''' <summary>
    ''' Picks, among rivers that meet the cost line, the one whose first matching vertex lies
    ''' closest to the start of the line. It returns the line cut at that vertex, with
    ''' pPointIntersect and pFeatureRiver set through ByRef. If no river matches, the ByRef
    ''' arguments keep their incoming values and an untouched clone of pLineCost is returned. A
    ''' positive dBufDist widens both the coarse overlap test and the vertex test.
    ''' </summary>
    Private Shared Function Line2River(htRivers As Hashtable, pLineCost As IPolyline, ByRef pPointIntersect As IPoint, ByRef pFeatureRiver As IFeature, htParams As Hashtable, Optional dBufDist As Double = -1) As IPolyline
        Dim bOnDownStreamSection As Boolean
        Dim dDist As Double
        Dim pDEntryDrn As DictionaryEntry
        Dim dMinDist As Double
        Dim m_dOffset As Double
        Dim nPt As Integer
        Dim pPointCollectionDfr As IPointCollection
        Dim pCPLineFacc As IClone = pLineCost

        Dim pFeatDrn As IFeature
        Dim pPointCollection As IPointCollection
        Dim pPt As IPoint
        Dim pPtCmp As IPoint
        Dim pPLineFacc As IPolyline, pPLineDrn As IPolyline
        Dim pTopOp As ITopologicalOperator
        Dim pRelOpBuffer As IRelationalOperator, pBufferGeom As IGeometry
        ' A clone is used so that buffering and later rebuilding never alter the caller's
        ' pLineCost.
        pPLineFacc = pCPLineFacc.Clone()
        pTopOp = pPLineFacc

        If dBufDist > 0 Then
            'buffer around the line
            pBufferGeom = pTopOp.Buffer(dBufDist)
        Else
            pBufferGeom = pPLineFacc
        End If
        pRelOpBuffer = pBufferGeom

        dMinDist = Double.MaxValue

        Dim apmgr As ApProgworkMgr = htParams.Item(HMSConfig.C_APPROGMGR)
        Dim apUT As ApUtilsGen = apmgr.pUtils

        Dim bDEBUG As Boolean = False 'set debug

        For Each pDEntryDrn In htRivers
            pFeatDrn = pDEntryDrn.Value
            pPLineDrn = pFeatDrn.Shape

            ' The cheap Disjoint test rules a river out before the vertex-by-vertex search in
            ' GetIntersectPoints is run.
            If Not pRelOpBuffer.Disjoint(pPLineDrn) Then
                pPointCollection = GetIntersectPoints(pPLineFacc, pPLineDrn, True, htParams, dBufDist)
                If pPointCollection.PointCount > 0 Then
                    pPtCmp = New PointClass
                    pPt = pPointCollection.Point(0)
                    ' With asRatio False, dDist is the distance along the cost line to that
                    ' vertex. This lets the river met earliest along the line win, whatever order
                    ' the hashtable yields.
                    pPLineFacc.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPt, False, pPtCmp, dDist, m_dOffset, bOnDownStreamSection)
                    If dDist < dMinDist Then
                        pFeatureRiver = pFeatDrn 'the one on Downstream
                        pPointIntersect = pPt 'intersecting location
                        dMinDist = dDist
                    End If
                End If
            End If
        Next

        ' Example: if the matching vertex lies 350 units along the line, every vertex of pLineCost
        ' less than 350 along is kept, and the intersection vertex is then appended as the new
        ' end.
        If dMinDist < Double.MaxValue Then
            'build a line for downstream 
            pPLineFacc = New PolylineClass
            pPointCollectionDfr = pPLineFacc
            pPointCollection = pLineCost
            ' Vertices are walked in line order, so the rebuilt line keeps pLineCost's direction.
            For nPt = 0 To pPointCollection.PointCount - 1
                pPt = pPointCollection.Point(nPt)
                pLineCost.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPt, False, Nothing, dDist, m_dOffset, bOnDownStreamSection)
                If dDist < dMinDist Then
                    pPointCollectionDfr.AddPoint(pPt)
                End If
            Next
            pPointCollectionDfr.AddPoint(pPointIntersect)
        ElseIf dBufDist > 0 Then
            pBufferGeom = pTopOp.Buffer(dBufDist)
            pRelOpBuffer = pBufferGeom
            For Each pDEntryDrn In htRivers
                pFeatDrn = pDEntryDrn.Value
                pPLineDrn = pFeatDrn.Shape

                If Not pRelOpBuffer.Disjoint(pPLineDrn) Then
                    ' No dBufDist is passed here, so vertices must touch the river geometry
                    ' exactly rather than lie within its buffer.
                    pPointCollection = GetIntersectPoints(pPLineFacc, pPLineDrn, True, htParams)
                    If pPointCollection.PointCount > 0 Then
                        pPtCmp = New PointClass
                        pPt = pPointCollection.Point(0)
                        pPLineFacc.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPt, False, pPtCmp, dDist, m_dOffset, bOnDownStreamSection)
                        If dDist < dMinDist Then
                            pFeatureRiver = pFeatDrn 'the one on Downstream
                            pPointIntersect = pPt 'intersecting location
                            dMinDist = dDist
                        End If
                    End If
                End If
            Next

            If dMinDist < Double.MaxValue Then
                'build a line for downstream 
                pPLineFacc = New PolylineClass
                pPointCollectionDfr = pPLineFacc
                pPointCollection = pLineCost
                For nPt = 0 To pPointCollection.PointCount - 1
                    pPt = pPointCollection.Point(nPt)
                    pLineCost.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPt, False, Nothing, dDist, m_dOffset, bOnDownStreamSection)
                    If dDist < dMinDist Then
                        pPointCollectionDfr.AddPoint(pPt)
                    End If
                Next
                pPointCollectionDfr.AddPoint(pPointIntersect)
            End If
        End If
        ' Either the rebuilt, shortened line or the unmodified clone when no river was matched.
        Return pPLineFacc
    End Function
    ''' <summary>
    ''' Vertices of pPolyLine1 are tested in their stored order, so with bOnlyOne the single result
    ''' is the matching vertex nearest the start of that line. Only existing vertices can be
    ''' returned, never points computed on segments between them.
    ''' </summary>
    Private Shared Function GetIntersectPoints(pPolyLine1 As IPolyline, pPolyLine2 As IPolyline, bOnlyOne As Boolean, htParams As Hashtable, Optional dBufDist As Double = -1) As IPointCollection
        '   ====================================================================
        '   Purpose: get ALL by default or a collection of intersecting point with two intersecting polylines.
        '   Input parameters:
        '       pPolyLine1:     the polyline whose points are tested
        '       pPolyLine2:     the polyline (or its buffer) the points are tested against
        '       bOnlyOne:       true= the search is stopped once a find is found. This means the result contains one only.
        '                       false = search continues until all segments are exhausted in finding points
        '   Return value:       A collection of points
        '   Assumption: None
        '   
        '   Restriction:    Both polylines use m-enabled and sequence of coordinates running starting from the same side (either 
        '                   upstream or downstream)
        '   ====================================================================

        Dim i As Integer, nPoint As Integer
        Dim pPointColl As IPointCollection
        Dim pGeomBuff As IGeometry
        Dim pRelOpBuffer As IRelationalOperator
        Dim pTopOperator As ITopologicalOperator
        Dim pColor As IColor
        Dim pApplication As ESRI.ArcGIS.Framework.IApplication
        Dim pMap As ESRI.ArcGIS.Carto.IMap

        'get parameters
        Dim apmgr As ApProgworkMgr = htParams.Item(HMSConfig.C_APPROGMGR)
        Dim pConfObj As HMSConfig = htParams.Item(HMSConfig.C_HMSCONFIG)
        Dim apUT As ApUtilsGen = apmgr.pUtils
        pApplication = htParams.Item(HMSConfig.C_APPLICATION)
        pMap = htParams.Item(HMSConfig.C_MAP)

        ' pColor stays Nothing when the debug level is 0. Drawing only happens above level 1, so
        ' drawing always has this colour set when the debug level is positive.
        If ApConfigBasic.ProgDebugLevel <> 0 Then
            pColor = apUT.GetRGBColor(0, 0, 255)
        End If

        'now start calculating intersected points
        Dim pIntersectedMultiPoint As IPointCollection
        pIntersectedMultiPoint = New Multipoint

        Dim pPoint As IPoint
        Try
            ' Casting the polyline to IPointCollection gives direct access to its vertices for the
            ' loops below.
            pPointColl = pPolyLine1 'need this step so far
            nPoint = pPointColl.PointCount
            ' A distance of 0 or less, the default -1 included, tests vertices against the line
            ' itself. A positive value tests against a buffer of pPolyLine2.
            If dBufDist <= 0 Then
                ' With no buffer, a vertex counts only if it lies on pPolyLine2 itself.
                pRelOpBuffer = pPolyLine2

                For i = 0 To nPoint - 1
                    pPoint = pPointColl.Point(i)
                    If Not pRelOpBuffer.Disjoint(pPoint) Then
                        ' At debug level above 1, both matching and non-matching vertices are
                        ' drawn, with the same colour and size.
                        If ApConfigBasic.ProgDebugLevel > 1 Then
                            Dim pPt As IPoint = pPoint
                            apUT.AddGraphicPoint(pPt, pMap, 6, pColor, 0, "pnt", False, 0, False)
                        End If

                        pIntersectedMultiPoint.AddPoint(pPoint)
                        If bOnlyOne Then
                            Exit For
                        End If
                    Else
                        If ApConfigBasic.ProgDebugLevel > 1 Then
                            Dim pPt As IPoint = pPoint
                            apUT.AddGraphicPoint(pPt, pMap, 6, pColor, 0, "pnt", False, 0, False)
                        End If
                    End If
                Next
            Else
                pTopOperator = pPolyLine2
                ' The buffer is built once and reused for every vertex.
                pGeomBuff = pTopOperator.Buffer(dBufDist)
                pRelOpBuffer = pGeomBuff

                For i = 0 To nPoint - 1
                    pPoint = pPointColl.Point(i)
                    If Not pRelOpBuffer.Disjoint(pPoint) Then

                        If ApConfigBasic.ProgDebugLevel > 1 Then
                            Dim pPt As IPoint = pPoint
                            ' Matches in the buffered branch are drawn with a Nothing colour,
                            ' unlike misses, so the two show up differently on the map.
                            apUT.AddGraphicPoint(pPt, pMap, 6, Nothing, 0, "pnt", False, 0, False)
                        End If

                        pIntersectedMultiPoint.AddPoint(pPoint)
                        If bOnlyOne Then
                            Exit For
                        End If
                    Else
                        If ApConfigBasic.ProgDebugLevel > 1 Then
                            Dim pPt As IPoint = pPoint
                            apUT.AddGraphicPoint(pPt, pMap, 6, pColor, 0, "pnt", False, 0, False)
                        End If
                    End If
                Next

            End If
        Catch ex As Exception
        End Try

        ' The exception handler is empty, so on error this returns whatever points were collected
        ' so far, possibly none.
        GetIntersectPoints = pIntersectedMultiPoint

    End Function

    ''' <summary>
    ''' For each ring point in arPoints, usually from getSurPoints, traces a cost path over the flow
    ''' direction raster. The path must pass within half a cell of pPoint. Without pRLayerFacc the
    ''' first such path is taken. Otherwise it keeps the one whose ring point has the highest flow
    ''' accumulation. The chosen path is then cut from its start to the place nearest pPoint. It
    ''' returns Nothing when no path reaches pPoint or on error.
    ''' </summary>
    Private Shared Function LineExtInFlowDir2(pPoint As IPoint, dCellSize As Double, ByVal pRasterFDir As IRaster, ByVal pEnv As IRasterAnalysisEnvironment, _
                                              arPoints As ArrayList, pRLayerFacc As IRasterLayer, htparams As Hashtable) As IPolyline

        Dim bExtent As Boolean

        Dim dDistAlong As Double
        Dim dOffSet As Double
        Dim dMaxFacc As Double = -9999
        Dim dFacc As Double

        Dim pColorRed As IRgbColor
        Dim pGeomBuffer As IGeometry

        Dim pMultipoint As IPointCollection
        Dim pPLine As IPolyline
        Dim pPLineExt As IPolyline
        Dim pPLineFacc As IPolyline
        Dim pPointQ As IPoint
        Dim pPointTmp As IPoint
        Dim pDOperator As ESRI.ArcGIS.SpatialAnalyst.IDistanceOp
        Dim pGeomColl As IGeometryCollection
        Dim pNearOperator As IRelationalOperator
        Dim pTopOperator As ITopologicalOperator
        Dim bDebug As Boolean

        Try
            'build a point buffer
            pTopOperator = pPoint
            ' A half-cell buffer treats any path crossing the centre cell as reaching pPoint, even
            ' if no vertex falls exactly on it.
            pGeomBuffer = pTopOperator.Buffer(dCellSize / 2)
            pNearOperator = pGeomBuffer
            pDOperator = New ESRI.ArcGIS.SpatialAnalyst.RasterDistanceOpClass

            bDebug = (ApConfigBasic.ProgDebugLevel And 2) = 2


            For Each pPointQ In arPoints
                pMultipoint = New Multipoint
                'md.add only a point
                pMultipoint.AddPoint(pPointQ)
                'generate a cost path 
                pGeomColl = pDOperator.CostPathAsPolyline(pMultipoint, pRasterFDir, pRasterFDir)
                If pGeomColl.GeometryCount > 0 Then
                    Try
                        pPLineExt = pGeomColl.Geometry(0)
                    Catch exGeom As Exception
                    End Try
                    If Not pPLineExt Is Nothing Then
                        If bDebug Then
                            ApConfigWork.apProgMgr.pUtils.AddGraphicLine(pPLineExt, ApConfigWork.apProgMgr.pMap, 2, Nothing, 0, "line", False, 0, False)
                        End If

                        If Not pNearOperator.Disjoint(pPLineExt) Then
                            If pPLineFacc Is Nothing Then
                                pPLineFacc = pPLineExt
                                ' Without an accumulation layer there is nothing to compare, so
                                ' the first path that reaches pPoint is accepted.
                                If pRLayerFacc Is Nothing Then
                                    Exit For
                                End If
                                ' The first accepted path sets the benchmark accumulation. Later
                                ' paths replace it only when their ring point value is strictly
                                ' greater, so ties keep the earlier one.
                                dMaxFacc = HMSConfig.GetRasterValue(pRLayerFacc, pPointQ)
                            Else
                                dFacc = HMSConfig.GetRasterValue(pRLayerFacc, pPointQ)
                                If dFacc > dMaxFacc Then
                                    pPLineFacc = pPLineExt
                                    dMaxFacc = dFacc
                                End If
                            End If

                        End If
                    End If
                End If
            Next

            If Not pPLineFacc Is Nothing Then
                pPointTmp = New PointClass
                ' dDistAlong is the distance along the chosen path to the point nearest pPoint. It
                ' fixes where the path is cut.
                pPLineFacc.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPoint, False, pPointTmp, dDistAlong, dOffSet, bExtent)
                pPLine = New PolylineClass
                ' Keeps the part from the ring point up to pPoint and drops the rest of the flow
                ' path beyond it.
                pPLineFacc.GetSubcurve(0, dDistAlong, False, pPLine)
                If Not pPLine Is Nothing Then
                    If bDebug Then
                        pColorRed = ApConfigWork.apProgMgr.pUtils.GetRGBColor(0, 255, 0) 'green
                        ApConfigWork.apProgMgr.pUtils.AddGraphicLine(pPLine, ApConfigWork.apProgMgr.pMap, 2, pColorRed, 0, "line", False, 0, False)
                    End If
                End If
            End If

            LineExtInFlowDir2 = pPLine
            Exit Function

        Catch ex As Exception
            Call ApConfig.Write2Log(ex.ToString, False, -1, True, "")
            LineExtInFlowDir2 = Nothing
            Exit Function

        End Try

    End Function
    ''' <summary>
    ''' Builds a two-vertex line that ends at pPoint and points back along the flow. It reflects the
    ''' point dExtentDistance along the cost path through pPoint. If pLineCost is Nothing, a cost
    ''' path is first traced from pPoint over the flow direction raster. The result is Nothing when
    ''' no path can be built.
    ''' </summary>
    Private Shared Function LineExtInFlowDir(pPoint As IPoint, dExtentDistance As Double, pRasterFDir As IRaster, pEnv As ESRI.ArcGIS.GeoAnalyst.IRasterAnalysisEnvironment, _
                                             pLineCost As IPolyline, htparams As Hashtable) As IPolyline
        'this function add nodes to the input line (in flow direction), with the coordinates of the point that is on drn layer
        'this is, as a warranty, to ensure that the line is continuos to touch the layer
        'input point have to be snapped on onto a line in the layer a priori
        'in case that the line layer registered is not ok (lines are not connected) "straight off" is apply
        '(a "straight off" starts from the first pivot point of the line, going in flow direction)

        Dim pMultipoint As IPointCollection
        Dim pPoint3 As IPoint
        Dim pPolyline As IPolyline, pDo As ESRI.ArcGIS.SpatialAnalyst.IDistanceOp
        Dim pGc As IGeometryCollection, dDy As Double
        Dim dDx As Double

        Dim apmgr As ApProgworkMgr = htparams.Item(HMSConfig.C_APPROGMGR)
        Dim apUT As ApUtilsGen = apmgr.pUtils
        Dim pMap As ESRI.ArcGIS.Carto.IMap = htparams.Item(HMSConfig.C_MAP)

        Dim pDistance As Double = dExtentDistance
        Dim x As Double = pPoint.X
        Dim Y As Double = pPoint.Y
        If pLineCost Is Nothing Then
            pMultipoint = New Multipoint
            'md.add only a point
            pMultipoint.AddPoint(pPoint)

            'generate a cost path 
            pDo = New ESRI.ArcGIS.SpatialAnalyst.RasterDistanceOpClass
            ' As in LineExtInFlowDir2, the flow direction raster serves as both cost and backlink
            ' input. Only the first returned geometry is used.
            pGc = pDo.CostPathAsPolyline(pMultipoint, pRasterFDir, pRasterFDir)
            If pGc.GeometryCount > 0 Then 'should be only one
                pLineCost = pGc.Geometry(0)
            End If
        End If

        If Not pLineCost Is Nothing Then

            If (ApConfigBasic.ProgDebugLevel > 1) Then
                apUT.AddGraphicLine(pLineCost, pMap, 2, Nothing, 0, "line", False, 0, False)
            End If

            Dim pPointT0 As IPoint = New PointClass
            ' pPointT0 is the point dExtentDistance along the cost path, measured from its start.
            pLineCost.QueryPoint(esriSegmentExtension.esriNoExtension, pDistance, False, pPointT0)

            ' Reflection through pPoint: for pPoint (100,100) and pPointT0 (100,80), the offsets
            ' are dx=0 and dy=20, so pPoint3 is (100,120).
            dDy = pPoint.Y - pPointT0.Y
            dDx = pPoint.X - pPointT0.X
            pPoint3 = New PointClass
            pPoint3.X = pPoint.X + dDx
            pPoint3.Y = pPoint.Y + dDy

            pPolyline = New PolylineClass
            pMultipoint = pPolyline
            ' Vertex order puts pPoint3 first and pPoint last, so the line ends on the input
            ' point. In the example it runs from (100,120) to (100,100).
            pMultipoint.AddPoint(pPoint3)
            pMultipoint.AddPoint(pPoint)
        End If

        LineExtInFlowDir = pPolyline
    End Function
    ''' <summary>
    ''' Reads a raster value at pPoint through the identify interface and parses the map tip text as
    ''' a number. It returns -9999 when the text is not numeric, nothing is identified, or any call
    ''' fails. Shadows hides any same-named member inherited from ApFunctions.
    ''' </summary>
    Public Shadows Function idCellValue(pPoint As IPoint, ByVal pRLayer As IRasterLayer, pRaster As IRaster) As Double
        Dim dReturn As Double
        dReturn = -9999
        Try

            Dim pIArray As IArray
            Dim pIdentify As IIdentify

            If pRLayer Is Nothing Then
                ' When no layer is given, a temporary layer is built from pRaster so that
                ' IIdentify can be used on it.
                pRLayer = New RasterLayer
                pRLayer.CreateFromRaster(pRaster)
            End If
            If Not pRLayer Is Nothing Then
                pIdentify = pRLayer

            End If
            pIArray = pIdentify.Identify(pPoint)
            If Not pIArray Is Nothing Then
                Dim pRID As IRasterIdentifyObj
                Dim sVal As String
                ' Only the first identify result is read. Its MapTip string carries the cell
                ' value, hence the IsNumeric check before conversion.
                pRID = pIArray.Element(0)
                sVal = pRID.MapTip
                If IsNumeric(sVal) Then
                    dReturn = CDbl(sVal)
                End If
            End If
        Catch ex As Exception
            dReturn = -9999
        End Try
        Return dReturn
    End Function

End Class
