' Splits one zone polygon into unit patches that each hold at least a minimum volume of point
' values. Each pass picks a centre from the polygon's farthest point pair and grows rings around
' it, summing and deleting the fit points that fall in each ring until the minimum is reached or
' the rings run out. The disc is clipped to the zone, or the whole zone is taken when too little
' would remain, and it is written to the patch feature class with its value sum and zone ID. The
' disc is then cut out of the zone and its value subtracted, and passes repeat until the remainder
' falls below twice the minimum and becomes the last patch.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Catalog
Imports ESRI.PRIREFEN.ApHydro.TopologyTools
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.PRIREFEN.IRefSys
Partial Public Class ApConfigGPSS
    Inherits ApConfigGP

    ''' <summary>
    ''' Returns 0 when every step succeeds, -1278 if any ring step raised an error (processing still
    ''' continues), and -1310 if an error escaped to the outer handler. pFPatchMR is changed in
    ''' place: its pPoly and ValueSum shrink with each patch cut out. Fit points that are counted
    ''' are deleted from pFCFitPnt. iLoop is only echoed in the final message.
    ''' </summary>
    Public Shared Function ProcessUnitPatchWithGeometrySingle(ByRef pFPatchMR As ApFPatch, ByVal pFCFitPnt As IFeatureClass, _
                                                        ByVal pFCUnitPatch As IFeatureClass, _
                                                        ByVal dMinPatchVolume As Double, ByVal dCellSize As Double, _
                                                        ByVal dMeanValue As Double, ByRef iLoop As Int32, _
                                                        Optional ByVal nMaxLoops As Integer = 600, _
                                                        Optional ByVal nRings As Integer = 100, _
                                                        Optional ByRef trackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel = Nothing, _
                                                        Optional ByRef messages As IGPMessages = Nothing, Optional ByVal debugLevel As Integer = 0) As Integer

        Dim pGP As IGeoProcessor

        ' t0 times the whole call for the closing message, while tl is reset per ring and per
        ' finished patch for the step timings.
        Dim t0 As Long = DateTime.Now.Ticks
        Dim tl As Long = DateTime.Now.Ticks

        Dim bOutputOverwrite, bCreateOverviews, bAddToMap As Boolean
        Dim sOriginalyst As String
        Dim pPntCol As List(Of IPoint)
        Dim pFPtPairLst As List(Of ApFPatch.ApPointsPair)
        Dim pPnt0, pPnt As IPoint
        Dim pFCursorToSearch As IFeatureCursor
        Dim dR As Integer
        Dim dTotalValue As Double = 0.0#
        Dim sOIDs As String = ""
        Dim bRemainingPoly As Boolean = False
        Dim bEndLoop As Boolean = False
        Try
            Dim pUtil As IGPUtilities2 = New GPUtilitiesClass
            pGP = New GeoProcessor

            Dim pVarArr As IVariantArray = New VarArrayClass

            ' The geoprocessor's overwrite, add-to-map and SnapRaster settings are saved here so
            ' the Finally block can restore them after the run changes them.
            bOutputOverwrite = pGP.OverwriteOutput
            bAddToMap = pGP.AddOutputsToMap

            'overwrite the Shapefile
            sOriginalyst = pGP.GetEnvironmentValue("SnapRaster")
            pGP.AddOutputsToMap = False
            pGP.OverwriteOutput = True

            Dim pPatchGeom As IGeometry = pFPatchMR.pPoly

            ' Worked example: dMinPatchVolume 50 and dMeanValue 1 give Sqrt(100) = 10 as the
            ' starting radius.
            Dim dBuffer As Double = System.Math.Sqrt(2 * dMinPatchVolume / dMeanValue) 'assume the patch geometry has been reduced to a circle with remaining volume*2 
            ' The radius never starts below one cell, so the first ring is at least one cell wide.
            If dBuffer < dCellSize Then dBuffer = dCellSize
            ' The step is picked from how many cells span the starting radius: with radius 10 and
            ' cell size 2 that is 5, so step 1 and rings grow 2 units each; a ratio of 30 gives
            ' step 2 and a ratio of 60 gives step 3.
            Dim nCircleDiv As Double = dBuffer / dCellSize
            Dim iRadiusIncrementStep As Integer = 1
            If nCircleDiv < 10 Then
                iRadiusIncrementStep = 1
            ElseIf nCircleDiv < 50 AndAlso nCircleDiv >= 10 Then
                iRadiusIncrementStep = 2
            Else
                iRadiusIncrementStep = 3
            End If

            ' The index of the grid-code field, whose value is summed as the volume of each fit
            ' point.
            Dim iGridCode As Integer = ApConfig.GetGridCodeFieldIndex(pFCFitPnt)
            Dim ipLoop As Integer = 0

            ' With the default nMaxLoops of 600 this allows up to 6001 passes; each pass cuts one
            ' patch, and the loop leaves early when the remainder is written.
            For iLoopSingle = 0 To nMaxLoops * 10

                ' Checked before anything is cut, so a zone that already holds less than twice the
                ' minimum becomes a single patch unchanged.
                If (pFPatchMR.ValueSum < 2 * dMinPatchVolume) Then 'If the remaining volume smaller than minvolume then assign the geometry to the current patch and end the loop
                    Dim pFeaturePatch As IFeature = pFCUnitPatch.CreateFeature
                    pFeaturePatch.Shape = pFPatchMR.pPoly
                    ApConfigWork.pApProgMgr.pUtils.SetValue(pFeaturePatch, "ValueSum", pFPatchMR.ValueSum)
                    ApConfigWork.pApProgMgr.pUtils.SetValue(pFeaturePatch, "FEATUREID", pFPatchMR.ZoneID)
                    ApConfigWork.pApProgMgr.pUtils.SetValue(pFeaturePatch, FN_ZONEID, pFPatchMR.ZoneID)
                    pFeaturePatch.Store()
                    bRemainingPoly = True
                    Exit For
                End If
                'Do the Pair control if pFPtPair(0).distance= 0 then no pair should be used.
                bRemainingPoly = False
                ' Only PointTo of the pair is used as the ring centre below.
                Dim pPointPair As ApFPatch.ApPointsPair = (GetMaxDistantPointPair(pFPatchMR.pPoly, pPntCol, pFPtPairLst, "0.000000"))

                pPnt0 = pPointPair.PointFrom
                pPnt = pPointPair.PointTo

                ' The pair list is emptied and released once the pair is taken, so each pass
                ' starts without it.
                pFPtPairLst.Clear()
                pFPtPairLst = Nothing

                Dim psFilterFitPnt As ISpatialFilter
                psFilterFitPnt = New SpatialFilter
                psFilterFitPnt.GeometryField = pFCFitPnt.ShapeFieldName
                psFilterFitPnt.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects

                'if the circle grows then increase the radius by dCellSize
                Dim pPolyLastBuffer As IPolygon = Nothing
                Dim pPolyUnion As IPolygon
                Dim pUnionGeom As IPolygon
                Dim tpoUnion, tpo As ITopologicalOperator
                Dim pPatchUnionGeom As IGeometry
                dTotalValue = 0.0#
                bEndLoop = False

                ' dTotalValue accumulates over all rings of this pass; the loop stops at the first
                ' ring that reaches the minimum, or after ring nRings.
                For iRadius = 0 To nRings 'Here the buffer step need to consider as a big one 200, so that to increase the command working speed.
                    tl = DateTime.Now.Ticks
                    ' dR is an Integer, so the sum is rounded on assignment. Worked example: start
                    ' 10, cell 2, step 1 gives radii 10, 12, 14 for rings 0, 1, 2.
                    dR = dBuffer + CInt((iRadius) * dCellSize * iRadiusIncrementStep)
                    Try
                        tpoUnion = pPnt
                        ' Each ring buffers the centre point afresh at the new radius.
                        pUnionGeom = tpoUnion.Buffer(dR)
                        ' Subtracting the previous disc leaves only the new annulus, so each query
                        ' looks only at points not yet covered by earlier rings of this pass.
                        If Not (pPolyLastBuffer Is Nothing) Then
                            tpoUnion = pUnionGeom
                            pPolyUnion = tpoUnion.Difference(pPolyLastBuffer)
                        Else
                            pPolyUnion = pUnionGeom
                        End If
                        ' The full disc is kept both for the next annulus and for clipping the
                        ' zone once the pass ends.
                        pPolyLastBuffer = pUnionGeom

                        ' Bit 4 of debugLevel draws each annulus on the map, alternating the
                        ' default colour with blue so neighbouring rings can be told apart.
                        If (debugLevel And 4) = 4 Then
                            If iRadius Mod 2 = 0 Then
                                ApConfigWork.pApProgMgr.pUtils.AddGraphicPolygon(pPolyUnion, ApConfigWork.pApProgMgr.pMap, 0, 2, Nothing, esriSimpleFillStyle.esriSFSDiagonalCross,
                                                                    Nothing, "poly", False, 0, False)
                            Else
                                ApConfigWork.pApProgMgr.pUtils.AddGraphicPolygon(pPolyUnion, ApConfigWork.pApProgMgr.pMap, 0, 2, Nothing, esriSimpleFillStyle.esriSFSDiagonalCross,
                                                                    New RgbColorClass With {.Blue = 250}, "poly", False, 0, False)
                            End If

                        End If
                        Dim pGeoAssigned As IGeometry = pPolyUnion

                        ' The OID list is per ring, so only the points of this annulus are deleted
                        ' below.
                        sOIDs = ""
                        Try
                            psFilterFitPnt.Geometry = pGeoAssigned
                            pFCursorToSearch = pFCFitPnt.Search(psFilterFitPnt, False)
                            Dim pFeature As IFeature = pFCursorToSearch.NextFeature
                            Do Until pFeature Is Nothing
                                ' Each point's grid-code value adds to the running volume of this
                                ' pass.
                                dTotalValue += pFeature.Value(iGridCode)
                                'add OID to sOIDs
                                If sOIDs = "" Then
                                    sOIDs = pFeature.OID
                                Else
                                    sOIDs = sOIDs & "," & pFeature.OID
                                End If
                                ' The end test runs for every remaining point of the ring, so all
                                ' points of the closing annulus are still added and deleted, not
                                ' just the one that crosses the minimum.
                                If dTotalValue >= dMinPatchVolume OrElse iRadius = nRings Then
                                    bEndLoop = True
                                    ApConfig.ShowMsgGP(messages, "iLoopSingle=" & iLoopSingle & " R=" & dR & ", dValSum=" & dTotalValue & " done. sOIDs=" & sOIDs & " dt=" & ApConfigBasic.GetDSMsg(tl, -1, 10000000, "0.00", "s"), False, False, Nothing, debugLevel)
                                    tl = DateTime.Now.Ticks
                                    ' Worked example: zone sum 120, minimum 50, collected 80
                                    ' leaves 40, below 50, so the whole zone is taken with value
                                    ' 120 instead of leaving a too-small remainder.
                                    If pFPatchMR.ValueSum - dTotalValue < dMinPatchVolume Then
                                        pPolyUnion = pFPatchMR.pPoly
                                        dTotalValue = pFPatchMR.ValueSum
                                        bRemainingPoly = True
                                    Else
                                        ' Otherwise the patch is the current disc clipped to the
                                        ' zone polygon.
                                        tpoUnion = pFPatchMR.pPoly
                                        Try
                                            pPolyUnion = tpoUnion.Intersect(pPolyLastBuffer, esriGeometryDimension.esriGeometry2Dimension)
                                        Catch ex As Exception 'to handel the error reported by customer. at this abnormal situation, use last buffer instead.
                                            pPolyUnion = pPolyLastBuffer
                                        End Try
                                        bRemainingPoly = False
                                    End If
                                    'test whether the remaining poly is smaller than the dMinVolume
                                    'If it is smaller then use it to end the patch process

                                End If
                                pFeature = pFCursorToSearch.NextFeature
                            Loop
                            If sOIDs <> "" Then
                                Dim pQFilterToDel As IQueryFilter = New QueryFilter
                                pQFilterToDel.WhereClause = pFCFitPnt.OIDFieldName & " in (" & sOIDs & ")"
                                ' Deleting the counted points keeps later rings and later passes
                                ' from counting them again.
                                CType(pFCFitPnt, ITable).DeleteSearchedRows(pQFilterToDel)
                            End If
                        Catch ex As Exception
                        Finally
                            ' The cursor is released here and again in the outer Finally; it is
                            ' set to Nothing after release, so the second release is skipped.
                            If pFCursorToSearch IsNot Nothing Then
                                Marshal.ReleaseComObject(pFCursorToSearch)
                                pFCursorToSearch = Nothing
                            End If
                        End Try

                        'Add the Patch Feature and join the polygon through center point
                        If bEndLoop Then
                            ' The patch is written inside the ring step, from the geometry and
                            ' value chosen in the end test.
                            Dim pFeaturePatch As IFeature = pFCUnitPatch.CreateFeature
                            pFeaturePatch.Shape = pPolyUnion
                            ApConfigWork.pApProgMgr.pUtils.SetValue(pFeaturePatch, "ValueSum", dTotalValue)
                            ApConfigWork.pApProgMgr.pUtils.SetValue(pFeaturePatch, "FEATUREID", pFPatchMR.ZoneID)
                            ApConfigWork.pApProgMgr.pUtils.SetValue(pFeaturePatch, FN_ZONEID, pFPatchMR.ZoneID)
                            pFeaturePatch.Store()
                        End If
                    Catch ex As Exception
                        ' Errors in one ring are logged and reported at level 15, and the result
                        ' code is set while the ring loop goes on.
                        ApConfig.ShowMsgGP(messages, ex.ToString, False, False, Nothing, 15)
                        ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
                        ProcessUnitPatchWithGeometrySingle = -1278
                    Finally
                        If pFCursorToSearch IsNot Nothing Then
                            Marshal.ReleaseComObject(pFCursorToSearch)
                            pFCursorToSearch = Nothing
                        End If
                        ' Forcing collection after each ring frees the COM geometries and cursors
                        ' made for it before the next, larger buffer.
                        System.GC.Collect()
                        GC.WaitForPendingFinalizers()
                    End Try

                    If bEndLoop Then Exit For
                Next
                ' When the rings run out below the minimum, the disc clipped to the zone still
                ' becomes a patch, so its area and value stay recorded.
                If Not bEndLoop AndAlso pPolyLastBuffer IsNot Nothing Then
                    tpoUnion = pFPatchMR.pPoly
                    Try
                        pPolyUnion = tpoUnion.Intersect(pPolyLastBuffer, esriGeometryDimension.esriGeometry2Dimension)
                    Catch ex As Exception
                        pPolyUnion = pPolyLastBuffer
                    End Try
                    Dim pFeatureRingPatch As IFeature = pFCUnitPatch.CreateFeature
                    pFeatureRingPatch.Shape = pPolyUnion
                    ApConfigWork.pApProgMgr.pUtils.SetValue(pFeatureRingPatch, "ValueSum", dTotalValue)
                    ApConfigWork.pApProgMgr.pUtils.SetValue(pFeatureRingPatch, "FEATUREID", pFPatchMR.ZoneID)
                    ApConfigWork.pApProgMgr.pUtils.SetValue(pFeatureRingPatch, FN_ZONEID, pFPatchMR.ZoneID)
                    pFeatureRingPatch.Store()
                End If
                ' When the whole zone became the patch there is nothing left to cut, so the passes
                ' stop.
                If bRemainingPoly Then Exit For
                'The pPnt and pPnt0 can be retrieved from previous polyilnegon, only two condtion existed pPnt0 = pPnt or not.
                '\Record the remaining poly.
                '=====joint the remaining part of the polygon ======================
                tpoUnion = pFPatchMR.pPoly


                ' The zone polygon is simplified before the disc is subtracted from it.
                tpoUnion.Simplify()
                ' The remaining volume drops by what this pass collected; with 200 and 60
                ' collected, 140 remains for the next pass.
                pFPatchMR.ValueSum = pFPatchMR.ValueSum - dTotalValue
                If Not (pPolyLastBuffer Is Nothing) Then
                    ' The whole disc, not only the clipped patch, is removed, so the next centre
                    ' comes from what is left of the zone.
                    pFPatchMR.pPoly = tpoUnion.Difference(pPolyLastBuffer)
                End If

                ApConfig.ShowMsgGP(messages, "iLoopSingle=" & iLoopSingle & " R=" & dR & " dSum=" & dTotalValue & ", dMinPatchVolume=" & dMinPatchVolume & ", PatchValueSum=" & pFPatchMR.ValueSum, False, False, Nothing, debugLevel)
                ' Same test as at the top of the pass, applied to the reduced zone, so a small
                ' remainder is written at once without another pass.
                If (pFPatchMR.ValueSum < 2 * dMinPatchVolume) Then 'If the remaining volume smaller than minvolume then assign the geometry to the current patch and end the loop
                    Dim pFeaturePatch As IFeature = pFCUnitPatch.CreateFeature
                    pFeaturePatch.Shape = pFPatchMR.pPoly
                    ApConfigWork.pApProgMgr.pUtils.SetValue(pFeaturePatch, "ValueSum", pFPatchMR.ValueSum)
                    ApConfigWork.pApProgMgr.pUtils.SetValue(pFeaturePatch, "FEATUREID", pFPatchMR.ZoneID)
                    ApConfigWork.pApProgMgr.pUtils.SetValue(pFeaturePatch, FN_ZONEID, pFPatchMR.ZoneID)
                    pFeaturePatch.Store()
                    Exit For
                End If
            Next

            ' Summary of the last pass: radius, collected sum, remaining volume and total elapsed
            ' time.
            ApConfig.ShowMsgGP(messages, "iLoop=" & iLoop & " R=" & dR & ",OID=" & pFPatchMR.OID & ", dSum=" & dTotalValue & ", iLoops=" & iLoop & " dMinPatchVolume=" & dMinPatchVolume & " dReminingVolume=" & pFPatchMR.ValueSum & " dt=" & ApConfigBasic.GetDS(t0, -1, 10000000), False, False, Nothing, debugLevel)

        Catch ex As Exception
            ' Any error outside the ring step ends the call with -1310; the Finally block still
            ' restores the geoprocessor settings.
            ApConfig.ShowMsgGP(messages, "ProcessUnitPatchWithGeometryWK: " & ex.Message, False, False, Nothing, 15)
            Return -1310
        Finally
            If Not pGP Is Nothing Then
                pGP.AddOutputsToMap = bAddToMap
                pGP.OverwriteOutput = bOutputOverwrite
                ' The SnapRaster setting is written back only when a non-empty value was read at
                ' the start.
                If sOriginalyst <> "" Then pGP.SetEnvironmentValue("SnapRaster", sOriginalyst)
            End If
            ' A final collection releases the remaining COM objects made during the run.
            System.GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try
    End Function
    '------------------------------------------------------------------------
End Class
