' Two shared functions on ArcHydroOp run batch watershed delineation from a batch point feature
' class, picking only the points whose BATCHDONE value is 0 or null. DelineateSubWatershedBatch
' copies each usable point into the subwatershed point class, optionally snapping it to the stream
' grid, and runs one Watershed tool over all of them. It then turns that grid into polygons,
' dissolves them into the subwatershed layer, and links points and polygons through HydroID,
' DrainID and Name. DelineateWatershedBatch instead passes each point in turn to
' DelineateAndStoreWatershed and records per point success (1) or failure (-1) in BATCHDONE.
' Option Strict Off lets interface casts such as IRasterLayer to IIdentify happen implicitly at
' run time.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.PRIREFEN.ApFramework
Imports System.Runtime.InteropServices
Imports System.IO


Partial Public Class ArcHydroOp

    ''' <summary>
    ''' Builds all subwatersheds in one Watershed run and returns a summary on success, or the text
    ''' also stored in exMessage on failure; dSnapNumCells is a snap distance counted in flow
    ''' direction cells.
    ''' </summary>
    Public Shared Function DelineateSubWatershedBatch(ByVal apLayers As ApLayers, ByVal dSnapNumCells As Double, ByVal debug As Integer, ByRef trackcancel As ITrackCancel, ByRef messages As IGPMessages, ByRef exMessage As String) As String
        Dim pFeatureCursor As IFeatureCursor
        Dim pWBatchFC As IFeatureCursor
        ' Declared outside the Try so the Finally block can restore the geoprocessor environment
        ' on every exit path.
        Dim pGeoProc As IGeoProcessor
        ' These three hold the geoprocessor settings as they were before this run; the Finally
        ' block writes them back.
        Dim addOutput As Boolean
        Dim snapRaster As String
        Dim sprevProcessExtent As String
        Try
            Dim pApUtilsGen As New ApUtilsGen
            Dim pGPUtilities2 As IGPUtilities2 = New GPUtilitiesClass
            Dim isInMem As Boolean
            Dim isInMem2 As Boolean
            Dim pathMsg As String
            Dim snapStatus As Integer

            'get input layer
            Dim pFdrApLayer As ApLayer

            '-------- get SG raster
            pFdrApLayer = apLayers.GetApLayerByTagName("FlowDirGrid")
            ' The flow direction layer decides whether a point is inside the usable grid, supplies
            ' the cell size and snap raster, and feeds the Watershed tool.
            Dim pFlowDirGrid As IRasterLayer = pFdrApLayer.pLayer
            Dim pFdrGeoDS As IGeoDataset = pFlowDirGrid.Raster

            ' The stream grid is the target for optional snapping and the grid whose cell centers
            ' every output point is moved to.
            Dim pStrmRaster = CType(apLayers.GetApLayerByTagName("StreamGrid").pLayer, IRasterLayer)
            Dim pStrmGeoDS As IGeoDataset = pStrmRaster.Raster

            '-------- get BP feature class and required fields
            Dim pBPApLayer As ApLayer = apLayers.GetApLayerByTagName("BatchPoint")
            Dim pInputFC As IFeatureClass = CType(pBPApLayer.pLayer, IFeatureLayer).FeatureClass
            Dim pApField As ApField = pBPApLayer.Fields.GetApFieldByTagName("NAME")
            Dim pApFieldBatchDone As ApField = pBPApLayer.Fields.GetApFieldByTagName("BATCHDONE")
            Dim pApFieldSnapon As ApField = pBPApLayer.Fields.GetApFieldByTagName("SNAPON")
            Dim pApFieldDescription As ApField = pBPApLayer.Fields.GetApFieldByTagName("DESCRIPTION")
            ' Field names come from the tag mapping of the ApLayer and are resolved to positions
            ' in the actual feature class.
            Dim idxNameField As Integer = pInputFC.FindField(pApField.Name)
            Dim idxBatchDoneField As Integer = pInputFC.FindField(pApFieldBatchDone.Name)
            Dim idxSnaponField As Integer = pInputFC.FindField(pApFieldSnapon.Name)
            Dim idxDescriptionField As Integer = pInputFC.FindField(pApFieldDescription.Name)

            '-------- get SP feature class and required fields.
            Dim pSPApLayer As ApLayer = apLayers.GetApLayerByTagName("SubwatershedPoint")
            Dim pOutputFC As IFeatureClass = CType(pSPApLayer.pLayer, IFeatureLayer).FeatureClass
            Dim pSubwatershedPointDrainID As ApField = pSPApLayer.Fields.GetApFieldByTagName("DRAINID")
            Dim pSubwatershedPointName As ApField = pSPApLayer.Fields.GetApFieldByTagName("NAME")
            Dim pSubwatershedPointDescription As ApField = pSPApLayer.Fields.GetApFieldByTagName("DESCRIPTION")
            Dim idxDrainIDField As Integer = pOutputFC.FindField(pSubwatershedPointDrainID.Name)
            Dim idxSpNameField As Integer = pOutputFC.FindField(pSubwatershedPointName.Name)
            Dim idxSpDescField As Integer = pOutputFC.FindField(pSubwatershedPointDescription.Name)

            ' The Subwatershed layer is where the Dissolve tool writes the final polygons.
            Dim pApLayer As ApLayer = apLayers.GetApLayerByTagName("Subwatershed")

            Dim pFldSubwatershedHydroid As ApField = pApLayer.Fields.GetApFieldByTagName("HYDROID")
            Dim pFldSubwatershedName = pApLayer.Fields.GetApFieldByTagName("NAME")

            'set search criteria for input batchpoints
            Dim pQF As IQueryFilter = New QueryFilterClass
            Dim strFieldName As String
            strFieldName = pApFieldBatchDone.Name
            ' With a field named BatchDone the clause is "BatchDone = 0 OR BatchDone IS NULL", so
            ' points already marked 1 or -1 are left out.
            pQF.WhereClause = strFieldName & " = 0 OR " & strFieldName & " IS NULL"

            ' The gap between the total count and the candidate count is reported as skipped in
            ' the summary.
            Dim fcTotal As Integer = pInputFC.FeatureCount(Nothing)
            Dim fcInputTotal As Integer = pInputFC.FeatureCount(pQF)

            ' This is later set to the number of dissolved polygons and is reported as the
            ' processed count.
            Dim featCountErr As Integer = 0

            pFeatureCursor = pInputFC.Search(pQF, False)
            Dim pFeature As IFeature

            ' The first feature is read before the loop so that an empty selection ends the run
            ' before any output is cleared.
            pFeature = pFeatureCursor.NextFeature
            If pFeature Is Nothing Then
                Dim sMsg As String = "There are no features with " & pApFieldBatchDone.AliasName & "=0 or Null in " & pBPApLayer.Name & "."
                exMessage = sMsg & ControlChars.NewLine & "No delineation will be performed."
                Return exMessage
            End If

            ' Points outside the flow direction grid get -1; the final update loop selects only 0
            ' or null, so these keep -1.
            Dim undelinated As Integer = -1

            'snap to mouth grid
            Dim i As Long

            ' The code treats a Nothing identify array, or a map tip reading "NoData", as a point
            ' that cannot be delineated.
            Dim pIdentify As IIdentify = pFlowDirGrid
            Dim pRasterProps As IRasterProps = pFdrGeoDS

            Dim dDistance As Double
            ' The snap distance is the larger cell dimension times the cell count; for 30 by 25
            ' cells and 5 cells it is 30 * 5 = 150 map units, and 0 cells disables snapping.
            dDistance = CDbl(IIf(pRasterProps.MeanCellSize.X > pRasterProps.MeanCellSize.Y, pRasterProps.MeanCellSize.X, pRasterProps.MeanCellSize.Y)) * dSnapNumCells

            Dim pIdentifyArray As IArray

            ' A scratch file geodatabase named AHTemp.gdb in the temp raster workspace receives
            ' SnapToGrid output; its folder also prefixes the temporary watershed raster.
            Dim tempGDBName As String = RasterHelper.GetTempRasterWorkspace("")
            Dim pWS2 As IWorkspace = pApUtilsGen.Try2OpenOrCreateFileGDB(tempGDBName, "AHTemp.gdb", 0, isInMem, Nothing, True)

            ' The output point class is emptied in its own edit session so it holds only this
            ' run's points, whose ObjectIDs later become the watershed zone values; any delete
            ' error is ignored.
            pGPUtilities2.SetupEditSession(pOutputFC)

            Try
                CType(pOutputFC, ITable).DeleteSearchedRows(Nothing)
            Catch ex As Exception
            End Try
            pGPUtilities2.CleanupEditSession(False)

            'set up edit session
            pGPUtilities2.SetupEditSession(pOutputFC)

            Dim pNewFeatBuff As IFeature
            While Not pFeature Is Nothing
                'original input point
                Dim pPoint As IPoint
                ' ShapeCopy returns a clone, so moving the point never changes the stored batch
                ' point geometry.
                pPoint = pFeature.ShapeCopy
                'point snapped to stream grid
                Dim pNewPtNameStrm As IPoint = pPoint

                ' Identify on the flow direction layer is the extent and NoData test for this
                ' point.
                pIdentifyArray = pIdentify.Identify(CType(pPoint, IGeometry))
                If Not pIdentifyArray Is Nothing Then
                    Dim pRasterIdentifyObj1 As IRasterIdentifyObj = pIdentifyArray.Element(0)
                    Dim sNameVal1 As String = pRasterIdentifyObj1.MapTip
                    If sNameVal1 <> "NoData" Then
                        'continue with delination
                        If dDistance > 0 AndAlso Not IsDBNull(pFeature.Value(idxSnaponField)) Then
                            ' Snapping is attempted only when the snap distance is positive and
                            ' SNAPON is exactly 1.
                            If pFeature.Value(idxSnaponField) = 1 Then
                                ' snap point to Stream grid if Stream grid exists and point is within defined distance and distance..
                                Dim pStrmIdentify As IIdentify = pStrmRaster
                                ' A point already on a stream cell is left where it is; only a
                                ' point on a NoData stream cell is searched toward the nearest
                                ' stream cell within the distance.
                                Dim pIdentifyArrayStrm As IArray = pStrmIdentify.Identify(pPoint)
                                If Not pIdentifyArrayStrm Is Nothing Then
                                    Dim pRINameStrm As IRasterIdentifyObj = pIdentifyArrayStrm.Element(0)
                                    Dim sNameValStrm As String = pRINameStrm.MapTip
                                    If sNameValStrm = "NoData" Then
                                        'this point does not intersect with stream grid- need to snap to stream grid
                                        pNewPtNameStrm = RasterHelper.SnapToGrid(pPoint, pStrmGeoDS, dDistance, pWS2, snapStatus, Nothing, True, 0)
                                    End If
                                End If
                            End If
                        End If
                        'put the point into the middle of the cell
                        pNewPtNameStrm = pApUtilsGen.SnapToCellCenter(pNewPtNameStrm, CType(pStrmGeoDS, IRaster))
                        ' Every point inside the flow direction grid yields one subwatershed
                        ' point, whether or not it was snapped.
                        pNewFeatBuff = pOutputFC.CreateFeature
                        pNewFeatBuff.Shape = pNewPtNameStrm
                        ' The batch point's NAME is carried here and later copied onto the
                        ' matching polygon.
                        pNewFeatBuff.Value(idxSpNameField) = pFeature.Value(idxNameField)
                        pNewFeatBuff.Value(idxSpDescField) = pFeature.Value(idxDescriptionField)
                        pNewFeatBuff.Store()

                    Else
                        'Error Point is not within Flow Direction grid extent. - no delineation performed on this point
                        pFeature.Value(idxBatchDoneField) = undelinated

                    End If 'end no data check
                Else
                    'Error Point is not within Flow Direction grid extent. - no delineation performed on this point
                    pFeature.Value(idxBatchDoneField) = undelinated

                End If 'end identify array check

                ' Points marked -1 keep that value; other candidates keep 0 or null until the
                ' final loop sets them to 1.
                pFeature.Store()

                i = i + 1
                ' After 5000 points the edit session is closed and reopened to keep each session
                ' small; i starts at 0 as a default Long.
                If i = 5000 Then
                    ' In case too many edits in 1 edit sessions
                    pGPUtilities2.CleanupEditSession(False)
                    'set up edit session
                    pGPUtilities2.SetupEditSession(pOutputFC)

                    ' reset counter
                    i = 0
                End If

                'Get next BP features
                pFeature = pFeatureCursor.NextFeature
            End While

            ' operations complete - clean up
            pGPUtilities2.CleanupEditSession(False)

            ' The cursor is released before geoprocessing so it holds no reference to the input
            ' class.
            If Not pFeatureCursor Is Nothing Then
                Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If

            ' An empty output class means every candidate point fell outside the flow direction
            ' grid or on NoData.
            If pOutputFC.FeatureCount(Nothing) = 0 Then
                exMessage = "No delineation was performed. Check the extent of the input grids."
                Return exMessage
            End If

            pGeoProc = New GeoProcessorClass()

            ' The current AddOutputsToMap value is saved so that the intermediate outputs stay off
            ' the map and the setting can be restored in Finally.
            addOutput = pGeoProc.AddOutputsToMap
            pGeoProc.AddOutputsToMap = False

            If Not messages Is Nothing Then messages.AddMessage("Assigning HydroIDs to subwatershedpoint features...")
            'Assign HydroIDs

            Dim pVarArrayAssign As IVariantArray = New VarArrayClass
            pVarArrayAssign.Add(pSPApLayer.FullDataPathFC)
            pVarArrayAssign.Add("OVERWRITE_NO")
            ' HydroIDs are given to the new subwatershed points; OVERWRITE_NO keeps any HydroID
            ' that is already set.
            pGeoProc.Execute("AssignHydroID_archydro", pVarArrayAssign, trackcancel)

            ' A unique name is taken from a temporary file name without its extension and appended
            ' straight onto the temp workspace path.
            Dim rasterResult As String = System.IO.Path.GetFileNameWithoutExtension(System.IO.Path.GetTempFileName())
            rasterResult = tempGDBName & rasterResult
            If Not pFdrGeoDS Is Nothing Then
                Dim sProcessExtent As String
                ' The extent string has the form "XMin YMin XMax YMax", for example "0 0 3000
                ' 2000", and it limits processing to the flow direction grid.
                sProcessExtent = pFdrGeoDS.Extent.XMin & " " & pFdrGeoDS.Extent.YMin & " " & pFdrGeoDS.Extent.XMax & " " & pFdrGeoDS.Extent.YMax
                sprevProcessExtent = pGeoProc.GetEnvironmentValue("Extent")
                pGeoProc.SetEnvironmentValue("Extent", sProcessExtent)
            End If

            snapRaster = pGeoProc.GetEnvironmentValue("SnapRaster")
            ' Snapping to the flow direction layer aligns the watershed raster cells with the
            ' input grid.
            pGeoProc.SetEnvironmentValue("SnapRaster", pFlowDirGrid.Name)

            Dim pVarArray As IVariantArray = New VarArrayClass
            If Not messages Is Nothing Then messages.AddMessage("Performing delineation...")
            pVarArray.Add(pFdrApLayer.FullDataPathFC)
            pVarArray.Add(pSPApLayer.FullDataPathFC)
            pVarArray.Add(rasterResult)
            pVarArray.Add(pOutputFC.OIDFieldName)
            ' The pour point field is the ObjectID, so each watershed zone value equals the
            ' ObjectID of its subwatershed point, which the gridcode lookup below relies on.
            pGeoProc.Execute("Watershed_sa", pVarArray, trackcancel)

            'next polygonize the watersheds
            If Not messages Is Nothing Then messages.AddMessage("Converting the subwatershed grid into polygons...")
            ' The scratch geodatabase is opened again to obtain its workspace path for the polygon
            ' output.
            Dim pWS As IWorkspace = pApUtilsGen.Try2OpenOrCreateFileGDB(tempGDBName, "AHTemp.gdb", 0, isInMem2, Nothing, True)

            Dim tempFGDBName As String = System.IO.Path.GetFileNameWithoutExtension(System.IO.Path.GetTempFileName)
            Dim tempFGDB As String
            ' The polygon output path is the workspace path, a backslash and a fresh temporary
            ' name.
            tempFGDB = pWS.PathName & "\" & tempFGDBName

            'Call the ConterToPolygon function using ArcMap environment variables
            pVarArray = New VarArrayClass
            pVarArray.Add(rasterResult)
            pVarArray.Add(tempFGDB)
            pVarArray.Add("NO_SIMPLIFY")
            pVarArray.Add("VALUE")
            ' Raster to polygon with NO_SIMPLIFY keeps cell edges and stores each zone value in a
            ' field named gridcode.
            pGeoProc.Execute("RasterToPolygon_conversion", pVarArray, trackcancel)

            If Not messages Is Nothing Then messages.AddMessage("Dissolving subwatershed polygons...")
            Dim rslWksFullDataPath As String
            ' pathMsg receives any message from the path lookup; the returned path is the dissolve
            ' target.
            rslWksFullDataPath = GDBHelper.GetApLayerFullPath(pApLayer, pathMsg)

            ' Only the dissolved subwatershed output is added to the map; the setting is turned
            ' off again just after.
            pGeoProc.AddOutputsToMap = True
            pVarArray = New VarArrayClass
            pVarArray.Add(tempFGDB)
            pVarArray.Add(rslWksFullDataPath)
            pVarArray.Add("gridcode")
            pVarArray.Add("")
            pVarArray.Add("MULTI_PART")
            ' Dissolving on gridcode with MULTI_PART gives one feature per pour point even when
            ' its zone is split into pieces.
            pGeoProc.Execute("Dissolve_management", pVarArray, trackcancel)

            pGeoProc.AddOutputsToMap = False
            'Add HYDROID and NAME fields to watershed polygon features if they do not exist
            If Not GDBHelper.AddFieldGP(pApLayer, "HYDROID", exMessage) Then Return exMessage
            If Not GDBHelper.AddFieldGP(pApLayer, "NAME", exMessage) Then Return exMessage

            If Not messages Is Nothing Then messages.AddMessage("Assigning HydroIDs to subwatershed features...")
            pVarArray = New VarArrayClass
            pVarArray.Add(pApLayer.FullDataPathFC)
            pVarArray.Add("OVERWRITE_NO")
            ' HydroIDs are assigned to the new polygons so they can be copied to the points'
            ' DrainID.
            pGeoProc.Execute("AssignHydroID_archydro", pVarArray, trackcancel)

            Dim pBatchFClass As IFeatureClass

            Try
                ' The dissolved class is opened from its path because Dissolve created it as a new
                ' dataset.
                pBatchFClass = pGPUtilities2.OpenFeatureClassFromString(rslWksFullDataPath)
            Catch ex As Exception
                exMessage = "Subwatershed feature class does not exist."
                Return exMessage
            End Try

            pGPUtilities2.SetupEditSession(pBatchFClass)

            ' The polygon count stands for processed points; with 10 candidates and 8 polygons the
            ' summary says 8 processed and 2 failed.
            featCountErr = pBatchFClass.FeatureCount(Nothing)

            Dim idxGridcode As Long
            idxGridcode = pBatchFClass.FindField("gridcode")

            Dim idxWatershedHydroID As Long
            idxWatershedHydroID = pBatchFClass.FindField(pFldSubwatershedHydroid.Name)

            Dim idxWatershedName As Integer
            idxWatershedName = pBatchFClass.FindField(pFldSubwatershedName.Name)

            ' A missing HydroID field would leave nothing to copy to DrainID, so the run stops.
            If idxWatershedHydroID = -1 Then
                exMessage = "HydroID field is not found  " & pApLayer.Name & "!"
                Return exMessage
            End If

            Dim idxDrainID As Long
            idxDrainID = pOutputFC.FindField(pSubwatershedPointDrainID.Name)

            If idxDrainID = -1 Then
                exMessage = "DrainID field is not found  " & pSPApLayer.Name & "!"
                Return exMessage
            End If

            ' Each polygon is matched to its pour point through gridcode, which holds that point's
            ' ObjectID.
            pWBatchFC = pBatchFClass.Search(Nothing, False)

            Dim pWBatchPoly As IFeature

            pWBatchPoly = pWBatchFC.NextFeature
            'copy HydroID to DrainID field and copy Name to subwatershed feature class
            Dim lGridcodeValue As Long
            Dim pDrainPoint As IFeature
            If Not messages Is Nothing Then messages.AddMessage("Populating attributes...")
            i = 0

            While Not pWBatchPoly Is Nothing
                lGridcodeValue = pWBatchPoly.Value(idxGridcode)

                'Get drainage point
                pDrainPoint = pOutputFC.GetFeature(lGridcodeValue)
                If Not pDrainPoint Is Nothing Then
                    ' The link runs both ways: the point takes the polygon's HydroID as DrainID,
                    ' and the polygon takes the point's NAME.
                    pDrainPoint.Value(idxDrainID) = pWBatchPoly.Value(idxWatershedHydroID)
                    pWBatchPoly.Value(idxWatershedName) = pDrainPoint.Value(idxSpNameField)
                    pDrainPoint.Store()
                    pWBatchPoly.Store()
                End If

                i = i + 1
                If i = 5000 Then
                    ' In case too many edits in 1 edit sessions
                    pGPUtilities2.CleanupEditSession(False)

                    'set up edit session
                    pGPUtilities2.SetupEditSession(pBatchFClass)

                    ' reset counter
                    i = 0
                End If

                'Get next subwatershed feature
                pWBatchPoly = pWBatchFC.NextFeature
            End While

            ' operations complete - clean up
            pGPUtilities2.CleanupEditSession(False)

            If Not pWBatchFC Is Nothing Then
                Marshal.ReleaseComObject(pWBatchFC)
                pWBatchFC = Nothing
            End If

            ' Final pass: every candidate that was not marked -1 above is now set to 1, whether or
            ' not it produced a polygon.
            pGPUtilities2.SetupEditSession(pInputFC)
            ' final loop to update BatchDone field

            pQF = New QueryFilterClass
            strFieldName = pApFieldBatchDone.Name
            ' The same 0-or-null filter is run again, so -1 points are not selected.
            pQF.WhereClause = strFieldName & " = 0 OR " & strFieldName & " IS NULL"

            pFeatureCursor = pInputFC.Search(pQF, False)
            If Not messages Is Nothing Then messages.AddMessage("Updating BatchDone in input Batch Point feature class...")

            pFeature = pFeatureCursor.NextFeature
            i = 0

            While Not pFeature Is Nothing

                pFeature.Value(idxBatchDoneField) = 1

                ' store the batch point
                pFeature.Store()

                i = i + 1
                If i = 5000 Then
                    'In case too many edits in 1 edit sessions
                    pGPUtilities2.CleanupEditSession(False)
                    pGPUtilities2.SetupEditSession(pInputFC)

                    i = 0
                End If
                'Get next BP features
                pFeature = pFeatureCursor.NextFeature

            End While

            If Not pFeatureCursor Is Nothing Then
                Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If

            ' operations complete - clean up
            pGPUtilities2.CleanupEditSession(False)

            If Not messages Is Nothing Then messages.AddMessage("Deleting gridcode field in subwatershed feature class...")
            'Delete Grid Code field
            pVarArray = New VarArrayClass
            pVarArray.Add(pApLayer.FullDataPathFC)
            pVarArray.Add("gridcode")
            ' gridcode is dropped once the point-to-polygon link has been copied into DrainID.
            pGeoProc.Execute("DeleteField_management", pVarArray, trackcancel)

            ' Skipped means points already marked before the run, that is fcTotal minus
            ' fcInputTotal.
            Return "Batch subwatershed delineation successfully completed!" & ControlChars.NewLine & CStr(featCountErr) & " point(s) processed, " & CStr(fcInputTotal - featCountErr) & " failed and " & CStr(fcTotal - fcInputTotal) & " skipped (BatchDone<>0)."

        Catch ex As Exception
            ' Any exception ends the run; its text is both returned and placed in exMessage.
            exMessage = ex.Message
            Return exMessage
        Finally
            'restore enviroment
            If Not pGeoProc Is Nothing Then
                ' The saved map-output, snap raster and extent settings are restored whether the
                ' run succeeded or failed.
                pGeoProc.AddOutputsToMap = addOutput
                pGeoProc.SetEnvironmentValue("SnapRaster", snapRaster)
                pGeoProc.SetEnvironmentValue("Extent", sprevProcessExtent)
            End If
            ' Cursors are released again here for runs that left early or threw before their
            ' normal release.
            If Not pFeatureCursor Is Nothing Then
                Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If

            If Not pWBatchFC Is Nothing Then
                Marshal.ReleaseComObject(pWBatchFC)
                pWBatchFC = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Delineates one watershed per candidate batch point by calling DelineateAndStoreWatershed,
    ''' optionally after clearing the Watershed and WatershedPoint classes, and returns counts of
    ''' successes and failures.
    ''' </summary>
    Public Overloads Shared Function DelineateWatershedBatch(ByVal apLayers As ApLayers, ByVal clearfeatures As Boolean, ByVal dSnapDist As Double, ByVal debug As Integer, ByRef trackcancel As ITrackCancel, ByRef messages As IGPMessages, ByRef exMessage As String) As String
        ' The tick count is the start time for the timing text in progress messages and is reset
        ' after each message.
        Dim ddt As Long = Date.Now.Ticks
        Dim pFeatureCursor As IFeatureCursor
        ' Declared outside the Try so Finally can release these classes; they are assigned only
        ' when clearfeatures is True.
        Dim pWatershedFC As IFeatureClass
        Dim pWatershedPointFC As IFeatureClass
        Try
            'generate watershed based on watershedpoint

            Dim movedCount As Integer = 0
            Dim errCount As Integer = 0

            Dim pGPUtilities2 As IGPUtilities2 = New GPUtilitiesClass

            ' delete existing watershed polygons and watershed points
            If clearfeatures Then
                Dim pWatershedFeaLayer As IFeatureLayer
                Dim pWshApLayer As ApLayer = apLayers.GetApLayerByTagName("Watershed")
                pWatershedFeaLayer = pWshApLayer.pLayer
                Try
                    ' If the layer gives no feature class or throws, the class is opened from the
                    ' layer's data path instead.
                    If Not pWatershedFeaLayer Is Nothing Then pWatershedFC = pWatershedFeaLayer.FeatureClass
                Catch ex As Exception
                    pWatershedFC = Nothing
                End Try
                If pWatershedFC Is Nothing Then pWatershedFC = pGPUtilities2.OpenFeatureClassFromString(pWshApLayer.FullDataPathFC)

                Dim pTable As ITable = pWatershedFC
                pGPUtilities2.SetupEditSession(pWatershedFC)
                ' DeleteSearchedRows with no filter removes every row, inside a short edit session
                ' of its own.
                pTable.DeleteSearchedRows(Nothing)
                pGPUtilities2.CleanupEditSession(False)

                Dim pWatershedPointFeaLayer As IFeatureLayer
                pWshApLayer = apLayers.GetApLayerByTagName("WatershedPoint")
                pWatershedPointFeaLayer = pWshApLayer.pLayer
                Try
                    If Not pWatershedPointFeaLayer Is Nothing Then pWatershedPointFC = pWatershedPointFeaLayer.FeatureClass
                Catch ex As Exception
                    pWatershedPointFC = Nothing
                End Try
                If pWatershedPointFC Is Nothing Then pWatershedPointFC = pGPUtilities2.OpenFeatureClassFromString(pWshApLayer.FullDataPathFC)


                Dim pTable2 As ITable = pWatershedPointFC
                pGPUtilities2.SetupEditSession(pWatershedPointFC)
                pTable2.DeleteSearchedRows(Nothing)
                pGPUtilities2.CleanupEditSession(False)

            End If
            'get input layer

            Dim pApLayer As ApLayer = apLayers.GetApLayerByTagName("BatchPoint")

            Dim pInputFC As IFeatureClass = CType(pApLayer.pLayer, IFeatureLayer).FeatureClass
            Dim pGeoDS As IGeoDataset = pInputFC

            ' Field indexes are refreshed against the real class; the checks below for a missing
            ' index (-1) skip NAME, DESCRIPTION or SNAPON when absent.
            pApLayer.Fields.UpdateFieldsIndex(pInputFC)
            Dim pApFieldBatchDone As ApField = pApLayer.Fields.GetApFieldByTagName("BATCHDONE")
            Dim pApField As ApField = pApLayer.Fields.GetApFieldByTagName("NAME")
            Dim pApDescription As ApField = pApLayer.Fields.GetApFieldByTagName("DESCRIPTION")
            Dim pSnapon As ApField = pApLayer.Fields.GetApFieldByTagName("SNAPON")
            Dim idxBatchDoneField As Integer = pApFieldBatchDone.index
            Dim idxNameField As Integer = pApField.index
            Dim idxDescriptionField As Integer = pApDescription.index
            Dim idxSnaponField As Integer = pSnapon.index

            Dim fcInputTotal As Integer
            Dim fcDone As Integer
            fcDone = 0

            'set search criteria for input batchpoints
            Dim pQF As IQueryFilter = New QueryFilterClass
            ' With a field named BATCHDONE the clause is "BATCHDONE=0 OR BATCHDONE IS NULL".
            pQF.WhereClause = pApFieldBatchDone.Name & "=" & 0 & " OR " & pApFieldBatchDone.Name & " IS NULL"
            fcInputTotal = pInputFC.FeatureCount(pQF)

            'output delineation polygons
            Dim pStepProg As IStepProgressor
            Try
                If Not trackcancel Is Nothing Then
                    ' The progressor is optional; if trackcancel cannot be cast, the error is
                    ' swallowed and pStepProg stays Nothing.
                    pStepProg = CType(trackcancel, IStepProgressor)
                End If
            Catch ex As Exception
            End Try
            ' The progress bar is shown only when more than one point is to be processed.
            If fcInputTotal > 1 AndAlso Not pStepProg Is Nothing Then
                pStepProg.MinRange = 0
                pStepProg.MaxRange = fcInputTotal
                pStepProg.StepValue = 1
                pStepProg.Message = "Generating watershed..."
                pStepProg.Position = 0
                pStepProg.Show()
            End If

            'get a set of input batchpoints to process
            pFeatureCursor = pInputFC.Search(pQF, False)

            'process set of input batchpoints
            Dim pFeature As IFeature
            pFeature = pFeatureCursor.NextFeature
            ' fcDone is the 1-based position of the current point shown in messages, for example
            ' "batchpoint 3 of 12".
            fcDone = 1

            ' The preparation time message appears only when bit 1 of ProgDebugLevel is set.
            If Not messages Is Nothing AndAlso (ApConfigBasic.ProgDebugLevel And 1) = 1 Then
                Dim oldMsg As String = "Done. Preparation for pointbypoint delineation. ddt=" & ApConfigBasic.GetDSMsg(ddt, -1, 10000000, "0.00", "s")
                messages.AddMessage(oldMsg)
                ddt = Date.Now.Ticks

            End If
            ' One temp raster workspace is looked up once and passed to every delineation.
            Dim tempDir As String = RasterHelper.GetTempRasterWorkspace("")

            While Not pFeature Is Nothing
                If Not messages Is Nothing Then
                    ' dt is the time since the previous message, which is roughly how long the
                    ' previous point took.
                    messages.AddMessage("Delineating watershed for batchpoint " & fcDone & " of " & fcInputTotal & ". dt=" & ApConfigBasic.GetDSMsg(ddt, -1, 10000000, "0.00", "s"))
                    ddt = Date.Now.Ticks

                End If
                If Not pStepProg Is Nothing Then
                    pStepProg.Message = "Delineating watershed for batchpoint " & fcDone & " of " & fcInputTotal & "."
                End If

                Dim userSubId As String
                Dim userName As String
                Dim pSummingThreshold As Double
                Dim pointLoc As IPoint
                'get point

                userSubId = ""
                ' Locals declared inside a VB loop keep their value across iterations, so these
                ' are reset to keep one point's values from leaking into the next.
                userName = ""
                pSummingThreshold = 0.0
                pointLoc = pFeature.ShapeCopy

                ' NAME is passed as userSubId and DESCRIPTION as userName; null or missing fields
                ' leave them empty.
                If idxNameField > -1 AndAlso Not IsDBNull(pFeature.Value(idxNameField)) Then userSubId = pFeature.Value(idxNameField)
                If idxDescriptionField > -1 AndAlso Not IsDBNull(pFeature.Value(idxDescriptionField)) Then userName = pFeature.Value(idxDescriptionField)


                If idxSnaponField > -1 AndAlso Not IsDBNull(pFeature.Value(idxSnaponField)) Then
                    ' Only a numeric SNAPON equal to 1 turns on snapping with dSnapDist; a value
                    ' of 2 or non-numeric text gives a threshold of 0.
                    If IsNumeric(pFeature.Value(idxSnaponField)) AndAlso CDbl(pFeature.Value(idxSnaponField)) = 1 Then
                        pSummingThreshold = dSnapDist
                    End If
                End If
                ' exMessage is cleared first because an empty message after the call is the only
                ' success signal.
                exMessage = ""
                DelineateAndStoreWatershed(pointLoc, apLayers, userSubId, userName, pSummingThreshold, 0, 0, trackcancel, messages, exMessage, tempDir)

                If exMessage <> "" AndAlso Not messages Is Nothing Then
                    messages.AddMessage(exMessage)
                End If
                ' A short edit session on the input class is opened and closed for each point so
                ' its BATCHDONE result is saved right away.
                pGPUtilities2.SetupEditSession(pInputFC)
                If exMessage = "" Then
                    movedCount = movedCount + 1
                    pFeature.Value(idxBatchDoneField) = 1  'set batchpoint to allbatched and delineated
                Else
                    errCount = errCount + 1
                    pFeature.Value(idxBatchDoneField) = -1
                End If

                pFeature.Store()
                pGPUtilities2.CleanupEditSession(False)

                fcDone = fcDone + 1
                If Not pStepProg Is Nothing Then pStepProg.Step()
                pFeature = pFeatureCursor.NextFeature
            End While

            'finish
            If Not pStepProg Is Nothing Then pStepProg.Hide()

            ' The last point's error text is cleared so callers do not mistake a finished batch
            ' for a failure.
            exMessage = ""

            Dim smsg As String = movedCount & " watershed(s) successfully delineated."
            If errCount > 0 Then smsg &= ControlChars.NewLine & errCount & " delineation(s) failed."

            Return smsg

        Catch ex As Exception
            exMessage = ex.Message
            Return exMessage
        Finally
            ' Releasing these COM objects drops the cursor and class references even when the loop
            ' ended by an exception.
            If Not pFeatureCursor Is Nothing Then
                Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If

            If Not pWatershedFC Is Nothing Then
                Marshal.ReleaseComObject(pWatershedFC)
                pWatershedFC = Nothing
            End If

            If Not pWatershedPointFC Is Nothing Then
                Marshal.ReleaseComObject(pWatershedPointFC)
                pWatershedPointFC = Nothing
            End If
        End Try

    End Function
End Class
