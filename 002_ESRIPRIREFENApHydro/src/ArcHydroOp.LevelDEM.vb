' Holds shared numeric helpers and a DEM-leveling routine for the partial class. FormatNumber
' rounds a value for display. GAndACumulativeInfiltrationNext iterates an implicit
' cumulative-infiltration equation. GetTSIntervalInHourTS2 converts a time-step length to hours.
' LevelDEM rasterizes the lake polygons onto the raw DEM grid, computes one fill elevation per
' lake area, copies the raw DEM to the output and mosaics the lake raster over it. It changes the
' geoprocessor's overwrite, add-to-map, extent, mask and snap settings and restores them in its
' Finally block, so that block must remain the single exit cleanup.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Threading
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Carto
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Framework
Imports System.Globalization

Partial Public Class ArcHydroOp


    ''' <summary>
    ''' Rounds with Math.Round, which uses to-even rounding for midpoints, then formats with a fixed
    ''' pattern in the current culture. For example, value 3.14159 with roundingConst 2 gives
    ''' "3.14". Any roundingConst outside 0 to 4 returns the unrounded CStr text. If anything
    ''' throws, the empty Catch makes the function return Nothing.
    ''' </summary>
    Private Shared Function FormatNumber(ByVal value As Double, ByVal roundingConst As Integer) As String

        Try

            Select Case roundingConst
                Case 0
                    Return Format(Math.Round(value, roundingConst), "0")
                Case 1
                    Return Format(Math.Round(value, roundingConst), "0.0")
                Case 2
                    Return Format(Math.Round(value, roundingConst), "0.00")
                Case 3
                    Return Format(Math.Round(value, roundingConst), "0.000")
                Case 4
                    Return Format(Math.Round(value, roundingConst), "0.0000")
                Case Else
                    Return CStr(value)
            End Select
        Catch ex As Exception

        End Try

    End Function


    ''' <summary>
    ''' Solves the implicit equation F_next = F + K*dt +
    ''' phiDeltaTheta*ln((F_next+phiDeltaTheta)/(F+phiDeltaTheta)) by fixed-point iteration,
    ''' starting from the current total F. Tracing phiDeltaTheta=1, K=1, dt=1, F=0 gives iterates 1,
    ''' then 1.6931, then 1.9907, converging upward. Iteration stops when two successive iterates
    ''' agree to 4 decimals or maxIteration is hit. Any exception returns 0.
    ''' </summary>
    Public Shared Function GAndACumulativeInfiltrationNext(ByVal phiDeltaTheta As Double, ByVal hydraulicK As Double _
                                         , ByVal deltaT As Double, ByVal cumInfiltration As Double _
                                         , ByVal maxIteration As Long) As Double

        Try
            Dim cumInfiltrationNext As Double
            Dim cumInfiltrationAdj As Double
            Dim cumInfiltrationCurrent As Double
            Dim iteration As Long
            ' Both the previous-iterate holder and the value fed into the log start at the given
            ' total, so the first pass evaluates the log at ratio 1.
            cumInfiltrationCurrent = cumInfiltration
            cumInfiltrationAdj = cumInfiltration
            cumInfiltrationNext = Double.NaN
            ' Without a suction term the step is F + K*dt; the log below would be 0/0 at F = 0.
            If phiDeltaTheta = 0 Then Return cumInfiltration + hydraulicK * deltaT

            ' cumInfiltrationNext starts as NaN, so the loop body always runs at least
            ' once.
            While Math.Round(cumInfiltrationCurrent, 4) <> Math.Round(cumInfiltrationNext, 4)
                cumInfiltrationCurrent = cumInfiltrationAdj
                ' A negative log argument gives NaN rather than an exception. Because NaN never
                ' equals NaN, the loop then runs until the maxIteration cap.
                cumInfiltrationNext = cumInfiltration + hydraulicK * deltaT + phiDeltaTheta * Math.Log((cumInfiltrationAdj + phiDeltaTheta) / (cumInfiltration + phiDeltaTheta))
                cumInfiltrationAdj = cumInfiltrationNext
                iteration = iteration + 1
                ' The cap is the only exit when iterates oscillate or become NaN. A maxIteration
                ' of 1 or less returns after a single pass.
                If iteration >= maxIteration Then
                    Return cumInfiltrationAdj
                End If

            End While
            Return cumInfiltrationAdj

        Catch ex As Exception

        End Try

    End Function

    ''' <param name="tsInterval">This ts interval </param>
    ''' <param name="tsIntervalunit"> time unit </param>
    ''' <returns>time steps interval in hours</returns>
    Public Shared Function GetTSIntervalInHourTS2(ByRef tsInterval As Long, ByRef tsIntervalunit As String) As Double

        ' The result is 0 for an unrecognized unit, for "OTHER", or when an exception is
        ' swallowed. The unit is upper-cased first, so matching ignores case.
        Try
            If IsDBNull(tsIntervalunit) Then
                GetTSIntervalInHourTS2 = 0.0
                Exit Function
            End If

            Select Case UCase(tsIntervalunit)
                Case "SECOND"
                    ' tsInterval is a Long, and dividing by a Double literal keeps fractions. For
                    ' example, 15 MINUTE gives 0.25 hours.
                    GetTSIntervalInHourTS2 = tsInterval / 3600.0
                Case "MINUTE"
                    GetTSIntervalInHourTS2 = tsInterval / 60.0
                Case "HOUR"
                    GetTSIntervalInHourTS2 = tsInterval
                Case "DAY"
                    GetTSIntervalInHourTS2 = tsInterval * 24
                Case "WEEK"
                    GetTSIntervalInHourTS2 = tsInterval * 7 * 24
                Case "MONTH"
                    ' MONTH is taken as 30 days and YEAR as 365 days. For example, 2 MONTH gives
                    ' 1440 hours.
                    GetTSIntervalInHourTS2 = tsInterval * 30 * 24
                Case "YEAR"
                    GetTSIntervalInHourTS2 = tsInterval * 365 * 24
                Case "OTHER"
                    GetTSIntervalInHourTS2 = 0.0
            End Select

        Catch ex As Exception

        End Try
    End Function

    ''' <param name="fillField">If a Waterbody lake field is not passed i.e having
    ''' Empty string fill elevations will be computed based
    ''' on DEM values within each lake. The Raw DEM will be snapped to build a
    ''' lake zone raster and region grouped to identify regions. The median of DEM
    ''' values within each region will be assigned as fill elevations for the 
    ''' lakes associated with those regions.
    ''' On the other hand, if the field is passed fill elevations will be assigned
    ''' to the region group raster based on each lake's fill elevation value from the
    ''' Waterbody Lakes feature class. 
    ''' </param>
    Public Shared Function LevelDEM(ByVal apLayers As ApLayers, ByVal intFactor As Long, ByVal fillField As String _
                                     , ByVal zUnitFactor As Double, ByVal fillElevOffset As Double, ByVal debug As Integer _
                                     , ByRef trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByRef messages As IGPMessages, ByRef exMessage As String) As String
        ' The geoprocessor and its saved settings are declared outside Try so that Finally can
        ' restore them.
        Dim gp As GeoProcessor
        Dim getLayerSelectionString As String
        Dim pLakesCursor As IFeatureCursor = Nothing
        Dim oIds As Long
        Dim retSelFeatures As Boolean
        Dim pSelSet As ISelectionSet2
        Dim layerCount As Long
        Dim getutils As IGPUtilities2
        Dim gpOverwrite As Boolean
        Dim gpAddOutput As Boolean
        Dim gpEnvExtent As String
        Dim gpEnvMask As String
        Dim gpEnvSnapRaster As String
        Try
            getutils = New GPUtilities
            Dim apUtils As New ApUtilsGen()
            gp = New GeoProcessor
            ' Overwrite is forced on so fixed intermediate names such as ZoneGeo can be rewritten
            ' on repeat runs. The previous values are kept for Finally.
            gpOverwrite = gp.OverwriteOutput
            gp.OverwriteOutput = True
            gpAddOutput = gp.AddOutputsToMap
            gp.AddOutputsToMap = False

            Dim apRawDemLayer As ApLayer
            Dim rawDemGeoDS As IGeoDataset

            Dim apLevelDemLayer As ApLayer

            Dim apLakeLayer As ApLayer
            Dim lakesFLayer As IFeatureLayer
            Dim lakesFC As IFeatureClass

            'Extra fields from the ApModel
            Dim apLevelElevField As ApField
            Dim apFillElevField As ApField

            Dim fillElevFieldIndex As Integer
            Dim levelElevFieldIndex As Integer


            Dim itLakesFeat As IFeature
            Dim pointElev As String

            Dim demCellSize As Double
            Dim pEnv As System.String
            Dim gpParam As IVariantArray
            Dim tempWorkspace As String
            Dim apZoneGeoRasterLayer As IRasterLayer
            Dim zoneGeoDS As IGeoDataset
            Dim xyPrecision As Double
            Dim fillElevGeoPath As String
            Dim demPath As String

            'Get a temporary workspace to save intermdediate results
            tempWorkspace = RasterHelper.GetTempRasterWorkspace("")

            'get RawDEM and datatype and cellsize
            'cellsize is needed because lake shapefile has noninteger
            'coordinates. we need to create a zone grid with the high
            'resolution as DEM and then aggregate for level dem
            'problem has been reported with small lakes or when the
            'lake has coarse boundary.  This was happening because the
            'id was the integer and the zone grid was integer, therefore
            'small lakes or distorted coarse edges could not be handled
            apRawDemLayer = apLayers.GetApLayerByTagName("RawDEM")
            rawDemGeoDS = CType(CType(apRawDemLayer.pLayer, IRasterLayer).Raster, IGeoDataset)
            'the output raster needs basically to have the same extent as the original Raw DEM!
            Dim outputIsInt As Boolean = CType(rawDemGeoDS, IRasterProps).IsInteger
            ' The mean cell size sets the resolution of both lake rasterizations and the precision
            ' used for the interior point of each lake.
            demCellSize = RasterHelper.GetMeanCellSize(CType(rawDemGeoDS, ESRI.ArcGIS.Geodatabase.IRaster), exMessage)

            apLevelDemLayer = apLayers.GetApLayerByTagName("LevelDEM")
            apLakeLayer = apLayers.GetApLayerByTagName("Lake")
            lakesFLayer = CType(apLakeLayer.pLayer, IFeatureLayer)
            lakesFC = lakesFLayer.FeatureClass

            apLakeLayer.Fields.UpdateFieldsIndex(CType(lakesFC, ITable))

            apFillElevField = apLakeLayer.Fields.GetApFieldByTagName("FILLELEV")
            apLevelElevField = apLakeLayer.Fields.GetApFieldByTagName("LEVELELEV")

            fillElevFieldIndex = lakesFC.Fields.FindField(apFillElevField.Name)
            ' Adds FILLELEV as a nullable DOUBLE when absent, so later writes through
            ' fillElevFieldIndex have a target.
            If fillElevFieldIndex = -1 Then
                'if the field does not exist, then create it
                gpParam = New VarArray
                gpParam.Add(apLakeLayer.TargetLocation & "\" & apLakeLayer.Name)
                gpParam.Add(apFillElevField.Name)
                gpParam.Add("DOUBLE")
                gpParam.Add("")
                gpParam.Add("")
                gpParam.Add("")
                gpParam.Add("")
                gpParam.Add("NULLABLE")
                gpParam.Add("")
                gpParam.Add("")
                gp.Execute("AddField_management", gpParam, Nothing)
            End If

            ' A non-empty return signals failure. retSelFeatures True means there is no selection,
            ' so every lake is processed. Otherwise pSelSet drives the update cursor.
            getLayerSelectionString = GDBHelper.GetLayerSelection(lakesFLayer, pLakesCursor, oIds, exMessage, pSelSet, retSelFeatures)
            If getLayerSelectionString <> "" Then
                exMessage = "Could not get the selection set for " & apLakeLayer.Name & ",Operation cancelled!"
                LevelDEM = exMessage
                Exit Function
            End If

            If retSelFeatures = True Then
                ' The empty-class check applies only when all features are processed.
                If lakesFC.FeatureCount(Nothing) = 0 Then
                    exMessage = lakesFC.AliasName & " is an empty feature class."
                    LevelDEM = exMessage
                    Exit Function
                End If
            End If

            If Not messages Is Nothing Then
                messages.AddMessage("Computing zone grid for lakes...")
            End If


            gpEnvExtent = gp.GetEnvironmentValue("Extent")

            ' The extent is built as space-separated "xmin ymin xmax ymax" from the raw DEM.
            ' Extent, mask and snap raster all point at the raw DEM so the lake rasters line up
            ' cell for cell with it.
            pEnv = rawDemGeoDS.Extent.XMin & " " & rawDemGeoDS.Extent.YMin & " " & rawDemGeoDS.Extent.XMax & " " & rawDemGeoDS.Extent.YMax
            gp.SetEnvironmentValue("Extent", pEnv)

            gpEnvMask = gp.GetEnvironmentValue("Mask")
            gp.SetEnvironmentValue("Mask", apRawDemLayer.FullDataPathFC)
            gpEnvSnapRaster = gp.GetEnvironmentValue("SnapRaster")
            gp.SetEnvironmentValue("SnapRaster", apRawDemLayer.FullDataPathFC)

            ' Rasterizes lakes with the object ID as the cell value at DEM resolution, so each
            ' lake cell records which feature covers it. The empty parameters keep the tool
            ' defaults.
            gpParam = New VarArray
            gpParam.Add(lakesFLayer)
            gpParam.Add(lakesFC.OIDFieldName)
            gpParam.Add(tempWorkspace & "ZoneGeo")
            gpParam.Add("")
            gpParam.Add("")
            gpParam.Add(demCellSize)
            gp.Execute("PolygonToRaster_conversion", gpParam, trackcancel)

            Dim zoneGeoTable As ITable
            ' A freshly created raster may have no attribute table, so one is built and the raster
            ' reopened before the emptiness test.
            zoneGeoTable = CType(getutils.OpenRasterDatasetFromString(tempWorkspace & "ZoneGeo").CreateDefaultRaster, IRaster2).AttributeTable

            If zoneGeoTable Is Nothing Then
                gpParam = New VarArray
                gpParam.Add(tempWorkspace & "ZoneGeo")
                gpParam.Add("NONE")
                gp.Execute("BuildRasterAttributeTable_management", gpParam, trackcancel)

                zoneGeoTable = CType(getutils.OpenRasterDatasetFromString(tempWorkspace & "ZoneGeo").CreateDefaultRaster, IRaster2).AttributeTable
            End If

            'Check for empty raster. This slows this operation a lot.

            If Not zoneGeoTable Is Nothing Then
                ' Zero rows means no lake cells fall within the DEM. The output becomes a plain
                ' copy of the raw DEM, and the function returns success early. Finally still
                ' restores the settings.
                If zoneGeoTable.RowCount(Nothing) = 0 Then
                    Dim strWarning As String = "There are no " & apLakeLayer.Name & " features " & _
                     "within the extent of the input raster " & apRawDemLayer.Name & "."
                    strWarning = strWarning & vbCrLf & "No leveling will be performed. The output raster " & apLevelDemLayer.Name & _
                        " is the same as the input raster " & apRawDemLayer.Name & "."
                    If Not messages Is Nothing Then messages.AddWarning(strWarning)
                    gpParam = New VarArray
                    gpParam.Add(apRawDemLayer.FullDataPathFC)
                    gpParam.Add(apLevelDemLayer.FullDataPathFC)
                    gp.Execute("CopyRaster_management", gpParam, Nothing)

                    LevelDEM = "Level DEM operation successfully completed!"

                    Exit Function
                End If
            End If


            If Not messages Is Nothing Then
                messages.AddMessage("Computing fill elevation for lakes")
            End If

            demPath = apRawDemLayer.FullDataPathFC
            fillElevGeoPath = tempWorkspace & "fillElevGeo"

            ' An empty fillField selects the DEM-derived branch. Otherwise elevations come from
            ' the named lake field.
            If fillField = "" Then
                ' Float DEMs are scaled and truncated so the zonal step works on integers. For
                ' example, intFactor 100 turns 123.456 into 12345.6, then into 12345.
                If Not outputIsInt Then
                    gpParam = New VarArray
                    gpParam.Add(apRawDemLayer.FullDataPathFC)
                    gpParam.Add(intFactor)
                    gpParam.Add(tempWorkspace & "DemIntFact")
                    gp.Execute("Times_sa", gpParam, trackcancel)

                    gpParam = New VarArray
                    gpParam.Add(tempWorkspace & "DemIntFact")
                    gpParam.Add(tempWorkspace & "rawDEMGeoInt")
                    gp.Execute("Int_sa", gpParam, trackcancel)

                    demPath = tempWorkspace & "rawDEMGeoInt"
                End If

                ' find out where these are all the lakes included in this zone grid
                gpParam = New VarArray
                gpParam.Add(tempWorkspace & "ZoneGeo")
                gpParam.Add(tempWorkspace & "ZoneGeoReg")
                gpParam.Add("EIGHT")
                gpParam.Add("WITHIN")
                gpParam.Add("NO_LINK")
                gp.Execute("RegionGroup_sa", gpParam, trackcancel)

                gpParam = New VarArray
                gpParam.Add(tempWorkspace & "ZoneGeoReg")
                gpParam.Add(demPath)
                gpParam.Add(tempWorkspace & "zonalFill")
                ' ZonalFill gives each region one value taken from demPath cells along the region
                ' boundary.
                gp.Execute("ZonalFill_sa", gpParam, trackcancel)

                fillElevGeoPath = tempWorkspace & "zonalFill"
                If Not outputIsInt Then
                    gpParam = New VarArray
                    gpParam.Add(tempWorkspace & "zonalFill")
                    ' The divisor is written as intFactor plus the current decimal separator and
                    ' "0", for example "100.0". This makes it a floating-point constant, so
                    ' dividing the integer zonal result keeps decimals: 12345 / 100.0 = 123.45.
                    gpParam.Add(intFactor & Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator & "0")
                    gpParam.Add(tempWorkspace & "fillElevGeo")
                    gp.Execute("Divide_sa", gpParam, trackcancel)

                    fillElevGeoPath = tempWorkspace & "fillElevGeo"
                End If

                ' The fill raster is wrapped in a layer so GetCellValue can sample it. The
                ' precision for the interior point is one tenth of a cell.
                apZoneGeoRasterLayer = New RasterLayer
                zoneGeoDS = CType(getutils.OpenRasterDatasetFromString(fillElevGeoPath).CreateDefaultRaster, IGeoDataset)
                apZoneGeoRasterLayer.CreateFromRaster(CType(zoneGeoDS, IRaster))
                xyPrecision = demCellSize * 0.1


                ' The edit session is opened before the update cursor. It is closed below, and
                ' also in Catch if an error interrupts the loop.
                getutils.SetupEditSession(CType(lakesFC, IClass))

                If Not messages Is Nothing Then
                    messages.AddMessage("Assigning Level Elevation for the lakes...")
                End If

                If retSelFeatures = True Then
                    'there is no selection update all
                    pLakesCursor = lakesFC.Update(Nothing, False)
                Else
                    pSelSet.Update(Nothing, False, pLakesCursor)
                    pSelSet.Refresh()
                End If
                ' Field indices are re-read from the cursor, because Value is indexed by the
                ' cursor's own field list.
                levelElevFieldIndex = pLakesCursor.Fields.FindField(apLevelElevField.Name)
                fillElevFieldIndex = pLakesCursor.Fields.FindField(apFillElevField.Name)

                itLakesFeat = pLakesCursor.NextFeature()

                While Not (itLakesFeat Is Nothing)
                    ' Samples the fill raster at a point inside each lake polygon. A non-numeric
                    ' result leaves both fields untouched, but the feature is still passed to
                    ' UpdateFeature.
                    pointElev = RasterHelper.GetCellValue(GeometryHelper.GetCentroidWithinPoly(itLakesFeat, xyPrecision, exMessage), apZoneGeoRasterLayer, exMessage)

                    If IsNumeric(pointElev) Then

                        ' Results are in output units: FILLELEV is the sample times zUnitFactor,
                        ' and LEVELELEV subtracts the offset afterwards. For example, 123.45 with
                        ' factor 0.3048 and offset 0.5 gives 37.62756 and 37.12756.
                        itLakesFeat.Value(fillElevFieldIndex) = Val(pointElev) * zUnitFactor
                        itLakesFeat.Value(levelElevFieldIndex) = Val(pointElev) * zUnitFactor - fillElevOffset
                    End If

                    pLakesCursor.UpdateFeature(itLakesFeat)
                    layerCount += 1
                    ' Buffered updates are flushed every 2500 features, and once more after the
                    ' loop.
                    If layerCount = 2500 Then
                        pLakesCursor.Flush()
                        layerCount = 0
                    End If
                    itLakesFeat = pLakesCursor.NextFeature()
                End While

                If Not pLakesCursor Is Nothing Then pLakesCursor.Flush()

                getutils.CleanupEditSession(False)

                'close shapefile cursor (release lock of the file)
                If Not pLakesCursor Is Nothing Then
                    ' Releasing the cursor, then running DoEvents and garbage collection with
                    ' finalizers, frees COM references that can keep the lake data locked before
                    ' later tools run.
                    Marshal.ReleaseComObject(pLakesCursor)
                    pLakesCursor = Nothing
                End If


                System.Windows.Forms.Application.DoEvents()

                'do garbage collection
                GC.Collect()
                GC.WaitForPendingFinalizers()

                ' The raster is still in DEM units, so the offset is divided by zUnitFactor. For
                ' example, an offset of 0.5 with factor 0.3048 subtracts about 1.6404, matching
                ' LEVELELEV after conversion.
                If fillElevOffset <> 0.0 Then
                    gpParam = New VarArray
                    gpParam.Add(fillElevGeoPath)
                    gpParam.Add(fillElevOffset / zUnitFactor)
                    gpParam.Add(tempWorkspace & "LevelElevGeo")
                    gp.Execute("Minus_sa", gpParam, trackcancel)
                    fillElevGeoPath = tempWorkspace & "LevelElevGeo"
                End If
            Else
                If lakesFC.Fields.FindField(fillField) = -1 Then
                    exMessage = "The field " & fillField & " does not exist in " & apLakeLayer.Name & ",Operation cancelled!"
                    LevelDEM = exMessage
                    Exit Function
                End If

                gpParam = New VarArray
                gpParam.Add(lakesFLayer)
                gpParam.Add(apLevelElevField.Name)
                ' The offset is formatted with the invariant culture, so the Python expression
                ' always uses a dot, for example float(!ELEV!) - 0.5. LEVELELEV thus holds the
                ' fill value minus the offset.
                gpParam.Add("float(!" & fillField & "!) - " & fillElevOffset.ToString(CultureInfo.InvariantCulture))
                gpParam.Add("PYTHON")
                gp.Execute("CalculateField_management", gpParam, trackcancel)

                gpParam = New VarArray
                gpParam.Add(lakesFLayer)
                gpParam.Add(apLevelElevField.Name)
                ' Rasterizes LEVELELEV at DEM resolution under the same extent, mask and snap
                ' settings, writing to the fillElevGeo path set earlier.
                gpParam.Add(fillElevGeoPath)
                gpParam.Add("")
                gpParam.Add("")
                gpParam.Add(demCellSize)
                gp.Execute("PolygonToRaster_conversion", gpParam, trackcancel)
                ' Dividing by zUnitFactor converts field units back to DEM units, the inverse of
                ' the multiplication used in the other branch.
                If zUnitFactor <> 1.0 Then
                    gpParam = New VarArray
                    gpParam.Add(fillElevGeoPath)
                    gpParam.Add(zUnitFactor)
                    gpParam.Add(tempWorkspace & "\fillElevZ")
                    gp.Execute("Divide_sa", gpParam, trackcancel)
                    fillElevGeoPath = tempWorkspace & "\fillElevZ"
                End If

                ' For an integer DEM, a float lake raster is truncated with Int so it matches the
                ' output's integer type.
                If outputIsInt Then
                    If Not CType(getutils.OpenRasterDatasetFromString(fillElevGeoPath).CreateDefaultRaster, IRasterProps).IsInteger Then
                        gpParam = New VarArray
                        gpParam.Add(fillElevGeoPath)
                        gpParam.Add(tempWorkspace & "fillElevInt")
                        gp.Execute("Int_sa", gpParam, trackcancel)
                        fillElevGeoPath = tempWorkspace & "fillElevInt"
                    End If
                End If

                ' Apply the fill elevation to the raw DEM
            End If

            ' The raw DEM is copied first, so cells outside the lakes keep their original values.
            gpParam = New VarArray
            gpParam.Add(apRawDemLayer.FullDataPathFC)
            gpParam.Add(apLevelDemLayer.FullDataPathFC)
            gp.Execute("CopyRaster_management", gpParam, Nothing)


            gpParam = New VarArray
            gpParam.Add(fillElevGeoPath)
            gpParam.Add(apLevelDemLayer.FullDataPathFC)
            gpParam.Add("LAST")
            ' LAST makes overlapping cells take the lake raster's value, which flattens each lake
            ' to its level elevation.
            gp.Execute("Mosaic_management", gpParam, trackcancel)

            If outputIsInt Then
                ' The attribute table build has its own handler, so a failure there does not turn
                ' a finished leveling into an error result.
                Try
                    gpParam = New VarArray
                    gpParam.Add(apLevelDemLayer.FullDataPathFC)
                    gpParam.Add("NONE")
                    gp.Execute("BuildRasterAttributeTable_management", gpParam, trackcancel)
                Catch ex As Exception

                End Try
            End If


            LevelDEM = "Level DEM operation successfully completed!"

        Catch ex As Exception
            ' On any error, the edit session is closed with False and the exception text becomes
            ' the return value. Callers distinguish success only by the exact completion string.
            If Not getutils Is Nothing Then
                getutils.CleanupEditSession(False)
            End If
            exMessage = ex.ToString
            LevelDEM = exMessage
        Finally
            ' This runs on every exit, including the early returns, and puts the caller's
            ' geoprocessor settings back.
            If Not gp Is Nothing Then
                gp.OverwriteOutput = gpOverwrite
                gp.AddOutputsToMap = gpAddOutput
                gp.SetEnvironmentValue("Extent", gpEnvExtent)
                gp.SetEnvironmentValue("SnapRaster", gpEnvSnapRaster)
                gp.SetEnvironmentValue("Mask", gpEnvMask)
            End If
            ' Releases the cursor if an error or early exit left it open, so the lake data is not
            ' held locked.
            If Not pLakesCursor Is Nothing Then
                Marshal.ReleaseComObject(pLakesCursor)
                pLakesCursor = Nothing
            End If
        End Try

    End Function



End Class
