' Two shared geoprocessing routines on ArcHydroOp. SnapPointBatch walks the features of the
' "BatchPoint" layer (the selection or the whole layer) and calls DoSnapPoint once per point with
' a per-point snap flag and distance. DEMReconditioningGP builds an "AgreeDEM" from the "RawDEM"
' layer by chaining Spatial Analyst and management tools through one IGeoProcessor. Streams are
' lowered sharply on their own cells and smoothly across a buffer around them, and the result is
' written to the AgreeDEM layer's path. Intermediate rasters live in a temp raster workspace under
' fixed names, and later steps read them by those names, so the tool calls must run in the order
' shown.
Imports System.Diagnostics
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesRaster
Imports System.Drawing
Imports ESRI.ArcGIS.Geometry
Imports System.IO
Imports System.Windows.Forms


Partial Public Class ArcHydroOp


#Region "SEGMENT 4.1: Snap Point batch"

    'REVISION 11.27.2012
    Public Shared Function SnapPointBatch(ByVal apLayers As ApLayers, ByVal dSnapDist As Double, ByVal debug As Integer, _
        ByRef trackcancel As ITrackCancel, ByRef messages As IGPMessages, ByRef exMessage As String) As String

        ' Start tick for the timing message written when debug bit 1 of ProgDebugLevel is set.
        Dim lTicks As Long = DateTime.Now.Ticks
        ' Declared outside the Try so the Finally block can release the COM cursor on every exit
        ' path, including exceptions.
        Dim pFCursor As IFeatureCursor = Nothing

        Try
            Dim sMsg As String
            Dim iNumFeaturesProcessed As Integer = 0
            ' Passed unchanged to every DoSnapPoint call.
            Dim iDebugLevel As Integer = debug


            Dim gpu As IGPUtilities2 = New GPUtilitiesClass
            
            ' The batch points come from the layer tagged "BatchPoint". Their field indexes are
            ' refreshed against its feature class before being read below.
            Dim apLayer As ApLayer = apLayers.GetApLayerByTagName("BatchPoint")
            Dim pFLayer As IFeatureLayer = CType(apLayer.pLayer, IFeatureLayer)
            Dim pBatchFC As IFeatureClass = pFLayer.FeatureClass
            Dim setExtent As IGeoDataset = pBatchFC


            apLayer.Fields.UpdateFieldsIndex(pBatchFC)

            'Get index for the fields 
            Dim HydroIdField As ApField = apLayer.Fields.GetApFieldByTagName("HYDROID")
            Dim BatchDoneField As ApField = apLayer.Fields.GetApFieldByTagName("BATCHDONE")
            Dim SnapOnField As ApField = apLayer.Fields.GetApFieldByTagName("SNAPON") 'does not exist in the database

            ' An index of -1 marks a field the feature class lacks. The loop checks this so
            ' missing HYDROID or SNAPON fields fall back to defaults instead of failing.
            Dim HydroIdIndx As Integer = HydroIdField.index
            Dim BatchDoneIndx As Integer = BatchDoneField.index
            Dim SnapOnIndx As Integer = SnapOnField.index


            Dim pStrmFLayer As IFeatureLayer = CType(apLayers.GetApLayerByTagName _
                                                     ("SnapPoint").pLayer, IFeatureLayer)
            ' Count of existing SnapPoint features, taken once before any snapping and passed to
            ' every DoSnapPoint call, so each call receives the same starting count.
            Dim lSnapPointCount As Integer = pStrmFLayer.FeatureClass.FeatureCount(Nothing)

            Dim pFeatSel As ISelectionSet = Nothing
            Dim bUseSelSet As Boolean = False
            Dim iNumFeatsInLayer As Long = 0
            'Returns "" or Exption message from called function.
            Dim errExpMsg As String = GDBHelper.GetLayerSelection(pFLayer, pFCursor, iNumFeatsInLayer, exMessage, pFeatSel, bUseSelSet)
            If errExpMsg <> "" Then
                exMessage = "Could not get the selection set for " + apLayer.Name + ",Operation cancelled!"
                ' On this early return, exMessage is left non-empty, so callers can tell it from a
                ' normal result.
                Return exMessage
            End If
            Dim iCount As Integer = 0
            Dim iTotalfeatures = CInt(iNumFeatsInLayer)

            Dim pStepProg As IStepProgressor = Nothing
            ' Converting trackcancel to IStepProgressor queries the COM interface. If the object
            ' does not support it, the exception is swallowed and progress display is skipped,
            ' while trackcancel is still passed on for cancel checks.
            Try
                If Not trackcancel Is Nothing Then
                    pStepProg = trackcancel
                End If
            Catch ex As Exception

            End Try
            ' The progress bar is only configured for more than one feature. With a single point,
            ' pStepProg may still be set, so the per-point Message and Step calls still run, just
            ' without this range setup.
            If iTotalfeatures > 1 Then
                If Not pStepProg Is Nothing Then
                    pStepProg.MinRange = 0
                    pStepProg.MaxRange = iTotalfeatures
                    pStepProg.StepValue = 1
                    pStepProg.Message = "Snapping points..."
                    pStepProg.Position = 0
                    pStepProg.Show()
                End If
            End If

            Dim pBatchPointFeat As IFeature = pFCursor.NextFeature

            ' iCount is 1-based for the "Snapping point n of m" text, while iNumFeaturesProcessed
            ' counts completed calls.
            iCount = 1
            If Not messages Is Nothing Then
                If (ApConfigBasic.ProgDebugLevel And 1) = 1 Then
                    sMsg = "Done. Preparation for pointbypoint delineation. ddt=" + ApConfigBasic.GetDSMsg(lTicks, -1, 10000000, "0.00", "s")
                    messages.AddMessage(sMsg)
                    lTicks = DateTime.Now.Ticks
                End If
            End If

            ' One temp workspace is resolved here and shared by every DoSnapPoint call in the
            ' loop.
            Dim tempWorkspace As String = RasterHelper.GetTempRasterWorkspace("")

            'Loop start'loop thru all the features and start function which does the snapping procedure for one point

            While Not pBatchPointFeat Is Nothing
                'Status bar handling
                If Not pStepProg Is Nothing Then
                    pStepProg.Message = "Snapping point " + CStr(iCount) + " of " + CStr(iTotalfeatures) + "."
                End If
                Dim dsnapdist_tmp As Double = 0.0

                ' -1 is passed when the HYDROID field is missing or null for this feature.
                Dim hydroID_tmp As Integer = -1
                Dim batchpointpoint As IPoint = CType(pBatchPointFeat.ShapeCopy, IPoint)
                If HydroIdIndx > -1 Then
                    If Not IsDBNull(pBatchPointFeat.Value(HydroIdIndx)) Then
                        hydroID_tmp = CInt(pBatchPointFeat.Value(HydroIdIndx))
                    End If
                End If

                ' Snap decision: snap with dSnapDist when SNAPON is absent from the class, null,
                ' or numerically equal to 1. Any other value, such as 0 or a non-numeric text,
                ' leaves bSnap 0 and distance 0.0. Example: SNAPON = 0 gives bSnap 0 and
                ' dsnapdist_tmp 0.
                Dim bSnap As Integer = 0

                If SnapOnIndx > -1 Then
                    If Not IsDBNull(pBatchPointFeat.Value(SnapOnIndx)) Then
                        If IsNumeric(pBatchPointFeat.Value(SnapOnIndx)) Then
                            If CDbl(pBatchPointFeat.Value(SnapOnIndx)) = 1 Then
                                dsnapdist_tmp = dSnapDist
                                bSnap = 1
                            End If
                        End If
                    Else
                        bSnap = 1
                        dsnapdist_tmp = dSnapDist
                    End If
                Else
                    bSnap = 1
                    dsnapdist_tmp = dSnapDist
                End If

                ' Cleared before each call so a message left by the previous point is not reported
                ' again for this one.
                exMessage = ""

                ArcHydroOp.DoSnapPoint(batchpointpoint, apLayers, hydroID_tmp, bSnap, dsnapdist_tmp, _
                                        0, iDebugLevel, trackcancel, messages, exMessage, tempWorkspace, lSnapPointCount)

                ' A per-point error is only logged. The loop carries on with the next feature.
                If exMessage <> "" Then
                    If Not messages Is Nothing Then
                        messages.AddMessage(exMessage)
                    End If
                End If

                iNumFeaturesProcessed += 1
                iCount += 1

                If Not pStepProg Is Nothing Then pStepProg.Step()

                pBatchPointFeat = pFCursor.NextFeature

            End While

            ' On success exMessage is emptied, and the return value is the summary count text.
            If Not pStepProg Is Nothing Then pStepProg.Hide()
            exMessage = ""
            sMsg = CStr(iNumFeaturesProcessed) + " point(s) processed."

            Return sMsg
        Catch ex As Exception
            ' On an exception the message is returned and also left in exMessage, which is how
            ' callers distinguish it from the count text.
            exMessage = ex.Message
            Return exMessage
        Finally
            If Not pFCursor Is Nothing Then
                ' The cursor is a COM object. Releasing it here frees its hold on the feature
                ' class rather than waiting for garbage collection.
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If
            

        End Try
        
    End Function

#End Region

#Region "SEGMENT 4.4: DEM Reconditioning using Geoprocessor"

    Public Shared Function DEMReconditioningGP(ByVal apLayers As ApLayers, ByVal numCellsBuff As Double, ByVal sharpDrop As Double, ByVal smoothDrop As Double, ByVal raiseNegative As Boolean, _
                            Optional ByVal bUsingStreamGridInput As Boolean = False, Optional ByRef trackcancel As ITrackCancel = Nothing, _
                            Optional ByRef messages As IGPMessages = Nothing, Optional ByRef exMessage As String = "") As IRasterDataset
        ' These hold the caller's geoprocessor settings, read before any change. The Finally block
        ' puts them back whether the run succeeds or fails.
        Dim gp As IGeoProcessor = Nothing
        Dim bOutputsAddResult As Boolean
        Dim bOverwriteOutput As Boolean
        Dim snapGrid As String = Nothing
        Dim extent As String = Nothing
        Dim bPositiveGrid As Boolean = False
        Dim shiftVal As Double

        Try
            Dim apUtils As New ApUtilsGen()
            Dim gpt As New GPUtilitiesClass
            Dim tempworkspace As String = RasterHelper.GetTempRasterWorkspace("")
            ' Int truncates toward negative infinity, so fractional drops are reduced to whole
            ' units. Example: 10.7 becomes 10.
            smoothDrop = Int(smoothDrop)
            sharpDrop = Int(sharpDrop)

            Dim demLayer As ApLayer = apLayers.GetApLayerByTagName("RawDEM")
            Dim demGeoDataset As IGeoDataset = CType(demLayer.pLayer, IRasterLayer).Raster
            Dim rawDemPath As String = demLayer.FullDataPathFC
            Dim agreePath As ApLayer = apLayers.GetApLayerByTagName("AgreeDEM")
            Dim bIsDemInt As Boolean = CType(demGeoDataset, IRasterProps).IsInteger

            gp = New GeoProcessorClass
            ' Saved values of AddOutputsToMap, OverwriteOutput, SnapRaster and Extent. Outputs are
            ' then kept off the map, and the fixed temp names can be overwritten on repeated runs.
            bOutputsAddResult = gp.AddOutputsToMap
            bOverwriteOutput = gp.OverwriteOutput
            snapGrid = CStr(gp.GetEnvironmentValue("SnapRaster"))
            extent = CStr(gp.GetEnvironmentValue("Extent"))

            gp.AddOutputsToMap = False
            gp.OverwriteOutput = True
            Dim sExtent As String
            ' DEM extent as "xmin ymin xmax ymax". It is applied only around the first Euclidean
            ' allocation and reset before the sharp-drop step.
            sExtent = demGeoDataset.Extent.XMin & " " & demGeoDataset.Extent.YMin & " " & demGeoDataset.Extent.XMax & " " & demGeoDataset.Extent.YMax

            ' Snapping every output to the raw DEM keeps all intermediate grids cell-aligned, so
            ' the cell-by-cell arithmetic below lines up.
            gp.SetEnvironmentValue("SnapRaster", demLayer.FullDataPathFC)

            Dim meanCellSize As Double = RasterHelper.GetMeanCellSize(CType(demGeoDataset, IRaster), exMessage)
            ' Buffer radius in map units, half a cell short of numCellsBuff cells. Example: 5
            ' cells of 30 gives 5*30 - 15 = 135.
            Dim bufWidth As Double = numCellsBuff * meanCellSize - (meanCellSize / 2)

            Dim minVal As Double = RasterHelper.GetRasterStatistics(CType(demGeoDataset, IRaster), exMessage).Minimum

            Dim iesArr As IVariantArray
            ' When the DEM minimum is zero or below, the whole DEM is raised so that it is above
            ' zero even after both drops are subtracted. The same shiftVal is subtracted at the
            ' end. Example: minimum -3, smoothDrop 10, sharpDrop 100 gives minVal 4 and shiftVal
            ' 114.
            If minVal <= 0 Then
                bPositiveGrid = True
                minVal = Math.Abs(minVal) + 1
                shiftVal = smoothDrop + sharpDrop + minVal

                iesArr = New VarArrayClass
                iesArr.Add(demLayer.FullDataPathFC)
                iesArr.Add(shiftVal)
                iesArr.Add(tempworkspace & "rawDEMGeo")
                gp.Execute("Plus_sa", iesArr, trackcancel)
                ' From here on rawDemPath points at the raised copy, so every later use of the DEM
                ' elevation is in shifted units.
                rawDemPath = tempworkspace & "rawDEMGeo"
            End If

            '1st STEP: Burn in the agree streams to the raw dem

            Dim iesArr1 As IVariantArray
            Dim agreeStream As ApLayer
            Dim agreeStreamFC As IFeatureClass
            Dim agreeStremPath As String
            ' Stream cells come either from rasterizing the "AgreeStream" polylines or directly
            ' from the "StreamLink" grid.
            If Not bUsingStreamGridInput Then
                agreeStream = apLayers.GetApLayerByTagName("AgreeStream")
                agreeStreamFC = CType(agreeStream.pLayer, IFeatureLayer).FeatureClass

                agreeStremPath = tempworkspace + "AgreeStrGeo"
                iesArr1 = New VarArrayClass
                iesArr1.Add(agreeStream.FullDataPathFC)
                ' The OID field supplies the cell values. The sixth argument, the DEM path,
                ' supplies the output cell size.
                iesArr1.Add(agreeStreamFC.OIDFieldName)
                iesArr1.Add(agreeStremPath)
                iesArr1.Add("")
                iesArr1.Add("")
                iesArr1.Add(demLayer.FullDataPathFC)
                gp.Execute("PolylineToRaster_conversion", iesArr1, trackcancel)
            Else
                agreeStream = apLayers.GetApLayerByTagName("StreamLink")
                agreeStremPath = agreeStream.FullDataPathFC
            End If

            ' Con keeps the (possibly shifted) DEM elevation on stream cells. With no false value
            ' given, all other cells become NoData in AgreeStrDEM.
            iesArr1 = New VarArrayClass
            iesArr1.Add(agreeStremPath)
            iesArr1.Add(rawDemPath)
            iesArr1.Add(tempworkspace & "AgreeStrDEM")
            iesArr1.Add("")
            iesArr1.Add("")
            gp.Execute("Con_sa", iesArr1, trackcancel)


            '2nd STEP: Determine sharp and moderate distance grids
            Try
                ' The rasterized streams are only deleted when this run created them. Delete
                ' failures are ignored because the grid is no longer needed.
                If Not bUsingStreamGridInput Then
                    iesArr = New VarArrayClass
                    iesArr.Add(tempworkspace & "AgreeStrGeo")
                    gp.Execute("Delete_management", iesArr, trackcancel)
                End If

            Catch
            End Try

            If Not messages Is Nothing Then
                messages.AddMessage("Computing smooth drop/raise grid ..")
            End If

            ' smoothGeo is the stream-cell elevation lowered by smoothDrop. It is the target
            ' surface at the stream for the smooth zone.
            iesArr = New VarArrayClass
            iesArr.Add(tempworkspace & "AgreeStrDEM")
            iesArr.Add(smoothDrop)
            iesArr.Add(tempworkspace & "smoothGeo")
            gp.Execute("Minus_sa", iesArr, trackcancel)

            '3rd STEP: Characterize the sharp drop zone (for burning the streamlines)
            If Not messages Is Nothing Then
                messages.AddMessage("Computing vector distance and allocation grids...")
            End If

            Dim smoothGeo As String = tempworkspace & "smoothGeo"
            ' A floating DEM gives a floating smoothGeo. It is truncated to integer before it is
            ' used as the allocation source below.
            If Not bIsDemInt Then
                iesArr = New VarArrayClass
                iesArr.Add(tempworkspace & "smoothGeo")
                iesArr.Add(tempworkspace & "smoothGeoInt")
                gp.Execute("Int_sa", iesArr, trackcancel)
                smoothGeo = tempworkspace & "smoothGeoInt"
            End If

            Try
                iesArr = New VarArrayClass
                iesArr.Add(tempworkspace & "AgreeStrDEM")
                gp.Execute("Delete_management", iesArr, trackcancel)
            Catch ex As Exception

            End Try

            ' The DEM extent is set so the allocation covers the whole DEM area around the
            ' streams.
            gp.SetEnvironmentValue("Extent", sExtent)

            'Create the Euc. Dist. raster and the Euc. Alloc. grids using the 
            iesArr = New VarArrayClass
            ' Allocation from the lowered stream cells, limited to bufWidth. vecEucAlloGeo gets
            ' the nearest stream's lowered elevation and vecEucDistGeo the distance to it. Cells
            ' beyond the buffer are NoData in both.
            iesArr.Add(smoothGeo)
            iesArr.Add(tempworkspace + "vecEucAlloGeo")
            iesArr.Add(bufWidth)
            iesArr.Add("")  'default cell size value
            iesArr.Add("") 'default out direction raster term.
            iesArr.Add("") 'default out back direction raster term.
            iesArr.Add(tempworkspace + "vecEucDistGeo")
            gp.Execute("EucAllocation_sa", iesArr, trackcancel)

            '4th STEP: Data outside buffer zone

            If Not messages Is Nothing Then
                messages.AddMessage("Computing elevation grid outside of the buffer ..")
            End If

            'IsNull will only give 1 and 0 values in its output
            iesArr = New VarArrayClass
            ' NoData in the distance grid marks cells outside the buffer. IsNull turns this into 1
            ' outside and 0 inside.
            iesArr.Add(tempworkspace & "vecEucDistGeo")
            iesArr.Add(tempworkspace & "NullBuffGeo")
            gp.Execute("IsNull_sa", iesArr, trackcancel)

            'Call the con function to copy the original DEM file to the buffer locations.
            iesArr = New VarArrayClass
            ' The DEM elevation is kept only outside the buffer. Buffer cells become NoData and
            ' act as the gap to be filled.
            iesArr.Add(tempworkspace + "NullBuffGeo")
            iesArr.Add(rawDemPath)
            iesArr.Add(tempworkspace + "bufferElevGeo")
            iesArr.Add("")
            iesArr.Add("")
            gp.Execute("Con_sa", iesArr, trackcancel)

            Dim bufferElevGeo As String = tempworkspace & "bufferelevgeo"
            ' For a floating DEM the outside elevations are truncated to integer before being used
            ' as allocation sources.
            If Not bIsDemInt Then
                iesArr = New VarArrayClass
                iesArr.Add(tempworkspace + "bufferelevgeo")
                iesArr.Add(tempworkspace + "bufferelevint")
                gp.Execute("Int_sa", iesArr, trackcancel)
                bufferElevGeo = tempworkspace & "bufferelevint"
            End If

            '5th STEP: Create hidden vector grids in buffer
            If Not messages Is Nothing Then
                messages.AddMessage("Computing buffer distance and allocation grids ..")
            End If

            ' With no distance limit, every buffer cell gets the nearest outside-buffer elevation
            ' (bufEucAlloGeo) and its distance to the buffer edge (bufEucDistGeo).
            iesArr = New VarArrayClass
            iesArr.Add(bufferElevGeo)
            iesArr.Add(tempworkspace + "bufEucAlloGeo")
            iesArr.Add("")  'default cell size value
            iesArr.Add("") 'default out direction raster term.
            iesArr.Add("") 'default out back direction raster term.
            iesArr.Add("")
            iesArr.Add(tempworkspace + "bufEucDistGeo")
            gp.Execute("EucAllocation_sa", iesArr, trackcancel)

            '6th STEP

            iesArr = New VarArrayClass
            iesArr.Add(tempworkspace + "bufEucAlloGeo")
            iesArr.Add(tempworkspace + "vecEucAlloGeo")
            iesArr.Add(tempworkspace + "bufMinVecAllo")
            gp.Execute("Minus_sa", iesArr, trackcancel)

            iesArr = New VarArrayClass
            iesArr.Add(tempworkspace + "bufEucDistGeo")
            iesArr.Add(tempworkspace + "vecEucDistGeo")
            iesArr.Add(tempworkspace + "bufPlVecDist")
            gp.Execute("Plus_sa", iesArr, trackcancel)

            iesArr = New VarArrayClass
            iesArr.Add(tempworkspace + "bufMinVecAllo")
            iesArr.Add(tempworkspace + "bufPlVecDist")
            iesArr.Add(tempworkspace + "bufDivideGeo")
            gp.Execute("Divide_sa", iesArr, trackcancel)
            iesArr = New VarArrayClass
            iesArr.Add(tempworkspace + "bufDivideGeo")
            iesArr.Add(tempworkspace + "vecEucDistGeo")
            iesArr.Add(tempworkspace + "bufTimesGeo")
            gp.Execute("Times_sa", iesArr, trackcancel)

            iesArr = New VarArrayClass
            iesArr.Add(tempworkspace + "vecEucAlloGeo")
            iesArr.Add(tempworkspace + "bufTimesGeo")
            iesArr.Add(tempworkspace + "smoothModGeo")
            gp.Execute("Plus_sa", iesArr, trackcancel)

            Dim smoothModGeo As String = tempworkspace & "smoothModGeo"
            ' For an integer DEM the ramp is truncated back to integer, which can flatten steps
            ' when the buffer is wide relative to the drop.
            If bIsDemInt Then
                iesArr = New VarArrayClass
                iesArr.Add(tempworkspace + "smoothModGeo")
                iesArr.Add(tempworkspace + "smoothModInt")
                gp.Execute("Int_sa", iesArr, trackcancel)
                smoothModGeo = tempworkspace & "smoothModInt"
                If Not messages Is Nothing Then
                    messages.AddMessage("The AgreeDEM will be generated as integer")
                    messages.AddMessage("You may lose some of the smoothening depending upon the buffer/drop ratio!")
                End If
            End If

            '7th Step

            If Not messages Is Nothing Then
                messages.AddMessage("Computing sharp drop/raise grid ..")
            End If

            ' The caller's original extent is restored before the sharp-drop grid and the mosaic.
            gp.SetEnvironmentValue("Extent", extent)

            'Following command will create a Minus.
            iesArr = New VarArrayClass
            ' sharpModGeo lowers the already smooth-lowered stream cells by sharpDrop as well.
            ' Stream cells end up smoothDrop + sharpDrop below the DEM.
            iesArr.Add(smoothGeo)
            iesArr.Add(sharpDrop)
            iesArr.Add(tempworkspace + "sharpModGeo")
            gp.Execute("Minus_sa", iesArr, trackcancel)

            iesArr = New VarArrayClass
            ' Both grids are mosaicked into bufferelevgeo, which already holds the DEM outside the
            ' buffer. With "LAST", sharpModGeo wins where it overlaps the smooth ramp, so stream
            ' cells get the sharp value, buffer cells the ramp, and outside cells keep the DEM.
            iesArr.Add(smoothModGeo + ";" + tempworkspace + "sharpModGeo")
            iesArr.Add(tempworkspace + "bufferelevgeo")
            iesArr.Add("LAST")
            gp.Execute("Mosaic_management", iesArr, trackcancel)

            Dim agreeDEMfilePath As String = tempworkspace & "bufferelevgeo"
            ' This undoes the earlier positive shift. Example: with shiftVal 114, a mosaic cell of
            ' 120 returns to 6.
            If bPositiveGrid = True Then
                iesArr = New VarArrayClass
                iesArr.Add(tempworkspace & "bufferelevgeo")
                iesArr.Add(shiftVal)
                iesArr.Add(tempworkspace + "agreeDEMGeo1")
                agreeDEMfilePath = tempworkspace & "AgreeDEMGeo1"
                gp.Execute("Minus_sa", iesArr, trackcancel)
            End If

            If raiseNegative = True Then
                iesArr = New VarArrayClass
                iesArr.Add(agreeDEMfilePath)
                iesArr.Add("MINIMUM")
                Dim strMinCellSize As String
                Dim GPResults As IGeoProcessorResult
                ' The MINIMUM property comes back as text from the tool result. A non-numeric
                ' answer is treated as 0 with a warning, so no raise is applied.
                GPResults = CType(gp.Execute("GetRasterProperties_management", iesArr, trackcancel), IGeoProcessorResult)
                strMinCellSize = GPResults.GetOutput(0).GetAsText
                If IsNumeric(strMinCellSize) Then
                    minVal = CDbl(strMinCellSize)
                Else
                    minVal = 0
                    If Not messages Is Nothing Then
                        messages.AddWarning("minvalue not found.")
                    End If
                End If

                If minVal < 0 Then
                    'in cases of fairly flat terrain, the dem segments may be negative
                    minVal = Math.Abs(Int(minVal) - 10)
                    If Not messages Is Nothing Then
                        messages.AddMessage("Raising agree grid to eliminate negative values ..")
                    End If
                    iesArr = New VarArrayClass
                    iesArr.Add(agreeDEMfilePath)
                    iesArr.Add(minVal)
                    iesArr.Add(tempworkspace + "AgreeDEMGeo2")
                    agreeDEMfilePath = tempworkspace & "AgreeDEMGeo2"
                    gp.Execute("Plus_sa", iesArr, trackcancel)
                    If Not messages Is Nothing Then
                        messages.AddMessage("The Agree DEM was raised " + CStr((minVal + 10)) + " vertical units.")
                        messages.AddMessage("Remember to use the original DEM for parameter extraction!")
                    End If
                End If
            End If

            ' Con uses the original DEM as its condition. The agree value is written where the DEM
            ' cell is nonzero, and DEM NoData cells stay NoData, clipping the result to the DEM
            ' footprint at the AgreeDEM layer's path.
            iesArr = New VarArrayClass
            iesArr.Add(demLayer.FullDataPathFC)
            iesArr.Add(agreeDEMfilePath)
            iesArr.Add(agreePath.FullDataPathFC)
            gp.Execute("Con_sa", iesArr, trackcancel)
            ' The new raster is reopened from disk and returned as a dataset.
            Return CType(RasterHelper.OpenGridDataset(agreePath.FullDataPath, agreePath.Name, exMessage), IRasterDataset)

        Catch ex As Exception
            ' The full exception text goes to exMessage. Because the function then ends without a
            ' Return, it yields Nothing.
            exMessage = ex.ToString
        Finally

            ' The saved geoprocessor settings are restored even after an error.
            If gp Is Nothing = False Then
                gp.AddOutputsToMap = bOutputsAddResult
                gp.OverwriteOutput = bOverwriteOutput
                gp.SetEnvironmentValue("Extent", extent)
                gp.SetEnvironmentValue("SnapRaster", snapGrid)
            End If

        End Try
    End Function

#End Region


End Class
