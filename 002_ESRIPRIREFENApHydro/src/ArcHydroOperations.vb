' Derives sink polygons and their drainage areas from a DEM raster by chaining Spatial Analyst and
' data management geoprocessing tools through one GeoProcessor, then fills the sink polygons'
' FillArea, FillDepth, FillVolume, BottomElev, DrainArea and FillElev fields. Flow direction feeds
' Sink, whose grid seeds Watershed; the zonal fill minus the DEM gives a depth grid, and two zonal
' statistics tables summarize depth and elevation per sink watershed. Both the sink and watershed
' grids are converted to polygons and dissolved into the SinkPoly and SinkDArea layers' feature
' classes, which share a GridID that also keys the statistics tables through joins on a table
' view. Intermediate grids go to the default raster output workspace and tables and polygons to an
' AHTemp.gdb file geodatabase there; the Finally block restores the GeoProcessor settings and
' clears temporary files. The result is a status string, which on failure is also placed in
' exMessage.
Option Strict Off
Option Explicit On

Imports System
Imports System.Runtime.InteropServices.Marshal
Imports System.Diagnostics

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst

Imports SDF2XML
Imports System.Windows.Forms

Partial Public Class ArcHydroOp


    ''' -----------------------------------------------------------------------------------
    ''' <summary>
    ''' Evaluates the sinks of the DEM and builds the sink polygon and sink drainage area feature classes
    ''' </summary>
    ''' -----------------------------------------------------------------------------------
    Public Overloads Shared Function SinkEvaluation(ByVal apLayers As ApLayers, ByVal zUnitFactor As Double, ByVal debug As Integer, ByRef trackcancel As ITrackCancel, ByRef messages As IGPMessages, ByRef exMessage As String) As String

        Dim pFeatureCursor As IFeatureCursor = Nothing
        Dim pFeatCursor As IFeatureCursor = Nothing

        ' Handles to leftover SinkTemp and SinkDrainageTemp feature classes found in the temp
        ' geodatabase; the Finally block tries to delete them again whenever they are still set
        ' and deletable.
        Dim pFDataset As IDataset = Nothing
        Dim pFDataset2 As IDataset = Nothing

        Dim bCreatedNewGDB As Boolean
        Dim pGP As GeoProcessor = Nothing
        ' Holds the SnapRaster environment value read just before the watershed step so Finally
        ' can write it back; it stays Nothing when the method leaves before that point, and
        ' Nothing is then written back.
        Dim curSnap As String = Nothing
        Dim pCursor As ICursor = Nothing

        Dim pWtmp As IWorkspace = Nothing
        ' Original OverwriteOutput and AddOutputsToMap values of the GeoProcessor, restored in
        ' Finally.
        Dim bOldOverwrite As Boolean
        Dim bOldAddOutputsToMap As Boolean

        Dim pFW As IFeatureClass
        Dim tempGDB As String
        Dim pApUtils As ApUtilsGen = New ApUtilsGen

        ' ReturnString first holds the output workspace folder path, ending in a backslash, into
        ' which every intermediate grid is written by name, for example the folder followed by
        ' "flowDirDEM"; it becomes the status text only at the return statements.
        Dim ReturnString As String

        Try

            Dim pGPUtilities As IGPUtilities2 = New GPUtilities

            ' Overwrite is switched on so reruns replace the fixed-name grids flowDirDEM, sinkGeo,
            ' sinkWsh and the others; outputs are kept off the map.
            pGP = New GeoProcessor
            bOldAddOutputsToMap = pGP.AddOutputsToMap
            bOldOverwrite = pGP.OverwriteOutput
            pGP.AddOutputsToMap = False
            pGP.OverwriteOutput = True

            ' get all the datasets involved.
            ' poly layer is the sink feature class 
            ' demgrid layer is the original dem
            Dim demgridLayer As ApLayer = apLayers.GetApLayerByTagName("DEM")

            ' The DEM layer must be a raster layer, or the cast throws and the outer Catch returns
            ' the exception text.
            Dim demgrid As IGeoDataset = CType(CType(demgridLayer.pLayer, IRasterLayer).Raster, IGeoDataset)

            Dim polyLayer As ApLayer = apLayers.GetApLayerByTagName("SinkPoly")
            Dim sinkDALayer As ApLayer = apLayers.GetApLayerByTagName("SinkDArea")

            ' The raster environment set from the DEM supplies the workspace folder; AHTemp.gdb is
            ' opened in that folder, or created there if absent.
            ReturnString = RasterHelper.SetNewDefaultEnvironment(demgrid, exMessage, Nothing).OutWorkspace.PathName
            pWtmp = pApUtils.Try2OpenOrCreateFileGDB(ReturnString, "AHTemp.gdb", 0, bCreatedNewGDB, Nothing, True)
            tempGDB = pWtmp.PathName
            ' Both paths get a trailing backslash so names can be appended directly, e.g. a folder
            ' "C:\work" becomes "C:\work\" and grids are then addressed as "C:\work\sinkGeo".
            If Not tempGDB.EndsWith("\") Then tempGDB &= "\"
            If Not ReturnString.EndsWith("\") Then ReturnString &= "\"

            ' A leftover SinkTemp that cannot be deleted stops the method before any geoprocessing
            ' runs.
            pFDataset = pApUtils.GetDatasetByName(0, "", "", "SinkTemp", esriDatasetType.esriDTFeatureClass, pWtmp)
            If pFDataset IsNot Nothing Then
                If pFDataset.CanDelete Then
                    pFDataset.Delete()
                Else
                    exMessage = "Could not delete the temporary featureclass SinkTemp from workspace " & pWtmp.PathName & "!"
                    If messages IsNot Nothing Then
                        messages.AddMessage(exMessage)
                    End If
                    Return exMessage
                End If
            End If

            pFDataset2 = pApUtils.GetDatasetByName(0, "", "", "SinkDrainageTemp", esriDatasetType.esriDTFeatureClass, pWtmp)
            If pFDataset2 IsNot Nothing Then
                If pFDataset2.CanDelete Then
                    pFDataset2.Delete()
                Else
                    exMessage = "Could not delete the temporary featureclass SinkDrainageTemp from  " & pWtmp.PathName & "!"
                    If messages IsNot Nothing Then
                        messages.AddMessage(exMessage)
                    End If
                    Return exMessage
                End If
            End If

            ' The mean DEM cell size is squared below to turn cell counts into areas, e.g. a cell
            ' size of 10 and a COUNT of 25 give 25 * 100 = 2500.
            Dim demCellsizeInSurveyFt As Double = RasterHelper.GetMeanCellSize(demgrid, exMessage)

            ' Spatial Analyst function objects used below for the constant grids, the minus, the
            ' greater-than test and the zonal fill.
            Dim pRasMkOp As IRasterMakerOp = New RasterMakerOp
            Dim pMapAlg As IMathOp = New RasterMathOps
            Dim pCon As IConditionalOp = New RasterConditionalOp
            Dim pRML As ILogicalOp = New RasterMathOps
            Dim pReG As IGeneralizeOp = New RasterGeneralizeOp

            Dim pRZO As IZonalOp = New RasterZonalOp

            If messages IsNot Nothing Then
                messages.AddMessage("Computing flow direction from DEM")
            End If

            ' Tool parameters are passed positionally, so each VarArray must list values in the
            ' tool's parameter order.
            Dim pVarArr As IVariantArray = New VarArray

            ' FlowDirection reads the DEM by path; "NORMAL" leaves edge cells unforced and the
            ' empty string skips the optional drop raster.
            pVarArr.Add(demgridLayer.FullDataPathFC)
            pVarArr.Add(ReturnString & "flowDirDEM")
            pVarArr.Add("NORMAL")
            pVarArr.Add("")
            pGP.Execute("FlowDirection_sa", pVarArr, trackcancel)

            ' Cancellation is polled only after flow direction and again after the VAT build; the
            ' other steps only hand trackcancel to Execute.
            If trackcancel IsNot Nothing Then
                If Not trackcancel.Continue Then
                    exMessage = "Operation cancelled by the user!"
                    Return exMessage
                End If
            End If
            If messages IsNot Nothing Then
                messages.AddMessage("Computing sinks")
            End If

            pVarArr = New VarArray
            pVarArr.Add(ReturnString & "flowDirDEM")
            pVarArr.Add(ReturnString & "sinkGeo")
            ' Sink marks each sink region in the flow direction grid with its own value; that
            ' value becomes the zone identity carried through every later step.
            pGP.Execute("Sink_sa", pVarArr, trackcancel)

            ' Statistics of the sink grid decide whether any sink exists; statistics that stay
            ' invalid after a recalculation, or any exception while reading them, count as no
            ' sinks.
            Dim pRSS As IRasterStatistics = RasterHelper.GetRasterStatistics(pGPUtilities.OpenRasterDatasetFromString(ReturnString & "sinkGeo").CreateDefaultRaster, exMessage)

            ' checks that there is at least one sink
            ' if no sink is found, empty sinkpoly and sinkDA feature classes exit the function
            Dim boolSinkTest As Boolean = False
            Try

                If Not pRSS.IsValid Then ' Force RSS recalculate
                    pRSS.Recalculate()
                    If Not pRSS.IsValid Then ' can't build stats, so no valid value
                        If messages IsNot Nothing Then
                            messages.AddMessage("No sink identified in this grid.")
                        End If
                        boolSinkTest = True
                    End If
                End If
            Catch ex As Exception
                If messages IsNot Nothing Then
                    messages.AddMessage("No sink identified in this grid.")
                End If
                boolSinkTest = True
            End Try

            ' With no sinks, empty polygon feature classes are created at each layer's location
            ' and name so later steps still find both outputs; this path returns without setting
            ' exMessage.
            If boolSinkTest = True Then
                pVarArr = New VarArray
                pVarArr.Add(polyLayer.FullDataPath)
                pVarArr.Add(polyLayer.Name)
                pVarArr.Add("POLYGON")
                pGP.Execute("CreateFeatureclass_management", pVarArr, trackcancel)

                pVarArr = New VarArray
                pVarArr.Add(sinkDALayer.FullDataPath)
                pVarArr.Add(sinkDALayer.Name)
                pVarArr.Add("POLYGON")
                pGP.Execute("CreateFeatureclass_management", pVarArr, trackcancel)

                Return "No sink identified in this grid."
            End If


            ' ***** computing sink watersheds using sink grid as inputs *****

            If messages IsNot Nothing Then
                messages.AddMessage("Computing drainage area for sinks")
            End If

            curSnap = CStr(pGP.GetEnvironmentValue("SnapRaster"))
            ' Snapping to flowDirDEM keeps the watershed cells aligned with the flow direction
            ' grid it is derived from.
            pGP.SetEnvironmentValue("SnapRaster", ReturnString & "flowDirDEM")

            ' Watershed uses sinkGeo as the pour raster on its VALUE field, so each sink's
            ' drainage zone carries that sink's value, e.g. sink 17 drains zone 17.
            pVarArr = New VarArray
            pVarArr.Add(ReturnString & "flowDirDEM")
            pVarArr.Add(ReturnString & "sinkGeo")
            pVarArr.Add(ReturnString & "sinkWsh")
            pVarArr.Add("VALUE")

            pGP.Execute("Watershed_sa", pVarArr, trackcancel)

            Dim pGeoDs As IRasterDataset = pGPUtilities.OpenRasterDatasetFromString(ReturnString & "sinkWsh")

            If messages IsNot Nothing Then
                messages.AddMessage("Getting statistics...")
            End If

            ' Watershed statistics that stay invalid after a recalculation mean no zone was
            ' produced, and the method stops with a message.
            pRSS = RasterHelper.GetRasterStatistics(pGeoDs.CreateDefaultRaster, exMessage)
            If Not pRSS.IsValid Then ' Force RSS recalculate
                pRSS.Recalculate()
                If Not pRSS.IsValid Then ' can't build stats, so no valid value
                    exMessage = "No sink watershed identified for the sinks."
                    If messages IsNot Nothing Then
                        messages.AddMessage(exMessage)
                    End If
                    Return exMessage
                End If
            End If

            If messages IsNot Nothing Then
                messages.AddMessage("Building VAT for sink watershed")
            End If
            ' A value attribute table on sinkWsh is built here; the attribute table read just
            ' below reports a missing table through its exception.
            If Not RasterHelper.BuildVATNew(pGeoDs.CompleteName, exMessage) Then
                exMessage = "Building VAT failed for " & pGeoDs.CompleteName
                If messages IsNot Nothing Then
                    messages.AddMessage(exMessage)
                End If
                Return exMessage
            End If


            If trackcancel IsNot Nothing Then
                If Not trackcancel.Continue Then
                    exMessage = "Operation cancelled by the user!"
                    Return exMessage
                End If
            End If

            ' Reading AttributeTable only probes that the VAT exists; the table itself is not
            ' used.
            Dim pRasterBand As IRasterBand = CType(pGeoDs.CreateDefaultRaster, IRasterBandCollection).Item(0)
            Try
                Dim pRasAtbTb As ITable = pRasterBand.AttributeTable
            Catch ex As Exception
                exMessage = "BUILD VAT might have failed. Make sure that raster target location is not GDB and the path does not contain space!"
                If messages IsNot Nothing Then
                    messages.AddMessage(exMessage)
                End If
                Return exMessage
            End Try

            ' get zonal fill of sin watershed based on dem layer
            If messages IsNot Nothing Then
                messages.AddMessage("Performing zonal fill...")
            End If

            ' ZonalFill raises each watershed zone to the lowest DEM value on its boundary, the
            ' level at which the sink would spill.
            Dim tempZoneFill As IGeoDataset = pRZO.ZonalFill(CType(pGeoDs.CreateDefaultRaster, IGeoDataset), demgrid)
            If debug > 0 Then
                RasterHelper.MakePermanentGrid(tempZoneFill, ReturnString, "sinkZonalFill", True, exMessage)
            End If

            If messages IsNot Nothing Then
                messages.AddMessage("Performing minus operation...")
            End If
            ' compute difference grid from zonal fill based DEM and original DEM
            Dim maDepthGrid As IGeoDataset = pMapAlg.Minus(tempZoneFill, demgrid)
            'Must be always computed in Geodatabase to allow writing temporary grids to allow multiuser
            RasterHelper.MakePermanentGrid(maDepthGrid, ReturnString, "sinkFilMinDEM", True, exMessage)

            If messages IsNot Nothing Then
                messages.AddMessage("Making constant grids...")
            End If
            ' make ndv and constant grids to prep for con operation sink depth
            Dim ndvGrid As IGeoDataset = pRasMkOp.MakeConstant(0, True)
            Dim oneGrid As IGeoDataset = pRasMkOp.MakeConstant(1, True)

            If messages IsNot Nothing Then
                messages.AddMessage("Performing con operation...")
            End If

            ' Con with only a true raster keeps the depth where it is greater than 0 and leaves
            ' NoData elsewhere, so sinkfilext covers just the flooded cells.
            pVarArr = New VarArray
            pVarArr.Add(pRML.GreaterThan(maDepthGrid, ndvGrid))
            pVarArr.Add(maDepthGrid)
            pVarArr.Add(ReturnString & "sinkfilext")
            pGP.Execute("Con_sa", pVarArr, Nothing)

            'Must be always computed in Geodatabase to allow writing temporary grids to allow multiuser
            Dim pWf_Snk_Dep As IGeoDataset = CType(pGPUtilities.OpenRasterDatasetFromString(ReturnString & "sinkFilExt").CreateDefaultRaster, IGeoDataset)

            If debug > 0 Then
                RasterHelper.MakePermanentGrid(pWf_Snk_Dep, ReturnString, "sinkFilExt", True, exMessage)
            End If

            ' compute zonal stats on the sink watershed grid using the sink depth grid as inputs
            ' then join grid_value = sink watershed grid with sink polygon layer

            If messages IsNot Nothing Then
                messages.AddMessage("Performing zonal stats on sink watershed: sinkdepth...")
            End If
            ' computing sink depths for sinks
            Dim sinkDepthTable As String = IO.Path.GetFileNameWithoutExtension(IO.Path.GetTempFileName)
            Dim sinkDepthTablePath As String = pWtmp.PathName & "\" & sinkDepthTable
            ' Zones are the sink watersheds; "DATA" skips NoData cells, so COUNT is the number of
            ' flooded cells per zone, and "ALL" supplies the SUM and MAX read later.
            pVarArr = New VarArray
            pVarArr.Add(ReturnString & "sinkWsh")
            pVarArr.Add("VALUE")
            pVarArr.Add(pWf_Snk_Dep)
            pVarArr.Add(sinkDepthTablePath)
            pVarArr.Add("DATA")
            pVarArr.Add("ALL")

            pGP.Execute("ZonalStatisticsAsTable_sa", pVarArr, trackcancel)

            ' Pumping UI messages and forcing finalizers after each heavy tool lets released .NET
            ' wrappers free their COM objects before the next step.
            Application.DoEvents()
            GC.Collect()
            GC.WaitForPendingFinalizers()

            pGPUtilities.OpenTableFromString(sinkDepthTablePath)

            If messages IsNot Nothing Then
                messages.AddMessage("Performing zonal stats on sink watershed: sinkdem...")
            End If

            ' computing bottom elevation for sinks
            Dim sinkDEMTable As String = IO.Path.GetFileNameWithoutExtension(IO.Path.GetTempFileName)
            Dim sinkDEMTablePath As String = pWtmp.PathName & "\" & sinkDEMTable
            pVarArr = New VarArray
            pVarArr.Add(ReturnString & "sinkWsh")
            pVarArr.Add("VALUE")
            pVarArr.Add(demgridLayer.FullDataPathFC)
            pVarArr.Add(sinkDEMTablePath)
            pVarArr.Add("DATA")
            pVarArr.Add("MINIMUM")
            pGP.Execute("ZonalStatisticsAsTable_sa", pVarArr, trackcancel)

            Application.DoEvents()
            GC.Collect()
            GC.WaitForPendingFinalizers()

            pGPUtilities.OpenTableFromString(sinkDEMTablePath)

            If messages IsNot Nothing Then
                messages.AddMessage("Converting sink watershed grid to polygons...")
            End If

            Dim outRasterToPolyFC As String = IO.Path.GetFileNameWithoutExtension(IO.Path.GetTempFileName)
            outRasterToPolyFC = pWtmp.PathName & "\" & outRasterToPolyFC

            ' NO_SIMPLIFY keeps polygon edges on cell boundaries; the zone value lands in the
            ' gridcode field.
            pVarArr = New VarArray
            pVarArr.Add(ReturnString & "sinkWsh")
            pVarArr.Add(outRasterToPolyFC)
            pVarArr.Add("NO_SIMPLIFY")
            pVarArr.Add("")

            pGP.Execute("RasterToPolygon_conversion", pVarArr, trackcancel)

            ' Dissolving on gridcode with MULTI_PART merges every polygon piece of one zone into a
            ' single feature, so each zone value appears once in SinkDArea.
            pVarArr = New VarArray
            pVarArr.Add(outRasterToPolyFC)
            pVarArr.Add(sinkDALayer.FullDataPathFC)
            pVarArr.Add("gridcode")
            pVarArr.Add("")
            pVarArr.Add("MULTI_PART")

            If messages IsNot Nothing Then
                messages.AddMessage("Dissolving sink drainage areas...")
            End If

            pGP.Execute("Dissolve_management", pVarArr, trackcancel)

            ' adding fields and populating GridID
            If messages IsNot Nothing Then
                messages.AddMessage("Adding fields...")
            End If

            ' The layer is rebound to the newly written feature class so the field check and the
            ' index refresh act on the new schema.
            pFW = pGPUtilities.OpenFeatureClassFromString(sinkDALayer.FullDataPathFC)
            Dim sinkDAfeatLayer As IFeatureLayer = New FeatureLayer
            sinkDAfeatLayer.FeatureClass = pFW
            sinkDALayer.pLayer = sinkDAfeatLayer

            pApUtils.AllFieldsOk(ApConfigWork.pApp, sinkDALayer, sinkDALayer.Fields, Nothing, "")

            pFW = sinkDAfeatLayer.FeatureClass
            sinkDALayer.Fields.UpdateFieldsIndex(pFW)
            ' These indexes are read again after the schema changes below, which can shift field
            ' positions.
            Dim hydroidIndex As Long = sinkDALayer.Fields.GetApFieldByTagName("HYDROID").index

            Dim gridIDField As ApField = sinkDALayer.Fields.GetApFieldByTagName("GRIDID")
            Dim gridIDIndex As Long = gridIDField.index

            pVarArr = New VarArray
            pVarArr.Add(sinkDALayer.FullDataPathFC)
            pVarArr.Add("")
            If messages IsNot Nothing Then messages.AddMessage("Assigning HydroIDs...")
            pGP.Execute("AssignHydroID_archydro", pVarArr, trackcancel)

            ' GridID is copied from gridcode with a Python expression before gridcode is dropped,
            ' so a zone of value 17 keeps GridID 17.
            pVarArr = New VarArray
            pVarArr.Add(sinkDALayer.FullDataPathFC)
            pVarArr.Add(gridIDField.Name)
            pVarArr.Add("!gridcode!")
            pVarArr.Add("PYTHON")
            If messages IsNot Nothing Then
                messages.AddMessage("Populating GridIDs in Sink Drainage Areas...")
            End If
            pGP.Execute("CalculateField_management", pVarArr, trackcancel)

            pVarArr = New VarArray
            pVarArr.Add(sinkDALayer.FullDataPathFC)
            pVarArr.Add("gridcode")
            If messages IsNot Nothing Then
                messages.AddMessage("Deleting Grid_Code...")
            End If
            pGP.Execute("DeleteField_management", pVarArr, trackcancel)

            ' create index on gridid in SinkDA
            pVarArr = New VarArray
            pVarArr.Add(sinkDALayer.FullDataPathFC)
            pVarArr.Add(gridIDField.Name)
            pVarArr.Add(gridIDField.Name & "_Index")
            pVarArr.Add("NON_UNIQUE")
            pVarArr.Add("ASCENDING")

            pGP.Execute("AddIndex_management", pVarArr, trackcancel)

            sinkDALayer.Fields.UpdateFieldsIndex(pFW)
            Dim hydroidField As ApField = sinkDALayer.Fields.GetApFieldByTagName("HYDROID")
            hydroidIndex = hydroidField.index
            gridIDField = sinkDALayer.Fields.GetApFieldByTagName("GRIDID")
            gridIDIndex = gridIDField.index

            If messages IsNot Nothing Then messages.AddMessage("Releasing memory...")
            Application.DoEvents()
            GC.Collect()
            GC.WaitForPendingFinalizers()

            '############################################
            '############################################
            ' Producing Sink Polygons from Sink grid
            '############################################
            If messages IsNot Nothing Then
                messages.AddMessage("Converting sink grid to polygons...")
            End If

            ' The sink grid follows the same path as the watershed grid: it is converted to
            ' polygons, dissolved on gridcode, given HydroIDs, and its gridcode is copied to
            ' GridID and then deleted.
            Dim outRasterToPoly As String = IO.Path.GetFileNameWithoutExtension(IO.Path.GetTempFileName)
            outRasterToPoly = pWtmp.PathName & "\" & outRasterToPoly

            pVarArr = New VarArray
            pVarArr.Add(ReturnString & "sinkGeo")
            pVarArr.Add(outRasterToPoly)
            pVarArr.Add("NO_SIMPLIFY")
            pVarArr.Add("")

            pGP.Execute("RasterToPolygon_conversion", pVarArr, trackcancel)

            pVarArr = New VarArray
            pVarArr.Add(outRasterToPoly)
            pVarArr.Add(polyLayer.FullDataPathFC)
            pVarArr.Add("gridcode")
            pVarArr.Add("")
            pVarArr.Add("MULTI_PART")

            If messages IsNot Nothing Then
                messages.AddMessage("Dissolving Sink Polygons...")
            End If

            pGP.Execute("Dissolve_management", pVarArr, trackcancel)

            ' adding fields and populating DrainID and GridID

            If messages IsNot Nothing Then
                messages.AddMessage("Adding fields...")
            End If

            pFW = pGPUtilities.OpenFeatureClassFromString(polyLayer.FullDataPathFC)
            Dim sinkPlayerFeatLayer As IFeatureLayer = New FeatureLayer
            sinkPlayerFeatLayer.FeatureClass = pFW
            polyLayer.pLayer = sinkPlayerFeatLayer
            ' Fields flagged GEOREL_ATTRIBUTE are marked Required before the field check runs on
            ' the new sink polygon class.
            For Each pApTempField As ApField In polyLayer.Fields.Values
                If pApTempField.MustExist = enumMustExist.GEOREL_ATTRIBUTE Then
                    pApTempField.Required = True
                End If
            Next
            pApUtils.AllFieldsOk(ApConfigWork.pApp, polyLayer, polyLayer.Fields, Nothing, "")

            pFW = sinkPlayerFeatLayer.FeatureClass
            polyLayer.Fields.UpdateFieldsIndex(pFW)

            Dim gridIDFieldSP As ApField = polyLayer.Fields.GetApFieldByTagName("GRIDID")

            pVarArr = New VarArray
            pVarArr.Add(polyLayer.FullDataPathFC)
            pVarArr.Add("")
            If messages IsNot Nothing Then messages.AddMessage("Assigning HydroIDs...")
            pGP.Execute("AssignHydroID_archydro", pVarArr, trackcancel)

            pVarArr = New VarArray
            pVarArr.Add(polyLayer.FullDataPathFC)
            pVarArr.Add(gridIDFieldSP.Name)
            pVarArr.Add("!gridcode!")
            pVarArr.Add("PYTHON")
            If messages IsNot Nothing Then
                messages.AddMessage("Populating GridIDs in Sink Poly...")
            End If
            pGP.Execute("CalculateField_management", pVarArr, trackcancel)

            pVarArr = New VarArray
            pVarArr.Add(polyLayer.FullDataPathFC)
            pVarArr.Add("gridcode")
            If messages IsNot Nothing Then
                messages.AddMessage("Deleting Grid_Code...")
            End If
            pGP.Execute("DeleteField_management", pVarArr, trackcancel)

            ' create index on gridid in SinkPoly
            If messages IsNot Nothing Then
                messages.AddMessage("Building index on GridID in SinkPoly...")
            End If

            pVarArr = New VarArray
            pVarArr.Add(polyLayer.FullDataPathFC)
            pVarArr.Add(gridIDFieldSP.Name)
            pVarArr.Add(gridIDFieldSP.Name & "_Index")
            pVarArr.Add("NON_UNIQUE")
            pVarArr.Add("ASCENDING")

            pGP.Execute("AddIndex_management", pVarArr, trackcancel)

            ' get new field indices
            polyLayer.Fields.UpdateFieldsIndex(pFW)
            gridIDFieldSP = polyLayer.Fields.GetApFieldByTagName("GRIDID")
            Dim gridIDIndexSinkPoly As Long = gridIDFieldSP.index
            Dim drainidFieldSP As ApField = polyLayer.Fields.GetApFieldByTagName("DRAINID")
            Dim drainidIndexSP As Long = drainidFieldSP.index
            Dim isSinkField As ApField = polyLayer.Fields.GetApFieldByTagName("ISSINK")
            Dim isSinkFieldIndex As Long = isSinkField.index
            Dim fillAreaField As ApField = polyLayer.Fields.GetApFieldByTagName("FILLAREA")
            Dim fillAreaIndex As Long = fillAreaField.index
            Dim fillDepthField As ApField = polyLayer.Fields.GetApFieldByTagName("FILLDEPTH")
            Dim fillDepthIndex As Long = fillDepthField.index
            Dim bottomElevField As ApField = polyLayer.Fields.GetApFieldByTagName("BOTTOMELEV")
            Dim bottomElevIndex As Long = bottomElevField.index
            Dim fillElevField As ApField = polyLayer.Fields.GetApFieldByTagName("FILLELEV")
            Dim fillElevIndex As Long = fillElevField.index
            Dim fillVolumeField As ApField = polyLayer.Fields.GetApFieldByTagName("FILLVOLUME")
            Dim fillVolumeIndex As Long = fillVolumeField.index
            Dim drainAreaField As ApField = polyLayer.Fields.GetApFieldByTagName("DRAINAREA")
            Dim areaSqMIndex As Long = drainAreaField.index

            Application.DoEvents()
            GC.Collect()
            GC.WaitForPendingFinalizers()

            'compute isSink geometry attribute
            If messages IsNot Nothing Then
                messages.AddMessage("Computing sink attributes")
            End If


            ' IsSink is set to 0 on every sink polygon.
            pVarArr = New VarArray
            pVarArr.Add(polyLayer.FullDataPathFC)
            pVarArr.Add(isSinkField.Name)
            pVarArr.Add(0)
            pVarArr.Add("PYTHON")
            pGP.Execute("CalculateField_management", pVarArr, trackcancel)

            ' setup join between sinkpoly and sinkDA layers & populate drainID

            If messages IsNot Nothing Then
                messages.AddMessage("Creating table view of Sink Poly ...")
            End If
            pGP.OverwriteOutput = True
            ' Joins need a layer or view, so all calculations below go through a table view named
            ' after the layer plus "_mainview".
            pVarArr = New VarArray
            pVarArr.Add(polyLayer.FullDataPathFC)

            pVarArr.Add(polyLayer.Name & "_mainview")

            pGP.Execute("MakeTableView_management", pVarArr, Nothing)

            If messages IsNot Nothing Then
                messages.AddMessage("Creating join between SinkPoly and SinkDA using GridID/GridID")
            End If
            ' KEEP_ALL keeps sink polygons without a matching drainage area; their joined fields
            ' read as null.
            pVarArr = New VarArray
            pVarArr.Add(polyLayer.Name & "_mainview")
            pVarArr.Add(gridIDFieldSP.Name)
            pVarArr.Add(sinkDALayer.FullDataPathFC)
            pVarArr.Add(gridIDField.Name)
            pVarArr.Add("KEEP_ALL")
            pGP.Execute("AddJoin_Management", pVarArr, trackcancel)

            If messages IsNot Nothing Then
                messages.AddMessage("Populating DrainID field in SinkPoly")
            End If
            ' populate drainID in SinkPoly using the hydroid in sinkDA
            pVarArr = New VarArray
            pVarArr.Add(polyLayer.Name & "_mainview")
            pVarArr.Add(polyLayer.Name & "." & drainidFieldSP.Name)
            pVarArr.Add("!" & sinkDALayer.Name & "." & hydroidField.Name & "!")
            pVarArr.Add("PYTHON")
            pGP.Execute("CalculateField_management", pVarArr, trackcancel)

            If messages IsNot Nothing Then
                messages.AddMessage("Removing Join between SinkPoly and SinkDA")
            End If
            ' Each join is removed, by the joined table's name, before the next is added, so the
            ' view holds one joined table at a time and the qualified names stay unambiguous.
            pVarArr = New VarArray
            pVarArr.Add(polyLayer.Name & "_mainview")
            pVarArr.Add(sinkDALayer.Name)
            pGP.Execute("RemoveJoin_management", pVarArr, Nothing)

            ' setup join between sinkpoly and sinkdepth stats table

            If messages IsNot Nothing Then
                messages.AddMessage("Building index on VALUE field in depth stats table")
            End If

            ' The stats tables are keyed by VALUE, the zone value that equals GridID.
            pVarArr = New VarArray
            pVarArr.Add(sinkDepthTablePath)
            pVarArr.Add("VALUE")
            pVarArr.Add("VALUE_Index")
            pVarArr.Add("NON_UNIQUE")
            pVarArr.Add("ASCENDING")
            pGP.Execute("AddIndex_management", pVarArr, trackcancel)

            If messages IsNot Nothing Then
                messages.AddMessage("Creating join between SinkPoly and depth stats table using GridID/VALUE")
            End If
            pVarArr = New VarArray
            pVarArr.Add(polyLayer.Name & "_mainview")
            pVarArr.Add(gridIDFieldSP.Name)
            pVarArr.Add(sinkDepthTablePath)
            pVarArr.Add("VALUE")
            pVarArr.Add("KEEP_ALL")
            pGP.Execute("AddJoin_Management", pVarArr, trackcancel)

            If messages IsNot Nothing Then
                messages.AddMessage("Populating FillArea field in SinkPoly")
            End If
            ' The expression is built as text with the squared cell size inserted as a number,
            ' e.g. cell size 10 gives "!table.COUNT! * 100", and a COUNT of 25 stores 2500.
            pVarArr = New VarArray
            pVarArr.Add(polyLayer.Name & "_mainview")
            pVarArr.Add(polyLayer.Name & "." & fillAreaField.Name)
            pVarArr.Add("!" & sinkDepthTable & ".COUNT! * " & demCellsizeInSurveyFt ^ 2)
            pVarArr.Add("PYTHON")
            pGP.Execute("CalculateField_management", pVarArr, trackcancel)

            If messages IsNot Nothing Then
                messages.AddMessage("Populating FillDepth field in SinkPoly")
            End If
            ' FillDepth is the deepest flooded cell times zUnitFactor, e.g. a MAX of 3.2 with a
            ' factor of 2 stores 6.4.
            pVarArr = New VarArray
            pVarArr.Add(polyLayer.Name & "_mainview")
            pVarArr.Add(polyLayer.Name & "." & fillDepthField.Name)
            pVarArr.Add("!" & sinkDepthTable & ".MAX! * " & zUnitFactor)
            pVarArr.Add("PYTHON")
            pGP.Execute("CalculateField_management", pVarArr, trackcancel)

            If messages IsNot Nothing Then
                messages.AddMessage("Populating FillVolume field in SinkPoly")
            End If
            ' The cell area and zUnitFactor are multiplied before concatenation, so with cell size
            ' 10 and factor 1 a depth SUM of 40 stores 40 * 100 = 4000.
            pVarArr = New VarArray
            pVarArr.Add(polyLayer.Name & "_mainview")
            pVarArr.Add(polyLayer.Name & "." & fillVolumeField.Name)
            pVarArr.Add("!" & sinkDepthTable & ".SUM! * " & demCellsizeInSurveyFt ^ 2 * zUnitFactor)
            pVarArr.Add("PYTHON")
            pGP.Execute("CalculateField_management", pVarArr, trackcancel)

            If messages IsNot Nothing Then
                messages.AddMessage("Removing Join between SinkPoly and depth stats table")
            End If
            pVarArr = New VarArray
            pVarArr.Add(polyLayer.Name & "_mainview")
            pVarArr.Add(sinkDepthTable)
            pGP.Execute("RemoveJoin_management", pVarArr, Nothing)

            Application.DoEvents()
            GC.Collect()
            GC.WaitForPendingFinalizers()


            ' setup join between sinkpoly and sinkdem stats table to calculate bottom elev
            If messages IsNot Nothing Then
                messages.AddMessage("Building index on VALUE field in dem stats table")
            End If

            ' The same index, join and calculate pattern now runs against the DEM minimum table.
            pVarArr = New VarArray
            pVarArr.Add(sinkDEMTablePath)
            pVarArr.Add("VALUE")
            pVarArr.Add("VALUE_Index")
            pVarArr.Add("NON_UNIQUE")
            pVarArr.Add("ASCENDING")
            pGP.Execute("AddIndex_management", pVarArr, trackcancel)

            If messages IsNot Nothing Then
                messages.AddMessage("Creating join between SinkPoly and dem stats table using GridID/VALUE")
            End If
            pVarArr = New VarArray
            pVarArr.Add(polyLayer.Name & "_mainview")
            pVarArr.Add(gridIDFieldSP.Name)
            pVarArr.Add(sinkDEMTablePath)
            pVarArr.Add("VALUE")
            pVarArr.Add("KEEP_ALL")
            pGP.Execute("AddJoin_Management", pVarArr, trackcancel)

            If messages IsNot Nothing Then
                messages.AddMessage("Populating BottomElev field in SinkPoly")
            End If
            pVarArr = New VarArray
            pVarArr.Add(polyLayer.Name & "_mainview")
            pVarArr.Add(polyLayer.Name & "." & bottomElevField.Name)
            ' BottomElev is the lowest DEM value in the sink's watershed zone times zUnitFactor.
            pVarArr.Add("!" & sinkDEMTable & ".MIN! * " & zUnitFactor)
            pVarArr.Add("PYTHON")
            pGP.Execute("CalculateField_management", pVarArr, trackcancel)

            If messages IsNot Nothing Then
                messages.AddMessage("Populating DrainArea field in SinkPoly")
            End If
            pVarArr = New VarArray
            pVarArr.Add(polyLayer.Name & "_mainview")
            pVarArr.Add(polyLayer.Name & "." & drainAreaField.Name)
            ' DrainArea counts every DEM cell in the watershed zone, not only the flooded ones,
            ' times the cell area.
            pVarArr.Add("!" & sinkDEMTable & ".COUNT! * " & demCellsizeInSurveyFt ^ 2)
            pVarArr.Add("PYTHON")
            pGP.Execute("CalculateField_management", pVarArr, trackcancel)

            If messages IsNot Nothing Then
                messages.AddMessage("Populating FillElev field in SinkPoly")
            End If
            ' FillElev adds two fields already stored on the sink polygon, so it must follow both
            ' the FillDepth and BottomElev steps, e.g. 101 + 4 gives 105.
            pVarArr = New VarArray
            pVarArr.Add(polyLayer.Name & "_mainview")
            pVarArr.Add(polyLayer.Name & "." & fillElevField.Name)
            pVarArr.Add("!" & polyLayer.Name & "." & bottomElevField.Name & "! + !" & polyLayer.Name & "." & fillDepthField.Name & "!")

            pVarArr.Add("PYTHON")
            pGP.Execute("CalculateField_management", pVarArr, trackcancel)

            If messages IsNot Nothing Then
                messages.AddMessage("Removing Join between SinkPoly and dem stats table")
            End If
            pVarArr = New VarArray
            pVarArr.Add(polyLayer.Name & "_mainview")
            pVarArr.Add(sinkDEMTable)
            pGP.Execute("RemoveJoin_management", pVarArr, Nothing)

            If messages IsNot Nothing Then
                messages.AddMessage("Deleting Sink Poly View")
            End If
            ' The view is deleted once all joins are gone.
            pVarArr = New VarArray
            pVarArr.Add(polyLayer.Name & "_mainview")
            pGP.Execute("Delete_management", pVarArr, Nothing)

            Application.DoEvents()
            GC.Collect()
            GC.WaitForPendingFinalizers()

            If debug > 0 Then
                ' The debug copy of the watershed grid is kept as sinkWatershed.
                RasterHelper.MakePermanentGrid(pGeoDs.CreateDefaultRaster, ReturnString, "sinkWatershed", True, exMessage)
            End If
            If messages IsNot Nothing Then
                messages.AddMessage("Sink evaluation successfully completed!")
            End If
            Return "Sink evaluation successfully completed!"
        Catch ex As Exception
            ' Any exception ends the method with its full text as both exMessage and the return
            ' value.
            exMessage = ex.ToString
            Return exMessage
        Finally

            If pFeatureCursor IsNot Nothing Then
                ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
            If pFeatCursor IsNot Nothing Then
                ReleaseComObject(pFeatCursor)
                pFeatCursor = Nothing
            End If
            If pCursor IsNot Nothing Then
                ReleaseComObject(pCursor)
                pCursor = Nothing
            End If

            ' Runs on every exit path, including the early returns.
            If pFDataset IsNot Nothing Then
                If pFDataset.CanDelete Then
                    pFDataset.Delete()
                End If
            End If
            If pFDataset2 IsNot Nothing Then
                If pFDataset2.CanDelete Then
                    pFDataset2.Delete()
                End If
            End If

            ' Temporary files are cleared in general and then those under the AHTemp workspace.
            pApUtils.Try2RemoveTempFiles("", "")

            If pWtmp IsNot Nothing Then
                pApUtils.Try2RemoveTempFiles(pWtmp.PathName, "AHTemp")
            End If

            ' Restores the GeoProcessor's original settings and snap raster, so later tool runs
            ' see the environment as it was before this call.
            If pGP IsNot Nothing Then
                pGP.OverwriteOutput = bOldOverwrite
                pGP.AddOutputsToMap = bOldAddOutputsToMap
                pGP.SetEnvironmentValue("SnapRaster", curSnap)
            End If

        End Try

    End Function

End Class
