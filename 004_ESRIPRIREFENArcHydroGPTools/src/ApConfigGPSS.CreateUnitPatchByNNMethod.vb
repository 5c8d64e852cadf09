' Builds unit patches from functional patches. It computes a per-feature raster sum for the
' multi-ring patch class and writes it into ValueSum and IsValid fields. It then walks every
' selected functional patch, or every patch when none is selected. For each one it gathers the
' intersecting multi-ring features and connection points into an ApFPatch and passes that to
' GenerateUnitPatches. The layer-manager overload only resolves the layers by tag and delegates to
' the explicit overload, which saves the geoprocessor's environment settings first and restores
' them in its Finally block. Two shared helpers give a table's full path and a running area along
' a polyline.
Imports ESRI.PRIREFEN.WshpTools
Imports ESRI.PRIREFEN.ApFramework

Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem

Partial Public Class ApConfigGPSS
    Inherits ApConfigGP

    ''' <summary>
    ''' Builds a full path as workspace path, then the feature dataset name if there is one,
    ''' then the name. For a feature class the dataset name is used, not the alias name.
    ''' Any failure returns an empty string instead of raising.
    ''' </summary>
    Public Shared Function GetFCFullPath(ByVal pTable As ITable) As String
        Try
            Dim pDS As IDataset = pTable
            Dim pName As String = pDS.Name
            Dim pPath As String = pDS.Workspace.PathName
            ' Guarantees exactly one trailing backslash before the name is appended, so a
            ' workspace path with or without one yields the same separator.
            pPath = IIf(pPath.EndsWith("\"), pPath, pPath & "\")
            If TypeOf pTable Is IFeatureClass Then
                Dim pFC As IFeatureClass = pTable
                ' A feature class is named through its IDataset name, so a differing alias never
                ' ends up in the path.
                pName = CType(pFC, IDataset).Name
                Dim pFD As IFeatureDataset = pFC.FeatureDataset
                If Not pFD Is Nothing Then
                    Dim p As String = pFD.Name
                    ' The feature dataset sits between workspace and class, so workspace W,
                    ' dataset D and class C give W\D\C.
                    pPath &= p & "\"
                End If
            End If
            Return pPath & pName
        Catch ex As Exception
            ' Any exception, such as a table without a workspace, yields an empty string, so
            ' callers must test for "" rather than catch.
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Computes accumulated area, also known as Advanced Shoelace Formula. 
    ''' </summary>
    ''' <param name="pPolyline">Polyline geometry</param>
    ''' <param name="bAreaUnder">IF True, uses Under Area Shoelace Formula, otherwise uses Over Area Shoelace Formula (Default, False)</param>
    ''' <param name="dMaxY">If specified, used as a reference line for area computation (Default, Double.MinValue)</param>
    ''' <returns>A list of double values at each vertices</returns>
    ''' <remarks>Starting value is 0.0.</remarks>
    Public Shared Function GetAreaUpToPoint(ByRef pPolyline As IPolyline, _
    Optional ByVal bAreaUnder As Boolean = False, _
    Optional ByVal dMaxY As Double = Double.MinValue) As List(Of Double)
        Dim lArea As List(Of Double)
        Dim i, j As Integer
        Dim pPoint1 As IPoint
        Dim pPoint0 As IPoint
        Dim pPC As IPointCollection
        Dim d, dTotal, da As Double
        j = 0
        Try
            ' A geometry that is not a point collection throws here, before lArea exists, so the
            ' function then returns Nothing.
            pPC = pPolyline
            ' j is the last vertex index; with one vertex the later loop never runs and the result
            ' is the single 0.
            j = pPC.PointCount - 1

            lArea = New List(Of Double)
            ' With zero vertices this read throws after lArea was created, so an empty list is
            ' returned.
            pPoint1 = pPC.Point(0)
            ' With the default Double.MinValue this always holds, and dMaxY becomes the highest
            ' vertex Y. A caller value above the first vertex is kept even if later vertices rise
            ' above it.
            If pPoint1.Y > dMaxY Then
                For i = 0 To j
                    pPoint1 = pPC.Point(i)
                    If pPoint1.Y > dMaxY Then
                        dMaxY = pPoint1.Y
                    End If
                Next i
            End If

            ' dTotal is still 0, so the first entry is the zero starting value for vertex 0.
            lArea.Add(dTotal)

            For i = 1 To j
                pPoint1 = pPC.Point(i)
                pPoint0 = pPC.Point(i - 1)
                ' The absolute X step makes each strip width positive whichever way the line runs.
                d = Math.Abs(pPoint1.X - pPoint0.X)
                ' Each step adds a trapezoid between the segment and the reference line y=dMaxY.
                ' With dMaxY=10 and vertices (0,4),(2,6): d=2 and da=|10-6+10-4|*2/2=10.
                If Not bAreaUnder Then
                    'if dMaxY is provided, use the fix value 
                    da = (Math.Abs(dMaxY - pPoint1.Y + dMaxY - pPoint0.Y)) * d / 2
                Else
                    ' The under-area trapezoid is measured against y=0. The same vertices give
                    ' |6+4|*2/2=10.
                    da = Math.Abs(pPoint1.Y + pPoint0.Y) * d / 2
                End If
                dTotal += da
                ' Entry i holds the area from vertex 0 up to vertex i, so the list has one value
                ' per vertex.
                lArea.Add(dTotal)
            Next i
        Catch ex As Exception
        End Try
        ' An exception inside the loop is swallowed, and the partial list built so far is
        ' returned.
        Return lArea
    End Function
    ''' <summary>
    ''' Create Unit patches
    ''' </summary>
    ''' <param name="cApLayers">LayerManager object to connect inputs and create output layer. 
    ''' It uses layer named LN_FUNCTIONALPATCH_MR, LN_FUNCTIONALPATCH, LN_FITGRID, LN_CONNECTIONPOINT_PATCH, and LN_EFMUnitPATCH</param>
    ''' <param name="dMinPatchVolume">Minimum patch volume. Any patch has a volume less than dMinPatchVolume will be considered as an invalid patch.</param>
    ''' <param name="nRings">Maximum number of multiple rings.</param>
    ''' <param name="nBuffR">Buffer radius for searching for adjascent layers.</param>
    ''' <param name="nMaxLoops">Maximum number of loops to generates candidate connection points.</param>
    ''' <param name="trackCancel">Trackcancel object.</param>
    ''' <param name="messages">Messages object.</param>
    ''' <param name="debugLevel">Debug level.</param>
    ''' <returns>An unit patch layer.</returns>
    Public Shared Function CreateUnitPatchByNNMethodR(ByVal cApLayers As ApFramework.ApLayers, _
    ByVal dMinPatchVolume As Double, _
    Optional ByVal nRings As Integer = 50, _
    Optional ByVal nBuffR As Integer = 1, _
    Optional ByVal nMaxLoops As Integer = 250, _
    Optional ByRef trackCancel As ITrackCancel = Nothing, _
    Optional ByRef messages As IGPMessages = Nothing, _
    Optional ByVal debugLevel As Integer = 0) As IFeatureLayer
        Try
            Dim pApLayer As ApFramework.ApLayer
            Dim pFLayerPatchMR As IFeatureLayer
            ' Clearing the multi-ring selection makes the later geoprocessing tools, which honor
            ' layer selections, process every multi-ring feature.
            pFLayerPatchMR = cApLayers.GetApLayerByTagName(LN_FUNCTIONALPATCHMR).pLayer
            CType(pFLayerPatchMR, IFeatureSelection).Clear()
            Dim pFLayerPatch As IFeatureLayer
            pFLayerPatch = cApLayers.GetApLayerByTagName(LN_FUNCTIONALPATCH).pLayer
            Dim pFLayerConnPoints As IFeatureLayer
            pFLayerConnPoints = cApLayers.GetApLayerByTagName(LN_CONNECTIONPOINT_PATCH).pLayer

            Dim pRLayerFitgrid As IRasterLayer
            pRLayerFitgrid = cApLayers.GetApLayerByTagName(LN_FITGRID).pLayer

            pApLayer = cApLayers.GetApLayerByTagName(LN_EFMUnitPATCH)

            ' nMaxLoops is always passed explicitly, so this overload's default of 250 applies
            ' rather than the other overload's 600.
            CreateUnitPatchByNNMethodR = CreateUnitPatchByNNMethodR(pFLayerPatch, pFLayerPatchMR, pFLayerConnPoints, _
            pRLayerFitgrid, pApLayer, dMinPatchVolume, _
            nRings, nBuffR, nMaxLoops, trackCancel, messages, debugLevel)

        Catch ex As Exception
            ' Errors are only reported at level 15, and the function then returns Nothing.
            ApConfig.ShowMsgGP(messages, "CreateUnitPatchByNNMethodR:" & ex.ToString, False, False, Nothing, 15)
        End Try
    End Function
    ''' <summary>
    ''' Create Unit patches
    ''' </summary>
    ''' <param name="pFLPatchMR">A feature layer representing Functional Patch multiple rings</param>
    ''' <param name="dMinPatchVolume">Minimum patch volume. Any patch has a volume less than dMinPatchVolume will be considered as an invalid patch.</param>
    ''' <param name="nRings">Maximum number of multiple rings.</param>
    ''' <param name="nBuffR">Buffer radius for searching for adjascent layers.</param>
    ''' <param name="nMaxLoops">Maximum number of loops to generates candidate connection points.</param>
    ''' <param name="trackCancel">Trackcancel object.</param>
    ''' <param name="messages">Messages object.</param>
    ''' <param name="debugLevel">Debug level.</param>
    ''' <returns>An unit patch layer.</returns>
    Public Shared Function CreateUnitPatchByNNMethodR(ByVal pFLPatch As IFeatureLayer, ByVal pFLPatchMR As IFeatureLayer, _
    ByVal pFLConnPoints As IFeatureLayer, ByVal pRLFitGrid As IRasterLayer, _
    ByVal pApLayerUnitPatch As ApFramework.ApLayer, _
    ByVal dMinPatchVolume As Double, _
    Optional ByVal nRings As Integer = 50, _
    Optional ByVal nBuffR As Integer = 1, _
    Optional ByVal nMaxLoops As Integer = 600, _
    Optional ByRef trackCancel As ITrackCancel = Nothing, _
    Optional ByRef messages As IGPMessages = Nothing, _
    Optional ByVal debugLevel As Integer = 0) As IFeatureLayer

        Dim pFCPatch As IFeatureClass
        Dim pFPatch As IFeature
        Dim pFCUnitPatch As IFeatureClass
        Dim pFeatures As ISelectionSet
        Dim pPoly As IPolygon
        Dim pFCPatchMR As IFeatureClass
        Dim dt As IDataset
        Dim nFeatureCount As Integer
        Dim pVA As IVariantArray
        Dim pGPUtilities As IGPUtilities2
        Dim pGP As IGeoProcessor
        ' Ticks are timestamps for the timing messages; GetDSMsg divides by 10000000 ticks per
        ' second to report seconds.
        Dim tResult As Long = Now.Ticks
        Dim sMsg As String
        Dim pFLayerUnitPatch As IFeatureLayer
        Dim pSRFPatchMR As ISpatialFilter
        Dim pFPatchMR As IFeature
        Dim pFPContained As IFeature
        Dim pCConnPoint As ApFPatch.ApConnPoint
        Dim pCPatchMR As ApFPatch
        Dim pCContainedPatch As ApFPatch
        Dim pFCursorPatch As IFeatureCursor
        Dim pFCursorRelatedPatchMR As IFeatureCursor
        Dim pFCursorCPsPatch As IFeatureCursor
        Dim pTableRb As ITable
        Dim bOverwriteOutput, bAddOutputsToMap As Boolean
        Dim sSnapRaster, sInTable, sZoneTbl As String
        Dim sValueField, sVolumeField As String
        Dim sVolumeCode As String
        Dim sSumField As String = "SUM"
        Dim sZoneTblPath As String = ""
        ' The zone table is named after the multi-ring layer, and that name is reused later to
        ' qualify the joined SUM field.
        sZoneTbl = pFLPatchMR.Name & "_ZoneTbl"

        ' The Python helper floor-divides a value by the minimum volume. For val 250 and level 100
        ' it returns 2; for val 80 it returns 0. A zero therefore marks a patch below the minimum,
        ' and anything else marks one at or above it.
        sVolumeCode = "def IsOK(val, level):"
        sVolumeCode &= vbCrLf & Space(4) & "return (val // level)"
        Try

            pGPUtilities = New GPUtilitiesClass
            pGP = New GeoProcessor

            pVA = New VarArray

            ' The caller's OverwriteOutput, AddOutputsToMap and SnapRaster values are captured so
            ' the Finally block can put them back.
            bOverwriteOutput = pGP.OverwriteOutput
            bAddOutputsToMap = pGP.AddOutputsToMap
            sSnapRaster = pGP.GetEnvironmentValue("SnapRaster")
            pGP.AddOutputsToMap = False
            pGP.OverwriteOutput = True
            ' Snapping to the fit grid keeps the zonal statistics aligned with its cells.
            pGP.SetEnvironmentValue("SnapRaster", pRLFitGrid.Name)
            Dim pRaster As IRaster
            pRaster = pRLFitGrid.Raster

            Dim pFCPaths As IFeatureClass

            Dim sTargetLocation As String = IIf(pApLayerUnitPatch.TargetLocation.EndsWith("\"), pApLayerUnitPatch.TargetLocation, pApLayerUnitPatch.TargetLocation & "\")
            Dim sUnitPatchPath As String = IIf(pApLayerUnitPatch.FullDataPath.EndsWith("\"), pApLayerUnitPatch.FullDataPath, pApLayerUnitPatch.FullDataPath & "\")

            pFCPaths = pFLConnPoints.FeatureClass

            pFCPatchMR = pFLPatchMR.FeatureClass

            dt = pFCPatchMR
            Dim pWS As IWorkspace = dt.Workspace

            Dim pSR As ISpatialReference
            pSR = CType(pFCPatchMR, IGeoDataset).SpatialReference

            pFLayerUnitPatch = pApLayerUnitPatch.pLayer

            pFCUnitPatch = pFLayerUnitPatch.FeatureClass
            ' Existing unit patches are cleared before regeneration. A failure here
            ' stops the run.
            CType(pFCUnitPatch, ITable).DeleteSearchedRows(Nothing)

            ' The output layer takes the feature class alias as its displayed name.
            pFLayerUnitPatch.Name = pFCUnitPatch.AliasName

            sValueField = pRLFitGrid.Name

            ' The zone table is written into the unit patch layer's target location, whose path
            ' was normalized to end in a backslash.
            sInTable = sTargetLocation & sZoneTbl

            pVA = New VarArray
            ' Zones are the multi-ring features keyed by their OID, values come from the fit grid,
            ' "DATA" ignores NoData cells, and "ALL" requests every statistic, including the sum.
            pVA.Add(pFLPatchMR.Name)
            pVA.Add(pFCPatchMR.OIDFieldName)
            pVA.Add(sValueField)
            pVA.Add(sInTable)
            pVA.Add("DATA")
            pVA.Add("ALL")

            pGP.OverwriteOutput = True
            pGP.AddOutputsToMap = False
            pGP.Execute("ZonalStatisticsAsTable_sa", pVA, Nothing)

            sMsg = "Computing Volume on " & _
            pFLPatchMR.Name & " layer using " & pRLFitGrid.Name & ". Result table: " & sInTable & " . dt=" & _
            ApConfigBasic.GetDSMsg(tResult, -1, 10000000, "0.00", "s")

            ApConfig.ShowMsgGP(messages, sMsg, True, False, Nothing, debugLevel)
            tResult = Now.Ticks
            ' The table is reopened from its path so it can be inspected and joined.
            pTableRb = ApConfigGP.TryToOpenTableFromString(sInTable, pGPUtilities)

            ' Some table formats name the sum column SUM_ instead of SUM. The fallback switches to
            ' SUM_ without checking that it exists.
            If pTableRb.Fields.FindField(sSumField) < 0 Then
                sSumField = "SUM_"
            End If
            '' BUT MAYBE THE FIELD IS NAMED SUM_
            ApConfig.JoinTableToLayer(pFLPatchMR, _
            pTableRb, pFCPatchMR.OIDFieldName, pFCPatchMR.OIDFieldName + "_1", Nothing)

            ' After the join, fields are qualified by the joined table name. A layer named MR
            ' therefore reads "!MR_ZoneTbl.SUM!".
            sValueField = "!" & sZoneTbl & "." & sSumField & "!"
            ' The target field must also be qualified, here by the multi-ring class dataset
            ' name.
            sVolumeField = CType(pFCPatchMR, IDataset).Name & ".ValueSum"

            ' ComputeVolume
            ' ComputeVolume
            pVA = New VarArray
            pVA.Add(pFLPatchMR.Name)
            pVA.Add(sVolumeField)
            pVA.Add(sValueField)
            pVA.Add("PYTHON")

            ' This copies each zone's raster sum into the multi-ring ValueSum field through the
            ' join.
            pGP.Execute("CalculateField_management", pVA, Nothing)

            sMsg = "Computing Volume on " & _
            pFLPatchMR.Name & " layer using " & pRLFitGrid.Name & ". Result table: " & sInTable & " . dt=" & _
            ApConfigBasic.GetDSMsg(tResult, -1, 10000000, "0.00", "s")

            ApConfig.ShowMsgGP(messages, sMsg, False, False, Nothing, debugLevel)
            tResult = Now.Ticks

            ' The IsValid calculation reads the ValueSum just written, so it must run after the
            ' previous calculation.
            sValueField = sVolumeField
            sVolumeField = CType(pFCPatchMR, IDataset).Name & ".IsValid"
            pVA = New VarArray
            pVA.Add(pFLPatchMR.Name)
            pVA.Add(sVolumeField)
            ' The invariant culture keeps a dot as the decimal separator, so 1500.5 reaches Python
            ' as 1500.5 and never as 1500,5.
            pVA.Add("IsOK(!" & sValueField & "!," & dMinPatchVolume.ToString(System.Globalization.CultureInfo.InvariantCulture) & ")")
            pVA.Add("Python")
            pVA.Add(sVolumeCode)

            pGP.Execute("CalculateField_management", pVA, Nothing)

            sMsg = "IsValid field values are calculated. " & _
            "dt=" & ApConfigBasic.GetDSMsg(tResult, -1, 10000000, "0.00", "s")

            ApConfig.ShowMsgGP(messages, sMsg, False, False, Nothing, debugLevel)
            tResult = Now.Ticks

            Try
                dt = pTableRb
                pVA = New VarArray
                pVA.Add(pFLPatchMR.Name)
                pVA.Add(dt.Name)
                ' The join is removed before the table is deleted, so the layer no longer refers
                ' to the table when it goes.
                pGP.Execute("RemoveJoin_Management", pVA, Nothing)
                If dt.CanDelete Then
                    dt.Delete()
                End If
                sMsg = "RemoveJoin_Management(" & pFLPatchMR.Name & "," & dt.Name & ") . dt=" & ApConfigBasic.GetDSMsg(tResult, -1, 10000000, "0.00", "s")
                ApConfig.ShowMsgGP(messages, sMsg, False, False, Nothing, debugLevel)
                tResult = Now.Ticks
            Catch ex As Exception
                ' A failure while cleaning up the join is only logged, and the patch loop still
                ' runs.
                ApConfig.ShowMsgGP(messages, "CreateUnitPatchByNNMethod: -555 " & ex.ToString, False, False, Nothing, 15)
            End Try

            pFeatures = CType(pFLPatch, IFeatureSelection).SelectionSet
            nFeatureCount = pFeatures.Count
            ' A non-empty selection limits the run to the selected patches; otherwise every
            ' feature in the class is processed and counted.
            If nFeatureCount > 0 Then
                pFeatures.Search(Nothing, False, pFCursorPatch)
            Else
                nFeatureCount = pFLPatch.FeatureClass.FeatureCount(Nothing)
                pFCursorPatch = pFLPatch.FeatureClass.Search(Nothing, False)
            End If

            Dim nSearched As Integer = 1
            pFPatch = pFCursorPatch.NextFeature()
            While Not pFPatch Is Nothing

                ' The progress message goes to no message object at level 3.
                ApConfig.ShowMsgGP(Nothing, "Processing " & nSearched & " of " & nFeatureCount & " feautres on " & pFLPatch.Name, False, True, Nothing, 3)

                ' ShapeCopy gives the loop its own geometry to use as the spatial filter for both
                ' searches.
                pPoly = pFPatch.ShapeCopy

                ' The ApFPatch accumulates everything known about this patch until it is disposed
                ' at the end of the iteration.
                pCPatchMR = New ApFPatch(pFPatch, dMinPatchVolume)
                pCPatchMR.OID = pFPatch.OID
                Dim bMRFailed As Boolean = False
                Try

                    'Find patches with associated MRs

                    pSRFPatchMR = New SpatialFilterClass
                    pSRFPatchMR.GeometryField = pFCPatchMR.ShapeFieldName
                    pSRFPatchMR.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                    pSRFPatchMR.Geometry = pPoly

                    ' This finds every multi-ring feature whose shape intersects the functional
                    ' patch.
                    pFCursorRelatedPatchMR = pFCPatchMR.Search(pSRFPatchMR, False)
                    pFPatchMR = pFCursorRelatedPatchMR.NextFeature

                    While Not pFPatchMR Is Nothing
                        Dim pPolyMR As IPolygon
                        pPolyMR = pFPatchMR.ShapeCopy

                        ' Each multi-ring feature is wrapped with the parent's ZoneID, and its
                        ' ValueSum and ValidCount are added to the parent's totals.
                        pCContainedPatch = New ApFPatch(pFPatchMR, pCPatchMR.ZoneID, dMinPatchVolume)
                        pCPatchMR.ValueSum += pCContainedPatch.ValueSum
                        pCPatchMR.ValidCount += pCContainedPatch.ValidCount
                        pCPatchMR.lPatches.Add(pCContainedPatch)
                        pFPatchMR = pFCursorRelatedPatchMR.NextFeature
                    End While
                Catch ex As Exception
                    ' An error ends this patch's collection early; the patch is then not
                    ' passed to unit generation.
                    bMRFailed = True
                    sMsg = "CreateUnitPatchByNNMethod: -585 " & ex.ToString
                    ApConfig.ShowMsgGP(messages, sMsg, False, False, Nothing, 15)
                Finally
                    ' Releasing the cursor after every patch avoids holding one COM cursor per
                    ' patch. Setting it to Nothing stops the outer Finally from releasing it a
                    ' second time.
                    If pFCursorRelatedPatchMR IsNot Nothing Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCursorRelatedPatchMR)
                        pFCursorRelatedPatchMR = Nothing
                    End If
                End Try

                'add connection points
                Try
                    pSRFPatchMR = New SpatialFilterClass
                    ' Connection points are found the same way, by intersection with the patch
                    ' geometry.
                    pSRFPatchMR.GeometryField = pFCPaths.ShapeFieldName
                    pSRFPatchMR.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                    pSRFPatchMR.Geometry = pPoly

                    pFCursorCPsPatch = pFCPaths.Search(pSRFPatchMR, False)
                    pFPContained = pFCursorCPsPatch.NextFeature

                    While Not pFPContained Is Nothing
                        pCConnPoint = New ApFPatch.ApConnPoint(pFPContained)

                        pCPatchMR.lConnPoints.Add(pCConnPoint)

                        pFPContained = pFCursorCPsPatch.NextFeature
                    End While

                Catch ex As Exception
                    ' A failure collecting connection points is logged but leaves bMRFailed
                    ' unchanged, so the patch can still go on to unit generation.
                    sMsg = "CreateUnitPatchByNNMethod: -3427 " & ex.ToString
                    ApConfig.ShowMsgGP(messages, sMsg, False, False, Nothing, 15)
                Finally
                    If pFCursorCPsPatch IsNot Nothing Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCursorCPsPatch)
                        pFCursorCPsPatch = Nothing
                    End If
                End Try
                ' These three updates run after both lists are filled, in this order, for every
                ' patch, including ones whose multi-ring collection failed.
                pCPatchMR.UpdateRelatedPatchIDs()
                pCPatchMR.UpdateRelatedPoint()
                pCPatchMR.UpdateSubPatchRelatedPoints()

                ' Only patches with a complete multi-ring collection reach GenerateUnitPatches,
                ' which writes into the already-cleared unit patch class.
                If Not bMRFailed Then
                    GenerateUnitPatches(pCPatchMR, pFCPatchMR, pFCPaths, pRLFitGrid, pFCUnitPatch, dMinPatchVolume, nRings, nBuffR, nMaxLoops, trackCancel, messages, debugLevel)
                End If
                ' Disposal happens whether or not units were generated for the patch.
                pCPatchMR.Dispose()
                nSearched += 1
                pFPatch = pFCursorPatch.NextFeature
            End While

        Catch ex As Exception
            ' A fatal error is shown as a geoprocessing warning when a message object exists, and
            ' as a message box otherwise.
            If Not messages Is Nothing Then
                messages.AddWarning("CreateUnitPatchByNNMethodR: " & ex.ToString)
            Else
                MsgBox("CreateUnitPatchByNNMethodR: " & ex.ToString)
            End If
        Finally

            If Not pFCursorCPsPatch Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCursorCPsPatch)
                pFCursorCPsPatch = Nothing

            End If

            If Not pFCursorPatch Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCursorPatch)
                pFCursorCPsPatch = Nothing
            End If

            If Not pFCursorRelatedPatchMR Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCursorRelatedPatchMR)

                pFCursorRelatedPatchMR = Nothing
            End If

            ' Restoring the saved settings keeps this run's overwrite, add-to-map and snap changes
            ' from leaking into later tools that share the geoprocessor.
            If Not pGP Is Nothing Then
                pGP.AddOutputsToMap = bAddOutputsToMap
                pGP.OverwriteOutput = bOverwriteOutput
                pGP.SetEnvironmentValue("SnapRaster", sSnapRaster)
            End If
            ' A forced collection and finalizer wait lets COM objects from the loop, such as
            ' features and geometries, be released promptly.
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()
        End Try
        ' The layer is returned even after a caught error. It is Nothing only if the failure
        ' happened before the layer was obtained from pApLayerUnitPatch.
        Return pFLayerUnitPatch
    End Function

End Class
