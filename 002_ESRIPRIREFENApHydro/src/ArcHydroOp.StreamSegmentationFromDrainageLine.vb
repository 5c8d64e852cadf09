' Builds the link grids of a stream network from layers looked up by tag name.
' StreamSegmentationFromDrainageLine samples each drainage line at a fixed step and reduces the
' samples to distinct HydroDEM cell centers. It stores those cells as points carrying the line's
' ID and rasterizes the points into the StreamLink grid. CombineStreamLinkAndSinkLink reads that
' StreamLink grid and merges it with the SinkLink grid into LinkGrid, offsetting stream values so
' the two ID sets do not collide. CombineStreamLinkAndSinkLinkOld builds LinkGrid through a chain
' of Spatial Analyst tools in a temporary workspace. Each function reports success or the
' exception text through its return value and exMessage instead of throwing, and restores any
' environment it changed.
Imports System.Collections.Generic
Imports System.IO
Imports Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Strings


#Region "ArcGIS References"
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto

Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.SpatialAnalyst

Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.PRIREFEN.ApFramework


#End Region

Partial Public Class ArcHydroOp

#Region "Modules"

#Region "Stream Segmentation"
    'This function generates the grid points for the digitized river as per the grid size condition.
    Public Shared Function StreamSegmentationFromDrainageLine(ByVal apLayers As ApLayers, ByVal stepSize As Double, ByVal debug As Integer, ByRef trackcancel As ITrackCancel, ByRef messages As IGPMessages, ByRef exMessage As String) As String
        Dim strMessage As String
        ' Declared outside the Try so that Finally can restore the previous default raster
        ' environment whenever one was set up.
        Dim enviromentSettings As IRasterAnalysisEnvironment = Nothing
        Dim pFeatureCursor As IFeatureCursor = Nothing

        ' Opens the edit sessions on the point feature class. The same object is used for the
        ' 5000-point batching and for abandoning edits in the Catch block.
        Dim pGPUtilities As IGPUtilities2 = New GPUtilitiesClass
        Dim apUtils As New ApUtilsGen

        Dim dbHelper As New GDBHelper
        Try
            Dim pSourceDS As IGeoDataset
            Dim hydroDEM As ApLayer = apLayers.GetApLayerByTagName("HydroDEM")
            ' HydroDEM defines the cell grid. Sampled points are snapped to its cells, and the
            ' environment for the output grid is set up from this dataset.
            pSourceDS = CType(CType(hydroDEM.pLayer, IRasterLayer).Raster, IGeoDataset)

            'Open feature class
            Dim grpDrainageLine As ApLayer = apLayers.GetApLayerByTagName("DrainageLine")
            Dim fc As IFeatureClass = CType(grpDrainageLine.pLayer, IFeatureLayer).FeatureClass()
            ' Field indexes are refreshed against the opened feature classes before any
            ' ApField.index is read from these layers below.
            grpDrainageLine.Fields.UpdateFieldsIndex(fc)

            'Open feature class
            Dim layerHydroPoints As ApLayer = apLayers.GetApLayerByTagName("HydroRiverPoints")
            Dim fc_Points As IFeatureClass = CType(layerHydroPoints.pLayer, IFeatureLayer).FeatureClass()
            layerHydroPoints.Fields.UpdateFieldsIndex(fc_Points)

            Dim layerHydroLinks As ApLayer = apLayers.GetApLayerByTagName("StreamLink")
            'Calculate the total number of features and number of features in the array
            pFeatureCursor = fc.Search(Nothing, False)
            Dim pFeature As IFeature
            pFeature = pFeatureCursor.NextFeature()
            Dim nTotFeature As Long = fc.FeatureCount(Nothing)
            Dim nFeature As Long = 0
            Dim Length As Double
            Dim pPolylineNew As ICurve
            Dim pPoint1 As IPoint
            Dim pPoint2 As IPoint

            ' Maps each line's ID to the ordered list of distinct cell-center points sampled along
            ' that line. The first loop fills it and the second loop writes it out.
            Dim Hash As New Hashtable
            messages.AddMessage("Generating grid points for the digitized hydroRivers..")
            Dim pPoint As IPoint
            Dim pArrayList As ArrayList
            Dim cur_Length, Cellsize As Double
            Dim strCoord As String
            Dim pSubset_Curve As ICurve
            Dim pHash_SameCell As Hashtable
            Dim franID_Value As Object
            Dim fld_InputFeature, fld_LinkID As ApField
            Dim LinkID_Value As Long

            Dim snapped_from_x, snapped_from_y, snapped_to_x, snapped_to_y As Double
            Dim snapped_to_pt_cell_center As IPoint
            Dim prev_to_pt_cell_center As IPoint


            'select field having streamID and linkID
            fld_InputFeature = grpDrainageLine.Fields.GetApFieldByTagName("HYDROID")
            fld_LinkID = layerHydroPoints.Fields.GetApFieldByTagName("LINKID")
            ' Holds the column index of LINKID, not a link value. It is used as the field position
            ' when the points are stored.
            LinkID_Value = fld_LinkID.index

            Cellsize = RasterHelper.GetMeanCellSize(CType(pSourceDS, IRaster), exMessage)

            'get the extent of raster 
            Dim pEnv As IEnvelope
            pEnv = pSourceDS.Extent
            ' QueryCoords returns XMin, YMin, XMax and YMax of the raster extent. Only XMin and
            ' YMax are passed on to CheckSameCell.
            pEnv.QueryCoords(snapped_from_x, snapped_from_y, snapped_to_x, snapped_to_y)

            nFeature = 0
            While Not pFeature Is Nothing

                nFeature += 1
                pArrayList = New ArrayList()
                ' A fresh key set for each feature, so a cell is listed at most once per line. The
                ' same cell can still appear under two different lines.
                pHash_SameCell = New Hashtable
                ' ShapeCopy is used so that taking subcurves cannot alter the feature's stored
                ' geometry.
                pPolylineNew = pFeature.ShapeCopy
                ' A zero-length line adds no entry to Hash, so it produces no points and no grid
                ' cells.
                If pPolylineNew.Length > 0 Then

                    pPoint1 = pPolylineNew.FromPoint
                    pPoint2 = pPolylineNew.ToPoint
                    Length = pPolylineNew.Length

                    prev_to_pt_cell_center = apUtils.SnapToCellCenter(pPoint1, CType(pSourceDS, IRaster))
                    ' The key joins X and Y formatted to two decimals. For example, a center at
                    ' X=1234.5, Y=678.25 gives "1234.50678.25".
                    strCoord = Format(prev_to_pt_cell_center.X, "0.00") + Format(prev_to_pt_cell_center.Y, "0.00")

                    pArrayList.Add(prev_to_pt_cell_center)
                    pHash_SameCell.Add(strCoord, strCoord)

                    ' this value is for the inputFeature named fcDrainageLine: we assigned feature oid to value for field hydroId
                    franID_Value = pFeature.Value(fld_InputFeature.index)

                    ' A null HYDROID falls back to the feature's OID. Otherwise Val converts the
                    ' value to a Double, so "12" and 12 both give 12.
                    If IsDBNull(franID_Value) Then
                        franID_Value = pFeature.OID
                    Else
                        franID_Value = Val(franID_Value)
                    End If

                    ' Sampling walks the line in stepSize increments. With Length 100 and stepSize
                    ' 30, the subcurves are 0–30, 30–60 and 60–90, so points are taken at 0, 30
                    ' and 60. If stepSize is at least Length, only the start cell is kept.
                    cur_Length = stepSize
                    Dim previous_length As Double = 0


                    While cur_Length < Length

                        ' The False argument means the two bounds are distances along the curve,
                        ' not ratios. The subcurve's FromPoint is therefore the point at
                        ' previous_length.
                        pPolylineNew.GetSubcurve(previous_length, cur_Length, False, pSubset_Curve)
                        pPoint = pSubset_Curve.FromPoint
                        snapped_to_pt_cell_center = apUtils.SnapToCellCenter(pPoint, CType(pSourceDS, IRaster))

                        ' A sample is considered only when CheckSameCell returns False for its
                        ' snapped center. CheckSameCell is given the raster's XMin/YMax, the
                        ' line's end point and the cell size.
                        If RasterHelper.CheckSameCell(snapped_from_x, snapped_to_y, pPoint2, snapped_to_pt_cell_center, Cellsize, exMessage) = False Then
                            strCoord = Format(snapped_to_pt_cell_center.X, "0.00") + Format(snapped_to_pt_cell_center.Y, "0.00")

                            ' Skips cells already recorded for this line. This keeps the list in
                            ' walking order without repeats.
                            If pHash_SameCell.ContainsKey(strCoord) = False Then
                                pArrayList.Add(snapped_to_pt_cell_center)
                                pHash_SameCell.Add(strCoord, strCoord)
                            End If
                            prev_to_pt_cell_center = snapped_to_pt_cell_center
                        End If
                        previous_length = cur_Length
                        cur_Length += stepSize
                    End While
                    ' Hashtable.Add throws if two lines yield the same ID. The outer Catch then
                    ' abandons the edits and returns the exception text.
                    Hash.Add(franID_Value, pArrayList)
                    pArrayList = Nothing
                    pHash_SameCell = Nothing
                End If
                pFeature = pFeatureCursor.NextFeature()

            End While
            Dim Keys As ICollection = Hash.Keys
            Dim nTotKeys As Long = Keys.Count
            Dim Key As Object
            Dim n As Long
            Dim count As Long = 0
            ' Points are written inside an edit session that is committed and reopened in batches.
            pGPUtilities.SetupEditSession(CType(fc_Points, IClass))
            nFeature = 0
            messages.AddMessage("Storing HydroRiver Points...")

            For Each Key In Keys
                nFeature += 1

                ' Hashtable key order is not the order the features were read. Within one key, the
                ' points keep their order along the line.
                pArrayList = CType(Hash(Key), ArrayList)
                For n = 0 To pArrayList.Count - 1
                    pPoint1 = CType(pArrayList(CInt(n)), IPoint)
                    ' A new point is created with copied coordinates, so the stored shape is
                    ' independent of the object held in the list.
                    pPoint = New PointClass
                    pPoint.PutCoords(pPoint1.X, pPoint1.Y)

                    Dim pFeatureBuffer_Point As IFeature = fc_Points.CreateFeature
                    pFeatureBuffer_Point.Shape = pPoint
                    ' Every cell of one line gets the same LINKID, which is the line's ID
                    ' converted back to a number by Val.
                    pFeatureBuffer_Point.Value(LinkID_Value) = Val(Key)
                    pFeatureBuffer_Point.Store()
                    count = count + 1
                    ' Commits every 5000 stored points and reopens the session. For example, 12000
                    ' points are committed at 5000 and 10000, and the final 2000 are committed
                    ' after the loops.
                    If (count = 5000) Then
                        pGPUtilities.CleanupEditSession(False)
                        pGPUtilities.SetupEditSession(CType(fc_Points, IClass))
                        count = 0
                    End If
                Next
            Next
            ' Commits whatever remains after the last full batch.
            pGPUtilities.CleanupEditSession(False)

            Dim pGeoDataset As IGeoDataset = pSourceDS
            Dim strPass As String
            Dim pWorkspace As IWorkspace = Nothing
            ' Makes the environment derived from HydroDEM the default for the conversion below.
            ' Finally restores the previous one.
            enviromentSettings = _
                RasterHelper.SetNewDefaultEnvironment(pGeoDataset, strPass, pWorkspace)

            Dim pRasConversion As IRasterConvertHelper = New RasterConvertHelper
            Dim pFeatClassDescriptor As IFeatureClassDescriptor = _
                New FeatureClassDescriptor
            ' LINKID is the value field, so each output cell takes the LINKID of the points that
            ' fall in it.
            pFeatClassDescriptor.Create(fc_Points, Nothing, fld_LinkID.Name)
            messages.AddMessage("Creating HydroLink grid from HydroPoints...")

            Dim pOutRaster As IRaster = _
                pRasConversion.ToRaster1(CType(pFeatClassDescriptor, IGeoDataset), _
                                        "GRID", enviromentSettings)

            Dim rasPath As String
            GDBHelper.GetApLayerFullPath(layerHydroLinks, rasPath)
            ' Saves the in-memory result under the StreamLink layer's path and name.
            RasterHelper.MakePermanentGrid(pOutRaster, rasPath, layerHydroLinks.Name, True, exMessage)

            strMessage = "Stream Segmentation from Drainage Line successfully completed."

        Catch ex As Exception
            ' Passes True here, unlike the False used on success, so edits from an interrupted run
            ' are not committed.
            pGPUtilities.CleanupEditSession(True)
            exMessage = ex.ToString
            strMessage = exMessage
        Finally
            If Not pFeatureCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
            If Not enviromentSettings Is Nothing Then
                ' Runs on both success and failure, so the next operation does not inherit this
                ' environment.
                enviromentSettings.RestoreToPreviousDefaultEnvironment()
            End If


        End Try
        Return strMessage

    End Function

    'This function generates the link grid after merging stream link and sink link
    Public Shared Function CombineStreamLinkAndSinkLink(ByVal apLayers As ApLayers, ByVal debug As Integer, ByRef trackcancel As ITrackCancel, ByRef messages As IGPMessages, ByRef exMessage As String) As String
        Dim strMessage As String
        Dim gpTmp As GeoProcessor
        Dim tmpOverwriteOutput, tmpAddOutputToMap As Boolean
        Dim currextent As String
        Dim currSnapRaster As String
        Try
            ' Used only for the temp-file cleanup at the end.
            Dim apUtils As ApUtilsGen = ApConfigWork.pApProgMgr.pUtils
            Dim gpUtils2 As IGPUtilities2 = New GPUtilitiesClass

            gpTmp = New GeoProcessorClass
            ' The original geoprocessor settings are saved before being overridden and are put
            ' back in Finally.
            tmpOverwriteOutput = gpTmp.OverwriteOutput
            gpTmp.OverwriteOutput = True
            tmpAddOutputToMap = gpTmp.AddOutputsToMap
            gpTmp.AddOutputsToMap = False

            Dim variantEnv As IVariantArray


            ' A scratch workspace that is deleted once the link grid is written.
            Dim tempFolder As String = RasterHelper.GetTempRasterWorkspace("")


            Dim layerStreamLink As ApLayer = apLayers.GetApLayerByTagName("StreamLink")
            Dim gdStreamLink As IGeoDataset = CType(CType(layerStreamLink.pLayer, IRasterLayer).Raster, IGeoDataset)

            Dim layerSinkLink As ApLayer = apLayers.GetApLayerByTagName("SinkLink")
            Dim gdSinkLink As IGeoDataset = CType(CType(layerSinkLink.pLayer, IRasterLayer).Raster, IGeoDataset)

            Dim layerLinkGrid As ApLayer = apLayers.GetApLayerByTagName("LinkGrid")

            Dim grpDrainageLine As ApLayer = apLayers.GetApLayerByTagName("DrainageLine")
            Dim flayerDrainageLine As IFeatureLayer = CType(grpDrainageLine.pLayer, IFeatureLayer)

            currextent = gpTmp.GetEnvironmentValue("Extent")
            Dim extent As String = gdSinkLink.Extent.XMin & " " & gdSinkLink.Extent.YMin & " " & gdSinkLink.Extent.XMax & " " & gdSinkLink.Extent.YMax
            ' Limits processing to the SinkLink extent, written as "XMin YMin XMax YMax".
            gpTmp.SetEnvironmentValue("Extent", extent)

            currSnapRaster = gpTmp.GetEnvironmentValue("SnapRaster")
            ' Aligns output cells with the SinkLink grid so the later mosaic lines up cell for
            ' cell.
            gpTmp.SetEnvironmentValue("SnapRaster", layerSinkLink.FullDataPathFC)

            Dim dblMaxSinkLinkGridValue As Double = RasterHelper.GetRasterStatistics(CType(gdSinkLink, ESRI.ArcGIS.Geodatabase.IRaster), exMessage).Maximum
            Dim dblMinStreamLinkGridValue As Double = RasterHelper.GetRasterStatistics(CType(gdStreamLink, ESRI.ArcGIS.Geodatabase.IRaster), exMessage).Minimum


            ' The offset is the highest sink link value unless every stream link is already above
            ' it. With sink max 40 and stream min 1, the offset stays 40 and stream link 1 becomes
            ' 41. With stream min 50, the offset becomes 0.
            If dblMinStreamLinkGridValue > dblMaxSinkLinkGridValue Then
                dblMaxSinkLinkGridValue = 0
            End If

            If Not messages Is Nothing Then
                messages.AddMessage("Adding maximum sink link value to stream link grid to create unique link grid values...")
            End If


            variantEnv = New VarArrayClass
            variantEnv.Add(layerStreamLink.FullDataPathFC)
            variantEnv.Add(dblMaxSinkLinkGridValue)
            variantEnv.Add(layerLinkGrid.FullDataPathFC)

            ' Writes LinkGrid as StreamLink plus the offset. An offset of 0 copies the stream
            ' values unchanged.
            gpTmp.Execute("Plus_sa", variantEnv, trackcancel)


            ' Shifts the DrainageLine GRIDID field by the same offset so it keeps matching the
            ' stream values in LinkGrid. This happens only when an offset was applied and the
            ' field exists.
            If dblMaxSinkLinkGridValue > 0 Then
                If Not flayerDrainageLine Is Nothing Then
                    If Not flayerDrainageLine.FeatureClass Is Nothing Then
                        If flayerDrainageLine.FeatureClass.Fields.FindField("GRIDID") >= 0 Then
                            'Lets add SinkMaxValue to GRIDID field:
                            variantEnv = New VarArrayClass
                            variantEnv.Add(grpDrainageLine.FullDataPathFC)
                            variantEnv.Add("GRIDID")
                            ' Python expression for the field calculation. With an offset of 40,
                            ' it reads "!GRIDID! + 40".
                            variantEnv.Add("!GRIDID! + " & dblMaxSinkLinkGridValue)
                            variantEnv.Add("PYTHON")

                            gpTmp.Execute("CalculateField_management", variantEnv, trackcancel)

                        End If
                    End If
                End If
            End If


            If Not messages Is Nothing Then
                messages.AddMessage("Updating link grid with sink links...")
            End If


            variantEnv = New VarArrayClass
            variantEnv.Add(layerSinkLink.FullDataPathFC)
            variantEnv.Add(layerLinkGrid.FullDataPathFC)
            ' With the LAST mosaic type, where both grids have values, the SinkLink value
            ' mosaicked in last is the one kept in LinkGrid.
            variantEnv.Add("LAST")
            gpTmp.Execute("Mosaic_management", variantEnv, trackcancel)

            Try
                ' Cleanup is best effort: any failure is swallowed so it cannot turn a completed
                ' merge into an error result.
                Directory.Delete(tempFolder, True)
                apUtils.Try2RemoveTempFiles(System.IO.Path.GetTempPath, "mx") 'trying to remove all mx* files from the temp folder

            Catch ex As Exception

            End Try

            strMessage = "Link grid successfully generated!"

        Catch ex As Exception
            exMessage = ex.ToString
            strMessage = exMessage
        Finally
            ' Restores the saved overwrite, add-to-map, extent and snap raster settings whether or
            ' not the merge succeeded.
            If Not gpTmp Is Nothing Then
                gpTmp.OverwriteOutput = tmpOverwriteOutput
                gpTmp.AddOutputsToMap = tmpAddOutputToMap
                gpTmp.SetEnvironmentValue("Extent", currextent)
                gpTmp.SetEnvironmentValue("SnapRaster", currSnapRaster)
            End If
        End Try

        Return strMessage
    End Function

    Public Shared Function CombineStreamLinkAndSinkLinkOld(ByVal apLayers As ApLayers, ByVal debug As Integer, ByRef trackcancel As ITrackCancel, ByRef messages As IGPMessages, ByRef exMessage As String) As String
        Dim strMessage As String
        Dim strExtent As String
        Dim strSnapRaster As String
        Dim gpTmp As GeoProcessor
        Dim tmpOverwriteOutput, tmpAddOutputToMap As Boolean

        Try
            Dim gpUtils2 As IGPUtilities2 = New GPUtilitiesClass
            gpTmp = New GeoProcessorClass
            tmpOverwriteOutput = gpTmp.OverwriteOutput
            gpTmp.OverwriteOutput = True
            tmpAddOutputToMap = gpTmp.AddOutputsToMap
            gpTmp.AddOutputsToMap = False

            Dim variantEnv As IVariantArray


            Dim tempFolder As String = RasterHelper.GetTempRasterWorkspace("")

            Dim layerStreamLink As ApLayer = apLayers.GetApLayerByTagName("StreamLink")
            Dim gdStreamLink As IGeoDataset = CType(CType(layerStreamLink.pLayer, IRasterLayer).Raster, IGeoDataset)

            Dim layerSinkLink As ApLayer = apLayers.GetApLayerByTagName("SinkLink")

            Dim layerLinkGrid As ApLayer = apLayers.GetApLayerByTagName("LinkGrid")

            strExtent = gpTmp.GetEnvironmentValue("Extent")
            ' Here the extent and snap raster come from StreamLink, not SinkLink.
            Dim extent As String = gdStreamLink.Extent.XMin & " " & gdStreamLink.Extent.YMin & " " & gdStreamLink.Extent.XMax & " " & gdStreamLink.Extent.YMax
            gpTmp.SetEnvironmentValue("Extent", extent)

            strSnapRaster = gpTmp.GetEnvironmentValue("SnapRaster")
            gpTmp.SetEnvironmentValue("SnapRaster", layerStreamLink.FullDataPathFC)

            If Not messages Is Nothing Then messages.AddMessage("Generating con grid for null sink links...")


            Dim strSinkLinkName As String
            ' GetTempFileName creates an empty .tmp file in the system temp folder. Its base name
            ' serves as a unique grid name in tempFolder, and the .tmp files are deleted at the
            ' end.
            strSinkLinkName = System.IO.Path.GetFileNameWithoutExtension(System.IO.Path.GetTempFileName)

            variantEnv = New VarArrayClass
            variantEnv.Add(layerSinkLink.FullDataPathFC)
            variantEnv.Add(tempFolder & strSinkLinkName)
            ' Produces 1 where SinkLink is NoData and 0 where it has a value.
            gpTmp.Execute("IsNull_sa", variantEnv, trackcancel)

            'create a constant grid with max value of stream link grid:
            Dim dblMaxSinkLinkGridValue As Double = RasterHelper.GetRasterStatistics(CType(gdStreamLink, ESRI.ArcGIS.Geodatabase.IRaster), exMessage).Maximum
            If Not messages Is Nothing Then
                messages.AddMessage("Generating constant grid having max stream link value...")
            End If

            Dim strMaxGridValueName As String
            strMaxGridValueName = System.IO.Path.GetFileNameWithoutExtension(System.IO.Path.GetTempFileName)

            ' A constant integer grid of M, with cell size and extent both taken from SinkLink.
            variantEnv = New VarArrayClass
            variantEnv.Add(tempFolder & strMaxGridValueName)
            variantEnv.Add(dblMaxSinkLinkGridValue)
            variantEnv.Add("INTEGER")
            variantEnv.Add(layerSinkLink.FullDataPathFC)
            variantEnv.Add(layerSinkLink.FullDataPathFC)
            gpTmp.Execute("CreateConstantRaster_sa", variantEnv, trackcancel)

            If Not messages Is Nothing Then
                messages.AddMessage("Adding maximum stream link value to sink link grid to create unique link grid values...")
            End If


            Dim strSinkLinkGridResult As String
            strSinkLinkGridResult = System.IO.Path.GetFileNameWithoutExtension(System.IO.Path.GetTempFileName)

            variantEnv = New VarArrayClass
            variantEnv.Add(layerSinkLink.FullDataPathFC)
            variantEnv.Add(tempFolder & strMaxGridValueName)
            variantEnv.Add(tempFolder & strSinkLinkGridResult)

            ' Shifts sink link IDs above all stream IDs. With M=40, sink zone 3 becomes 43.
            gpTmp.Execute("Plus_sa", variantEnv, trackcancel)

            If Not messages Is Nothing Then
                messages.AddMessage("Combining stream link grid and sink link grid...")
            End If

            Dim strCombinedGrid As String
            strCombinedGrid = System.IO.Path.GetFileNameWithoutExtension(System.IO.Path.GetTempFileName)

            variantEnv = New VarArrayClass
            variantEnv.Add(tempFolder & strSinkLinkName)
            variantEnv.Add(layerStreamLink.FullDataPathFC)
            variantEnv.Add(tempFolder & strCombinedGrid)
            variantEnv.Add(tempFolder & strSinkLinkGridResult)

            ' Where the sink is null, the StreamLink value is taken; elsewhere the shifted sink
            ' value is used. This gives a combined grid with distinct IDs.
            gpTmp.Execute("Con_sa", variantEnv, trackcancel)


            If Not messages Is Nothing Then
                messages.AddMessage("Looking for stream links connected to sink links...")
            End If

            If Not messages Is Nothing Then messages.AddMessage("Generating condition grid for null stream links...")

            Dim strStreamLinkName As String
            strStreamLinkName = System.IO.Path.GetFileNameWithoutExtension(System.IO.Path.GetTempFileName)

            variantEnv = New VarArrayClass
            variantEnv.Add(layerStreamLink.FullDataPathFC)
            variantEnv.Add(tempFolder & strStreamLinkName)
            gpTmp.Execute("IsNull_sa", variantEnv, trackcancel)

            If Not messages Is Nothing Then
                messages.AddMessage("Generating condition grid having value maxlink + 1 for stream links...")
            End If

            Dim strConditionGridResult As String
            strConditionGridResult = System.IO.Path.GetFileNameWithoutExtension(System.IO.Path.GetTempFileName)


            variantEnv = New VarArrayClass
            variantEnv.Add(tempFolder & strStreamLinkName)
            variantEnv.Add(dblMaxSinkLinkGridValue + 1)
            variantEnv.Add(tempFolder & strConditionGridResult)
            variantEnv.Add(layerStreamLink.FullDataPathFC)
            ' Stream cells keep their link value, and every non-stream cell gets M+1. So M+1 marks
            ' "no stream here" and exceeds every real link.
            gpTmp.Execute("Con_sa", variantEnv, trackcancel)

            Dim strExpandGridResult As String
            strExpandGridResult = System.IO.Path.GetFileNameWithoutExtension(System.IO.Path.GetTempFileName)

            variantEnv = New VarArrayClass
            variantEnv.Add(layerSinkLink.FullDataPathFC)
            variantEnv.Add(tempFolder & strConditionGridResult)
            variantEnv.Add(tempFolder & strExpandGridResult)
            ' Each sink zone is filled with the smallest condition-grid value found around its
            ' boundary. A zone touching stream link 7 gets 7, while a zone touching no stream gets
            ' M+1 (41 when M=40).
            gpTmp.Execute("ZonalFill_sa", variantEnv, trackcancel)


            Dim strExpandGridResultonlyExpandGrid As String
            strExpandGridResultonlyExpandGrid = System.IO.Path.GetFileNameWithoutExtension(System.IO.Path.GetTempFileName)

            variantEnv = New VarArrayClass
            variantEnv.Add(tempFolder & strExpandGridResult)
            variantEnv.Add(tempFolder & strExpandGridResult)
            variantEnv.Add(tempFolder & strExpandGridResultonlyExpandGrid)
            variantEnv.Add("")
            variantEnv.Add("VALUE < " & (dblMaxSinkLinkGridValue + 1))
            ' Keeps only zones whose fill found a real stream link, i.e. values below M+1. Zones
            ' that filled with M+1 become NoData.
            gpTmp.Execute("Con_sa", variantEnv, trackcancel)

            Dim strExpandGrid As String
            Dim dsExpandGridResultonlyExpandGrid As IGeoDataset = gpUtils2.OpenRasterDatasetFromString(tempFolder & strExpandGridResultonlyExpandGrid)

            ' If the filtered grid cannot be opened, the combined grid is copied to LinkGrid
            ' unchanged.
            If Not dsExpandGridResultonlyExpandGrid Is Nothing Then

                strExpandGrid = System.IO.Path.GetFileNameWithoutExtension(System.IO.Path.GetTempFileName)

                variantEnv = New VarArrayClass
                variantEnv.Add(tempFolder & strExpandGridResultonlyExpandGrid)
                variantEnv.Add(tempFolder & strExpandGrid)
                gpTmp.Execute("isnull_sa", variantEnv, trackcancel)

                'now combine with linkgrid
                variantEnv = New VarArrayClass
                variantEnv.Add(tempFolder & strExpandGrid)
                variantEnv.Add(tempFolder & strCombinedGrid)
                variantEnv.Add(layerLinkGrid.FullDataPathFC)
                variantEnv.Add(tempFolder & strExpandGridResultonlyExpandGrid)

                ' Where no sink zone reached a stream, the combined grid is used; elsewhere the
                ' stream link found by the fill is used. With M=40, a sink zone touching link 7
                ' ends as 7 instead of 43, and an isolated sink zone keeps 45.
                gpTmp.Execute("Con_sa", variantEnv, trackcancel)
            Else
                variantEnv = New VarArrayClass
                variantEnv.Add(tempFolder & strCombinedGrid)
                variantEnv.Add(layerLinkGrid.FullDataPathFC)
                gpTmp.Execute("CopyRaster_management", variantEnv, Nothing)
            End If

            Try
                ' Entries left as Nothing are skipped; strExpandGrid stays unset on the copy
                ' branch.
                For Each strTempName As String In New String() {strSinkLinkName, strMaxGridValueName, strSinkLinkGridResult, strCombinedGrid, strStreamLinkName, strConditionGridResult, strExpandGridResult, strExpandGridResultonlyExpandGrid, strExpandGrid}
                    If Not strTempName Is Nothing Then File.Delete(System.IO.Path.Combine(System.IO.Path.GetTempPath, strTempName & ".tmp"))
                Next
                Directory.Delete(tempFolder, True)
            Catch ex As Exception

            End Try

            strMessage = "Link grid successfully generated!"


        Catch ex As Exception
            exMessage = ex.ToString
            strMessage = exMessage
        Finally
            ' Puts back the settings saved at the start, including the extent and snap raster
            ' changed for this run.
            If Not gpTmp Is Nothing Then
                gpTmp.OverwriteOutput = tmpOverwriteOutput
                gpTmp.AddOutputsToMap = tmpAddOutputToMap
                gpTmp.SetEnvironmentValue("Extent", strExtent)
                gpTmp.SetEnvironmentValue("SnapRaster", strSnapRaster)
            End If
        End Try

        Return strMessage
    End Function


#End Region


#End Region

End Class
