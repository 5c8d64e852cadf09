' Builds the raster and vector stream and catchment products of a hydrology workflow by chaining
' Spatial Analyst, data management and Arc Hydro geoprocessing tools. Each tool runs through a new
' GeoProcessor and takes its arguments as a positional VarArray. Every function finds its input
' and output datasets by looking up layers by tag name in the ApLayers collection. The outputs
' chain together: StreamSegmentation writes StreamLink, which DrainageLineProcessing vectorizes
' into DrainageLine, and CatchmentGridDelineation writes CatchmentGrid, which
' CatchmentPolygonProcessing turns into the Catchment polygons, so each producer must run before
' its consumer. Each function saves the geoprocessor settings it changes, restores them in its
' Finally block, and reports a failure as the exception's message text.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst

Partial Public Class ArcHydroOp

    ''' <summary>
    ''' Produces the StreamLink grid, which gives each segment of StreamGrid its own value along
    ''' FlowDirGrid, and keeps cells covered by a sink layer out of it. Errors come back as the
    ''' function result (ex.Message) and not through exMessage, so callers must test the returned
    ''' string.
    ''' </summary>
    Public Shared Function StreamSegmentation(ByRef aplayers As ApLayers, ByVal trackCancel As ITrackCancel, ByVal messages As IGPMessage, ByRef exMessage As String) As String
        Dim gp As IGeoProcessor
        Dim geoSnkWshedGrid, geoSnkLinkGrid, geoFdrGrid As IGeoDataset

        Dim aoTC As Boolean
        Dim overwriteOutput As Boolean
        Dim gpExt, gpExtNew, gpSRaster As String
        Dim pApLayerSnkWshed As ApLayer
        Dim pApLayerSnkLink As ApLayer

        Dim snkWshedGridRaster As IRasterLayer

        Dim strLinkGrid As ApLayer
        Dim strLinkGridOut As String

        Dim pApLayer As ApLayer
        Dim aoRst As IRasterLayer

        Dim pApLayerStream As ApLayer

        Dim arrVars As IVariantArray
        Dim s As String

        Try

            ' create new GP
            gp = New GeoProcessor
            ' The original AddOutputsToMap, OverwriteOutput and Extent values are kept so that the
            ' Finally block can put them back, even when a tool fails.
            aoTC = gp.AddOutputsToMap
            overwriteOutput = gp.OverwriteOutput
            gpExt = gp.GetEnvironmentValue("Extent")

            ' set environment for gp
            gp.AddOutputsToMap = False
            ' Overwriting lets StreamLink_sa, IsNull_sa and Con_sa replace existing outputs,
            ' including the temporary strlinktmp and condGeo rasters.
            gp.OverwriteOutput = True

            pApLayerStream = aplayers.GetApLayerByTagName("StreamGrid")

            ' set extent and snap raster to flow direction grid
            pApLayer = aplayers.GetApLayerByTagName("FlowDirGrid")
            aoRst = pApLayer.pLayer
            geoFdrGrid = aoRst.Raster
            ' The extent string is "XMin YMin XMax YMax", so a grid spanning x 0–1000 and y 0–500
            ' gives "0 0 1000 500". Together with SnapRaster set to the same grid, every output
            ' lines up cell for cell with the flow directions.
            gpExtNew = geoFdrGrid.Extent.XMin & " " & geoFdrGrid.Extent.YMin & " " & geoFdrGrid.Extent.XMax & " " & geoFdrGrid.Extent.YMax
            gp.SetEnvironmentValue("Extent", gpExtNew)
            gpSRaster = gp.GetEnvironmentValue("SnapRaster")
            gp.SetEnvironmentValue("SnapRaster", pApLayer.FullDataPathFC)

            ' check for the sinkWshed layer
            pApLayerSnkWshed = aplayers.GetApLayerByTagName("SinkWatershedGrid")
            ' A missing SinkWatershedGrid layer, or one with no raster layer loaded, leaves
            ' geoSnkWshedGrid as Nothing, and that selects the path without the sink watershed
            ' mask below.
            If Not pApLayerSnkWshed Is Nothing Then
                snkWshedGridRaster = pApLayerSnkWshed.pLayer
                If Not snkWshedGridRaster Is Nothing Then
                    geoSnkWshedGrid = snkWshedGridRaster.Raster
                End If
            End If

            ' check for the sinkLink layer
            pApLayerSnkLink = aplayers.GetApLayerByTagName("SinkLink")
            If Not pApLayerSnkLink Is Nothing Then
                aoRst = pApLayerSnkLink.pLayer
                If Not aoRst Is Nothing Then
                    geoSnkLinkGrid = aoRst.Raster
                End If
            End If

            strLinkGrid = aplayers.GetApLayerByTagName("StreamLink")
            ' StreamLink is written directly only when neither sink raster is present. Otherwise
            ' StreamLink_sa writes a temporary strlinktmp and the masking Con produces the final
            ' grid. The variable s is set only in the Else branch, and only the sink branches,
            ' which run exactly when it was set, use it as a path prefix.
            If geoSnkWshedGrid Is Nothing AndAlso geoSnkLinkGrid Is Nothing Then
                strLinkGridOut = strLinkGrid.FullDataPathFC
            Else
                ' make a temporary layer
                s = RasterHelper.GetTempRasterWorkspace("")
                strLinkGridOut = s & "strlinktmp"
            End If

            arrVars = New VarArray
            arrVars.Add(pApLayerStream.FullDataPathFC) ' StreamGrid (dataset)
            arrVars.Add(pApLayer.FullDataPathFC) ' FlowDirGrid (dataset)
            arrVars.Add(strLinkGridOut) ' StreamLinkGridWithNoData

            ' The positional arguments are the stream raster, the flow direction raster and the
            ' output link raster.
            gp.Execute("StreamLink_sa", arrVars, trackCancel)


            ' Sink Processing: if there's no SinkWshed layer, create the StreamLink grid as is;
            ' if there is a SinkWshed layer, mask out the sink cells so they don't become
            ' part of a stream

            If geoSnkWshedGrid Is Nothing Then
                ' SinkLink serves as the mask only when there is no sink watershed grid, so when
                ' both exist the sink watershed grid takes precedence.
                If Not geoSnkLinkGrid Is Nothing Then
                    arrVars = New VarArray
                    arrVars.Add(pApLayerSnkLink.FullDataPathFC) ' SnkLinkGrid (dataset)
                    arrVars.Add(s & "condGeo") ' output
                    ' IsNull writes 1 where SinkLink is NoData (not a sink) and 0 on sink cells.
                    gp.Execute("IsNull_sa", arrVars, trackCancel)


                    ' 1 in condGeo means not a sink only or NoData in StreamLinkGridWithNoData
                    arrVars = New VarArray
                    arrVars.Add(s & "condGeo") ' condGeo
                    arrVars.Add(strLinkGridOut) ' StreamLinkGridWithNoData
                    arrVars.Add(strLinkGrid.FullDataPathFC) ' StreamLink (output)
                    ' Con with only a true raster keeps the temporary link value where condGeo is
                    ' 1 and writes NoData where it is 0. For example, a sink cell in link 12
                    ' becomes NoData in StreamLink, while a non-sink cell keeps 12.
                    gp.Execute("Con_sa", arrVars, trackCancel)
                End If

            Else
                'make SWG 1 = is a not a sink
                '0 = is a sink
                arrVars = New VarArray
                arrVars.Add(pApLayerSnkWshed.FullDataPathFC) ' SinkWshedGrid
                arrVars.Add(s & "condGeo") ' output
                ' This is the same masking as above, but it removes the whole sink watershed area
                ' and not only the sink link cells.
                gp.Execute("IsNull_sa", arrVars, trackCancel)

                ' 1 in condGeo means not a sink area or NoData in StreamLinkGridWithNoData

                arrVars = New VarArray
                arrVars.Add(s & "condGeo") ' condGeo
                arrVars.Add(strLinkGridOut) ' StreamLinkGridWithNoData
                arrVars.Add(strLinkGrid.FullDataPathFC) ' StreamLink (output)
                gp.Execute("Con_sa", arrVars, trackCancel)

            End If


        Catch ex As Exception
            StreamSegmentation = ex.Message
        Finally
            ' If gp is Nothing, construction failed before any setting was changed, so there is
            ' nothing to restore.
            If Not gp Is Nothing Then
                gp.OverwriteOutput = overwriteOutput
                gp.AddOutputsToMap = aoTC

                gp.SetEnvironmentValue("Extent", gpExt)
                gp.SetEnvironmentValue("SnapRaster", gpSRaster)
            End If
            ' The COM raster objects taken from the layers are released right away instead of
            ' waiting for garbage collection.
            If Not geoFdrGrid Is Nothing Then
                Marshal.ReleaseComObject(geoFdrGrid)
                geoFdrGrid = Nothing
            End If
            If Not geoSnkLinkGrid Is Nothing Then
                Marshal.ReleaseComObject(geoSnkLinkGrid)
                geoSnkLinkGrid = Nothing
            End If
            If Not geoSnkWshedGrid Is Nothing Then
                Marshal.ReleaseComObject(geoSnkWshedGrid)
                geoSnkWshedGrid = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Delineates one catchment zone per link value: the Watershed tool grows each LinkGrid value
    ''' upstream over FlowDirGrid into CatchmentGrid, and then an attribute table is built for the
    ''' result. Failures are written to exMessage.
    ''' </summary>
    Public Shared Function CatchmentGridDelineation(ByRef aplayers As ApLayers, ByVal trackCancel As ITrackCancel, ByVal messages As IGPMessage, ByRef exMessage As String) As String
        Dim gp As IGeoProcessor
        Dim arrVars As IVariantArray
        Dim sAddOutputs, SRaster As String

        Try

            ' create new GP
            gp = New GeoProcessor: sAddOutputs = gp.AddOutputsToMap
            ' don't want outputs added to the display
            gp.AddOutputsToMap = False
            Dim flowDirGrid As ApLayer = aplayers.GetApLayerByTagName("FlowDirGrid")
            Dim linkGrid As ApLayer = aplayers.GetApLayerByTagName("LinkGrid")
            Dim catchGrid As ApLayer = aplayers.GetApLayerByTagName("CatchmentGrid")
            ' The current snap raster is saved so that Finally can restore it after it is pointed
            ' at FlowDirGrid.
            SRaster = gp.GetEnvironmentValue("SnapRaster")

            ' set snap raster
            gp.SetEnvironmentValue("SnapRaster", flowDirGrid.FullDataPathFC)
            arrVars = New VarArray()
            arrVars.Add(flowDirGrid.FullDataPathFC) ' Flow Direction (dataset)
            arrVars.Add(linkGrid.FullDataPathFC) ' LinkGrid input (dataset)
            arrVars.Add(catchGrid.FullDataPathFC) ' output
            ' An empty pour point field makes Watershed use the LinkGrid cell values, so link
            ' cells valued 5 produce a catchment zone valued 5.
            arrVars.Add("")
            gp.Execute("Watershed_sa", arrVars, trackCancel)

            ' build RAT for catchment grid
            arrVars = New VarArray()
            arrVars.Add(catchGrid.FullDataPathFC) ' output
            ' NONE leaves an existing raster attribute table in place instead of overwriting it.
            arrVars.Add("NONE")
            gp.Execute("BuildRasterAttributeTable_management", arrVars, trackCancel)


        Catch ex As Exception
            exMessage = ex.Message

        Finally
            If Not gp Is Nothing Then
                ' restore environment parameters
                gp.AddOutputsToMap = sAddOutputs
                ' restore the snap raster
                gp.SetEnvironmentValue("SnapRaster", SRaster)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Turns CatchmentGrid into the Catchment feature class through a temporary polygon class in
    ''' AHTemp.gdb, then adds and fills HydroID and GridID and indexes both. The result is
    ''' exMessage, which holds whatever the caller or the field helper left in it.
    ''' </summary>
    Public Shared Function CatchmentPolygonProcessing(ByRef aplayers As ApLayers, ByVal trackCancel As ITrackCancel, ByVal messages As IGPMessages, ByRef exMessage As String) As String
        Dim gp As IGeoProcessor
        Dim arrVars As IVariantArray
        Dim s, GDB, O As String
        Dim sAddOutputs As Boolean
        Dim fg As Boolean
        Dim wspace As IWorkspace

        Try
            Dim apUtils As New ApUtilsGen
            Dim GP2 As IGPUtilities2 = New GPUtilitiesClass

            ' create new GP
            gp = New GeoProcessor: sAddOutputs = gp.AddOutputsToMap
            ' don't want outputs added to the display
            gp.AddOutputsToMap = False

            Dim catchGrid As ApLayer = aplayers.GetApLayerByTagName("CatchmentGrid")
            Dim catchment As ApLayer = aplayers.GetApLayerByTagName("Catchment")
            Dim hydroIDField As ApField = catchment.Fields.GetApFieldByTagName("HYDROID")

            ' open or create the temporary file geodatabase
            s = RasterHelper.GetTempRasterWorkspace("")
            ' Opens AHTemp.gdb in the temporary raster workspace, creating it if needed.
            ' DrainageLineProcessing uses the same geodatabase for its intermediate lines.
            wspace = apUtils.Try2OpenOrCreateFileGDB(s, _
                "AHTemp.gdb", 0, _
                fg, Nothing, True)
            ' Check for the existence of the temp polygon output 
            O = System.IO.Path.GetFileNameWithoutExtension(System.IO.Path.GetTempFileName())
            GDB = wspace.PathName + "\" + O
            Dim datasetObject As IDataset = GP2.OpenDatasetFromLocation(GDB)

            ' Delete the temp dataset not deleted from the last run.
            If Not datasetObject Is Nothing Then
                ' Removes an existing dataset of that name, if one is found, so RasterToPolygon
                ' writes to a free name. CanDelete skips the delete when the dataset cannot be
                ' removed.
                If datasetObject.CanDelete() Then datasetObject.Delete()
            End If

            If Not messages Is Nothing Then messages.AddMessage("Converting grid to polygons...")

            ' Convert the catchment grid to polygons, using the Grid Code value as the
            ' code for the features. This is a pretty fast way to create polygons.

            arrVars = New VarArray()
            arrVars.Add(catchGrid.FullDataPathFC)
            arrVars.Add(GDB) ' temp output
            arrVars.Add("NO_SIMPLIFY")
            ' An empty field name converts the cell Value, which lands in the output's gridcode
            ' attribute.
            arrVars.Add("") ' gridcode
            gp.Execute("RasterToPolygon_conversion", arrVars, trackCancel)

            If Not messages Is Nothing Then messages.AddMessage("Dissolving catchments...")
            ' Dissolve the individual cells based on the Grid Code column

            arrVars = New VarArray()
            arrVars.Add(GDB) ' temp output
            arrVars.Add(catchment.FullDataPathFC) ' output
            arrVars.Add("gridcode") ' gridcode
            arrVars.Add("") ' no statistics
            arrVars.Add("MULTI_PART")
            ' Dissolving on gridcode with MULTI_PART merges all polygons of one value into one
            ' feature. For example, three separate pieces valued 7 become a single multipart
            ' feature, so Catchment gets one row per grid value.
            gp.Execute("Dissolve_management", arrVars, trackCancel)

            ' The temporary polygon class is opened again and deleted only after Dissolve has
            ' written Catchment from it.
            datasetObject = GP2.OpenDatasetFromLocation(GDB)

            ' Delete the temp dataset 
            If Not datasetObject Is Nothing Then
                If datasetObject.CanDelete() Then datasetObject.Delete()
            End If

            ' need to fill in HydroID and GridID - GridID can be populated from Grid_Code
            ' also should delete Grid_Code
            Dim gridIDField As ApField = catchment.Fields.GetApFieldByTagName("GRIDID")

            ' add HydroID field using geoprocessor
            If Not GDBHelper.AddFieldGP(catchment, "HYDROID", exMessage) Then Return exMessage
            ' add GridID field using geoprocessor
            If Not GDBHelper.AddFieldGP(catchment, "GRIDID", exMessage) Then Return exMessage


            arrVars = New VarArray()
            arrVars.Add(catchment.FullDataPathFC)
            arrVars.Add("")
            If Not messages Is Nothing Then messages.AddMessage("Assigning HydroIDs...")
            ' HydroIDs are assigned to the Catchment features; the empty second argument is passed
            ' as given.
            gp.Execute("AssignHydroID_archydro", arrVars, trackCancel)

            arrVars = New VarArray()
            arrVars.Add(catchment.FullDataPathFC)
            arrVars.Add(gridIDField.Name)
            arrVars.Add("!gridcode!")
            arrVars.Add("PYTHON")
            If Not messages Is Nothing Then messages.AddMessage("Populating GridIDs...")
            ' Copies each feature's gridcode into GridID with a Python expression. This must run
            ' before DeleteField removes gridcode.
            gp.Execute("CalculateField_management", arrVars, trackCancel)

            arrVars = New VarArray()
            arrVars.Add(catchment.FullDataPathFC)
            arrVars.Add("gridcode") ' gridcode
            If Not messages Is Nothing Then messages.AddMessage("Deleting Grid_Code...")
            gp.Execute("DeleteField_management", arrVars, trackCancel)

            If Not messages Is Nothing Then messages.AddMessage("Building index on HydroID...")
            arrVars = New VarArray()
            arrVars.Add(catchment.FullDataPathFC)
            arrVars.Add(hydroIDField.Name)
            arrVars.Add(hydroIDField.Name + "_Index")
            arrVars.Add("NON_UNIQUE")
            arrVars.Add("ASCENDING")
            ' Adds a non-unique ascending index named after the field, for example HydroID_Index.
            gp.Execute("AddIndex_management", arrVars, trackCancel)

            If Not messages Is Nothing Then messages.AddMessage("Building index on GridID...")
            arrVars = New VarArray()
            arrVars.Add(catchment.FullDataPathFC)
            arrVars.Add(gridIDField.Name)
            arrVars.Add(gridIDField.Name + "_Index")
            arrVars.Add("NON_UNIQUE")
            arrVars.Add("ASCENDING")
            gp.Execute("AddIndex_management", arrVars, trackCancel)

        Catch ex As Exception
            exMessage = ex.Message
            ' The jump to the label after the Try still runs Finally, and then the function result
            ' is set from exMessage.
            GoTo Catch_Exception_Finally
        Finally
            If Not gp Is Nothing Then
                ' restore environment parameters
                gp.AddOutputsToMap = sAddOutputs
            End If
            If Not wspace Is Nothing Then
                Marshal.ReleaseComObject(wspace)
                wspace = Nothing
            End If
            ' Forcing a collection and waiting for finalizers lets COM wrappers that were not
            ' released explicitly, such as GP2 and datasetObject, be finalized before the function
            ' returns.
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try

Catch_Exception_Finally:
        ' Both the success path and the failure path end here, so the result is always the current
        ' exMessage.
        CatchmentPolygonProcessing = exMessage

        Exit Function
    End Function

#Region "FeatureToLine"
    ''' <summary>
    ''' Processes the DrainageLine layer
    ''' </summary>
    ''' <param name="aplayers">apLayers class contains the layers</param>
    ''' <param name="trackcancel">track cancel</param>
    ''' <param name="messages">Geoprocessor messages</param>
    ''' <param name="exMessage">Exception message</param>
    ''' <returns>The exception message, empty if successful</returns>
    ''' <remarks>Converts the StreamLink grid to line features along the flow direction grid,
    ''' copies them to the DrainageLine layer and populates HydroID, GridID and NextDownID</remarks>
    Public Shared Function DrainageLineProcessing(ByRef aplayers As ApLayers,
        ByRef trackcancel As ITrackCancel, ByVal messages As IGPMessages,
        ByRef exMessage As String) As String

        Dim arrVars As IVariantArray
        Dim sAddOutputs As Boolean
        Dim extent, snapRaster As String

        Dim gp2 As IGPUtilities2
        Dim gp As IGeoProcessor
        ' tickBigEnd holds a start time in ticks. It is reset before each timed stage, so each
        ' message reports only that stage's duration.
        Dim tickBigEnd As Long = DateTime.Now.Ticks
        Dim outFolder As String
        Dim gpExt As String

        Dim pApLayerStreamLink As ApLayer
        Dim bTemp As Boolean
        Dim strFD As String
        Dim aoRst As IRasterLayer
        Dim geoFdrGrid As IGeoDataset

        Dim pApLayerTemp As ApLayer
        Dim pApLayerStreams As ApLayer

        Dim tmpName As String

        Dim filterCon As IQueryFilter
        Dim fcStreamToFeature As IFeatureClass

        Try
            gp2 = New GPUtilities
            gp = New GeoProcessor
            sAddOutputs = gp.AddOutputsToMap
            gp.AddOutputsToMap = False

            ' set environment for gp
            extent = gp.GetEnvironmentValue("Extent")
            ' The extent and snap raster are saved before being set to FlowDirGrid so that Finally
            ' can restore them.
            snapRaster = gp.GetEnvironmentValue("SnapRaster")
            ' temporary workspace
            outFolder = RasterHelper.GetTempRasterWorkspace("")
            ' set extent and snap raster to flow direction grid
            ' this assumes that hydrography follows the DEM which sometimes is not the case
            pApLayerTemp = aplayers.GetApLayerByTagName("FlowDirGrid")
            aoRst = pApLayerTemp.pLayer
            geoFdrGrid = aoRst.Raster
            gpExt = geoFdrGrid.Extent.XMin & " " & geoFdrGrid.Extent.YMin & " " & geoFdrGrid.Extent.XMax & " " & geoFdrGrid.Extent.YMax
            gp.SetEnvironmentValue("Extent", gpExt)
            gp.SetEnvironmentValue("SnapRaster", pApLayerTemp.FullDataPathFC)
            ' get the stream dataset
            pApLayerStreamLink = aplayers.GetApLayerByTagName("StreamLink")

            pApLayerStreams = aplayers.GetApLayerByTagName("DrainageLine")
            strFD = pApLayerTemp.FullDataPathFC
            filterCon = New QueryFilter
            ' Valid flow direction cells hold one of the eight single-direction codes. Counting
            ' attribute table rows with any other value detects cells, such as sinks, that have
            ' none of these codes.
            filterCon.WhereClause = "VALUE not in (1,2,4,8,16,32,64,128)"
            ' The cast requires FlowDirGrid's raster to support IRaster2 and to have an attribute
            ' table.
            If CType(aoRst.Raster, IRaster2).AttributeTable.RowCount(filterCon) > 0 Then
                If Not messages Is Nothing Then messages.AddMessage("Replacing flow direction in sinks with 0...")
                tmpName = System.IO.Path.GetFileNameWithoutExtension(System.IO.Path.GetTempFileName())
                arrVars = New VarArray
                arrVars.Add(pApLayerTemp.FullDataPathFC)
                arrVars.Add(pApLayerTemp.FullDataPathFC)
                arrVars.Add(outFolder + tmpName)
                arrVars.Add("0")
                arrVars.Add("VALUE IN (1,2,4,8,16,32,64,128)")
                ' Con with the where clause keeps the valid codes and writes 0 elsewhere, so 16
                ' stays 16 while 3 becomes 0. The result, written to a temporary raster, replaces
                ' FlowDirGrid as the direction input, and the source grid is left unchanged.
                gp.Execute("Con_sa", arrVars, trackcancel)
                strFD = outFolder + tmpName
            End If

            Dim appUtil As New ApUtilsGen
            Dim outWS As IWorkspace  ' FileGDBWorkspaceFactory
            Dim outFCStreamToFeatureNoAtt As String

            ' A temporary file name without its extension names the intermediate line class in
            ' AHTemp.gdb.
            outFCStreamToFeatureNoAtt = System.IO.Path.GetFileNameWithoutExtension(System.IO.Path.GetTempFileName())

            outWS = appUtil.Try2OpenOrCreateFileGDB(outFolder, _
                                                    "AHTemp.gdb", 0, _
                                                    bTemp, Nothing, True)

            ' convert the streams in raster to features
            tickBigEnd = DateTime.Now.Ticks
            arrVars = New VarArray
            arrVars.Add(pApLayerStreamLink.FullDataPathFC) '  stream link raster
            arrVars.Add(strFD) ' flow direction
            arrVars.Add(outWS.PathName + "\" + outFCStreamToFeatureNoAtt) ' out
            arrVars.Add("NO_SIMPLIFY") ' no simplification
            ' StreamToFeature traces the StreamLink cells along the chosen flow directions into
            ' line features and keeps the traced vertices unsimplified.
            gp.Execute("StreamToFeature_sa", arrVars, trackcancel)
            ' A divisor of 10000000 ticks equals one second, which matches the "s" unit passed for
            ' the elapsed time.
            If Not messages Is Nothing Then messages.AddMessage("StreamToFeature completed. (Elapsed Time: " + _
                                                                ApConfigBasic.GetDSMsg(tickBigEnd, -1, 10000000, "0.0", "s") + ")")

            geoFdrGrid = Nothing

            ' copy/append feature to DrainageLine (should be empty)
            tickBigEnd = DateTime.Now.Ticks
            arrVars = New VarArray
            arrVars.Add(outWS.PathName + "\" + outFCStreamToFeatureNoAtt)
            arrVars.Add(pApLayerStreams.FullDataPathFC)
            ' The traced lines are copied into the DrainageLine dataset path, and that class is
            ' then opened so the cleanup step can work on it.
            gp.Execute("CopyFeatures_management", arrVars, trackcancel)
            fcStreamToFeature = gp2.OpenDatasetFromLocation(pApLayerStreams.FullDataPathFC)

            If Not messages Is Nothing Then messages.AddMessage("CopyFeatures completed. (Elapsed Time: " + _
                                                                ApConfigBasic.GetDSMsg(tickBigEnd, -1, 10000000, "0.0", "s") + ")")

            ' The cleanup works on the GRID_CODE field. A non-empty exMessage afterwards stops
            ' processing here, so exMessage must be empty on entry.
            CleanUpStreamFeatures(fcStreamToFeature, "GRID_CODE", trackcancel, messages, exMessage)
            If Not exMessage = "" Then Return exMessage

            If Not fcStreamToFeature Is Nothing Then
                Marshal.ReleaseComObject(fcStreamToFeature)
                fcStreamToFeature = Nothing
            End If

            ' populate hydroid, gridid
            tickBigEnd = DateTime.Now.Ticks
            ' The field definitions are looked up by tag so that their names can be used for
            ' GridID and the indexes once the fields have been added.
            Dim hydroIDField As ApField = pApLayerStreams.Fields.GetApFieldByTagName("HYDROID")
            Dim gridIDField As ApField = pApLayerStreams.Fields.GetApFieldByTagName("GRIDID")

            ' add HydroID field using geoprocessor
            If Not GDBHelper.AddFieldGP(pApLayerStreams, "HYDROID", exMessage) Then Return exMessage
            ' add GridID field using geoprocessor
            If Not GDBHelper.AddFieldGP(pApLayerStreams, "GRIDID", exMessage) Then Return exMessage

            arrVars = New VarArray()
            arrVars.Add(pApLayerStreams.FullDataPathFC)
            arrVars.Add("")
            ' The order matters: HydroIDs are assigned first, GridID is then copied from
            ' GRID_CODE, and only after that is GRID_CODE deleted.
            gp.Execute("AssignHydroID_archydro", arrVars, trackcancel)

            arrVars = New VarArray()
            arrVars.Add(pApLayerStreams.FullDataPathFC)
            arrVars.Add(gridIDField.Name)
            arrVars.Add("!GRID_CODE!") ' gridcode
            arrVars.Add("PYTHON")
            gp.Execute("CalculateField_management", arrVars, trackcancel)

            arrVars = New VarArray()
            arrVars.Add(pApLayerStreams.FullDataPathFC)
            arrVars.Add("GRID_CODE") ' gridcode
            gp.Execute("DeleteField_management", arrVars, trackcancel)

            tickBigEnd = DateTime.Now.Ticks
            arrVars = New VarArray()
            arrVars.Add(pApLayerStreams.FullDataPathFC)
            arrVars.Add(hydroIDField.Name)
            arrVars.Add(hydroIDField.Name + "_Index")
            arrVars.Add("NON_UNIQUE")
            arrVars.Add("ASCENDING")
            ' Both fields get non-unique ascending indexes named after them, for example
            ' GridID_Index.
            gp.Execute("AddIndex_management", arrVars, trackcancel)

            tickBigEnd = DateTime.Now.Ticks
            arrVars = New VarArray()
            arrVars.Add(pApLayerStreams.FullDataPathFC)
            arrVars.Add(gridIDField.Name)
            arrVars.Add(gridIDField.Name + "_Index")
            arrVars.Add("NON_UNIQUE")
            arrVars.Add("ASCENDING")
            gp.Execute("AddIndex_management", arrVars, trackcancel)

            If Not messages Is Nothing Then messages.AddMessage("Populating HydroID and GridID completed. (Elapsed Time: " + _
                                                                ApConfigBasic.GetDSMsg(tickBigEnd, -1, 10000000, "0.0", "s") + ")")

            ' find next downstream
            tickBigEnd = DateTime.Now.Ticks
            arrVars = New VarArray()
            arrVars.Add(pApLayerStreams.FullDataPathFC)
            ' Runs last, after HydroID and GridID are filled and indexed, to populate NextDownID
            ' on each DrainageLine feature.
            gp.Execute("FindNextDownstreamLine_archydro", arrVars, trackcancel)
            If Not messages Is Nothing Then messages.AddMessage("Populating NextDownID completed. (Elapsed Time: " + _
                                                                ApConfigBasic.GetDSMsg(tickBigEnd, -1, 10000000, "0.0", "s") + ")")

            ' The success path jumps past the Catch. Finally still restores the settings and
            ' releases the COM objects.
            GoTo Catch_Exception_Finally

        Catch ex As Exception
            exMessage = ex.Message
            GoTo Catch_Exception_Finally

        Finally
            If Not gp Is Nothing Then
                ' restore environment parameters
                gp.AddOutputsToMap = sAddOutputs
                gp.SetEnvironmentValue("Extent", extent)
                gp.SetEnvironmentValue("SnapRaster", snapRaster)
            End If

            If Not fcStreamToFeature Is Nothing Then
                Marshal.ReleaseComObject(fcStreamToFeature)
                fcStreamToFeature = Nothing
            End If
            If Not filterCon Is Nothing Then
                Marshal.ReleaseComObject(filterCon)
                filterCon = Nothing
            End If
            ' Dropping the reference again covers a failure that happens before the earlier reset.
            geoFdrGrid = Nothing
        End Try

' Both paths return exMessage, which stays empty on success when the caller passed it in empty.
Catch_Exception_Finally:
            DrainageLineProcessing = exMessage
        End Function
#End Region
    End Class
