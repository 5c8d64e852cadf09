Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.ArcMapUI
Imports Microsoft.VisualBasic

''' <summary>
''' Create Unit patches. 
''' Unit patches define the input landscape that is used for hydraulic connectness analysis for EMF model.
''' </summary>
Partial Public Class ApConfig
    Inherits ApConfigWork

    ''' <summary>
    ''' Give the cApLayers that has the following required layers, 
    ''' This method will create unit patch layer and assign the layer to ApLayers 
    ''' when the function success you should be able to see the region featurelayer
    ''' in toc that was created temporarily so that you can verify the result. 
    ''' Do not update the layer name 
    ''' or save it to other location, instead use the corresponding save related method.   
    ''' 
    ''' Require cApLayers layer must have following layers:   
    ''' FAC, StreamLink, GridBuffer, Functional Patch, FITGRID  
    ''' </summary>
    ''' <param name="cApLayers">ApLayers class, layers need to be perpared before call this method.
    ''' It must have following layers with correct TargetLocation property defined: 
    ''' FAC, StreamLink, GridBuffer, Functional Patch, FITGRID</param>
    ''' <param name="dRMax">Maximum buffer radius around each grid, maximum function patch search distance</param>
    ''' <param name="dRMin">Minimum buffer radius around each grid, if = 0 then no function patch at center, minimum function patch search distance</param>
    ''' <param name="nSteps">Number of iterations on distance value from Rmax to R=0</param>
    ''' <param name="dLevel">Function patch level cutoff. for percent patch value compare to dLevel</param>
    ''' <param name="debugLevel">Debug level where sub debug level will open if debugLevel% SubDebugLevel = 0</param>
    ''' <param name="trackCancel">Pass in trackcancel for long process task. Nothing value is accepted.</param>
    ''' <param name="messages">Ref variable passed in esri gp message</param> 
    ''' <returns>Return the unit patch featureclass when successfull. </returns>
    ''' <remarks>
    ''' The following tasks will be performed in this method
    ''' 1. Check if required layers exist
    ''' 2. Create Unit patches based on input data 
    ''' 3. Add result to ApLayer and TOC if geodatabase is still in TOC. 
    ''' Creating unit patch consumes most of tools within ArcGIS. 
    ''' Using a custom method to complete this process. 
    ''' 
    ''' Required Layer Tagnames: FAC, StreamLink, GridBuffer, Functional Patch, FITGRID 
    ''' 
    ''' </remarks>
    Public Shared Function DoUnitPatch60R(ByVal cApLayers As ApLayers, ByVal dRMax As Double, ByVal dRMin As Double, _
                                                      ByVal nSteps As Integer, ByVal dLevel As Double, _
                                                      Optional ByVal debugLevel As Integer = 15, _
            Optional ByRef trackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel = Nothing, _
            Optional ByRef messages As ESRI.ArcGIS.Geodatabase.IGPMessages = Nothing) As IFeatureClass
        Dim pFcEFM As IFeatureClass, pGeo_FC As IFeatureClass
        Dim pGeoProcessor As IGeoProcessor
        Dim bAddToMap As Boolean, bOverWrite As Boolean
        Dim dCellSize As Double
        Dim tH As Long, tM As Long, nByPass As Integer = 10, count As Integer = 0
        Dim tFmt As String
        Dim dXMax As Double, dXMin As Double, dXMim As Double, dYmax As Double
        Dim nArea As Double, dTUp As Double, dTDwn As Double, dRunT As Double, lngLoopCnt As Integer
        Dim cBestEFM As ApConfig.EFMOPTRun, cTDwn As ApConfig.EFMOPTRun, cTUp As ApConfig.EFMOPTRun, cCRun As ApConfig.EFMOPTRun
        Dim tStart As Long, tSummary As Long, tNow As Long
        Dim nEFMRun As Integer
        tSummary = System.DateTime.Now.Ticks
        tNow = System.DateTime.Now.Ticks
        nEFMRun = 0
        dTUp = 0
        dTDwn = 0

        'variables used for this method
        Dim pSnapRaster As String = ""
        Dim appPath As String, outputPath As String
        Dim extension As String = ""
        Dim outPath As String = ""
        Dim pTempLayer As IFeatureLayer
        Dim FullName As String = ""

        Dim sField As String = "HYDROID"
        Dim gField As String = "SUM"
        Dim pFCfp_New As IFeatureClass
        Dim nRasterType As Integer = Integer.MinValue
        Dim dMaxValue As Double = Double.MinValue
        Dim iDeBugLvl As Integer
        Dim pMCursor As IMouseCursor
        Dim sMsg As String
        Try
            Dim pMap As IMap, actMap As IMap
            If pApProgMgr IsNot Nothing AndAlso pApProgMgr.pMxDoc IsNot Nothing Then
                actMap = pApProgMgr.pMxDoc.FocusMap
            Else
                actMap = Nothing
            End If
            pMCursor = New MouseCursor
            pMCursor.SetCursor(2)

            Dim pFLyrCol As New List(Of IFeatureLayer)
            Dim pGProcessor As IGPUtilities2 = New GPUtilitiesClass
            pGeoProcessor = New GeoProcessorClass

            ' Save the caller's geoprocessor settings. The Finally block restores them even after
            ' an error or a cancel.
            bAddToMap = pGeoProcessor.AddOutputsToMap
            bOverWrite = pGeoProcessor.OverwriteOutput
            pSnapRaster = pGeoProcessor.GetEnvironmentValue("SnapRaster")
            pGeoProcessor.AddOutputsToMap = False
            pGeoProcessor.OverwriteOutput = True

            ' Cancelling here returns Nothing, because Exit Function skips the Return of pGeo_FC.
            ' The Finally block still restores the geoprocessor settings. The same holds for the
            ' cancel checks inside the search loops, even after runs have finished.
            If trackCancel IsNot Nothing AndAlso Not trackCancel.Continue Then Exit Function
            Dim cAplyr As ApLayer, cApLyr_FP As ApLayer, cApLyr_UNTPH As ApLayer
            cApLyr_UNTPH = cApLayers.GetApLayerByTagName(LN_EFMUnitPATCH)
            cApLyr_FP = cApLayers.GetApLayerByTagName(LN_FUNCTIONALPATCH)
            cAplyr = cApLayers.GetApLayerByTagName(LN_FITGRID)

            Dim fgdb_Unit As String
            fgdb_Unit = cApLyr_UNTPH.Name

            Dim pFLyr_FP As IFeatureLayer
            pFLyr_FP = CType(cApLyr_FP.pLayer, IFeatureLayer)
            Dim pFCfp As IFeatureClass, pGeo_fcfp As IGeoDataset, pSR_fp As ISpatialReference
            pFCfp = pFLyr_FP.FeatureClass
            pGeo_fcfp = pFCfp

            pSR_fp = pGeo_fcfp.SpatialReference

            Dim intJ As Integer

            Dim nFieldIndex As Integer, nFieldIndex_Sum As Integer
            nFieldIndex = pFCfp.Fields.FindField(sField)

            ' Snapping to the fit grid keeps the extracted cells aligned with it. Outputs are
            ' added to the map only for this one tool call.
            pGeoProcessor.SetEnvironmentValue("SnapRaster", cAplyr.FullDataPathFC)
            pGeoProcessor.AddOutputsToMap = True

            Dim sTempFcName As String
            sTempFcName = "FitGrid"
            ' When the fit grid path already ends in "FitGrid", the scratch output gets a numbered
            ' name so that it differs from the input dataset name. Overwrite is on, so a matching
            ' name would be replaced.
            If cAplyr.FullDataPathFC.EndsWith(sTempFcName) Then
                For intJ = 0 To 30
                    Dim sNext As String = sTempFcName & Trim(Str(intJ))
                    If Not cAplyr.FullDataPathFC.EndsWith(sNext) Then
                        sTempFcName = sNext
                        Exit For
                    End If
                Next
            End If
            Dim tempExtractbyMaskDataSet As String = "%scratchworkspace%\" & sTempFcName
            Dim args As IVariantArray = New VarArray()
            args.Add(cAplyr.FullDataPathFC)
            args.Add(pFLyr_FP)
            args.Add(tempExtractbyMaskDataSet)
            pGeoProcessor.Execute("ExtractByMask", args, Nothing)
            pGeoProcessor.AddOutputsToMap = False

            Dim pWks As IWorkspace
            pWks = pApProgMgr.pUtils.OpenFeatureWorkspace(cApLyr_UNTPH.TargetLocation)
            ' Runs are collected in a map named after the unit patch layer. An existing map of
            ' that name is reused and made active.
            pMap = pApProgMgr.pUtils.GetMapByName(pApProgMgr.pMxDoc, fgdb_Unit)

            If pMap Is Nothing Then
                pMap = pApProgMgr.pUtils.CreateMap(pApProgMgr.pMxDoc, fgdb_Unit)
            Else
                pApProgMgr.pMxDoc.ActiveView = pMap
            End If

            Dim pFLyr As IFeatureLayer, pRLayer As IRasterLayer
            pRLayer = CType(cAplyr.pLayer, IRasterLayer)

            dCellSize = GetCellSize(pRLayer)

            pMap.AddLayer(pFLyr_FP)
            pMap.AddLayer(cAplyr.pLayer)
            cApLyr_UNTPH.TargetDataset = cApLyr_UNTPH.Name

            Dim sFC_Uncleaned As String, sStart As String, dStart As Long

            outputPath = IIf(cApLyr_UNTPH.FullDataPath.EndsWith("\"), cApLyr_UNTPH.FullDataPath, cApLyr_UNTPH.FullDataPath + "\")
            outPath = IIf(cApLyr_UNTPH.TargetLocation.EndsWith("\"), cApLyr_UNTPH.TargetLocation, cApLyr_UNTPH.TargetLocation + "\")

            Dim sTbl As String = outPath & fgdb_Unit & "_Summary"

            sMsg = "Construct " & fgdb_Unit & "_Summary table. dt=" _
                                    & GetDSMsg(tNow, , , "0.00", "s")
            SetMsg(sMsg)
            ' Reset the stage timer so the next message reports only its own duration. tSummary
            ' keeps the total.
            tNow = System.DateTime.Now.Ticks

            Dim pAoIDTable As ITable
            'Creaet a summary table with fields LayerName, ValidCount, ValueSum
            args = New VarArray()
            args.Add(cApLyr_UNTPH.TargetLocation)
            args.Add(fgdb_Unit & "_Summary")
            pGeoProcessor.Execute("CreateTable_management", args, Nothing)
            args = New VarArray()
            args.Add(sTbl)
            args.Add(FN_LayerName)
            args.Add("TEXT")
            args.Add("")
            args.Add("")
            args.Add("80")
            args.Add("")
            args.Add("NULLABLE")
            args.Add("")
            pGeoProcessor.Execute("AddField_management", args, Nothing)
            args = New VarArray()
            args.Add(sTbl)
            args.Add(FN_ValidCount)
            args.Add("LONG")
            args.Add("")
            args.Add("")
            args.Add("")
            args.Add("")
            args.Add("NULLABLE")
            args.Add("")
            pGeoProcessor.Execute("AddField_management", args, Nothing)
            args = New VarArray()
            args.Add(sTbl)
            args.Add("ValueSum")
            args.Add("DOUBLE")
            args.Add("")
            args.Add("")
            args.Add("")
            args.Add("")
            args.Add("NULLABLE")
            args.Add("")
            pGeoProcessor.Execute("AddField_management", args, Nothing)
            pAoIDTable = TryToOpenTableFromString(sTbl)
            ' Exit Try skips all runs, and the method then returns Nothing.
            If pAoIDTable Is Nothing Then

                MsgBox("Failled to create summary table at location: " & sTbl)
                Exit Try

            End If
            Dim pTableColl As ITableCollection
            pTableColl = pMap
            ' The summary table is shown in the working map so each run's recorded row can be
            ' inspected.
            pTableColl.AddTable(pAoIDTable)
            Dim nRmax As Double, nInterval As Integer
            ' nInterval counts cells across the radius range. Example: 300 - 0 with 30 m cells
            ' gives 10. Assigning to Integer rounds rather than truncates.
            nRmax = dRMax - dRMin
            nInterval = nRmax / dCellSize


            ' The values left in nRasterType and dMaxValue after each call are taken as that run's
            ' valid count and sum. They must be read before the next call.
            pGeo_FC = DoUnitPatch60OP(pMap, pWks, cApLyr_UNTPH, pFLyr_FP, pAoIDTable, tempExtractbyMaskDataSet, dRMax, nSteps, dLevel, nRasterType, dMaxValue, debugLevel, trackCancel, messages)

            cBestEFM.FCBest = pGeo_FC
            cBestEFM.Radius = dRMax
            cBestEFM.MaxCnt = nRasterType
            cBestEFM.MaxSum = dMaxValue

            Dim nStep As Integer

            ' Narrowing runs only when dRMin is below dRMax and the range spans more than 2 cells.
            ' Otherwise the single dRMax run is the result.
            If dRMin < dRMax AndAlso nInterval > 2 Then
                pGeo_FC = DoUnitPatch60OP(pMap, pWks, cApLyr_UNTPH, pFLyr_FP, pAoIDTable, tempExtractbyMaskDataSet, dRMin, nSteps, dLevel, nRasterType, dMaxValue, debugLevel, trackCancel, messages)


                cTDwn.FCBest = pGeo_FC
                cTDwn.Radius = dRMin
                cTDwn.MaxCnt = nRasterType
                cTDwn.MaxSum = dMaxValue


                ' The radius range is sampled in at most nByPass probes. Example: a range of 600
                ' with 30 m cells gives 20 intervals, so the step is 600/10 = 60. A range of 240
                ' gives 8 intervals, so the step is one cell (30) and nByPass becomes 8, giving
                ' probes 1 to 7.
                If nByPass <= 0 Then nByPass = 10
                Dim nRStep As Double
                If nInterval > nByPass Then
                    nRStep = nRmax / nByPass
                Else
                    nRStep = 1 * dCellSize
                    nByPass = nRmax / dCellSize
                End If

                ' If the maximum radius gives more valid cells than the minimum, step the radius
                ' down from dRMax. Each probe with an equal or higher count becomes the new best.
                ' The first probe with a lower count becomes the lower bound cTDwn.
                If cBestEFM.MaxCnt > cTDwn.MaxCnt Then
                    'go up
                    cCRun = cBestEFM
                    For nStep = 1 To nByPass - 1
                        If trackCancel IsNot Nothing AndAlso Not trackCancel.Continue Then Exit Function

                        dXMim = dRMax - nRStep * nStep
                        pGeo_FC = DoUnitPatch60OP(pMap, pWks, cApLyr_UNTPH, pFLyr_FP, pAoIDTable, tempExtractbyMaskDataSet, dXMim, nSteps, dLevel, nRasterType, dMaxValue, debugLevel, trackCancel, messages)

                        cTUp.FCBest = pGeo_FC
                        cTUp.Radius = dXMim
                        cTUp.MaxCnt = nRasterType
                        cTUp.MaxSum = dMaxValue

                        If cTUp.MaxCnt < cBestEFM.MaxCnt Then
                            cTDwn = cTUp
                            Exit For
                        Else
                            cBestEFM = cTUp
                            cCRun = cTUp
                        End If
                    Next
                Else

                    ' Otherwise step up from dRMin while the count keeps rising. The first probe
                    ' that does not rise, including a tie, becomes the upper bound cBestEFM.
                    cCRun = cTDwn
                    For nStep = 1 To nByPass - 1
                        If trackCancel IsNot Nothing AndAlso Not trackCancel.Continue Then Exit Function
                        dXMim = dRMin + nRStep * nStep
                        pGeo_FC = DoUnitPatch60OP(pMap, pWks, cApLyr_UNTPH, pFLyr_FP, pAoIDTable, tempExtractbyMaskDataSet, dXMim, nSteps, dLevel, nRasterType, dMaxValue, debugLevel, trackCancel, messages)


                        cTUp.FCBest = pGeo_FC
                        cTUp.Radius = dXMim
                        cTUp.MaxCnt = nRasterType
                        cTUp.MaxSum = dMaxValue


                        If cTUp.MaxCnt > cTDwn.MaxCnt Then

                            cTDwn = cTUp
                            cCRun = cTUp
                        Else

                            cBestEFM = cTUp
                            Exit For
                        End If
                    Next
                End If

                ' The bisection works between cTDwn (smaller radius) and cBestEFM (larger radius).
                ' If a step loop ran to its end without stopping, the bounds come from the last
                ' probes.
                nRmax = cBestEFM.Radius - cTDwn.Radius
                nInterval = nRmax / dCellSize

                Dim bChk As Boolean = False
                Dim dChk As Double = dCellSize / 2
                ' Bisect only when the bracket spans at least two cells and at least 2 map units.
                If nInterval >= 2 AndAlso nRmax >= 2 Then
                    dXMim = cTDwn.Radius + nRmax / 2

                    ' Halve the bracket until it is narrower than half a cell. Each probe at the
                    ' midpoint replaces whichever bound it beats. A probe that beats neither ends
                    ' the search with the larger-count bound, and a tie goes to cTDwn. Example: a
                    ' bracket of 120 to 240 with 30 m cells probes 180 first and stops once the
                    ' width is under 15.
                    Do Until nRmax < dChk
                        If trackCancel IsNot Nothing AndAlso Not trackCancel.Continue Then Exit Function
                        bChk = False
                        pGeo_FC = DoUnitPatch60OP(pMap, pWks, cApLyr_UNTPH, pFLyr_FP, pAoIDTable, tempExtractbyMaskDataSet, dXMim, nSteps, dLevel, nRasterType, dMaxValue, debugLevel, trackCancel, messages)


                        cTUp.FCBest = pGeo_FC
                        cTUp.Radius = dXMim
                        cTUp.MaxCnt = nRasterType
                        cTUp.MaxSum = dMaxValue

                        If cTUp.MaxCnt > cBestEFM.MaxCnt Then
                            cBestEFM = cTUp
                            cCRun = cTUp
                        ElseIf cTUp.MaxCnt > cTDwn.MaxCnt Then
                            cTDwn = cTUp
                            cCRun = cTUp
                        Else
                            'take the larger counter of the two bounds
                            If cBestEFM.MaxCnt > cTDwn.MaxCnt Then
                                cCRun = cBestEFM
                            Else
                                cCRun = cTDwn
                            End If

                            bChk = True
                            Exit Do
                        End If

                        nRmax = cBestEFM.Radius - cTDwn.Radius
                        nInterval = nRmax / dCellSize
                        dXMim = cTDwn.Radius + nRmax / 2

                    Loop
                End If

                ' The returned layer is the chosen run cCRun, not the last run, so a worse final
                ' probe does not replace the best result.
                pGeo_FC = cCRun.FCBest

            End If

            pTempLayer = New FeatureLayerClass
            pTempLayer.FeatureClass = pGeo_FC
            pTempLayer.Name = pGeo_FC.AliasName


            ' The result is added to the focus map only if one existed when the method started.
            If actMap IsNot Nothing Then
                'this is to force mapdocument to flicker.

                pDoc.ActiveView = actMap
                actMap.AddLayer(pTempLayer)
                Dim pTableColl1 As ITableCollection
                pTableColl1 = actMap
                pTableColl1.AddTable(pAoIDTable)
                pDoc.UpdateContents()

            End If


        Catch ex As Exception
            ' Errors are only logged, and the method returns whatever pGeo_FC held at the time.
            Write2Log("DoGeoEFMwork60A" & ex.ToString)
        Finally
            If pGeoProcessor IsNot Nothing Then
                pGeoProcessor.AddOutputsToMap = bAddToMap
                pGeoProcessor.OverwriteOutput = bOverWrite
                ' A snap raster is restored only if one was set before, so an empty setting is
                ' left as this method changed it.
                If pSnapRaster <> "" Then
                    pGeoProcessor.SetEnvironmentValue("SnapRaster", pSnapRaster)

                End If
            End If
            ' Restore the cursor changed at the start.
            If pMCursor IsNot Nothing Then pMCursor.SetCursor(1)
            sMsg = "Patch creation process completed. dt=" _
                                & GetDSMsg(tSummary, , , "0.00", "s")
            pApProgMgr.SetMsg(sMsg)
        End Try
        Return pGeo_FC
    End Function

End Class
