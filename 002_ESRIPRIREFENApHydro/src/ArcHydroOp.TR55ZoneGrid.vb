' Builds a TR-55 flow zone layer for the drainage areas: zone 1 for sheet flow, zone 2 for shallow
' concentrated flow and zone 3 for channel flow. The single shared function picks one of two paths
' from sheetFlowMethod. "Longest Flow Path" cuts each longest flow path line at the overland
' distance and writes zone 1 and zone 2 pieces into the LongestFlowPathTR55 feature class. Pieces
' that overlap hydro edges are written there as zone 3. "Drainage Area Boundary" shrinks the
' drainage polygons inward, rasterizes them on the DEM grid into the TR55Zone raster and overlays
' channel hydro edges as zone 3. Intermediate data goes to a temporary file geodatabase, and
' geoprocessor settings are restored in Finally.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.ArcGIS.Editor
Imports System.IO
Imports System.Threading

Partial Public Class ArcHydroOp

#Region "FutureGenerateTR55ZoneGrid"
    '''<Summary>  Public function that executes the model in its entirety.</Summary>
    Public Shared Function GenerateTR55ZoneGrid(apLayers As ApLayers, ByVal sheetFlowMethod As String, ByVal debug As Integer, ByRef trackcancel As ITrackCancel, ByRef messages As IGPMessages, _
               ByVal overlandDistance As String, ByRef exMessage As String, Optional ByVal hydroEdgeBuff As Double = 0.0, Optional ByVal sheetFlowBuff As Double = 0.0) As Integer

        ' Returns 0 on success and -1 on failure, with exMessage holding the reason for the
        ' failure.
        Dim retVal As Integer = 0
        ' Stays -1 when overlandDistance is a fixed number; otherwise it holds the position of the
        ' field named by overlandDistance in whichever feature class is being read.
        Dim iOverlandIdx As Integer = -1
        ' Overland distance in the dataset's linear units; for a fixed distance it is set once,
        ' for a field it is reset per feature in the longest flow path loop.
        Dim sOverlandDis As Double = -999
        Dim ws As IWorkspace = Nothing
        Dim tempWS As IWorkspace = Nothing
        Dim pGeoProcessor As IGeoProcessor = Nothing
        Dim bAddOutputsToMap As Boolean
        Dim bOverwriteOutput As Boolean
        Dim lSnapRaster As String = Nothing
        Dim lextent As String = Nothing
        Dim bufferDaFC As IFeatureClass = Nothing

        Try
            ' An empty method string falls back to the polygon-based method.
            If sheetFlowMethod = "" Then sheetFlowMethod = "Drainage Area Boundary"

            Dim GPUtils As IGPUtilities2 = New GPUtilitiesClass()
            Dim apUtils As New ApUtilsGen

            Dim demLayer As ApLayer
            Dim demGeoDs As IGeoDataset
            ' The DEM is read only for the boundary method, where it supplies unit conversion,
            ' cell size, extent, snapping and spatial reference.
            If sheetFlowMethod = "Drainage Area Boundary" Then
                demLayer = apLayers.GetApLayerByTagName("DEM")
                demGeoDs = CType(CType(demLayer.pLayer, IRasterLayer).Raster, IGeoDataset)
            End If

            Dim drainageaLayer As ApLayer
            Dim drainageaFL As IFeatureLayer
            Dim drainageaFC As IFeatureClass
            If sheetFlowMethod = "Drainage Area Boundary" Then
                drainageaLayer = apLayers.GetApLayerByTagName("DrainageArea")
                drainageaFL = CType(drainageaLayer.pLayer, IFeatureLayer)
                drainageaFC = drainageaFL.FeatureClass
                drainageaLayer.Fields.UpdateFieldsIndex(drainageaFC)
            End If

            Dim lfpLayer As ApLayer
            Dim LfpFC As IFeatureClass
            ' overlandDistance is either a number of meters or the name of a field; a name is
            ' checked against the drainage area class here, and against the longest flow path
            ' class further down for that method.
            If Not IsNumeric(overlandDistance) AndAlso sheetFlowMethod <> "Longest Flow Path" Then
                iOverlandIdx = drainageaFC.FindField(overlandDistance) ' index of key field in FC2
                If iOverlandIdx = -1 Then
                    exMessage = "Overland distance field " & overlandDistance & " not found in input drainage area layer " & drainageaLayer.Name & "."
                    retVal = -1
                    Return retVal
                End If
            End If

            Dim lfpFLayer As IFeatureLayer
            Dim lfpdrainIDfldIDX As Integer
            If sheetFlowMethod = "Longest Flow Path" Then
                lfpLayer = apLayers.GetApLayerByTagName("LongestFlowPath")
                lfpFLayer = CType(lfpLayer.pLayer, IFeatureLayer)
                LfpFC = lfpFLayer.FeatureClass
                lfpLayer.Fields.UpdateFieldsIndex(LfpFC)
                ' DrainID ties each output piece back to its drainage area, so the longest flow
                ' path method cannot proceed without it.
                lfpdrainIDfldIDX = LfpFC.FindField("DrainID")

                If lfpdrainIDfldIDX = -1 Then
                    exMessage = "DrainID field not found in input Longest flow path layer " & lfpLayer.Name & "."
                    retVal = -1
                    Return retVal
                End If
                If Not IsNumeric(overlandDistance) Then
                    iOverlandIdx = LfpFC.FindField(overlandDistance) ' index of key field in FC2
                    If iOverlandIdx = -1 Then
                        exMessage = "Overland distance field " & overlandDistance & " not found in input longest flow path layer " & lfpLayer.Name & "."
                        retVal = -1
                        Return retVal
                    End If
                End If
            End If

            'clear study da selset if it has one 
            If sheetFlowMethod = "Drainage Area Boundary" Then CType(drainageaFL, IFeatureSelection).SelectionSet = Nothing

            Dim hydrolineLayer As ApLayer
            Dim hydrolineLayerFC As IFeatureClass
            Dim hydrolineLayerFL As IFeatureLayer
            Dim selFilter As IQueryFilter

            ' The HydroEdge layer is optional; when present, only edges whose hydraulic type field
            ' equals 'CHAN' are used as channels.
            hydrolineLayer = apLayers.GetApLayerByTagName("HydroEdge")
            If hydrolineLayer IsNot Nothing Then
                hydrolineLayerFL = CType(hydrolineLayer.pLayer, IFeatureLayer)
                Dim HEHYDRAULICTYPEField As ApField = hydrolineLayer.Fields.GetApFieldByTagName("HYDROEDGE_HYDRAULIC_TYPE_DESC")
                selFilter = New QueryFilter
                selFilter.WhereClause = HEHYDRAULICTYPEField.Name & " = 'CHAN'"
            End If

            Dim zone3Layer As ApLayer = apLayers.GetApLayerByTagName("TR55Zone")

            Dim sAhtempDir As String
            Dim wasictmpws As Boolean

            ' All intermediates go into AHTemp.gdb under the temporary raster folder, opened or
            ' created here.
            sAhtempDir = RasterHelper.GetTempRasterWorkspace("")
            tempWS = apUtils.OpenRasterWorkspace(sAhtempDir)
            ws = apUtils.Try2OpenOrCreateFileGDB(sAhtempDir, "AHTemp.gdb", 0, wasictmpws, Nothing, True)
            pGeoProcessor = New GeoProcessorClass()
            ' The current geoprocessor settings are saved so Finally can restore them; overwrite
            ' is forced on because fixed intermediate names such as edgelfp_intersect are reused
            ' on each run.
            bAddOutputsToMap = pGeoProcessor.AddOutputsToMap
            pGeoProcessor.AddOutputsToMap = False
            bOverwriteOutput = pGeoProcessor.OverwriteOutput
            pGeoProcessor.OverwriteOutput = True

            Dim dist As Double
            Dim cellSize As Double

            If sheetFlowMethod = "Drainage Area Boundary" Then
                ' dist is meters per linear unit of the input, so dividing meters by it gives
                ' dataset units; e.g. 30 m on a foot-based DEM gives 30 / 0.3048 ≈ 98.43 ft.
                dist = GDBHelper.ReturnMetersPerLinearUnit(demGeoDs, exMessage)
                cellSize = RasterHelper.GetMeanCellSize(demGeoDs, exMessage)
            Else
                dist = GDBHelper.ReturnMetersPerLinearUnit(LfpFC, exMessage)
            End If

            ' This assignment converts the fixed distance in meters to dataset units by dividing by dist.
            If (IsNumeric(overlandDistance)) Then sOverlandDis = CDbl(overlandDistance) / dist

            '**LFP VERSION**
            If Trim(UCase(sheetFlowMethod)) = "LONGEST FLOW PATH" Then
                ' Set when some flow path portions overlap hydro edges; those parts are then
                ' written as zone 3, and only the remainder is split into zones 1 and 2.
                Dim bNotAllLFPinZone3 As Boolean = False
                If hydrolineLayer IsNot Nothing Then
                    Dim varValues2 As IVariantArray = New VarArrayClass
                    ' Overlay of the hydro edge and longest flow path classes; its output holds
                    ' the portions where flow paths run along edges.
                    varValues2.Add(hydrolineLayer.FullDataPathFC & " ;  " & lfpLayer.FullDataPathFC)
                    varValues2.Add(ws.PathName & "\edgelfp_intersect")
                    varValues2.Add("")
                    pGeoProcessor.Execute("Intersect_analysis", varValues2, trackcancel)
                    varValues2 = New VarArrayClass
                    varValues2.Add(ws.PathName & "\edgelfp_intersect")
                    Dim pcountBeChecked As IGeoProcessorResult = pGeoProcessor.Execute("GetCount_management", varValues2, trackcancel)
                    s = pcountBeChecked.GetOutput(0).GetAsText()
                    ' The overlap path is taken only when the intersect produced at least one
                    ' feature.
                    If IsNumeric(s) AndAlso s > 0 Then
                        Dim lfpInterFC As IFeatureClass = GPUtils.OpenFeatureClassFromString(ws.PathName & "\edgelfp_intersect")
                        ' The overlapping portions are tagged with zone 3 before being appended to
                        ' the output class.
                        If lfpInterFC.FindField("TR55ZONE") = -1 Then GDBHelper.AddFieldToObjectClass(ws.PathName & "\edgelfp_intersect", "TR55ZONE", "Short", exMessage, False)

                        varValues2 = New VarArrayClass
                        varValues2.Add(ws.PathName & "\edgelfp_intersect")
                        varValues2.Add("TR55Zone")
                        varValues2.Add("3")
                        varValues2.Add("PYTHON")
                        pGeoProcessor.Execute("CalculateField_management", varValues2, trackcancel)
                        bNotAllLFPinZone3 = True

                        varValues2 = New VarArrayClass
                        varValues2.Add(lfpLayer.FullDataPathFC)
                        varValues2.Add(ws.PathName & "\edgelfp_intersect")
                        ' Erasing the overlaps leaves lfp_notinzone3, the flow path parts that
                        ' still need to be split into zones 1 and 2.
                        varValues2.Add(ws.PathName & "\lfp_notinzone3")
                        varValues2.Add("")
                        pGeoProcessor.Execute("Erase_analysis", varValues2, trackcancel)
                    End If
                End If

                Dim LfpTR55layer As ApLayer = apLayers.GetApLayerByTagName("LongestFlowPathTR55")
                Dim LfpTR55FC As IFeatureClass = CType(LfpTR55layer.pLayer, IFeatureLayer).FeatureClass
                LfpTR55layer.Fields.UpdateFieldsIndex(LfpTR55FC)
                Dim lfpTR55drainIDfldIDX As Integer = LfpTR55FC.FindField("DrainID")
                Dim TR55Zonefldidx As Integer = LfpTR55FC.FindField("TR55Zone")
                ' When the output class lacks TR55Zone, the field is added and its index read
                ' again, because the earlier lookup returned -1.
                If TR55Zonefldidx = -1 Then
                    GDBHelper.AddFieldToObjectClass(lfpLayer.FullDataPathFC & "_tc", "TR55Zone", "Short", exMessage, False)
                    TR55Zonefldidx = LfpTR55FC.FindField("TR55Zone") 'reset the index
                End If

                Dim lfpfeatCursor As IFeatureCursor
                Dim cursorDrainIDfldIDX As Integer

                ' Without overlaps the original flow paths are split; otherwise the zone 3 pieces
                ' are appended first and only the erased remainder is split.
                If bNotAllLFPinZone3 = False Then
                    lfpfeatCursor = LfpFC.Search(Nothing, False)
                    cursorDrainIDfldIDX = lfpdrainIDfldIDX
                Else
                    Dim varValues3 As IVariantArray = New VarArrayClass
                    varValues3.Add(ws.PathName & "\edgelfp_intersect")
                    varValues3.Add(LfpTR55layer.FullDataPathFC)
                    varValues3.Add("NO_TEST")
                    ' NO_TEST appends by matching field names, so the intersect's DrainID and
                    ' TR55ZONE values land in the output class's fields.
                    pGeoProcessor.Execute("Append_management", varValues3, Nothing)
                    Dim lfpNotinZone3FC As IFeatureClass = GPUtils.OpenFeatureClassFromString(ws.PathName & "\lfp_notinzone3")
                    lfpfeatCursor = lfpNotinZone3FC.Search(Nothing, False)
                    ' Field positions in the erase output differ from the source class, so DrainID
                    ' and the overland field are looked up again by name.
                    cursorDrainIDfldIDX = lfpNotinZone3FC.FindField("DRAINID") 'the append works by name not by position
                    If iOverlandIdx > -1 Then iOverlandIdx = lfpNotinZone3FC.FindField(overlandDistance)
                End If

                'get the field so we can get the study da length
                Dim lfpQf As IQueryFilter = New QueryFilter
                lfpQf.SubFields = overlandDistance
                ' Each feature yields at most two output features: zone 1 from the line's start
                ' point up to the overland distance and zone 2 for the rest.
                Dim aLFPfeature As ESRI.ArcGIS.Geodatabase.IFeature = lfpfeatCursor.NextFeature
                Dim aCurve As ESRI.ArcGIS.Geometry.ICurve
                Dim drainid As String

                ' Go through all the features in the cursor
                While (Not aLFPfeature Is Nothing)
                    Dim bfirstCurve As ICurve
                    aCurve = aLFPfeature.ShapeCopy
                    ' Concatenating with "" turns a null DrainID into an empty string instead of
                    ' raising an error.
                    drainid = "" & aLFPfeature.Value(cursorDrainIDfldIDX)
                    ' With a field-based distance, each feature's own value is converted to
                    ' dataset units, e.g. 150 m with dist 1 gives 150.
                    If iOverlandIdx > -1 Then
                        Dim soverlandLinearUnit1 As String = "" & aLFPfeature.Value(iOverlandIdx)
                        If IsNumeric(soverlandLinearUnit1) Then
                            sOverlandDis = soverlandLinearUnit1 / dist
                        Else
                            ' A non-numeric or empty overland value stops the whole run; the
                            ' cursor is released first so the COM object is not left open.
                            exMessage = "Overland distance field " & overlandDistance & " not populated for Drainage area feature associated to longest flow path feature " & aLFPfeature.OID & " in layer " & lfpLayer.Name & "."
                            retVal = -1
                            If Not lfpfeatCursor Is Nothing Then
                                Marshal.ReleaseComObject(lfpfeatCursor)
                                lfpfeatCursor = Nothing
                            End If
                            Return retVal
                        End If
                    End If
                    ' asRatio False means both offsets are absolute lengths along the curve, not
                    ' fractions of it.
                    aCurve.GetSubcurve(0, sOverlandDis, False, bfirstCurve) 'first portion inside
                    If Not bfirstCurve Is Nothing Then
                        If Not bfirstCurve.IsEmpty Then
                            'create feature and add it to fc
                            Dim pfeatureTR55Zone As IFeature
                            pfeatureTR55Zone = LfpTR55FC.CreateFeature()
                            pfeatureTR55Zone.Value(TR55Zonefldidx) = 1
                            pfeatureTR55Zone.Value(lfpTR55drainIDfldIDX) = drainid
                            pfeatureTR55Zone.Shape = bfirstCurve
                            pfeatureTR55Zone.Store()
                            ' e.g. a 300-unit path with sOverlandDis 98.43 yields zone 1 over
                            ' 0–98.43 and zone 2 over 98.43–300; a path no longer than the
                            ' distance yields only zone 1.
                            If aCurve.Length > sOverlandDis Then 'second portion theoretically outside
                                Dim SecondCurve As ICurve
                                'create a second curve from length.
                                aCurve.GetSubcurve(sOverlandDis, aCurve.Length, False, SecondCurve)
                                If SecondCurve.Length > 0 Then
                                    Dim pfeatureTR55Zone2 As IFeature
                                    pfeatureTR55Zone2 = LfpTR55FC.CreateFeature()
                                    pfeatureTR55Zone2.Value(lfpTR55drainIDfldIDX) = drainid
                                    pfeatureTR55Zone2.Value(TR55Zonefldidx) = 2
                                    pfeatureTR55Zone2.Shape = SecondCurve
                                    pfeatureTR55Zone2.Store()
                                End If
                            End If
                        End If
                    End If
                    aLFPfeature = lfpfeatCursor.NextFeature
                End While
                If Not lfpfeatCursor Is Nothing Then
                    Marshal.ReleaseComObject(lfpfeatCursor)
                    lfpfeatCursor = Nothing
                End If
                ' Jumps past the polygon method to the end of the Try block, so the Finally block
                ' still restores settings and releases workspaces.
                GoTo cleanup
            End If

            '**TRADITIONAL TR55 VERSION**
            If iOverlandIdx > -1 Then
                'first create a trzone field in da fc and calculate it with overland distance
                Dim varValuesFld As IVariantArray = New VarArrayClass
                varValuesFld.Add(drainageaLayer.FullDataPathFC)
                varValuesFld.Add(ws.PathName & "\" & drainageaLayer.Name & "_copy")
                pGeoProcessor.Execute("CopyFeatures_management", varValuesFld, trackcancel)

                GDBHelper.AddFieldToObjectClass(ws.PathName & "\" & drainageaLayer.Name & "_copy", "OverlandLinearUnitNeg", "Double", exMessage, False)

                varValuesFld = New VarArrayClass
                varValuesFld.Add(ws.PathName & "\" & drainageaLayer.Name & "_copy")
                varValuesFld.Add("OverlandLinearUnitNeg")
                ' The expression is evaluated by Python, which needs a period as decimal mark;
                ' when the culture writes dist as 0,3048 it is rewritten to 0.3048.
                Dim periodstr As String = Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator
                If periodstr = "," And InStr(dist, periodstr) > 0 Then
                    varValuesFld.Add("!" & overlandDistance & "! * (-1) / " & Replace(dist, ",", ".", 1, -1))
                Else
                    varValuesFld.Add("!" & overlandDistance & "! * (-1) / " & dist)
                End If

                varValuesFld.Add("PYTHON")
                pGeoProcessor.Execute("CalculateField_management", varValuesFld, trackcancel)
            End If

            ' GetTempFileName yields a unique name, and its stem becomes the name of the buffered
            ' polygon class in the temporary geodatabase.
            Dim sBufferdbasin As String = System.IO.Path.GetFileNameWithoutExtension(System.IO.Path.GetTempFileName)
            sBufferdbasin = ws.PathName & "\" & sBufferdbasin

            If Not messages Is Nothing Then
                messages.AddMessage("Shrinking drainage area polygons by overland distance")
            End If

            ' Buffer the drainage area features inward
            Dim varValues As IVariantArray = New VarArrayClass
            If iOverlandIdx = -1 Then
                varValues.Add(drainageaLayer.FullDataPathFC)
            Else
                varValues.Add(ws.PathName & "\" & drainageaLayer.Name & "_copy")
            End If
            varValues.Add(sBufferdbasin)
            ' A negative buffer distance shrinks polygons inward; e.g. a fixed 30 m with dist 1
            ' buffers by -30, leaving the interior more than 30 units from the boundary.
            If iOverlandIdx = -1 Then ' for a fix overland distance
                varValues.Add((-CDbl(overlandDistance)) / dist)
            Else
                varValues.Add("OverlandLinearUnitNeg")
            End If
            pGeoProcessor.Execute("Buffer_analysis", varValues, trackcancel)

            ' Open in a FC
            bufferDaFC = GPUtils.OpenFeatureClassFromString(sBufferdbasin)
            Dim bufferDAcount As Integer = bufferDaFC.FeatureCount(Nothing)

            ' When every polygon vanishes under the inward buffer, the else branch writes a
            ' constant zone 1 raster instead.
            If bufferDAcount > 0 Then
                ' Add a zone attribute
                If bufferDaFC.FindField("TR55Zone") = -1 Then GDBHelper.AddFieldToObjectClass(sBufferdbasin, "TR55Zone", "Short", exMessage, False)
                varValues = New VarArrayClass
                varValues.Add(sBufferdbasin)
                varValues.Add("TR55Zone")
                varValues.Add("2")
                varValues.Add("PYTHON")
                pGeoProcessor.Execute("CalculateField_management", varValues, trackcancel)

                ' Convert to a raster
                Dim daBufferRaster As String = ws.PathName & "\daBuffRaster"
                cellSize = RasterHelper.GetMeanCellSize(demGeoDs, exMessage)
                'assign extent in order to avoid tr55 to be smaller than da
                lextent = pGeoProcessor.GetEnvironmentValue("Extent")

                If Not demGeoDs Is Nothing Then
                    Dim extentstring As String = demGeoDs.Extent.XMin & " " & demGeoDs.Extent.YMin & " " & demGeoDs.Extent.XMax & " " & demGeoDs.Extent.YMax
                    pGeoProcessor.SetEnvironmentValue("Extent", extentstring)
                End If

                lSnapRaster = pGeoProcessor.GetEnvironmentValue("SnapRaster")
                ' Snapping to the DEM keeps output cells aligned with DEM cells; the earlier snap
                ' raster is saved for restoring in Finally.
                pGeoProcessor.SetEnvironmentValue("SnapRaster", demLayer.FullDataPathFC)
                varValues = New VarArrayClass
                varValues.Add(sBufferdbasin)
                varValues.Add("TR55Zone")
                varValues.Add(daBufferRaster)
                varValues.Add("")
                varValues.Add("") ' was CELL_CENTER, a deprecated pixel calculation option
                varValues.Add(cellSize)
                pGeoProcessor.Execute("PolygonToRaster_conversion", varValues, trackcancel)

                ' Output a zone 1 raster
                varValues = New VarArrayClass
                varValues.Add(daBufferRaster)
                varValues.Add(ws.PathName & "\zone1True")
                ' IsNull gives 1 where the interior raster has no data (the boundary band and
                ' anything outside the polygons) and 0 inside the interiors.
                pGeoProcessor.Execute("IsNull_sa", varValues, trackcancel)

                'con the zone 1true to the real zone1(which can have erased hydroareas in it to create zone 2)
                varValues = New VarArrayClass
                varValues.Add(ws.PathName & "\zone1True")
                varValues.Add(1)
                varValues.Add(zone3Layer.FullDataPathFC)
                varValues.Add(2)
                varValues.Add("")
                ' Con writes 1 where zone1True is true and 2 elsewhere, directly into the TR55Zone
                ' raster path, producing the zone 1 and zone 2 grid.
                pGeoProcessor.Execute("Con_sa", varValues, trackcancel)
            Else
                ' Output a masked raster
                lextent = pGeoProcessor.GetEnvironmentValue("Extent")

                If Not demGeoDs Is Nothing Then
                    Dim extentstring As String = demGeoDs.Extent.XMin & " " & demGeoDs.Extent.YMin & " " & demGeoDs.Extent.XMax & " " & demGeoDs.Extent.YMax
                    pGeoProcessor.SetEnvironmentValue("Extent", extentstring)
                End If

                lSnapRaster = pGeoProcessor.GetEnvironmentValue("SnapRaster")
                pGeoProcessor.SetEnvironmentValue("SnapRaster", demLayer.FullDataPathFC)
                varValues = New VarArrayClass
                ' Fills the TR55Zone raster with the value 1 over the DEM extent, since no
                ' interior remains to become zone 2.
                varValues.Add(zone3Layer.FullDataPathFC)
                varValues.Add(1)
                varValues.Add("INTEGER")
                varValues.Add(cellSize)
                varValues.Add("")
                pGeoProcessor.Execute("CreateConstantRaster_sa", varValues, trackcancel)
            End If

            'add the H.E. 
            If Not hydrolineLayerFL Is Nothing Then
                hydrolineLayerFC = hydrolineLayerFL.FeatureClass
                hydrolineLayer.Fields.UpdateFieldsIndex(hydrolineLayerFC)
                ' Channel overlay happens only when 'CHAN' edges exist; otherwise a warning is
                ' added when a message sink is given.
                If hydrolineLayerFC.FeatureCount(selFilter) > 0 Then
                    ' Convert the polyline to a raster
                    Dim sSelSet2 As ISelectionSet = hydrolineLayerFC.Select(selFilter, esriSelectionType.esriSelectionTypeIDSet, esriSelectionOption.esriSelectionOptionNormal, Nothing)
                    If sSelSet2.Count > 0 Then
                        ' Setting the selection on the layer makes the geoprocessing tools that
                        ' receive this layer work on the 'CHAN' edges only.
                        CType(hydrolineLayerFL, IFeatureSelection).SelectionSet = sSelSet2
                        CType(hydrolineLayerFL, IFeatureSelection).SelectionChanged()
                        If hydroEdgeBuff > 0 Then
                            Dim selLayerBuffwFC As String = System.IO.Path.GetFileNameWithoutExtension(System.IO.Path.GetTempFileName)
                            selLayerBuffwFC = ws.PathName & "\" & selLayerBuffwFC
                            If Not messages Is Nothing Then
                                messages.AddMessage("Buffering hydroEdges by buffer distance")
                            End If
                            varValues = New VarArrayClass
                            varValues.Add(hydrolineLayerFL)
                            varValues.Add(selLayerBuffwFC)
                            ' The buffer width is given in meters and converted like the overland
                            ' distance, e.g. 10 m / 0.3048 ≈ 32.8 ft.
                            varValues.Add(hydroEdgeBuff / dist) 'convert into input object unit linear unit to meter if requ
                            varValues.Add("FULL")
                            varValues.Add("ROUND")
                            pGeoProcessor.Execute("Buffer_analysis", varValues, trackcancel)
                            varValues = New VarArrayClass
                            ' Intersecting with the drainage areas clips the edge buffers to
                            ' drainage area boundaries.
                            varValues.Add(selLayerBuffwFC & " ;  " & drainageaLayer.FullDataPathFC)
                            varValues.Add(ws.PathName & "\bufferedges_int")
                            varValues.Add("")
                            pGeoProcessor.Execute("Intersect_analysis", varValues, trackcancel)
                            Dim bufferEdges_IntFC As IFeatureClass = GPUtils.OpenFeatureClassFromString(ws.PathName & "\bufferedges_int")
                            If bufferEdges_IntFC.FindField("TR55Zone") = -1 Then GDBHelper.AddFieldToObjectClass(ws.PathName & "\bufferedges_int", "TR55Zone", "Short", exMessage, False)
                            varValues = New VarArrayClass
                            varValues.Add(ws.PathName & "\bufferedges_int")
                            varValues.Add("bufferedges_view")
                            ' A feature layer view allows selecting, then calculating only the
                            ' clipped buffer pieces that touch the selected channel edges.
                            pGeoProcessor.Execute("MakeFeatureLayer_management", varValues, trackcancel)
                            varValues = New VarArrayClass
                            varValues.Add("bufferedges_view")
                            varValues.Add("INTERSECT")
                            varValues.Add(hydrolineLayerFL)
                            varValues.Add("")
                            varValues.Add("NEW_SELECTION")
                            pGeoProcessor.Execute("SelectLayerByLocation", varValues, trackcancel)
                            varValues = New VarArrayClass
                            varValues.Add("bufferedges_view")
                            varValues.Add("TR55Zone")
                            varValues.Add("3")
                            varValues.Add("PYTHON")
                            ' Only the selected pieces receive zone 3, because the calculation on
                            ' the view honours its selection.
                            pGeoProcessor.Execute("CalculateField_management", varValues, trackcancel)
                            pGeoProcessor.SetEnvironmentValue("SnapRaster", demLayer.FullDataPathFC)
                            varValues = New VarArrayClass
                            varValues.Add("bufferedges_view")
                            varValues.Add("TR55Zone")
                            varValues.Add(ws.PathName & "\edgeRaster")
                            varValues.Add("")
                            varValues.Add("") ' was CELL_CENTER, a deprecated pixel calculation option
                            varValues.Add(cellSize)
                            pGeoProcessor.Execute("PolygonToRaster_conversion", varValues, trackcancel)

                        Else
                            'flat buffer of zero do polyline to raster with hydrolinestype =3
                            pGeoProcessor.SetEnvironmentValue("SnapRaster", demLayer.FullDataPathFC)
                            varValues = New VarArrayClass
                            ' With no buffer width, lines are rasterized using their object IDs as
                            ' cell values and then recoded.
                            varValues.Add(hydrolineLayer.FullDataPathFC)
                            varValues.Add(hydrolineLayerFC.OIDFieldName)
                            varValues.Add(ws.PathName & "\edgeRaster0")
                            varValues.Add("")
                            varValues.Add("") ' was MAXIMUM_LENGTH, a deprecated pixel calculation option
                            varValues.Add(cellSize)
                            pGeoProcessor.Execute("PolylineToRaster_conversion", varValues, trackcancel)
                            'recode it 0 to 3
                            varValues = New VarArrayClass
                            varValues.Add(ws.PathName & "\edgeRaster0")
                            varValues.Add(3)
                            varValues.Add(ws.PathName & "\edgeRaster")
                            varValues.Add("")
                            varValues.Add("")
                            ' Con with one value maps every non-zero cell to 3; object IDs are
                            ' positive, so each edge cell becomes 3 and cells without an edge stay
                            ' NoData.
                            pGeoProcessor.Execute("Con_sa", varValues, trackcancel)
                        End If
                        varValues = New VarArrayClass
                        varValues.Add(ws.PathName & "\edgeRaster")
                        varValues.Add(zone3Layer.FullDataPathFC)
                        varValues.Add("LAST")
                        ' Mosaicking with LAST lets edge raster cells overwrite the zone 1 and 2
                        ' values, while NoData edge cells leave the grid unchanged.
                        pGeoProcessor.Execute("Mosaic_management", varValues, Nothing)
                    End If
                ElseIf Not messages Is Nothing Then
                    messages.AddWarning("There are no input " & hydrolineLayer.Name & " features having HYDROEDGE_HYDRAULIC_TYPE_DESC = 'CHAN'.")
                End If
            End If

            ' Set the zone3 dataset to the projection of da
            If Not demGeoDs.SpatialReference Is Nothing Then
                Dim varValuesProj As IVariantArray = New VarArrayClass
                varValuesProj.Add(zone3Layer.FullDataPathFC)
                varValuesProj.Add(demGeoDs.SpatialReference)
                pGeoProcessor.Execute("DefineProjection_management", varValuesProj, trackcancel)
            End If

            ' Failure to build the attribute table is ignored, so the zone raster is still
            ' returned as a success.
            Try
                'add tr55 atts
                Dim varValuesattr As IVariantArray = New VarArrayClass
                varValuesattr.Add(zone3Layer.FullDataPathFC)
                pGeoProcessor.Execute("BuildRasterAttributeTable_management", varValuesattr, trackcancel)
            Catch ex As Exception

            End Try

cleanup:
        Catch ex As Exception
            ' Any unhandled error becomes the returned message with -1.
            exMessage = ex.Message
            retVal = -1
        Finally
            '***************************************RESTORE THE ENV
            If Not pGeoProcessor Is Nothing Then
                ' Saved geoprocessor settings are put back on every path, including early returns
                ' and the jump from the longest flow path method.
                pGeoProcessor.AddOutputsToMap = bAddOutputsToMap
                pGeoProcessor.OverwriteOutput = bOverwriteOutput
                pGeoProcessor.SetEnvironmentValue("SnapRaster", lSnapRaster)
                pGeoProcessor.SetEnvironmentValue("Extent", lextent)
            End If
            If Not bufferDaFC Is Nothing Then
                ' The temporary shrunken polygon class is deleted once the run ends, whether or
                ' not it succeeded.
                Dim pDataset As IDataset = bufferDaFC
                If pDataset.CanDelete() Then
                    pDataset.Delete()
                End If
            End If
            If Not ws Is Nothing Then
                ' The workspaces are COM objects, so they are released explicitly rather than left
                ' to garbage collection.
                Marshal.ReleaseComObject(ws)
                ws = Nothing
            End If
            If Not tempWS Is Nothing Then
                Marshal.ReleaseComObject(tempWS)
                tempWS = Nothing
            End If
        End Try

        Return retVal

    End Function
#End Region
End Class
