' Replaces the flow directions inside lake polygons with directions produced by
' RasterHelper.ReturnFlowDirectionBowlWithLineGP from the stream grid and the rasterized lakes.
' The lakes are first rasterized at the flow direction grid's cell size. If no lake cells fall in
' the grid's extent, the input grid is copied unchanged; otherwise two IsNull/Con passes merge the
' lake directions with the original grid. Geoprocessor settings (extent, snap raster, mask,
' overwrite, add-to-map) are changed for the run and restored in the Finally block on every exit
' path.
Partial Public Class ArcHydroOp


    ''' <summary>
    ''' Layers are found by the tags FlowDirGrid, BowlFlowDir, Lake and StreamGrid. Returns a
    ''' success string, or Nothing with exMessage set on an early cancel, or the exception text
    ''' (also copied to exMessage) on failure.
    ''' </summary>
    Public Shared Function AdjustFlowDirectioninLakes(ByVal apLayers As ApFramework.ApLayers, ByVal debug As Integer, ByRef trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByRef messages As ESRI.ArcGIS.Geodatabase.IGPMessages, ByRef exMessage As String) As String
        Dim gp As ESRI.ArcGIS.Geoprocessing.GeoProcessor = Nothing
        Dim tempVal As Boolean
        Dim swOutput As Boolean
        Dim extentOld As String = Nothing
        Dim snapRasterOld As String = Nothing
        Dim maskOld As String = Nothing
        Try

            Dim pGPUtilities2 As ESRI.ArcGIS.Geoprocessing.IGPUtilities2 = New ESRI.ArcGIS.Geoprocessing.GPUtilities()
            Dim apPath As New ApFramework.ApUtilsGen
            gp = New ESRI.ArcGIS.Geoprocessing.GeoProcessor()
            ' The original flags are kept for the Finally block. Overwrite must be on because the
            ' temporary rasters reuse fixed names such as sinkGeo on every run.
            tempVal = gp.AddOutputsToMap
            swOutput = gp.OverwriteOutput
            gp.AddOutputsToMap = False
            gp.OverwriteOutput = True
            Dim tDir As String = RasterHelper.GetTempRasterWorkspace("")
            '132.................. Get Flow Direction Grid --
            Dim apFlowDirLayer As ApFramework.ApLayer = apLayers.GetApLayerByTagName("FlowDirGrid")
            Dim pGeoFlowDir As ESRI.ArcGIS.Geodatabase.IGeoDataset = CType(CType(apFlowDirLayer.pLayer, ESRI.ArcGIS.Carto.IRasterLayer).Raster, ESRI.ArcGIS.Geodatabase.IGeoDataset)
            Dim apOutFlowDirLayer As ApFramework.ApLayer = apLayers.GetApLayerByTagName("BowlFlowDir")
            Dim apLakeLayer As ApFramework.ApLayer = apLayers.GetApLayerByTagName("Lake")
            Dim pFeatlayer As ESRI.ArcGIS.Carto.IFeatureLayer = CType(apLakeLayer.pLayer, ESRI.ArcGIS.Carto.IFeatureLayer)
            Dim pFeatureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass = pFeatlayer.FeatureClass
            Dim pTable As ESRI.ArcGIS.Geodatabase.ITable = CType(pFeatureClass, ESRI.ArcGIS.Geodatabase.ITable)
            apLakeLayer.Fields.UpdateFieldsIndex(pTable)
            Dim apStreamLayer As ApFramework.ApLayer = apLayers.GetApLayerByTagName("StreamGrid")
            Dim pGeoStream As ESRI.ArcGIS.Geodatabase.IGeoDataset = CType(CType(apStreamLayer.pLayer, ESRI.ArcGIS.Carto.IRasterLayer).Raster, ESRI.ArcGIS.Geodatabase.IGeoDataset)
            ' Extent and snap raster are pinned to the flow direction grid so every intermediate
            ' raster lines up with it cell for cell. The old values are read first so they can be
            ' restored.
            extentOld = CStr(gp.GetEnvironmentValue("Extent"))
            Dim extentRas As String = CStr(pGeoFlowDir.Extent.XMin) + " " + CStr(pGeoFlowDir.Extent.YMin) + " " + CStr(pGeoFlowDir.Extent.XMax) + " " + CStr(pGeoFlowDir.Extent.YMax)
            gp.SetEnvironmentValue("Extent", extentRas)
            snapRasterOld = CStr(gp.GetEnvironmentValue("SnapRaster"))
            gp.SetEnvironmentValue("SnapRaster", apFlowDirLayer.FullDataPathFC)
            ' The mask is only saved here; each branch below sets it for its own steps.
            maskOld = CStr(gp.GetEnvironmentValue("Mask"))
            '132... Check for cancellation by the user --
            If Not trackcancel Is Nothing AndAlso Not trackcancel.Continue Then
                exMessage = "Operation cancelled by the user!"
                Return Nothing
            End If
            ' This value becomes the PolygonToRaster cell size, so lake cells match the grid's
            ' resolution.
            Dim cellsize As Double = ESRI.PRIREFEN.ApHydro.RasterHelper.GetMeanCellSize(pGeoFlowDir, exMessage)

            Try


                ' The OID field is the value field, so each lake gets its own cell value. The two
                ' empty arguments leave cell assignment and priority field at the tool defaults.
                Dim gpargs As ESRI.ArcGIS.esriSystem.VarArray = New ESRI.ArcGIS.esriSystem.VarArray()
                gpargs.Add(pFeatlayer)
                gpargs.Add(pFeatureClass.OIDFieldName)
                gpargs.Add(tDir + "sinkGeo")
                gpargs.Add("")
                gpargs.Add("")
                gpargs.Add(cellsize)
                gp.Execute("PolygonToRaster_conversion", gpargs, trackcancel)
            Catch ex As Exception
                Throw
            End Try

            Dim pRas As ESRI.ArcGIS.DataSourcesRaster.IRaster2 = CType(pGPUtilities2.OpenRasterDatasetFromString(tDir + "sinkGeo").CreateDefaultRaster, ESRI.ArcGIS.DataSourcesRaster.IRaster2)
            Dim pRasTable As ESRI.ArcGIS.Geodatabase.ITable = pRas.AttributeTable
            ' Without an attribute table the empty-lake test below cannot run. The table is built
            ' ("NONE" keeps any existing one) and the raster is reopened so the new table is
            ' visible.
            If pRasTable Is Nothing Then
                Dim gpargs As ESRI.ArcGIS.esriSystem.VarArray = New ESRI.ArcGIS.esriSystem.VarArray()
                gpargs.Add(tDir + "sinkGeo")
                gpargs.Add("NONE")
                gp.Execute("BuildRasterAttributeTable_management", gpargs, trackcancel)
                pRas = CType(pGPUtilities2.OpenRasterDatasetFromString(tDir + "SinkGeo").CreateDefaultRaster, ESRI.ArcGIS.DataSourcesRaster.IRaster2)
                pRasTable = pRas.AttributeTable
            End If

            ' Zero rows means no lake polygon produced a cell inside the extent. If the table is
            ' still Nothing, the adjustment branch runs.
            If Not pRasTable Is Nothing AndAlso pRasTable.RowCount(Nothing) = 0 Then
                gp.SetEnvironmentValue("Extent", extentRas)
                gp.SetEnvironmentValue("SnapRaster", apFlowDirLayer.FullDataPathFC)
                gp.SetEnvironmentValue("Mask", apFlowDirLayer.FullDataPathFC)

                Dim warnMessage As String = "There are no " + apLakeLayer.Name + " features within the extent of the input raster " + apFlowDirLayer.Name + "."
                warnMessage += vbCrLf + "No adjustment will be performed. The output raster " + apOutFlowDirLayer.Name + " is the same as the input raster " + apFlowDirLayer.Name + "."
                If Not messages Is Nothing Then messages.AddWarning(warnMessage)
                Dim pGPargs As ESRI.ArcGIS.esriSystem.VarArray = New ESRI.ArcGIS.esriSystem.VarArray()
                pGPargs.Add(apFlowDirLayer.FullDataPathFC)
                pGPargs.Add(apOutFlowDirLayer.FullDataPathFC)
                gp.Execute("CopyRaster_management", pGPargs, Nothing)
            Else
                ' With the lake raster as mask, the computed directions exist only at lake cells
                ' and are NoData elsewhere.
                gp.SetEnvironmentValue("Mask", tDir + "sinkGeo")
                Dim strSinkFlowDirs As String = RasterHelper.ReturnFlowDirectionBowlWithLineGP(apStreamLayer.FullDataPathFC, tDir + "sinkGeo", debug, exMessage, tDir)


                ' The mask goes back to the full grid so the merges below cover every cell, not
                ' just lakes.
                gp.SetEnvironmentValue("Mask", apFlowDirLayer.FullDataPathFC)
                Dim pGPargs As ESRI.ArcGIS.esriSystem.VarArray = New ESRI.ArcGIS.esriSystem.VarArray()
                pGPargs.Add(strSinkFlowDirs)
                pGPargs.Add(tDir + "condGeo2")
                ' Cells outside lakes (NoData in the lake result) get 1 and lake cells get 0.
                gp.Execute("IsNull_sa", pGPargs, trackcancel)

                If Not messages Is Nothing Then messages.AddMessage("Replacing flow direction within the lakes " & Now().ToString)
                pGPargs = New ESRI.ArcGIS.esriSystem.VarArray()
                pGPargs.Add(tDir + "condgeo2")
                pGPargs.Add(apFlowDirLayer.FullDataPathFC)
                pGPargs.Add(tDir + "flowDirBowl")
                pGPargs.Add(strSinkFlowDirs)
                ' Con keeps the original direction where condgeo2 is 1 and takes the lake
                ' direction where it is 0. For example, a cell outside lakes with direction 4
                ' stays 4, and a lake cell whose computed direction is 16 becomes 16.
                gp.Execute("Con_sa", pGPargs, trackcancel)

                pGPargs = New ESRI.ArcGIS.esriSystem.VarArray()
                pGPargs.Add(apStreamLayer.FullDataPathFC)
                pGPargs.Add(tDir + "condGeo3")
                ' Non-stream cells get 1 and stream cells get 0.
                gp.Execute("IsNull_sa", pGPargs, trackcancel)

                pGPargs = New ESRI.ArcGIS.esriSystem.VarArray()
                pGPargs.Add(tDir + "condgeo3")
                pGPargs.Add(tDir + "flowDirBowl")
                pGPargs.Add(tDir + "flowDirFinal")
                pGPargs.Add(apFlowDirLayer.FullDataPathFC)
                ' Non-stream cells take the merged value and stream cells fall back to the
                ' original grid, so stream paths through lakes keep their input directions. This
                ' must run after flowDirBowl exists.
                gp.Execute("Con_sa", pGPargs, trackcancel)

                pGPargs = New ESRI.ArcGIS.esriSystem.VarArray()
                pGPargs.Add(tDir + "flowDirFinal")
                pGPargs.Add(apOutFlowDirLayer.FullDataPathFC)
                ' Int writes the final grid as an integer raster at the output layer's path.
                gp.Execute("Int_sa", pGPargs, trackcancel)
            End If

            Return "Adjust Flow Direction in Lakes successfully completed!"
        Catch ex As Exception
            exMessage = ex.ToString
            ' The caller gets the same text in both the return value and exMessage.
            Return ex.ToString
        Finally
            ' gp is Nothing only if its construction failed; otherwise every saved setting is put
            ' back, even after a cancel or an exception.
            If Not gp Is Nothing Then
                gp.AddOutputsToMap = tempVal
                gp.OverwriteOutput = swOutput
                gp.SetEnvironmentValue("Extent", extentOld)
                gp.SetEnvironmentValue("SnapRaster", snapRasterOld)
                gp.SetEnvironmentValue("Mask", maskOld)
            End If
        End Try
    End Function


End Class
