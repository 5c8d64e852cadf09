' Splits the patches of a major functional patch into unit patches and writes them to a unit-patch
' feature class. GenerateUnitPatches_ORG first handles patches whose volume ratio is at most 1, in
' volume-ratio order. Then it makes repeated passes over the patches that are not done, handing
' each to ProcessUnitPatch, until every connection point is done or the pass limit is reached.
' Last, it fills a validity field on every unit patch. ProcessUnitPatch copies one patch to the
' scratch workspace and chooses between Thiessen splitting and geometry-based growth. Both methods
' save the geoprocessor's overwrite, add-to-map and snap-raster settings and restore them in
' Finally, returning 0 or a negative failure code.
#Region "Imports"

Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.GeoAnalyst

Imports ESRI.PRIREFEN.GISXDE
Imports ESRI.PRIREFEN.GISXDE.ArcGISCommun

#End Region

Partial Public Class ApConfigGPSS
    Inherits ApConfigGP

    'DESCRIPTION:   Generate the unit patches for the patches of a major functional patch
    '
    'OUTPUT:        0                   - 'No error
    '               <> 0                - 'Failed

    Public Shared Function GenerateUnitPatches_ORG(ByVal pFPPatch As ApFPatch, _
                                    ByVal pFCPatchMR As IFeatureClass, _
                                     ByVal pFCConnPnt As IFeatureClass, _
                                     ByVal pRLFitGrid As IRasterLayer, _
                                     ByVal pFCUnitPatch As IFeatureClass, _
                                     ByVal dMinPatchVolume As Double, _
                                     Optional ByVal nRings As Integer = 200, _
                                     Optional ByVal nBuffR As Integer = 1, _
                                     Optional ByVal nMaxLoops As Integer = 600, _
                                     Optional ByRef trackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel = Nothing, _
                                     Optional ByRef messages As IGPMessages = Nothing, _
                                     Optional ByVal debugLevel As Integer = 0 _
                                     ) As Integer

        ' Tick count used to time the steps reported through ShowMsgGP; it is reset before each
        ' timed step.
        Dim dt As Double = DateTime.Now.Ticks
        Dim pGPUtilities As IGPUtilities2
        Dim oGP As IGeoProcessor
        Dim pVarArray As IVariantArray
        Dim pFPatch As ApFPatch
        Dim pFPatchRec As ApFPatch.ApConnPoint
        Dim nCellSize As Integer = 0
        Dim pEnv As IEnvelope
        Dim pRaSta As IRasterStatistics
        Dim dMeanValue As Double
        Dim strMsg As String
        Dim nResult As Integer = 0
        Dim boverwriteoutput As Boolean
        Dim baddoutputstomap As Boolean
        Dim strsnapraster As String

        Try

            ' A fresh geoprocessor is created here, but its settings are read before being changed
            ' so that the Finally block can put them back.
            pGPUtilities = New GPUtilities
            oGP = New GeoProcessor
            pVarArray = New VarArray
            With oGP
                'set the overwrite flag
                boverwriteoutput = .OverwriteOutput
                'set the flag so tool results can be added to the map
                baddoutputstomap = .AddOutputsToMap

                ' The snap raster environment is saved before any tool runs, so a value set by the
                ' caller survives this call.
                strsnapraster = .GetEnvironmentValue("SnapRaster")     'in case it was set

                ' Scratch outputs are named from the patch OID alone, so overwrite must be on for
                ' the same names to be rewritten across calls; outputs stay off the map unless
                ' debug bit 4 turns them on later.
                .AddOutputsToMap = False
                .OverwriteOutput = True
            End With

            ' GetGridProp is given the fit grid as a geodataset and fills the cell size and
            ' statistics; the grid mean is passed to every per-patch call below.
            GetGridProp(CType(pRLFitGrid.Raster, IGeoDataset), nCellSize, pEnv, pRaSta)
            dMeanValue = pRaSta.Mean

            ' nCount = -1 means no patch has yet set the RelatedNodeNotDoneCount level for the
            ' current pass. nPass is tested before it is incremented, so the outer loop runs at
            ' most nMaxPass + 1 = 401 passes.
            Dim nCount As Integer = -1
            Dim bAllDone As Boolean = False
            Dim nPass As Integer = 0
            Dim bProcessed As Boolean = False
            Dim nMaxPass As Integer = 400

            'process the patches whose volume ratio is not above 1
            For Each pFPatch In pFPPatch.lPatchesSortedByVolumeRatio
                ' Cancellation is checked once per patch; Exit Function still passes through
                ' Finally, so the geoprocessor settings are restored.
                If (Not trackCancel Is Nothing) Then
                    If (trackCancel.Continue = False) Then
                        Exit Function
                    End If
                End If

                ' Patches with a volume ratio above 1 are skipped here and picked up by the pass
                ' loop below.
                If pFPatch.VolumeRatio <= 1 Then
                    ' With one connection point the whole patch becomes that point's unit patch,
                    ' without any split. The point takes the patch's value sum and polygon and is
                    ' marked done.
                    If pFPatch.lConnPoints.Count = 1 Then
                        pFPatchRec = pFPatch.lConnPoints(0)
                        pFPatchRec.ValueSum = pFPatch.ValueSum
                        pFPatchRec.IsDone = True
                        pFPatchRec.pPoly = pFPatch.pPoly

                        ' Only when the related point is also done is the patch's source feature,
                        ' looked up by OID, copied into the unit patch class. Errors here are only
                        ' reported at debug level 15, so the loop goes on with the next patch.
                        If pFPatchRec.RelatedPoint.IsDone Then
                            Try
                                Dim pgeoTemp As IPolygon = pFPatchRec.pPoly
                                With CType(pFPatch.pPoly, ITopologicalOperator)
                                    .Simplify()
                                    Dim pgeoNew As IPolygon = .Union(pgeoTemp)
                                End With

                                Dim pFeaM As IFeature = pFCPatchMR.GetFeature(pFPatch.OID)
                                Dim pFeaU As IFeature = ApConfig.CopyRow2Table(pFCUnitPatch, pFeaM)
                                If Not pFeaU Is Nothing Then
                                    ' FindField returns -1 when the unit patch class has no
                                    ' FEATUREID field; in that case the copied row keeps its
                                    ' values and is not stored again.
                                    ApConfigWork.i = pFeaU.Fields.FindField("FEATUREID")
                                    If ApConfigWork.i >= 0 Then
                                        pFeaU.Value(ApConfigWork.i) = pFPatch.ZoneID
                                        pFeaU.Store()
                                    End If
                                End If

                            Catch ex As Exception
                                ShowMsgGP(messages, ex.ToString(), debugLevel:=15)
                            End Try
                        End If

                    Else
                        ' The scratch name and the layer name both end with the OID, so each patch
                        ' gets its own copy. The where clause selects only that patch's feature.
                        Dim strFNPatchMR As String = "%scratchworkspace%\" + pFCPatchMR.AliasName + CStr(pFPatch.OID)
                        Dim strQuery As String = pFCPatchMR.OIDFieldName & "=" & CStr(pFPatch.OID)
                        Dim strFLName As String = "FCMRCP" & CStr(pFPatch.OID)
                        pVarArray = New VarArray
                        pVarArray.Add(pFCPatchMR)
                        pVarArray.Add(strFLName)
                        pVarArray.Add(strQuery)
                        ' MakeFeatureLayer followed by CopyFeatures writes just the selected
                        ' feature to the scratch workspace. The copy is then reopened as a feature
                        ' class for the Thiessen split.
                        oGP.Execute("MakeFeatureLayer_management", pVarArray, trackCancel)
                        strMsg = "Make a copy of functional patch: " & pFCPatchMR.AliasName & "(Where=" & strQuery & ")->" & strFNPatchMR

                        ShowMsgGP(messages, strMsg, debugLevel:=debugLevel)
                        dt = DateTime.Now.Ticks
                        ' Bit 4 of debugLevel adds the copied scratch output to the map; the flag
                        ' stays on for the later tool runs in this call.
                        If (debugLevel And 4) = 4 Then
                            oGP.AddOutputsToMap = True
                        End If
                        pVarArray = New VarArray
                        pVarArray.Add(strFLName)
                        pVarArray.Add(strFNPatchMR)
                        oGP.Execute("CopyFeatures_management", pVarArray, Nothing)

                        Dim pFCPatchSub As IFeatureClass = ApConfigGP.TryToOpenFeatureClassFromString(strFNPatchMR, pGPUtilities)

                        'process patch with thiessen polygon
                        nResult = ProcessUnitPatchWithThiessen(pFPatch, pFCPatchSub, pFCConnPnt, _
                              pRLFitGrid, pFCUnitPatch, dMinPatchVolume, nCellSize, dMeanValue, _
                               trackCancel, messages, debugLevel)
                        ' The first failing patch ends the whole generation, and its code is
                        ' returned to the caller.
                        If nResult <> 0 Then
                            Return nResult
                        End If
                    End If
                End If
            Next

            'process the remaining patches until all connection points are done
            Do While Not bAllDone AndAlso nPass <= nMaxPass
                nPass = nPass + 1

                ' Within one pass, only patches whose RelatedNodeNotDoneCount equals that of the
                ' first not-done patch met in the list are processed. For example, with counts 0,
                ' 0 and 2, the first two run in this pass and the third waits for a later pass.
                For Each pFPatch In pFPPatch.lPatchesSortedByRelatedNodeNotDone
                    If (Not trackCancel Is Nothing) Then
                        If (trackCancel.Continue = False) Then
                            Exit Function
                        End If
                    End If

                    If Not pFPatch.IsDone Then
                        If nCount = -1 Then
                            nCount = pFPatch.RelatedNodeNotDoneCount
                        End If

                        If nCount = pFPatch.RelatedNodeNotDoneCount Then
                            ShowMsgGP(messages, "iPass=" & CStr(nPass) & ", CurrentPatch's RelatedNodeNotDoneCount=" & CStr(nCount) & _
                                      ". pFPatchSub.OID=" & CStr(pFPatch.OID), debugLevel:=debugLevel)

                            ' ProcessUnitPatch may mark connection points as done. The patch
                            ' itself is flagged done only once every one of its points is done.
                            nResult = ProcessUnitPatch(pFPatch, pFCPatchMR, pFCConnPnt, pRLFitGrid, pFCUnitPatch, dMinPatchVolume, _
                                                       nCellSize, dMeanValue, nRings, nBuffR, nMaxLoops, trackCancel, messages, debugLevel)

                            ' bProcessed is cleared by the loop below when a connection point
                            ' is still not done, so the patch is marked done only when all its
                            ' points are done.
                            bProcessed = True
                            For Each pFPatchRec In pFPatch.lConnPoints
                                If Not pFPatchRec.IsDone Then
                                    bProcessed = False
                                    Exit For
                                End If
                            Next

                            If bProcessed Then
                                pFPatch.IsDone = True
                            End If
                        End If
                    End If
                Next

                ' nCount is reset so that the next pass picks its level again from the current
                ' list.
                nCount = -1
                ' The pass loop ends only when no patch that is still flagged not done has a
                ' connection point that is not done. A not-done patch whose points are all done
                ' does not keep the loop going.
                bAllDone = True
                For Each pFPatch In pFPPatch.lPatches
                    If Not pFPatch.IsDone Then
                        For Each pFPatchRec In pFPatch.lConnPoints
                            If Not pFPatchRec.IsDone Then
                                bAllDone = False
                                Exit For
                            End If
                        Next

                        If Not bAllDone Then
                            Exit For
                        End If
                    End If
                Next
            Loop

            'flag the unit patches that reach the minimum volume
            Dim strFPValueField As String = "ValueSum"
            Dim strFNIsLowerValue As String = FN_IsValid
            ' The Python code block returns floor(value / level). With a minimum volume of 500,
            ' ValueSum 300 gives 0, 750 gives 1 and 1200 gives 2, so 0 marks a unit patch below
            ' the minimum.
            Dim strCode As String = "def IsOK(val, level):"
            strCode = strCode & vbCrLf & Space(4) & "return (val // level)"

            pVarArray = New VarArray
            pVarArray.Add(pFCUnitPatch)
            pVarArray.Add(strFNIsLowerValue)
            ' The number is formatted with the invariant culture, so its decimal separator is
            ' always a point in the Python expression.
            pVarArray.Add("IsOK(!" & strFPValueField & "!," & dMinPatchVolume.ToString(System.Globalization.CultureInfo.InvariantCulture) & ")")
            pVarArray.Add("Python")
            pVarArray.Add(strCode)
            ' CalculateField runs with no where clause, so every row in the unit patch class gets
            ' the flag, including rows from earlier runs.
            oGP.Execute("CalculateField_management", pVarArray, Nothing)

        Catch ex As Exception
            ' Any exception ends the generation with -4543. The message is shown only when a
            ' message object was passed, and the full text is always logged.
            If (Not messages Is Nothing) Then
                ShowMsgGP(messages, ex.Message, debugLevel:=15)
            End If

            Write2Log(ex.ToString)
            nResult = -4543

        Finally

            ' The caller's add-to-map and overwrite settings are put back even after a failure or
            ' a cancel.
            If Not oGP Is Nothing Then
                With oGP
                    'set the flag so tool results can be added to the map
                    .AddOutputsToMap = baddoutputstomap

                    'Set the overwrite flag 
                    .OverwriteOutput = boverwriteoutput

                    If (strsnapraster <> "") Then
                        .SetEnvironmentValue("SnapRaster", strsnapraster)
                    End If
                End With
            End If

        End Try

        Return nResult

    End Function

    ''' <summary>
    ''' Handles one patch from the pass loop and forwards its cell size, grid mean and growth limits
    ''' to the Thiessen or geometry routine. Returns 0 or that routine's code, or -1041 on an
    ''' exception.
    ''' </summary>
    Public Shared Function ProcessUnitPatch(ByRef pFPatchMR As ApFPatch, ByVal pFCPatchMR As IFeatureClass, _
                                      ByVal pFCConnPnt As IFeatureClass, _
                                      ByVal pRLFitGrid As IRasterLayer, _
                                      ByVal pFCUnitPatch As IFeatureClass, _
                                      ByVal dMinPatchVolume As Double, _
                                      ByVal dCellSize As Double, _
                                      ByVal dMeanValue As Double, _
                                      Optional ByVal nRings As Integer = 50, _
                                      Optional ByVal nDefaultR As Integer = 1, _
                                      Optional ByVal nMaxLoops As Integer = 250, _
                                      Optional ByRef trackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel = Nothing, _
                                      Optional ByRef messages As IGPMessages = Nothing, _
                                      Optional ByVal debugLevel As Integer = 0 _
                                      ) As Integer

        '
        'DESCRIPTION:   Process a particular unit patch
        '
        'INPUT:         pFPatchMR           - major functional patch
        '               pFCPatchMR          - major functional patch feature layer
        '               pFCConnPnt          - feature class of the connection points
        '               pRLFitGrid          - the reference grid
        '               pFCUnitPatch        - unit patch feature layer
        '               dMinPatchVolume     - minimum volume used to in generating the unit patch
        '               dMeanValue          - mean value of the reference grid
        '               nDefaultR           - default radius
        '               nMaxLoops           - maximum loops allowed or else the generated unit patch is too large
        '
        'OUTPUT:        0                   - 'No error
        '               <> 0                - 'Failed

        Dim dtAll As Double = DateTime.Now.Ticks
        Dim dt As Long = DateTime.Now.Ticks

        Dim pGPUtilities As IGPUtilities2

        Dim strQuery As String
        Dim strFNPatchMR As String
        Dim strFLName As String
        Dim pFCPatchSub As IFeatureClass

        Dim oGP As IGeoProcessor
        Dim pVarArray As IVariantArray

        ' "feet" is kept as the unit name when the linear-unit lookup of the fit grid returns -1.
        Dim strUnitName As String = "feet"

        Dim strPatchName As String = "%scratchworkspace%\PatchXBuff_" & CStr(pFPatchMR.OID)

        Dim nResult As Integer = 0
        Dim nFieldIndex As Integer
        Dim pFPatchRec As ApFPatch.ApConnPoint
        Dim bGo As Boolean

        Dim strMsg As String
        Dim boverwriteoutput As Boolean
        Dim baddoutputstomap As Boolean
        Dim strsnapraster As String
        Dim strWorkspace As String


        Try

            If (Not trackCancel Is Nothing) Then
                If (trackCancel.Continue = False) Then
                    Exit Function
                End If
            End If

            pGPUtilities = New GPUtilities
            oGP = New GeoProcessor
            pVarArray = New VarArray
            With oGP
                'set the overwrite flag
                boverwriteoutput = .OverwriteOutput
                'set the flag so tool results can be added to the map
                baddoutputstomap = .AddOutputsToMap

                strsnapraster = .GetEnvironmentValue("SnapRaster")      'snapraster
                strWorkspace = CStr(.GetEnvironmentValue("Extent"))

                .AddOutputsToMap = False
                .OverwriteOutput = True

            End With

            'get the name of the linear unit of the reference grid
            Dim cellSize As ILinearUnit
            ' A result other than -1 counts as success, and the unit's name is then normalised by
            ' GetUnitName.
            If GetMetersPerLinearUnit(pRLFitGrid, cellSize, strMsg) <> -1 Then
                strUnitName = cellSize.Name
                strUnitName = GetUnitName(strUnitName)
            End If

            strMsg = "Get unit name. UnitName=" + strUnitName + GetDSMsg(dt)
            ShowMsgGP(messages, strMsg, debugLevel:=debugLevel)
            dt = DateTime.Now.Ticks


            Dim pEnv As IEnvelope = pFPatchMR.pPoly.Envelope

            ' Same single-feature scratch copy as in the first phase of GenerateUnitPatches_ORG.
            ' It is made before the branch, so both the Thiessen and the geometry routines receive
            ' it.
            strFNPatchMR = "%scratchworkspace%\" + pFCPatchMR.AliasName & CStr(pFPatchMR.OID)
            strQuery = pFCPatchMR.OIDFieldName & "=" & CStr(pFPatchMR.OID)
            strFLName = "FCMRCP" & CStr(pFPatchMR.OID)
            pVarArray = New VarArray
            pVarArray.Add(pFCPatchMR)
            pVarArray.Add(strFLName)
            pVarArray.Add(strQuery)
            oGP.Execute("MakeFeatureLayer_management", pVarArray, trackCancel)
            strMsg = "Make a copy of functional patch: " & pFCPatchMR.AliasName & "(Where=" & strQuery & ")->" & strFNPatchMR

            ShowMsgGP(messages, strMsg, debugLevel:=debugLevel)
            dt = DateTime.Now.Ticks
            If (debugLevel And 4) = 4 Then
                oGP.AddOutputsToMap = True
            End If
            pVarArray = New VarArray
            pVarArray.Add(strFLName)
            pVarArray.Add(strFNPatchMR)
            oGP.Execute("CopyFeatures_management", pVarArray, Nothing)

            pFCPatchSub = ApConfigGP.TryToOpenFeatureClassFromString(strFNPatchMR, pGPUtilities)

            ' Compares the average value per connection point with the minimum volume. For
            ' example, ValueSum 900 with 2 points and a minimum of 500 gives 0.9, which takes the
            ' Thiessen or single-point branch; ValueSum 1200 gives 1.2, which takes the geometry
            ' branch. A patch with no connection points always takes the geometry branch.
            If pFPatchMR.lConnPoints.Count >= 1 Then
                bGo = (pFPatchMR.ValueSum / (dMinPatchVolume * pFPatchMR.lConnPoints.Count)) < 1
            Else
                bGo = False
            End If

            If bGo Then

                ' A single point takes the whole patch, exactly as in the first phase of
                ' GenerateUnitPatches_ORG.
                If pFPatchMR.lConnPoints.Count = 1 Then
                    pFPatchRec = pFPatchMR.lConnPoints(0)
                    pFPatchRec.ValueSum = pFPatchMR.ValueSum
                    pFPatchRec.IsDone = True
                    pFPatchRec.pPoly = pFPatchMR.pPoly

                    ' The unit patch row is copied only when the related point is done. Errors are
                    ' reported at level 15 and do not fail the call.
                    If pFPatchRec.RelatedPoint.IsDone Then
                        Try
                            Dim pgeoTemp As IPolygon = pFPatchRec.pPoly
                            With CType(pFPatchMR.pPoly, ITopologicalOperator)
                                .Simplify()
                                Dim pgeoNew As IPolygon = .Union(pgeoTemp)
                            End With

                            Dim pFeaM As IFeature = pFCPatchMR.GetFeature(pFPatchMR.OID)
                            Dim pFeaU As IFeature = ApConfig.CopyRow2Table(pFCUnitPatch, pFeaM)
                            If Not pFeaU Is Nothing Then
                                nFieldIndex = pFeaU.Fields.FindField("FEATUREID")
                                If nFieldIndex >= 0 Then
                                    pFeaU.Value(nFieldIndex) = pFPatchMR.ZoneID
                                    pFeaU.Store()
                                End If
                            End If

                        Catch ex As Exception
                            ShowMsgGP(messages, ex.ToString(), debugLevel:=15)
                        End Try
                    End If

                Else
                    'process patch with thiessen polygon

                    nResult = ProcessUnitPatchWithThiessen(pFPatchMR, pFCPatchSub, pFCConnPnt, _
                          pRLFitGrid, pFCUnitPatch, dMinPatchVolume, dCellSize, dMeanValue, _
                           trackCancel, messages, debugLevel)

                End If

            Else
                dt = DateTime.Now.Ticks
                ' The geometry routine receives the ring count, default radius and loop limit that
                ' bound how far a unit patch may grow.
                nResult = ProcessUnitPatchWithGeometry(pFPatchMR, pFCPatchSub, pFCConnPnt, _
                        pRLFitGrid, pFCUnitPatch, dMinPatchVolume, dCellSize, dMeanValue, nRings, nDefaultR, _
                         nMaxLoops, trackCancel, messages, debugLevel)

                ShowMsgGP(messages, "Done ProcessUnitPatchWithGeometry: dt=" + GetDSMsg(dt), debugLevel:=debugLevel)

            End If

        Catch ex As Exception
            ' Exceptions are reported at the caller's debug level and logged, and -1041 is
            ' returned in place of any earlier result.
            ShowMsgGP(messages, "ProcessUnitPatch: -1041 " & ex.ToString, debugLevel:=debugLevel)
            Write2Log("ProcessUnitPatch: -1041 " & ex.ToString)
            nResult = -1041

        Finally

            ' Restores the settings saved at the start, even when the call was cancelled or
            ' failed.
            If Not oGP Is Nothing Then
                With oGP
                    'set the flag so tool results can be added to the map
                    .AddOutputsToMap = baddoutputstomap

                    'Set the overwrite flag 
                    .OverwriteOutput = boverwriteoutput

                    ' The saved snap raster is written back only if one was read at the start; the
                    ' Extent value read earlier is not written back.
                    If (strsnapraster <> "") Then
                        .SetEnvironmentValue("SnapRaster", strsnapraster)
                    End If
                End With
            End If

        End Try

        Return nResult

    End Function

End Class
