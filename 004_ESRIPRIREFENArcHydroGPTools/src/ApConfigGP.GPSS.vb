' Processes one multi-unit patch: clips a fit-grid raster to the patch's envelope and converts the
' clipped cells to a point feature class in the scratch workspace. The points then go to
' ProcessUnitPatchWithGeometryWK once or several times, in an order set by the patch's connection
' points. Points whose related point is missing or done get SingleUnitWithVolume passes first.
' Then, in the several-point case, points whose related point is not done get SingleUnitWithRadius
' passes. A closing MultipleUnits pass follows once lConnPoints is cleared. Geoprocessor settings
' changed here are saved first and put back in Finally.
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.GISXDE.ArcGISCommun
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.PRIREFEN.GISXDE
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.GeoAnalyst

Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.ADF

Partial Public Class ApConfigGPSS
    Inherits ApConfigGP
#Region "TOOL Load Watershed Data "
#Region "Feature level function"
#Region "Unit patch related"


    ''' <summary>
    ''' The patch is passed ByRef because its lConnPoints list is set to Nothing before the closing
    ''' MultipleUnits pass. The same point class, patch order counter and limits go to every worker
    ''' call.
    ''' </summary>
    Public Shared Function ProcessUnitPatchWithGeometry(ByRef pFPatchMR As ApFPatch, _
                                                        ByVal pFCPatchMR As IFeatureClass, _
                                                        ByVal pFCConnPnt As IFeatureClass, _
                                                        ByVal pRLFitGrid As IRasterLayer, _
                                                        ByVal pFCUnitPatch As IFeatureClass, _
                                                        ByVal dMinPatchVolume As Double, _
                                                        ByVal dCellSize As Double, _
                                                        ByVal dMeanValue As Double, _
                                                        ByVal nRings As Integer, _
                                                        Optional ByVal nDefaultR As Integer = 1, _
                                                        Optional ByVal nMaxLoops As Integer = 250, _
                                                        Optional ByRef trackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel = Nothing, _
                                                        Optional ByRef messages As IGPMessages = Nothing, Optional ByVal debugLevel As Integer = 0) As Integer
        Dim nFCount As Integer = 0


        Dim pGP As IGeoProcessor = Nothing
        ' These four values hold the geoprocessor settings as found, so Finally can restore them
        ' even if a tool call throws.
        Dim bOverWrite As Boolean
        Dim bAddToMap As Boolean
        Dim sPreSnapRaster As String = Nothing
        Dim sPreMask As String = Nothing
        Dim i As Integer

        ' %scratchworkspace% is the geoprocessing inline variable for the scratch workspace.
        ' Adding the patch OID keeps each patch's outputs apart, and OverwriteOutput lets a rerun
        ' replace them.
        Dim sRasterFilePath As String = "%scratchworkspace%\"
        Dim sRasterPoint As String = sRasterFilePath & "RastPnt_" & CStr(pFPatchMR.OID)

        Try
            ' Cancellation is checked only once, before any tool runs. A cancelled call returns
            ' nFCount, which is still 0.
            If Not trackCancel Is Nothing Then
                If Not trackCancel.Continue Then
                    Return nFCount
                End If
            End If

            Dim pGPUtil As IGPUtilities2 = New GPUtilitiesClass

            pGP = New GeoProcessor
            Dim pVarArr As IVariantArray = New VarArray

            bOverWrite = pGP.OverwriteOutput
            bAddToMap = pGP.AddOutputsToMap
            sPreSnapRaster = pGP.GetEnvironmentValue("SnapRaster")
            sPreMask = pGP.GetEnvironmentValue("Mask")
            pGP.AddOutputsToMap = False
            pGP.OverwriteOutput = True

            ' This tests bit value 4 of debugLevel. For example, debugLevel 5 (binary 101) adds
            ' tool outputs to the map, while 3 (binary 011) does not.
            If ((debugLevel And 4) = 4) Then
                pGP.AddOutputsToMap = True
            End If

            Dim pFDatasetPatchMR As IFeatureDataset = pFCPatchMR.FeatureDataset
            Dim pWps As IWorkspace = CType(pFCPatchMR, IDataset).Workspace
            Dim sFDSName As String = ""

            ' When the class sits in a feature dataset, its name is put into the path, giving
            ' workspace\dataset\class. A standalone class gives workspace\class.
            If Not (pFDatasetPatchMR Is Nothing) Then
                sFDSName = pFDatasetPatchMR.Name + "\"
            End If

            'Create Raster for each unit patch
            Dim sFCPath As String = (pWps).PathName + "\" + sFDSName + CType(pFCPatchMR, IDataset).Name
            Dim pEnvelope As IEnvelope = pFPatchMR.pPoly.Envelope
            ' Clip_management takes its rectangle as "xmin ymin xmax ymax" separated by spaces,
            ' taken here from this patch's envelope.
            Dim sExtent As String = pEnvelope.XMin & " " & pEnvelope.YMin & " " & pEnvelope.XMax & " " & pEnvelope.YMax
            Dim sFitGridClipRaster As String = sRasterFilePath & "RASTERFIT" & CStr(pFPatchMR.OID)

            ' The mask and the clipping template point to the whole patch feature class, not this
            ' one feature. The extent is what limits the output to this patch's area.
            pGP.SetEnvironmentValue("Mask", sFCPath)

            'clip get value of fit grid in each unit patch FC
            pVarArr = New VarArray
            pVarArr.Add(pRLFitGrid)
            pVarArr.Add(sExtent)
            pVarArr.Add(sFitGridClipRaster)
            pVarArr.Add(sFCPath)
            ' -255 is passed as the NoData value for cells outside the clipping geometry.
            pVarArr.Add("-255")
            pVarArr.Add("ClippingGeometry")
            pGP.Execute("Clip_management", pVarArr, Nothing)

            'convert raster as point
            pVarArr = New VarArray
            pVarArr.Add(sFitGridClipRaster)
            pVarArr.Add(sRasterPoint)
            ' The raster's value field is taken as the field copied onto each output point.
            pVarArr.Add("value")
            pVarArr.Add(sFCPath)
            pGP.Execute("RasterToPoint_conversion", pVarArr, Nothing)

            Dim pFCPointUnitPath As IFeatureClass = ApConfigGP.TryToOpenFeatureClassFromString(sRasterPoint, pGPUtil)

            Dim nPatchOrder As Integer = 0
            ' The number of connection points picks the branch. When it is zero, the worker gets
            ' no point, the MultipleUnits type and a True flag.
            Dim nConnectPointCount As Integer = pFPatchMR.lConnPoints.Count


            If nConnectPointCount = 0 Then
                ProcessUnitPatchWithGeometryWK(pFPatchMR, pFCPointUnitPath, pFCUnitPatch, dMinPatchVolume, dCellSize, dMeanValue, nPatchOrder, nMaxLoops, nRings, Nothing, PatchProcessingType.MultipleUnits, True, nDefaultR, trackCancel, messages, debugLevel)
            ElseIf nConnectPointCount = 1 Then
                Dim pConnPoint As ApFPatch.ApConnPoint = pFPatchMR.lConnPoints.Item(0)
                ' A connection point with no related point is handled like the zero-point case.
                If pConnPoint.RelatedPoint Is Nothing Then
                    ProcessUnitPatchWithGeometryWK(pFPatchMR, pFCPointUnitPath, pFCUnitPatch, dMinPatchVolume, dCellSize, dMeanValue, nPatchOrder, nMaxLoops, nRings, Nothing, PatchProcessingType.MultipleUnits, True, nDefaultR, trackCancel, messages, debugLevel)
                Else
                    ' A done related point first gets a volume pass for that point. The list is
                    ' then cleared so the closing pass runs with no connection points, as in the
                    ' zero-point case.
                    If pConnPoint.RelatedPoint.IsDone = True Then
                        ProcessUnitPatchWithGeometryWK(pFPatchMR, pFCPointUnitPath, pFCUnitPatch, dMinPatchVolume, dCellSize, dMeanValue, nPatchOrder, nMaxLoops, nRings, pConnPoint, PatchProcessingType.SingleUnitWithVolume, False, nDefaultR, trackCancel, messages, debugLevel)
                        pFPatchMR.lConnPoints = Nothing
                        ProcessUnitPatchWithGeometryWK(pFPatchMR, pFCPointUnitPath, pFCUnitPatch, dMinPatchVolume, dCellSize, dMeanValue, nPatchOrder, nMaxLoops, nRings, Nothing, PatchProcessingType.MultipleUnits, True, nDefaultR, trackCancel, messages, debugLevel)
                    Else
                        ' If the related point is not done, a single MultipleUnits call is made
                        ' with the point attached. lConnPoints is left in place and no second pass
                        ' runs.
                        ProcessUnitPatchWithGeometryWK(pFPatchMR, pFCPointUnitPath, pFCUnitPatch, dMinPatchVolume, dCellSize, dMeanValue, nPatchOrder, nMaxLoops, nRings, pConnPoint, PatchProcessingType.MultipleUnits, False, nDefaultR, trackCancel, messages, debugLevel)
                    End If
                End If
            ElseIf nConnectPointCount > 1 Then
                Dim listDonePoints As New List(Of ApFPatch.ApConnPoint)
                Dim listNotDonePoints As New List(Of ApFPatch.ApConnPoint)
                ' Points with no related point join the done list, so they get the volume pass
                ' like points whose related point is done.
                For Each p As ApFPatch.ApConnPoint In pFPatchMR.lConnPoints
                    If p.RelatedPoint Is Nothing Then
                        listDonePoints.Add(p)
                    Else
                        If p.RelatedPoint.IsDone = True Then
                            listDonePoints.Add(p)
                        Else
                            listNotDonePoints.Add(p)
                        End If
                    End If
                Next
                ' Example: point A has no related point, B's related point is done and C's is not.
                ' Then A and B get volume passes, C gets a radius pass, and the closing
                ' MultipleUnits pass follows.
                If listNotDonePoints.Count = 0 Then
                    'all  point are done process like before
                    For i = 0 To listDonePoints.Count - 1
                        Dim pConnPoint As ApFPatch.ApConnPoint
                        pConnPoint = listDonePoints.Item(i)
                        ProcessUnitPatchWithGeometryWK(pFPatchMR, pFCPointUnitPath, pFCUnitPatch, dMinPatchVolume, dCellSize, dMeanValue, nPatchOrder, nMaxLoops, nRings, pConnPoint, PatchProcessingType.SingleUnitWithVolume, False, nDefaultR, trackCancel, messages, debugLevel)
                    Next
                    pFPatchMR.lConnPoints = Nothing
                    ProcessUnitPatchWithGeometryWK(pFPatchMR, pFCPointUnitPath, pFCUnitPatch, dMinPatchVolume, dCellSize, dMeanValue, nPatchOrder, nMaxLoops, nRings, Nothing, PatchProcessingType.MultipleUnits, True, nDefaultR, trackCancel, messages, debugLevel)
                Else
                    Dim i1 As Integer
                    If listDonePoints.Count > 0 Then
                        Dim nLast1 As Integer = listDonePoints.Count - 1
                        For i = 0 To nLast1
                            Dim pConnPoint As ApFPatch.ApConnPoint
                            pConnPoint = listDonePoints.Item(i)
                            ProcessUnitPatchWithGeometryWK(pFPatchMR, pFCPointUnitPath, pFCUnitPatch, dMinPatchVolume, dCellSize, dMeanValue, nPatchOrder, nMaxLoops, nRings, pConnPoint, PatchProcessingType.SingleUnitWithVolume, False, nDefaultR, trackCancel, messages, debugLevel)
                        Next
                    End If
                    ' Radius passes run only after every done point's volume pass, and only in the
                    ' case where at least one point is not done.
                    Dim nLast As Integer = listNotDonePoints.Count - 1
                    For i1 = 0 To nLast
                        Dim pConnPoint As ApFPatch.ApConnPoint
                        pConnPoint = listNotDonePoints.Item(i1)
                        ProcessUnitPatchWithGeometryWK(pFPatchMR, pFCPointUnitPath, pFCUnitPatch, dMinPatchVolume, dCellSize, dMeanValue, nPatchOrder, nMaxLoops, nRings, pConnPoint, PatchProcessingType.SingleUnitWithRadius, False, nDefaultR, trackCancel, messages, debugLevel)
                    Next
                    ' This clearing happens after all single-unit passes, because those passes are
                    ' given their points one by one from the local lists.
                    pFPatchMR.lConnPoints = Nothing
                    ProcessUnitPatchWithGeometryWK(pFPatchMR, pFCPointUnitPath, pFCUnitPatch, dMinPatchVolume, dCellSize, dMeanValue, nPatchOrder, nMaxLoops, nRings, Nothing, PatchProcessingType.MultipleUnits, True, nDefaultR, trackCancel, messages, debugLevel)
                End If
            End If
        Catch ex As Exception
            ' Errors are reported through messages with code -1163 and are not rethrown. The
            ' caller then gets nFCount, still 0, and the settings are restored in Finally.
            ApConfig.ShowMsgGP(messages, "ProcessUnitPatchWithGeometry: -1163, " + ex.Message, False, False, , 15)
        Finally
            If Not pGP Is Nothing Then
                pGP.AddOutputsToMap = bAddToMap
                pGP.OverwriteOutput = bOverWrite
                ' SnapRaster is restored only when a non-empty value was read. Mask is always
                ' written back, which removes the mask set by this method.
                If sPreSnapRaster <> "" Then
                    pGP.SetEnvironmentValue("SnapRaster", sPreSnapRaster)
                End If
                pGP.SetEnvironmentValue("Mask", sPreMask)
            End If
            ' A forced collection and finalizer wait free the geoprocessor and COM objects made
            ' for this patch before the next one is processed.
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try
        Return nFCount
    End Function
#End Region

#End Region
#End Region
End Class
