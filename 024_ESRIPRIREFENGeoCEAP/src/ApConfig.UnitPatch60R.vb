' Searches for the radius that gives the highest patch count. It does this by running
' DoUnitPatch60OP many times at radii between a minimum and a maximum, then returns the feature
' class of the run it chose. Before any run, it clips the fit grid to the functional patch layer
' in the scratch workspace. It also prepares a map named after the unit patch layer and an empty
' summary table, and it passes all of these to every run. Runs are compared only by their MaxCnt:
' both ends are evaluated, a coarse scan steps inward from the better end until the count drops,
' and the bracket around the best run is then halved. Geoprocessor settings and the cursor are
' changed at the start and restored in the Finally block.
Imports ESRI.ArcGIS.Geodatabase
Imports System.Environment

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApFramework.ApConfigBasic
Imports ESRI.PRIREFEN.ApFramework.ApConfigWork

Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry

Imports ESRI.ArcGIS.DataSourcesRaster
Partial Public Class ApConfig : Inherits ApConfigWork


    ''' <summary>
    ''' Returns Nothing in four cases: cancellation before work starts, a summary table that cannot
    ''' be opened, a logged exception that comes before any run, or cancellation inside a search
    ''' loop, where Exit Function leaves the unset return value. The dRMax run is always made; the
    ''' dRMin run and the search follow only when dRMin is below dRMax and the range spans more than
    ''' two cells.
    ''' </summary>
    Public Shared Function DoUnitPatch60R(ByVal cApLayers As ApLayers, ByVal dRMax As Double, ByVal dRMin As Double, ByVal nSteps As Integer, ByVal dLevel As Double, Optional ByVal debugLevel As Integer = 15, Optional ByRef trackCancel As ITrackCancel = Nothing, Optional ByRef messages As IGPMessages = Nothing) As IFeatureClass

        Dim pFCBest As IFeatureClass = Nothing

        'optimal values
        Dim pEFMOPTRunBest As EFMOPTRun

        ' Tmp1 holds the lower end of the bracket, the worse run nearest the best one; Tmp2 holds
        ' the run whose feature class is returned after the search.
        Dim pOPTRunBstTmp1 As EFMOPTRun
        Dim pOPTRunBstTmp2 As EFMOPTRun
        Dim pOPTRunCurr As EFMOPTRun

        ' Number of steps in the coarse scan; it is replaced by the cell count when the range
        ' holds ten or fewer cells.
        Dim MinOPTRadCnt As Integer = 10

        Dim pIFCOutput As IFeatureClass

        Dim pGeoDataSet As IGeoDataset
        Dim pSRef As ISpatialReference
        Dim pGPUtils As IGPUtilities2
        Dim idxFrom As Integer


        ' dtm times the whole call for the final message; dt2 times single stages and is reset
        ' after each message.
        Dim dtm As Long = DateTime.Now.Ticks

        Dim dt2 As Long = DateTime.Now.Ticks
        Dim desc As String
        Dim pchName As String

        Dim pCursor As IMouseCursor

        Dim currFuncPchFtrLayer As IFeatureLayer
        Dim fitGridLayer As ApLayer
        Dim currEFMUnitPchApLayer As ApLayer
        Dim foutname As String
        Dim pgp As IGeoProcessor
        Dim pWorkspace As IWorkspace
        Dim pMap As IMap

        Dim pTable As ITable
        Dim nAddOutputsToMap As Boolean
        Dim bOverWriteOutput As Boolean
        Dim fnSnapRaster As String
        Dim Total2OPT As Integer

        ' Each DoUnitPatch60OP call passes these in, and they are copied into an EFMOPTRun right
        ' after it, so each run record keeps its own count and sum.
        Dim rsMaxCnt As Integer = Integer.MinValue
        Dim MaxSum As Double = Double.MinValue

        Dim p1stMap As IMap
        Dim pOutFtrLayer As IFeatureLayer

        Try
            ' The focus map is captured before the patch map is made active, so the result layer
            ' can be added back to the map that was in focus at the start.
            If Not pApProgMgr Is Nothing AndAlso Not pApProgMgr.pMxDoc Is Nothing Then
                p1stMap = pApProgMgr.pMxDoc.FocusMap
            Else
                p1stMap = Nothing
            End If

            Dim cancel As Boolean = False
            pCursor = New MouseCursor
            pCursor.SetCursor(2)

            Dim currFuncPchApLayer As ApLayer
            Dim outPchApLayers As New List(Of IFeatureLayer)

            pGPUtils = Nothing
            pGPUtils = New GPUtilitiesClass

            pgp = New GeoProcessor
            nAddOutputsToMap = pgp.AddOutputsToMap
            bOverWriteOutput = pgp.OverwriteOutput

            ' These saved values are put back in Finally on every exit path.
            fnSnapRaster = pgp.GetEnvironmentValue("SnapRaster")
            pgp.AddOutputsToMap = False
            pgp.OverwriteOutput = True

            If Not trackCancel Is Nothing Then
                If Not trackCancel.Continue() Then
                    pFCBest = Nothing
                    GoTo LEXIT
                End If
            End If


            currEFMUnitPchApLayer = cApLayers.GetApLayerByTagName(LN_EFMUnitPATCH)

            Dim currFtrApLayer As ApLayer = cApLayers.GetApLayerByTagName(LN_FUNCTIONALPATCH)
            fitGridLayer = cApLayers.GetApLayerByTagName(LN_FITGRID)

            pchName = currEFMUnitPchApLayer.Name

            currFuncPchFtrLayer = currFtrApLayer.pLayer
            Dim pFC As IFeatureClass
            Dim pFtrFields As IFields

            pFC = currFuncPchFtrLayer.FeatureClass
            pGeoDataSet = CType(pFC, IGeoDataset)
            pSRef = pGeoDataSet.SpatialReference
            pFtrFields = pFC.Fields
            idxFrom = pFtrFields.FindField("HYDROID")

            pgp.SetEnvironmentValue("SnapRaster", fitGridLayer.FullDataPathFC)
            pgp.AddOutputsToMap = True

            Dim pVA As IVariantArray
            Dim scrtchFCWs As String
            Dim cellSize As Double
            Dim FNfitGrid As String = "FitGrid"
            ' Picks a scratch output name that differs from the end of the fit grid path. A path
            ' ending in "FitGrid" gets "FitGrid0", because "FitGrid0" is not a suffix of that
            ' path; any other path keeps "FitGrid".
            If fitGridLayer.FullDataPathFC.EndsWith(FNfitGrid) Then
                For idxFrom = 0 To 30
                    Dim TstFN As String = FNfitGrid & Trim(Str(idxFrom))
                    If Not fitGridLayer.FullDataPathFC.EndsWith(TstFN) Then
                        FNfitGrid = TstFN
                        Exit For
                    End If
                Next
            End If

            ' The geoprocessor expands %scratchworkspace%, and this clipped grid path is handed to
            ' every DoUnitPatch60OP run.
            scrtchFCWs = "%scratchworkspace%\" & FNfitGrid

            pVA = New VarArray
            pVA.Add(fitGridLayer.FullDataPathFC)
            pVA.Add(currFuncPchFtrLayer)
            pVA.Add(scrtchFCWs)
            ' Takes the input raster, the mask layer and the output path; AddOutputsToMap is on
            ' only for this tool and is switched off again right after.
            pgp.Execute("ExtractByMask", pVA, Nothing)

            pgp.AddOutputsToMap = False

            pIFCOutput = Nothing

            pWorkspace = pApProgMgr.pUtils.OpenFeatureWorkspace(currEFMUnitPchApLayer.TargetLocation)

            ' Reuses a map that has the patch layer's name if one exists and otherwise creates
            ' one; either way it receives the layers and the summary table.
            pMap = pApProgMgr.pUtils.GetMapByName(pApProgMgr.pMxDoc, pchName)
            If pMap Is Nothing Then
                pMap = pApProgMgr.pUtils.CreateMap(pApProgMgr.pMxDoc, pchName, True)
            Else
                pApProgMgr.pMxDoc.ActiveView = pMap
            End If

            Dim pRstLyr As IRasterLayer
            pRstLyr = fitGridLayer.pLayer
            Dim pSpatialReference As ISpatialReference = Nothing
            Dim env As IEnvelope = Nothing
            Dim XMin As Double = 0
            Dim YMin As Double = 0

            ' GetCellSize also fills the spatial reference, envelope and origin arguments, which
            ' are not used further here; cellSize sets every step length in the search.
            cellSize = GetCellSize(pRstLyr, pSpatialReference, env, XMin, YMin)

            pMap.AddLayer(currFuncPchFtrLayer)
            pMap.AddLayer(fitGridLayer.pLayer)

            currEFMUnitPchApLayer.TargetDataset = currEFMUnitPchApLayer.Name

            foutname = IIf(currEFMUnitPchApLayer.FullDataPath.EndsWith("\"), currEFMUnitPchApLayer.FullDataPath, currEFMUnitPchApLayer.FullDataPath & "\")

            ' The summary table path is TargetLocation with exactly one trailing backslash, plus
            ' "<name>_Summary", which matches the table created in that folder below.
            foutname = IIf(currEFMUnitPchApLayer.TargetLocation.EndsWith("\"), currEFMUnitPchApLayer.TargetLocation, currEFMUnitPchApLayer.TargetLocation & "\")
            foutname = foutname & pchName & "_Summary"

            desc = "Construct " & pchName & "_Summary table. " & _
                "dt=" & ApConfigBasic.GetDSMsg(dt2)
            SetMsg(desc)
            dt2 = DateTime.Now.Ticks

            pVA = New VarArray
            pVA.Add(currEFMUnitPchApLayer.TargetLocation)
            pVA.Add(pchName & "_Summary")
            pgp.Execute("CreateTable_management", pVA, Nothing)

            ' The three AddField calls give the table a text layer-name column of length 80, a
            ' long valid-count column and a double ValueSum column; the empty entries leave the
            ' optional tool parameters at their defaults.
            pVA = New VarArray
            pVA.Add(foutname)
            pVA.Add(FN_LayerName)
            pVA.Add("TEXT")
            pVA.Add("")
            pVA.Add("")
            pVA.Add("80")
            pVA.Add("")
            pVA.Add("NULLABLE")
            pVA.Add("")
            pgp.Execute("AddField_management", pVA, Nothing)

            pVA = New VarArray
            pVA.Add(foutname)
            pVA.Add(FN_ValidCount)
            pVA.Add("LONG")
            pVA.Add("")
            pVA.Add("")
            pVA.Add("")
            pVA.Add("")
            pVA.Add("NULLABLE")
            pVA.Add("")
            pgp.Execute("AddField_management", pVA, Nothing)
            pVA = New VarArray
            pVA.Add(foutname)
            pVA.Add("ValueSum")
            pVA.Add("DOUBLE")
            pVA.Add("")
            pVA.Add("")
            pVA.Add("")
            pVA.Add("")
            pVA.Add("NULLABLE")
            pVA.Add("")
            pgp.Execute("AddField_management", pVA, Nothing)

            pTable = TryToOpenTableFromString(foutname, Nothing)

            ' Leaving through LEXIT still runs Finally, so the settings and the cursor are
            ' restored before Nothing is returned.
            If pTable Is Nothing Then
                MsgBox("Failled to create summary table at location: " & foutname)
                GoTo LEXIT
            Else
                CType(pMap, ITableCollection).AddTable(pTable)
            End If
            Dim OptRngMxR As Double

            Dim rMax As Double = dRMax
            Dim rMin As Double = dRMin
            Dim rdiff As Double = rMax - rMin
            Dim cellSizeCOEF As Double = 0.5
            Dim rsep As Double = cellSize * cellSizeCOEF
            ' Example: dRMax 1000, dRMin 100 and cell size 30 give rdiff 900 and an estimate of
            ' 30.
            Dim TotalOPTRunsEst As Integer = CInt(rdiff / cellSize)

            pFCBest = DoUnitPatch60OP(pMap, pWorkspace, currEFMUnitPchApLayer, currFuncPchFtrLayer, pTable, scrtchFCWs, dRMax, nSteps, dLevel, rsMaxCnt, MaxSum, debugLevel, trackCancel, messages)

            ' The run at dRMax starts as the best.
            pEFMOPTRunBest = New EFMOPTRun With {.FCBest = pFCBest, .Radius = dRMax, .MaxCnt = rsMaxCnt, .MaxSum = MaxSum}

            ' With an estimate of two or fewer, only the dRMax run is made and its feature class
            ' is returned.
            If dRMin < dRMax AndAlso TotalOPTRunsEst > 2 Then
                pFCBest = DoUnitPatch60OP(pMap, pWorkspace, currEFMUnitPchApLayer, currFuncPchFtrLayer, pTable, scrtchFCWs, dRMin, nSteps, dLevel, rsMaxCnt, MaxSum, debugLevel, trackCancel, messages)
                pOPTRunBstTmp1 = New EFMOPTRun With {.FCBest = pFCBest, .Radius = dRMin, .MaxCnt = rsMaxCnt, .MaxSum = MaxSum}

                ' Example: with the 900/30 case, 30 exceeds 10, so rsep is 90 and the scan visits
                ' 910, 820, and so on down to 190. With dRMax 200, dRMin 100 and cell 30,
                ' CInt(3.33) is 3, so rsep is 30, MinOPTRadCnt is 3 and the scan visits 170 and
                ' 140.
                If MinOPTRadCnt <= 0 Then MinOPTRadCnt = 10
                ' need no less then 10 evaluations
                If TotalOPTRunsEst > MinOPTRadCnt Then
                    rsep = rdiff / MinOPTRadCnt
                Else
                    rsep = 1 * cellSize
                    MinOPTRadCnt = CInt(rdiff / cellSize)
                End If

                ' The coarse scan starts from whichever end has the higher count; a tie starts
                ' from dRMin.
                If pEFMOPTRunBest.MaxCnt > pOPTRunBstTmp1.MaxCnt Then
                    pOPTRunBstTmp2 = pEFMOPTRunBest
                    ' r from minRValue + 1 * cellSize to maxRValue -1* cellSize
                    For idxFrom = 1 To MinOPTRadCnt - 1

                        If Not trackCancel Is Nothing Then
                            If Not trackCancel.Continue() Then
                                Exit Function
                            End If
                        End If

                        ' Downward scan: each run that is not worse than the best, ties included,
                        ' becomes the new best and moves the upper end down. The first worse run
                        ' becomes Tmp1 and ends the scan; if none is found, Tmp1 stays the dRMin
                        ' run.
                        OptRngMxR = dRMax - rsep * idxFrom
                        pFCBest = DoUnitPatch60OP(pMap, pWorkspace, currEFMUnitPchApLayer, currFuncPchFtrLayer, pTable, scrtchFCWs, OptRngMxR, nSteps, dLevel, rsMaxCnt, MaxSum, debugLevel, trackCancel, messages)
                        pOPTRunCurr = New EFMOPTRun With {.FCBest = pFCBest, .Radius = OptRngMxR, .MaxCnt = rsMaxCnt, .MaxSum = MaxSum}

                        If pOPTRunCurr.MaxCnt < pEFMOPTRunBest.MaxCnt Then
                            pOPTRunBstTmp1 = pOPTRunCurr
                            Exit For
                        End If
                        pEFMOPTRunBest = pOPTRunCurr
                        pOPTRunBstTmp2 = pOPTRunCurr

                    Next
                Else
                    pOPTRunBstTmp2 = pOPTRunBstTmp1
                    For idxFrom = 1 To MinOPTRadCnt - 1

                        If Not trackCancel Is Nothing Then
                            If Not trackCancel.Continue() Then
                                Exit Function
                            End If
                        End If

                        ' Upward scan: each run better than Tmp1 raises the lower end. The first
                        ' run that is not better becomes the upper end and ends the scan; if none
                        ' is found, the best stays the dRMax run.
                        OptRngMxR = dRMin + rsep * idxFrom
                        pFCBest = DoUnitPatch60OP(pMap, pWorkspace, currEFMUnitPchApLayer, currFuncPchFtrLayer, pTable, scrtchFCWs, OptRngMxR, nSteps, dLevel, rsMaxCnt, MaxSum, debugLevel, trackCancel, messages)
                        pOPTRunCurr = New EFMOPTRun With {.FCBest = pFCBest, .Radius = OptRngMxR, .MaxCnt = rsMaxCnt, .MaxSum = MaxSum}

                        If pOPTRunCurr.MaxCnt > pOPTRunBstTmp1.MaxCnt Then
                            pOPTRunBstTmp1 = pOPTRunCurr
                            pOPTRunBstTmp2 = pOPTRunCurr
                        Else
                            pEFMOPTRunBest = pOPTRunCurr
                            Exit For
                        End If
                    Next
                End If

                ' After either scan the best run lies above Tmp1, so rdiff is the positive width
                ' of the bracket around the peak.
                rdiff = pEFMOPTRunBest.Radius - pOPTRunBstTmp1.Radius

                ' Refinement needs at least two cells and two map units of bracket; it stops once
                ' the bracket is narrower than half a cell.
                TotalOPTRunsEst = CInt(rdiff / cellSize)
                Dim MinStepSize As Double = cellSize / 2

                ' check for additional opt. values using a binary decision process
                If TotalOPTRunsEst >= 2 AndAlso rdiff >= 2 Then
                    ' Example: a best run at 820 and Tmp1 at 730 give rdiff 90, so the first probe
                    ' is at 775.
                    rMax = pOPTRunBstTmp1.Radius + rdiff / 2
                    While rdiff >= MinStepSize

                        If Not trackCancel Is Nothing Then
                            If Not trackCancel.Continue() Then
                                Exit Function
                            End If
                        End If
                        pFCBest = DoUnitPatch60OP(pMap, pWorkspace, currEFMUnitPchApLayer, currFuncPchFtrLayer, pTable, scrtchFCWs, rMax, nSteps, dLevel, rsMaxCnt, MaxSum, debugLevel, trackCancel, messages)
                        pOPTRunCurr = New EFMOPTRun With {.FCBest = pFCBest, .Radius = rMax, .MaxCnt = rsMaxCnt, .MaxSum = MaxSum}
                        ' A probe that beats the best moves the upper end to the probe, and one
                        ' that only beats Tmp1 moves the lower end. Otherwise the end with the
                        ' higher count is kept in Tmp2 and refinement stops.
                        If pOPTRunCurr.MaxCnt > pEFMOPTRunBest.MaxCnt Then
                            pEFMOPTRunBest = pOPTRunCurr
                            pOPTRunBstTmp2 = pOPTRunCurr
                        ElseIf pOPTRunCurr.MaxCnt > pOPTRunBstTmp1.MaxCnt Then
                            pOPTRunBstTmp1 = pOPTRunCurr
                            pOPTRunBstTmp2 = pOPTRunCurr
                        Else
                            'do not assign more radius further left of max lev because the max level has already been determined
                            If pEFMOPTRunBest.MaxCnt > pOPTRunBstTmp1.MaxCnt Then
                                pOPTRunBstTmp2 = pEFMOPTRunBest
                            Else
                                pOPTRunBstTmp2 = pOPTRunBstTmp1
                            End If
                            Exit While
                        End If
                        ' The bracket width is recomputed from the updated ends, and the next
                        ' probe is its midpoint.
                        rdiff = pEFMOPTRunBest.Radius - pOPTRunBstTmp1.Radius

                        TotalOPTRunsEst = CInt(rdiff / cellSize)
                        rMax = pOPTRunBstTmp1.Radius + rdiff / 2

                    End While
                End If
                ' Tmp2 can differ from pEFMOPTRunBest when the lower end held the higher count at
                ' the end of the scan.
                pFCBest = pOPTRunBstTmp2.FCBest
            End If

            ' Wraps the chosen feature class in a new layer named by its alias.
            Dim pFtrLayer As IFeatureLayer = New FeatureLayer
            pFtrLayer.FeatureClass = pFCBest
            pFtrLayer.Name = pFCBest.AliasName
            pOutFtrLayer = pFtrLayer
            ' The result layer and the summary table go to the map captured at the start, not to
            ' the patch map.
            If Not p1stMap Is Nothing Then
                pDoc.ActiveView = p1stMap
                p1stMap.AddLayer(pOutFtrLayer)
                CType(p1stMap, ITableCollection).AddTable(pTable)
                pDoc.UpdateContents()
            End If
            GoTo LEXIT
        Catch ex As Exception
            ' Errors are only logged, and the method then returns whatever pFCBest held at that
            ' point.
            Write2Log("DoGeoEFMwork60A" & ex.ToString)
            GoTo LEXIT
        Finally
            If Not pgp Is Nothing Then
                pgp.AddOutputsToMap = nAddOutputsToMap
                pgp.OverwriteOutput = bOverWriteOutput
                ' SnapRaster is restored only if a value was set before the call.
                If fnSnapRaster <> "" Then
                    pgp.SetEnvironmentValue("SnapRaster", fnSnapRaster)
                End If
            End If
            ' Cursor 2 was set at the start; 1 is set here on every exit path.
            If Not pCursor Is Nothing Then
                pCursor.SetCursor(1)
            End If
            desc = "Patch creation process completed. " & _
         "dt=" & ApConfigBasic.GetDSMsg(dtm)
            pApProgMgr.SetMsg(desc)
        End Try
LEXIT:
        ' Reached from every GoTo LEXIT after Finally has run.
        Return pFCBest
    End Function
   

End Class
