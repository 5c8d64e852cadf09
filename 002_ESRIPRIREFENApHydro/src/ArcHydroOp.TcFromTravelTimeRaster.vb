' Computes time-of-concentration and travel-time attributes for drainage features, using
' ArcObjects geoprocessing and edit sessions. ComputeTcFromTravelTimeRaster sums a travel-time
' raster over each longest-flow-path zone and joins the sums onto the drainage areas to store
' their TC. It then joins the drainage areas onto the flow paths and copies TC back to them.
' ComputeTtForPreferentialLink walks the preferential links, cuts away the parts inside sink
' polygons, and adds up pipe, channel and shallow concentrated travel times in hours from the
' hydro edges that the rest overlaps, using DEM elevations for slopes. Both methods find layers
' and fields by ApLayers tag names, send progress and warnings to IGPMessages when it is given,
' stop when trackcancel says so, and return a status string.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports System.IO
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.DataSourcesRaster

Partial Public Class ArcHydroOp

#Region "Compute Basin Lag Time Tc from Travel Time Grid and Assign to Drainage Area"
    ''' <summary>
    ''' Returns a status text. A cancel returns the cancel message and an exception returns its full
    ''' text, and both are also put in exMessage. The Finally block runs on every path, so the
    ''' temporary zonal table is deleted and AddOutputsToMap is restored even after a cancel.
    ''' </summary>
    Public Shared Function ComputeTcFromTravelTimeRaster(ByVal apLayers As ApLayers, _
                                                                ByVal debug As Integer, _
                                                                ByRef trackcancel As ITrackCancel, _
                                                                ByRef messages As IGPMessages, _
                                                                ByRef exMessage As String) As String

        ' gpUtils2 is assigned the same GPUtilities object as gpUtils, so edit-session calls
        ' through either name act on the same instance.
        Dim gpUtils, gpUtils2 As IGPUtilities2
        Dim cursor As ESRI.ArcGIS.Geodatabase.ICursor = Nothing

        Dim aoGP As ESRI.ArcGIS.Geoprocessing.GeoProcessor = Nothing
        ' Holds the geoprocessor's original AddOutputsToMap setting so that Finally can put it
        ' back after it is turned off for the zonal statistics run.
        Dim bAoIsWorkFlow As Boolean
        ' Set only when the zonal table was created. It serves as the sign that TC values are
        ' available to write, and as the handle that Finally uses to delete the table.
        Dim pDatasetTable As IDataset = Nothing

        Try

            gpUtils = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass
            gpUtils2 = gpUtils
            Dim apUtils As New ApUtilsGen
            aoGP = New ESRI.ArcGIS.Geoprocessing.GeoProcessorClass
            bAoIsWorkFlow = aoGP.AddOutputsToMap

            Dim pTableBasin As ApLayer = apLayers.GetApLayerByTagName("DrainageArea")
            Dim pFeatureLayerBasin, pFeatureLayerFlowPath As IFeatureLayer
            pFeatureLayerBasin = pTableBasin.pLayer
            Dim pFeatureClassBasin As IFeatureClass = pFeatureLayerBasin.FeatureClass
            pTableBasin.Fields.UpdateFieldsIndex(pFeatureClassBasin)
            Dim pDatasetBasin As IDataset = CType(pFeatureClassBasin, IDataset)
            Dim pFieldBasinHydroID As ApField = pTableBasin.Fields.GetApFieldByTagName("HYDROID")
            Dim pFieldBasinTc As ApField = pTableBasin.Fields.GetApFieldByTagName("TC")

            '*** longest flow path
            Dim pTableFlowPath As ApLayer = apLayers.GetApLayerByTagName("LongestFlowPath")
            pFeatureLayerFlowPath = pTableFlowPath.pLayer
            Dim pFeatureClassFlowPath As IFeatureClass = pFeatureLayerFlowPath.FeatureClass
            pTableFlowPath.Fields.UpdateFieldsIndex(pFeatureClassFlowPath)
            Dim pFieldFlowPathDrainID As ApField = pTableFlowPath.Fields.GetApFieldByTagName("DRAINID")
            Dim pFieldFlowPathTc As ApField = pTableFlowPath.Fields.GetApFieldByTagName("TC")

            Dim pTableTtGrid As ApLayer = apLayers.GetApLayerByTagName("TtGrid")
            '*** create zonal table
            Dim strTTGridLayerName As String = RasterHelper.GetTempRasterWorkspace("")
            Dim strZonalTableName As String
            Dim pTable As ITable

            Dim pFeatureLayerDrainageArea As IGeoFeatureLayer
            pFeatureLayerDrainageArea = CType(pFeatureLayerBasin, IGeoFeatureLayer)
            ' Without a TtGrid target location, no zonal table or join is made. The drainage-area
            ' loop below still runs but writes nothing, and the flow paths then receive whatever
            ' TC the drainage areas already hold.
            If pTableTtGrid.TargetLocation <> "" Then
                strZonalTableName = RasterHelper.GetTempBaseName()
                strZonalTableName = strTTGridLayerName & "\" & strZonalTableName
                ' Arguments for Spatial Analyst Zonal Statistics as Table: the flow path layer as
                ' zones keyed by its DRAINID field, the travel-time raster as values, the output
                ' table path, and DATA so that NoData cells are left out of the statistics.
                Dim [paramArray] As VarArray = New VarArray
                [paramArray].Add(pFeatureLayerFlowPath)
                [paramArray].Add(pFieldFlowPathDrainID.Name)
                [paramArray].Add(pTableTtGrid.FullDataPathFC)
                [paramArray].Add(strZonalTableName)
                [paramArray].Add("DATA")

                ' Keeps the temporary table out of the map; the original setting is restored in
                ' Finally.
                aoGP.AddOutputsToMap = False
                aoGP.Execute("ZonalStatisticsAsTable_sa", [paramArray], trackcancel)

                pTable = gpUtils2.OpenTableFromString(strZonalTableName)
                pDatasetTable = pTable

                ' Joins the zone sums to the drainage area layer where the basin HydroID matches
                ' the DrainID value carried in the zonal table. Each basin row then sees the
                ' summed travel time of its flow path.
                GDBHelper.JoinTableToLayer(pFeatureLayerDrainageArea, pTable, pFieldBasinHydroID.Name, _
                                pFieldFlowPathDrainID.Name, exMessage)
            End If

            gpUtils2.SetupEditSession(pFeatureClassBasin)

            Dim pTable1 As ITable
            ' The layer's display table carries the joined columns, which the feature class alone
            ' does not. Reading through it is what exposes the SUM field.
            pTable1 = CType(pFeatureLayerDrainageArea, IDisplayTable).DisplayTable
            cursor = pTable1.Search(Nothing, False)
            Dim pRow As IRow
            Dim pFeatureBasin As IFeature
            Dim i As Long
            pRow = cursor.NextRow
            If Not messages Is Nothing Then
                messages.AddMessage("Compute Time of Concentration Tc from Travel Time raster")
            End If

            While Not pRow Is Nothing
                ''''''''''''''''''''''''''''''''''''''''''''''''
                ' stop if cancel button has been pressed
                ''''''''''''''''''''''''''''''''''''''''''''''''
                If Not trackcancel Is Nothing Then
                    If Not trackcancel.Continue Then
                        gpUtils2.CleanupEditSession(False)
                        exMessage = "Operation cancelled by the user!"
                        Return exMessage
                    End If
                End If


                ' The joined row's OID is the basin's OID, so the feature is fetched from the base
                ' feature class to write the value; the joined row itself is never stored.
                pFeatureBasin = pFeatureClassBasin.GetFeature(pRow.OID)
                If Not pDatasetTable Is Nothing Then
                    ' The joined field is found by the table's browse name followed by :SUM, which
                    ' is the total of the travel-time cells within the flow path zone.
                    pFeatureBasin.Value(pFieldBasinTc.index) = pRow.Value(pTable1.FindField(pDatasetTable.BrowseName & ":SUM"))
                    pFeatureBasin.Store()
                End If

                i = i + 1
                ' Every 5000 rows the edit session is closed and reopened, with pending window
                ' messages and finalizers processed in between, so the edits are split into
                ' batches. The counter i is not reset before the flow path loop, so that loop's
                ' first batch ends when the running total reaches 5000.
                If i = 5000 Then
                    gpUtils2.CleanupEditSession(False)
                    System.Windows.Forms.Application.DoEvents()
                    System.GC.Collect()
                    System.GC.WaitForPendingFinalizers()
                    gpUtils2.SetupEditSession(pFeatureClassBasin)
                    i = 0
                End If

                pRow = cursor.NextRow
            End While

            gpUtils2.SetupEditSession(pFeatureClassBasin)
            ' Removes the zonal-table join from the basin layer. The basin feature class is then
            ' joined onto the flow path layer in the opposite direction, matching flow path
            ' DrainID to basin HydroID.
            GDBHelper.RemoveAllJoinsLayer(pFeatureLayerBasin, exMessage)
            If Not cursor Is Nothing Then
                Marshal.ReleaseComObject(cursor)
                cursor = Nothing
            End If

            '*** join basin to flow path
            GDBHelper.JoinTableToLayer(CType(pFeatureLayerFlowPath, IGeoFeatureLayer), pFeatureClassBasin, _
                                       pFieldFlowPathDrainID.Name, pFieldBasinHydroID.Name, _
                                       exMessage)

            gpUtils2.SetupEditSession(pFeatureClassBasin)

            Dim pTableEnum As ITable
            ' The flow path display table now carries the basin columns, so each flow path row
            ' sees the TC just written to its basin.
            pTableEnum = CType(pFeatureLayerFlowPath, IDisplayTable).DisplayTable
            cursor = pTableEnum.Search(Nothing, False)
            pRow = cursor.NextRow
            If Not messages Is Nothing Then
                messages.AddMessage("Assigning Time of Concentration Tc for longest flowpath")
            End If
            ' An edit session is opened on the flow path class, which is the class written in this
            ' loop and the one reopened by its batch logic.
            gpUtils2.SetupEditSession(pFeatureClassFlowPath)
            While Not pRow Is Nothing
                ''''''''''''''''''''''''''''''''''''''''''''''''
                ' stop if cancel button has been pressed
                ''''''''''''''''''''''''''''''''''''''''''''''''
                If Not trackcancel Is Nothing Then
                    If Not trackcancel.Continue Then
                        gpUtils2.CleanupEditSession(False)
                        exMessage = "Operation cancelled by the user!"
                        Return exMessage
                    End If
                End If

                Dim player As IFeature
                player = pFeatureClassFlowPath.GetFeature(pRow.OID)
                ' The basin TC is read through the joined column named by the basin browse name, a
                ' dot and the TC field name, and is copied unchanged into the flow path's TC
                ' field.
                player.Value(pFieldFlowPathTc.index) = pRow.Value(pTableEnum.FindField( _
                               pDatasetBasin.BrowseName & "." & pFieldBasinTc.Name))
                player.Store()

                i = i + 1
                If i = 5000 Then
                    gpUtils2.CleanupEditSession(False)
                    System.Windows.Forms.Application.DoEvents()
                    System.GC.Collect()
                    System.GC.WaitForPendingFinalizers()
                    gpUtils2.SetupEditSession(pFeatureClassFlowPath)
                    i = 0
                End If

                pRow = cursor.NextRow
            End While

            ' Closes the edit session last opened by the batch logic. Releasing the cursor here
            ' leaves nothing for Finally to release on success.
            gpUtils2.CleanupEditSession(False)
            If Not cursor Is Nothing Then
                Marshal.ReleaseComObject(cursor)
                cursor = Nothing
            End If

            System.Windows.Forms.Application.DoEvents()
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()

            Return "Time of Concentration Tc from Travel Time raster computed successfully!"

        Catch ex As Exception
            ' On an exception, the edit session is cleaned up with True, unlike the False used on
            ' success and on cancel.
            If Not gpUtils Is Nothing Then
                gpUtils.CleanupEditSession(True)
            End If
            exMessage = ex.ToString
            Return ex.ToString
        Finally
            ' Deletes the temporary zonal table on every exit path, including cancellation and
            ' failure. A table that reports it cannot be deleted is left in place.
            If Not pDatasetTable Is Nothing Then
                If pDatasetTable.CanDelete Then
                    pDatasetTable.Delete()
                End If
            End If
            If Not aoGP Is Nothing Then
                aoGP.AddOutputsToMap = bAoIsWorkFlow
            End If
            If Not cursor Is Nothing Then
                Marshal.ReleaseComObject(cursor)
                cursor = Nothing
            End If

        End Try
    End Function

#End Region


#Region "Compute Travel Time for Preferential Links TT_PIPE, TT_CHANNEL, TT_CONCENTRATED"
    ''' <summary>
    ''' Writes TT_PIPE, TT_CHANNEL and TT_CONCENTRATED travel times in hours on the selected
    ''' preferential links, or on all links when none are selected. Each total is a sum over hydro
    ''' edge pieces lying on the link outside sink polygons: length in feet divided by a velocity in
    ''' feet per second times 3600. A link with no qualifying piece gets zeros.
    ''' </summary>
    Public Shared Function ComputeTtForPreferentialLink(ByVal apLayers As ApLayers, _
                                                        ByVal debug As Integer, _
                                                        ByRef trackcancel As ITrackCancel, _
                                                        ByRef messages As IGPMessages, _
                                                        ByRef exMessage As String) As String

        Dim gpUtils As IGPUtilities2 = Nothing

        Dim pFeatureClassSinkPoly As IFeatureClass = Nothing
        Dim pFeatureClassHydroEdge As IFeatureClass
        Dim pFieldFeatureType As ApField
        Dim pFieldVelocity, pFieldArea, pFieldWP As ApField
        Dim pFieldMannings As ApField
        Dim pFieldPave As ApField
        Dim pFeatureClassPrefLink As IFeatureClass
        Dim pFieldTtPipe, pFieldTtChan, pFieldTtConc As ApField
        Dim pRasterDEM As IRasterLayer

        Dim fcursor As IFeatureCursor
        Dim fcursor3 As IFeatureCursor
        Dim fcursor5 As IFeatureCursor
        Dim pStepProgressor As IStepProgressor
        Dim iPatchCounter As Long
        Dim pTopoOp As ITopologicalOperator
        Dim pGeo2 As IGeometry
        Dim pTopoOp2 As ITopologicalOperator2
        Dim pSelectionSet As ISelectionSet2
        Dim lCount As Long
        Dim pFeatureSelection As IFeatureSelection
        ' Despite its name, this is a length conversion: feet per map linear unit.
        Dim pTimeFactor As Double
        Dim pGeoDS As IGeoDataset

        Try
            gpUtils = New GPUtilitiesClass

            '*** sink polygons
            Dim pTableSink As ApLayer = apLayers.GetApLayerByTagName("SinkPoly")
            Dim pFeatureLayerSink As IFeatureLayer
            pFeatureLayerSink = pTableSink.pLayer
            pFeatureClassSinkPoly = pFeatureLayerSink.FeatureClass
            pTableSink.Fields.UpdateFieldsIndex(pFeatureClassSinkPoly)

            '*** hydroedge
            Dim pTableHydroEdge As ApLayer = apLayers.GetApLayerByTagName("HydroEdge")
            Dim pFeatureLayerHydroEdge As IFeatureLayer
            pFeatureLayerHydroEdge = pTableHydroEdge.pLayer
            pFeatureClassHydroEdge = pFeatureLayerHydroEdge.FeatureClass
            pTableHydroEdge.Fields.UpdateFieldsIndex(pFeatureClassHydroEdge)
            pFieldFeatureType = pTableHydroEdge.Fields.GetApFieldByTagName("HYDROEDGE_HYDRAULIC_TYPE_DESC")
            pFieldVelocity = pTableHydroEdge.Fields.GetApFieldByTagName("VEL_FPS")
            pFieldArea = pTableHydroEdge.Fields.GetApFieldByTagName("CSAREAFT2")
            pFieldWP = pTableHydroEdge.Fields.GetApFieldByTagName("WETPERIFT")
            pFieldMannings = pTableHydroEdge.Fields.GetApFieldByTagName("MANNINGSN")
            pFieldPave = pTableHydroEdge.Fields.GetApFieldByTagName("PAVED")

            '*** preferential link
            Dim pTablePrefLink As ApLayer = apLayers.GetApLayerByTagName("PreferentialLink")
            Dim pFeatureLayerPrefLink As IFeatureLayer
            pFeatureLayerPrefLink = pTablePrefLink.pLayer
            pFeatureClassPrefLink = pFeatureLayerPrefLink.FeatureClass
            pTablePrefLink.Fields.UpdateFieldsIndex(pFeatureClassPrefLink)
            pFieldTtPipe = pTablePrefLink.Fields.GetApFieldByTagName("TT_PIPE")
            pFieldTtChan = pTablePrefLink.Fields.GetApFieldByTagName("TT_CHANNEL")
            pFieldTtConc = pTablePrefLink.Fields.GetApFieldByTagName("TT_CONCENTRATED")

            ' The DEM supplies both the unit conversions and the elevations sampled for slopes.
            pRasterDEM = apLayers.GetApLayerByTagName("DEM").pLayer

            '*** find meters per linear unit
            pGeoDS = pRasterDEM.Raster
            ' Meters per linear unit of the DEM's spatial reference, times feet per meter, gives
            ' feet per map unit. For a DEM in meters the factor is 3.2808, so a 100 m segment
            ' counts as 328.08 ft.
            pTimeFactor = GDBHelper.ReturnMetersPerLinearUnit(pGeoDS, exMessage) * 3.280839895
            ' consider z units as well
            Dim pZUnitFactor As Double = GDBHelper.ReturnZUnitFactorGP(pGeoDS, messages, exMessage)
            ' Any text left in exMessage by either helper call triggers the fallback, so a message
            ' from the linear unit lookup also forces a Z factor of 1.
            If exMessage <> "" Then
                If Not messages Is Nothing Then
                    If Not messages Is Nothing Then
                        messages.AddMessage(exMessage)
                        messages.AddWarning("Could not obtain Z factor from projection. Using a factor of 1 instead!")
                    End If
                End If
                pZUnitFactor = 1
            End If

            Dim pIdentify As IIdentify
            ' Identify on the DEM layer returns raster identify objects, whose MapTip text is used
            ' below as the cell elevation.
            pIdentify = pRasterDEM
            Dim pArray As IArray

            Dim pFeatureSinkPoly As IFeature
            Dim pFeaPrefLink As IFeature
            Dim pFeatureHydroEdge As IFeature
            Dim i As Integer
            Dim pFeaCurveWorking As IGeometry
            Dim pCurveWorking As ICurve
            Dim avgVel, avgn, avgCs, avgWp As Object
            Dim pFlowLineSlope As Double
            Dim pElevationUS, pElevationDS As Double
            Dim sValUS, sValDs As Object
            Dim TtPipeTemp, TtChanTemp, TtConcTemp As Double
            Dim pIntersectPolygons As IGeometry
            Dim lRecordCount3 As Long
            Dim pFRo, pFRo2 As IRelationalOperator
            Dim pGeoHE As IGeometry
            Dim lRecordCount5 As Long
            Dim pCurveIntDiff As ICurve
            Dim sFTypeHE As Object

            ' If trackcancel cannot be used as a step progressor, the exception is swallowed and
            ' the method runs without a progress bar.
            Try
                If Not trackcancel Is Nothing Then
                    pStepProgressor = CType(trackcancel, IStepProgressor)
                End If
            Catch ex As Exception
                Dim e As Exception = ex
            End Try
            pFeatureSelection = pFeatureLayerPrefLink
            pSelectionSet = pFeatureSelection.SelectionSet

            lCount = pSelectionSet.Count
            ' With nothing selected on the layer, every link in the feature class is selected by
            ' ID, so the whole class is processed.
            If lCount = 0 Then
                pSelectionSet = pFeatureClassPrefLink.Select(Nothing, ESRI.ArcGIS.Geodatabase.esriSelectionType.esriSelectionTypeIDSet, _
                    ESRI.ArcGIS.Geodatabase.esriSelectionOption.esriSelectionOptionNormal, Nothing)
            End If

            lCount = pSelectionSet.Count

            If Not pStepProgressor Is Nothing Then
                pStepProgressor.MinRange = 0
                pStepProgressor.MaxRange = CInt(lCount * 2)
                pStepProgressor.StepValue = 1
                pStepProgressor.Message = "Computing travel time for preferential links.."
                pStepProgressor.Position = 0
                pStepProgressor.Show()
            End If

            If Not messages Is Nothing Then
                messages.AddMessage("Computing travel time for preferential links..")
            End If

            ' Links are changed through an update cursor over the selection, inside an edit
            ' session on the preferential link class. The cursor is released in Finally.
            gpUtils.SetupEditSession((CType(pFeatureClassPrefLink, IClass)))
            pSelectionSet.Update(Nothing, False, fcursor)
            pFeaPrefLink = fcursor.NextFeature

            Do Until pFeaPrefLink Is Nothing

                ' Per-link state is reset here: the three running totals, and i, which marks
                ' whether a sink intersection is the first one found.
                pCurveWorking = pFeaPrefLink.ShapeCopy
                i = 0
                TtPipeTemp = 0
                TtChanTemp = 0
                TtConcTemp = 0


                '*** intersect with sink polygons
                fcursor3 = GDBHelper.SpatialQuery(pFeatureClassSinkPoly, pCurveWorking, esriSpatialRelEnum.esriSpatialRelIntersects, lRecordCount3, exMessage)
                ' Every sink polygon touching the link is intersected with it in one dimension.
                ' The resulting line pieces are unioned into pGeo2, the part of the link lying
                ' inside sinks.
                pFeatureSinkPoly = fcursor3.NextFeature
                Do Until pFeatureSinkPoly Is Nothing
                    '*** intersect with sink and replace in current polygon
                    pTopoOp = pFeatureSinkPoly.ShapeCopy
                    pIntersectPolygons = pTopoOp.Intersect(pCurveWorking, esriGeometryDimension.esriGeometry1Dimension)
                    ' The first intersection seeds the union; each later one is unioned onto the
                    ' running result.
                    If i = 0 Then
                        pTopoOp2 = CType(pIntersectPolygons, ITopologicalOperator2)
                        pGeo2 = pIntersectPolygons
                    Else
                        pGeo2 = pTopoOp2.Union(pIntersectPolygons)
                        pTopoOp2 = CType(pGeo2, ITopologicalOperator2)
                    End If
                    i = i + 1
                    pFeatureSinkPoly = fcursor3.NextFeature
                Loop
                If Not fcursor3 Is Nothing Then
                    Marshal.ReleaseComObject(fcursor3)
                    fcursor3 = Nothing
                End If
                If Not pTopoOp Is Nothing Then
                    Marshal.ReleaseComObject(pTopoOp)
                    pTopoOp = Nothing
                End If

                ' With no sink overlap the whole link is used; otherwise the sink portion is cut
                ' away, so travel inside sinks never counts. For example, a 1000-unit link with
                ' 200 units inside a sink leaves 800 units to match against hydro edges.
                If pGeo2 Is Nothing Then
                    pFeaCurveWorking = pCurveWorking
                Else
                    '*** compute difference of current polyline and polygon union
                    pTopoOp = CType(pCurveWorking, ITopologicalOperator)
                    pFeaCurveWorking = pTopoOp.Difference(pGeo2)
                End If

                If Not pTopoOp Is Nothing Then
                    Marshal.ReleaseComObject(pTopoOp)
                    pTopoOp = Nothing
                End If
                If Not pTopoOp2 Is Nothing Then
                    Marshal.ReleaseComObject(pTopoOp2)
                    pTopoOp2 = Nothing
                End If

                '*** intersect with hydro edge
                fcursor5 = GDBHelper.SpatialQuery(pFeatureClassHydroEdge, pFeaCurveWorking, esriSpatialRelEnum.esriSpatialRelIntersects, lRecordCount5, exMessage)
                ' Hydro edges touching the remaining part are tested against both the trimmed
                ' curve (pFRo, pTopoOp) and the full original link shape (pFRo2).
                pFeatureHydroEdge = fcursor5.NextFeature
                pFRo = pFeaCurveWorking
                pTopoOp = pFeaCurveWorking
                pFRo2 = pFeaPrefLink.ShapeCopy
                Do Until pFeatureHydroEdge Is Nothing

                    Dim pRelOpToPoint As IRelationalOperator = CType(pFeatureHydroEdge.ShapeCopy, ICurve).ToPoint
                    pCurveWorking = pFeaPrefLink.ShapeCopy
                    ' An edge whose end point touches the link's start point is skipped before any
                    ' of its attributes are read.
                    If pRelOpToPoint.Disjoint(pCurveWorking.FromPoint) = True Then


                        sFTypeHE = pFeatureHydroEdge.Value(pFieldFeatureType.index)
                        ' Edges with a null hydraulic type are ignored without a warning. Non-null
                        ' types other than CON, CHAN and SC are also passed over without a
                        ' warning.
                        If Not IsDBNull(sFTypeHE) Then

                            ' The edge must lie wholly inside the original link, and the trimmed
                            ' curve must overlap it, contain it or lie within it. Edges that only
                            ' cross the link or run beyond it are left out.
                            If pFRo2.Contains(pFeatureHydroEdge.ShapeCopy) = True AndAlso (pFRo.Overlaps(pFeatureHydroEdge.ShapeCopy) = True Or pFRo.Contains(pFeatureHydroEdge.ShapeCopy) = True Or pFRo.Within(pFeatureHydroEdge.ShapeCopy) = True) Then

                                ' Only the length shared by the trimmed link and the edge is
                                ' timed, so edge parts inside sinks drop out.
                                pGeoHE = pTopoOp.Intersect(pFeatureHydroEdge.ShapeCopy, esriGeometryDimension.esriGeometry1Dimension)
                                If Not pGeoHE Is Nothing Then

                                    pCurveIntDiff = pGeoHE

                                    If StrComp(CStr(sFTypeHE), "CON", CompareMethod.Text) = 0 Then
                                        '*** conduit flow
                                        avgVel = pFeatureHydroEdge.Value(pFieldVelocity.index)
                                        If IsDBNull(avgVel) = False Then
                                            ' Conduit time in hours is feet divided by feet per
                                            ' second, divided by 3600. For example, 1000 map units
                                            ' at a factor of 1 and 2 ft/s give 1000 / 7200 = 0.139
                                            ' h.
                                            TtPipeTemp = TtPipeTemp + ((pCurveIntDiff.Length * pTimeFactor) / (avgVel * 3600))
                                        Else
                                            If Not messages Is Nothing Then
                                                messages.AddWarning("Velocity field " & pFieldVelocity.Name & " not populated for conduit " & _
                                                                pTableHydroEdge.Name & " with OID=" & pFeatureHydroEdge.OID)
                                            End If
                                        End If

                                    ElseIf StrComp(CStr(sFTypeHE), "CHAN", CompareMethod.Text) = 0 Then
                                        '*** channel flow
                                        avgn = pFeatureHydroEdge.Value(pFieldMannings.index)
                                        avgWp = pFeatureHydroEdge.Value(pFieldWP.index)
                                        avgCs = pFeatureHydroEdge.Value(pFieldArea.index)
                                        ' Manning's n, wetted perimeter and cross-section area
                                        ' must all be present. Otherwise a warning lists the
                                        ' missing fields and the piece adds nothing.
                                        If IsDBNull(avgn) = False And IsDBNull(avgWp) = False And IsDBNull(avgCs) = False Then
                                            pElevationUS = Double.NaN
                                            pElevationDS = Double.NaN
                                            ' Elevations start as NaN, so a failed identify or a
                                            ' non-numeric MapTip at either end leaves the slope
                                            ' NaN, which is caught below. Only the first identify
                                            ' result is read.
                                            pArray = pIdentify.Identify(pCurveIntDiff.FromPoint)
                                            If Not pArray Is Nothing Then
                                                '*** get elev US
                                                sValUS = CType(pArray.Element(0), IRasterIdentifyObj).MapTip
                                                If IsNumeric(sValUS) = True Then
                                                    pElevationUS = sValUS * pZUnitFactor
                                                End If
                                            End If
                                            pArray = pIdentify.Identify(pCurveIntDiff.ToPoint)
                                            If Not pArray Is Nothing Then
                                                '*** get elev DS
                                                sValDs = CType(pArray.Element(0), IRasterIdentifyObj).MapTip
                                                If IsNumeric(sValDs) = True Then
                                                    pElevationDS = sValDs * pZUnitFactor
                                                End If
                                            End If

                                            ' The length factor appears on both sides and cancels,
                                            ' so the slope is the Z-scaled elevation drop over the
                                            ' piece length in map units. Math.Abs makes the
                                            ' digitized direction irrelevant.
                                            pFlowLineSlope = (pElevationUS - pElevationDS) * pTimeFactor / (pCurveIntDiff.Length * pTimeFactor)
                                            pFlowLineSlope = Math.Abs(pFlowLineSlope)
                                            ' Manning's equation in US units: V = 1.49 / n * (A /
                                            ' P)^(2/3) * S^0.5. For example, A = 10, P = 8, S =
                                            ' 0.01 and n = 0.035 give R = 1.25 and R^(2/3) =
                                            ' 1.160, so V = 1.49 * 1.160 * 0.1 / 0.035 = 4.94
                                            ' ft/s. A 500 ft piece then adds 500 / (4.94 * 3600) =
                                            ' 0.028 h.
                                            avgVel = ((1.49 * (avgCs / avgWp) ^ (2 / 3) * pFlowLineSlope ^ 0.5) / avgn)

                                            ' Velocity is computed before the NaN check; with a
                                            ' NaN slope the velocity is simply not used.
                                            If Double.IsNaN(pFlowLineSlope) Then
                                                If Not messages Is Nothing Then
                                                    messages.AddWarning("DEM elevation not found for channel " & _
                                                                    pTableHydroEdge.Name & " with OID=" & pFeatureHydroEdge.OID)
                                                End If
                                            Else
                                                TtChanTemp = TtChanTemp + (pCurveIntDiff.Length * pTimeFactor) / (avgVel * 3600)
                                            End If

                                        Else
                                            '*** not all required fields populated
                                            sValUS = ""
                                            ' sValUS is reused here to build a comma-separated
                                            ' list of the missing field names. With n and area
                                            ' missing, it becomes the Manning's field name, a
                                            ' comma, then the area field name.
                                            If IsDBNull(avgn) Then
                                                sValUS = pFieldMannings.Name
                                            End If
                                            If IsDBNull(avgWp) Then
                                                If sValUS = "" Then
                                                    sValUS = pFieldWP.Name
                                                Else
                                                    sValUS = sValUS & ", " & pFieldWP.Name
                                                End If
                                            End If

                                            If IsDBNull(avgCs) Then
                                                If sValUS = "" Then
                                                    sValUS = pFieldArea.Name
                                                Else
                                                    sValUS = sValUS & ", " & pFieldArea.Name
                                                End If
                                            End If

                                            If Not messages Is Nothing Then
                                                messages.AddWarning("Fields " & sValUS & " not populated for channel " & _
                                                                pTableHydroEdge.Name & " with OID=" & pFeatureHydroEdge.OID)
                                            End If
                                        End If

                                    ElseIf StrComp(CStr(sFTypeHE), "SC", CompareMethod.Text) = 0 Then
                                        '*** shallow concentrated flow
                                        avgCs = pFeatureHydroEdge.Value(pFieldPave.index)
                                        ' The PAVED value is held in avgCs. When it is null, the
                                        ' piece is skipped with a warning.
                                        If IsDBNull(avgCs) = False Then
                                            pElevationUS = Double.NaN
                                            pElevationDS = Double.NaN
                                            ' Elevations and slope are found the same way as for
                                            ' channels, including the NaN handling.
                                            pArray = pIdentify.Identify(pCurveIntDiff.FromPoint)
                                            If Not pArray Is Nothing Then
                                                sValUS = CType(pArray.Element(0), IRasterIdentifyObj).MapTip
                                                If IsNumeric(sValUS) = True Then
                                                    pElevationUS = sValUS * pZUnitFactor
                                                End If
                                            End If
                                            pArray = pIdentify.Identify(pCurveIntDiff.ToPoint)
                                            If Not pArray Is Nothing Then
                                                sValDs = CType(pArray.Element(0), IRasterIdentifyObj).MapTip
                                                If IsNumeric(sValDs) = True Then
                                                    pElevationDS = sValDs * pZUnitFactor
                                                End If
                                            End If

                                            pFlowLineSlope = (pElevationUS - pElevationDS) * pTimeFactor / (pCurveIntDiff.Length * pTimeFactor)
                                            pFlowLineSlope = Math.Abs(pFlowLineSlope)

                                            ' PAVED = 1 uses 20.3282·√S and any other non-null
                                            ' value uses 16.1345·√S, in ft/s. At S = 0.01 these
                                            ' give 2.033 and 1.613 ft/s.
                                            If avgCs = 1 Then
                                                '*** paved
                                                avgVel = (20.3282 * pFlowLineSlope ^ 0.5)
                                            Else
                                                avgVel = (16.1345 * pFlowLineSlope ^ 0.5)
                                            End If

                                            If Double.IsNaN(pFlowLineSlope) Then
                                                If Not messages Is Nothing Then
                                                    messages.AddWarning("DEM elevation not found for shallow concentrated " & _
                                                                    pTableHydroEdge.Name & " with OID=" & pFeatureHydroEdge.OID)
                                                End If
                                            Else
                                                ' Same hours formula as the other types. For
                                                ' example, an unpaved piece at S = 0.01 runs at
                                                ' 1.613 ft/s, so 300 ft adds 300 / (1.613 * 3600) =
                                                ' 0.052 h.
                                                TtConcTemp = TtConcTemp + (pCurveIntDiff.Length * pTimeFactor) / (avgVel * 3600)
                                            End If
                                        Else
                                            If Not messages Is Nothing Then
                                                messages.AddWarning("Paved field " & pFieldPave.Name & " not populated for shallow concentrated " & _
                                                                pTableHydroEdge.Name & " with OID=" & pFeatureHydroEdge.OID)
                                            End If
                                        End If
                                    End If

                                    ' pGeoHE and pCurveIntDiff point at the same intersection
                                    ' geometry, and both are released before the next edge.
                                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pGeoHE)
                                    pGeoHE = Nothing
                                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pCurveIntDiff)
                                    pCurveIntDiff = Nothing
                                End If
                            End If
                        End If
                    End If

                    pFeatureHydroEdge = fcursor5.NextFeature

                Loop
                If Not fcursor5 Is Nothing Then
                    Marshal.ReleaseComObject(fcursor5)
                    fcursor5 = Nothing
                End If

                ' The totals are written even when they are zero, so any earlier values on a link
                ' with no matching edges are overwritten with 0.
                pFeaPrefLink.Value(pFieldTtPipe.index) = TtPipeTemp
                pFeaPrefLink.Value(pFieldTtChan.index) = TtChanTemp
                pFeaPrefLink.Value(pFieldTtConc.index) = TtConcTemp
                fcursor.UpdateFeature(pFeaPrefLink)

                iPatchCounter = iPatchCounter + 1
                If iPatchCounter = 5000 Then
                    iPatchCounter = 0
                End If
                If Not pStepProgressor Is Nothing Then
                    pStepProgressor.Step()
                End If

                ' The per-link geometries are released and cleared. Clearing pGeo2 matters because
                ' the next link tests it for Nothing to decide whether any sink was hit.
                If Not pTopoOp Is Nothing Then
                    Marshal.ReleaseComObject(pTopoOp)
                    pTopoOp = Nothing
                End If
                If Not pTopoOp2 Is Nothing Then
                    Marshal.ReleaseComObject(pTopoOp2)
                    pTopoOp2 = Nothing
                End If
                If Not pGeo2 Is Nothing Then
                    Marshal.ReleaseComObject(pGeo2)
                    pGeo2 = Nothing
                End If
                If Not pFeaCurveWorking Is Nothing Then
                    Marshal.ReleaseComObject(pFeaCurveWorking)
                    pFeaCurveWorking = Nothing
                End If
                pFeaPrefLink = fcursor.NextFeature
            Loop
            ' Closes the edit session with False once every link has been updated; exceptions take
            ' the Catch path with True instead.
            gpUtils.CleanupEditSession(False)

            Return "Computing travel time for preferential links completed successfully!"
        Catch ex As Exception
            If Not gpUtils Is Nothing Then gpUtils.CleanupEditSession(True)
            exMessage = ex.ToString
            Return ex.ToString
        Finally
            ' Runs on success and on failure: it pumps window messages, forces a collection with
            ' finalizers, then releases whichever cursors are still held.
            System.Windows.Forms.Application.DoEvents()
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()

            If Not fcursor5 Is Nothing Then
                Marshal.ReleaseComObject(fcursor5)
                fcursor5 = Nothing
            End If
            If Not fcursor Is Nothing Then
                Marshal.ReleaseComObject(fcursor)
                fcursor = Nothing
            End If
            If Not fcursor3 Is Nothing Then
                Marshal.ReleaseComObject(fcursor3)
                fcursor3 = Nothing
            End If

        End Try
    End Function

#End Region

End Class
