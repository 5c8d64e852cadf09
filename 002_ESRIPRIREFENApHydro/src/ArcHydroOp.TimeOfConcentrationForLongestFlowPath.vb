' Computes TR-55 time of concentration for the longest flow paths chosen by the caller and writes
' it back to the flow-path and drainage-area layers, driving ArcGIS geoprocessing tools through
' one shared GeoProcessor. TR-55 flow-path segments that share a line segment with the input are
' split by their TR55ZONE value. Zone 3 gets channel travel time from Manning's equation. Zone 1
' gets sheet-flow time after its Manning's n and 2-year rainfall are filled from raster zonal
' means, and zone 2 gets shallow concentrated flow time summed cell by cell from rasters. The
' segment times are then summed by drainage ID, joined onto the longest flow path, and copied to
' the matching drainage areas by HydroID, with the GeoProcessor's output, overwrite, extent and
' snap settings changed for the run and restored in the Finally block.
Imports System.Linq
Imports System.Windows.Forms
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.DataSourcesGDB
Imports System.Data.OleDb
Imports System.IO

Partial Public Class ArcHydroOp

#Region "Compute Time of Concentration for Longest Flow Path"
    ''' <summary>
    ''' Returns either the fixed success sentence or an error text that is also placed in exMessage,
    ''' so callers get failures as a string rather than as an exception. lfpgpvalue is the
    ''' longest-flow-path input, used both to select TR-55 segments by shared line segment and as
    ''' the layer whose TC field is filled. Layers are found by tag name, so a tag that does not
    ''' resolve leads to an exception whose text is returned. The zones run in a fixed order, 3,
    ''' then 1, then 2, before the sums are taken.
    ''' </summary>
    Public Shared Function ComputeTimeofConcentrationforLongestFlowPath(ByVal apLayers As ApLayers, ByVal lfpgpvalue As String, ByVal debug As Integer, ByRef trackcancel As ITrackCancel, ByRef messages As IGPMessages, ByRef exMessage As String) As String
        Dim DrainageFeatureLayer As IFeatureLayer
        Dim gp As IGeoProcessor
        Dim pInRasterDataset As IRasterDataset
        Dim gpUtil As IGPUtilities2

        ' These hold the GeoProcessor's original settings for the Finally block; if an error
        ' happens before the GeoProcessor is created, gp stays Nothing and no restore is
        ' attempted.
        Dim addOut As Boolean = Nothing
        Dim overwriteOut As Boolean = Nothing
        Dim slop As String = Nothing
        Dim extentValue As String = Nothing
        Try
            gpUtil = New GPUtilitiesClass
            Dim excludeFeatCP As IFeatureClass
            Dim drainArea As ApLayer
            drainArea = apLayers.GetApLayerByTagName("DrainageArea")
            DrainageFeatureLayer = drainArea.pLayer
            Dim drainAreaFC As IFeatureClass
            drainAreaFC = DrainageFeatureLayer.FeatureClass
            drainArea.Fields.UpdateFieldsIndex(drainAreaFC)
            Dim sWorkspace As IWorkspace
            Dim pDS As IDataset
            Dim pGeoDS As IGeoDataset
            ' The drainage layer is used as a geodataset only for its extent, which becomes the
            ' geoprocessing Extent environment below.
            pGeoDS = DrainageFeatureLayer
            pDS = drainAreaFC

            Dim catWS As ApLayer
            Dim catWSFC As IFeatureClass
            Dim catWSGeoDS As IGeoDataset

            Dim drainAreaHydroID As ApField, drainAreaYrID As ApField, drainAreaTCID As ApField
            Dim lfpDrainID As ApField, lfpTCID As ApField
            Dim lfpTR55DrainID As ApField, lfpTR55TC As ApField, lfpTR55Zone As ApField, lfpManning As ApField, lfp2yr As ApField, lfpSlope As ApField, lfpElevUp As ApField, lfpElevDS As ApField
            Dim lfpTR55Zone3CSAreaFT2 As ApField, lfpTR55Zone3WETPERIFT As ApField
            drainAreaHydroID = drainArea.Fields.GetApFieldByTagName("HYDROID")
            drainAreaTCID = drainArea.Fields.GetApFieldByTagName("TC")
            Dim lfp As ApLayer
            lfp = apLayers.GetApLayerByTagName("LongestFlowPath")
            Dim lfpFC As IFeatureClass
            lfpFC = CType(lfp.pLayer, IFeatureLayer).FeatureClass
            lfp.Fields.UpdateFieldsIndex(lfpFC)
            lfpDrainID = lfp.Fields.GetApFieldByTagName("DRAINID")
            lfpTCID = lfp.Fields.GetApFieldByTagName("TC")

            Dim lfpTR55 As ApLayer
            lfpTR55 = apLayers.GetApLayerByTagName("LongestFlowPathTR55")
            Dim lfpTR55FC As IFeatureClass
            lfpTR55FC = CType(lfpTR55.pLayer, IFeatureLayer).FeatureClass
            lfpTR55.Fields.UpdateFieldsIndex(lfpTR55FC)
            lfpTR55DrainID = lfpTR55.Fields.GetApFieldByTagName("DRAINID")
            lfpTR55TC = lfpTR55.Fields.GetApFieldByTagName("TC")

            lfpTR55Zone = lfpTR55.Fields.GetApFieldByTagName("TR55ZONE")

            lfpManning = lfpTR55.Fields.GetApFieldByTagName("MANNINGSN")
            lfp2yr = lfpTR55.Fields.GetApFieldByTagName("RAIN2YR")
            lfpSlope = lfpTR55.Fields.GetApFieldByTagName("SLP")
            lfpElevUp = lfpTR55.Fields.GetApFieldByTagName("ELEVUP")
            lfpElevDS = lfpTR55.Fields.GetApFieldByTagName("ELEVDS")

            Dim lfpTR55Zone3 As IFeatureLayer
            Dim lfpTR55Zone1, lfpTR55Zone2 As IFeatureLayer
            Dim DEM As ApLayer
            Dim FlowDirGrid As ApLayer
            Dim SlopeGrid As ApLayer
            Dim ManNGrid As ApLayer
            Dim SurfaceGrid As ApLayer
            Dim Rain2YrInch As ApLayer
            Dim DEMDataset As IGeoDataset
            Dim FlowDirDataset As IGeoDataset
            Dim SlopeDataset As IGeoDataset
            Dim ManNDataset As IGeoDataset
            Dim SurfaceDataset As IGeoDataset
            Dim Rain2YrDataset As IGeoDataset
            Dim cellSize As Double
            Dim tempRasterWorkspace As String
            Dim lengthGrid As String
            Dim flowlengthGrid As String
            Dim slopeFactor As String
            Dim zone2TtPvdGeo As String
            Dim zone2TtUnpvdGeo As String
            Dim zone2TtGeo As String
            Dim pavedCond As String
            Dim lfpTR55Zone2_Copy As String
            Dim rowNum As String
            Dim rowNum2 As String

            Dim zone3TT As String
            Dim zone3TTFull As String
            Dim manningsNFull As String
            Dim wetContactAreaFull As String
            Dim csAreaFull As String
            Dim decimalSeparator As String
            Dim lfpTR55Zone1_TT As String
            Dim drainageLFPZone3Count As Double
            Dim csArea As ApField
            Dim wetContactArea As ApField
            Dim wsCSAreaFieldIndex As Integer
            Dim wsWettedAreaFieldIndex As Integer
            Dim expression As String
            Dim qf As IQueryFilter
            Dim TR55 As IFeatureLayer
            Dim TR55Class As IFeatureClass
            Dim lfpTR55Zone3FC As IFeatureClass
            Dim zoneField As IField
            Dim delimiter As String = ""
            Dim strForOp As String
            Dim Rain2YrFactor As String
            Dim Rain2YrGrid As ApLayer
            Dim copyLengthGrid As String
            Dim TC As Double
            ' A text-typed zone field needs quoted values in the where clauses built later, so a
            ' zone-3 filter reads as name = '3' for a text field and name = 3 for a numeric one.
            zoneField = lfpTR55FC.Fields.Field(lfpTR55FC.FindField(lfpTR55Zone.Name))
            If zoneField.Type = esriFieldType.esriFieldTypeString Then
                delimiter = "'"
            End If
            DEM = apLayers.GetApLayerByTagName("DEM")
            DEMDataset = CType(CType(DEM.pLayer, IRasterLayer).Raster, IGeoDataset)
            FlowDirGrid = apLayers.GetApLayerByTagName("FlowDirGrid")
            FlowDirDataset = CType(CType(FlowDirGrid.pLayer, IRasterLayer).Raster, IGeoDataset)
            SlopeGrid = apLayers.GetApLayerByTagName("Slopefpf")
            SlopeDataset = CType(CType(SlopeGrid.pLayer, IRasterLayer).Raster, IGeoDataset)
            ManNGrid = apLayers.GetApLayerByTagName("ManNGrid")
            ManNDataset = CType(CType(ManNGrid.pLayer, IRasterLayer).Raster, IGeoDataset)
            SurfaceGrid = apLayers.GetApLayerByTagName("SurfaceGrid")
            SurfaceDataset = CType(CType(SurfaceGrid.pLayer, IRasterLayer).Raster, IGeoDataset)
            Rain2YrInch = apLayers.GetApLayerByTagName("Rain2YrInch")
            Rain2YrDataset = CType(CType(Rain2YrInch.pLayer, IRasterLayer).Raster, IGeoDataset)
            ' The DEM's mean cell size sets both the straight and diagonal cell lengths and the
            ' resolution used when rasterizing zone-2 segments.
            cellSize = RasterHelper.GetMeanCellSize(CType(DEMDataset, IRaster), exMessage)

            ' Temporary rasters and tables are named by appending to this path.
            tempRasterWorkspace = RasterHelper.GetTempRasterWorkspace("")
            gp = New GeoProcessor
            addOut = gp.AddOutputsToMap
            overwriteOut = gp.OverwriteOutput
            ' Tool outputs stay out of the map, and fixed-name temporary outputs such as length
            ' and lfptc_Stats are overwritten on each run instead of making the tools fail.
            gp.AddOutputsToMap = False
            gp.OverwriteOutput = True
            ' Saves the current Extent and limits processing to the drainage layer's extent, given
            ' as xmin, ymin, xmax and ymax separated by spaces.
            extentValue = gp.GetEnvironmentValue("Extent")
            If Not pGeoDS Is Nothing Then
                Dim envpara As String
                envpara = pGeoDS.Extent.XMin & " " & pGeoDS.Extent.YMin & " " & pGeoDS.Extent.XMax & " " & pGeoDS.Extent.YMax
                gp.SetEnvironmentValue("Extent", envpara)
            End If
            ' Saves the current snap raster and makes raster outputs snap to the DEM's cells, so
            ' the length grid and rasterized segments line up with it.
            slop = gp.GetEnvironmentValue("SnapRaster")
            gp.SetEnvironmentValue("SnapRaster", DEM.FullDataPathFC)

            ' Builds the per-cell flow length grid: Con gives 1.41 × cellSize where the flow
            ' direction is diagonal and cellSize elsewhere. In the D8 encoding, 2, 8, 32 and 128
            ' are the four diagonal directions, so with a 10-unit cell a diagonal cell gets 14.1
            ' and a cardinal one gets 10.
            Dim parameters As IVariantArray
            parameters = New VarArrayClass()
            parameters.Add(FlowDirGrid.FullDataPathFC)
            parameters.Add(1.41 * cellSize)
            lengthGrid = tempRasterWorkspace & "length"
            parameters.Add(lengthGrid)
            parameters.Add(cellSize)
            parameters.Add("VALUE IN (2,8,32,128)")
            gp.Execute("Con_sa", parameters, trackcancel)

            ' Each field read by the Python expressions is passed through float(). When the
            ' culture's decimal separator is a comma, the reference is wrapped as
            ' str(!field!).replace(",", "."), so a value text such as 0,05 becomes 0.05 before
            ' float() reads it.
            decimalSeparator = System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator
            manningsNFull = "!" & lfpManning.Name & "!"
            Rain2YrFactor = "!" & lfp2yr.Name & "!"
            slopeFactor = "!" & lfpSlope.Name & "!"
            If decimalSeparator = "," Then
                manningsNFull = "str(" & manningsNFull & ").replace("",""," & ".""" & ")"
                Rain2YrFactor = "str(" & Rain2YrFactor & ").replace("",""," & ".""" & ")"
                slopeFactor = "str(" & slopeFactor & ").replace("",""," & ".""" & ")"
            End If
            parameters = New VarArrayClass
            ' Every zone layer below is made from this view after the location selection. As a
            ' result, only TR-55 segments that share a line segment with the input longest flow
            ' path are processed and later summed.
            parameters.Add(lfpTR55.FullDataPathFC)
            parameters.Add(lfpTR55.Name & "_view")
            parameters.Add("")
            gp.Execute("MakeFeatureLayer_management", parameters, trackcancel)
            parameters = New VarArrayClass
            parameters.Add(lfpTR55.Name & "_view")
            parameters.Add("SHARE_A_LINE_SEGMENT_WITH")
            parameters.Add(lfpgpvalue)
            parameters.Add("")
            parameters.Add("NEW_SELECTION")
            gp.Execute("SelectLayerByLocation_management", parameters, trackcancel)

            parameters = New VarArrayClass
            parameters.Add(lfpTR55.Name & "_view")
            parameters.Add(lfpTR55.Name & "_zone3")
            ' Layer of zone-3 (channel) segments; the _zone3 name is reused to count, calculate
            ' and delete it.
            parameters.Add(lfpTR55Zone.Name & " = " & delimiter & "3" & delimiter)
            gp.Execute("MakeFeatureLayer_management", parameters, trackcancel)

            parameters = New VarArrayClass()
            parameters.Add(lfpTR55.Name & "_zone3")
            ' GetCount returns the count as text; a non-numeric or zero count skips the zone-3
            ' computation entirely.
            s = gp.Execute("GetCount_management", parameters, trackcancel).GetOutput(0).GetAsText()
            If IsNumeric(s) Then
                If CDbl(s) > 0 Then
                    csArea = lfpTR55.Fields.GetApFieldByTagName("CSAREAFT2")
                    wetContactArea = lfpTR55.Fields.GetApFieldByTagName("WETPERIFT")
                    ' A missing cross-section area or wetted perimeter tag ends the whole run with
                    ' a message naming the fields. The tag name stands in where the field lookup
                    ' returned Nothing.
                    If csArea Is Nothing Or wetContactArea Is Nothing Then
                        exMessage = "The fields " & If(csArea Is Nothing, "CSAREAFT2", csArea.Name) & ", " & lfpManning.Name & " and " & If(wetContactArea Is Nothing, "WETPERIFT", wetContactArea.Name) & " must exist and be populated for features in TR55ZONE 3 in " & lfpTR55.Name & "."
                        Return exMessage
                    End If

                    ' An index of -1 means the tagged field is not in the feature class, which
                    ' also ends the run.
                    wsCSAreaFieldIndex = csArea.index
                    wsWettedAreaFieldIndex = wetContactArea.index
                    If wsCSAreaFieldIndex = -1 Or wsWettedAreaFieldIndex = -1 Then
                        exMessage = "The fields " & csArea.Name & ", " & lfpManning.Name & " and " & wetContactArea.Name & " must exist and be populated for features in TR55ZONE 3 in " & lfpTR55.Name & "."
                        Return exMessage
                    End If
                    ' These null checks count against the whole TR-55 feature class, not just the
                    ' selected segments. A null in any zone-3 feature of the class therefore stops
                    ' the run before any TC is written.
                    expression = lfpTR55Zone.Name & " = " & delimiter & "3" & delimiter & " AND (" & csArea.Name & " Is Null OR " & wetContactArea.Name & " Is Null)"
                    qf = New QueryFilter()
                    qf.WhereClause = expression
                    If lfpTR55FC.FeatureCount(qf) > 0 Then
                        exMessage = "Null value found in field " & csArea.Name & " or " & wetContactArea.Name & " for features in TR55ZONE 3 in " & lfpTR55.Name & "."
                        Return exMessage
                    End If
                    ' Manning's n is checked on its own so the message names the exact field
                    ' holding nulls.
                    qf = New QueryFilter()
                    expression = lfpTR55Zone.Name & " = " & delimiter & "3" & delimiter & " AND " & lfpManning.Name & " Is Null"
                    qf.WhereClause = expression
                    If lfpTR55FC.FeatureCount(qf) > 0 Then
                        exMessage = "Null value found in field " & lfpManning.Name & " for features in TR55ZONE 3 in " & lfpTR55.Name & "."
                        Return exMessage
                    End If
                    Dim TT As String

                    Dim csAreaFull2 As String = "!" & csArea.Name & "!"
                    Dim wetContactAreaFull2 As String = "!" & wetContactArea.Name & "!"

                    If decimalSeparator = "," Then
                        csAreaFull2 = "str(" & csAreaFull2 & ").replace("",""," & ".""" & ")"
                        wetContactAreaFull2 = "str(" & wetContactAreaFull2 & ").replace("",""," & ".""" & ")"

                    End If
                    ' Manning's velocity in US customary units: 1.49 × (area / wetted
                    ' perimeter)^0.6667 × slope^0.5 / n. For area 10, perimeter 10, slope 0.01 and
                    ' n 0.05, this gives 1.49 × 1 × 0.1 / 0.05 = 2.98.
                    TT = "(1.49 * math.pow(float(" & csAreaFull2 & ") / float(" & wetContactAreaFull2 & ") , 0.6667) * math.pow(float(" & slopeFactor & "),0.5)) / float(" & manningsNFull & ")"
                    ' Travel time in hours is the segment length over 3600 × velocity, so a
                    ' 1000-unit segment at 2.98 gives 1000 / 10728 ≈ 0.093 h. A zero wetted
                    ' perimeter or zero Manning's n raises a Python division error inside the
                    ' calculation.
                    TT = "!shape.length! / (3600 * float(" & TT & "))"

                    parameters = New VarArrayClass()
                    parameters.Add(lfpTR55.Name & "_zone3")
                    parameters.Add(lfpTR55TC.Name)
                    parameters.Add(TT)
                    parameters.Add("PYTHON")
                    gp.Execute("CalculateField_management", parameters, trackcancel)
                    ' The temporary zone-3 layer is deleted with no cancel tracker, and any
                    ' failure is ignored so cleanup cannot abort the run.
                    Try
                        parameters = New VarArrayClass()
                        parameters.Add(lfpTR55.Name & "_zone3")
                        gp.Execute("Delete_management", parameters, Nothing)

                    Catch ex As Exception

                    End Try
                End If
            End If


            ' Zone 1 is sheet flow. Its Manning's n and 2-year rainfall fields are filled from
            ' raster means before its travel time is computed.
            parameters = New VarArrayClass()
            parameters.Add(lfpTR55.Name & "_view")
            parameters.Add(lfpTR55.Name & "_zone1")
            parameters.Add(lfpTR55Zone.Name & " = " & delimiter & "1" & delimiter)
            gp.Execute("MakeFeatureLayer_management", parameters, trackcancel)

            parameters = New VarArrayClass
            parameters.Add(lfpTR55.Name & "_zone1")
            s = gp.Execute("GetCount_management", parameters, trackcancel).GetOutput(0).GetAsText()
            If IsNumeric(s) Then
                If CDbl(s) > 0 Then
                    ' GetTempFileName creates an empty file in the system temp folder, and its
                    ' base name serves as a unique table name. That name later gives both the join
                    ' prefix in !name:MEAN! and the join to remove.
                    rowNum = System.IO.Path.GetFileNameWithoutExtension(System.IO.Path.GetTempFileName)
                    copyLengthGrid = tempRasterWorkspace & "\" & rowNum
                    parameters = New VarArrayClass()
                    parameters.Add(lfpTR55.Name & "_zone1")
                    parameters.Add(lfpTR55DrainID.Name)
                    parameters.Add(ManNGrid.FullDataPathFC)
                    parameters.Add(copyLengthGrid)
                    parameters.Add("DATA")
                    gp.AddOutputsToMap = False
                    ' The mean of the Manning's n raster is taken per DRAINID over the zone-1
                    ' features, so every zone-1 segment sharing a drainage ID receives the same
                    ' mean.
                    gp.Execute("ZonalStatisticsAsTable_sa", parameters, trackcancel)
                    parameters = New VarArrayClass()
                    parameters.Add(lfpTR55.Name & "_zone1")
                    parameters.Add(lfpTR55DrainID.Name)
                    parameters.Add(copyLengthGrid)
                    parameters.Add(lfpTR55DrainID.Name)
                    parameters.Add("KEEP_ALL")
                    ' KEEP_ALL keeps zone-1 segments whose DRAINID has no row in the statistics
                    ' table, and the calculation then reads a null MEAN for them.
                    gp.Execute("AddJoin_Management", parameters, trackcancel)
                    parameters = New VarArrayClass()
                    parameters.Add(lfpTR55.Name & "_zone1")
                    ' While a join is active, field names are qualified by their source: the
                    ' target is the Manning's field prefixed with the layer name, and the value is
                    ' the temporary table's MEAN field.
                    parameters.Add(lfpTR55.Name & "." & lfpManning.Name)
                    parameters.Add("!" & rowNum & ":MEAN!")
                    parameters.Add("PYTHON")
                    gp.Execute("CalculateField_management", parameters, trackcancel)

                    parameters = New VarArrayClass()
                    parameters.Add(lfpTR55.Name & "_zone1")
                    parameters.Add(rowNum)
                    ' The join must be removed before the next join on the same layer; the table
                    ' name identifies which join to drop.
                    gp.Execute("RemoveJoin_management", parameters, Nothing)

                    ' A second unique table name keeps the rainfall statistics apart from the
                    ' Manning's table. The same sequence of join, calculate and remove then fills
                    ' the 2-year rainfall field.
                    rowNum2 = System.IO.Path.GetFileNameWithoutExtension(System.IO.Path.GetTempFileName)
                    copyLengthGrid = tempRasterWorkspace & "\" & rowNum2
                    parameters = New VarArrayClass()
                    parameters.Add(lfpTR55.Name & "_zone1")
                    parameters.Add(lfpTR55DrainID.Name)
                    parameters.Add(Rain2YrInch.FullDataPathFC)
                    parameters.Add(copyLengthGrid)
                    parameters.Add("DATA")

                    gp.AddOutputsToMap = False
                    gp.Execute("ZonalStatisticsAsTable_sa", parameters, trackcancel)

                    parameters = New VarArrayClass()
                    parameters.Add(lfpTR55.Name & "_zone1")
                    parameters.Add(lfpTR55DrainID.Name)
                    parameters.Add(copyLengthGrid)
                    parameters.Add(lfpTR55DrainID.Name)
                    parameters.Add("KEEP_ALL")

                    gp.Execute("AddJoin_Management", parameters, trackcancel)

                    parameters = New VarArrayClass()
                    parameters.Add(lfpTR55.Name & "_zone1")
                    parameters.Add(lfpTR55.Name & "." & lfp2yr.Name)
                    parameters.Add("!" & rowNum2 & ":MEAN!")
                    parameters.Add("PYTHON")
                    gp.Execute("CalculateField_management", parameters, trackcancel)

                    parameters = New VarArrayClass()
                    parameters.Add(lfpTR55.Name & "_zone1")
                    parameters.Add(rowNum2)
                    gp.Execute("RemoveJoin_management", parameters, Nothing)

                    ' call element elevation add and slope
                    Call ComputeLineElevandSlopefrom2DLine(apLayers, "LongestFlowPathTR55", "DEM", 0, Nothing, Nothing, "")

                    ' This runs after the elevation-and-slope call on LongestFlowPathTR55 and
                    ' after both joins are removed, so the expression reads the layer's own
                    ' unqualified Manning's, rainfall and slope fields.
                    Dim TT As String
                    ' TR-55 sheet-flow time in hours is 0.007 × (n × L)^0.8 / (P2^0.5 × s^0.4).
                    ' With n 0.15, L 100, P2 3.5 and s 0.01: 15^0.8 ≈ 8.73, and 0.007 × 8.73 ≈
                    ' 0.061. Dividing by 1.871 × 0.158 ≈ 0.296 gives about 0.21 h.
                    TT = "(0.007 * (float(" & manningsNFull & ") * !shape.length!)**0.8)/((float(" & Rain2YrFactor & ") ** 0.5) * (float(" & slopeFactor & ") ** 0.4))"

                    lfpTR55Zone1_TT = lfpTR55.Name & "_zone1"
                    parameters = New VarArrayClass()
                    parameters.Add(lfpTR55Zone1_TT)
                    parameters.Add(lfpTR55TC.Name)
                    parameters.Add(TT)
                    parameters.Add("PYTHON")
                    gp.Execute("CalculateField_management", parameters, trackcancel)

                End If
            End If

            ' Zone 2 is shallow concentrated flow, whose time is computed per raster cell instead
            ' of per feature.
            parameters = New VarArrayClass()
            parameters.Add(lfpTR55.Name & "_view")
            parameters.Add(lfpTR55.Name & "_zone2")
            parameters.Add(lfpTR55Zone.Name & " = " & delimiter & "2" & delimiter)
            gp.Execute("MakeFeatureLayer_management", parameters, trackcancel)

            parameters = New VarArrayClass
            parameters.Add(lfpTR55.Name & "_zone2")
            s = gp.Execute("GetCount_management", parameters, trackcancel).GetOutput(0).GetAsText()
            If IsNumeric(s) Then
                If CDbl(s) > 0 Then

                    ' Rasterizes the zone-2 segments at the DEM cell size with DRAINID as the cell
                    ' value, so each path cell carries its drainage ID.
                    parameters = New VarArrayClass()
                    parameters.Add(lfpTR55.Name & "_zone2")
                    parameters.Add(lfpTR55DrainID.Name)
                    parameters.Add(tempRasterWorkspace & "lfpzone2")
                    parameters.Add("")
                    parameters.Add("")
                    parameters.Add(cellSize)
                    gp.Execute("PolylineToRaster_conversion", parameters, trackcancel)

                    ' Con with no where clause keeps the flow length where the rasterized path is
                    ' non-zero and leaves every other cell NoData, so only path cells add travel
                    ' time.
                    parameters = New VarArrayClass()
                    parameters.Add(tempRasterWorkspace & "lfpzone2")
                    parameters.Add(lengthGrid)
                    parameters.Add(tempRasterWorkspace & "length2")
                    parameters.Add("")
                    parameters.Add("")
                    gp.Execute("Con_sa", parameters, trackcancel)

                    ' pavedCond is 1 where the surface grid equals 1 and 0 elsewhere.
                    parameters = New VarArrayClass()
                    parameters.Add(SurfaceGrid.FullDataPathFC)
                    parameters.Add(1)
                    parameters.Add(tempRasterWorkspace + "pavedCond")
                    gp.Execute("EqualTo_sa", parameters, trackcancel)

                    If Not messages Is Nothing Then
                        messages.AddMessage("Computing travel time for shallow concentrated flow - paved")
                    End If
                    parameters = New VarArrayClass
                    ' Per-cell time in hours is the cell flow length over 3600 × 20.3282 ×
                    ' slope^0.5. Example: a 10 ft cell at slope 0.04 gives 10 / (3600 ×
                    ' 20.3282 × 0.2) ≈ 0.00068 h.
                    parameters.Add("(""" & tempRasterWorkspace & "length2"")/" & "(3600 * " & "20.3282" & " * " & "Power(" & """" & SlopeGrid.FullDataPathFC & """" & ",0.5))")
                    parameters.Add(tempRasterWorkspace & "zone2TtPvdGeo")
                    gp.Execute("RasterCalculator_sa", parameters, trackcancel)

                    If Not messages Is Nothing Then
                        messages.AddMessage("Computing travel time for shallow concentrated flow - unpaved")
                    End If
                    parameters = New VarArrayClass
                    ' Same per-cell time with the 16.1345 coefficient. The Con below picks one
                    ' of the two grids for each cell.
                    parameters.Add("(""" & tempRasterWorkspace & "length2"")/" & "(3600 * " & "16.1345" & " * " & "Power(" & """" & SlopeGrid.FullDataPathFC & """" & ",0.5))")
                    parameters.Add(tempRasterWorkspace & "zn2TtUnpvdGeo")
                    gp.Execute("RasterCalculator_sa", parameters, trackcancel)

                    parameters = New VarArrayClass()
                    parameters.Add(tempRasterWorkspace + "pavedCond")
                    parameters.Add(tempRasterWorkspace + "zone2TtPvdGeo")
                    parameters.Add(tempRasterWorkspace + "zone2TtGeo")
                    parameters.Add(tempRasterWorkspace + "zn2TtUnpvdGeo")
                    parameters.Add("")
                    ' Where SurfaceGrid equals 1, pavedCond is 1 and the cell takes the
                    ' 20.3282 result from zone2TtPvdGeo. Everywhere else it takes the 16.1345
                    ' result from zn2TtUnpvdGeo.
                    gp.Execute("Con_sa", parameters, trackcancel)

                    ' A zonal SUM of the chosen per-cell times per DRAINID adds up the cell times
                    ' along each zone-2 path. Through the join below, every zone-2 segment with
                    ' that drainage ID receives that total.
                    rowNum = System.IO.Path.GetFileNameWithoutExtension(System.IO.Path.GetTempFileName)
                    copyLengthGrid = tempRasterWorkspace & "\" & rowNum
                    parameters = New VarArrayClass()
                    parameters.Add(lfpTR55.Name & "_zone2")
                    parameters.Add(lfpTR55DrainID.Name)
                    parameters.Add(tempRasterWorkspace & "zone2TtGeo")
                    parameters.Add(copyLengthGrid)
                    parameters.Add("DATA")
                    gp.AddOutputsToMap = False
                    gp.Execute("ZonalStatisticsAsTable_sa", parameters, trackcancel)

                    parameters = New VarArrayClass()
                    parameters.Add(lfpTR55.Name & "_zone2")
                    parameters.Add(lfpTR55DrainID.Name)
                    parameters.Add(copyLengthGrid)
                    parameters.Add(lfpTR55DrainID.Name)
                    parameters.Add("KEEP_ALL")
                    gp.Execute("AddJoin_Management", parameters, trackcancel)

                    parameters = New VarArrayClass()
                    parameters.Add(lfpTR55.Name & "_zone2")
                    parameters.Add(lfpTR55.Name & "." & lfpTR55TC.Name)
                    ' The summed hours replace TC on the joined zone-2 segments.
                    parameters.Add("!" & rowNum & ":SUM!")
                    parameters.Add("PYTHON")
                    gp.Execute("CalculateField_management", parameters, trackcancel)

                    parameters = New VarArrayClass()
                    parameters.Add(lfpTR55.Name & "_zone2")
                    parameters.Add(rowNum)
                    gp.Execute("RemoveJoin_management", parameters, Nothing)
                End If
            End If

            ' Sums TC over the selected TR-55 segments, grouped by DRAINID, into lfptc_Stats,
            ' whose output field is SUM_ followed by the TC field name. Segments of every zone
            ' count with whatever TC they hold, including zones not recomputed here.
            parameters = New VarArrayClass()
            parameters.Add(lfpTR55.Name & "_view")
            parameters.Add(tempRasterWorkspace + "lfptc_Stats")
            parameters.Add(lfpTR55TC.Name & " SUM") 'Sum TC for Segmented Longest Flow Path TR 55 
            parameters.Add(lfpTR55DrainID.Name)
            gp.Execute("Statistics_analysis", parameters, trackcancel)

            parameters = New VarArrayClass
            ' lfpgpvalue is wrapped in a layer so it can take a join; the TC calculated below is
            ' written through that layer to the input's features.
            parameters.Add(lfpgpvalue)
            parameters.Add(lfp.Name & "_view")
            parameters.Add("")
            gp.Execute("MakeFeatureLayer_management", parameters, trackcancel)

            parameters = New VarArrayClass
            parameters.Add(lfp.Name & "_view")
            parameters.Add(lfpDrainID.Name)
            parameters.Add(tempRasterWorkspace + "lfptc_Stats")
            parameters.Add(lfpTR55DrainID.Name)
            parameters.Add("KEEP_COMMON")
            ' KEEP_COMMON limits the view to flow paths whose DRAINID has a row in the statistics
            ' table, so paths with no selected TR-55 segments keep their TC.
            gp.Execute("AddJoin_Management", parameters, trackcancel)

            parameters = New VarArrayClass
            parameters.Add(lfp.Name & "_view")
            ' The target field takes its name from the drainage area's TC tag and is prefixed with
            ' the flow-path layer name because of the join.
            parameters.Add(lfp.Name & "." & drainAreaTCID.Name)
            parameters.Add("!" & "lfptc_Stats:SUM_" & lfpTR55TC.Name & "!")
            parameters.Add("PYTHON")
            gp.Execute("CalculateField_management", parameters, trackcancel)

            parameters = New VarArrayClass
            parameters.Add(lfp.Name & "_view")
            parameters.Add("lfptc_stats")
            gp.Execute("RemoveJoin_management", parameters, Nothing)

            'Populate Longest Flow TC value in Drainage Area Layer
            parameters = New VarArrayClass()
            ' Copies TC from the longest-flow-path feature class to drainage areas whose HydroID
            ' matches a flow path's DRAINID. KEEP_COMMON leaves unmatched drainage areas
            ' unchanged.
            parameters.Add(drainArea.FullDataPathFC)
            parameters.Add(drainArea.Name & "_view")
            parameters.Add("")
            gp.Execute("MakeFeatureLayer_management", parameters, trackcancel)

            parameters = New VarArrayClass()
            parameters.Add(drainArea.Name & "_view")
            parameters.Add(drainAreaHydroID.Name)
            parameters.Add(lfp.FullDataPathFC)
            parameters.Add(lfpDrainID.Name)
            parameters.Add("KEEP_COMMON")
            gp.Execute("AddJoin_Management", parameters, trackcancel)

            parameters = New VarArrayClass()
            parameters.Add(drainArea.Name & "_view")
            parameters.Add(drainArea.Name & "." & drainAreaTCID.Name)
            parameters.Add("!" & lfp.Name & "." & drainAreaTCID.Name & "!")
            parameters.Add("PYTHON")
            gp.Execute("CalculateField_management", parameters, trackcancel)

            parameters = New VarArrayClass()
            parameters.Add(drainArea.Name & "_view")
            parameters.Add(lfp.Name)
            gp.Execute("RemoveJoin_management", parameters, Nothing)
            ' Reached only after every step has run; a failing gp.Execute raises an exception,
            ' which the Catch turns into the returned text.
            Return "Computing time of concentration for Longest Flow Path completed successfully!"
        Catch ex As Exception
            exMessage = ex.ToString()
            Return exMessage
        Finally
            ' Restores the saved GeoProcessor settings whether or not the run succeeded, so later
            ' tools in the session see the caller's output, overwrite, Extent and SnapRaster
            ' values.
            If gp IsNot Nothing Then
                gp.AddOutputsToMap = addOut
                gp.OverwriteOutput = overwriteOut
                gp.SetEnvironmentValue("SnapRaster", slop)
                gp.SetEnvironmentValue("Extent", extentValue)
            End If
        End Try
    End Function
#End Region

End Class
