' Finds the closed depressions in a DEM layer and writes them, together with the areas that drain
' into them, into two target feature classes from one shared function on ArcHydroOp. The steps run
' in a fixed order. Raster geoprocessing in a temporary folder first finds depression regions and
' the zones draining to each. Those rasters are then turned into polygons, dissolved by grid code
' and inserted into the drainage-area and depression layers, and each layer receives HydroIDs.
' Finally, zonal statistics keyed by the same grid code fill in the depression attributes. The
' region id from RegionGroup is the join key that links rasters, tables, both feature classes and
' three dictionaries. Geoprocessor settings and temporary files are handled in Finally, which runs
' on success, early return and failure.
Option Strict Off
Imports System.Runtime.InteropServices
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesRaster


Partial Public Class ArcHydroOp

#Region "Depression Functions"


    ''' <summary>
    ''' Runs the whole evaluation and returns a status text; exceptions are never rethrown, so
    ''' callers must read returnMsg or exMessage. apLayers must hold layers tagged DEM, Depression
    ''' and DepressionDArea, with the tagged fields read below. zUnitFactor multiplies every
    ''' elevation-derived value (depth, volume, bottom elevation), so all of them share one unit.
    ''' messages may be Nothing, and each progress message checks for that first.
    ''' </summary>
    Public Overloads Shared Function DepressionEvaluation(ByRef apProgMgr As ApProgworkMgr, configNodeName As String, apLayers As ApLayers, zUnitFactor As Double, debug As Integer, ByRef trackcancel As ITrackCancel, ByRef messages As IGPMessages, ByRef exMessage As String) As String
        Dim returnMsg As String
        Dim pInFeatureCursor As IFeatureCursor
        Dim deprFCursor As IFeatureCursor
        Dim pFeature As IFeature
        Dim pInFeature As IFeature
        Dim pWorkspace As IWorkspace
        Dim bIsExisted As Boolean
        Dim gpUtil As IGPUtilities2
        Dim demLayer As ApLayer, demGeoDataset As IGeoDataset
        Dim deprLayer As ApLayer
        Dim deprFLayer As IFeatureLayer
        Dim deprFC As IFeatureClass
        Dim deprDAreaLayer As ApLayer
        Dim deprDAreaFC As IFeatureClass
        Dim hydroIDodx As Long
        Dim cellsize As Double
        Dim strTmpDB As String
        Dim baseName As String
        Dim cntFeature As Long
        Dim gridCodeFldIndex As Long

        'required input fields
        Dim gridid_fld_indx As Long
        Dim drainid_fld_indx As Long
        Dim issink_fld_indx As Long
        Dim fillarea_fld_indx As Long
        Dim filldepth_fld_indx As Long
        Dim bottomelev_fld_indx As Long
        Dim fillelev_fld_indx As Long
        Dim fillvolume_fld_indx As Long
        Dim drainarea_fld_indx As Long

        Dim pIDEM As IGeoDataset
        Dim pRasterDataset As IRasterDataset
        Dim pRasterMaker As IRasterMakerOp
        Dim pMathOp As IMathOp
        Dim pConOp As IConditionalOp
        Dim pLogicalOp As ILogicalOp
        Dim pZonalOp As IZonalOp
        Dim pGeneralizeOp As IGeneralizeOp
        Dim Consta As IGeoDataset
        Dim pRasterBandCollection As IRasterBandCollection
        Dim pTempRaster As IGeoDataset
        Dim pRasterStats As IRasterStatistics
        Dim pOneBand As IRasterBand
        Dim pAttTbl As ITable
        Dim filepath As String
        Dim orgSnapRaster As String
        Dim vars0, vars1, vars2, vars3, vars4, vars5 As IVariantArray
        Dim pZeroID As IGeoDataset
        Dim cursor1 As ESRI.ArcGIS.Geodatabase.ICursor
        Dim cursor2 As ESRI.ArcGIS.Geodatabase.ICursor
        Dim rowTabl1 As ESRI.ArcGIS.Geodatabase.IRow
        Dim rowTabl2 As ESRI.ArcGIS.Geodatabase.IRow
        Dim drainAreaDEMStatTable As ITable
        Dim filArea As Double
        Dim filVol As Double
        Dim deprDEMStatTable As ITable
        Dim resolvedOutFileName As String
        Dim rowsDepr As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim dlDeprIndexAndDrainid_Dict As Dictionary(Of Integer, Integer)
        Dim rowDeprIDHydroID As ESRI.ArcGIS.Geodatabase.IRow
        Dim cursorDeprIDHydroID As ESRI.ArcGIS.Geodatabase.ICursor

        'final  depression polygon feature class
        Dim deprFeaCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim deprFeaFeaBuffer As ESRI.ArcGIS.Geodatabase.IFeatureBuffer
        'depression drainage area polygon feature class and rows
        Dim deprDrainAreaFeaCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim deprDrainAreaBuffer As ESRI.ArcGIS.Geodatabase.IFeatureBuffer

        Dim fidx As Long
        Dim hydroid As Integer

        Dim ApDepArray_Dict As Dictionary(Of Integer, List(Of Double))
        Dim ApDepArray As List(Of Double)
        Dim DrainAreaDEMStatDict As Dictionary(Of Integer, List(Of Double))
        Dim DrainAreaArray As List(Of Double)

        Dim AddOutputs As Boolean
        Dim bOverwriteOutput As Boolean
        Dim tmp As String
        Dim totalCount As Long
        Dim nIdx As Long
        Dim pDeprDrainDissolve As IFeatureClass
        Dim pDeprVectorDISSOLVE As IFeatureClass

        Dim GRID As Integer
        Dim dlFillVolumeSum As Double
        Dim dlFillVolumeMax As Double
        Dim dlAreaSum As Double

        ' Created outside Try so that Finally can restore its settings even when the first
        ' statement in Try fails.
        Dim pGeoProc As ESRI.ArcGIS.Geoprocessing.GeoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessorClass()

        Try
            Dim pGpRasterUtils As ApUtilsGen = New ApUtilsGen

            gpUtil = New GPUtilities

            resolvedOutFileName = _
                apProgMgr.GetFunctionParam(configNodeName, "deprEvaluation", "DepressionAttributes", "", "")

            ' An empty parameter and a non-numeric one both end as 0; with Option Strict Off the
            ' IIf result is converted back into the String variable.
            resolvedOutFileName = IIf(resolvedOutFileName = "", 0, resolvedOutFileName)

            resolvedOutFileName = IIf(IsNumeric(resolvedOutFileName), resolvedOutFileName, 0)

            ' The DEM raster drives the environment, the cell size, the fill and both zonal
            ' statistics runs below.
            demLayer = apLayers.GetApLayerByTagName(sTagName:="DEM")
            demGeoDataset = CType(demLayer.pLayer, IRasterLayer).Raster

            deprLayer = apLayers.GetApLayerByTagName(sTagName:="Depression")
            deprFLayer = deprLayer.pLayer
            deprFC = deprFLayer.FeatureClass
            ' Field indexes are refreshed against the current schema before any index is read; the
            ' update loop writes by these indexes, so a tag pointing at the wrong field writes
            ' into that field.
            deprLayer.Fields.UpdateFieldsIndex(deprFC)

            'input Depression fields
            gridid_fld_indx = deprLayer.Fields.GetApFieldByTagName("GRIDID").index
            drainid_fld_indx = deprLayer.Fields.GetApFieldByTagName("DRAINID").index
            issink_fld_indx = deprLayer.Fields.GetApFieldByTagName("ISSINK").index
            fillarea_fld_indx = deprLayer.Fields.GetApFieldByTagName("FILLAREA").index
            filldepth_fld_indx = deprLayer.Fields.GetApFieldByTagName("FILLDEPTH").index
            bottomelev_fld_indx = deprLayer.Fields.GetApFieldByTagName("BOTTOMELEV").index
            fillelev_fld_indx = deprLayer.Fields.GetApFieldByTagName("FILLELEV").index
            fillvolume_fld_indx = deprLayer.Fields.GetApFieldByTagName("FILLVOLUME").index
            drainarea_fld_indx = deprLayer.Fields.GetApFieldByTagName("DRAINAREA").index

            'get Depression drainarea layer (depression drainage area polygons)
            deprDAreaLayer = apLayers.GetApLayerByTagName(sTagName:="DepressionDArea")
            deprDAreaFC = CType(deprDAreaLayer.pLayer, IFeatureLayer).FeatureClass
            deprDAreaLayer.Fields.UpdateFieldsIndex(deprDAreaFC)
            hydroIDodx = deprDAreaLayer.Fields.GetApFieldByTagName("HYDROID").index
            ' This index receives the dissolved gridcode of each drainage polygon, which later
            ' matches the GRIDID of the depression draining there.
            gridCodeFldIndex = deprDAreaLayer.Fields.GetApFieldByTagName("GRIDID").index


            Consta = demGeoDataset
            ' The DEM is passed to RasterHelper to set the default raster environment before any
            ' raster operator is created; Consta is reused later for other rasters.
            Call RasterHelper.SetNewDefaultEnvironment(Consta, exMessage, Nothing)
            ' The square of this value turns cell counts into areas: with a cell size of 10, each
            ' counted cell is worth 100 square units.
            cellsize = RasterHelper.GetMeanCellSize(CType(demGeoDataset, ESRI.ArcGIS.Geodatabase.IRaster), exMessage)

            ' ''********************************
            ''Steps
            ''Step 1: Fill the DEM and delineate depressions
            ''Step 1a. Fill the grid. 
            ''Step 1b. Identify depressions by Con, Int & RegionGroup operations.
            ''Step 1c. Classify depths of the filled grid to the depressions.
            ''Step 1d. Convert the depth grid to polygon for each depression.
            ''Step 1e. Create a grid with FLOW_ACC value at each depression; use DEM to find accumulation -> RasterCal 
            ''Step 1f. Assign unique id to each depression zone.
            ''Step 2: Compute depression depths
            ''Step 2a. Compute the depth grid (filled grid - original DEM)
            ''Step 2b. Zonal statistic (max) to find the depression depths for each depression. 0 for non depression zones.
            ''Step 2c. Count the depth grid cell
            ''********************************

            filepath = RasterHelper.GetTempRasterWorkspace("")

            ' Intermediate feature classes go into the file geodatabase AHTemp.gdb, while rasters
            ' are written directly under filepath; strTmpDB gets a trailing backslash so names can
            ' be appended to it.
            pWorkspace = pGpRasterUtils.Try2OpenOrCreateFileGDB(filepath, "AHTemp.gdb", 0, bIsExisted, Nothing, True)
            strTmpDB = pWorkspace.PathName
            If Not strTmpDB.EndsWith("\") Then
                strTmpDB = strTmpDB & "\"
            End If

            pRasterMaker = New ESRI.ArcGIS.GeoAnalyst.RasterMakerOpClass()
            pMathOp = New RasterMathOpsClass()
            pConOp = New RasterConditionalOpClass()
            pLogicalOp = New RasterMathOpsClass()
            pGeneralizeOp = New RasterGeneralizeOpClass()
            pZonalOp = New RasterZonalOpClass()

            'save the geoprocessor settings
            AddOutputs = pGeoProc.AddOutputsToMap
            bOverwriteOutput = pGeoProc.OverwriteOutput

            pGeoProc.AddOutputsToMap = False
            pGeoProc.OverwriteOutput = True

            If Not messages Is Nothing Then
                messages.AddMessage("Filling the DEM...")
            End If
            vars0 = New VarArray
            vars0.Add(demLayer.FullDataPathFC)
            ' Fill the DEM Geo
            vars0.Add(filepath & "fillDEMGeo")
            ' Fill raises every sink to the level where it would spill, so fillDEMGeo equals the
            ' DEM outside depressions and is flat at spill level inside them. trackcancel is
            ' handed to each Execute call.
            pGeoProc.Execute("Fill_sa", vars0, trackcancel)
            'get Fill raster dataset
            pIDEM = gpUtil.OpenRasterDatasetFromString(filepath & "fillDEMGeo")

            If Not messages Is Nothing Then
                messages.AddMessage("Computing depressions...")
            End If
            '' Find depressions
            vars1 = New VarArray
            vars1.Add(filepath & "fillDEMGeo")
            vars1.Add(demLayer.FullDataPathFC)
            vars1.Add(filepath & "condGeo")
            'Find the depressions by making condGeo=1 then replacing filled cell valus with original ones
            pGeoProc.Execute("GreaterThan_sa", vars1, trackcancel)
            'get cond raster dataset
            pIDEM = gpUtil.OpenRasterDatasetFromString(filepath & "condGeo")

            vars1 = New VarArray
            vars1.Add(filepath & "condGeo")
            vars1.Add(filepath & "fillDEMGeo")
            vars1.Add(filepath & "deprGeo")
            ' With no false value given, Con keeps the filled elevation on depression cells and
            ' leaves NoData everywhere else, so deprGeo covers only depressions.
            pGeoProc.Execute("Con_sa", vars1, trackcancel)

            vars1 = New VarArray
            vars1.Add(filepath & "deprGeo")
            vars1.Add(filepath & "deprGeoInt")
            ' RegionGroup needs integer input, so filled elevations are truncated here; for
            ' example, 101.7 becomes 101.
            pGeoProc.Execute("Int_sa", vars1, trackcancel)

            ' check for deprGeoInt stats
            pRasterStats = RasterHelper.GetRasterStatistics(gpUtil.OpenRasterDatasetFromString(filepath & "deprGeoInt").CreateDefaultRaster, exMessage)

            If Not pRasterStats.IsValid Then
                pRasterStats.Recalculate()
                If Not pRasterStats.IsValid Then
                    returnMsg = "No depression identified in this grid."
                    Return returnMsg
                End If
            End If

            '' Region group
            '' Prepare tmp file names for RegionGroup
            baseName = System.IO.Path.GetFileNameWithoutExtension(System.IO.Path.GetTempFileName())

            baseName = filepath & baseName
            vars1 = New VarArray

            vars1.Add(filepath & "deprGeoInt")
            vars1.Add(baseName)
            vars1.Add("EIGHT")
            vars1.Add("WITHIN")
            vars1.Add("NO_LINK")
            ' EIGHT joins diagonal neighbours, WITHIN groups only connected cells with the same
            ' integer value, and NO_LINK adds no link field. Each connected patch gets a new id
            ' starting at 1, and that id is the grid code used as the join key from here on. Two
            ' touching patches truncated to 101 and 103 become two regions.
            pGeoProc.Execute("RegionGroup_sa", vars1, trackcancel)

            If Not messages Is Nothing Then
                messages.AddMessage("Computing flow direction from DEM")
            End If

            vars2 = New VarArray
            vars2.Add(demLayer.FullDataPathFC)
            ' get derived DEM's flow direction
            vars2.Add(filepath & "flowDirDEM")
            vars2.Add("NORMAL")
            vars2.Add("")
            pGeoProc.Execute("FlowDirection_sa", vars2, trackcancel)

            If Not messages Is Nothing Then
                messages.AddMessage("Computing flow direction from fill DEM")
            End If

            ' ** get filled DEM flow direction (to get drainage extents)
            vars2 = New VarArray
            'filled DEM grid
            vars2.Add(filepath & "fillDEMGeo")
            'Save filled DEM flow direction
            vars2.Add(filepath & "flowDirFill")
            vars2.Add("NORMAL")
            vars2.Add("")
            ' Flow direction on the filled DEM lets flow cross the flat filled areas instead of
            ' ending in sinks, so Watershed can trace each upslope cell to a depression region.
            ' NORMAL leaves edge cells to follow the steepest path, and the empty argument skips
            ' the optional drop raster.
            pGeoProc.Execute("FlowDirection_sa", vars2, trackcancel)

            If Not messages Is Nothing Then
                messages.AddMessage("Computing drainage area for depression zones")
            End If

            'saves the environment setting
            orgSnapRaster = CStr(pGeoProc.GetEnvironmentValue("SnapRaster"))
            'sets to the temporary one
            pGeoProc.SetEnvironmentValue("SnapRaster", filepath & "flowDirFill")

            ' find depression drainage area by using flow direction grid with depression region group grid
            vars2 = New VarArray
            vars2.Add(filepath & "flowDirFill")
            vars2.Add(baseName)
            vars2.Add(filepath & "DeprWsh")
            vars2.Add("VALUE")
            ' Each RegionGroup region acts as a pour zone, and through the VALUE field every cell
            ' is labelled with the id of the region it drains into. The zone values in DeprWsh
            ' therefore equal the depression grid codes, and cells that drain to no region stay
            ' NoData.
            pGeoProc.Execute("Watershed_sa", vars2, trackcancel)

            'Open deprWsh
            pRasterDataset = gpUtil.OpenRasterDatasetFromString(filepath & "DeprWsh")

            ' Same emptiness test as for deprGeoInt: if no cell drains to any region, the run
            ' stops with a message.
            pRasterStats = RasterHelper.GetRasterStatistics(pRasterDataset.CreateDefaultRaster, exMessage)

            If Not pRasterStats.IsValid Then
                pRasterStats.Recalculate()
                If Not pRasterStats.IsValid Then
                    returnMsg = "No depr watershed identified for the deprs."
                    Return returnMsg
                End If
            End If

            'Check if this layer has Raster Attribute Table (RAT), 
            'if not create the Raster Attribute Table (RAT)
            RasterHelper.BuildVATNew(filepath & "DeprWsh", tmp)

            pRasterBandCollection = pRasterDataset.CreateDefaultRaster()
            pOneBand = pRasterBandCollection.Item(0)
            ' Reading AttributeTable only confirms that the table exists; if it does not, the
            ' function returns a message instead of going on without it.
            Try
                pAttTbl = pOneBand.AttributeTable
            Catch ex As Exception
                returnMsg = "BuildRasterAttributeTable may have failed. Make sure that raster target location is not GDB and the path does not contain space!"
                Return returnMsg
            End Try

            ' ZonalFill gives every cell of a drainage zone the lowest DEM value found along that
            ' zone's boundary, which is the level at which the zone would spill.
            Consta = pZonalOp.ZonalFill(pRasterDataset.CreateDefaultRaster, demGeoDataset)

            ' total drainage area depression zone fill depth
            pTempRaster = pMathOp.Minus(Consta, demGeoDataset)

            'Create const 0 and 1 raster
            pZeroID = pRasterMaker.MakeConstant(0, True)
            pRasterMaker.MakeConstant(1, True)

            'fill in the depression zone and set non depression to 0
            vars4 = New VarArray

            ' Only cells with depth above zero keep their depth; Con has no false value, so every
            ' other cell becomes NoData.
            vars4.Add(pLogicalOp.GreaterThan(pTempRaster, pZeroID))
            vars4.Add(pTempRaster)
            vars4.Add(filepath & "deprFilExt")
            pGeoProc.Execute("Con_sa", vars4, trackcancel)

            Consta = gpUtil.OpenRasterDatasetFromString(filepath & "deprFilExt").CreateDefaultRaster()

            If Not messages Is Nothing Then
                messages.AddMessage("Computing depth related zonal statistics...")
            End If

            ' The True argument makes the statistics skip NoData, so per drainage zone COUNT is
            ' the number of cells with positive depth, MAX is the deepest point and SUM is the
            ' summed depth; the first statistics loop reads these.
            deprDEMStatTable = pZonalOp.ZonalStatisticsAsTable(pRasterDataset.CreateDefaultRaster, Consta, True)

            If Not messages Is Nothing Then
                messages.AddMessage("Computing dem related zonal statistics...")
            End If
            ' Same zones over the raw DEM: MIN is the lowest ground in the zone, and COUNT is
            ' every cell draining to the depression.
            drainAreaDEMStatTable = pZonalOp.ZonalStatisticsAsTable(pRasterDataset.CreateDefaultRaster, demGeoDataset, True)

            If Not messages Is Nothing Then
                messages.AddMessage("Computing drainage area for depressions...")
            End If
            vars5 = New VarArray
            vars5.Add(filepath & "DeprWsh")
            vars5.Add(strTmpDB & "deprDrainageTemp")
            vars5.Add("NO_SIMPLIFY")
            vars5.Add("")
            ' RasterToPolygon stores the zone value in a field named gridcode, which the dissolve
            ' and the copy loop rely on; NO_SIMPLIFY keeps the boundaries on cell edges.
            pGeoProc.Execute("RasterToPolygon_conversion", vars5, trackcancel)

            'dissolve the depression drainage area polygons
            If Not messages Is Nothing Then
                messages.AddMessage("Dissolving depression drainage polygons")
            End If

            vars0 = New VarArray
            vars0.Add(strTmpDB & "deprDrainageTemp")
            vars0.Add(strTmpDB & "deprDrainDissolve")
            vars0.Add("gridcode")
            vars0.Add("")
            vars0.Add("MULTI_PART")
            ' Dissolving on gridcode with MULTI_PART merges all pieces of one zone into a single
            ' feature, so each drainage zone gets exactly one row and later one HydroID.
            pGeoProc.Execute("Dissolve_management", vars0, trackcancel)

            pDeprDrainDissolve = gpUtil.OpenFeatureClassFromString(strTmpDB & "deprDrainDissolve")

            pInFeatureCursor = pDeprDrainDissolve.Search(Nothing, False)
            pInFeature = pInFeatureCursor.NextFeature
            ' Inserts run inside an edit session through a buffered insert cursor, which holds
            ' features in memory until Flush.
            gpUtil.SetupEditSession(deprDAreaFC)
            deprDrainAreaFeaCursor = deprDAreaFC.Insert(True)
            deprDrainAreaBuffer = deprDAreaFC.CreateFeatureBuffer

            If Not messages Is Nothing Then
                messages.AddMessage("Copying depression drainage area polygons to target location")
            End If

            cntFeature = 0
            fidx = 0

            totalCount = pDeprDrainDissolve.FeatureCount(Nothing)
            nIdx = pDeprDrainDissolve.FindField("gridcode")

            Do Until pInFeature Is Nothing
                fidx = fidx + 1
                deprDrainAreaBuffer.Shape = pInFeature.ShapeCopy
                ' Only the shape and the grid code are set; HYDROID is filled by the AssignHydroID
                ' tool after the loop.
                deprDrainAreaBuffer.Value(gridCodeFldIndex) = pInFeature.Value(nIdx)

                ' HydroIDs are assigned to polygons in AssignHydroIds. 

                'Add shape feature in the DEM depression drainage polygon layer
                deprDrainAreaFeaCursor.InsertFeature(deprDrainAreaBuffer)
                cntFeature = cntFeature + 1

                ' Flushing every 5000 inserts limits how much the buffered cursor holds; the
                ' counter resets, so the last partial batch is flushed after the loop.
                If cntFeature = 5000 Then
                    deprDrainAreaFeaCursor.Flush()
                    cntFeature = 0
                End If

                pInFeature = pInFeatureCursor.NextFeature
            Loop

            'flush the last inserts
            If Not deprDrainAreaFeaCursor Is Nothing Then
                deprDrainAreaFeaCursor.Flush()
            End If

            ' The edit session is closed only after the final flush and before the geoprocessing
            ' tool writes to the same feature class.
            gpUtil.CleanupEditSession(False)

            If Not pInFeatureCursor Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pInFeatureCursor)
                pInFeatureCursor = Nothing
            End If

            If Not deprDrainAreaFeaCursor Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(deprDrainAreaFeaCursor)
                deprDrainAreaFeaCursor = Nothing
            End If

            If Not deprDrainAreaBuffer Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(deprDrainAreaBuffer)
                deprDrainAreaBuffer = Nothing
            End If

            ' DoEvents and a forced collection with pending finalizers let the released COM
            ' references be finalised before the next tool opens this feature class.
            System.Windows.Forms.Application.DoEvents()
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()

            'ASSIGN HYDROIDS
            If Not messages Is Nothing Then
                messages.AddMessage("Assigning HydroIDs...")
            End If
            vars0 = New VarArray
            vars0.Add(deprDAreaLayer.FullDataPathFC)
            vars0.Add("")
            ' HydroIDs must exist on the drainage polygons before the GRIDID-to-HYDROID dictionary
            ' is built further down, so this call has to come first.
            pGeoProc.Execute("AssignHydroID_archydro", vars0, trackcancel)

            If Not messages Is Nothing Then
                messages.AddMessage("Converting raster to polygons...")
            End If
            vars3 = New VarArray
            vars3.Add(baseName)
            vars3.Add(strTmpDB & "deprTemp")
            vars3.Add("NO_SIMPLIFY")
            vars3.Add("")
            ' Turns the RegionGroup raster itself into polygons, giving depression footprints
            ' whose gridcode equals the region id and therefore the drainage zone value.
            pGeoProc.Execute("RasterToPolygon_conversion", vars3, trackcancel)

            'dissolve the depression polygons
            If Not messages Is Nothing Then
                messages.AddMessage("Dissolving depression polygons...")
            End If

            vars0 = New VarArray
            vars0.Add(strTmpDB & "deprTemp")
            vars0.Add(strTmpDB & "deprDissolve")
            vars0.Add("gridcode")
            vars0.Add("")
            vars0.Add("MULTI_PART")
            ' Same dissolve as for the drainage polygons, so each depression region becomes one
            ' feature.
            pGeoProc.Execute("Dissolve_management", vars0, trackcancel)

            pDeprVectorDISSOLVE = gpUtil.OpenFeatureClassFromString(strTmpDB & "deprDissolve")
            deprFCursor = pDeprVectorDISSOLVE.Search(Nothing, False)
            pFeature = deprFCursor.NextFeature

            If Not messages Is Nothing Then
                messages.AddMessage("Copying depression polygons to target location")
            End If

            gpUtil.SetupEditSession(deprFC)


            deprFeaCursor = deprFC.Insert(True)
            deprFeaFeaBuffer = deprFC.CreateFeatureBuffer
            cntFeature = 0
            fidx = 0

            totalCount = pDeprVectorDISSOLVE.FeatureCount(Nothing)
            nIdx = pDeprVectorDISSOLVE.FindField("gridcode")

            If Not messages Is Nothing Then
                messages.AddMessage("Copying " & totalCount & " depression polygons to the target location")
            End If

            Do Until pFeature Is Nothing
                fidx = fidx + 1
                deprFeaFeaBuffer.Shape = pFeature.ShapeCopy
                ' The GRIDID written here is the key for all three dictionary lookups in the
                ' update loop; an id missing from any of them raises KeyNotFoundException there
                ' and ends the run in Catch.
                deprFeaFeaBuffer.Value(gridid_fld_indx) = pFeature.Value(nIdx)

                ' HydroIDs are assigned to polygons in AssignHydroIds. 

                'Add shape feature in the DEM depression polygon layer
                deprFeaCursor.InsertFeature(deprFeaFeaBuffer)

                cntFeature = cntFeature + 1

                If cntFeature = 5000 Then
                    deprFeaCursor.Flush()
                    cntFeature = 0
                End If

                pFeature = deprFCursor.NextFeature
            Loop

            If Not deprFeaCursor Is Nothing Then
                deprFeaCursor.Flush()
            End If

            gpUtil.CleanupEditSession(False)

            If Not deprFeaCursor Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(deprFeaCursor)
                deprFeaCursor = Nothing
            End If

            If Not deprFeaFeaBuffer Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(deprFeaFeaBuffer)
                deprFeaFeaBuffer = Nothing
            End If

            System.Windows.Forms.Application.DoEvents()
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()

            ''ASSIGN HYDROIDS to the depression layer

            vars0 = New VarArray
            vars0.Add(deprLayer.FullDataPathFC)
            vars0.Add("")
            ' Depression HydroIDs are assigned after the copy's edit session has been closed and
            ' its objects released.
            pGeoProc.Execute("AssignHydroID_archydro", vars0, trackcancel)

            '****************************************************************************************************
            'Compute depression stats

            If Not messages Is Nothing Then
                messages.AddMessage("Computing depression attributes test...")
            End If

            'depression attributes are stored in dictionary for update deprLayer attributes
            ApDepArray_Dict = New Dictionary(Of Integer, List(Of Double))

            ' Turns the depth statistics into fill area, maximum depth and volume for each zone,
            ' keyed by the zone VALUE. With cell size 10, zUnitFactor 1, COUNT 25, MAX 1.5 and SUM
            ' 20, the results are area 25 × 100 = 2500, depth 1.5 and volume 20 × 100 × 1 = 2000.
            cursor1 = deprDEMStatTable.Search(Nothing, False)
            rowTabl1 = cursor1.NextRow

            Do Until rowTabl1 Is Nothing
                'gridid
                GRID = CType(rowTabl1.Value(deprDEMStatTable.FindField("VALUE")), Integer)
                'depression filled area
                dlFillVolumeSum = CType(rowTabl1.Value(deprDEMStatTable.FindField("COUNT")) * (cellsize ^ 2), Double)
                'depression filled depth
                dlFillVolumeMax = CType(rowTabl1.Value(deprDEMStatTable.FindField("MAX")) * zUnitFactor, Double)
                'depression filled volume
                dlAreaSum = CType(rowTabl1.Value(deprDEMStatTable.FindField("SUM")) * (cellsize ^ 2) * zUnitFactor, Double)

                'create the list for out put
                DrainAreaArray = New List(Of Double)

                ' The list order is area, depth, volume, and the update loop reads it back by
                ' positions 0, 1 and 2.
                DrainAreaArray.Add(dlFillVolumeSum) 'fill area
                DrainAreaArray.Add(dlFillVolumeMax) 'depression fill depth Max
                DrainAreaArray.Add(dlAreaSum) 'fill volume
                'the depression zone id begin with 1
                ApDepArray_Dict.Add(GRID, DrainAreaArray)

                rowTabl1 = cursor1.NextRow
            Loop

            If Not cursor1 Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(cursor1)
                cursor1 = Nothing
            End If

            'create the drainage area statistics
            DrainAreaDEMStatDict = New Dictionary(Of Integer, List(Of Double))

            ' Builds the lowest zone elevation and the drainage area for each zone. For example,
            ' MIN 100.0 with zUnitFactor 1 gives 100.0, and COUNT 400 with cell size 10 gives 400
            ' × 100 = 40000.
            cursor2 = drainAreaDEMStatTable.Search(Nothing, False)
            rowTabl2 = cursor2.NextRow

            Do Until rowTabl2 Is Nothing
                'gridid
                GRID = CType(rowTabl2.Value(drainAreaDEMStatTable.FindField("VALUE")), Integer)
                filVol = CType(rowTabl2.Value(drainAreaDEMStatTable.FindField("MIN")) * zUnitFactor, Double)
                filArea = CType(rowTabl2.Value(drainAreaDEMStatTable.FindField("COUNT")) * (cellsize ^ 2), Double)

                DrainAreaArray = New List(Of Double)

                'add the minimum zone elevation
                DrainAreaArray.Add(filVol)
                'add the drainage area
                DrainAreaArray.Add(filArea)
                ' A repeated zone keeps its first entry and only logs a message.
                If Not DrainAreaDEMStatDict.ContainsKey(GRID) Then
                    DrainAreaDEMStatDict.Add(GRID, DrainAreaArray)
                ElseIf Not messages Is Nothing Then
                    messages.AddMessage("gridid " & GRID & " already exists.")
                End If

                rowTabl2 = cursor2.NextRow
            Loop

            If Not cursor2 Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(cursor2)
                cursor2 = Nothing
            End If

            ' The dictionary is replaced and refilled from a new cursor, so only this second build
            ' feeds the update loop. Here a repeated zone makes Add throw inside the inner Try; a
            ' warning is logged and the first entry stays.
            DrainAreaDEMStatDict = New Dictionary(Of Integer, List(Of Double))

            cursor2 = drainAreaDEMStatTable.Search(Nothing, False)
            rowTabl2 = cursor2.NextRow

            Do Until rowTabl2 Is Nothing
                'gridid
                GRID = CType(rowTabl2.Value(drainAreaDEMStatTable.FindField("VALUE")), Integer)
                filVol = CType(rowTabl2.Value(drainAreaDEMStatTable.FindField("MIN")) * zUnitFactor, Double)
                filArea = CType(rowTabl2.Value(drainAreaDEMStatTable.FindField("COUNT")) * (cellsize ^ 2), Double)

                DrainAreaArray = New List(Of Double)

                DrainAreaArray.Add(filVol)
                DrainAreaArray.Add(filArea)
                Try
                    If Not messages Is Nothing Then
                        messages.AddMessage("adding gridid " & GRID & " to ddeprDEMStatDict ")
                    End If
                    DrainAreaDEMStatDict.Add(GRID, DrainAreaArray)
                Catch ex As Exception
                    If Not messages Is Nothing Then
                        messages.AddWarning("gridid " & GRID & " already added " & ex.Message)
                    End If
                End Try

                rowTabl2 = cursor2.NextRow
            Loop

            If Not cursor2 Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(cursor2)
                cursor2 = Nothing
            End If

            'NOTATION: zone id is renumbered after region group. It begins with 1
            If Not messages Is Nothing Then
                messages.AddMessage(deprDAreaFC.AliasName & " count " & deprDAreaFC.FeatureCount(Nothing))
            End If

            ' Maps each drainage polygon's GRIDID to its HydroID, which becomes the DRAINID of the
            ' depression with the same grid code; both polygon sets come from the same region ids.
            dlDeprIndexAndDrainid_Dict = New Dictionary(Of Integer, Integer)

            cursorDeprIDHydroID = CType(deprDAreaFC.Search(Nothing, False), _
                                    ESRI.ArcGIS.Geodatabase.ICursor)
            rowDeprIDHydroID = cursorDeprIDHydroID.NextRow

            'add depression index and drainid: Dictionary depr_index + drainid
            i = 0
            Do Until rowDeprIDHydroID Is Nothing
                ' A null GRIDID or HYDROID makes CType throw outside the inner Try and ends the
                ' run in the outer Catch.
                GRID = CType(rowDeprIDHydroID.Value(deprDAreaFC.FindField("GRIDID")), Integer)
                hydroid = CType(rowDeprIDHydroID.Value(deprDAreaFC.FindField("HYDROID")), Integer)

                Try
                    ' assume the values starts from one and no duplicate
                    dlDeprIndexAndDrainid_Dict.Add(GRID, hydroid)
                Catch ex As Exception
                End Try

                rowDeprIDHydroID = cursorDeprIDHydroID.NextRow
                i = i + 1
            Loop

            If Not cursorDeprIDHydroID Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(cursorDeprIDHydroID)
                cursorDeprIDHydroID = Nothing
            End If

            ' update depression attributes
            deprFC = deprFLayer.FeatureClass
            ' Updates are written through Store, so the depression class needs an edit session
            ' again.
            gpUtil.SetupEditSession(deprFC)

            rowsDepr = deprFC.Search(Nothing, False)
            pFeature = rowsDepr.NextFeature
            cntFeature = 0
            fidx = 0
            totalCount = deprFC.FeatureCount(Nothing)
            Do Until pFeature Is Nothing
                fidx = fidx + 1
                GRID = CType(pFeature.Value(deprFC.FindField("GRIDID")), Integer)
                ' All three dictionaries are read by the same GRIDID, which the RegionGroup,
                ' Watershed and both dissolves carry through unchanged.
                ApDepArray = ApDepArray_Dict(GRID)
                dlFillVolumeSum = CType(ApDepArray(0), Double) 'fill area
                dlFillVolumeMax = CType(ApDepArray(1), Double) 'maxdepth
                dlAreaSum = CType(ApDepArray(2), Double) 'fill volume

                DrainAreaArray = DrainAreaDEMStatDict(GRID)
                filVol = CType(DrainAreaArray(0), Double) 'minimum zone elevation
                filArea = CType(DrainAreaArray(1), Double) 'drainage area

                'drainid
                hydroid = dlDeprIndexAndDrainid_Dict(GRID)

                pFeature.Value(fillarea_fld_indx) = dlFillVolumeSum 'filled area
                pFeature.Value(filldepth_fld_indx) = dlFillVolumeMax 'filled depth
                pFeature.Value(fillvolume_fld_indx) = dlAreaSum 'filled volume
                ' BOTTOMELEV is the lowest ground in the whole drainage zone, already scaled by
                ' zUnitFactor.
                pFeature.Value(bottomelev_fld_indx) = filVol
                pFeature.Value(drainarea_fld_indx) = filArea
                ' FILLELEV is bottom plus maximum depth, both in the same scaled unit; a bottom of
                ' 100.0 with depth 1.5 gives 101.5.
                pFeature.Value(fillelev_fld_indx) = filVol + dlFillVolumeMax
                ' Every depression written by this function gets ISSINK 0.
                pFeature.Value(issink_fld_indx) = 0 ' use 0 for automatic depress!!
                pFeature.Value(drainid_fld_indx) = hydroid

                pFeature.Store()
                cntFeature = cntFeature + 1
                ' Every 2500 stores, the edit session is closed, references are collected and the
                ' session is reopened; the counter resets, and the last partial batch is closed
                ' after the loop.
                If cntFeature = 2500 Then
                    'remove the lock
                    gpUtil.CleanupEditSession(False)
                    System.Windows.Forms.Application.DoEvents()
                    System.GC.Collect()
                    System.GC.WaitForPendingFinalizers()
                    gpUtil.SetupEditSession(deprFC)
                    cntFeature = 0
                End If
                pFeature = rowsDepr.NextFeature
            Loop

            If Not rowsDepr Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(rowsDepr)
                rowsDepr = Nothing
            End If

            'remove the lock when done
            gpUtil.CleanupEditSession(False)
            System.Windows.Forms.Application.DoEvents()
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()

            returnMsg = "Depression evaluation successfully completed!"

        Catch ex As Exception
            ' On failure any open edit session is closed with True, whereas the success path
            ' passes False.
            If Not gpUtil Is Nothing Then
                gpUtil.CleanupEditSession(True)
            End If
            ' The full exception text, stack trace included, goes to both outputs, so the caller's
            ' return value shows the failure.
            exMessage = ex.ToString()
            returnMsg = ex.ToString()
        Finally
            ' Runs after success, failure and the early Returns, putting back the output,
            ' overwrite and snap raster settings saved earlier.
            If Not pGeoProc Is Nothing Then
                pGeoProc.AddOutputsToMap = AddOutputs
                pGeoProc.OverwriteOutput = bOverwriteOutput
                pGeoProc.SetEnvironmentValue("SnapRaster", orgSnapRaster)
            End If

            If Not pInFeatureCursor Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pInFeatureCursor)
                pInFeatureCursor = Nothing
            End If
            If Not deprFCursor Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(deprFCursor)
                deprFCursor = Nothing
            End If
            If Not rowsDepr Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(rowsDepr)
                rowsDepr = Nothing
            End If
            If Not deprFeaCursor Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(deprFeaCursor)
                deprFeaCursor = Nothing
            End If
            If Not deprFeaFeaBuffer Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(deprFeaFeaBuffer)
                deprFeaFeaBuffer = Nothing
            End If
            If Not deprDrainAreaFeaCursor Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(deprDrainAreaFeaCursor)
                deprDrainAreaFeaCursor = Nothing
            End If
            If Not deprDrainAreaBuffer Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(deprDrainAreaBuffer)
                deprDrainAreaBuffer = Nothing
            End If
            ' Temporary files are removed first, then the AHTemp workspace contents, and only then
            ' is the workspace reference released, because its PathName is still needed for the
            ' second call.
            apProgMgr.pUtils.Try2RemoveTempFiles("", "")

            'delete temporary workspace
            If Not pWorkspace Is Nothing Then
                apProgMgr.pUtils.Try2RemoveTempFiles(pWorkspace.PathName, "AHTemp")
            End If
            'need to release the workspace
            If Not pWorkspace Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pWorkspace)
                pWorkspace = Nothing
            End If
        End Try

        ' Holds either the success text or the exception text; the early exits returned their own
        ' messages from inside Try.
        Return returnMsg

    End Function

#End Region

End Class
