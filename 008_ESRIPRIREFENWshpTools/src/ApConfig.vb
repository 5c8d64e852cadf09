' Holds application-wide shared settings plus two geoprocessing workflows that build circular unit
' patches and score them against a fit grid. DoGeoEFMWork60 runs a single pass: it clips the fit
' grid to the functional patches, builds circles around centroids, sums grid values per circle
' with zonal statistics, joins those sums back and optionally flags circles that reach a
' threshold. DoUnitPatch60R searches between a minimum and a maximum radius for the one whose
' DoUnitPatch60OP run gives the highest count. It records each run in a summary table and adds the
' winning feature class to the map. Both workflows save the geoprocessor's add-to-map and
' overwrite settings on entry and put them back in Finally.
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI

Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Controls

Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry

Imports ESRI.ArcGIS.Analyst3D
Imports System.Windows.Forms
Imports System.Drawing.Printing

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Geoprocessing


''' <summary>
''' A global class contains constants and gloabal variables.
''' </summary>
''' <remarks></remarks>
<CLSCompliant(False)> _
Partial Public Class ApConfig
    Inherits ApFramework.ApConfigWork

    ''' <summary>
    ''' Backing field for AOInitilizer; it is public, so other code can assign it before the
    ''' property first creates one.
    ''' </summary>
    Public Shared pAOInitilizer As IAoInitialize
    Public Shared ReadOnly Property AOInitilizer() As IAoInitialize
        Get
            ' Lazy creation: the first read makes an AoInitialize, and later reads return the same
            ' cached object.
            If pAOInitilizer Is Nothing Then
                Dim obj As New AoInitialize
                pAOInitilizer = obj
            End If
            Return pAOInitilizer
        End Get
    End Property

    Public Shared Function IsLicensedForProduct(ByVal licenseCode As esriLicenseProductCode) As Boolean
        ' Only the exact esriLicenseAvailable status counts as licensed; every other status
        ' returned by the check yields False.
        If AOInitilizer.IsProductCodeAvailable(licenseCode) = esriLicenseStatus.esriLicenseAvailable Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Shadows hides the inherited member of the same name, so code going through ApConfig sees
    ''' this help file name.
    ''' </summary>
    Public Shared Shadows m_HelpFileName As String = "ARCHYDRO.chm"

    Public Shared lastPath As String = ""

    Public Shared bIniConst As Boolean = False

    Public Shared mAppDebugLevel As Integer = 0

    ''' <summary>
    ''' Runs DoUnitPatch60OP at several radii between dRMin and dRMax and returns the feature class
    ''' of the run with the highest MaxCnt. When the range is too small to search, it returns the
    ''' dRMax run. A cancel or a failed summary table leaves through Exit Function, which returns
    ''' Nothing because the final Return is skipped.
    ''' </summary>
    Public Shared Function DoUnitPatch60R(ByVal cApLayers As ApFramework.ApLayers, ByVal dRMax As Double, ByVal dRMin As Double, ByVal nSteps As Integer, ByVal dLevel As Double, Optional ByVal debugLevel As Integer = 15, Optional ByRef trackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel = Nothing, Optional ByRef messages As ESRI.ArcGIS.Geodatabase.IGPMessages = Nothing) As IFeatureClass
        Dim nProcessDSMethod As Integer = 10
        Dim nFailedCnt As Integer = 0
        ' ticksStart times the whole method for the Finally message, while ticksLast is reset
        ' after each step to time that step alone.
        Dim ticksStart As Long = Date.Now.Ticks
        Dim ticksLast As Long = Date.Now.Ticks
        Dim nErrCode As Integer = 0

        Dim dMinSum As Double = 0.0
        Dim dBStartMinSum As Double = 0.0
        Dim strSumFName As String = "SUM"
        ' These two are handed to every DoUnitPatch60OP call and read straight afterwards to
        ' record that run's count and sum.
        Dim nMaxCnt As Integer = Integer.MinValue
        Dim dMaxSum As Double = Double.MinValue

        Dim bAddOutputToMap As Boolean
        Dim bOverWriteOutput As Boolean
        Dim strSnapRaster As String
        Dim pGP As IGeoProcessor
        Dim pEditCursor As IMouseCursor
        Dim pFCMax As IFeatureClass

        Try
            Dim pMap As IMap
            If Not pApProgMgr Is Nothing AndAlso Not pApProgMgr.pMxDoc Is Nothing Then
                pMap = pApProgMgr.pMxDoc.FocusMap
            Else
                pMap = Nothing
            End If

            pEditCursor = New MouseCursor()
            ' Shows a busy cursor for the duration of the run; Finally sets it back to 1.
            pEditCursor.SetCursor(2)

            Dim lstFLayers As New List(Of IFeatureLayer)
            Dim pGPUtl2 As IGPUtilities2 = New GPUtilities
            pGP = New GeoProcessor

            ' The caller's geoprocessor settings are captured here so Finally can restore them
            ' whatever happens below.
            bAddOutputToMap = pGP.AddOutputsToMap
            bOverWriteOutput = pGP.OverwriteOutput
            strSnapRaster = pGP.GetEnvironmentValue("SnapRaster")
            pGP.AddOutputsToMap = False
            pGP.OverwriteOutput = True

            If Not trackCancel Is Nothing Then
                ' Cancelling before any work returns Nothing and still runs Finally.
                If Not trackCancel.Continue Then Exit Function
            End If

            Dim pApEFMUnitPatchLayer As ApFramework.ApLayer
            Dim pApEFMFunctionalPatchLayer As ApFramework.ApLayer
            Dim pApFitGridLayer As ApFramework.ApLayer

            'All by Tag name.
            pApEFMUnitPatchLayer = cApLayers.GetApLayerByTagName(ApConfig.LN_EFMUnitPATCH)
            pApEFMFunctionalPatchLayer = cApLayers.GetApLayerByTagName(ApConfig.LN_FUNCTIONALPATCH)
            pApFitGridLayer = cApLayers.GetApLayerByTagName(ApConfig.LN_FITGRID)

            ' The unit patch layer's name becomes both the work map's name and the prefix of the
            ' summary table.
            Dim strOutMapName As String = pApEFMUnitPatchLayer.Name

            Dim pEFMFunFLayer As IFeatureLayer = pApEFMFunctionalPatchLayer.pLayer
            Dim pEFMFunFC As IFeatureClass = pEFMFunFLayer.FeatureClass
            Dim pEFMFunGeoDs As IGeoDataset = pEFMFunFC
            Dim pEFMFunSr As ISpatialReference = pEFMFunGeoDs.SpatialReference
            Dim nEFMFunLINKIdx As Integer
            nEFMFunLINKIdx = pEFMFunFC.Fields.FindField("HYDROID")

            Dim strClipName As String

            '1. Do a quick extract to clip the scope of the work
            pGP.SetEnvironmentValue("SnapRaster", pApFitGridLayer.FullDataPathFC)
            ' Snapping to the fit grid keeps the clipped raster aligned with its cells; adding
            ' outputs to the map is switched on only for this one tool.
            pGP.AddOutputsToMap = True

            Dim strTempName As String = "FitGrid"
            ' Picks a scratch name that differs from the fit grid's own path ending, e.g. a path
            ' ending in FitGrid gives FitGrid0 on the first pass.
            If pApFitGridLayer.FullDataPathFC.EndsWith(strTempName) Then
                For i As Integer = 0 To 30
                    Dim strName As String = strTempName & Trim(Str(i))
                    If Not pApFitGridLayer.FullDataPathFC.EndsWith(strName) Then
                        strTempName = strName
                        Exit For
                    End If
                Next
            End If
            ' The %scratchworkspace% token is resolved by the geoprocessor to its scratch
            ' workspace.
            strClipName = "%scratchworkspace%\" & strTempName


            Dim pVarArray As IVariantArray
            pVarArray = New VarArray
            pVarArray.Add(pApFitGridLayer.FullDataPathFC)
            pVarArray.Add(pEFMFunFLayer)
            pVarArray.Add(strClipName)
            ' Clips the fit grid raster to the functional patch layer; every later DoUnitPatch60OP
            ' call reads this clip by strClipName.
            pGP.Execute("ExtractByMask", pVarArray, Nothing)
            pGP.AddOutputsToMap = False

            Dim pWS As IWorkspace

            pWS = pApProgMgr.pUtils.OpenFeatureWorkspace(pApEFMUnitPatchLayer.TargetLocation)
            ' Reuses a map with the output name if one exists and makes it active, otherwise
            ' creates it.
            Dim pEFMUPFLayer As IMap = pApProgMgr.pUtils.GetMapByName(pApProgMgr.pMxDoc, strOutMapName)
            If pEFMUPFLayer Is Nothing Then
                pEFMUPFLayer = pApProgMgr.pUtils.CreateMap(pApProgMgr.pMxDoc, strOutMapName, True)
            Else
                pApProgMgr.pMxDoc.ActiveView = pEFMUPFLayer
            End If

            Dim rFitGridRLay As IRasterLayer = pApFitGridLayer.pLayer
            ' The fit grid cell size sets the granularity of the radius search and its stopping
            ' tolerance.
            Dim dCellSize As Double = GetCellSize(rFitGridRLay)

            pEFMUPFLayer.AddLayer(pEFMFunFLayer)
            pEFMUPFLayer.AddLayer(pApFitGridLayer.pLayer)

            pApEFMUnitPatchLayer.TargetDataset = pApEFMUnitPatchLayer.Name

            Dim strFolder As String = IIf(pApEFMUnitPatchLayer.FullDataPath.EndsWith("\"), pApEFMUnitPatchLayer.FullDataPath, pApEFMUnitPatchLayer.FullDataPath & "\")
            Dim strGDBFolder As String = IIf(pApEFMUnitPatchLayer.TargetLocation.EndsWith("\"), pApEFMUnitPatchLayer.TargetLocation, pApEFMUnitPatchLayer.TargetLocation & "\")

            ' Full path of the summary table, built from the target location with exactly one
            ' trailing backslash.
            Dim strSumTName As String = strGDBFolder & strOutMapName & "_Summary"
            Dim strMsg As String = "Construct " & strOutMapName & "_Summary table. dt=" & ApConfigBasic.GetDSMsg(ticksLast, , , , "s")
            SetMsg(strMsg)
            ticksLast = Date.Now.Ticks

            pVarArray = New VarArray
            pVarArray.Add(pApEFMUnitPatchLayer.TargetLocation)
            pVarArray.Add(strOutMapName & "_Summary")
            ' Creates the empty summary table; the three AddField calls below give it a text name
            ' (length 80), a long count and a double ValueSum.
            pGP.Execute("CreateTable_management", pVarArray, Nothing)

            pVarArray = New VarArray
            pVarArray.Add(strSumTName)
            pVarArray.Add(FN_LayerName)
            pVarArray.Add("TEXT")
            pVarArray.Add("")
            pVarArray.Add("")
            pVarArray.Add("80")
            pVarArray.Add("")
            pVarArray.Add("NULLABLE")
            pVarArray.Add("")
            pGP.Execute("AddField_management", pVarArray, Nothing)


            pVarArray = New VarArray
            pVarArray.Add(strSumTName)
            pVarArray.Add(FN_ValidCount)
            pVarArray.Add("LONG")
            pVarArray.Add("")
            pVarArray.Add("")
            pVarArray.Add("")
            pVarArray.Add("")
            pVarArray.Add("NULLABLE")
            pVarArray.Add("")
            pGP.Execute("AddField_management", pVarArray, Nothing)


            pVarArray = New VarArray
            pVarArray.Add(strSumTName)
            pVarArray.Add("ValueSum")
            pVarArray.Add("DOUBLE")
            pVarArray.Add("")
            pVarArray.Add("")
            pVarArray.Add("")
            pVarArray.Add("")
            pVarArray.Add("NULLABLE")
            pVarArray.Add("")
            pGP.Execute("AddField_management", pVarArray, Nothing)

            ' If the new table cannot be opened the user is told and the method returns Nothing.
            Dim ptblMaxSum As ITable = TryToOpenTableFromString(strSumTName)
            If ptblMaxSum Is Nothing Then
                MsgBox("Failled to create summary table at location: " & strSumTName)
                Exit Function
            End If

            Dim pTblColl As ITableCollection
            pTblColl = pEFMUPFLayer
            pTblColl.AddTable(ptblMaxSum)


            '2. Do a few runs....
            Dim dRDelta As Double = dRMax - dRMin
            ' Assigning a Double to an Integer rounds to nearest, e.g. a 400 range with 10-unit
            ' cells gives nMaxR = 40.
            Dim nMaxR As Integer = dRDelta / dCellSize


            Dim dMaxR As Double


            ' The first run is always at the maximum radius and is kept as the upper end of the
            ' search.
            pFCMax = ApHydro.ApConfig.DoUnitPatch60OP(pEFMUPFLayer, pWS, pApEFMUnitPatchLayer, pEFMFunFLayer, ptblMaxSum, strClipName, dRMax, nSteps, dLevel, nMaxCnt, dMaxSum, debugLevel, trackCancel, messages)
            Dim eMaxR As EFMOPTRun = New EFMOPTRun With {.FCBest = pFCMax, _
                                         .Radius = dRMax, _
                                         .MaxCnt = nMaxCnt, _
                                         .MaxSum = dMaxSum}
            Dim eBest As EFMOPTRun
            ' A search runs only when the minimum is below the maximum and the range spans more
            ' than two cells; otherwise the dRMax run is the result.
            If dRMin < dRMax AndAlso nMaxR > 2 Then

                pFCMax = ApHydro.ApConfig.DoUnitPatch60OP(pEFMUPFLayer, pWS, pApEFMUnitPatchLayer, pEFMFunFLayer, ptblMaxSum, strClipName, dRMin, nSteps, dLevel, nMaxCnt, dMaxSum, debugLevel, trackCancel, messages)
                Dim eMinR As EFMOPTRun = New EFMOPTRun With {.FCBest = pFCMax, _
                                             .Radius = dRMin, _
                                             .MaxCnt = nMaxCnt, _
                                             .MaxSum = dMaxSum}

                If nProcessDSMethod <= 0 Then nProcessDSMethod = 10
                Dim dRStep As Double
                ' Above ten cells the range is split into ten equal steps (400 over 10 gives 40);
                ' otherwise it steps one cell at a time, e.g. a range of 50 with 10-unit cells
                ' gives 5 steps of 10.
                If nMaxR > nProcessDSMethod Then
                    dRStep = dRDelta / nProcessDSMethod
                Else
                    dRStep = 1.0 * dCellSize
                    nProcessDSMethod = dRDelta / dCellSize
                End If

                ' The walk starts from whichever end has the higher count; a tie starts from the
                ' minimum end.
                If eMaxR.MaxCnt > eMinR.MaxCnt Then
                    eBest = eMaxR
                    For i As Integer = 1 To nProcessDSMethod - 1
                        If Not trackCancel Is Nothing Then
                            If Not trackCancel.Continue Then Exit Function
                        End If
                        ' Steps down from dRMax, e.g. 460, 420, 380 for a 40 step from 500.
                        dMaxR = dRMax - dRStep * i

                        pFCMax = ApHydro.ApConfig.DoUnitPatch60OP(pEFMUPFLayer, pWS, pApEFMUnitPatchLayer, pEFMFunFLayer, ptblMaxSum, strClipName, dMaxR, nSteps, dLevel, nMaxCnt, dMaxSum, debugLevel, trackCancel, messages)
                        Dim eMaxT As EFMOPTRun = New EFMOPTRun With {.FCBest = pFCMax, _
                                                     .Radius = dMaxR, _
                                                     .MaxCnt = nMaxCnt, _
                                                     .MaxSum = dMaxSum}
                        ' A drop in count marks the lower side of the peak; equal counts keep
                        ' walking down.
                        If eMaxT.MaxCnt < eMaxR.MaxCnt Then
                            eMinR = eMaxT
                            Exit For
                        End If
                        eMaxR = eMaxT
                        eBest = eMaxT
                    Next
                Else
                    eBest = eMinR
                    For i As Integer = 1 To nProcessDSMethod - 1
                        If Not trackCancel Is Nothing Then
                            If Not trackCancel.Continue Then Exit Function
                        End If
                        ' Steps up from dRMin, e.g. 140, 180, 220 for a 40 step from 100.
                        dMaxR = dRMin + dRStep * i

                        pFCMax = ApHydro.ApConfig.DoUnitPatch60OP(pEFMUPFLayer, pWS, pApEFMUnitPatchLayer, pEFMFunFLayer, ptblMaxSum, strClipName, dMaxR, nSteps, dLevel, nMaxCnt, dMaxSum, debugLevel, trackCancel, messages)
                        Dim eMaxT As EFMOPTRun = New EFMOPTRun With {.FCBest = pFCMax, _
                                                     .Radius = dMaxR, _
                                                     .MaxCnt = nMaxCnt, _
                                                     .MaxSum = dMaxSum}
                        ' Keeps climbing while the count strictly improves; the first run that
                        ' fails to improve becomes the upper end of the bracket.
                        If eMaxT.MaxCnt > eMinR.MaxCnt Then
                            eMinR = eMaxT
                            eBest = eMaxT
                        Else
                            eMaxR = eMaxT
                            Exit For
                        End If
                    Next
                End If


                ' eMinR and eMaxR now bracket the best radius found so far; the bracket is only
                ' refined when it spans at least two cells and at least 2.0 units.
                Dim dRangeR As Double = eMaxR.Radius - eMinR.Radius
                Dim nRangeR As Integer = dRangeR / dCellSize
                Dim bConverged As Boolean = False
                ' Refinement stops once the bracket is narrower than half a cell, e.g. 5 for
                ' 10-unit cells.
                Dim dTR As Double = dCellSize / 2.0

                If nRangeR >= 2 AndAlso dRangeR >= 2.0 Then
                    'Need to do a further search.
                    dMaxR = (eMinR.Radius + dRangeR / 2.0)
                    ' Each pass tests the bracket midpoint, e.g. 320 between 300 and 340, then
                    ' shrinks the bracket toward the better result.
                    Do While dRangeR >= dTR
                        If Not trackCancel Is Nothing Then
                            If Not trackCancel.Continue Then Exit Function
                        End If
                        bConverged = False
                        pFCMax = ApHydro.ApConfig.DoUnitPatch60OP(pEFMUPFLayer, pWS, pApEFMUnitPatchLayer, pEFMFunFLayer, ptblMaxSum, strClipName, dMaxR, nSteps, dLevel, nMaxCnt, dMaxSum, debugLevel, trackCancel, messages)
                        Dim eMaxT As EFMOPTRun = New EFMOPTRun With {.FCBest = pFCMax, _
                                                     .Radius = dMaxR, _
                                                     .MaxCnt = nMaxCnt, _
                                                     .MaxSum = dMaxSum}
                        ' A midpoint that beats the upper end replaces it, and one that beats only
                        ' the lower end replaces that instead.
                        If eMaxT.MaxCnt > eMaxR.MaxCnt Then
                            eMaxR = eMaxT
                            eBest = eMaxT
                        Else
                            If eMaxT.MaxCnt > eMinR.MaxCnt Then
                                eMinR = eMaxT
                                eBest = eMaxT
                            Else

                                'Value not be better than any of others, we will not try again
                                If eMaxR.MaxCnt > eMinR.MaxCnt Then
                                    eBest = eMaxR
                                Else
                                    eBest = eMinR
                                End If
                                bConverged = True
                                Exit Do
                            End If
                        End If
                        ' The bracket width is recomputed from the updated ends before the next
                        ' midpoint is chosen.
                        dRangeR = eMaxR.Radius - eMinR.Radius
                        nRangeR = dRangeR / dCellSize

                        dMaxR = (eMinR.Radius + dRangeR / 2.0)
                    Loop
                End If

                ' Only the best run's feature class is returned and shown; the other runs are left
                ' as they are.
                pFCMax = eBest.FCBest
            End If


            ' Wraps the winning feature class in a new layer named after its alias.
            Dim pFLayerBestPolygons As IFeatureLayer = New FeatureLayer
            pFLayerBestPolygons.FeatureClass = pFCMax
            pFLayerBestPolygons.Name = pFCMax.AliasName

            ' The result goes to the map that had focus at the start, if there was one, together
            ' with the summary table.
            If Not pMap Is Nothing Then

                pDoc.ActiveView = pMap
                pMap.AddLayer(pFLayerBestPolygons)

                pTblColl = pMap
                pTblColl.AddTable(ptblMaxSum)
                pDoc.UpdateContents()
            End If

        Catch ex As Exception
            ' Errors are only logged, so the caller gets whatever pFCMax held when the exception
            ' happened.
            Write2Log("DoGeoEFMwork60A" & ex.ToString)
        Finally
            If Not pGP Is Nothing Then
                pGP.AddOutputsToMap = bAddOutputToMap
                pGP.OverwriteOutput = bOverWriteOutput
                ' The snap raster is restored only when a non-empty value was saved at the start.
                If strSnapRaster <> "" Then pGP.SetEnvironmentValue("SnapRaster", strSnapRaster)
            End If
            If Not pEditCursor Is Nothing Then pEditCursor.SetCursor(1)

            Dim strMsg As String
            strMsg = "Patch creation process completed. dt=" & ApConfigBasic.GetDSMsg(ticksStart, , , , "s")
            pApProgMgr.SetMsg(strMsg)
        End Try
        Return pFCMax
    End Function

    ''' <summary>
    ''' Builds one set of circle patches of radius dR, shifted by dShiftDelta toward dShiftDir
    ''' degrees. Each circle gets the sum of fit grid values inside it, and when dLevel is above
    ''' zero an IsValid flag is set for sums at or above dLevel. Returns 0 on success and 1 if an
    ''' exception was caught.
    ''' </summary>
    Public Shared Function DoGeoEFMWork60(ByVal cApLayers As ApFramework.ApLayers, ByVal dR As Double, ByVal dShiftDelta As Double, ByVal dShiftDir As Double, ByVal dLevel As Double, Optional ByVal debugLevel As Integer = 15) As Integer
        Dim nFailedCnt As Integer = 0
        Dim ticksStart As Long = Date.Now.Ticks
        Dim ticksLast As Long = Date.Now.Ticks
        Dim nErrCode As Integer = 0

        Dim bAddOutputToMap As Boolean
        Dim bOverWriteOutput As Boolean
        Dim pGPUtl2 As IGPUtilities2
        Dim pGP As IGeoProcessor
        Dim pEFMCentriodFC As IFeatureClass

        Try

            pGPUtl2 = New GPUtilities
            pGP = New GeoProcessor

            ' Overwrite is forced on because the clip and zonal outputs below use fixed names and
            ' must be replaced on each rerun.
            bAddOutputToMap = pGP.AddOutputsToMap
            bOverWriteOutput = pGP.OverwriteOutput
            pGP.OverwriteOutput = True

            'All by Tag name.
            Dim pApEFMFunctionalPatchLayer As ApFramework.ApLayer
            pApEFMFunctionalPatchLayer = cApLayers.GetApLayerByTagName(ApConfig.LN_FUNCTIONALPATCH)
            Dim pEFMFunFLayer As IFeatureLayer = pApEFMFunctionalPatchLayer.pLayer
            Dim pEFMFunFC As IFeatureClass = pEFMFunFLayer.FeatureClass
            Dim nEFMFunLINKIdx As Integer
            nEFMFunLINKIdx = pEFMFunFC.Fields.FindField("HYDROID")

            Dim pApFitGridLayer As ApFramework.ApLayer
            pApFitGridLayer = cApLayers.GetApLayerByTagName(ApConfig.LN_FITGRID)

            ' Fixed scratch name. Overwrite is turned on above, so a rerun replaces it.
            Dim strClipName As String = "%scratchworkspace%\FitGRD"
            Dim pVarArray As IVariantArray
            pVarArray = New VarArray
            pVarArray.Add(pApFitGridLayer.FullDataPathFC)
            pVarArray.Add(pEFMFunFLayer)
            pVarArray.Add(strClipName)
            ' Clips the fit grid to the functional patches, snapping to nothing in particular; the
            ' zonal statistics step reads this raster.
            pGP.Execute("ExtractByMask", pVarArray, Nothing)

            Dim pApEFMCentroidLayer As ApFramework.ApLayer
            pApEFMCentroidLayer = cApLayers.GetApLayerByTagName(ApConfig.LN_EFMCENTROID)
            Dim pEFMCentroidFLayer As IFeatureLayer
            pEFMCentroidFLayer = pApEFMCentroidLayer.pLayer
            pEFMCentriodFC = pEFMCentroidFLayer.FeatureClass

            Dim pApEFMUnitPatchLayer As ApFramework.ApLayer
            pApEFMUnitPatchLayer = cApLayers.GetApLayerByTagName(ApConfig.LN_EFMUnitPATCH)

            ' ConstructCircles writes its circles to the unit patch layer's data path, which the
            ' zonal statistics step then uses as its zone dataset.
            Dim pFCShift As IFeatureClass = ApHydro.ApConfig.ConstructCircles(pEFMFunFLayer, pEFMCentriodFC, dR, dShiftDelta, dShiftDir, dLevel, pApEFMUnitPatchLayer.FullDataPathFC, debugLevel)


            Dim dShiftX As Double = 0
            Dim dShiftY As Double = 0

            If dShiftDelta > 0 Then
                dShiftX = dShiftDelta * Math.Cos(dShiftDir / 180 * Math.PI)
                dShiftY = dShiftDelta * Math.Sin(dShiftDir / 180 * Math.PI)
            End If

            nEFMFunLINKIdx = pEFMFunFC.Fields.FindField("HYDROID")

            ' The edit session on the centroid class is cleaned up in Finally, and only when that
            ' class was obtained.
            pGPUtl2.SetupEditSession(pEFMCentriodFC)

            'Step 3: Get the unit patch zonal values....
            'Step 3.5 Do a join and then calculate 
            Dim strPolygonFile As String = pApEFMUnitPatchLayer.FullDataPathFC
            Dim strMsg As String = "Circle polygons are created and saved to " & strPolygonFile & ". Getting Zonal Values.... dt=" & ApConfigBasic.GetDSMsg(ticksLast, , , , "s")
            SetMsg(strMsg)
            ticksLast = Date.Now.Ticks

            Dim strZTempTable As String = "ZonalTblTemp"
            Dim pFCShiftLayer As IFeatureLayer = New FeatureLayer
            pFCShiftLayer.FeatureClass = pFCShift
            pFCShiftLayer.Name = pFCShift.AliasName
            ' The circles layer is added to the map so the join and the field calculations can
            ' address it by its layer name.
            pApProgMgr.pMap.AddLayer(pFCShiftLayer)

            Dim strPatch_Ztable As String
            ' The zonal table sits in the unit patch target location under a fixed name, so each
            ' run overwrites the previous one.
            strPatch_Ztable = IIf(pApEFMUnitPatchLayer.TargetLocation.EndsWith("\"), pApEFMUnitPatchLayer.TargetLocation, pApEFMUnitPatchLayer.TargetLocation & "\") & strZTempTable
            pVarArray = New VarArray
            pVarArray.Add(pApEFMUnitPatchLayer.FullDataPathFC)
            pVarArray.Add(pFCShift.OIDFieldName)
            pVarArray.Add(strClipName)
            pVarArray.Add(strPatch_Ztable)
            pVarArray.Add("DATA")
            pGP.AddOutputsToMap = False
            ' Uses each circle's ObjectID as its zone; DATA skips NoData cells when computing the
            ' statistics.
            pGP.Execute("ZonalStatisticsAsTable_sa", pVarArray, Nothing)
            strMsg = "Done with ZonalStatistics. dt=" & ApConfigBasic.GetDSMsg(ticksLast, , , , "s")
            SetMsg(strMsg)
            ticksLast = Date.Now.Ticks

            Dim ptblZonalTable As ITable = TryToOpenTableFromString(strPatch_Ztable, pGPUtl2)

            Dim strSumFName As String = "SUM"
            ' Looks for SUM, then SUM_, and only if neither exists asks the user to choose a
            ' numeric field.
            If ptblZonalTable.Fields.FindField(strSumFName) < 0 Then
                strSumFName = "SUM_"
                If ptblZonalTable.Fields.FindField(strSumFName) < 0 Then
                    Dim nNCnt As Integer = 0
                    Dim pFieldDialog As ESRI.ArcGIS.Framework.IListDialog
                    pFieldDialog = New ESRI.ArcGIS.Framework.ListDialog
                    Dim strFNames() As String = {}
                    Dim pField As IField

                    Dim i As Integer
                    For i = 0 To ptblZonalTable.Fields.FieldCount - 1
                        pField = ptblZonalTable.Fields.Field(i)
                        If pField.Type = esriFieldType.esriFieldTypeDouble OrElse pField.Type = esriFieldType.esriFieldTypeSingle OrElse pField.Type = esriFieldType.esriFieldTypeInteger OrElse pField.Type = esriFieldType.esriFieldTypeSmallInteger Then
                            ReDim Preserve strFNames(nNCnt)
                            strFNames(nNCnt) = pField.Name
                            pFieldDialog.AddString(pField.Name)
                            nNCnt = nNCnt + 1
                        End If
                    Next
                    ' The dialog's Choice index matches strFNames, because both lists are filled
                    ' in the same order by the same loop.
                    If pFieldDialog.DoModal("Select a field", 0, ApConfig.pApProgMgr.pApp.hWnd) Then
                        strSumFName = strFNames(pFieldDialog.Choice)
                    End If
                End If
            End If


            ' Joins the zonal table to the circles layer, matching the circle ObjectID against the
            ' table field named after it with _1 appended.
            Dim nRes As Boolean = JoinTableToLayer(pFCShiftLayer, ptblZonalTable, pFCShift.OIDFieldName, pFCShift.OIDFieldName & "_1", "")

            ' After the join, field names are qualified by table name, so the expression reads the
            ' sum from the joined zonal table.
            Dim strCalFName As String = "!" & strZTempTable & "." & strSumFName & "!"
            Dim strFieldName As String = pFCShift.AliasName & ".ValueSum"
            pVarArray = New VarArray
            pVarArray.Add(pFCShiftLayer.Name)
            pVarArray.Add(strFieldName)
            pVarArray.Add(strCalFName)
            pVarArray.Add("PYTHON")
            pGP.Execute("CalculateField_management", pVarArray, Nothing)

            strMsg = "ValueSum field values calculated. dt=" & ApConfigBasic.GetDSMsg(ticksLast, , , , "s")
            SetMsg(strMsg)
            ticksLast = Date.Now.Ticks

            ' The validity flag is computed only for a positive threshold; with zero or below,
            ' IsValid is left untouched.
            If dLevel > 0 Then
                strCalFName = strFieldName
                Dim strPy As String
                strFieldName = pFCShift.AliasName & ".IsValid"
                ' Python code block for CalculateField: IsOK returns 1 when the value reaches the
                ' level and 0 otherwise, e.g. a sum of 12.5 with level 10 gives 1.
                strPy = "def IsOK(val, level):"
                strPy = strPy & vbCrLf & Space(4) & "i = 0"
                strPy = strPy & vbCrLf & Space(4) & "if(val>=level):"
                strPy = strPy & vbCrLf & Space(8) & "i = 1"
                strPy = strPy & vbCrLf & Space(4) & "else:"
                strPy = strPy & vbCrLf & Space(8) & "i = 0"
                strPy = strPy & vbCrLf & Space(4) & "return i"

                pVarArray = New VarArray
                pVarArray.Add(pFCShiftLayer.Name)
                pVarArray.Add(strFieldName)
                ' Invariant culture keeps a dot as the decimal separator, so the Python expression
                ' parses under any regional settings.
                pVarArray.Add("IsOK(!" & strCalFName & "!," & dLevel.ToString(System.Globalization.CultureInfo.InvariantCulture) & ")")
                pVarArray.Add("Python")
                pVarArray.Add(strPy)
                pGP.Execute("CalculateField_management", pVarArray, Nothing)

            End If

        Catch ex As Exception
            Write2Log("DoGeoEFMwork60A" & ex.ToString)
            ' At most one exception can be caught, so the returned failure count is 0 or 1.
            nFailedCnt = nFailedCnt + 1
        Finally
            If Not pGP Is Nothing Then
                pGP.AddOutputsToMap = bAddOutputToMap
                pGP.OverwriteOutput = bOverWriteOutput
            End If
            ' Cleanup happens only when both the utilities object and the centroid class exist,
            ' which is the same condition under which SetupEditSession ran.
            If Not pGPUtl2 Is Nothing Then If Not pEFMCentriodFC Is Nothing Then pGPUtl2.CleanupEditSession(False)
            Dim strMsg As String
            strMsg = "Patch creation process completed. dt=" & ApConfigBasic.GetDSMsg(ticksStart, , , , "s")
            pApProgMgr.SetMsg(strMsg)
        End Try
        Return nFailedCnt
    End Function


End Class
