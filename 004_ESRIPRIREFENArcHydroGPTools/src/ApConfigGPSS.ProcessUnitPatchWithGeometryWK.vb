' Splits one patch polygon into unit patches whose summed fitting-point values reach
' dMinPatchVolume, writing each unit to pFCUnitPatch with ValueSum, FEATUREID and zone ID
' attributes. In the ring path the method grows buffers out from a chosen point, sums the grid
' values of fitting points in each new ring and deletes those points. It then cuts the unit out of
' the patch and calls itself on what is left. The polygon and ValueSum of pFPatchMR are state that
' every recursive call shares and shrinks. Connection points tie a patch to a neighbour, so a unit
' is merged with the neighbour's piece once that neighbour is marked done. A ByRef loop counter
' caps the calls in the whole recursion tree, and geoprocessor settings are restored on exit.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices.Marshal

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Framework
Imports ESRI.PRIREFEN.ArcHydroGPTools.ApConfig
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.SpatialAnalyst
Imports System.Math
Partial Public Class ApConfigGPSS
    Inherits ApConfigGP
#Region "Process Unit Patch With Geometry Recursively"

    ''' <summary> Process unit patches with fixed (giver) geometry. </summary>
    ''' <param name="pFPatchMR"> The larger patch to process. </param>
    ''' <param name="pFCFitPnt"> Fitting Points (Output of FitPointsToMInusOneLayerFeeaturesWk). </param>
    ''' <param name="pFCUnitPatch"> Output patches (Multi patches, Single (Merged) patches, Remaining). </param>
    ''' <param name="debugLevel"> Level of debug information display. </param>
    ''' <history>
    ''' 2011-06-27: use the connecting point coming from neighboring patch as the source for
    ''' processing the current patch. 2012-06-26: try to include all points from MaxDistantPointPair
    ''' in the first growth. </history>
    Public Shared Function ProcessUnitPatchWithGeometryWK( _
                            ByRef pFPatchMR As ApFPatch, _
                            ByVal pFCFitPnt As IFeatureClass, _
                            ByVal pFCUnitPatch As IFeatureClass, _
                            ByVal dMinPatchVolume As Double, _
                            ByVal dCellSize As Double, _
                            ByVal dMeanValue As Double, _
                            ByRef iLoop As Integer, _
                            Optional ByVal nMaxLoops As Integer = 600, _
                            Optional ByVal nRings As Integer = 50, _
                            Optional ByVal pConnPoint As ApFPatch.ApConnPoint = Nothing, _
                            Optional ByVal processingType As PatchProcessingType = PatchProcessingType.MultipleUnits, _
                            Optional ByVal bSaveRemainder As Boolean = False, _
                            Optional ByVal nDefaultR As Integer = 1, _
                            Optional ByRef trackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel = Nothing, _
                            Optional ByRef messages As ESRI.ArcGIS.Geodatabase.IGPMessages = Nothing, _
                            Optional ByVal debugLevel As Integer = 0 _
                        ) As Integer
        ' The geoprocessor is only configured here and reset in the Finally block, so its saved
        ' settings must be read before they are changed.
        Dim gpUtil As IGPUtilities2
        Dim pGeoProcessor As IGeoProcessor
        Dim bOldOverwriteOutput As Boolean
        Dim bOldAddOutput As Boolean
        Dim sOldSnapRst As String
        ' lTicks is reset before each timed step and feeds the per-step timing messages, while
        ' lTicks1 keeps the start of the whole call for the closing summary message.
        Dim lTicks As Long = DateTime.Now.Ticks
        Dim lTicks1 As Long = DateTime.Now.Ticks

        Try
            gpUtil = New GPUtilities
            pGeoProcessor = New GeoProcessor

            Dim pParas As IVariantArray = New VarArray
            bOldOverwriteOutput = pGeoProcessor.OverwriteOutput
            bOldAddOutput = pGeoProcessor.AddOutputsToMap
            sOldSnapRst = pGeoProcessor.GetEnvironmentValue("SnapRaster")
            pGeoProcessor.AddOutputsToMap = False
            pGeoProcessor.OverwriteOutput = True

            ' iLoop is ByRef and shared by every call in the recursion tree, so it counts all
            ' calls, not the depth. With nMaxLoops = 600 the 601st call returns MaxLoopReached
            ' before doing any work, and each caller that checks the result passes it straight up.
            iLoop += 1
            If iLoop > nMaxLoops Then
                ShowMsgGP(messages, "MaxLoopReached " & iLoop, True, True, Nothing, 3)
                Return MaxLoopReached
            End If
            Dim dNearDistance As Double
            Dim nReps As Integer = 1

            Dim pOldPatchPoly As IPolygon
            Dim pTopo As ITopologicalOperator
            Dim dCellSpacing As Double
            Dim iStatus As Integer = 0

            With pFPatchMR
                ' Geometry work uses the patch's plain polygon instead of its multipatch. The
                ' recursive calls below read and replace .pPoly, so every call sees the patch
                ' already reduced by earlier units.
                pOldPatchPoly = .pPoly 'Use the cooresponding Polygon to replace the Multipatch to reduce processing time
                dCellSpacing = dCellSize

                Dim pPolyRadius As IPolygon
                Dim pPolyRadiusPrev As IPolygon
                Dim dRadius As Double
                Dim pCenterPoint As IPoint
                Dim pFeaCurPnt As IFeature
                Dim pFields As IFields
                Dim pSpatialFilter As ISpatialFilter
                Dim pFeaCurPGA As IFeature
                Dim iPntCount As Integer
                Dim j As Integer
                Dim iPntPGACount As Integer
                Dim dPntPGASum As Double
                Dim dDisTemp As Double
                Dim dClosestNNPntDist As Double
                Dim sNNOIDlist As String
                Dim iNNCount As Integer
                Dim dDisMnPertP As Double
                Dim dDisMxPertP As Double
                Dim pClosestCurPnt As IPoint
                Dim bpoints As Boolean
                Dim sngDistances() As Single
                Dim iCurPntsIdx As Integer
                Dim pFCom As IFeatureCursor
                Dim pCenterValueSum As Double
                Dim iGridCodeFN As Integer
                Dim sWhereClause As String
                Dim pQueryFilter As IQueryFilter

                ' Radius mode takes a fixed disc around the connection point instead of growing
                ' rings until a target volume is met. Every other processing type goes to the Else
                ' branch.
                If processingType = PatchProcessingType.SingleUnitWithRadius Then

                    Dim pSpaFilter As ISpatialFilter
                    pSpaFilter = New SpatialFilter
                    pSpaFilter.GeometryField = pFCFitPnt.ShapeFieldName
                    pSpaFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects

                    pSpatialFilter = pSpaFilter

                    dPntPGASum = 0
                    lTicks = System.DateTime.Now.Ticks
                    ' The buffer distance is a cell size times a cell count, held in an Integer,
                    ' so it is rounded. A cell size of 30 with nDefaultR = 1 gives a 30-unit
                    ' buffer.
                    iPntCount = dCellSize * nDefaultR
                    iGridCodeFN = GetGridCodeFieldIndex(pFCFitPnt)
                    Try
                        'Before each loop of aggregation, intersect the process button with remaining part of the patch

                        pTopo = pConnPoint.pPoint
                        pPolyRadius = pTopo.Buffer(iPntCount)
                        ' Bit 4 of debugLevel turns on drawing of each search polygon on the map.
                        ' The same test is used for the ring and connection-polygon drawings
                        ' further down.
                        If (debugLevel And 4) = 4 Then
                            ApConfigWork.pApProgMgr.pUtils.AddGraphicPolygon(pPolyRadius, ApConfigWork.pApProgMgr.pMap, esriSimpleLineStyle.esriSLSSolid, 2, Nothing, esriSimpleFillStyle.esriSFSDiagonalCross, New RgbColor With {.Blue = 250}, "poly", False, 0, False)
                        End If

                        sNNOIDlist = ""
                        pSpatialFilter.Geometry = pPolyRadius

                        ' Every fitting point that intersects the disc is summed, and the OID list
                        ' is built only for the shape of the loop. This branch does not delete the
                        ' points.
                        pFCom = pFCFitPnt.Search(pSpatialFilter, False)
                        pFeaCurPGA = pFCom.NextFeature
                        Dim sFeaOIDs As String = ""
                        Dim sOID As String

                        Do While Not pFeaCurPGA Is Nothing
                            dPntPGASum += pFeaCurPGA.Value(iGridCodeFN)

                            sOID = pFeaCurPGA.OID
                            If sFeaOIDs = "" Then
                                sFeaOIDs = sOID
                            Else
                                sFeaOIDs = sFeaOIDs & "," & sOID
                            End If
                            pFeaCurPGA = pFCom.NextFeature
                        Loop
                        pConnPoint.ValueSum = dPntPGASum
                        ' The disc's sum becomes the connection point's share and is taken off the
                        ' patch's remaining sum. The patch polygon itself is not cut here.
                        pFPatchMR.ValueSum = pFPatchMR.ValueSum - dPntPGASum

                        ' While the patch still holds more than one minimum volume, the method
                        ' calls itself again in radius mode. Only when that no longer holds is a
                        ' remainder considered.
                        If pFPatchMR.ValueSum > dMinPatchVolume Then
                            ProcessUnitPatchWithGeometryWK(pFPatchMR, pFCFitPnt, pFCUnitPatch, dMinPatchVolume, dCellSize, dMeanValue, iLoop, nMaxLoops, nRings, pConnPoint, PatchProcessingType.SingleUnitWithRadius, , nDefaultR, trackCancel, messages, debugLevel)
                        ElseIf pConnPoint.RelatedPoint Is Nothing OrElse Not pConnPoint.RelatedPoint.IsDone Then
                            If bSaveRemainder Then
                                Dim pFeaUnitsPCom As IFeature
                                pFeaUnitsPCom = pFCUnitPatch.CreateFeature
                                ' The whole current patch polygon is written with the remaining
                                ' sum. It is also stored on the connection point so later merging
                                ' can use it.
                                pFeaUnitsPCom.Shape = .pPoly
                                pConnPoint.pPoly = .pPoly

                                ApConfigWork.pApProgMgr.pUtils.SetValue(pFeaUnitsPCom, "ValueSum", pFPatchMR.ValueSum)
                                ApConfigWork.pApProgMgr.pUtils.SetValue(pFeaUnitsPCom, "FEATUREID", .ZoneID)
                                ApConfigWork.pApProgMgr.pUtils.SetValue(pFeaUnitsPCom, FN_ZONEID, .ZoneID)
                                pFeaUnitsPCom.Store()
                                ' RemainderSaved is checked at the end of the MultipleUnits path,
                                ' so the same leftover is not written a second time.
                                .RemainderSaved = True
                            End If
                        End If
                    Catch ex As Exception
                        ' Errors in this branch are logged and turned into status -1278 rather
                        ' than rethrown. The caller still gets a normal return value and the
                        ' cursor is still released.
                        ShowMsgGP(messages, ex.ToString, False, False, Nothing, 15)
                        Write2Log(ex.ToString, False, -1, True, "", Nothing)
                        iStatus = -1278
                    Finally
                        ' The search cursor is a COM object and is released explicitly. The forced
                        ' collection then frees any other runtime wrappers left from the search
                        ' before the next step.
                        If Not pFCom Is Nothing Then
                            ReleaseComObject(pFCom)
                            pFCom = Nothing
                        End If
                        System.GC.Collect()
                        System.GC.WaitForPendingFinalizers()
                    End Try
                Else
                    ' Every non-radius path first finds the two farthest-apart points of the patch
                    ' polygon. pGACol is passed empty, and the points it holds afterwards are
                    ' scanned below for the point farthest from the connection point.
                    iGridCodeFN = GetGridCodeFieldIndex(pFCFitPnt)
                    Dim pMxDisPntPair As ApFPatch.ApPointsPair
                    Dim pPntFrom As IPoint
                    Dim pPntTo As IPoint
                    Dim dDistance As Double = System.Double.MinValue

                    Dim pGACol As System.Collections.Generic.List(Of IPoint)
                    Dim lsPnts As New System.Collections.Generic.List(Of ApFPatch.ApPointsPair)

                    Dim pPoly As IPolygon = pOldPatchPoly

                    pGACol = New System.Collections.Generic.List(Of IPoint)
                    pMxDisPntPair = GetMaxDistantPointPair(pPoly, pGACol, lsPnts, "0.000000")
                    ' With no connection point, the first one is made from one end of the farthest
                    ' pair, and the patch is handed to ProcessUnitPatchWithGeometrySingle. Only a
                    ' MaxLoopReached result from that call stops this one early. Any other result
                    ' falls through to the summary message and returns iStatus.
                    If pConnPoint Is Nothing Then
                        pPntFrom = pMxDisPntPair.PointFrom
                        pConnPoint = New ApFPatch.ApConnPoint(pPntFrom, pFPatchMR.OID, pFPatchMR.OID)
                        processingType = PatchProcessingType.MultipleUnits

                        lsPnts.Clear()
                        lsPnts = Nothing
                        If ProcessUnitPatchWithGeometrySingle(pFPatchMR, pFCFitPnt, pFCUnitPatch, dMinPatchVolume, dCellSize, dMeanValue, iLoop, nMaxLoops, nRings, trackCancel, messages, debugLevel) = MaxLoopReached Then
                            Return MaxLoopReached
                        End If
                    Else
                        Dim pRelatedConnPoint As ApFPatch.ApConnPoint
                        pRelatedConnPoint = pConnPoint.RelatedPoint
                        Dim dNewVolume As Double
                        Dim bDone As Boolean
                        ' This test is true only when volume mode is used and the neighbour's unit
                        ' is already finished. In that case this patch only has to supply what the
                        ' neighbour still lacks, growing from the shared connection point.
                        If Not pRelatedConnPoint Is Nothing AndAlso pRelatedConnPoint.IsDone AndAlso processingType = PatchProcessingType.SingleUnitWithVolume Then
                            Dim pFeaUnitsPCon As IFeature
                            Dim pNewPoly As IPolygon
                            ' Value still needed from this patch once the finished neighbour unit
                            ' is counted: a minimum of 100 and a neighbour sum of 40 leave 60.
                            ' Zero or less means the neighbour alone reaches the minimum; then, or
                            ' when the patch holds less than that, the neighbour is written alone.
                            dNewVolume = dMinPatchVolume - pRelatedConnPoint.ValueSum
                            ' This test needs both a positive shortfall and a patch sum that can
                            ' cover it. For example, a minimum of 100, a neighbour sum of 40 and a
                            ' patch sum of 70 pass, while a patch sum of 50 fails.
                            If dNewVolume > 0 AndAlso .ValueSum >= dNewVolume Then
                                If processingType = PatchProcessingType.SingleUnitWithVolume Then
                                    'One of the connecting unit patches has not been processed
                                    pPntTo = pConnPoint.pPoint
                                End If
                            Else 'No new volume can be generated to reach dMinPatchVolume 
                                'by processing the current patch only
                                'This situation has been rare
                                pFeaUnitsPCon = pFCUnitPatch.CreateFeature
                                ' The neighbour's finished piece is written as a unit by itself,
                                ' using its own ValueSum. Marking the connection point done
                                ' records that this link is settled.
                                pFeaUnitsPCon.Shape = pRelatedConnPoint.pPoly
                                ApConfigWork.pApProgMgr.pUtils.SetValue(pFeaUnitsPCon, "ValueSum", pRelatedConnPoint.ValueSum)
                                ApConfigWork.pApProgMgr.pUtils.SetValue(pFeaUnitsPCon, "FEATUREID", .ZoneID)
                                ApConfigWork.pApProgMgr.pUtils.SetValue(pFeaUnitsPCon, FN_ZONEID, pFPatchMR.ZoneID)
                                pFeaUnitsPCon.Store()

                                pConnPoint.IsDone = True
                                bDone = True
                            End If
                        Else
                            'Find the points at the maximum distance to the location of clcntPnt
                            dNewVolume = dMinPatchVolume
                            Dim pConnPnt As IPoint
                            Dim pGAPnt As IPoint
                            Dim dCurDisVal As Double
                            pConnPnt = pConnPoint.pPoint
                            For Each pGAPnt In pGACol
                                dCurDisVal = GetPointsDistance(pConnPnt, pGAPnt)
                                If dCurDisVal > dDistance Then
                                    dDistance = dCurDisVal
                                    pPntTo = pGAPnt
                                End If
                            Next
                        End If
                        ' Growth runs only when the patch can still supply the target. Otherwise
                        ' bDone is set and, in MultipleUnits mode, the whole patch is recorded on
                        ' the connection point.
                        If .ValueSum >= dNewVolume AndAlso dNewVolume > 0 Then
                            Dim dTotalArea As Double
                            Dim dTemp As Double
                            If processingType = PatchProcessingType.SingleUnitWithVolume Then
                                ' Despite its name, dTotalArea is used as the starting buffer
                                ' distance, sqrt(2·V/mean). With V = 500 and a mean of 10 it is
                                ' sqrt(100) = 10. It is raised to at least one cell so the first
                                ' ring is never smaller than a cell.
                                dTotalArea = Math.Sqrt(2 * dNewVolume / dMeanValue)
                            Else
                                dTotalArea = Math.Sqrt(2 * dMinPatchVolume / dMeanValue)
                            End If
                            If dTotalArea < dCellSize Then
                                dTotalArea = dCellSize
                            End If
                            dTemp = dTotalArea / dCellSize
                            ' nReps sets how many cells each ring adds, from the starting radius
                            ' measured in cells. Under 10 cells each ring adds 1 cell, from 10 to
                            ' under 50 it adds 2, and from 50 up it adds 3. A radius of 10 with a
                            ' cell size of 1 gives 2.
                            If dTemp < 10 Then
                                nReps = 1
                            ElseIf dTemp < 50 AndAlso dTemp >= 10 Then
                                nReps = 2
                            Else
                                nReps = 3
                            End If
                            sNNOIDlist = ""

                            pSpatialFilter = New SpatialFilter
                            pSpatialFilter.GeometryField = pFCFitPnt.ShapeFieldName
                            pSpatialFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects

                            dPntPGASum = 0


                            ''''''''''''''''''''''''''''''''''''
                            ' Loop for buffer distance increment
                            ''''''''''''''''''''''''''''''''''''
                            Dim pPolyRadiusUnit As IPolygon


                            ' The loop makes nRings + 1 passes, for i from 0 to nRings. dPntPGASum
                            ' carries over from ring to ring, so it is the running total for the
                            ' whole growing disc.
                            For i As Integer = 0 To nRings
                                lTicks = System.DateTime.Now.Ticks
                                ' The radius is held in an Integer, so fractions are rounded. With
                                ' a start of 10, a cell size of 1 and nReps = 2, the rings reach
                                ' 10, 12, 14 and so on.
                                iPntCount = dTotalArea + CInt(i * dCellSize * nReps)
                                Try

                                    'Before each loop of aggregation, intersect the process button with remaining part of the patch

                                    pTopo = pPntTo
                                    pPolyRadius = pTopo.Buffer(iPntCount)
                                    ' Only the new annulus between this buffer and the previous
                                    ' one is searched, so no point is counted twice as the disc
                                    ' grows. The first pass searches the full disc.
                                    If Not pPolyRadiusPrev Is Nothing Then
                                        pTopo = pPolyRadius
                                        pPolyRadiusUnit = pTopo.Difference(pPolyRadiusPrev)
                                    Else
                                        pPolyRadiusUnit = pPolyRadius
                                    End If
                                    ' The full current buffer is kept. The next pass needs it for
                                    ' its annulus, and the unit polygon is cut with it once the
                                    ' target is reached.
                                    pPolyRadiusPrev = pPolyRadius
                                    If (debugLevel And 4) = 4 Then
                                        If i Mod 2 = 0 Then
                                            ApConfigWork.pApProgMgr.pUtils.AddGraphicPolygon(pPolyRadiusUnit, ApConfigWork.pApProgMgr.pMap, esriSimpleLineStyle.esriSLSSolid, 2, Nothing, esriSimpleFillStyle.esriSFSDiagonalCross, Nothing, "poly", False, 0, False)
                                        Else
                                            ApConfigWork.pApProgMgr.pUtils.AddGraphicPolygon(pPolyRadiusUnit, ApConfigWork.pApProgMgr.pMap, esriSimpleLineStyle.esriSLSSolid, 2, Nothing, esriSimpleFillStyle.esriSFSDiagonalCross, New RgbColor With {.Blue = 250}, "poly", False, 0, False)
                                        End If
                                    End If

                                    sNNOIDlist = ""
                                    pSpatialFilter.Geometry = pPolyRadiusUnit

                                    pFCom = pFCFitPnt.Search(pSpatialFilter, False)
                                    pFeaCurPGA = pFCom.NextFeature
                                    Dim sFeaOIDs As String = ""
                                    Dim sOID As String

                                    Do While Not pFeaCurPGA Is Nothing
                                        dPntPGASum += pFeaCurPGA.Value(iGridCodeFN)

                                        sOID = pFeaCurPGA.OID
                                        If sFeaOIDs = "" Then
                                            sFeaOIDs = sOID
                                        Else
                                            sFeaOIDs = sFeaOIDs & "," & sOID
                                        End If
                                        pFeaCurPGA = pFCom.NextFeature
                                    Loop
                                    ' The counted points are removed from the fitting-point class
                                    ' by OID, for example "OBJECTID in (3,7,9)". Later rings and
                                    ' later recursive calls therefore cannot count them again.
                                    ' This permanently changes the input class.
                                    If Not sFeaOIDs = "" Then 'Remove Fitting points from FC
                                        sWhereClause = pFCFitPnt.OIDFieldName & " in (" & sFeaOIDs & ")"
                                        pQueryFilter = New QueryFilter
                                        pQueryFilter.WhereClause = sWhereClause
                                        CType(pFCFitPnt, ITable).DeleteSearchedRows(pQueryFilter)
                                    End If
                                    ' Growth stops at the first ring where the running total
                                    ' reaches the target, or at the last ring even if it falls
                                    ' short. So the final unit can hold less than dNewVolume.
                                    If dPntPGASum >= dNewVolume OrElse i = nRings Then
                                        ShowMsgGP(messages, "iLoop=" & iLoop & " R=" & iPntCount & ", dValSum=" & dPntPGASum & " done. sOIDs=" & sFeaOIDs & " dt=" & GetDSMsg(lTicks, -1, 10000000, "0.00", "s"), False, False, Nothing, debugLevel)

                                        lTicks = System.DateTime.Now.Ticks
                                        pTopo = .pPoly
                                        ' The unit is the patch clipped to the full grown disc,
                                        ' not just to the last ring.
                                        pOldPatchPoly = pTopo.Intersect(pPolyRadiusPrev, esriGeometryDimension.esriGeometry2Dimension)

                                        ' When the neighbour is already finished, this piece is
                                        ' joined to the neighbour's polygon. Their sums are added
                                        ' and the two are written as one unit.
                                        If processingType = PatchProcessingType.SingleUnitWithVolume AndAlso Not pConnPoint.RelatedPoint Is Nothing AndAlso pConnPoint.RelatedPoint.IsDone Then
                                            pConnPoint.ValueSum = dPntPGASum
                                            pConnPoint.pPoly = pOldPatchPoly
                                            If Not pConnPoint.RelatedPoint Is Nothing AndAlso pConnPoint.RelatedPoint.IsDone Then
                                                Try
                                                    Dim pFeaUnitsPCon As IFeature
                                                    Dim pNewPoly As IPolygon
                                                    pTopo = pConnPoint.pPoly
                                                    pNewPoly = pTopo.Union(pConnPoint.RelatedPoint.pPoly)

                                                    pFeaUnitsPCon = pFCUnitPatch.CreateFeature
                                                    pFeaUnitsPCon.Shape = pNewPoly
                                                    ApConfigWork.pApProgMgr.pUtils.SetValue(pFeaUnitsPCon, "ValueSum", dPntPGASum + pRelatedConnPoint.ValueSum)
                                                    ApConfigWork.pApProgMgr.pUtils.SetValue(pFeaUnitsPCon, "FEATUREID", .ZoneID)
                                                    ApConfigWork.pApProgMgr.pUtils.SetValue(pFeaUnitsPCon, FN_ZONEID, .ZoneID)
                                                    pFeaUnitsPCon.Store()
                                                Catch ex As Exception
                                                    ' A failed union or write only sets status -1239.
                                                    ' The patch is still reduced below, as if the unit
                                                    ' had been stored.
                                                    iStatus = -1239
                                                End Try
                                            End If
                                        Else
                                            Dim pFeaUnitsPCon As IFeature
                                            pFeaUnitsPCon = pFCUnitPatch.CreateFeature
                                            ' Otherwise the clipped piece is written as a unit by
                                            ' itself with the ring total.
                                            pFeaUnitsPCon.Shape = pOldPatchPoly
                                            ApConfigWork.pApProgMgr.pUtils.SetValue(pFeaUnitsPCon, "ValueSum", dPntPGASum)
                                            ApConfigWork.pApProgMgr.pUtils.SetValue(pFeaUnitsPCon, "FEATUREID", .ZoneID)
                                            ApConfigWork.pApProgMgr.pUtils.SetValue(pFeaUnitsPCon, FN_ZONEID, .ZoneID)
                                            pFeaUnitsPCon.Store()
                                        End If


                                        ' The polygon is simplified before the Difference, which
                                        ' the topological operators rely on for valid geometry.
                                        ' The grown disc is then cut out and its sum is taken off
                                        ' the patch's ValueSum. All later recursive calls work on
                                        ' this smaller patch.
                                        pTopo = .pPoly
                                        pTopo.Simplify()
                                        .pPoly = pTopo.Difference(pPolyRadius)
                                        .ValueSum = .ValueSum - dPntPGASum

                                        ShowMsgGP(messages, "iLoop=" & iLoop & " R=" & iPntCount & " dSum=" & dPntPGASum & ", dMinPatchVolume=" & dMinPatchVolume & ", dRemainVolume=" & dNewVolume, False, False, Nothing, debugLevel)
                                        ' Only MultipleUnits keeps splitting. For example, with a
                                        ' minimum of 100 and 250 left, 250 is more than 200, so
                                        ' the method recurses from the same connection point. The
                                        ' farthest point is then found again on the smaller
                                        ' polygon.
                                        If processingType = PatchProcessingType.MultipleUnits Then
                                            If .ValueSum > 2 * dMinPatchVolume Then
                                                If ProcessUnitPatchWithGeometryWK(pFPatchMR, pFCFitPnt, pFCUnitPatch, dMinPatchVolume, dCellSize, dMeanValue, iLoop, nMaxLoops, nRings, pConnPoint, processingType, bSaveRemainder, nDefaultR, trackCancel, messages, debugLevel) = MaxLoopReached Then
                                                    Return MaxLoopReached
                                                End If
                                                bDone = False
                                            ElseIf Not pConnPoint.RelatedPoint Is Nothing AndAlso Not pConnPoint.RelatedPoint.IsDone Then

                                                If .ValueSum > dMinPatchVolume Then
                                                    If ProcessUnitPatchWithGeometryWK(pFPatchMR, pFCFitPnt, pFCUnitPatch, dMinPatchVolume, dCellSize, dMeanValue, iLoop, nMaxLoops, nRings, pConnPoint, PatchProcessingType.SingleUnitWithRadius, , nDefaultR, trackCancel, messages, debugLevel) = MaxLoopReached Then
                                                        Return MaxLoopReached
                                                    End If
                                                    If .ValueSum > 0 Then
                                                        ' Passing no connection point sends the next call
                                                        ' into the branch that builds a new connection point
                                                        ' and uses ProcessUnitPatchWithGeometrySingle.
                                                        If ProcessUnitPatchWithGeometryWK(pFPatchMR, pFCFitPnt, pFCUnitPatch, dMinPatchVolume, dCellSize, dMeanValue, iLoop, nMaxLoops, nRings, , processingType, True, nDefaultR, trackCancel, messages, debugLevel) = MaxLoopReached Then
                                                            Return MaxLoopReached
                                                        End If
                                                    End If
                                                    bDone = False
                                                Else
                                                    ' Too little is left for another unit, so the
                                                    ' leftover polygon is written only when the caller
                                                    ' asked for remainders. This path does not set
                                                    ' RemainderSaved.
                                                    If bSaveRemainder Then
                                                        Dim pFeaUnitsPCom As IFeature
                                                        pFeaUnitsPCom = pFCUnitPatch.CreateFeature
                                                        pFeaUnitsPCom.Shape = .pPoly
                                                        ApConfigWork.pApProgMgr.pUtils.SetValue(pFeaUnitsPCom, "ValueSum", .ValueSum)
                                                        ApConfigWork.pApProgMgr.pUtils.SetValue(pFeaUnitsPCom, "FEATUREID", .ZoneID)
                                                        ApConfigWork.pApProgMgr.pUtils.SetValue(pFeaUnitsPCom, FN_ZONEID, .ZoneID)
                                                        pFeaUnitsPCom.Store()
                                                    End If
                                                    bDone = True
                                                End If
                                            ' With no neighbour, or a neighbour already done,
                                            ' anything above one minimum volume is split again. A
                                            ' smaller leftover is saved when bSaveRemainder is
                                            ' set, and RemainderSaved is flagged so the closing
                                            ' block does not write it again.
                                            ElseIf .ValueSum > dMinPatchVolume Then
                                                If ProcessUnitPatchWithGeometryWK(pFPatchMR, pFCFitPnt, pFCUnitPatch, dMinPatchVolume, dCellSize, dMeanValue, iLoop, nMaxLoops, nRings, pConnPoint, processingType, bSaveRemainder, nDefaultR, trackCancel, messages, debugLevel) = MaxLoopReached Then
                                                    Return MaxLoopReached
                                                End If
                                                bDone = False
                                            Else
                                                If bSaveRemainder Then
                                                    Dim pFeaUnitsPCom As IFeature
                                                    pFeaUnitsPCom = pFCUnitPatch.CreateFeature
                                                    pFeaUnitsPCom.Shape = .pPoly
                                                    ApConfigWork.pApProgMgr.pUtils.SetValue(pFeaUnitsPCom, "ValueSum", .ValueSum)
                                                    ApConfigWork.pApProgMgr.pUtils.SetValue(pFeaUnitsPCom, "FEATUREID", .ZoneID)
                                                    ApConfigWork.pApProgMgr.pUtils.SetValue(pFeaUnitsPCom, FN_ZONEID, .ZoneID)
                                                    .RemainderSaved = True
                                                    pFeaUnitsPCom.Store()
                                                End If
                                                bDone = True
                                            End If
                                        Else
                                            ' The volume and other single-unit modes stop after
                                            ' one unit.
                                            bDone = True
                                        End If
                                        ' The loop is left only after a unit is written. If a ring
                                        ' throws, the Catch below records the error and the loop
                                        ' goes on with the next larger ring.
                                        Exit For
                                    End If
                                Catch ex As Exception
                                    ShowMsgGP(messages, ex.ToString, False, False, Nothing, 15)
                                    Write2Log(ex.ToString, False, -1, True, "", Nothing)
                                    iStatus = -1278
                                Finally
                                    If Not pFCom Is Nothing Then
                                        ReleaseComObject(pFCom)
                                        pFCom = Nothing
                                    End If
                                    System.GC.Collect()
                                    System.GC.WaitForPendingFinalizers()
                                End Try
                            Next

                        Else
                            bDone = True
                        End If

                        ' The closing bookkeeping for MultipleUnits runs once this call has
                        ' stopped splitting. The connection point is marked done and takes the
                        ' patch's remaining polygon and sum. This lets the neighbouring patch,
                        ' reaching this point through RelatedPoint, merge with it later.
                        If bDone AndAlso processingType = PatchProcessingType.MultipleUnits Then
                            With pFPatchMR

                                pConnPoint.IsDone = True
                                pConnPoint.pPoly = .pPoly
                                pConnPoint.ValueSum = .ValueSum


                                If (debugLevel And 4) = 4 Then
                                    ApConfigWork.pApProgMgr.pUtils.AddGraphicPolygon(pConnPoint.pPoly, ApConfigWork.pApProgMgr.pMap, esriSimpleLineStyle.esriSLSSolid, 2, Nothing, esriSimpleFillStyle.esriSFSDiagonalCross, Nothing, "poly", False, 0, False)
                                End If
                                Dim pCurConnPoint As ApFPatch.ApConnPoint
                                pCurConnPoint = pConnPoint.RelatedPoint
                                ' If the neighbour finished first, the two leftover pieces are
                                ' joined and written as one unit with their combined sum. This
                                ' happens only when the neighbour has a polygon.
                                If Not pCurConnPoint Is Nothing AndAlso pCurConnPoint.IsDone Then
                                    Dim pFeaUnitsPCon As IFeature
                                    Dim pNewPoly As IPolygon
                                    If Not pCurConnPoint.pPoly Is Nothing Then
                                        pTopo = pConnPoint.pPoly
                                        pTopo.Simplify()
                                        pNewPoly = pTopo.Union(pCurConnPoint.pPoly)

                                        pFeaUnitsPCon = pFCUnitPatch.CreateFeature
                                        pFeaUnitsPCon.Shape = pNewPoly
                                        ApConfigWork.pApProgMgr.pUtils.SetValue(pFeaUnitsPCon, "ValueSum", pConnPoint.ValueSum + pCurConnPoint.ValueSum)
                                        ApConfigWork.pApProgMgr.pUtils.SetValue(pFeaUnitsPCon, "FEATUREID", .ZoneID)
                                        ApConfigWork.pApProgMgr.pUtils.SetValue(pFeaUnitsPCon, FN_ZONEID, .ZoneID)
                                        pFeaUnitsPCon.Store()
                                    End If
                                ElseIf pCurConnPoint Is Nothing AndAlso Not .RemainderSaved Then
                                    Dim pFeaUnitsPCon As IFeature
                                    pFeaUnitsPCon = pFCUnitPatch.CreateFeature
                                    pFeaUnitsPCon.Shape = pConnPoint.pPoly
                                    ApConfigWork.pApProgMgr.pUtils.SetValue(pFeaUnitsPCon, "ValueSum", pConnPoint.ValueSum)
                                    ApConfigWork.pApProgMgr.pUtils.SetValue(pFeaUnitsPCon, "FEATUREID", .ZoneID)
                                    ApConfigWork.pApProgMgr.pUtils.SetValue(pFeaUnitsPCon, FN_ZONEID, .ZoneID)
                                    pFeaUnitsPCon.Store()
                                End If
                            End With
                        End If
                    End If
                End If
                ' The summary message reports the remaining patch sum and the elapsed time for the
                ' whole call, measured from lTicks1.
                ShowMsgGP(messages, "iLoop=" & iLoop & " R=" & iPntCount & ",OID=" & pFPatchMR.OID & ", dSum=" & dPntPGASum & _
                ", iLoops=" & iLoop & " dMinPatchVolume=" & dMinPatchVolume & " dReminingVolume=" & pFPatchMR.ValueSum & _
                " dt=" & GetDS(lTicks1, -1, 10000000), False, False, Nothing, debugLevel)

            End With

            ' The return value is 0 on success. An error caught inside a step gives -1278 and a
            ' failed merged write gives -1239. An error outside those steps is caught below and
            ' gives -1310. MaxLoopReached is returned directly where it is detected.
            Return iStatus

        Catch ex As Exception
            ShowMsgGP(messages, "ProcessUnitPatchWithGeometryWK: " & ex.Message, False, False, Nothing, 15)
            Return -1310
        Finally
            ' The geoprocessor's overwrite and add-to-map settings are restored on every exit.
            ' SnapRaster is restored only when a non-empty value was saved.
            If Not pGeoProcessor Is Nothing Then
                pGeoProcessor.AddOutputsToMap = bOldAddOutput
                pGeoProcessor.OverwriteOutput = bOldOverwriteOutput
                If sOldSnapRst <> "" Then
                    pGeoProcessor.SetEnvironmentValue("SnapRaster", sOldSnapRst)
                End If
            End If
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()
        End Try

    End Function
#End Region 'Process Unit Patch With Geometry Recursively
End Class
