' Builds a travel-time raster for a watershed from flow direction, zone, roughness, rainfall,
' slope and cover rasters plus channel attributes on stream edges, then saves it as the layer
' tagged "TtGrid". It first derives a per-cell flow length from flow direction, splits that length
' by zone (1, 2 and optionally 3), and applies a separate time expression to each zone. The zone
' grids are mosaicked into the zone 1 grid, which is copied to its permanent location. All work
' runs through one Geoprocessor whose extent, snap raster and output flags are changed for the run
' and restored in the Finally block, whether the run succeeds, fails or returns early.
Imports SDF2XML
Imports System
Imports System.Windows.Forms
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports System.Runtime.InteropServices
Imports System.Data.OleDb

Partial Public Class ArcHydroOp

#Region "Public Function used by command buttons"
         
#End Region
#Region "Private functions for Arc Hydro tools"
 
        ''' <summary>
        ''' Returns a status string: a fixed success text, or the same text it puts in exMessage
        ''' when validation fails or an exception is caught. Every intermediate raster is written
        ''' under the temporary raster workspace with a fixed name, and later steps find each
        ''' other's outputs only through those names. The call order therefore matters: the length
        ''' grid comes first, then the zone grids, then the mosaic.
        ''' </summary>
        Public Shared Function ComputeTimeofConcentration(ByVal apLayers As ESRI.PRIREFEN.ApFramework.ApLayers, ByVal debug As Integer, ByRef trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByRef messages As ESRI.ArcGIS.Geodatabase.IGPMessages, _
        ByRef exMessage As String) As String

            ' These are declared outside the Try so that Finally can put back the geoprocessor
            ' settings saved here.
            Dim oldOutput As Boolean
            Dim oldOverwrite As Boolean
            Dim oldExtent As String = Nothing
            Dim oldSnapGrid As String = Nothing
            Dim demMeanCellSize As Double
            Dim tempDir As String

            Dim rPath As String = Nothing
            Dim gp As Geoprocessor = Nothing

            Try
                Dim gpUtil As IGPUtilities2 = New GPUtilities
                Dim computeZone3 As Boolean = False
 
                'Stream cell length grid (flow direction should be computed)
                Dim drainageAreaLayer As ApLayer = apLayers.GetApLayerByTagName("DrainageArea")
                ' The same layer object is used through two interfaces: as a feature layer for its
                ' class and selection, and as a geodataset for its extent.
                Dim drainageAreaFlayer As IFeatureLayer = drainageAreaLayer.pLayer
                Dim drainageAreaGeoD As IGeoDataset = drainageAreaFlayer
                Dim drainageAreaF As IFeatureClass = drainageAreaFlayer.FeatureClass
                drainageAreaLayer.Fields.UpdateFieldsIndex(drainageAreaF)

                Dim drainageAreaFSlct As IFeatureSelection = drainageAreaFlayer
                ' Clears any selection on the drainage area layer before its extent is read and
                ' the tools run.
                drainageAreaFSlct.SelectionSet = Nothing

                Dim hydroEdgeLayer As ApLayer = apLayers.GetApLayerByTagName("HydroEdge")
                Dim hydroEdgeFlayer As IFeatureLayer = hydroEdgeLayer.pLayer

                Dim flowDirGridLayer As ApLayer = apLayers.GetApLayerByTagName("FlowDirGrid")
                ' The flow direction raster sets the cell size used for the length grid and for
                ' every rasterised channel field, so all grids share one resolution.
                Dim flowDirGeoD As IGeoDataset = CType(flowDirGridLayer.pLayer, IRasterLayer).Raster

                Dim tR55ZoneLayer As ApLayer = apLayers.GetApLayerByTagName("TR55Zone")
                Dim tr55ZoneGeoD As IGeoDataset = CType(tR55ZoneLayer.pLayer, IRasterLayer).Raster

                Dim manningLayer As ApLayer = apLayers.GetApLayerByTagName("ManNGrid")
                Dim manningGeoD As IGeoDataset = CType(manningLayer.pLayer, IRasterLayer).Raster

                Dim coverLayer As ApLayer = apLayers.GetApLayerByTagName("SurfaceGrid")
                Dim coverGeoD As IGeoDataset = CType(coverLayer.pLayer, IRasterLayer).Raster

                Dim rain2YrLayer As ApLayer = apLayers.GetApLayerByTagName("Rain2YrInch")
                Dim rain2yrGeoD As IGeoDataset = CType(rain2YrLayer.pLayer, IRasterLayer).Raster

                Dim slopeLayer As ApLayer = apLayers.GetApLayerByTagName("Slopefpf")
                Dim slopeGeoD As IGeoDataset = CType(slopeLayer.pLayer, IRasterLayer).Raster

                Dim timeOfConcLayer As ApLayer = apLayers.GetApLayerByTagName("TtGrid")

                ' If the flow direction cell is 10 units, straight steps are 10 long and diagonal
                ' steps are 14.1 long.
                demMeanCellSize = RasterHelper.GetMeanCellSize(flowDirGeoD, exMessage)
                ' Output names are appended directly to this path, as in tempDir & "length".
                tempDir = RasterHelper.GetTempRasterWorkspace("")
                gp = New Geoprocessor
                ' The old flags are saved first so that Finally can restore them after they are
                ' overridden.
                oldOutput = gp.AddOutputsToMap
                oldOverwrite = gp.OverwriteOutput
                gp.AddOutputsToMap = False
                gp.OverwriteOutput = True

                ' The extent string is "xmin ymin xmax ymax" separated by spaces, taken from the
                ' drainage area layer. If that layer has no geodataset, the current extent is
                ' kept, and Finally still writes back the saved value.
                oldExtent = gp.GetEnvironmentValue("Extent")
                If drainageAreaGeoD IsNot Nothing Then

                    Const extent_separator As String = " "
                    Dim ext As String = drainageAreaGeoD.Extent.XMin & extent_separator & drainageAreaGeoD.Extent.YMin & extent_separator & drainageAreaGeoD.Extent.XMax & extent_separator & drainageAreaGeoD.Extent.YMax

                    gp.SetEnvironmentValue("Extent", ext)
                End If

                oldSnapGrid = gp.GetEnvironmentValue("SnapRaster")
                ' Snapping to the flow direction grid aligns every output cell with the length
                ' grid, which the later cell-by-cell expressions rely on.
                gp.SetEnvironmentValue("SnapRaster", flowDirGridLayer.FullDataPathFC)

                If Not (messages Is Nothing) Then messages.AddMessage("Creating cell length grid based on flow direction")
                Dim vArr As IVariantArray = New VarArray
                vArr.Add(flowDirGridLayer.FullDataPathFC)
                ' Con_sa takes these arguments in order: the condition raster, the value when
                ' true, the output, the value when false, and the where clause. Cells coded 2, 8,
                ' 32 or 128 (the diagonal directions in the D8 encoding) get 1.41 times the cell
                ' size, roughly √2. All other cells get one cell size.
                vArr.Add(1.41 * demMeanCellSize)
                vArr.Add(tempDir & "length")
                vArr.Add(demMeanCellSize)
                vArr.Add("VALUE IN (2,8,32,128)")
                gp.Execute("Con_sa", vArr, trackcancel)

                If hydroEdgeFlayer IsNot Nothing Then
                    Dim hydroEdgeF As IFeatureClass = hydroEdgeFlayer.FeatureClass
                    hydroEdgeLayer.Fields.UpdateFieldsIndex(hydroEdgeF)
                    ' A Nothing filter counts every feature, so zone 3 is skipped entirely when
                    ' the edge class is empty.
                    If hydroEdgeF.FeatureCount(Nothing) > 0 Then

                        'Stream cross-sectional area, wetted perimeter, and Manning's n for channels used in travel time grids
                        Dim oRasterBandCol2 As IRasterBandCollection = tr55ZoneGeoD
                        Dim tr55Band As IRasterBand = oRasterBandCol2.Item(0)
                        Dim tr55HasTable As Boolean
                        tr55Band.HasTable(tr55HasTable)

                        ' Channel travel time is computed only if the zone raster has an attribute
                        ' table with at least one row for VALUE 3. Otherwise computeZone3 stays
                        ' False and the mosaic uses zones 1 and 2 only.
                        If tr55HasTable Then
                            Dim tr55Table As ITable = tr55Band.AttributeTable
                            Dim tr55QueryFilter As IQueryFilter = New QueryFilter
                            tr55QueryFilter.WhereClause = "VALUE = 3"
                            Dim joinedCount As Integer = tr55Table.RowCount(tr55QueryFilter)
                            If (joinedCount > 0) Then


                                Dim csAreaField As ApField = hydroEdgeLayer.Fields.GetApFieldByTagName("CSAREAFT2")
                                Dim wetPerimeterField As ApField = hydroEdgeLayer.Fields.GetApFieldByTagName("WETPERIFT")
                                Dim manningField As ApField = hydroEdgeLayer.Fields.GetApFieldByTagName("MANNINGSN")
                                Dim edgeTypeDesc As ApField = hydroEdgeLayer.Fields.GetApFieldByTagName("HYDROEDGE_HYDRAULIC_TYPE_DESC")

                                tR55QueryFilter = New QueryFilter
                                ' Each of the three checks returns at once if any channel edge has
                                ' a null in the field. A null would leave NoData holes in the
                                ' channel rasters and so in the zone 3 times. Finally still
                                ' restores the environment on these returns.
                                tR55QueryFilter.WhereClause = edgeTypeDesc.Name + " = 'CHAN' AND " + csAreaField.Name + " Is Null"
                                joinedCount = hydroEdgeF.FeatureCount(tR55QueryFilter)
                                If joinedCount > 0 Then
                                    exMessage = "Null value found for " + csAreaField.Name + " for Channel type features in " + hydroEdgeLayer.Name
                                    Return exMessage
                                End If
                                If tR55QueryFilter IsNot Nothing Then
                                    ' The filter object is released before the variable is reused
                                    ' for the next query.
                                    Marshal.ReleaseComObject(tR55QueryFilter)
                                    tR55QueryFilter = Nothing
                                End If


                                tR55QueryFilter = New QueryFilter
                                tR55QueryFilter.WhereClause = edgeTypeDesc.Name + " = 'CHAN' AND " + manningField.Name + " Is Null"
                                joinedCount = hydroEdgeF.FeatureCount(tR55QueryFilter)
                                If joinedCount > 0 Then
                                    exMessage = "Null value found for " + manningField.Name + " for Channel type features in " + hydroEdgeLayer.Name
                                    Return exMessage
                                End If
                                If tR55QueryFilter IsNot Nothing Then
                                    Marshal.ReleaseComObject(tR55QueryFilter)
                                    tR55QueryFilter = Nothing
                                End If

                                tR55QueryFilter = New QueryFilter
                                tR55QueryFilter.WhereClause = edgeTypeDesc.Name + " = 'CHAN' AND " + wetPerimeterField.Name + " Is Null"
                                joinedCount = hydroEdgeF.FeatureCount(tR55QueryFilter)
                                If joinedCount > 0 Then
                                    exMessage = "Null value found for " + wetPerimeterField.Name + " for Channel type features in " + hydroEdgeLayer.Name
                                    Return exMessage
                                End If
                                If tR55QueryFilter IsNot Nothing Then
                                    Marshal.ReleaseComObject(tR55QueryFilter)
                                    tR55QueryFilter = Nothing
                                End If
                                Dim hydroEdgeFSlct As IFeatureSelection = hydroEdgeFlayer
                                hydroEdgeFSlct.SelectionSet = Nothing
                                vArr = New VarArray
                                vArr.Add(hydroEdgeLayer.FullDataPathFC)
                                vArr.Add(hydroEdgeLayer.Name + "_channel")
                                vArr.Add(edgeTypeDesc.Name + " = 'CHAN'")
                                ' Creates a temporary layer named after the edge layer with
                                ' "_channel", holding only the edges whose hydraulic type is CHAN.
                                ' The three conversions below read this layer by name.
                                gp.Execute("MakeFeatureLayer_management", vArr, trackcancel)

                                vArr = New VarArray
                                vArr.Add(hydroEdgeLayer.Name + "_channel")
                                vArr.Add(csAreaField.Name)
                                vArr.Add(tempDir & "csAreaGeo")
                                vArr.Add(demMeanCellSize)
                                ' Each field is burned into a raster at the flow direction cell
                                ' size. Cells with no channel edge stay NoData, so the zone 3
                                ' velocity exists only along channels.
                                gp.Execute("FeatureToRaster_conversion", vArr, trackcancel)

                                vArr = New VarArray
                                vArr.Add(hydroEdgeLayer.Name + "_channel")
                                vArr.Add(wetPerimeterField.Name)
                                vArr.Add(tempDir & "wettedPeriGeo")
                                vArr.Add(demMeanCellSize)
                                gp.Execute("FeatureToRaster_conversion", vArr, trackcancel)

                                vArr = New VarArray
                                vArr.Add(hydroEdgeLayer.Name + "_channel")
                                vArr.Add(manningField.Name)
                                vArr.Add(tempDir & "hydroedgeNGeo")
                                vArr.Add(demMeanCellSize)
                                gp.Execute("FeatureToRaster_conversion", vArr, trackcancel)


                                ''Time of concentration for Zone 3: Channel Flow
                                If Not (messages Is Nothing) Then messages.AddMessage("Computing travel time for hydroEdge flow")
                                vArr = New VarArray
                                ' The velocity grid is 1.49 × (area/perimeter)^0.6667 × slope^0.5
                                ' / n. For example, with area 20, perimeter 10, slope 0.01 and n
                                ' 0.05, the ratio is 2, 2^0.6667 ≈ 1.587, and the velocity is 1.49
                                ' × 1.587 × 0.1 / 0.05 ≈ 4.73.
                                vArr.Add("(1.49 * Power((" & Chr(34) & tempDir & "csAreaGeo" & Chr(34) & "/" & Chr(34) & tempDir & "wettedPeriGeo" & Chr(34) & ") , 0.6667) * Power(" & Chr(34) & slopeLayer.FullDataPathFC & Chr(34) & ",0.5)) / " & Chr(34) & tempDir & "hydroedgeNGeo" & Chr(34))
                                vArr.Add(tempDir & "zone3VGeo")
                                gp.Execute("RasterCalculator_sa", vArr, trackcancel)

                                vArr = New VarArray
                                vArr.Add(tR55ZoneLayer.FullDataPathFC)
                                vArr.Add(tempDir & "length")
                                vArr.Add(tempDir & "length3")
                                vArr.Add("")
                                vArr.Add("VALUE=3")
                                ' An empty false value makes every cell outside zone 3 NoData, so
                                ' length3 holds flow length only where the zone raster is 3.
                                gp.Execute("Con_sa", vArr, trackcancel)

                                vArr = New VarArray
                                ' Time is length divided by 3600 × velocity. A 100-unit cell at
                                ' 4.73 gives 100 / 17028 ≈ 0.0059, which is hours when velocity is
                                ' per second.
                                vArr.Add("(" & Chr(34) & tempDir & "length3" & Chr(34) & ")/(3600 * " & Chr(34) & tempDir & "Zone3VGeo" & Chr(34) & ")")
                                vArr.Add(tempDir & "zone3TtGeo")
                                ' The flag is set before the tool runs, but any failure in Execute
                                ' goes straight to Catch, so the mosaic choice below is reached
                                ' only after success.
                                computeZone3 = True
                                gp.Execute("RasterCalculator_sa", vArr, trackcancel)
                                ' Errors from deleting the temporary channel layer are swallowed,
                                ' so a failed cleanup cannot abort the run.
                                Try
                                    If Not (messages Is Nothing) Then messages.AddMessage("Deleting View")
                                    vArr = New VarArray
                                    vArr.Add(hydroEdgeLayer.Name + "_channel")
                                    gp.Execute("Delete_management", vArr, Nothing)
                                Catch ex As Exception
                                End Try
                            End If
                        End If
                    End If
                End If

                ' The zone 1 and zone 2 length grids are always built, whether or not zone 3 was.
                ' Each is NoData outside its own zone.
                vArr = New VarArray
                vArr.Add(tR55ZoneLayer.FullDataPathFC)
                vArr.Add(tempDir & "length")
                vArr.Add(tempDir & "length1")
                vArr.Add("")
                vArr.Add("VALUE=1")
                gp.Execute("Con_sa", vArr, trackcancel)

                vArr = New VarArray
                vArr.Add(tR55ZoneLayer.FullDataPathFC)
                vArr.Add(tempDir & "length")
                vArr.Add(tempDir & "length2")
                vArr.Add("")
                vArr.Add("VALUE=2")
                gp.Execute("Con_sa", vArr, trackcancel)

                ''Time of concentration for Zone 1: Sheet Flow
                If Not (messages Is Nothing) Then messages.AddMessage("Computing travel time for sheet flow")
                vArr = New VarArray
                ' Sheet flow time is 0.007 × (n × length)^0.8 / (rain^0.5 × slope^0.4), with no
                ' 3600 divisor. With n 0.15, length 14.1, rain 3.5 and slope 0.02, the value is
                ' 0.007 × 1.821 / (1.871 × 0.209) ≈ 0.033.
                vArr.Add("(0.007 * Power(" & Chr(34) & manningLayer.FullDataPathFC & Chr(34) & " * " & Chr(34) & tempDir & "length1" & Chr(34) & ",0.8))" & _
                 "/(Power(" & Chr(34) & rain2YrLayer.FullDataPathFC & Chr(34) & ",0.5) * Power(" & Chr(34) & slopeLayer.FullDataPathFC & Chr(34) & ",0.4))")
                vArr.Add(tempDir & "zone1TtGeo")
                gp.Execute("RasterCalculator_sa", vArr, trackcancel)

                vArr = New VarArray
                vArr.Add(coverLayer.FullDataPathFC)
                vArr.Add(1)
                vArr.Add(tempDir & "pavedCond")
                ' Produces 1 where the cover raster equals 1 and 0 elsewhere. This becomes the
                ' paved condition for the Con below.
                gp.Execute("EqualTo_sa", vArr, trackcancel)

                ''Time of concentration for Zone 2: Shallow Concentrated Flows
                If Not (messages Is Nothing) Then messages.AddMessage("Computing travel time for shallow concentrated flow - paved")
                vArr = New VarArray
                ' Velocity is the coefficient times the square root of slope; with s = 0.04 and
                ' 20.3282 that is 4.07 ft/s, so a 10 ft cell takes about 0.00068 h.
                vArr.Add("(" & Chr(34) & tempDir & "length2" & Chr(34) & ")/(3600 * 20.3282 * Power(" & Chr(34) & slopeLayer.FullDataPathFC & Chr(34) & ",0.5))")
                vArr.Add(tempDir & "zone2TtPvdGeo")
                gp.Execute("RasterCalculator_sa", vArr, trackcancel)

                If Not (messages Is Nothing) Then messages.AddMessage("Computing travel time for shallow concentrated flow - unpaved")
                vArr = New VarArray
                ' This uses the same form as the paved grid but with a smaller coefficient, so
                ' each cell takes longer. At slope 0.04 the velocity is 16.1345 × 0.2 ≈ 3.23, and
                ' a 10-unit cell takes about 0.00086.
                vArr.Add("(" & Chr(34) & tempDir & "length2" & Chr(34) & ")/(3600 * 16.1345 * Power(" & Chr(34) & slopeLayer.FullDataPathFC & Chr(34) & ",0.5))")
                vArr.Add(tempDir & "zn2TtUnpvdGeo")
                gp.Execute("RasterCalculator_sa", vArr, trackcancel)

                vArr = New VarArray
                vArr.Add(tempDir & "pavedCond")
                vArr.Add(tempDir & "zone2TtPvdGeo")
                vArr.Add(tempDir & "zone2TtGeo")
                vArr.Add(tempDir & "zn2TtUnpvdGeo")
                vArr.Add("")
                ' With an empty where clause, Con treats nonzero condition cells as true. Paved
                ' cells (1) take the paved time, and all other cells (0) take the unpaved time.
                gp.Execute("Con_sa", vArr, trackcancel)

                If Not (messages Is Nothing) Then messages.AddMessage("Combining travel times from each zone")
                ' The zone grids are written into zone1TtGeo as the mosaic target, so that raster
                ' ends up holding the combined result. Because each zone grid is NoData outside
                ' its zone, overlapping values are rare and the FIRST rule matters little.
                If Not computeZone3 Then
                    'Combine time of concentration from zone 2 and zone 1
                    vArr = New VarArray
                    vArr.Add(tempDir & "zone2TtGeo")
                    vArr.Add(tempDir & "zone1TtGeo")
                    vArr.Add("FIRST")
                    gp.Execute("Mosaic_management", vArr, Nothing)

                Else
                    'Combine time of concentration from all zones
                    vArr = New VarArray
                    ' Several mosaic inputs are passed as one semicolon-separated string.
                    vArr.Add(tempDir & "zone2TtGeo;" & tempDir & "zone3TtGeo")
                    vArr.Add(tempDir & "zone1TtGeo")
                    vArr.Add("FIRST")
                    gp.Execute("Mosaic_management", vArr, Nothing)

                End If


                ' zone1TtGeo is reopened here because, after the mosaic, it holds the travel times
                ' from every zone.
                Dim zone1ttGeo As IRaster = _
                    gpUtil.OpenRasterDatasetFromString(tempDir & "zone1TtGeo").CreateDefaultRaster

                GDBHelper.GetApLayerFullPath(timeOfConcLayer, rPath)
                rPath = timeOfConcLayer.FullDataPath
                ' Copies the combined raster to the full data path of the TtGrid layer, under that
                ' layer's name.
                RasterHelper.MakePermanentGrid(zone1ttGeo, rPath, timeOfConcLayer.Name, True, exMessage)
                Return "Computing time of concentration completed successfully!"
            Catch ex As Exception
                ' The full exception text, including the stack trace, is returned. Callers can
                ' tell failure from success only by comparing against the success string.
                exMessage = ex.ToString
                Return exMessage
            Finally
                ' If the geoprocessor was never created because an exception came before it, there
                ' is nothing to restore. Otherwise the output flags, snap raster and extent are
                ' reset to the values saved earlier.
                If Not (gp Is Nothing) Then
                    gp.AddOutputsToMap = oldOutput
                    gp.OverwriteOutput = oldOverwrite

                    gp.SetEnvironmentValue("SnapRaster", oldSnapGrid)
                    gp.SetEnvironmentValue("Extent", oldExtent)
                End If
            End Try


        End Function

#End Region
         

#Region "Helper functions for Arc Hydro tools"
   
#End Region
#Region "Attributes functions for Arc Hydro tools"
     

#End Region
    End Class
