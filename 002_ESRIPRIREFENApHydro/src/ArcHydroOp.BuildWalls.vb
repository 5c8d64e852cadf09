' Builds a walled copy of a DEM raster in three stages that run in a fixed order: inner walls,
' outer walls, then breaches. The inner-wall stage rasterizes the selected inner-wall features
' (points, lines or polygon outlines, optionally buffered by a number of cells) and raises the DEM
' on those cells by a given height. The outer-wall stage clips the result to the selected
' outer-wall polygons and surrounds them with a three-cell ring set well above the terrain. The
' breach stage then restores the original elevations under the selected breach lines. Each stage
' reads the walledDEM left by the one before it, and walledDEM falls back to the input DEM when a
' stage is skipped. A shared GeoProcessor runs the rasterize and Con_sa steps; its output, extent
' and snap-raster settings are saved first and restored in Finally, and the result is written as a
' permanent grid at the WalledDEM layer's path.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports System.Runtime.InteropServices
Imports System.IO

Partial Public Class ArcHydroOp

    ''' <summary>
    ''' Function for building walls
    ''' </summary>
    ''' <param name="apLayers">list of layers</param>
    ''' <param name="innerWallHeight">height of the inner wall</param>
    ''' <param name="wallBuffer">buffer of extension wall</param>
    ''' <param name="breachLineBuffer">buffer of breach line</param>
    ''' <param name="trackcancel">track cancel token </param>
    ''' <param name="exMessage">output error message</param>
    ''' <returns>return the built walls DEM</returns>
    Public Shared Function BuildWalls(ByVal apLayers As ApLayers, ByVal innerWallHeight As Double, _
                         ByVal wallBuffer As Double, ByVal breachLineBuffer As Double, _
                         ByRef trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, _
                         ByRef messages As ESRI.ArcGIS.Geodatabase.IGPMessages, _
                         ByRef exMessage As String) As IRasterDataset

        ' Holds the current raster analysis environment so Finally can reset it. It is replaced
        ' several times as the stages narrow the analysis extent to the outer walls and then widen
        ' it back to the DEM.
        Dim lyrExtent As IRasterAnalysisEnvironment = Nothing
        ' Running result that each stage reads and replaces. When a stage leaves it Nothing, it is
        ' set back to the input DEM grid.
        Dim walledDEM As IGeoDataset = Nothing
        ' The selection cursors live at method scope so that Finally can release any that are
        ' still open after a cancel exit or an exception.
        Dim selBreach As IFeatureCursor = Nothing
        Dim selLine As IFeatureCursor = Nothing
        Dim selPoly As IFeatureCursor = Nothing
        Dim selSet As ISelectionSet = Nothing
        Dim fileCreated As Boolean = False
        Dim inFile As String
        Dim projSR As ISpatialReference = Nothing
        Dim pFCT As IFeatureClass = Nothing
        Dim gp As GeoProcessor = Nothing
        ' Holds the caller's GeoProcessor settings, which Finally writes back so the geoprocessing
        ' environment is left as it was found.
        Dim adOutputsToMap As Boolean = False
        Dim overWriteOutput As Boolean = False
        Dim strExtent As String = Nothing
        Dim strSnapRaster As String = Nothing
        ' One-element zone list for Expand. Only zone value 1, the outer-wall mask, is grown.
        Dim expandZones(0) As Integer
        Dim expandZonesObj As Object
        ' Is non-Nothing only while an edit session is open, so Finally can close a session left
        ' open by a cancel exit or an exception.
        Dim editUtil As IGPUtilities2 = Nothing

        Try

            Dim pUGmgr As New ApUtilsGen
            Dim gpUtil As IGPUtilities2
            gpUtil = New GPUtilities
            'get layers
            Dim lyr As ApLayer = apLayers.GetApLayerByTagName("DEM")
            Dim grid As IGeoDataset = CType(CType(lyr.pLayer, IRasterLayer).Raster, IGeoDataset)
            Dim lyrEWP As ApLayer = apLayers.GetApLayerByTagName("ExtWallPoly")
            Dim lyrIWF As ApLayer = apLayers.GetApLayerByTagName("IntWallFeature")
            Dim lyrBLF As ApLayer = apLayers.GetApLayerByTagName("BreachLine")
            Dim lyrWDEM As ApLayer = apLayers.GetApLayerByTagName("WalledDEM")

            ' The DEM's default analysis environment supplies the output workspace that receives
            ' every intermediate raster below.
            lyrExtent = RasterHelper.SetNewDefaultEnvironment(grid, exMessage)

            'get the maxZ
            Dim dAresArray As IVariantArray
            Dim maxZ As Double

            'get the cellsize

            Dim rasterprops As IRasterProps = grid
            Dim cellSize As Double = rasterprops.MeanCellSize.X
            ' Both buffer arguments are counts of cells converted to map units, and Abs makes a
            ' negative count act like a positive one. For example, cellSize 30 and wallBuffer 2
            ' give intWallBuffer 60; a count of 0 means no buffering.
            Dim extBuff As Double = Math.Abs(cellSize * breachLineBuffer)
            Dim intWallBuffer As Double = Math.Abs(cellSize * wallBuffer)

            gp = New GeoProcessor
            'get Geoprocessor add outputs to ArcMap
            adOutputsToMap = gp.AddOutputsToMap
            overWriteOutput = gp.OverwriteOutput
            ' Outputs stay off the map, and the fixed intermediate names used below (geohydrodem,
            ' extwalon, geohyddem and others) may be rewritten on every run.
            gp.AddOutputsToMap = False
            gp.OverwriteOutput = True
            If (Not grid Is Nothing) Then
                'get raster extent
                Dim rstExtentStr As String = grid.Extent.XMin & " " & grid.Extent.YMin & " " _
                    & grid.Extent.XMax & " " & grid.Extent.YMax
                ' Extent and snap raster are pinned to the DEM so that every rasterized wall lines
                ' up with the DEM's cells.
                strExtent = gp.GetEnvironmentValue("Extent")
                gp.SetEnvironmentValue("Extent", rstExtentStr)
            End If

            strSnapRaster = gp.GetEnvironmentValue("SnapRaster")
            gp.SetEnvironmentValue("SnapRaster", lyr.FullDataPathFC)

            ' Feature intermediates are created in the file geodatabase AHTemp.gdb, opened or
            ' created under the output workspace path. Rasters are still written directly under
            ' wspFile.PathName.
            Dim wspFile As IWorkspace = lyrExtent.OutWorkspace
            'make sure output workspace is a geodatabase
            Dim wspImdFile As IWorkspace = _
                pUGmgr.Try2OpenOrCreateFileGDB(wspFile.PathName, "AHTemp.gdb", 0, fileCreated)
            ' An Exit Function inside Try still runs Finally, which closes any edit session,
            ' releases the cursors and restores the GeoProcessor. The method then returns Nothing
            ' with exMessage set.
            If Not trackcancel Is Nothing Then
                If trackcancel.Continue() = False Then
                    exMessage = "Operation cancelled by the user!"
                    BuildWalls = Nothing
                    Exit Function
                End If
            End If

            ' Inner-wall stage. It runs only when an inner-wall layer is present and ends by
            ' replacing walledDEM.
            If (Not lyrIWF.pLayer Is Nothing) Then
                'create inner wall
                If Not messages Is Nothing Then messages.AddMessage("Building internal walls")
                Dim pFLayer As IFeatureLayer = lyrIWF.pLayer
                Dim pFClass As IFeatureClass = pFLayer.FeatureClass
                ' Later, the breach buffer class reuses the spatial reference held in projSR,
                ' taken from whichever wall layer set it last.
                projSR = CType(pFClass, IGeoDataset).SpatialReference
                'get the selected features only
                Dim selCount As Long
                ' selLine receives a cursor over the layer's selected features, and the loops
                ' below read it to the end.
                GDBHelper.GetLayerSelection(pFLayer, selLine, selCount, exMessage, selSet, False)

                ' Unique raster name for the rasterized walls. Every branch below writes to this
                ' same name.
                Dim vpTempW As String = pUGmgr.GetUniqueName("wtemp", wspFile.PathName)
                If pFClass.ShapeType = esriGeometryType.esriGeometryPolyline Or pFClass.ShapeType = esriGeometryType.esriGeometryPoint Then
                    'Get polyline and Buffer
                    If intWallBuffer > 0 Then
                        Dim pFeature As IFeature = selLine.NextFeature
                        ' GetTempFileName creates an empty file, which is deleted at once; only
                        ' its base name is kept, as a unique feature class name inside AHTemp.gdb.
                        Dim tempFilePath As String = System.IO.Path.GetTempFileName
                        System.IO.File.Delete(tempFilePath)
                        Dim lineTemp As String = System.IO.Path.GetFileNameWithoutExtension(tempFilePath)
                        pFCT = GDBHelper.CreateFeatureClassGP(wspImdFile.PathName, lineTemp, esriGeometryType.esriGeometryPolygon, exMessage, "", "DISABLED", "DISABLED", projSR, False)
                        ' Features are stored inside an edit session. editUtil records that the
                        ' session is open until CleanupEditSession runs.
                        gpUtil.SetupEditSession(CType(pFCT, IClass))
                        editUtil = gpUtil
                        Dim lngStart As Long = Date.Now.Ticks
                        While Not pFeature Is Nothing
                            If Not trackcancel Is Nothing Then
                                If trackcancel.Continue() = False Then
                                    exMessage = "Operation cancelled by the user!"
                                    BuildWalls = Nothing
                                    Exit Function
                                End If
                            End If
                            Dim pbFeature As IFeature = pFCT.CreateFeature
                            Dim tPG As ITopologicalOperator = pFeature.Shape
                            ' Each selected point or line becomes a polygon of radius
                            ' intWallBuffer, so a line gives a corridor of width 2 *
                            ' intWallBuffer.
                            Dim geomLine As IPolygon = tPG.Buffer(intWallBuffer)
                            pbFeature.Shape = geomLine
                            pbFeature.Store()
                            pFeature = selLine.NextFeature
                        End While

                        ' The cursor has been read to the end, so it is released here instead of
                        ' waiting for Finally.
                        If Not selLine Is Nothing Then
                            Marshal.ReleaseComObject(selLine)
                            selLine = Nothing
                        End If

                        gpUtil.CleanupEditSession(False)
                        editUtil = Nothing
                        ' lngStart is in ticks, and 10000000 ticks make one second, which gives
                        ' the elapsed seconds shown in the message.
                        If Not messages Is Nothing Then messages.AddMessage("Buffering inner walls completed, dt= " & ApConfigBasic.GetDSMsg(lngStart, -1L, 10000000L, "0", "s") & ".")
                    End If

                    If intWallBuffer > 0 Then
                        ' PolygonToRaster takes the buffer class, the OID as value field, the
                        ' output path and the cell size, with the two optional arguments left
                        ' empty. Later steps only test cells for NoData, so the value field
                        ' matters only in giving wall cells data.
                        dAresArray = New VarArray
                        dAresArray.Add(pFCT)
                        dAresArray.Add(pFCT.OIDFieldName)
                        dAresArray.Add(wspFile.PathName & vpTempW)
                        dAresArray.Add("")
                        dAresArray.Add("")
                        dAresArray.Add(cellSize)

                        gp.Execute("PolygonToRaster_conversion", dAresArray, trackcancel)
                    Else
                        ' Without a buffer the layer itself is rasterized, using the line or point
                        ' tool that matches its geometry.
                        dAresArray = New VarArray
                        dAresArray.Add(pFLayer)
                        dAresArray.Add(pFClass.OIDFieldName)
                        dAresArray.Add(wspFile.PathName & vpTempW)
                        dAresArray.Add("")
                        dAresArray.Add("")
                        dAresArray.Add(cellSize)
                        If pFClass.ShapeType = esriGeometryType.esriGeometryPolyline Then
                            gp.Execute("PolylineToRaster_conversion", dAresArray, trackcancel)
                        ElseIf pFClass.ShapeType = esriGeometryType.esriGeometryPoint Then
                            gp.Execute("PointToRaster_conversion", dAresArray, trackcancel)
                        End If
                    End If
                End If

                ' For polygon walls only the outline becomes a wall, so the polygon's interior
                ' keeps its own elevations.
                If pFClass.ShapeType = esriGeometryType.esriGeometryPolygon Then
                    Dim pFCT2 As IFeatureClass
                    Dim tempFilePath As String = System.IO.Path.GetTempFileName
                    System.IO.File.Delete(tempFilePath)
                    Dim lineTemp As String = System.IO.Path.GetFileNameWithoutExtension(tempFilePath)
                    ' The target class holds polygons when outlines are buffered, and polylines
                    ' when they are kept as thin lines.
                    If intWallBuffer > 0 Then
                        pFCT2 = GDBHelper.CreateFeatureClassGP(wspImdFile.PathName, lineTemp, esriGeometryType.esriGeometryPolygon, exMessage, "", "DISABLED", "DISABLED", projSR, False)
                    Else
                        pFCT2 = GDBHelper.CreateFeatureClassGP(wspImdFile.PathName, lineTemp, esriGeometryType.esriGeometryPolyline, exMessage, "", "DISABLED", "DISABLED", projSR, False)
                    End If
                    gpUtil.SetupEditSession(CType(pFCT2, IClass))
                    editUtil = gpUtil
                    Dim pFeature As IFeature = selLine.NextFeature
                    Dim tPG As ITopologicalOperator
                    While Not pFeature Is Nothing
                        If Not trackcancel Is Nothing Then
                            If trackcancel.Continue() = False Then
                                exMessage = "Operation cancelled by the user!"
                                BuildWalls = Nothing
                                Exit Function
                            End If
                        End If
                        Dim pbFeature As IFeature = pFCT2.CreateFeature
                        Dim pgeom As IGeometryCollection = GDBHelper.PolygonToPolyline(pFeature.Shape, exMessage)

                        tPG = CType(CType(pgeom, IPolyline), ITopologicalOperator)
                        ' A failure on one polygon only adds a warning naming its OID, and the
                        ' loop moves on to the next feature.
                        Try
                            tPG.Simplify()
                            If intWallBuffer > 0 Then
                                pbFeature.Shape = tPG.Buffer(intWallBuffer)
                            Else
                                pbFeature.Shape = CType(pgeom, IGeometry)
                            End If
                            pbFeature.Store()
                        Catch ex As Exception
                            Dim errMsg As String = ex.Message & " oid " & pFeature.OID
                            If Not messages Is Nothing Then messages.AddWarning(errMsg)
                        End Try
                        ' The topological operator is released on each pass so that COM objects do
                        ' not pile up over large selections.
                        If Not tPG Is Nothing Then
                            Marshal.ReleaseComObject(tPG)
                            tPG = Nothing
                        End If

                        pFeature = selLine.NextFeature
                    End While

                    If Not selLine Is Nothing Then
                        Marshal.ReleaseComObject(selLine)
                        selLine = Nothing
                    End If
                    gpUtil.CleanupEditSession(False)
                    editUtil = Nothing

                    dAresArray = New VarArray
                    dAresArray.Add(pFCT2)
                    dAresArray.Add(pFCT2.OIDFieldName)
                    dAresArray.Add(wspFile.PathName & vpTempW)
                    dAresArray.Add("")
                    dAresArray.Add("")
                    dAresArray.Add(cellSize)
                    ' The rasterizing tool matches the geometry stored in the temporary class.
                    If intWallBuffer > 0 Then
                        gp.Execute("PolygonToRaster_conversion", dAresArray, trackcancel)
                    Else
                        gp.Execute("PolylineToRaster_conversion", dAresArray, trackcancel)
                    End If

                End If

                Dim rstDSTemp As IGeoDataset = gpUtil.OpenRasterDatasetFromString(wspFile.PathName & vpTempW)
                ' The wall height is a floating-point constant, since makeInteger is False.
                Dim inWallHeight As IGeoDataset = _
                    CType(New RasterMakerOp, IRasterMakerOp).MakeConstant(innerWallHeight, False)

                ' Plus raises the whole DEM; the Con below keeps the raised values only on wall
                ' cells.
                walledDEM = CType(New RasterMathOps, IMathOp).Plus(inWallHeight, grid)
                Dim mOp As ILogicalOp
                mOp = New RasterMathOps
                Dim pRastCondOp As IConditionalOp
                pRastCondOp = New RasterConditionalOp
                ' IsNull of the wall raster is 1 off the walls. The Con therefore gives the
                ' original grid there and grid plus innerWallHeight on wall cells; for example,
                ' ground 100 with height 5 gives 105 on a wall.
                Dim inRaster As IGeoDataset = mOp.IsNull(rstDSTemp)
                dAresArray = New VarArray
                dAresArray.Add(inRaster)
                dAresArray.Add(grid)
                dAresArray.Add(wspFile.PathName & "geohydrodem")
                dAresArray.Add(walledDEM)
                gp.Execute("Con_sa", dAresArray, Nothing)
                walledDEM = gpUtil.OpenRasterDatasetFromString(wspFile.PathName & "geohydrodem").CreateDefaultRaster

            End If

            If Not trackcancel Is Nothing Then
                If trackcancel.Continue() = False Then
                    exMessage = "Operation cancelled by the user!"
                    BuildWalls = Nothing
                    Exit Function
                End If
            End If

            ' walledDEM is still Nothing when the inner-wall stage was skipped, so the stages
            ' below start from the plain DEM.
            If walledDEM Is Nothing Then walledDEM = grid
            Dim rstPoly As IRaster
            Dim rstOuterWall As IGeoDataset = Nothing
            ' Outer-wall stage. It clips walledDEM to the selected polygons plus a surrounding
            ' ring of high cells.
            If (Not lyrEWP.pLayer Is Nothing) Then
                'create outer wall
                If Not messages Is Nothing Then messages.AddMessage("Building external walls")
                Dim pFLayeroutW As IFeatureLayer = lyrEWP.pLayer
                Dim pFClassExterW As IFeatureClass = pFLayeroutW.FeatureClass
                projSR = CType(pFClassExterW, IGeoDataset).SpatialReference
                Dim selCountOW As Long
                Dim selSetOW As ISelectionSet = Nothing
                ' GetLayerSelection returns an empty string on success. Any other value stops the
                ' method and returns Nothing.
                Dim outputFCOW As String = GDBHelper.GetLayerSelection(pFLayeroutW, selPoly, selCountOW, exMessage, selSetOW, False)
                ' Only the selection set is used here, so the cursor is released at once.
                If Not selPoly Is Nothing Then
                    Marshal.ReleaseComObject(selPoly)
                    selPoly = Nothing
                End If
                ' The descriptor uses the OID as its value field, so rasterized polygon cells
                ' carry data values.
                Dim outerPoly As IFeatureClassDescriptor = New FeatureClassDescriptor()

                If outputFCOW = "" Then
                    If Not selSetOW Is Nothing Then
                        ' Uses the selection set when there is one, and otherwise the whole
                        ' feature class.
                        outerPoly.CreateFromSelectionSet(selSetOW, Nothing, pFClassExterW.OIDFieldName)
                    Else
                        outerPoly.Create(pFClassExterW, Nothing, pFClassExterW.OIDFieldName)
                    End If
                Else
                    If Not messages Is Nothing Then messages.AddMessage("Problem with input layer for Outer Wall: " & lyrEWP.Name & ".")
                    BuildWalls = Nothing
                    Exit Function
                End If
                Dim rastTempW As String
                rastTempW = pUGmgr.GetUniqueName("extwtemp", wspFile.PathName)
                ' The environment is rebuilt from the DEM, this time also given the intermediate
                ' geodatabase, before the polygons are rasterized to a GRID in wspFile.
                lyrExtent = RasterHelper.SetNewDefaultEnvironment(grid, exMessage, wspImdFile)
                rstPoly = CType(New RasterConversionOp, IConversionOp).ToRasterDataset(CType(outerPoly, IGeoDataset), "GRID", wspFile, rastTempW).CreateDefaultRaster()
                ' An integer constant of 1, used as the mask value.
                Dim aconst As IGeoDataset = CType(New RasterMakerOp, IRasterMakerOp).MakeConstant(1.0, True)
                Dim lOp As ILogicalOp = New RasterMathOps
                Dim rstBandPoly As IGeoDataset = lOp.IsNull(rstPoly)
                Dim outRasterBand As IGeoDataset
                Dim pRastCondOp As IConditionalOp
                pRastCondOp = New RasterConditionalOp
                dAresArray = New VarArray
                ' Con turns the polygon raster into a mask: 1 inside any polygon, and NoData
                ' outside, because the true branch returns rstPoly's own NoData.
                dAresArray.Add(rstBandPoly)
                dAresArray.Add(rstPoly)
                dAresArray.Add(wspFile.PathName & "extwallc1")
                dAresArray.Add(aconst)
                gp.Execute("Con_sa", dAresArray, Nothing)
                outRasterBand = gpUtil.OpenRasterDatasetFromString(wspFile.PathName & "extwallc1").CreateDefaultRaster()

                'extent of poly
                Dim exE As IEnvelope = outRasterBand.Extent
                ' The mask's extent grows by three cells on each side (additive, not a ratio),
                ' which leaves room for the three-cell ring that Expand adds. The new analysis
                ' environment uses this envelope.
                exE.Expand(cellSize * 3, cellSize * 3, False)
                lyrExtent = pUGmgr.SetAnalysisEnvironment(grid, exE)
                Dim pGenOp As IGeneralizeOp = New RasterGeneralizeOp
                expandZones(0) = 1
                expandZonesObj = expandZones
                ' Expand grows zone 1 outward by 3 cells, so rstOuterWall is 1 over the polygons
                ' plus a three-cell ring.
                rstOuterWall = pGenOp.Expand(outRasterBand, 3, expandZonesObj)
                Dim rIsNull As IGeoDataset
                lOp = New RasterMathOps
                ' rIsNull is 1 outside the polygons and 0 inside them.
                rIsNull = lOp.IsNull(outRasterBand)
                Dim cellcon2w, cellcon3w As IGeoDataset
                Dim rMakerOp As IRasterMakerOp = New RasterMakerOp
                cellcon2w = rMakerOp.MakeConstant(2 * innerWallHeight, False)
                ' The maximum is read from the DEM's first band statistics.
                maxZ = CType(grid, IRasterBandCollection).Item(0).Statistics.Maximum
                ' Ring cells get 2 * innerWallHeight above the local ground, or 2 *
                ' innerWallHeight + maxZ where the DEM has no data, so they stand above every DEM
                ' cell. Example: height 50 and maxZ 900 give 220 on ground 120 and 1000 off the
                ' DEM.
                cellcon3w = rMakerOp.MakeConstant(2 * innerWallHeight + maxZ, False)
                Dim mo2 As IMathOp = New RasterMathOps
                Dim extoutw As IGeoDataset = mo2.Plus(cellcon2w, grid)

                dAresArray = New VarArray
                ' Con with no false raster keeps rstOuterWall only where the mask is NoData.
                ' outerWalls is therefore 1 on the ring and NoData both inside the polygons and
                ' beyond the ring.
                dAresArray.Add(rIsNull)
                dAresArray.Add(rstOuterWall)
                dAresArray.Add(wspFile.PathName & "extwalon1")
                gp.Execute("Con_sa", dAresArray, Nothing)
                Dim outerWalls As IGeoDataset = gpUtil.OpenRasterDatasetFromString(wspFile.PathName & "extwalon1").CreateDefaultRaster()

                ' Multiplying by the ring gives DEM + 2h on ring cells that have ground, and
                ' NoData on ring cells where the DEM has none.
                Dim dsglobalGridCombined As IGeoDataset = mo2.Times(outerWalls, extoutw)
                Dim dsglobalWalledWalls As IGeoDataset = mo2.Times(outerWalls, cellcon3w)

                dAresArray = New VarArray
                ' Ring cells left NoData by the DEM take the value 2h + maxZ; the other ring cells
                ' keep DEM + 2h.
                dAresArray.Add(lOp.IsNull(dsglobalGridCombined))
                dAresArray.Add(dsglobalWalledWalls)
                dAresArray.Add(wspFile.PathName & "extwalon")
                dAresArray.Add(dsglobalGridCombined)
                gp.Execute("Con_sa", dAresArray, Nothing)
                Dim outerWallsWalled As IGeoDataset = gpUtil.OpenRasterDatasetFromString(wspFile.PathName & "extwalon").CreateDefaultRaster()

                ' This product keeps walledDEM, inner walls included, over the polygons and the
                ' ring, and gives NoData everywhere else, which clips the DEM.
                Dim dsWalledDEM As IGeoDataset = mo2.Times(rstOuterWall, walledDEM)
                dAresArray = New VarArray
                ' The ring takes its wall heights, the polygon interiors keep walledDEM, and cells
                ' outside the polygons and ring stay NoData.
                dAresArray.Add(lOp.IsNull(outerWallsWalled))
                dAresArray.Add(dsWalledDEM)
                dAresArray.Add(wspFile.PathName & "geohydem")
                dAresArray.Add(outerWallsWalled)
                gp.Execute("Con_sa", dAresArray, Nothing)
                walledDEM = gpUtil.OpenRasterDatasetFromString(wspFile.PathName & "geohydem").CreateDefaultRaster
            End If

            If Not trackcancel Is Nothing Then
                If trackcancel.Continue() = False Then
                    exMessage = "Operation cancelled by the user!"
                    BuildWalls = Nothing
                    Exit Function
                End If
            End If

            ' walledDEM is still Nothing only when both wall stages were skipped.
            If walledDEM Is Nothing Then walledDEM = grid

            'create breach line
            If (Not lyrEWP.pLayer Is Nothing Or Not lyrIWF.pLayer Is Nothing) AndAlso Not lyrBLF.pLayer Is Nothing Then
                ' Breaching runs only when at least one wall stage ran and a breach layer is
                ' present.
                If Not messages Is Nothing Then messages.AddMessage("Breaching the walls")
                Dim pFLayerBL As IFeatureLayer = lyrBLF.pLayer
                Dim pFClassBL As IFeatureClass = pFLayerBL.FeatureClass
                Dim selCountBL As Long
                Dim selSetBL As ISelectionSet = Nothing
                Dim outputFCBL As String = GDBHelper.GetLayerSelection(pFLayerBL, selBreach, selCountBL, exMessage, selSetBL, False)
                ' Earlier BLTemp rasters are removed before a new unique name is chosen from the
                ' same prefix.
                pUGmgr.Try2RemoveTempRasters(wspFile, "BLTemp")
                Dim rastBufferTemp As String = pUGmgr.GetUniqueName("BLTemp", wspFile.PathName)

                ' A positive breach buffer widens each breach feature into a polygon of radius
                ' extBuff before it is rasterized.
                If extBuff > 0 Then
                    Dim pFeatureBL As IFeature = selBreach.NextFeature
                    Dim pFCBL As IFeatureClass
                    Dim tempFilePath As String = System.IO.Path.GetTempFileName
                    System.IO.File.Delete(tempFilePath)
                    Dim lineTemp As String = System.IO.Path.GetFileNameWithoutExtension(tempFilePath)
                    ' The class uses the spatial reference of the last wall layer read, not the
                    ' breach layer's own.
                    pFCBL = GDBHelper.CreateFeatureClassGP(wspImdFile.PathName, lineTemp, esriGeometryType.esriGeometryPolygon, exMessage, "", "DISABLED", "DISABLED", projSR, False)
                    gpUtil.SetupEditSession(CType(pFCBL, IClass))
                    editUtil = gpUtil
                    While Not pFeatureBL Is Nothing
                        If Not trackcancel Is Nothing Then
                            If trackcancel.Continue() = False Then
                                exMessage = "Operation cancelled by the user!"
                                BuildWalls = Nothing
                                Exit Function
                            End If
                        End If
                        Dim pBfeature As IFeature = pFCBL.CreateFeature
                        Dim geomBL As IPolygon = CType(pFeatureBL.Shape, ITopologicalOperator).Buffer(extBuff)
                        pBfeature.Shape = geomBL
                        pBfeature.Store()
                        pFeatureBL = selBreach.NextFeature
                    End While

                    If Not selBreach Is Nothing Then
                        Marshal.ReleaseComObject(selBreach)
                        selBreach = Nothing
                    End If
                    gpUtil.CleanupEditSession(False)
                    editUtil = Nothing
                    dAresArray = New VarArray
                    ' The buffer class is passed by its path inside AHTemp.gdb rather than as an
                    ' object.
                    dAresArray.Add(wspImdFile.PathName & "\" & lineTemp)
                    dAresArray.Add(pFCBL.OIDFieldName)
                    dAresArray.Add(wspFile.PathName & rastBufferTemp)
                    dAresArray.Add("")
                    dAresArray.Add("")
                    dAresArray.Add(cellSize)
                    gp.Execute("PolygonToRaster_conversion", dAresArray, trackcancel)
                Else
                    ' Without a buffer the breach layer is rasterized directly as lines. A failed
                    ' selection stops the method and returns Nothing.
                    If outputFCBL = "" Then
                        dAresArray = New VarArray
                        dAresArray.Add(pFLayerBL)
                        dAresArray.Add(pFClassBL.OIDFieldName)
                        dAresArray.Add(wspFile.PathName & rastBufferTemp)
                        dAresArray.Add("")
                        dAresArray.Add("")
                        dAresArray.Add(cellSize)
                        gp.Execute("PolylineToRaster_conversion", dAresArray, trackcancel)
                    Else
                        If Not messages Is Nothing Then messages.AddMessage("Problem with input layer for Breach Line: " & lyrBLF.Name & ".")
                        BuildWalls = Nothing
                        Exit Function
                    End If
                End If

                'Bounding around data extent
                lyrExtent = RasterHelper.SetNewDefaultEnvironment(grid, exMessage)

                ' The environment was reset to the DEM's full default just above, which undoes the
                ' outer-wall extent before the breach Con runs.
                Dim innerBuffer As IGeoDataset = gpUtil.OpenRasterDatasetFromString(wspFile.PathName & rastBufferTemp)
                Dim lOpBL As ILogicalOp = New RasterMathOps
                ' Outside the breach raster walledDEM is kept, and inside it the original grid
                ' returns. For example, a wall cell at 150 over ground 100 drops back to 100,
                ' which opens a gap.
                Dim rstToWall2 As IGeoDataset = lOpBL.IsNull(innerBuffer)
                Dim pRastCondOp As IConditionalOp
                pRastCondOp = New RasterConditionalOp
                dAresArray = New VarArray
                dAresArray.Add(rstToWall2)
                dAresArray.Add(walledDEM)
                dAresArray.Add(wspFile.PathName & "geohyddem")
                dAresArray.Add(grid)
                gp.Execute("Con_sa", dAresArray, Nothing)
                walledDEM = gpUtil.OpenRasterDatasetFromString(wspFile.PathName & "geohyddem").CreateDefaultRaster()

                ' Breach cells outside the polygons and ring have received DEM values. This Con
                ' sets every cell off rstOuterWall back to NoData and keeps walledDEM on it.
                If Not lyrEWP.pLayer Is Nothing Then
                    dAresArray = New VarArray
                    dAresArray.Add(lOpBL.IsNull(rstOuterWall))
                    dAresArray.Add(rstOuterWall)
                    dAresArray.Add(wspFile.PathName & "geohyddem2")
                    dAresArray.Add(walledDEM)
                    gp.Execute("Con_sa", dAresArray, Nothing)
                    walledDEM = gpUtil.OpenRasterDatasetFromString(wspFile.PathName & "geohyddem2").CreateDefaultRaster()
                End If
            End If

            If walledDEM Is Nothing Then walledDEM = grid

            'to avoid possible error from processing, convert to integer based if the original is integer based
            If rasterprops.IsInteger() Then
                ' The wall constants and Plus give floating-point values, so an integer DEM gets
                ' an integer result through Int.
                Dim mOp As IMathOp = New RasterMathOps
                walledDEM = mOp.Int(walledDEM)
            End If

            GDBHelper.GetApLayerFullPath(lyrWDEM, inFile)

            ' The result is saved as a permanent grid named after the WalledDEM layer at the path
            ' read just above, and the saved dataset is returned.
            BuildWalls = RasterHelper.MakePermanentGrid(CType(walledDEM, IRaster), inFile, _
                       lyrWDEM.Name, True, exMessage)

        Catch ex As Exception
            ' On any exception the full exception text goes to exMessage and the method returns
            ' Nothing.
            exMessage = ex.ToString
            Exit Function

        Finally

            ' Closes an edit session that was left open when a loop was stopped by a cancel exit
            ' or an exception.
            If Not editUtil Is Nothing Then
                editUtil.CleanupEditSession(False)
                editUtil = Nothing
            End If
            If Not (lyrExtent Is Nothing) Then
                ' Resets the last analysis environment that was set, whichever stage set it.
                lyrExtent.Reset()
            End If
            If Not selBreach Is Nothing Then
                Marshal.ReleaseComObject(selBreach)
                selBreach = Nothing
            End If
            If Not selLine Is Nothing Then
                Marshal.ReleaseComObject(selLine)
                selLine = Nothing
            End If
            If Not selPoly Is Nothing Then
                Marshal.ReleaseComObject(selPoly)
                selPoly = Nothing
            End If

            ' Restores the caller's output-to-map, overwrite, extent and snap-raster settings that
            ' were saved before any tool ran.
            If Not gp Is Nothing Then
                gp.AddOutputsToMap = adOutputsToMap
                gp.OverwriteOutput = overWriteOutput
                gp.SetEnvironmentValue("Extent", strExtent)
                gp.SetEnvironmentValue("SnapRaster", strSnapRaster)
            End If

        End Try
    End Function

End Class
