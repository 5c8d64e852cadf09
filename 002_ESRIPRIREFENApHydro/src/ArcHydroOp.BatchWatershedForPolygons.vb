' Delineates watersheds in two ways: one watershed per polygon of a batch polygon layer, and one
' watershed from a set of inlet and outlet points. Both routines find their layers by tag name in
' ApLayers. Each turns the input features into a temporary raster aligned to the flow direction
' grid using geoprocessing tools, passes that raster to a delineation helper, and stores the
' returned geometry as a new watershed feature with a HydroID from ApUIDGen. The polygon routine
' works row by row inside one edit session and records each polygon's BATCHDONE state and DRAINID
' as it goes. The point routine first copies the source points into the watershed point class
' tagged with DRAINID -99, then replaces that tag with the new watershed's HydroID. Neither
' routine rethrows; both report through exMessage and the returned string.
Option Strict Off
Option Explicit On

Imports ESRI.PRIREFEN.ApFramework.ApConfigWork
Imports ESRI.PRIREFEN.ApFramework.ApConfigBasic
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Geoprocessing
Imports System.Runtime.InteropServices
Imports ESRI.PRIREFEN.ApUniqueIDMgr

Partial Public Class ArcHydroOp

    ''' <summary>
    ''' Delineates a watershed for each batch polygon that is not yet done. On success it returns a
    ''' summary line; when the run throws, it returns an empty string with the reason in exMessage.
    ''' A failure for one polygon does not stop the run: that polygon is marked Failed and its error
    ''' is sent to messages as a warning. Layers tagged FlowDirGrid, BatchPolygon and Watershed must
    ''' be present in apLayers.
    ''' </summary>
    Public Shared Function DelineateBatchWatershedforPolygons(ByVal apLayers As ApLayers, ByVal debug As Integer,
        ByRef trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByRef messages As IGPMessages,
        ByRef exMessage As String) As String

        Dim successMessage As String
        Dim pStepProgressor As IStepProgressor
        Dim pFCur As IFeatureCursor
        Dim lRecCnt As Long
        Dim pSelSet As ISelectionSet
        Dim bUseSel As Boolean
        Dim pGPUtilities2 As IGPUtilities2
        ' Counts only polygons that got both a watershed and a HydroID, so it can be lower than
        ' lRecCnt when rows are skipped or fail.
        Dim lcChangeCnt As Integer
        Dim pApUIDGen As ApUIDGen
        ' Tick stamp taken when a row starts; the per-row timing message measures from it and then
        ' resets it.
        Dim vBTimeT As Long
        Dim strTempDir As String

        Try
            Try

                pGPUtilities2 = New ESRI.ArcGIS.Geoprocessing.GPUtilities

                '----------------------------------------------------------------------------------------------------------------------
                '   Get and assign common layers
                '----------------------------------------------------------------------------------------------------------------------
                Dim layer = apLayers.GetApLayerByTagName("FlowDirGrid")
                ' The flow direction raster sets the extent, snap raster and cell size of every
                ' temporary polygon raster, and it is also handed to the delineation helper.
                Dim pFlowDirPtr As IGeoDataset = CType(CType(layer.pLayer, IRasterLayer).Raster, IGeoDataset)
                '----------------------------------------------------------------------------------------------------------------------
                '   End of Get and assign common layers
                '----------------------------------------------------------------------------------------------------------------------

                Dim pApPolyLayer = apLayers.GetApLayerByTagName("BatchPolygon")
                Dim pPolyFeatutureLayer As IFeatureLayer = pApPolyLayer.pLayer
                Dim pPolyFC As IFeatureClass = pPolyFeatutureLayer.FeatureClass
                ' Field indexes must be refreshed against the actual feature class before the
                ' GetApFieldByTagName(...).index reads below can be trusted.
                pApPolyLayer.Fields.UpdateFieldsIndex(pPolyFC)


                Dim pApWshedLayer = apLayers.GetApLayerByTagName("Watershed")
                Dim pWshdPtr As IFeatureClass = CType(pApWshedLayer.pLayer, IFeatureLayer).FeatureClass
                pApWshedLayer.Fields.UpdateFieldsIndex(pWshdPtr)

                ' An index of -1 means the field is absent. BATCHDONE and HYDROID are tested for
                ' -1 below, so a polygon class without them still has every row processed.
                Dim BatchIDIdx As Long = pApPolyLayer.Fields.GetApFieldByTagName("HYDROID").index
                Dim BatchDoneIdx As Long = pApPolyLayer.Fields.GetApFieldByTagName("BATCHDONE").index
                Dim DrainIdIdx As Long = pApPolyLayer.Fields.GetApFieldByTagName("DRAINID").index

                Dim WshdHydroIDIdx As Long = pApWshedLayer.Fields.GetApFieldByTagName("HYDROID").index
                Dim WshdFeatIDIdx As Long = pApWshedLayer.Fields.GetApFieldByTagName("FEATUREID").index

                ' A fresh CancelTracker lets the loop call trackcancel.Continue without a null
                ' test. Because trackcancel is ByRef, the caller's variable receives this tracker
                ' too.
                If trackcancel Is Nothing Then
                    trackcancel = New ESRI.ArcGIS.Display.CancelTracker()
                End If

                '   get the table to update: either selection or the entire table
                'Get the selection set for the batch polygon feature layer
                '   check the selection set
                If GDBHelper.GetLayerSelection(pPolyFeatutureLayer, pFCur, lRecCnt _
                    , exMessage, pSelSet, bUseSel) <> "" Then
                    ' GetLayerSelection signals failure by a non-empty return; on success it fills
                    ' pFCur, lRecCnt, pSelSet and bUseSel. Leaving here still runs the Finally
                    ' block below.
                    exMessage = "Could not get the selection set for " & pApPolyLayer.Name & ",Operation cancelled!"
                    DelineateBatchWatershedforPolygons = exMessage
                    Exit Function
                End If
                Dim pFeat As IFeature
                Dim sMsg As String
                Dim vData As Object
                Dim bProcessRow As Boolean

                ' The cast to IStepProgressor is tried unchecked. If the tracker does not support
                ' it, the error is swallowed and pStepProgressor stays Nothing, which is why every
                ' progressor call is guarded.
                Try
                    If Not trackcancel Is Nothing Then
                        pStepProgressor = trackcancel
                    End If
                Catch ex As Exception

                End Try

                ' With a single record no progress bar is shown; the same lRecCnt > 1 test guards
                ' the Step call inside the loop.
                If lRecCnt > 1 Then
                    If Not pStepProgressor Is Nothing Then
                        pStepProgressor.MinRange = 0
                        pStepProgressor.MaxRange = lRecCnt
                        pStepProgressor.StepValue = 1
                        pStepProgressor.Message = "Delineating batch polygons..."
                        pStepProgressor.Position = 0
                        pStepProgressor.Show()
                    End If
                End If

                ' pApUIDGen is always Nothing at this point, so one generator is created and then
                ' reused for every polygon's HydroID request.
                If pApUIDGen Is Nothing Then pApUIDGen = New ApUIDGen()
                ' Every temporary polygon raster is named under this path, and the same path is
                ' passed to the delineation helper.
                strTempDir = RasterHelper.GetTempRasterWorkspace("")

                ' One edit session spans the whole loop. CleanupEditSession(False) after the loop
                ' saves the session's edits. The outer Catch calls it with True, which discards
                ' them, including edits for polygons that had already succeeded.
                pGPUtilities2.SetupEditSession(pPolyFC)
                ' When a selection exists, the cursor from GetLayerSelection is released and
                ' replaced by a fresh search of the refreshed selection. Without a selection, the
                ' cursor from GetLayerSelection is used as it is.
                If Not (pSelSet Is Nothing) Then
                    pSelSet.Refresh()
                    If Not pFCur Is Nothing Then Marshal.ReleaseComObject(pFCur)
                    pSelSet.Search(Nothing, False, pFCur)
                End If
                Dim lTotalCnt As Long = 0
                ' pFCur must be set by now, either by GetLayerSelection or by the selection search
                ' above.
                pFeat = pFCur.NextFeature
                While Not pFeat Is Nothing
                    vBTimeT = DateTime.Now.Ticks

                    lTotalCnt = lTotalCnt + 1
                    ' Check for the cancel button
                    If Not trackcancel.Continue Then
                        ' The cancel exception is raised outside the per-polygon Try, so it
                        ' reaches the outer Catch. That Catch aborts the edit session and returns
                        ' an empty string with this text in exMessage.
                        sMsg = "Operation cancelled by the user!"
                        Throw New System.ApplicationException(sMsg)
                    End If

                    ' The header message is written once, on the first row read, whether or not
                    ' that row is then processed.
                    If lTotalCnt = 1 Then
                        If Not messages Is Nothing Then messages.AddMessage("Delineating watershed(s) for " & lRecCnt & " polygon(s)...")
                    End If

                    ' A row is processed when the class has no BATCHDONE field, or when the row's
                    ' BATCHDONE is null or 0. Any other value skips the row, which also means the
                    ' row neither advances the progressor nor counts as changed.
                    bProcessRow = False
                    If BatchDoneIdx = -1 Then
                        bProcessRow = True
                    Else
                        vData = pFeat.Value(BatchDoneIdx)
                        If Not IsDBNull(vData) Then
                            If vData = 0 Then bProcessRow = True
                        Else
                            bProcessRow = True
                        End If
                    End If
                    If bProcessRow = True Then
                        Try
                            ' A new GeoProcessor is made for each polygon. Its AddOutputsToMap and
                            ' OverwriteOutput settings are saved so they can be put back after
                            ' rasterization.
                            Dim pGPTemp As ESRI.ArcGIS.Geoprocessing.IGeoProcessor
                            pGPTemp = New ESRI.ArcGIS.Geoprocessing.GeoProcessor
                            Dim bAddOutputsToMap = pGPTemp.AddOutputsToMap
                            Dim bOverwriteOutput = pGPTemp.OverwriteOutput
                            pGPTemp.AddOutputsToMap = False
                            pGPTemp.OverwriteOutput = True
                            Dim paramvalues As ESRI.ArcGIS.esriSystem.IVariantArray = New ESRI.ArcGIS.esriSystem.VarArray
                            ' The temporary layer holds only this polygon, selected by its
                            ' ObjectID. For example, OID 42 in a layer named BatchPoly, with OID
                            ' field OBJECTID, gives layer "BatchPoly_ML42" and the where clause
                            ' "OBJECTID = 42". The same name is used for the raster input and for
                            ' the Delete below.
                            paramvalues.Add(pApPolyLayer.FullDataPathFC)
                            paramvalues.Add(pApPolyLayer.Name & "_ML" & pFeat.OID)
                            paramvalues.Add(pPolyFC.OIDFieldName & " = " & CType(pFeat.OID, String))
                            pGPTemp.Execute("MakeFeatureLayer_management", paramvalues, trackcancel)

                            Dim strExtentTemp As String
                            Dim strExtentOrig As String
                            Dim strSnapOrig As String
                            ' Extent and snap raster are set from the flow direction grid, so the
                            ' polygon raster stays within that grid's extent with cells aligned to
                            ' it. The original values are read first so they can be restored.
                            strExtentOrig = pGPTemp.GetEnvironmentValue("Extent")
                            strExtentTemp = pFlowDirPtr.Extent.XMin & " " & pFlowDirPtr.Extent.YMin & " " & pFlowDirPtr.Extent.XMax & " " & pFlowDirPtr.Extent.YMax
                            pGPTemp.SetEnvironmentValue("Extent", strExtentTemp)
                            strSnapOrig = pGPTemp.GetEnvironmentValue("SnapRaster")
                            pGPTemp.SetEnvironmentValue("SnapRaster", layer.FullDataPathFC)

                            Dim batchOutGrd As String
                            ' GetTempFileName creates an empty file to reserve a unique name. The
                            ' file is deleted and only its base name is kept. That name is
                            ' appended to strTempDir by plain concatenation, with no separator
                            ' added, to name the output raster.
                            batchOutGrd = IO.Path.GetTempFileName
                            IO.File.Delete(batchOutGrd)
                            batchOutGrd = IO.Path.GetFileNameWithoutExtension(batchOutGrd)
                            batchOutGrd = strTempDir + batchOutGrd
                            paramvalues = New ESRI.ArcGIS.esriSystem.VarArray
                            paramvalues.Add(pApPolyLayer.Name & "_ML" & pFeat.OID)
                            ' Cell values come from the OID field. CELL_CENTER fills a cell when
                            ' its center falls inside the polygon, NONE sets no priority field,
                            ' and the flow direction path given last takes the cell size from that
                            ' grid.
                            paramvalues.Add(pPolyFC.OIDFieldName)
                            paramvalues.Add(batchOutGrd)
                            paramvalues.Add("CELL_CENTER")
                            paramvalues.Add("NONE")
                            paramvalues.Add(layer.FullDataPathFC)
                            pGPTemp.Execute("PolygonToRaster_conversion", paramvalues, trackcancel)

                            paramvalues = New ESRI.ArcGIS.esriSystem.VarArray
                            paramvalues.Add(pApPolyLayer.Name & "_ML" & pFeat.OID)
                            pGPTemp.Execute("Delete_management", paramvalues, trackcancel)

                            ' These restores run only when all three tools succeed; if any tool
                            ' throws, control skips them and goes to the Catch below.
                            pGPTemp.AddOutputsToMap = bAddOutputsToMap
                            pGPTemp.OverwriteOutput = bOverwriteOutput
                            pGPTemp.SetEnvironmentValue("SnapRaster", strSnapOrig)
                            pGPTemp.SetEnvironmentValue("Extent", strExtentOrig)

                            exMessage = ""
                            ' The helper receives the flow direction grid, its path, the polygon
                            ' raster and the temp path. retGeom is written below as the shape of
                            ' the new watershed feature.
                            Dim retGeom = WshDelineateFromAggWshForPolygons(pFlowDirPtr, layer.FullDataPathFC,
                                batchOutGrd, exMessage, strTempDir)

                            ' Success is signalled only by exMessage still being empty. It is
                            ' cleared before each polygon is delineated.
                            If exMessage = "" Then
                                Dim newWshdPt As IFeature
                                ' The watershed feature is created before its HydroID is known; if
                                ' no HydroID can be obtained, it is deleted again below.
                                newWshdPt = pWshdPtr.CreateFeature
                                newWshdPt.Shape = retGeom

                                ' FEATUREID links the watershed back to its polygon. It takes the
                                ' polygon's HYDROID when that value is numeric, and the OID
                                ' otherwise. For example, a null HYDROID fails IsNumeric, so OID
                                ' 42 is written.
                                Dim oIDVal As Object = pFeat.OID
                                If BatchIDIdx > -1 Then
                                    If IsNumeric(pFeat.Value(BatchIDIdx)) Then
                                        oIDVal = pFeat.Value(BatchIDIdx)
                                    End If
                                End If

                                newWshdPt.Value(WshdFeatIDIdx) = oIDVal

                                ' One HydroID is requested for the watershed layer. The Nothing
                                ' tests below treat an unfilled OIDVals as a failure.
                                Dim OIDVals() As Double = Nothing


                                If Not pApUIDGen Is Nothing Then
                                    pApUIDGen.GetUniqueIDs(pApWshedLayer.Name,
                                        pWshdPtr, 1, OIDVals, "HYDROID", "", "")
                                End If

                                ' When no ID came back, the unique-ID tables are created in the
                                ' watershed class's workspace and the request is made exactly once
                                ' more.
                                If OIDVals Is Nothing Then
                                    Dim tmpWS As IWorkspace
                                    tmpWS = CType(pWshdPtr, IDataset).Workspace
                                    apProgMgr.CreateUniqueIdTables(tmpWS,
                                                                apProgMgr.GetResString(ApKeyConstants.ApPath_Key),
                                                                apProgMgr.GetResString(ApKeyConstants.ApUidConfig_Key),
                                                                "LAYERKEY", "HYDROID", "LAYERNAME", "")

                                    pApUIDGen.GetUniqueIDs(pApWshedLayer.Name,
                                        pWshdPtr, 1, OIDVals, "HYDROID", "", "")

                                End If
                                ' The same HydroID goes to the watershed's HYDROID and to the
                                ' polygon's DRAINID, so polygon and watershed point to each other
                                ' together with FEATUREID. The polygon is marked Done only after
                                ' the watershed is stored.
                                If Not OIDVals Is Nothing Then
                                    newWshdPt.Value(WshdHydroIDIdx) = OIDVals(0)
                                    newWshdPt.Store()
                                    pFeat.Value(DrainIdIdx) = OIDVals(0)
                                    If BatchDoneIdx > -1 Then
                                        pFeat.Value(BatchDoneIdx) = ApHydroConfig.IsDone.Done
                                    End If
                                    lcChangeCnt = lcChangeCnt + 1
                                Else
                                    ' Deleting the unsaved watershed leaves no feature without a
                                    ' HydroID. BATCHDONE is left unchanged on this path, so the
                                    ' polygon still qualifies for processing on the next run.
                                    newWshdPt.Delete()
                                    exMessage = "No HydroID could be obtained for polygon " & pFeat.OID & "."
                                End If
                                ' The polygon is saved on both outcomes of the HydroID test.
                                pFeat.Store()
                            Else
                                ' A failed delineation writes the Failed mark when BATCHDONE
                                ' exists; without that field nothing records the failure on the
                                ' row.
                                If BatchDoneIdx > -1 Then
                                    pFeat.Value(BatchDoneIdx) = ApHydroConfig.IsDone.Failed
                                End If
                                pFeat.Store()
                            End If

                        Catch ex As Exception
                            ' Any error in this polygon's work, including a failed tool run,
                            ' becomes a per-polygon failure. The full exception text becomes the
                            ' warning, and the loop continues with the next row.
                            exMessage = ex.ToString
                            If BatchDoneIdx > -1 Then
                                pFeat.Value(BatchDoneIdx) = ApHydroConfig.IsDone.Failed
                            End If
                            pFeat.Store()
                        End Try
                        '----------------------------------------------------------------------------------------------------------------------

                        If lRecCnt > 1 Then
                            ' Only processed rows advance the progressor, so when rows are skipped
                            ' it stops short of MaxRange.
                            If Not pStepProgressor Is Nothing Then
                                pStepProgressor.Step()
                                pStepProgressor.Message = "Delineating batch polygons.." & lTotalCnt & ".. Hit Esc to Cancel"
                            End If
                        End If
                    End If

                    ' The elapsed time is measured from the row's tick stamp. GetDSMsg is given
                    ' 10000000, the number of DateTime ticks in one second, together with the "s"
                    ' unit.
                    If Not messages Is Nothing Then
                        messages.AddMessage("Polygon " & lTotalCnt & " of " & lRecCnt & " processed in " & _
                                            GetDSMsg(vBTimeT, -1, 10000000, "0.00", "s") & ".")
                        vBTimeT = DateTime.Now.Ticks

                        ' The row's error is sent as a warning and cleared so it does not carry
                        ' into the next row. When messages is Nothing, exMessage keeps the last
                        ' error and returns it to the caller.
                        If exMessage <> "" Then
                            messages.AddWarning(exMessage)
                            exMessage = ""
                        End If
                    End If

                    pFeat = pFCur.NextFeature
                End While

                If Not pFCur Is Nothing Then
                    Marshal.ReleaseComObject(pFCur)
                    pFCur = Nothing
                End If
                Dim lntCnt As Integer
                ' lRecCnt, the number of rows in the selection or table, is narrowed to Integer
                ' for the summary message.
                lntCnt = lRecCnt

                ' successMessage is still Nothing here, so the result is the count line plus a line
                ' break, for example "3 batch polygon(s) processed from 5 polygon(s)".
                successMessage = lcChangeCnt & " batch polygon(s) processed from " & lntCnt & " polygon(s)" & vbCrLf & successMessage
                '   this saves all edits
                pGPUtilities2.CleanupEditSession(False)

            Catch ex As Exception

                ' The guard covers a failure in creating GPUtilities itself. Passing True aborts
                ' the session and discards every edit made in this run.
                If Not pGPUtilities2 Is Nothing Then
                    pGPUtilities2.CleanupEditSession(True)
                End If

                ' A fatal error returns an empty string. exMessage gets only ex.Message here,
                ' unlike the full ex.ToString recorded for per-polygon errors.
                successMessage = ""
                exMessage = ex.Message
            Finally

                ' This runs on every exit, including the early Exit Function after a failed
                ' selection, so the progressor is hidden and the cursor released even then.
                If Not pStepProgressor Is Nothing Then
                    pStepProgressor.Hide()
                End If
                If Not pFCur Is Nothing Then
                    Marshal.ReleaseComObject(pFCur)
                    pFCur = Nothing
                End If

            End Try
            DelineateBatchWatershedforPolygons = successMessage

        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Builds one watershed from the points of the PointSource layer, using its selection or all
    ''' rows. Each point is copied into the WatershedPoint class, snapped to the stream grid when
    ''' asked, and moved to a cell center. The points are rasterized by SRCTYPE, and one watershed
    ''' polygon is created from the result. WshdOid receives the new watershed's OID. The return is
    ''' a success text or an error text that is also put in exMessage. After a caught exception the
    ''' return is Nothing and only exMessage is set.
    ''' </summary>
    Public Shared Function DelineatefromMultipleInletsandOutlets(ByVal apLayers As ApLayers, ByVal dSnapNumCells As Double, _
        ByRef WshdOid As Integer, ByVal debug As Integer, ByRef trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByRef messages As IGPMessages, ByRef exMessage As String) As String

        Dim pFCursor As IFeatureCursor
        Dim tempGDBPath As String
        Dim tempWrkSpc As IWorkspace
        Dim bExcl As Boolean

        Dim pGrid As IGeoDataset
        Dim pGeoDataset As IGeometry
        Dim pNewFeat As IFeature
        Dim cellvalue As Integer
        Dim pPt As IPoint
        Dim pIPt4Grd As IPoint
        Dim pID As IIdentify
        Dim pArray As IArray
        Dim pRProps As IRasterProps
        Dim lvalue As Double
        Dim pSelectionSet As ISelectionSet
        Dim bUseSelectionSet As Boolean
        ' apUtil supplies the temporary geodatabase and the snapping to cell centers.
        Dim apUtil As New ApUtilsGen
        Dim pGPUtilities As IGPUtilities2
        Dim pQFilter4AHSave As IQueryFilter
        Dim pApUIDGen As ApUIDGen


        Try

            pGPUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilities
            '----------------------------------------------------------------------------------------------------------
            ' set up the Arc Hydro Temporary Workspace (19_HYDROSPACE_DB: ArcHydroTools Temporary Geodatabase)
            tempGDBPath = RasterHelper.GetTempRasterWorkspace("")

            ' AHTemp.gdb is opened or created in the temp raster folder. Its workspace serves only
            ' as the work area for stream snapping and is released in Finally. The point raster
            ' itself is named under tempGDBPath, not inside this geodatabase.
            tempWrkSpc = CType(apUtil.Try2OpenOrCreateFileGDB(tempGDBPath, "AHTemp.gdb", 0, bExcl, Nothing, True), IWorkspace)



            '----------------------------------------------------------------------------------------------------------------------
            ' Get and assign common layers
            '----------------------------------------------------------------------------------------------------------------------
            Dim layer = apLayers.GetApLayerByTagName("FlowDirGrid")
            ' The flow direction raster supplies the cell size, the snap raster and the grid
            ' passed to the delineation helper.
            Dim pFlowDirPtr As IGeoDataset = CType(CType(layer.pLayer, IRasterLayer).Raster, IGeoDataset)
            '----------------------------------------------------------------------------------------------------------------------

            Dim pStreamGridLayer As ESRI.ArcGIS.Carto.IRasterLayer
            pStreamGridLayer = CType(apLayers.GetApLayerByTagName("StreamGrid").pLayer, ESRI.ArcGIS.Carto.IRasterLayer)

            ' The stream grid layer is used twice: as IIdentify, to test whether a point lies on a
            ' stream cell, and as the raster that off-stream points are snapped to.
            pID = pStreamGridLayer
            pGrid = pStreamGridLayer.Raster


            ' get the names of params: layer, table and field used in this function
            Dim pApPointSourcelayer As ApLayer
            Dim pAGPointSourceTheme2 As IFeatureLayer
            Dim pLPointSourceTable As ESRI.ArcGIS.Geodatabase.IFeatureClass

            pApPointSourcelayer = apLayers.GetApLayerByTagName("PointSource")
            pAGPointSourceTheme2 = CType(pApPointSourcelayer.pLayer, ESRI.ArcGIS.Carto.IFeatureLayer)
            pLPointSourceTable = pAGPointSourceTheme2.FeatureClass

            Dim pApWshedLayer As ApLayer
            Dim pAGWatershedTheme As IFeatureLayer
            Dim pLWatershedPolygon As IFeatureClass

            pApWshedLayer = apLayers.GetApLayerByTagName("Watershed")
            pAGWatershedTheme = CType(pApWshedLayer.pLayer, ESRI.ArcGIS.Carto.IFeatureLayer)
            pLWatershedPolygon = pAGWatershedTheme.FeatureClass

            Dim pApWatershedPointlayer As ApLayer
            Dim pAGWatershedPointTheme As IFeatureLayer
            Dim pLWatershedPointFC As IFeatureClass

            pApWatershedPointlayer = apLayers.GetApLayerByTagName("WatershedPoint")
            pAGWatershedPointTheme = CType(pApWatershedPointlayer.pLayer, ESRI.ArcGIS.Carto.IFeatureLayer)
            pLWatershedPointFC = pAGWatershedPointTheme.FeatureClass

            Dim pDrainIDWpt As ApField
            Dim pOnRiverWpt As ApField
            Dim pSourceTypeWpt As ApField
            Dim pNameWpt As ApField
            Dim pDescriptionWpt As ApField

            ' These WatershedPoint fields are found by tag. Their names are then resolved with
            ' FindField on the point class, so a name missing from the class gives -1.
            pDrainIDWpt = pApWatershedPointlayer.Fields.GetApFieldByTagName("DRAINID")
            pNameWpt = pApWatershedPointlayer.Fields.GetApFieldByTagName("NAME")
            pDescriptionWpt = pApWatershedPointlayer.Fields.GetApFieldByTagName("DESCRIPTION")
            pOnRiverWpt = pApWatershedPointlayer.Fields.GetApFieldByTagName("ONRIVER")
            pSourceTypeWpt = pApWatershedPointlayer.Fields.GetApFieldByTagName("SRCTYPE")

            Dim pIdxName As Long
            Dim pIdxDescription As Long

            ' Name and description are copied only when both the target and source indexes are
            ' found; the other fields are written without that check.
            pIdxName = pLWatershedPointFC.FindField(pNameWpt.name)
            pIdxDescription = pLWatershedPointFC.FindField(pDescriptionWpt.name)

            Dim pNameFld As ApField
            Dim pDescFld As ApField
            Dim pOnRiver As ApField

            pNameFld = pApPointSourcelayer.Fields.GetApFieldByTagName("NAME")
            pDescFld = pApPointSourcelayer.Fields.GetApFieldByTagName("DESCRIPTION")
            pOnRiver = pApPointSourcelayer.Fields.GetApFieldByTagName("SNAPON")

            Dim pSourceTypeIdx As Long
            ' get the Type field to discover if they are inlets or outlets
            pSourceTypeIdx = pLPointSourceTable.FindField("SRCTYPE")
            ' The source class must carry a field literally named SRCTYPE. It is found by that
            ' fixed name, not through the layer's tag mapping.
            If pSourceTypeIdx = -1 Then
                exMessage = "Could not find an integer field 'Type' to identify inlets and outlets in the layer " & pApPointSourcelayer.Name & ",Operation cancelled!"
                DelineatefromMultipleInletsandOutlets = exMessage
                Exit Function
            End If

            ' get the field Index for name and description
            Dim pSrcIdxName As Long
            Dim pSrcIdxDescription As Long
            pSrcIdxName = pLPointSourceTable.FindField(pNameFld.Name)
            pSrcIdxDescription = pLPointSourceTable.FindField(pDescFld.Name)

            ' get the field Index for OnRiver
            Dim pIdxOnRiver As Long
            ' A source point whose SNAPON equals 1 and that is not already on a stream cell is
            ' snapped to the stream grid in the loop below.
            pIdxOnRiver = pLPointSourceTable.FindField(pOnRiver.Name)

            Dim lRecCnt As Long

            'Get the selection set for the point source feature layer
            '   check the selection set
            If GDBHelper.GetLayerSelection(pAGPointSourceTheme2, pFCursor, lRecCnt _
                , exMessage, pSelectionSet, bUseSelectionSet) <> "" Then
                exMessage = "Could not get the selection set for " & pApPointSourcelayer.Name & ",Operation cancelled!"
                DelineatefromMultipleInletsandOutlets = exMessage
                Exit Function
            End If

            ' This edit session covers only the copy loop and is saved right after it, so the
            ' points are in the class before the geoprocessing tools read it.
            pGPUtilities.SetupEditSession(pLWatershedPointFC)


            pRProps = pFlowDirPtr

            ' The larger of the flow grid's X and Y cell sizes is used both for the snap distance
            ' and as the point raster's cell size.
            lvalue = IIf(pRProps.MeanCellSize.X > pRProps.MeanCellSize.Y, pRProps.MeanCellSize.X, pRProps.MeanCellSize.Y)

            ' translate number of snap cells to snap distance unit
            Dim pMCS As Double
            ' For example, 30 by 30 cells with dSnapNumCells 5 give a search distance of 150 map
            ' units.
            pMCS = lvalue * dSnapNumCells


            Dim pFeat As IFeature
            pFeat = pFCursor.NextFeature


            While Not pFeat Is Nothing

                cellvalue = 0
                ' pIPt4Grd starts as the source point itself and is replaced by the snapped point
                ' only when snapping applies.
                pPt = pFeat.Shape
                pIPt4Grd = pPt


                ' Identify runs on the stream grid at the point. A MapTip other than "NoData" in
                ' the first result means the point sits on a stream cell, recorded as cellvalue 1.
                ' A Nothing result leaves cellvalue at 0.
                pArray = pID.Identify(pFeat.ShapeCopy)

                If Not pArray Is Nothing Then
                    If CType(pArray.Element(0), IRasterIdentifyObj).MapTip <> "NoData" Then
                        cellvalue = 1
                    End If
                End If


                ' If the point is outlet the move to center of cell 
                ' Otherwise, if the points was manually added then first we need to snap it to the stream grid
                If cellvalue = 0 And (Not IsDBNull(pFeat.Value(pIdxOnRiver)) AndAlso pFeat.Value(pIdxOnRiver) = 1) Then

                    ' Only points off the stream grid with SNAPON equal to 1 are moved to a stream
                    ' cell within pMCS. AndAlso puts the IsDBNull test first, so a null SNAPON is
                    ' never compared. ONRIVER later takes cellvalue as it stands after this step.
                    pIPt4Grd = RasterHelper.SnapToGrid(pPt, pGrid, pMCS, tempWrkSpc, cellvalue, Nothing, True, 0)

                End If

                ' Snap to the center of a cell
                pIPt4Grd = apUtil.SnapToCellCenter(pIPt4Grd, pGrid)

                ' Each source point gives exactly one new watershed point, placed at the
                ' cell-center position computed just above.
                Dim pNewPointFeature As IFeature
                pNewPointFeature = pLWatershedPointFC.CreateFeature()

                pNewPointFeature.Shape = pIPt4Grd


                ' Assign name and description from source point feature class
                If pIdxName > -1 And pSrcIdxName > -1 Then
                    ' Prefixing "" turns a null source value into an empty string.
                    pNewPointFeature.Value(pIdxName) = "" & pFeat.Value(pSrcIdxName)
                End If
                If pIdxDescription > -1 And pSrcIdxDescription > -1 Then
                    pNewPointFeature.Value(pIdxDescription) = "" & pFeat.Value(pSrcIdxDescription)
                End If

                ' Assign onriver and sourcetype
                pNewPointFeature.Value(pNewPointFeature.Fields.FindField(pOnRiverWpt.name)) = cellvalue
                ' SRCTYPE is copied when its text is numeric. A null becomes "" and fails the
                ' test, so the point gets 0, the value the outlet count below looks for.
                If IsNumeric("" & pFeat.Value(pSourceTypeIdx)) Then
                    pNewPointFeature.Value(pNewPointFeature.Fields.FindField(pSourceTypeWpt.name)) = pFeat.Value(pSourceTypeIdx)
                Else
                    pNewPointFeature.Value(pNewPointFeature.Fields.FindField(pSourceTypeWpt.name)) = 0
                End If
                ' Assign drainID
                pNewPointFeature.Value(pNewPointFeature.Fields.FindField(pDrainIDWpt.name)) = -99
                ' DRAINID -99 tags the points made in this run; the queries below select them by
                ' it and finally overwrite it with the watershed's HydroID. Any point already
                ' holding -99 is selected along with them.
                pNewPointFeature.Store()

                pFeat = pFCursor.NextFeature
            End While
            If Not (pFCursor Is Nothing) Then
                Marshal.ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If

            '   this saves all edits
            pGPUtilities.CleanupEditSession(False)

            Dim pHelper As IGeoProcessor
            pHelper = New GeoProcessor
            Dim bAddOutputsToMap = pHelper.AddOutputsToMap
            ' AddOutputsToMap is switched off for the HydroID tool run.
            pHelper.AddOutputsToMap = False

            If Not (messages Is Nothing) Then
                messages.AddMessage("Assigning HydroIDs to watershedpoint features...")
            End If

            ' to assign HydroIds to any new features
            Dim pVariantArray4AHId As IVariantArray
            pVariantArray4AHId = New VarArray
            pVariantArray4AHId.Add(pApWatershedPointlayer.FullDataPathFC)
            pVariantArray4AHId.Add("OVERWRITE_NO")
            ' AssignHydroID_archydro runs on the whole watershed point class with OVERWRITE_NO to
            ' give the new points HydroIDs.
            pHelper.Execute("AssignHydroID_archydro", pVariantArray4AHId, trackcancel)

            ' check that there are new outlet points (SrcType = 0) without a drainage ID

            pQFilter4AHSave = New QueryFilter


            ' Counts tagged outlet points, that is SRCTYPE = 0 and DRAINID = -99 under the
            ' configured field names. With none, the function stops, and the new points stay
            ' stored with DRAINID -99.
            pQFilter4AHSave.WhereClause = pSourceTypeWpt.Name & " = " & "0" & " and " & pDrainIDWpt.Name & " = " & "-99 "

            Dim lNumFeat4AHDelineation As Integer
            lNumFeat4AHDelineation = pLWatershedPointFC.FeatureCount(pQFilter4AHSave)
            If lNumFeat4AHDelineation < 1 Then
                exMessage = "No outlet points found (SrcType=0)!"
                DelineatefromMultipleInletsandOutlets = exMessage
                Exit Function
            End If

            ' delineate watershed
            Dim pGPTemp As IGeoProcessor
            pGPTemp = New ESRI.ArcGIS.Geoprocessing.GeoProcessor
            Dim bAddOutputsToMap4Inlet = pGPTemp.AddOutputsToMap
            Dim bOverwriteOutput = pGPTemp.OverwriteOutput
            pGPTemp.AddOutputsToMap = False
            pGPTemp.OverwriteOutput = True
            Dim paramvalues As ESRI.ArcGIS.esriSystem.IVariantArray = New ESRI.ArcGIS.esriSystem.VarArray
            paramvalues.Add(pApWatershedPointlayer.FullDataPathFC)
            paramvalues.Add(pApWatershedPointlayer.Name & "_ML")
            ' The temporary layer holds every point tagged -99, inlets and outlets alike, so the
            ' raster carries both.
            paramvalues.Add(pDrainIDWpt.Name & " = " & "-99 ")
            pGPTemp.Execute("MakeFeatureLayer_management", paramvalues, trackcancel)

            Dim pGDWatershed As IGeoDataset
            ' The extent comes from the watershed point layer, so the point raster spans that
            ' layer rather than the whole flow grid, while the snap raster still aligns its cells
            ' to the flow direction grid.
            pGDWatershed = pAGWatershedPointTheme
            ' set up the workspace extent and snap grid
            Dim strExtentTemp As String
            Dim strExtentOrig As String
            Dim strSnapOrig As String
            strExtentOrig = pGPTemp.GetEnvironmentValue("Extent")
            strExtentTemp = pGDWatershed.Extent.XMin & " " & pGDWatershed.Extent.YMin & " " _
                & pGDWatershed.Extent.XMax & " " & pGDWatershed.Extent.YMax
            pGPTemp.SetEnvironmentValue("Extent", strExtentTemp)
            strSnapOrig = pGPTemp.GetEnvironmentValue("SnapRaster")
            pGPTemp.SetEnvironmentValue("SnapRaster", layer.FullDataPathFC)
            Dim batchOutGrd As String
            ' The temporary name is built the same way as in the polygon routine, here prefixed
            ' with tempGDBPath.
            batchOutGrd = IO.Path.GetTempFileName
            IO.File.Delete(batchOutGrd)
            batchOutGrd = IO.Path.GetFileNameWithoutExtension(batchOutGrd)
            batchOutGrd = tempGDBPath + batchOutGrd
            paramvalues = New ESRI.ArcGIS.esriSystem.VarArray
            paramvalues.Add(pApWatershedPointlayer.Name & "_ML")
            ' Cell values come from SRCTYPE, so outlet cells hold 0 and inlet cells hold their own
            ' type. The two empty strings leave cell assignment and priority to the tool defaults,
            ' and lvalue sets the cell size.
            paramvalues.Add(pSourceTypeWpt.Name)
            paramvalues.Add(batchOutGrd)
            paramvalues.Add("")
            paramvalues.Add("")
            paramvalues.Add(lvalue)
            pGPTemp.Execute("PointToRaster_conversion", paramvalues, trackcancel)
            paramvalues = New ESRI.ArcGIS.esriSystem.VarArray
            paramvalues.Add(pApWatershedPointlayer.Name & "_ML")
            pGPTemp.Execute("Delete_management", paramvalues, trackcancel)

            pGPTemp.AddOutputsToMap = bAddOutputsToMap4Inlet
            pGPTemp.OverwriteOutput = bOverwriteOutput
            pGPTemp.SetEnvironmentValue("SnapRaster", strSnapOrig)
            pGPTemp.SetEnvironmentValue("Extent", strExtentOrig)

            ' The helper receives the temp path, the point raster, the flow grid and its path. A
            ' Nothing result means failure, with any detail in exMessage.
            Dim retGeom = WatershedDelineateForPoints(tempGDBPath, batchOutGrd, pFlowDirPtr, _
               layer.FullDataPathFC, exMessage)


            If retGeom Is Nothing Then
                If exMessage <> "" Then
                    ' Any helper detail follows the fixed sentence on a second line.
                    exMessage = "Watershed could not be delineated from the outlet points." & vbCrLf & exMessage
                Else
                    exMessage = "Watershed could not be delineated from the outlet points."
                End If
                DelineatefromMultipleInletsandOutlets = exMessage
                Exit Function
            Else
                ' pApUIDGen is always Nothing here, so the generator is created through its COM
                ' ProgID.
                If pApUIDGen Is Nothing Then
                    pApUIDGen = CreateObject("ESRI.PRIREFEN.ApUniqueIDMgr.ApUIDGen", "")

                End If
                Dim OIDVals() As Double
                OIDVals = Nothing
                If Not pApUIDGen Is Nothing Then
                    pApUIDGen.GetUniqueIDs(pApWshedLayer.Name,
                        pLWatershedPolygon, 1, OIDVals, "HYDROID", "", "")
                End If
                ' As in the polygon routine, a missing ID leads to creating the unique-ID tables
                ' in the watershed workspace, followed by one retry.
                If OIDVals Is Nothing And Not pApUIDGen Is Nothing Then
                    Dim tmpWS As IWorkspace
                    tmpWS = CType(pLWatershedPolygon, IDataset).Workspace
                    apProgMgr.CreateUniqueIdTables(tmpWS,
                                                apProgMgr.GetResString(ApKeyConstants.ApPath_Key),
                                                apProgMgr.GetResString(ApKeyConstants.ApUidConfig_Key),
                                                "LAYERKEY", "HYDROID", "LAYERNAME", "")
                    pApUIDGen.GetUniqueIDs(pApWshedLayer.Name,
                        pLWatershedPolygon, 1, OIDVals, "HYDROID", "", "")
                End If
                ' This check runs before the watershed edit session opens, so a missing HydroID
                ' writes no watershed; the tagged points stay as they are.
                If OIDVals Is Nothing Then
                    exMessage = "No HydroID could be obtained for the watershed."
                    DelineatefromMultipleInletsandOutlets = exMessage
                    Exit Function
                End If
                ' The watershed is written and saved in its own edit session before the points are
                ' touched. HYDROID is located by that literal field name.
                pGPUtilities.SetupEditSession(pLWatershedPolygon)
                pGeoDataset = retGeom

                pNewFeat = pLWatershedPolygon.CreateFeature
                pNewFeat.Shape = pGeoDataset
                pNewFeat.Value(pNewFeat.Fields.FindField("HYDROID")) = OIDVals(0)
                pNewFeat.Store()
                pGPUtilities.CleanupEditSession(False)
                ' WshdOid is ByRef and hands the stored feature's OID back to the caller.
                WshdOid = pNewFeat.OID

                ' Add back drainID to the points.

                pGPUtilities.SetupEditSession(pLWatershedPointFC)

                ' assign watershed drainID to the delineated inlet and outlets
                pQFilter4AHSave = New QueryFilter
                ' for delineating inlets

                pQFilter4AHSave.WhereClause = pDrainIDWpt.Name & " = " & "-99 "
                ' Every point with DRAINID -99 gets the watershed's HydroID, which links all
                ' inlets and outlets of this run to the one watershed and removes the tag. The
                ' non-recycling cursor gives each row its own feature object for Store.
                pFCursor = pLWatershedPointFC.Search(pQFilter4AHSave, False)
                pFeat = pFCursor.NextFeature
                While Not pFeat Is Nothing
                    pFeat.Value(pFeat.Fields.FindField(pDrainIDWpt.name)) = OIDVals(0)
                    pFeat.Store()
                    pFeat = pFCursor.NextFeature
                End While

                ' Release the cursors
                If Not (pFCursor Is Nothing) Then
                    Marshal.ReleaseComObject(pFCursor)
                    pFCursor = Nothing
                End If

                pGPUtilities.CleanupEditSession(False)

                DelineatefromMultipleInletsandOutlets = "Watershed delineated from inlet and outlet point(s)"
            End If

        Catch ex As Exception

            ' This aborts whichever edit session is open and discards its edits. Sessions already
            ' saved by earlier CleanupEditSession(False) calls, such as the copied points, stay
            ' saved, and the function's return stays Nothing.
            pGPUtilities.CleanupEditSession(True)
            exMessage = ex.ToString

        Finally
            'do the cleanup
            If Not (pFCursor Is Nothing) Then
                ' Finally releases the COM cursor, the query filter and the temporary workspace on
                ' every exit, including the early Exit Function returns.
                Marshal.ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If
            If Not (pQFilter4AHSave Is Nothing) Then
                Marshal.ReleaseComObject(pQFilter4AHSave)
                pQFilter4AHSave = Nothing
            End If
            If Not tempWrkSpc Is Nothing Then
                Marshal.ReleaseComObject(tempWrkSpc)
                tempWrkSpc = Nothing
            End If


        End Try

    End Function
End Class
