' Builds hydrology layers by chaining Spatial Analyst and data management geoprocessing tools,
' each method on its own GeoProcessor. FillSinks fills depressions in the DEM layer to produce the
' HydroDEM layer. It fills the whole raster, or, when a deranged polygon layer is present, it
' masks the cells under those polygons before filling, working through temporary rasters in the
' raster temp workspace. PopulateDrainAreaforDrainageLine gives each catchment a drainage area:
' its own area, plus that of the adjoint catchment sharing its GridID. It then copies that value
' to the drainage line whose DrainID matches the catchment HydroID. Both methods find their layers
' by tag name through ApLayers and report failures through the ByRef exMessage.
Imports System.Runtime.InteropServices
Imports System.IO

Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Display

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports SDF2XML

Partial Public Class ArcHydroOp

    ''' <summary>
    ''' Fill sinks 
    ''' </summary>
    ''' <param name="aplayers">ApLayers object</param>
    ''' <param name="useIsSink">if using USINK in shapefiles or not</param>
    ''' <param name="fillAll">If True, all sinks are filled regardless of depth</param>
    ''' <param name="fillLimit">The maximum depth to fill</param>
    ''' <param name="trackCancel">Cancel tool</param>
    ''' <param name="messages">Geoprocessing messages</param>
    ''' <param name="exMessage">output error message</param>
    ''' <returns>Output error message. If there are no exceptions, the output error message is "".</returns>
    Public Overloads Shared Function FillSinks(ByRef aplayers As ApLayers, ByVal useIsSink As Boolean, _
       ByVal fillAll As Boolean, ByVal fillLimit As Double, ByVal trackCancel As ITrackCancel, ByVal messages As IGPMessages, ByRef exMessage As String) As String

        ' Declared outside the Try so the Finally block can restore the geoprocessor settings
        ' saved in the variables below, even when a tool fails.
        Dim gp As GeoProcessor = Nothing
        Dim AddOutputsToMap_orig As Boolean
        Dim OverwriteOutput_orig As Boolean
        ' Only the sink-polygon branch gives backupExtent a value, and the Finally block restores
        ' Extent and SnapRaster only when it is non-empty.
        Dim backupExtent As String
        Dim backupExtentOld As String
        Dim snapRasterOld As String

        Try
            Dim GPUtils As IGPUtilities2 = New GPUtilitiesClass
            Dim apGeoUtils As New ApUtilsGen

            Dim apDEM As ApLayer = aplayers.GetApLayerByTagName("DEM")
            Dim igd As IGeoDataset = CType(CType(apDEM.pLayer, IRasterLayer).Raster, IGeoDataset)

            ' For an integer DEM, every fill result goes to the temporary raster hydroDEMGeo, and
            ' Int_sa at the end writes the integer HydroDEM from it.
            Dim bIsInt As Boolean = False
            If CType(igd, IRasterProps).IsInteger Then
                bIsInt = True
            End If

            Dim apHydroDEM As ApLayer = aplayers.GetApLayerByTagName("HydroDEM")
            Dim bUseDeranged As Boolean = False
            Dim apDerangedPoly As ApLayer = aplayers.GetApLayerByTagName("DerangedPoly")
            Dim ipFCderangedPolys As IFeatureClass
            Dim ipDerangedPolysFL As IFeatureLayer
            ' The polygon-masked fill is used only when the DerangedPoly tag, its layer and its
            ' feature class all resolve; otherwise the whole DEM is filled.
            If Not apDerangedPoly Is Nothing Then
                ipDerangedPolysFL = apDerangedPoly.pLayer
                If Not ipDerangedPolysFL Is Nothing Then
                    ipFCderangedPolys = ipDerangedPolysFL.FeatureClass
                    If Not ipFCderangedPolys Is Nothing Then
                        bUseDeranged = True
                    End If
                End If
            End If

            ' Temporary rasters are named by appending a name directly to this workspace path.
            Dim strWorkspace As String = RasterHelper.GetTempRasterWorkspace("")
            gp = New GeoProcessor
            'get environment settings
            AddOutputsToMap_orig = gp.AddOutputsToMap
            ' These are captured before being overridden below, so the Finally block can put them
            ' back on the geoprocessor.
            OverwriteOutput_orig = gp.OverwriteOutput

            'All layers should be added from Python codes directly.
            gp.AddOutputsToMap = False

            'Set environment settings
            gp.OverwriteOutput = True

            Dim pArr As IVariantArray

            If Not bUseDeranged Then
                pArr = New VarArray
                pArr.Add(apDEM.FullDataPathFC)

                If bIsInt Then
                    pArr.Add(strWorkspace + "hydroDEMGeo")
                Else
                    pArr.Add(apHydroDEM.FullDataPathFC)
                End If

                ' An empty z-limit makes Fill fill every sink regardless of depth; otherwise
                ' fillLimit is the largest depth filled.
                If fillAll Then
                    pArr.Add("")
                Else
                    pArr.Add(fillLimit)
                End If

                gp.Execute("Fill_sa", pArr, trackCancel)
            Else
                Dim whereExpression As String = ""
                If useIsSink Then
                    ' The ISSINK filter is applied only when the field exists. With useIsSink set
                    ' but no such field, the expression stays empty and every polygon is used.
                    If Not ipFCderangedPolys.FindField("ISSINK") = -1 Then
                        whereExpression = "ISSINK = 1"
                    End If
                End If

                pArr = New VarArray
                pArr.Add(ipDerangedPolysFL)
                pArr.Add(apDerangedPoly.Name & "_issink")
                pArr.Add(whereExpression)

                gp.Execute("MakeFeatureLayer_management", pArr, trackCancel)

                pArr = New VarArray
                pArr.Add(apDerangedPoly.Name & "_issink")

                ' Counts the polygons left after the filter. A non-numeric or zero count falls
                ' through to the plain whole-DEM fill below.
                s = gp.Execute("GetCount_management", pArr, trackCancel).GetOutput(0).GetAsText()
                If IsNumeric(s) AndAlso CInt(s) > 0 Then '' in case there is no sink to operation
                    '' Create a temporary table to fill sinks
                    Dim strSinks As String = "tmpsink"
                    Dim meanCellSize As Double = RasterHelper.GetMeanCellSize(igd, exMessage)
                    'enlarge the extent, otherwise, there will be some grids having null values
                    If Not igd Is Nothing Then
                        ' Extent string in the form "xmin ymin xmax ymax", taken from the DEM, so
                        ' the tools below cover the DEM's full area.
                        backupExtent = CStr(igd.Extent.XMin) + " " + CStr(igd.Extent.YMin) + " " + CStr(igd.Extent.XMax) + " " + CStr(igd.Extent.YMax)
                        backupExtentOld = CStr(gp.GetEnvironmentValue("Extent"))
                        gp.SetEnvironmentValue("Extent", backupExtent)
                    End If

                    snapRasterOld = CStr(gp.GetEnvironmentValue("SnapRaster"))
                    ' Snapping to the DEM aligns the sink raster cells with DEM cells, which the
                    ' cell-by-cell IsNull, SetNull and Con steps rely on.
                    gp.SetEnvironmentValue("SnapRaster", apDEM.FullDataPathFC)
                    pArr = New VarArray
                    pArr.Add(apDerangedPoly.Name & "_issink")
                    ' The OID field is the value field, so each cell inside a polygon gets that
                    ' polygon's ObjectID, and cells outside every polygon are NoData. The cell
                    ' size is the DEM's mean cell size.
                    pArr.Add(ipFCderangedPolys.OIDFieldName)
                    pArr.Add(strWorkspace + strSinks)
                    pArr.Add("CELL_CENTER")
                    pArr.Add("NONE")
                    pArr.Add(meanCellSize)

                    gp.Execute("PolygonToRaster_conversion", pArr, trackCancel)

                    pArr = New VarArray
                    pArr.Add(apDerangedPoly.Name & "_issink")
                    ' Removes the temporary feature layer once it has been rasterized, freeing its
                    ' name for the next run.
                    gp.Execute("Delete_management", pArr, trackCancel)

                    'Remove null values
                    'Remove mask values
                    '(1) null values
                    pArr = New VarArray
                    pArr.Add(strWorkspace + strSinks)
                    pArr.Add(strWorkspace + "nullSinkGeo")
                    ' Gives 1 where no sink polygon covers the cell and 0 inside sink polygons.
                    gp.Execute("IsNull_sa", pArr, trackCancel)

                    pArr = New VarArray
                    pArr.Add(strWorkspace + "nullSinkGeo")
                    pArr.Add(strWorkspace + "notnullSink")

                    ' Inverts the IsNull result, so cells inside sink polygons become 1.
                    gp.Execute("BooleanNot_sa", pArr, trackCancel)

                    pArr = New VarArray
                    pArr.Add(strWorkspace + "notnullSink")
                    pArr.Add(apDEM.FullDataPathFC)
                    pArr.Add(strWorkspace + "MaskGeo")

                    ' With notnullSink as the condition and the DEM as the false value, cells
                    ' inside sink polygons become NoData and all others keep their DEM elevation.
                    ' For example, an outside cell at 105.2 stays 105.2, while an inside cell
                    ' becomes NoData.
                    gp.Execute("SetNull_sa", pArr, trackCancel)

                    Try
                        pArr = New VarArray
                        pArr.Add(strWorkspace + "MaskGeo")
                        pArr.Add(strWorkspace + "fillGeo")

                        If fillAll Then
                            pArr.Add("")
                        Else
                            pArr.Add(fillLimit)
                        End If

                        ' Fills the masked DEM, so cells under sink polygons take no part in the
                        ' surface being filled.
                        gp.Execute("Fill_sa", pArr, trackCancel)
                    Catch ex1 As Exception
                        Throw
                    End Try

                    pArr = New VarArray
                    pArr.Add(strWorkspace + "nullSinkGeo")
                    pArr.Add(strWorkspace + "fillGeo")
                    If bIsInt Then
                        pArr.Add(strWorkspace + "hydroDEMGeo")
                    Else
                        pArr.Add(apHydroDEM.FullDataPathFC)
                    End If
                    pArr.Add(apDEM.FullDataPathFC)

                    ' Con takes the filled value where nullSinkGeo is 1 (outside the polygons) and
                    ' the original DEM elsewhere. An outside cell at 98 filled to 100 becomes 100,
                    ' while a cell inside a sink polygon at 90 stays 90.
                    gp.Execute("Con_sa", pArr, trackCancel)
                Else
                    If Not messages Is Nothing Then
                        ' The warning is raised only when ISSINK filtering was requested. Either
                        ' way, the whole DEM is then filled exactly as in the branch without
                        ' deranged polygons.
                        If useIsSink Then messages.AddWarning("There are no sink polygons having IsSink=1. All sinks will be filled.")
                    End If

                    pArr = New VarArray
                    pArr.Add(apDEM.FullDataPathFC)

                    If bIsInt Then
                        pArr.Add(strWorkspace + "hydroDEMGeo")
                    Else
                        pArr.Add(apHydroDEM.FullDataPathFC)
                    End If

                    If fillAll Then
                        pArr.Add("")
                    Else
                        pArr.Add(fillLimit)
                    End If

                    gp.Execute("Fill_sa", pArr, trackCancel)

                End If

            End If

            ' Both branches wrote to hydroDEMGeo when bIsInt is set, so this single conversion
            ' covers them. Int truncates decimals, for example 100.7 becomes 100.
            If bIsInt Then
                pArr = New VarArray
                pArr.Add(strWorkspace + "hydroDEMGeo")
                pArr.Add(apHydroDEM.FullDataPathFC)

                gp.Execute("Int_sa", pArr, trackCancel)
            End If

        Catch ex As Exception
            ' Keeps the full exception text, including the stack trace, in exMessage and also
            ' returns it.
            exMessage = ex.ToString()
            Return exMessage
        Finally
            If Not gp Is Nothing Then
                'Set the geoprocessor  state to preserve the added datasets  after the script completes. 
                gp.AddOutputsToMap = AddOutputsToMap_orig
                gp.OverwriteOutput = OverwriteOutput_orig
                ' Restores Extent and SnapRaster only when the sink branch changed them.
                If backupExtent <> "" Then
                    gp.SetEnvironmentValue("Extent", backupExtentOld)
                    gp.SetEnvironmentValue("SnapRaster", snapRasterOld)

                End If
            End If

        End Try
        ' On success, returns exMessage as it stands, which is the caller's value unless
        ' GetMeanCellSize changed it.
        Return exMessage
    End Function

    ''' <summary>
    ''' Returns 0 on success, on cancellation, and when a join reports an error (with exMessage then
    ''' holding the geoprocessing messages). Returns 20003 when an exception escapes, with exMessage
    ''' holding its message.
    ''' </summary>
    Public Shared Function PopulateDrainAreaforDrainageLine(ByVal apLayers As ApLayers, ByVal trackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal messages As ESRI.ArcGIS.Geodatabase.IGPMessage, ByRef exMessage As String) As Long

        Dim gp As New GeoProcessor

        Try
            Dim apGeoUtils As New ApUtilsGen
            ' Supplies a tracker so the Continue checks below can run when the caller passed
            ' Nothing.
            If trackCancel Is Nothing Then trackCancel = New CancelTrackerClass

            Dim pApLayerDrainageLine As ApLayer
            Dim pIFeatureClassDrainageLine As IFeatureClass
            Dim pApFieldDrainID, pApFieldDrainArea As ApField
            pApLayerDrainageLine = apLayers.GetApLayerByTagName("DrainageLine")
            pIFeatureClassDrainageLine = CType(pApLayerDrainageLine.pLayer, IFeatureLayer).FeatureClass
            ' Refreshes the ApField indexes against the feature class before the DRAINID and
            ' DRAINAREA fields are looked up.
            pApLayerDrainageLine.Fields.UpdateFieldsIndex(pIFeatureClassDrainageLine)
            pApFieldDrainID = pApLayerDrainageLine.Fields.GetApFieldByTagName("DRAINID")
            pApFieldDrainArea = pApLayerDrainageLine.Fields.GetApFieldByTagName("DRAINAREA")

            Dim pApLayerCatchment As ApLayer
            Dim pIFeatureClassCatchment As IFeatureClass
            Dim pApFieldHydroID, pApFieldGridID, pApFieldDrainAreaCat As ApField
            Dim strApFieldHydroID As String
            pApLayerCatchment = apLayers.GetApLayerByTagName("Catchment")
            pIFeatureClassCatchment = CType(pApLayerCatchment.pLayer, IFeatureLayer).FeatureClass
            pApFieldHydroID = pApLayerCatchment.Fields.GetApFieldByTagName("HYDROID")
            strApFieldHydroID = pApFieldHydroID.Name
            pApFieldGridID = pApLayerCatchment.Fields.GetApFieldByTagName("GRIDID")
            pApFieldDrainAreaCat = pApLayerCatchment.Fields.GetApFieldByTagName("DRAINAREA")

            Dim pApLayerAdjCat As ApLayer
            Dim pIFeatureClassAdjCat As IFeatureClass
            Dim pApFieldGridIDAdjCat As ApField
            Dim strApFieldGridIDAdjCat As String
            pApLayerAdjCat = apLayers.GetApLayerByTagName("AdjointCatchment")
            pIFeatureClassAdjCat = CType(pApLayerAdjCat.pLayer, IFeatureLayer).FeatureClass
            pApFieldGridIDAdjCat = pApLayerAdjCat.Fields.GetApFieldByTagName("GRIDID")
            strApFieldGridIDAdjCat = pApFieldGridIDAdjCat.Name

            gp.AddOutputsToMap = False

            Dim pVarArr2 As IVariantArray

            'Operation 1. Add attribute indexes
            Try
                ' An index is added only when there is neither an index named after the field nor
                ' one named field_Index. Any failure is swallowed and processing goes on.
                If Not apGeoUtils.FieldIndexExists(pIFeatureClassCatchment, strApFieldHydroID) And Not apGeoUtils.FieldIndexExists(pIFeatureClassCatchment, strApFieldHydroID & "_Index") Then
                    pVarArr2 = New VarArray
                    pVarArr2.Add(pApLayerCatchment.FullDataPathFC)
                    pVarArr2.Add(strApFieldHydroID)
                    pVarArr2.Add(strApFieldHydroID & "_Index")
                    pVarArr2.Add("NON_UNIQUE")
                    pVarArr2.Add("ASCENDING")

                    gp.Execute("AddIndex_management", pVarArr2, trackCancel)
                End If
            Catch ex1 As Exception
                'Just ignore the error
            End Try
            ' Cancellation is checked between index steps and returns 0, the same value as
            ' success.
            If Not trackCancel.Continue Then Return 0
            Try
                If Not apGeoUtils.FieldIndexExists(pIFeatureClassCatchment, pApFieldGridID.Name) And Not apGeoUtils.FieldIndexExists(pIFeatureClassCatchment, pApFieldGridID.Name & "_Index") Then
                    pVarArr2 = New VarArray
                    pVarArr2.Add(pApLayerCatchment.FullDataPathFC)
                    pVarArr2.Add(pApFieldGridID.Name)
                    pVarArr2.Add(pApFieldGridID.Name & "_Index")
                    pVarArr2.Add("NON_UNIQUE")
                    pVarArr2.Add("ASCENDING")

                    gp.Execute("AddIndex_management", pVarArr2, trackCancel)
                End If
            Catch ex1 As Exception
                'Just ignore the error
            End Try
            If Not trackCancel.Continue Then Return 0
            Try
                If Not apGeoUtils.FieldIndexExists(pIFeatureClassAdjCat, strApFieldGridIDAdjCat) And Not apGeoUtils.FieldIndexExists(pIFeatureClassAdjCat, strApFieldGridIDAdjCat & "_Index") Then
                    pVarArr2 = New VarArray
                    pVarArr2.Add(pApLayerAdjCat.FullDataPathFC)
                    pVarArr2.Add(strApFieldGridIDAdjCat)
                    pVarArr2.Add(strApFieldGridIDAdjCat & "_Index")
                    pVarArr2.Add("NON_UNIQUE")
                    pVarArr2.Add("ASCENDING")

                    gp.Execute("AddIndex_management", pVarArr2, trackCancel)
                End If
            Catch ex1 As Exception
                'Just ignore the error
            End Try
            If Not trackCancel.Continue Then Return 0
            Try
                If Not apGeoUtils.FieldIndexExists(pIFeatureClassDrainageLine, pApFieldDrainID.Name) And Not apGeoUtils.FieldIndexExists(pIFeatureClassDrainageLine, pApFieldDrainID.Name & "_Index") Then
                    pVarArr2 = New VarArray
                    pVarArr2.Add(pApLayerDrainageLine.FullDataPathFC)
                    pVarArr2.Add(pApFieldDrainID.Name)
                    pVarArr2.Add(pApFieldDrainID.Name & "_Index")
                    pVarArr2.Add("NON_UNIQUE")
                    pVarArr2.Add("ASCENDING")

                    gp.Execute("AddIndex_management", pVarArr2, trackCancel)
                End If
            Catch ex1 As Exception
                'Just ignore the error
            End Try

            'Operation 2. Join Catchment and AdjointCatchment to create drainage areas
            Dim pGPMsgs2 As IGeoProcessorResult

            'Create a feature layer
            pVarArr2 = New VarArray
            pVarArr2.Add(pApLayerCatchment.FullDataPathFC)
            pVarArr2.Add(pApLayerCatchment.Name & "_ML1")
            pVarArr2.Add("")
            ' Joins are made on this named feature layer, so they can be dropped later by deleting
            ' the layer.
            gp.Execute("MakeFeatureLayer_management", pVarArr2, trackCancel)

            'Populate drain area for the polygon
            pVarArr2 = New VarArray
            pVarArr2.Add(pApLayerCatchment.Name & "_ML1")
            pVarArr2.Add(pApFieldDrainAreaCat.Name)
            pVarArr2.Add("!Shape_Area!")
            pVarArr2.Add("PYTHON")
            ' Every catchment first gets its own area, so a catchment with no adjoint catchment
            ' keeps this value after the join below narrows the layer.
            gp.Execute("CalculateField_management", pVarArr2, trackCancel)

            pVarArr2 = New VarArray
            pVarArr2.Add(pApLayerCatchment.Name & "_ML1")
            pVarArr2.Add(pApFieldGridID.Name)
            pVarArr2.Add(pApLayerAdjCat.FullDataPathFC)
            pVarArr2.Add(pApFieldGridIDAdjCat.Name)
            pVarArr2.Add("KEEP_COMMON")  'KEEP_COMMON    KEEP_ALL 
            'only select the catchement with a stream
            pGPMsgs2 = gp.Execute("AddJoin_management", pVarArr2, trackCancel)
            ' A maximum severity of 2 or more means the join reported an error. The layer is then
            ' deleted and 0 is returned with the messages in exMessage.
            If pGPMsgs2.MaxSeverity < 2 Then
                exMessage = ""
            Else
                exMessage = GDBHelper.ReturnGPMessages(pGPMsgs2)
                pVarArr2 = New VarArray
                pVarArr2.Add(pApLayerCatchment.Name & "_ML1")
                gp.Execute("Delete_management", pVarArr2, trackCancel)
                Return 0
            End If

            pVarArr2 = New VarArray
            pVarArr2.Add(pApLayerCatchment.Name & "_ML1")
            pVarArr2.Add(pApLayerCatchment.Name & "." & pApFieldDrainAreaCat.Name)
            ' Joined fields are qualified by the layer names. For example, a catchment of 2.5e6
            ' plus its adjoint catchment of 40e6 gives a DrainArea of 42.5e6.
            pVarArr2.Add("!" & pApLayerCatchment.Name & ".Shape_Area! + !" & pApLayerAdjCat.Name & ".Shape_Area!")
            pVarArr2.Add("PYTHON")
            gp.Execute("CalculateField_management", pVarArr2, trackCancel)

            pVarArr2 = New VarArray
            pVarArr2.Add(pApLayerCatchment.Name & "_ML1")
            ' Deleting the layer also drops its join, leaving only the calculated DrainArea values
            ' in the catchment feature class.
            pGPMsgs2 = gp.Execute("Delete_management", pVarArr2, trackCancel)

            'Operation 3. Join DrainageLine and Catchment.
            pVarArr2 = New VarArray
            pVarArr2.Add(pApLayerDrainageLine.FullDataPathFC)
            pVarArr2.Add(pApLayerDrainageLine.Name & "_ML1")
            pVarArr2.Add("")
            gp.Execute("MakeFeatureLayer_management", pVarArr2, trackCancel)

            pVarArr2 = New VarArray
            pVarArr2.Add(pApLayerDrainageLine.Name & "_ML1")
            pVarArr2.Add(pApFieldDrainID.Name)
            pVarArr2.Add(pApLayerCatchment.FullDataPathFC)
            pVarArr2.Add(pApFieldHydroID.Name)
            ' No join type is passed, so the tool's default applies. The drainage line DrainID is
            ' matched to the catchment HydroID.
            pGPMsgs2 = gp.Execute("AddJoin_management", pVarArr2, trackCancel)
            If pGPMsgs2.MaxSeverity < 2 Then
                exMessage = ""
            Else
                exMessage = GDBHelper.ReturnGPMessages(pGPMsgs2)
                Return 0
            End If

            pVarArr2 = New VarArray
            pVarArr2.Add(pApLayerDrainageLine.Name & "_ML1")
            pVarArr2.Add(pApLayerDrainageLine.Name & "." & pApFieldDrainArea.Name)
            ' Copies the joined catchment's DrainArea, computed above, into the drainage line's
            ' DrainArea.
            pVarArr2.Add("!" & pApLayerCatchment.Name & "." & pApFieldDrainAreaCat.Name & "!")
            pVarArr2.Add("PYTHON")
            gp.Execute("CalculateField_management", pVarArr2, trackCancel)

            pVarArr2 = New VarArray
            pVarArr2.Add(pApLayerDrainageLine.Name & "_ML1")
            pGPMsgs2 = gp.Execute("Delete_management", pVarArr2, trackCancel)

            Return 0

        Catch ex As Exception
            exMessage = ex.Message
            ' Any exception escaping the steps above is reported with this code.
            Return 20003 '20003	StreamPrepare
        End Try
    End Function
End Class
