' Derives drainage points from a catchment grid and a flow accumulation grid, then links each
' point to the catchment polygon it falls in; two further functions run geoprocessing tools that
' export a geodatabase to XML and transform an XML file with a stylesheet. DrainagePointProcessing
' chains tools through intermediate rasters in a temporary workspace, copies the resulting points
' into the drainage point feature class, then writes catchment IDs in an edit session. It changes
' the geoprocessor's output and environment settings and restores them in Finally. Each function
' returns its error text, also stored in exMessage, and returns Nothing when it runs to the end.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.PRIREFEN.ApFramework
Imports System.IO
Imports System.Runtime.InteropServices

Partial Public Class ArcHydroOp
    ''' <summary>
    ''' Builds one point at the highest flow accumulation cell of each catchment grid zone, stores
    ''' the zone value as GRIDID, assigns HydroIDs, and fills DRAINID from the catchment polygon
    ''' under each point. The layers tagged FlowAccGrid, CatchmentGrid, DrainagePoint and Catchment
    ''' must be present in apLayers. Each step re-reads the start time, so the elapsed time in each
    ''' message covers that step only.
    ''' </summary>
    Public Shared Function DrainagePointProcessing(ByVal apLayers As ApLayers, ByVal debug As Integer, ByRef trackcancel As ITrackCancel, _
                                                    ByRef messages As IGPMessages, ByRef exMessage As String) As String
        Dim apUtils As ApUtilsGen = New ApUtilsGen
        Dim system_start_time As Long = DateTime.Now.Ticks
        Dim gpUtilities3 As IGPUtilities2
        Dim pDs As IDataset
        Dim pFeatCur_update As IFeatureCursor
        Dim numPtsUpdated As Long
        Dim gp As GeoProcessor
        Dim gpCatchment As ApLayer
        Dim gpDrainagePoint As ApLayer
        Dim pFCatchment As IFeatureClass
        Dim pFDrainagePoint As IFeatureClass
        Dim flag As Boolean
        Dim overwriteOutputFlag As Boolean
        Dim origExtent As String
        Dim origSnapRaster As String
        Dim catchmentIDFld As ApField
        Dim indexID As Integer
        Dim drainIDFld As ApField
        Dim indexDrainID As Integer
        Dim tempGDB As String
        Dim gpFlowAcc As ApLayer
        Dim pGeoDsFlowAcc As IGeoDataset
        Dim extentStr As String
        Dim drainGridCodeFld As ApField
        Dim podscWorkspace As IWorkspace
        Dim cleanupTempWS As Boolean
        Dim pDPFeat As IFeature
        Dim catchmentFeat As IFeature
        Dim pSpFilterByAttributes As ISpatialFilter
        Dim pSpatialSelectCatchFeatCur As IFeatureCursor
        Dim params As IVariantArray
        Dim tempFCName As String
        Dim tempFullFCPath As String
        Dim gpCatchGridLayer As ApLayer
        Dim pGeoDsCatchGrid As IGeoDataset
        Try
            gpUtilities3 = New GPUtilitiesClass()
            gp = New GeoProcessor
            ' The caller's AddOutputsToMap and OverwriteOutput values are saved here so the
            ' Finally block can put them back; overwriting is turned on so a rerun can replace the
            ' fixed-name intermediate rasters and the drainage point output.
            flag = gp.AddOutputsToMap
            overwriteOutputFlag = gp.OverwriteOutput
            gp.AddOutputsToMap = False
            gp.OverwriteOutput = True
            origExtent = gp.GetEnvironmentValue("Extent")
            origSnapRaster = gp.GetEnvironmentValue("SnapRaster")
            tempGDB = RasterHelper.GetTempRasterWorkspace("")
            gpFlowAcc = apLayers.GetApLayerByTagName("FlowAccGrid")
            pGeoDsFlowAcc = CType(CType(gpFlowAcc.pLayer, IRasterLayer).Raster, IGeoDataset)
            ' The extent is passed as "XMin YMin XMax YMax" separated by spaces; for a grid from
            ' (0, 0) to (1000, 500) the string is "0 0 1000 500". Together with the snap raster,
            ' this makes every derived raster line up cell for cell with the flow accumulation
            ' grid.
            extentStr = pGeoDsFlowAcc.Extent.XMin & " " & pGeoDsFlowAcc.Extent.YMin & " " & _
                        pGeoDsFlowAcc.Extent.XMax & " " & pGeoDsFlowAcc.Extent.YMax
            gp.SetEnvironmentValue("Extent", extentStr)
            gp.SetEnvironmentValue("SnapRaster", gpFlowAcc.FullDataPathFC)

            gpCatchGridLayer = apLayers.GetApLayerByTagName("CatchmentGrid")
            pGeoDsCatchGrid = CType(CType(gpCatchGridLayer.pLayer, IRasterLayer).Raster, IGeoDataset)

            gpDrainagePoint = apLayers.GetApLayerByTagName("DrainagePoint")
            drainIDFld = gpDrainagePoint.Fields.GetApFieldByTagName("DRAINID")
            drainGridCodeFld = gpDrainagePoint.Fields.GetApFieldByTagName("GRIDID")

            gpCatchment = apLayers.GetApLayerByTagName("Catchment")

            pFCatchment = CType(gpCatchment.pLayer, IFeatureLayer).FeatureClass


            'Update grid index for Catchment. 20131125
            gpCatchment.Fields.UpdateFieldsIndex(CType(pFCatchment, ITable))

            ' Catchment HYDROID values become the DRAINID of the points in step 7.
            catchmentIDFld = gpCatchment.Fields.GetApFieldByTagName("HYDROID")

            system_start_time = DateTime.Now.Ticks()
            'Step 2:
            ' find drainage point grid code values


            params = New VarArrayClass()
            params.Add(gpCatchGridLayer.FullDataPathFC)
            params.Add("NONE")
            ' Builds the attribute table of the catchment grid, whose VALUE field is used as the
            ' zone field by the zonal statistics step below.
            gp.Execute("BuildRasterAttributeTable_management", params, trackcancel)
            If messages IsNot Nothing Then
                messages.AddMessage("BuildRasterAttributeTable for " + gpCatchGridLayer.Name + " completed. " + "(Elapsed Time: " + ApConfigBasic.GetDSMsg(system_start_time, -1, 10000000, "0.0", "s") + ")")
            End If


            system_start_time = DateTime.Now.Ticks
            params = New VarArrayClass()
            params.Add(gpCatchGridLayer.FullDataPathFC)
            params.Add("VALUE")
            params.Add(gpFlowAcc.FullDataPathFC)
            params.Add(tempGDB + "geoStat")
            params.Add("MAXIMUM")
            params.Add("DATA")
            ' For each catchment zone, every cell of geoStat receives the largest flow
            ' accumulation found in that zone; "DATA" makes NoData cells be ignored when taking
            ' the maximum.
            gp.Execute("ZonalStatistics_sa", params, trackcancel)
            If messages IsNot Nothing Then
                messages.AddMessage("ZonalStatistics completed. " + "(Elapsed Time: " + ApConfigBasic.GetDSMsg(system_start_time, -1, 10000000, "0.0", "s") + ")")
            End If

            'step 3
            system_start_time = DateTime.Now.Ticks
            params = New VarArrayClass()
            params.Add(tempGDB + "geoStat")
            params.Add(gpFlowAcc.FullDataPathFC)
            params.Add(tempGDB + "dpgrid")
            ' dpgrid is 1 where a cell's flow accumulation is below its zone maximum and 0 where
            ' it equals it. For example, a zone whose cells hold 3, 12 and 40 has maximum 40,
            ' giving 1, 1, 0.
            gp.Execute("NotEqual_sa", params, trackcancel)

            If messages IsNot Nothing Then
                messages.AddMessage("NotEqual completed. " + "(Elapsed Time: " + ApConfigBasic.GetDSMsg(system_start_time, -1, 10000000, "0.0", "s") + ")")
            End If

            'Build raster attribute table for dpgrid
            Try
                system_start_time = DateTime.Now.Ticks
                params = New VarArrayClass()
                params.Add(tempGDB + "dpgrid")
                params.Add("NONE")
                gp.Execute("BuildRasterAttributeTable_management", params, trackcancel)
            Catch ex As Exception

            End Try

            If messages IsNot Nothing Then
                messages.AddMessage("BuildRasterAttributeTable for temporary grid completed. " + "(Elapsed Time: " + ApConfigBasic.GetDSMsg(system_start_time, -1, 10000000, "0.0", "s") + ")")
            End If

            system_start_time = DateTime.Now.Ticks
            params = New VarArrayClass()
            params.Add(tempGDB + "dpgrid")
            params.Add(gpCatchGridLayer.FullDataPathFC)
            params.Add(tempGDB + "dpsetnullgr")
            ' Where dpgrid is nonzero the output is NoData; elsewhere it takes the catchment grid
            ' value. In the example only the cell holding 40 survives, carrying its zone number,
            ' say 7. If two cells in a zone tie for the maximum, both survive and both become
            ' points.
            gp.Execute("SetNull_sa", params, trackcancel)

            If messages IsNot Nothing Then
                messages.AddMessage("SetNull completed. " + "(Elapsed Time: " + ApConfigBasic.GetDSMsg(system_start_time, -1, 10000000, "0.0", "s") + ")")
            End If

            'Step 4: raster to point
            podscWorkspace = CType(apUtils.Try2OpenOrCreateFileGDB(tempGDB, "AHTemp.gdb", 0, cleanupTempWS, Nothing, True), IWorkspace)
            system_start_time = DateTime.Now.Ticks
            params = New VarArrayClass()
            params.Add(tempGDB + "dpsetnullgr")
            ' Path.GetTempFileName also creates an empty file on disk, which is deleted at once.
            ' Only its base name is used here, to get a unique feature class name.
            Dim tempFilePath As String = Path.GetTempFileName
            tempFCName = Path.GetFileNameWithoutExtension(tempFilePath)
            File.Delete(tempFilePath)
            tempFullFCPath = podscWorkspace.PathName & "\" & tempFCName
            params.Add(tempFullFCPath)
            ' Each remaining cell becomes a point, with the cell value in GRID_CODE and a sequence
            ' number in POINTID.
            gp.Execute("RasterToPoint_conversion", params, trackcancel)
            ' The temporary feature class is opened as a dataset only so that the Finally block
            ' can delete it.
            pDs = CType(gpUtilities3.OpenFeatureClassFromString(tempFullFCPath), IDataset)

            If messages IsNot Nothing Then
                messages.AddMessage("RasterToPoint completed. " + "(Elapsed Time: " + ApConfigBasic.GetDSMsg(system_start_time, -1, 10000000, "0.0", "s") + ")")
            End If

            'Step 5: copy features to drainage point fc
            system_start_time = DateTime.Now.Ticks
            params = New VarArrayClass()
            gp.OverwriteOutput = True
            params.Add(podscWorkspace.PathName & "\" & tempFCName)
            params.Add(gpDrainagePoint.FullDataPathFC)
            ' Replaces the drainage point feature class with the temporary points; the preceding
            ' OverwriteOutput line repeats the setting made at the start.
            gp.Execute("CopyFeatures_management", params, trackcancel)
            If messages IsNot Nothing Then
                messages.AddMessage("CopyFeatures completed. " + "(Elapsed Time: " + ApConfigBasic.GetDSMsg(system_start_time, -1, 10000000, "0.0", "s") + ")")
            End If


            'Step 6 Add fields
            system_start_time = DateTime.Now.Ticks
            params = New VarArrayClass()
            params.Add(gpDrainagePoint.FullDataPathFC)
            params.Add(drainIDFld.Name)
            params.Add("LONG")
            params.Add("")
            params.Add("")
            params.Add("")
            params.Add("")
            params.Add("NULLABLE")
            params.Add("")
            params.Add("")
            ' The DRAINID field is added after the copy because the copied points carry only the
            ' raster-to-point fields. It is nullable, so a point that meets no catchment keeps a
            ' null DRAINID. No cancel tracker is passed to either field addition.
            gp.Execute("AddField_management", params, Nothing)

            params = New VarArrayClass()
            params.Add(gpDrainagePoint.FullDataPathFC)
            params.Add(drainGridCodeFld.Name)
            params.Add("LONG")
            params.Add("")
            params.Add("")
            params.Add("")
            params.Add("")
            params.Add("NULLABLE")
            params.Add("")
            params.Add("")
            gp.Execute("AddField_management", params, Nothing)


            params = New VarArrayClass()
            params.Add(gpDrainagePoint.FullDataPathFC)
            params.Add("")
            ' Runs the Arc Hydro HydroID assignment tool on the drainage point feature class.
            gp.Execute("AssignHydroID_archydro", params, trackcancel)


            'calculate grid id from the grid code of the point raster
            params = New VarArrayClass()
            params.Add(gpDrainagePoint.FullDataPathFC)
            params.Add(drainGridCodeFld.Name)
            params.Add("!GRID_CODE!")
            params.Add("PYTHON")
            ' The Python expression copies each point's GRID_CODE into GRIDID, so the point from
            ' zone 7 gets GRIDID 7.
            gp.Execute("CalculateField_management", params, trackcancel)

            'Delete grid_code field and pointid field
            params = New VarArrayClass()
            params.Add(gpDrainagePoint.FullDataPathFC)
            params.Add("GRID_CODE;POINTID")
            ' Both fields come from the raster-to-point tool and have no use once GRIDID is
            ' filled.
            gp.Execute("DeleteField_management", params, trackcancel)

            ' The feature class is opened again after the tools changed its schema, so FindField
            ' below sees the added DRAINID field.
            pFDrainagePoint = gpUtilities3.OpenFeatureClassFromString(gpDrainagePoint.FullDataPathFC)

            'Step7: for each drainage point find the catchment polygon it intersects
            'and store the catchment id as the drain id

            indexID = pFCatchment.FindField(catchmentIDFld.Name)
            indexDrainID = pFDrainagePoint.FindField(drainIDFld.Name)
            ' The edit session must be set up before the update cursor is opened, and each exit
            ' path calls CleanupEditSession: False after a normal finish, True on cancel or error.
            gpUtilities3.SetupEditSession(CType(pFDrainagePoint, IClass))
            'start editing session

            pFeatCur_update = pFDrainagePoint.Update(Nothing, False)
            pDPFeat = pFeatCur_update.NextFeature()
            Do While (Not pDPFeat Is Nothing)
                ' Cancellation is checked once per point. Returning here still runs the Finally
                ' block, which restores the geoprocessor settings and deletes the temporary
                ' feature class.
                If (Not trackcancel Is Nothing AndAlso Not trackcancel.Continue) Then
                    If (Not messages Is Nothing) Then
                        messages.AddMessage("Operation cancelled by the user!")
                    End If
                    exMessage = "Operation cancelled by the user!"
                    gpUtilities3.CleanupEditSession(True)
                    Return exMessage
                End If


                pSpFilterByAttributes = New SpatialFilterClass
                pSpFilterByAttributes.Geometry = pDPFeat.ShapeCopy
                pSpFilterByAttributes.GeometryField = "SHAPE"
                pSpFilterByAttributes.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                ' The point's own shape is the search geometry; only the first catchment returned
                ' is used, so a point touching two polygons takes the ID of whichever comes first.
                pSpatialSelectCatchFeatCur = pFCatchment.Search(pSpFilterByAttributes, False)

                catchmentFeat = pSpatialSelectCatchFeatCur.NextFeature()

                If Not catchmentFeat Is Nothing Then
                    pDPFeat.Value(indexDrainID) = catchmentFeat.Value(indexID)
                    pFeatCur_update.UpdateFeature(pDPFeat)
                End If

                ' The next feature is fetched before the search cursor and filter are released,
                ' and both are recreated on every pass.
                pDPFeat = pFeatCur_update.NextFeature

                If Not pSpatialSelectCatchFeatCur Is Nothing Then
                    Call Marshal.ReleaseComObject(pSpatialSelectCatchFeatCur)
                    pSpatialSelectCatchFeatCur = Nothing
                End If
                If Not pSpFilterByAttributes Is Nothing Then
                    Call Marshal.ReleaseComObject(pSpFilterByAttributes)
                    pSpFilterByAttributes = Nothing
                End If

                ' The counter includes points with no matching catchment, so a flush happens after
                ' every 5000 points visited; after 12000 points it has fired twice, leaving 2000
                ' for the final flush below.
                numPtsUpdated = numPtsUpdated + 1
                If (numPtsUpdated = 5000) Then
                    pFeatCur_update.Flush()
                    numPtsUpdated = 0
                End If
            Loop

            If messages IsNot Nothing Then
                messages.AddMessage("Populating HydroID, GridID, DrainID completed. " + "(Elapsed Time: " + ApConfigBasic.GetDSMsg(system_start_time, -1, 10000000, "0.0", "s") + ")")
            End If

            If pFeatCur_update IsNot Nothing Then
                pFeatCur_update.Flush()
            End If

            'end updating session
            gpUtilities3.CleanupEditSession(False)
        Catch ex As Exception
            If Not gpUtilities3 Is Nothing Then
                gpUtilities3.CleanupEditSession(True)
            End If
            ' The full exception text, including the stack trace, is returned; partial edits are
            ' handled by CleanupEditSession(True) just above.
            exMessage = ex.ToString
            Return exMessage
        Finally
            If Not gp Is Nothing Then
                gp.AddOutputsToMap = flag
                gp.OverwriteOutput = overwriteOutputFlag
                ' The original Extent and SnapRaster strings read at the start are written back
                ' even when the run failed.
                gp.SetEnvironmentValue("Extent", origExtent)
                gp.SetEnvironmentValue("SnapRaster", origSnapRaster)
            End If

            If Not pFeatCur_update Is Nothing Then
                Call Marshal.ReleaseComObject(pFeatCur_update)
                pFeatCur_update = Nothing
            End If
            If Not pSpatialSelectCatchFeatCur Is Nothing Then
                Call Marshal.ReleaseComObject(pSpatialSelectCatchFeatCur)
                pSpatialSelectCatchFeatCur = Nothing
            End If

            If Not pSpFilterByAttributes Is Nothing Then
                Call Marshal.ReleaseComObject(pSpFilterByAttributes)
                pSpFilterByAttributes = Nothing
            End If
            If Not pDs Is Nothing Then
                ' Deletes the temporary point feature class only if the dataset reports it can be
                ' deleted; the intermediate rasters in the temporary workspace are left in place.
                If pDs.CanDelete() Then
                    pDs.Delete()
                End If
            End If
            If Not podscWorkspace Is Nothing Then
                Call Marshal.ReleaseComObject(podscWorkspace)
                podscWorkspace = Nothing
            End If

            If Not pGeoDsFlowAcc Is Nothing Then
                Call Marshal.ReleaseComObject(pGeoDsFlowAcc)
                pGeoDsFlowAcc = Nothing
            End If

        End Try

    End Function

    ''' <summary>
    ''' Writes the geodatabase described by the control file to targetLocation plus
    ''' outputXMLFileName through the Arc Hydro export tool, deleting any existing output file
    ''' first.
    ''' </summary>
    Public Shared Function ExportGDBToXML(ByRef apProgMgr As ApProgworkMgr, _
                                          ByVal targetLocation As String, _
                                          ByVal outputXMLFileName As String, _
                                          ByVal controlFileFullName As String, _
                                          ByVal configNodeName As String, _
                                          ByVal mapElementName As String, _
                                          ByVal debug As Integer, _
                                          ByRef trackcancel As ITrackCancel, _
                                          ByRef messages As IGPMessages, _
                                          ByRef exMessage As String) As String


        Dim pUID As UIDClass
        Dim pGProcessor As GeoProcessor
        Dim rightChar As String

        Try

            rightChar = Right(targetLocation, 1)
            ' Ensures a trailing backslash, so "C:\out" and "C:\out\" both give the same full
            ' output path.
            If rightChar <> "\" Then targetLocation = targetLocation + "\"

            If File.Exists(targetLocation + outputXMLFileName) = True Then File.Delete(targetLocation + outputXMLFileName)

            If System.IO.File.Exists(controlFileFullName) = False Then
                exMessage = "Control file " & controlFileFullName & " not found!"
                Return exMessage
            End If

            pUID = New UIDClass()
            pUID.Value = "esriGeoprocessingUI.ArcToolboxExtension"
            pGProcessor = New GeoProcessor()

            Dim parameters As IVariantArray = New VarArrayClass()
            parameters.Add("ArcHydro")
            parameters.Add(controlFileFullName)
            parameters.Add(targetLocation & outputXMLFileName)
            Try
                ' A tool failure returns only the exception message, while any other failure is
                ' caught by the outer handler and returns the full exception text.
                pGProcessor.Execute("ExportToXML_archydro", parameters, Nothing)
            Catch ex As Exception
                exMessage = ex.Message
                Return exMessage
            End Try

        Catch ex As Exception
            exMessage = ex.ToString
            Return exMessage
        End Try

    End Function


    ''' <summary>
    ''' Applies the stylesheet to inputXMLFullName through the Arc Hydro transform tool, writing the
    ''' result to outputFullName.
    ''' </summary>
    Public Shared Function TransformXML(ByRef apProgMgr As ApProgworkMgr, _
                                         ByVal inputXMLFullName As String, _
                                         ByVal outputFullName As String, _
                                         ByVal transformXSLTFullName As String, _
                                         ByVal debug As Integer, _
                                         ByRef trackcancel As ITrackCancel, _
                                         ByRef messages As IGPMessages, _
                                         ByRef exMessage As String) As String


        Dim pGProcessor As GeoProcessorClass

        Try

            ' Only the stylesheet is checked before the tool runs; a missing input file surfaces
            ' as an exception from Execute and is returned as text.
            If File.Exists(transformXSLTFullName) = False Then
                exMessage = "XML stylesheet file " & transformXSLTFullName & " not found!"
                Return exMessage
            End If

            pGProcessor = New GeoProcessorClass()

            Dim parameters As IVariantArray = New VarArrayClass()
            parameters.Add(inputXMLFullName)
            parameters.Add(transformXSLTFullName)
            parameters.Add(outputFullName)
            ' The tool is called through the IGeoProcessor interface with no cancel tracker, so
            ' trackcancel and messages are not used.
            CType(pGProcessor, IGeoProcessor).Execute("TransformXML_archydro", parameters, Nothing)


        Catch ex As Exception
            exMessage = ex.ToString
            Return exMessage
        End Try

    End Function


End Class
