' Burns a stream feature class into a flow direction grid and returns the adjusted grid. Each
' stream line is sampled into cell-centred points held in a Hashtable keyed by HydroID. The sample
' points are passed through CleanUp90Degress and then CreateEditPointsAndLines, which build
' drainage lines. Arc Hydro geoprocessing tools then assign HydroIDs and node topology to those
' lines. AdjustFlowDirectionUnderEditPoints writes the adjusted grid and fills a point class that
' is rasterized into the StreamLink grid. Errors are reported through exMessage and the GP
' messages, and scratch data sits in a temporary file geodatabase that is deleted at the end
' unless debugging is on.
Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto

Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.GeoAnalyst

Imports ESRI.PRIREFEN.ApFramework
Imports System.Windows.Forms
Imports System.IO

Partial Public Class ArcHydroOp


    ''' <summary>
    ''' Returns the raster opened from the "FdrStrAdj" layer on success and Nothing on any failure
    ''' or cancel. stepsize is given in cells and is multiplied by the mean cell size before use.
    ''' </summary>
    Public Shared Function FlowDirectionWithStreams(ByVal apLayers As ApLayers, ByVal stepsize As Double, ByVal startElevation As Double, _
                                       ByRef trackcancel As ITrackCancel, _
                                       ByRef messages As IGPMessages, _
                         ByRef exMessage As String) As IRasterDataset


        ' Start time in ticks; GetDSMsg turns it into elapsed seconds using 10,000,000 ticks per
        ' second, the length of a .NET tick.
        Dim dtick As Long = DateTime.Now.Ticks
        Dim pFCursor As IFeatureCursor = Nothing
        Dim pRaEnv As IRasterAnalysisEnvironment = Nothing
        Dim pEditPointsFC, pHydroPointFC As IFeatureClass
        Dim pFCursor2 As IFeatureCursor = Nothing
        Dim pFD As IRasterDataset
        Dim pQueryFilter As IQueryFilter = Nothing
        Dim pStepPro As IStepProgressor = Nothing
        Dim pTmpWS As IWorkspace = Nothing
        Dim bTmpWSFromSession As Boolean = Nothing
        Dim pSpatialRef As ISpatialReference = Nothing
        Dim gdb As New GDBHelper
        Try
            ' Layers are found by tag name: "FlowDirGrid" is the source grid and "FdrStrAdj" names
            ' the output grid.
            Dim rasLyr As IRasterLayer = apLayers.GetApLayerByTagName("FlowDirGrid").pLayer
            Dim rasGDS As IGeoDataset = rasLyr.Raster
            Dim apFDLayerFA As ApLayer = apLayers.GetApLayerByTagName("FdrStrAdj")

            Dim pStreamLayer As ApLayer = apLayers.GetApLayerByTagName("Stream")
            Dim pStreamFC As IFeatureClass = CType(pStreamLayer.pLayer, IFeatureLayer).FeatureClass
            Dim pStreamGDS As IGeoDataset = pStreamFC
            ' Field indexes are refreshed against the current feature class before any .index
            ' value is read, so the cached positions match this table.
            pStreamLayer.Fields.UpdateFieldsIndex(pStreamFC)
            Dim apficHydroID As ApField = pStreamLayer.Fields.GetApFieldByTagName("HYDROID")
            Dim pfindexStreamHYDROID As Long = apficHydroID.index

            Dim pDrainageLineLayer As ApLayer = apLayers.GetApLayerByTagName("DrainageLine")
            Dim pFDLFC As IFeatureClass = CType(pDrainageLineLayer.pLayer, IFeatureLayer).FeatureClass
            pDrainageLineLayer.Fields.UpdateFieldsIndex(pFDLFC)

            Dim pfindexFDLHydroID As Long = pDrainageLineLayer.Fields.GetApFieldByTagName("HYDROID").index
            Dim pfindexFDKFEATID As Long = pDrainageLineLayer.Fields.GetApFieldByTagName("FEATUREID").index

            Dim pStreamLinkLayer As ApLayer = apLayers.GetApLayerByTagName("StreamLink")

            ' The extent's Xmin and Ymax are the grid origin that CheckSameCell uses to work out
            ' which cell a point falls in.
            Dim raseXmin, raseYmin, raseXmax, raseYmax, CellSize As Double

            rasGDS.Extent.QueryCoords(raseXmin, raseYmin, raseXmax, raseYmax)
            Dim rRasterProps As IRasterProps = rasGDS
            CellSize = RasterHelper.GetMeanCellSize(rasGDS, exMessage)
            ' Converts the step to map units; for example, 0.5 cells on a 30 m grid gives a 15 m
            ' step.
            stepsize = stepsize * CellSize

            ' HydroID becomes the dictionary key for each line, so null values are rejected before
            ' any scratch data is created.
            pQueryFilter = New QueryFilterClass
            pQueryFilter.WhereClause = apficHydroID.Name & " Is Null"
            Dim fcount As Integer = pStreamFC.FeatureCount(pQueryFilter)
            If fcount > 0 Then
                exMessage = "Null value found for HydroID in " & pStreamLayer.Name
                Return Nothing
            End If

            Dim dicStreamLine As New Hashtable
            Dim pStreamFeature As IFeature
            ' Non-recycling cursor, so each feature returned is a separate object.
            pFCursor = pStreamFC.Search(Nothing, False)
            pStreamFeature = pFCursor.NextFeature()
            Dim nStr As Integer = pStreamFC.FeatureCount(Nothing)

            If Not messages Is Nothing Then
                messages.AddMessage("Interpolating elevation and creating edit points. dt=" & ApConfigBasic.GetDSMsg(dtick, -1, 10000000, "0.00", "s"))
            End If
            Dim gpUtilsGen As New ApUtilsGen
            ' If trackcancel cannot be cast to IStepProgressor, the error is swallowed and
            ' progress display stays off while cancel checks still work.
            If Not trackcancel Is Nothing Then
                Try
                    pStepPro = trackcancel
                Catch ex As Exception

                End Try
            End If
            If Not pStepPro Is Nothing Then
                pStepPro.MinRange = 0
                ' The range is twice the line count, but this loop steps once per line, so the bar
                ' ends about halfway.
                pStepPro.MaxRange = nStr * 2
                pStepPro.StepValue = 1
                pStepPro.Message = "Interpolating elevation and creating edit points"
                pStepPro.Position = 0
                pStepPro.Show()
            End If
            pSpatialRef = pStreamGDS.SpatialReference
            Dim tmpPath As String = RasterHelper.GetTempRasterWorkspace("")
            ' Scratch file geodatabase "AHTemp.gdb" in the temporary raster workspace; it holds
            ' the EditPoints and HydroRiverPoints classes.
            pTmpWS = gpUtilsGen.Try2OpenOrCreateFileGDB(tmpPath, "AHTemp.gdb", 0, bTmpWSFromSession, Nothing, True)

            ' Point class with a FEATUREID long field; CreateEditPointsAndLines receives it later.
            pEditPointsFC = GDBHelper.CreateFeatureClassGP(pTmpWS.PathName, "EditPoints", esriGeometryType.esriGeometryPoint, exMessage, "", "DISABLED", "DISABLED", pSpatialRef, False)
            GDBHelper.AddFieldToObjectClass(pTmpWS.PathName & "\EditPoints", "FEATUREID", "LONG", exMessage, False)
            Dim nProcessedStr As Long
            nProcessedStr = 0
            Do Until pStreamFeature Is Nothing
                If Not trackcancel Is Nothing Then
                    ' Cancellation is checked once per stream line.
                    If Not trackcancel.Continue Then
                        exMessage = "Operation cancelled by the user!"
                        Return Nothing
                    End If
                End If

                Dim hydroID As Long = pStreamFeature.Value((pfindexStreamHYDROID))
                ' Ordered points for this line: the snapped start, one point per newly entered
                ' cell, then the snapped end.
                Dim EditPoints As IPointCollection = New Multipoint
                Dim crrCurve As ICurve = pStreamFeature.ShapeCopy
                Dim lstr As Double = crrCurve.Length

                Dim pFrmPoint As IPoint = crrCurve.FromPoint
                Dim pToPoint As IPoint = crrCurve.ToPoint
                Dim pPoint As IPoint = New Point
                pPoint.PutCoords(pFrmPoint.X, pFrmPoint.Y)

                ' The start point is snapped to the centre of its cell in the source grid before
                ' it is stored.
                pPoint = gpUtilsGen.SnapToCellCenter(pPoint, rasGDS)
                EditPoints.AddPoint(pPoint)
                If Not pPoint Is Nothing Then
                    Marshal.ReleaseComObject(pPoint)
                    pPoint = Nothing
                End If

                ' Samples are taken at stepsize/2, 3·stepsize/2 and so on, measured in map
                ' distance because asRatio is False. The ToPoint of each subcurve is the point at
                ' that distance. For a 100 m line with a 30 m step, samples fall at 15, 45 and 75;
                ' the sample at 105 ends the loop.
                Dim crPos As Double = stepsize / 2
                Dim crrSubCurve As ICurve
                crrCurve.GetSubcurve(0, crPos, False, crrSubCurve)
                Do While crPos < lstr

                    ' A sample in the same cell as the line's start or end point is skipped,
                    ' because those ends are added separately.
                    Dim bsameFrom As Boolean = RasterHelper.CheckSameCell((raseXmin), (raseYmax), (pFrmPoint), crrSubCurve.ToPoint, (CellSize), (exMessage))
                    If bsameFrom = False Then
                        bsameFrom = RasterHelper.CheckSameCell((raseXmin), (raseYmax), (pToPoint), crrSubCurve.ToPoint, (CellSize), (exMessage))

                    End If

                    If bsameFrom = False Then
                        Dim flagIncreasePos As Boolean = True
                        Dim lastPos As Double = crPos

                        ' Looks ahead one step at a time; while the next sample stays in the
                        ' current sample's cell, crPos is advanced too. For example, with crPos 15
                        ' and samples at 25 (same cell) and 35 (next cell), crPos moves to 25 and
                        ' the loop stops at 35. The result is one point per run of samples in a
                        ' cell.
                        Do While flagIncreasePos
                            lastPos += stepsize
                            Dim nextSubCurve As ICurve
                            crrCurve.GetSubcurve(0, lastPos, False, nextSubCurve)
                            flagIncreasePos = RasterHelper.CheckSameCell((raseXmin), (raseYmax), (nextSubCurve.ToPoint), crrSubCurve.ToPoint, (CellSize), (exMessage))
                            If flagIncreasePos Then
                                crPos += stepsize
                            End If
                            If Not nextSubCurve Is Nothing Then
                                Marshal.ReleaseComObject(nextSubCurve)
                                nextSubCurve = Nothing
                            End If

                        Loop

                        ' The point comes from the first sample in the cell; snapping makes its
                        ' position within the cell irrelevant.
                        Dim newPoint As IPoint = New Point
                        newPoint.PutCoords(crrSubCurve.ToPoint.X, crrSubCurve.ToPoint.Y)
                        newPoint = gpUtilsGen.SnapToCellCenter(newPoint, rasGDS)
                        EditPoints.AddPoint(newPoint)
                        If Not newPoint Is Nothing Then
                            Marshal.ReleaseComObject(newPoint)
                            newPoint = Nothing
                        End If

                    End If
                    crPos += stepsize
                    ' Each subcurve is released before the next one is requested, so only one is
                    ' held per pass.
                    If Not crrSubCurve Is Nothing Then
                        Marshal.ReleaseComObject(crrSubCurve)
                        crrSubCurve = Nothing
                    End If
                    crrCurve.GetSubcurve(0, crPos, False, crrSubCurve)
                Loop

                ' The end point is snapped to its cell centre just like the start point.
                Dim pLastPoint As IPoint = New Point
                pLastPoint.PutCoords(pToPoint.X, pToPoint.Y)

                pLastPoint = gpUtilsGen.SnapToCellCenter(pLastPoint, rasGDS)
                EditPoints.AddPoint(pLastPoint)

                ' Duplicates are caught here with a clear message instead of the exception
                ' Hashtable.Add would throw. The key is the HydroID boxed as Long.
                If dicStreamLine.ContainsKey(hydroID) Then
                    exMessage = "Input line with HydroID " & hydroID & " already added. HydroID must be unique for each line."
                    If Not messages Is Nothing Then
                        messages.AddError(2, exMessage)
                    End If
                    Return Nothing
                End If
                dicStreamLine.Add(hydroID, EditPoints)

                If Not pLastPoint Is Nothing Then
                    Marshal.ReleaseComObject(pLastPoint)
                    pLastPoint = Nothing
                End If
                If Not pFrmPoint Is Nothing Then
                    Marshal.ReleaseComObject(pFrmPoint)

                    pFrmPoint = Nothing
                End If
                If Not pToPoint Is Nothing Then
                    Marshal.ReleaseComObject(pToPoint)
                    pToPoint = Nothing
                End If
                If Not pPoint Is Nothing Then
                    Marshal.ReleaseComObject(pPoint)
                    pPoint = Nothing
                End If
                If Not crrCurve Is Nothing Then
                    Marshal.ReleaseComObject(crrCurve)
                    crrCurve = Nothing
                End If
                ' The cursor advances only after every COM object for this line has been released.
                pStreamFeature = pFCursor.NextFeature()
                nProcessedStr += 1

                If Not pStepPro Is Nothing Then
                    pStepPro.Step()
                End If
            Loop
            If Not pStepPro Is Nothing Then
                pStepPro.Hide()
            End If
            If Not messages Is Nothing Then
                messages.AddMessage(nProcessedStr & " lines processed. dt=" & ApConfigBasic.GetDSMsg(dtick, -1, 10000000, "0.00", "s"))
            End If

            If Not trackcancel Is Nothing Then
                If Not trackcancel.Continue Then
                    Return Nothing
                End If
            End If

            ' The stream cursor is released now and set to Nothing, so the release in Finally
            ' skips it.
            If Not pFCursor Is Nothing Then
                Marshal.ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If
            Dim newCHydroIDHydroCode As Hashtable
            If Not messages Is Nothing Then
                messages.AddMessage("Cleaning edit points. dt=" & ApConfigBasic.GetDSMsg(dtick, -1, 10000000, "0.00", "s"))
            End If
            ' Gets cell size, grid origin and the per-line points; its Hashtable result feeds
            ' CreateEditPointsAndLines. Failure is signalled by a non-empty exMessage, so text
            ' left there by earlier helper calls also stops the run here.
            newCHydroIDHydroCode = CleanUp90Degress(CellSize, raseXmin, raseYmax, dicStreamLine, exMessage, trackcancel)
            If exMessage <> "" Then
                If Not messages Is Nothing Then
                    messages.AddError(2, exMessage)
                End If
                Return Nothing
            End If
            Dim newEdtPointAndDrainageLs As Hashtable
            If Not messages Is Nothing Then
                messages.AddMessage("Creating drainage line from points. dt=" & ApConfigBasic.GetDSMsg(dtick, -1, 10000000, "0.00", "s"))
            End If
            ' Gets the EditPoints class, drainage line layer, source grid and cleaned points; its
            ' Hashtable result is later passed to AdjustFlowDirectionUnderEditPoints.
            newEdtPointAndDrainageLs = CreateEditPointsAndLines(pEditPointsFC, pDrainageLineLayer, rasLyr, newCHydroIDHydroCode, exMessage, trackcancel)
            If exMessage <> "" Then
                If Not messages Is Nothing Then
                    messages.AddError(2, exMessage)
                End If
                Return Nothing
            End If


            ' Arc Hydro and management tools run by name; each call's arguments are rebuilt in a
            ' fresh VarArray.
            Dim gp As New ESRI.ArcGIS.Geoprocessing.GeoProcessor
            Dim pVarArr As IVariantArray = New VarArray

            'Calculate HydroID using gp for the feature class
            pVarArr.Add(pDrainageLineLayer.FullDataPathFC)
            pVarArr.Add("")
            ' Runs AssignHydroID on the drainage line class, passing an empty second argument.
            gp.Execute("AssignHydroID_archydro", pVarArr, trackcancel)
            Dim apFieldGrid As ApField = pDrainageLineLayer.Fields.GetApFieldByTagName("GRIDID")

            pVarArr = New VarArray
            pVarArr.Add(pDrainageLineLayer.FullDataPathFC)
            pVarArr.Add(apFieldGrid.Name)
            pVarArr.Add("!HYDROID!")
            pVarArr.Add("PYTHON")
            ' Copies HYDROID into the GRIDID field with a Python expression, so both fields hold
            ' the same value per line.
            gp.Execute("CalculateField_management", pVarArr, trackcancel)

            ' Maps each drainage line's FEATUREID to its HydroID. It must run after AssignHydroID
            ' so the new IDs are read. A repeated FEATUREID makes Hashtable.Add throw, and the run
            ' ends in Catch.
            Dim dicOrgHidCHid As New Hashtable
            pFCursor2 = pFDLFC.Search(Nothing, False)
            Dim pDrainageLineFeature As IFeature = pFCursor2.NextFeature
            While Not pDrainageLineFeature Is Nothing
                Dim vHydoIDStWS As Long = pDrainageLineFeature.Value((pfindexFDLHydroID))
                Dim vStreamLEFeatID As Long = pDrainageLineFeature.Value((pfindexFDKFEATID))
                dicOrgHidCHid.Add(vStreamLEFeatID, vHydoIDStWS)
                pDrainageLineFeature = pFCursor2.NextFeature
            End While
            If Not pFCursor2 Is Nothing Then
                Marshal.ReleaseComObject(pFCursor2)
                pFCursor2 = Nothing
            End If

            'Generate FNode TNode
            pVarArr = New VarArray
            pVarArr.Add(pDrainageLineLayer.FullDataPathFC)
            ' Generates from/to node fields, then runs the downstream-line search on the same
            ' class, in that order.
            gp.Execute("GenerateFNodeTNode_archydro", pVarArr, trackcancel)

            pVarArr = New VarArray
            pVarArr.Add(pDrainageLineLayer.FullDataPathFC)
            gp.Execute("FindNextDownstreamLine_archydro", pVarArr, trackcancel)

            If Not messages Is Nothing Then
                messages.AddMessage("Adjusting flow direction under edit points. dt=" & ApConfigBasic.GetDSMsg(dtick, -1, 10000000, "0.00", "s"))
            End If
            ' Sets the analysis environment from the source grid. Finally restores the previous
            ' default, so this call and that restore must stay paired.
            pRaEnv = RasterHelper.SetNewDefaultEnvironment(rasGDS, exMessage, Nothing)
            ' Point class with a LINKID field, passed to AdjustFlowDirectionUnderEditPoints; its
            ' LINKID values are later burned into the StreamLink grid.
            pHydroPointFC = GDBHelper.CreateFeatureClassGP(pTmpWS.PathName, "HydroRiverPoints", esriGeometryType.esriGeometryPoint, exMessage, "", "DISABLED", "DISABLED", pSpatialRef, False)
            GDBHelper.AddFieldToObjectClass(pTmpWS.PathName & "\HydroRiverPoints", "LINKID", "LONG", exMessage, False)

            ' Gets the output path and name, the source grid, its origin, the drainage-line data,
            ' the point class and the FEATUREID-to-HydroID map; a False return means exMessage
            ' holds the reason.
            If Not AdjustFlowDirectionUnderEditPoints(apFDLayerFA.FullDataPath, rasLyr.Raster, apFDLayerFA.Name, raseXmin, raseYmax, newEdtPointAndDrainageLs, pHydroPointFC, dicOrgHidCHid, exMessage, trackcancel) Then
                If Not messages Is Nothing Then
                    messages.AddError(2, exMessage)
                End If
                Return Nothing

            End If

            ' The descriptor makes LINKID the value written to each cell when the points are
            ' rasterized.
            Dim pFC_FD As IFeatureClassDescriptor = New FeatureClassDescriptor
            pFC_FD.Create(pHydroPointFC, Nothing, "LINKID")


            'Create grid

            If Not messages Is Nothing Then
                messages.AddMessage("Creating HydroLink grid from HydroPoints. dt=" & ApConfigBasic.GetDSMsg(dtick, -1, 10000000, "0.00", "s"))
            End If

            Dim outRas As IGeoDataset

            Dim pConvHelp As IRasterConvertHelper = New RasterConvertHelper
            ' Rasterizes under pRaEnv, so cell size and extent follow the source flow direction
            ' grid; the result is then saved at the StreamLink layer's path.
            outRas = pConvHelp.ToRaster1(pFC_FD, "GRID", pRaEnv)
            RasterHelper.MakePermanentGrid(outRas, pStreamLinkLayer.FullDataPath, pStreamLinkLayer.Name, True, exMessage)

            ' The returned dataset is reopened by name from the output layer's target location.
            pFD = gpUtilsGen.OpenRasterDataset(apFDLayerFA.Name, apFDLayerFA.TargetLocation, Nothing)

            ' Scratch data is deleted only at debug level 0; otherwise it stays in place. Each
            ' delete has its own Try so one failure does not skip the rest: the two feature
            ' classes go first, then the geodatabase, then the temporary folder.
            If ApConfigBasic.ProgDebugLevel = 0 Then
                If Not messages Is Nothing Then
                    messages.AddMessage("Cleaning up. dt = " & ApConfigBasic.GetDSMsg(dtick, -1, 10000000, "0.00", "s"))
                End If
                'Cleanup and delete temp fc and etc
                Try
                    pVarArr = New VarArray

                    pVarArr.Add(pTmpWS.PathName & "\EditPoints")

                    gp.Execute("Delete_management", pVarArr, Nothing)

                Catch ex As Exception

                End Try
                Try
                    pVarArr = New VarArray

                    pVarArr.Add(pTmpWS.PathName & "\" & "HydroRiverPoints")

                    gp.Execute("Delete_management", pVarArr, Nothing)

                Catch ex As Exception

                End Try
                Try
                    pVarArr = New VarArray

                    pVarArr.Add(pTmpWS.PathName)

                    gp.Execute("Delete_management", pVarArr, Nothing)

                Catch ex As Exception

                End Try
                Try
                    pVarArr = New VarArray

                    pVarArr.Add(tmpPath)

                    gp.Execute("Delete_management", pVarArr, Nothing)

                Catch ex As Exception

                End Try
            End If

            Return pFD
        Catch ex As Exception
            ' Any exception becomes the full exception text in exMessage plus a GP error, and the
            ' method returns Nothing.
            exMessage = ex.ToString
            If Not messages Is Nothing Then
                messages.AddError(2, exMessage)
            End If
            Return Nothing
        Finally
            ' Runs on every path, including early returns, releasing COM references that may still
            ' be held.
            If Not pHydroPointFC Is Nothing Then
                Marshal.ReleaseComObject(pHydroPointFC)
                pHydroPointFC = Nothing
            End If
            If Not pEditPointsFC Is Nothing Then
                Marshal.ReleaseComObject(pEditPointsFC)
                pEditPointsFC = Nothing
            End If
            If Not pTmpWS Is Nothing Then
                Marshal.ReleaseComObject(pTmpWS)
                pTmpWS = Nothing
            End If
            If Not pSpatialRef Is Nothing Then
                Marshal.ReleaseComObject(pSpatialRef)
                pSpatialRef = Nothing
            End If

            If Not pFCursor Is Nothing Then
                Marshal.ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If
            If Not pFCursor2 Is Nothing Then
                Marshal.ReleaseComObject(pFCursor2)
                pFCursor2 = Nothing
            End If
            If Not pQueryFilter Is Nothing Then
                Marshal.ReleaseComObject(pQueryFilter)
                pQueryFilter = Nothing
            End If

            ' Undoes the environment change made by SetNewDefaultEnvironment.
            If Not pRaEnv Is Nothing Then
                pRaEnv.RestoreToPreviousDefaultEnvironment()
            End If

            ' A forced collection and a wait for finalizers release any COM wrappers that were not
            ' released explicitly.
            GC.Collect()
            GC.WaitForPendingFinalizers()

        End Try
    End Function


End Class
