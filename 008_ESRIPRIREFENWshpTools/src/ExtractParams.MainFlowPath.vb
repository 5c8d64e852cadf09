' Derives a main flow path line for each selected watershed polygon and stores it, tagged with the
' watershed's HydroID, in the main flow path layer. For each watershed it locates its watershed
' point and the largest drainage line near it. It walks upstream by FROMNODE/TONODE to a headwater
' line, picks a pour point on that line and delineates a watershed raster from the flow direction
' grid. A longest flow path is then computed from that raster and trimmed at the watershed point.
' Per-watershed failures are collected in exMessage while the loop continues, and a HydroID
' assignment tool runs over the output at the end.
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ADF
Imports System.IO
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.SpatialAnalyst

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro

Partial Public Class ExtractParams

#Region "AUTO EXTRACTION RELATED VARIABLES"

#End Region

    '----------------------STATIC FUNCTIONS --------------------------------------------

    '' <summary>Generates main flow paths given a flow direction raster,stream-link raster,DEM raster and watersheds.</summary>
    '' <remarks></remarks>
    Public Shared Function MainFlowPath(ByVal apLayers As ApLayers, ByVal numCells As Double, ByVal debug As Integer, _
       ByRef trackcancel As ITrackCancel, ByRef messages As IGPMessages, ByRef exMessage As String) As Integer
        ' Cursors, the feature class descriptor, the raster environment and the temp
        ' workspace/dataset are declared here, outside the Try, so the Finally block can release
        ' whichever of them are still held when an exception ends the run.
        Dim watershedCur As IFeatureCursor = Nothing
        Dim drainCur As IFeatureCursor = Nothing
        Dim catCur As IFeatureCursor = Nothing
        Dim mfpCur As IFeatureCursor = Nothing
        Dim drainSpatialCur As IFeatureCursor = Nothing
        Dim drainQF As IQueryFilter
        Dim cancurv As ESRI.ArcGIS.Geometry.ICurve

        Dim drainFeat As ESRI.ArcGIS.Geodatabase.IFeature
        Dim catFeat As ESRI.ArcGIS.Geodatabase.IFeature
        Dim pointFeat As ESRI.ArcGIS.Geodatabase.IFeature
        Dim currentRasterEnv As IRasterAnalysisEnvironment = Nothing
        Dim tmpDataset As IFeatureDataset = Nothing
        Dim tmpWorkspace As IWorkspace = Nothing
        Dim gpUtilities As IGPUtilities2 = Nothing

        Dim wtrshdFeat As IFeature
        Dim subWSFeat As IFeature
        Dim wtrshdSearch As IFeatureCursor = Nothing
        Dim pointSearch As IFeatureCursor = Nothing
        Dim reqCurrentEnv As IRasterAnalysisEnvironment

        Dim selWtrshFC As IFeatureClass
        Dim selWtrshFL As IFeatureLayer
        Dim wtrshdFC As IFeatureClass
        Dim ptFc As IFeatureClass
        Dim drainLineFC As IFeatureClass
        Dim catFC As IFeatureClass
        Dim mfpFC As IFeatureClass
        Dim tempMfpFC As IFeatureClass

        Dim ptDem As IGeoDataset
        Dim ptFlow As IGeoDataset
        Dim ptFAC As IGeoDataset

        Dim wtrshdFeatCount As Long
        Dim wtrshdSel As ISelectionSet
        Dim IsWtrshdSelSet As Boolean


        Dim hydroIDfldInd As Long
        Dim drainIDfldInd As Long
        Dim drainIDfldName As String
        Dim hydroIDfldName As String
        Dim segment As ESRI.ArcGIS.Geodatabase.IFeature
        Dim wtrshdClassDesc As IFeatureClassDescriptor = Nothing
        Dim strMsg As String
        Dim pCount As Boolean
        Dim gdbExists As Boolean
        Dim pEnv As IEnvelope


        Dim fromnodeFldIndex As Long, tonodeFldIndex As Long, drainageFldInd As Long
        Dim extractLine As Boolean
        Dim fromnodeFldName As String
        Dim tonodeFldName As String
        Dim mfpFeatdrainID As Long
        Dim minmax As Long
        Dim nexminmax As Object
        Dim nextFeature As ESRI.ArcGIS.Geodatabase.IFeature
        Dim drainCount As Integer
        Dim drainLen As Double
        Dim anNodeID As Object
        Dim catfldname As String

        Dim globFeatcount As Long
        Dim tmpspr As ISpatialReference
        Dim outGrid As IGeoDataset
        Dim tempNode As IFeature
        Dim retVal As Integer
        Dim outNodeObj As Object
        Dim nodeID As Object
        Dim catSpatialFilter As Boolean
        Dim tag As String
        Dim tempExMessage As String
        Dim nearPoint As IPoint = Nothing

        Dim fullext As IEnvelope

        ' Stays 0 on success and on the early exits below. Only a failure to build the raster
        ' environment or read the cell size returns 20003. Per-feature problems surface through
        ' exMessage instead.
        MainFlowPath = 0
        Try
            gpUtilities = New GPUtilitiesClass
            Dim apUtils As New ApUtilsGen
            Dim dbName As String
            Dim cancelMessage As String

            Dim lyrwshd As ApLayer
            ' Every layer is looked up by tag name, and UpdateFieldsIndex is run on it before any
            ' field index is read, so the indexes match the layer's current table.
            lyrwshd = apLayers.GetApLayerByTagName("Watershed")
            selWtrshFL = lyrwshd.pLayer
            selWtrshFC = selWtrshFL.FeatureClass
            lyrwshd.Fields.UpdateFieldsIndex(CType(selWtrshFC, ITable))

            Dim lyrPt As ApLayer
            lyrPt = apLayers.GetApLayerByTagName("WatershedPoint")
            ptFc = CType(lyrPt.pLayer, IFeatureLayer).FeatureClass
            lyrPt.Fields.UpdateFieldsIndex(ptFc)

            Dim lyrdrl As ApLayer
            lyrdrl = apLayers.GetApLayerByTagName("DrainageLine")
            drainLineFC = CType(lyrdrl.pLayer, IFeatureLayer).FeatureClass
            lyrdrl.Fields.UpdateFieldsIndex(drainLineFC)
            ' FROMNODE/TONODE link drainage lines into a network. A line whose TONODE equals
            ' another line's FROMNODE flows into it, which drives the upstream walk below.
            fromnodeFldIndex = lyrdrl.Fields.GetApFieldByTagName("FROMNODE").index
            fromnodeFldName = lyrdrl.Fields.GetApFieldByTagName("FROMNODE").Name
            tonodeFldIndex = lyrdrl.Fields.GetApFieldByTagName("TONODE").index
            tonodeFldName = lyrdrl.Fields.GetApFieldByTagName("TONODE").Name
            drainageFldInd = lyrdrl.Fields.GetApFieldByTagName("DRAINAREA").index

            Dim lyrCatment As ApLayer
            lyrCatment = apLayers.GetApLayerByTagName("Catchment")
            catFC = CType(lyrCatment.pLayer, IFeatureLayer).FeatureClass

            Dim lyrmfp As ApLayer
            lyrmfp = apLayers.GetApLayerByTagName("MainFlowPath")
            mfpFC = CType(lyrmfp.pLayer, IFeatureLayer).FeatureClass
            lyrmfp.Fields.UpdateFieldsIndex(mfpFC)

            ptDem = CType(CType(apLayers.GetApLayerByTagName(WSHDEMLYR).pLayer, IRasterLayer).Raster, IGeoDataset)

            ptFlow = CType(CType(apLayers.GetApLayerByTagName("FlowDirGrid").pLayer, IRasterLayer).Raster, IGeoDataset)
            ptFAC = CType(CType(apLayers.GetApLayerByTagName("FlowAccGrid").pLayer, IRasterLayer).Raster, IGeoDataset)

            ' DRAINID ties the three layers together. A watershed point's DRAINID, a drainage
            ' line's DRAINID and a main flow path's DRAINID are matched against the watershed's or
            ' catchment's HydroID.
            drainIDfldInd = lyrPt.Fields.GetApFieldByTagName("DRAINID").index
            drainIDfldName = lyrPt.Fields.GetApFieldByTagName("DRAINID").name
            hydroIDfldInd = lyrwshd.Fields.GetApFieldByTagName("HYDROID").index
            Dim outdrainFldIndex As Long = lyrdrl.Fields.GetApFieldByTagName("DRAINID").index
            hydroIDfldName = lyrCatment.Fields.GetApFieldByTagName("HYDROID").name

            Dim drainageFieldIndex As Long = lyrmfp.Fields.GetApFieldByTagName("DRAINID").index
            Dim drainageFieldName As String = lyrmfp.Fields.GetApFieldByTagName("DRAINID").name

            ' A new tracker is created only when the caller passes none; cancellation is checked
            ' once per watershed against it.
            If trackcancel Is Nothing Then trackcancel = New CancelTracker

            ' Produces a cursor over the selected watershed features, or over all of them when
            ' there is no selection, plus the count used in progress messages. A non-empty return
            ' string aborts before any edit starts.
            cancelMessage = ApConfig.GetSelectionFeatureLayer(selWtrshFL, watershedCur, wtrshdFeatCount, wtrshdSel, IsWtrshdSelSet)
            If Not cancelMessage = "" Then
                exMessage = ("Could not get the selection set for " & lyrwshd.Name & ",Operation cancelled!")
                Return Nothing
            End If

            Dim RasterDataset As IGeoDataset
            RasterDataset = ptFlow
            retVal = 0
            ' The flow direction raster sets the analysis extent, cell size and output workspace
            ' for all later raster work. Any message from the helper is treated as failure.
            currentRasterEnv = RasterHelper.SetNewDefaultEnvironment(RasterDataset, strMsg)
            If Not strMsg = "" Then
                Return 20003
            End If
            Dim cellsz As Double
            ' The mean cell size scales every distance tolerance below: the search buffer, the
            ' pour-point offset and the minimum output length.
            cellsz = RasterHelper.GetMeanCellSize(ptFlow, strMsg)
            If Not strMsg = "" Then
                Return 20003
            End If
            tmpspr = ptFlow.SpatialReference
            ApConfigWork.apProgMgr.SetMsg("Computing main flow path...")
            ' All main flow path deletes and inserts happen inside this edit session. It is closed
            ' and reopened after each stored feature and closed once more after the loop.
            gpUtilities.SetupEditSession(mfpFC)

            globFeatcount = 0

            wtrshdFeat = watershedCur.NextFeature

            Dim outWspaceName As String

            outWspaceName = currentRasterEnv.OutWorkspace.PathName
            ' Intermediate data goes to a file geodatabase beside the raster output workspace. It
            ' is opened when present and created otherwise. Without it the run stops with a
            ' message and the edit session closed.
            tmpWorkspace = apUtils.Try2OpenOrCreateFileGDB(outWspaceName, "AHNetTemp.gdb", ApConfigWork.pApProgMgr.pApp.hWnd, gdbExists, Nothing, True)


            Dim pworkspace1 As IWorkspace
            pworkspace1 = currentRasterEnv.OutWorkspace
            If tmpWorkspace Is Nothing Then
                exMessage = ("Could not create temp workspace " & outWspaceName & "AHNetTemp.gdb.")
                gpUtilities.CleanupEditSession(False)
                Exit Function
            End If
            ' Reuses an existing "Layers" feature dataset in the temp geodatabase. Otherwise it
            ' creates one with the first watershed's spatial reference, so a non-empty cursor is
            ' needed at this point.
            tmpDataset = CType(apUtils.GetDatasetByName(0, "", "", "Layers", esriDatasetType.esriDTFeatureDataset, tmpWorkspace), IFeatureDataset)
            If tmpDataset Is Nothing Then tmpDataset = apUtils.CreateDataset("Layers", tmpWorkspace, wtrshdFeat.ShapeCopy.SpatialReference)

            Dim shpPointName As String
            Dim pointFC As IFeatureClass
            Dim wshdptFC As IFeatureClass


            'add a temp output point feature layer
            shpPointName = apUtils.GetUniqueFeatureClassName(tmpDataset.Workspace, "HeadPoint")
            ' A uniquely named point class holds one temporary pour point per watershed. It is
            ' never emptied here, so it grows by one point for each watershed that reaches
            ' delineation.
            pointFC = apUtils.CreateDatasetFeatureClass(tmpDataset, shpPointName, ptFc.FeatureType, esriGeometryType.esriGeometryPoint, Nothing, Nothing, Nothing, "", "OID", "Shape", wtrshdFeat.ShapeCopy.SpatialReference, False, False, 0)
            While Not (wtrshdFeat Is Nothing)   'loop for each selected watershed polygon

                Dim bigWtrshdShp As ESRI.ArcGIS.Geometry.IGeometry = Nothing
                pCount = True
                ' -999 marks that no drainage line was found. It is tested later to choose the
                ' watershed polygon rather than a catchment as the raster extent.
                nodeID = -999
                globFeatcount += 1

                ApConfigWork.apProgMgr.SetMsg("Generating main flow path for feature " & globFeatcount & " of " & wtrshdFeatCount & "...")
                ' Cancellation is checked once per watershed. When cancelled, the function leaves
                ' with an empty exMessage and return value 0.
                If Not trackcancel.Continue Then
                    exMessage = ""
                    gpUtilities.CleanupEditSession(False)
                    Exit Function
                End If

                ' A watershed without a HydroID gets only an error message. The NextWshd block
                ' then reports it and moves on.
                anNodeID = wtrshdFeat.Value(hydroIDfldInd)
                If IsDBNull(anNodeID) Then
                    tempExMessage = "HydroID is not assigned to the drainage feature!"
                Else
                    'delete existing main flow path from outNodeID = anNodeID
                    drainQF = New QueryFilterClass
                    ' Re-running the tool replaces rather than duplicates results: existing main
                    ' flow paths with this DRAINID are deleted first. The value is inserted
                    ' unquoted, so DRAINID is compared as a number.
                    drainQF.WhereClause = (drainageFieldName & " = ") & anNodeID & ""
                    mfpCur = mfpFC.Search(drainQF, False)
                    Dim mfpDrainFeat As IFeature = mfpCur.NextFeature
                    While Not mfpDrainFeat Is Nothing
                        mfpDrainFeat.Delete()
                        mfpDrainFeat = mfpCur.NextFeature
                    End While
                    If Not mfpCur Is Nothing Then
                        Marshal.ReleaseComObject(mfpCur)
                        mfpCur = Nothing
                    End If

                    drainQF = New QueryFilterClass
                    drainQF.WhereClause = (drainIDfldName & " = ") & anNodeID
                    pointSearch = ptFc.Search(drainQF, False)
                    ' Only the first watershed point with a matching DRAINID is used. Any others
                    ' are ignored.
                    pointFeat = pointSearch.NextFeature()
                    If Not pointSearch Is Nothing Then
                        Marshal.ReleaseComObject(pointSearch)
                        pointSearch = Nothing
                    End If
                    If pointFeat Is Nothing Then
                        tempExMessage = ("There is no " & ptFc.AliasName & " feature having " & drainQF.WhereClause & ".")
                        GoTo NextWshd
                    End If

                    'Buffer WatersehdPointPoint shape.
                    Dim maxDrainArea As Double
                    Dim bufferedWshedPoint As ESRI.ArcGIS.Geometry.IGeometry
                    Dim bufferDistance As Double
                    Dim bufferFilter As ESRI.ArcGIS.Geodatabase.SpatialFilter
                    Dim polyBufferedWP As ITopologicalOperator
                    ' Half a cell reaches the lines passing through the point's cell. For example,
                    ' with 30-unit cells the buffer radius is 15.
                    bufferDistance = 0.5 * cellsz

                    bufferFilter = New ESRI.ArcGIS.Geodatabase.SpatialFilter
                    polyBufferedWP = pointFeat.ShapeCopy
                    bufferedWshedPoint = polyBufferedWP.Buffer(bufferDistance)
                    bufferedWshedPoint.SpatialReference = pointFeat.ShapeCopy.SpatialReference
                    bufferFilter.Geometry = bufferedWshedPoint
                    bufferFilter.GeometryField = drainLineFC.ShapeFieldName
                    ' With Crosses, only drainage lines that pass through the buffer's boundary
                    ' match. A line lying wholly inside the small buffer is not returned.
                    bufferFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelCrosses


                    'get drainlayer feature with a node as fromnode,if one search for feature having node as tonode, and if no featrures return nothing.
                    drainSpatialCur = drainLineFC.Search(bufferFilter, False)
                    drainFeat = drainSpatialCur.NextFeature
                    Dim nextminmaxID As Long = -999
                    ' The first crossing line seeds the maximum, so its OID is kept even when no
                    ' later line has a larger DRAINAREA. Of several crossing lines, the one with
                    ' the largest drainage area is taken as the main stem at the point.
                    If Not drainFeat Is Nothing Then
                        nextminmaxID = drainFeat.OID
                        maxDrainArea = drainFeat.Value(drainageFldInd)
                    End If
                    While Not drainFeat Is Nothing
                        nexminmax = drainFeat.Value(drainageFldInd)
                        If CDbl(nexminmax) > maxDrainArea Then
                            nextminmaxID = drainFeat.OID
                            maxDrainArea = CDbl(nexminmax)
                        End If
                        drainFeat = drainSpatialCur.NextFeature
                    End While
                    If Not drainSpatialCur Is Nothing Then
                        Marshal.ReleaseComObject(drainSpatialCur)
                        drainSpatialCur = Nothing
                    End If
                    Dim cordincoming As IPoint
                    ' With no drainage line at the point, the point itself becomes the pour point.
                    ' pCount is set to False for the longest flow path computation, and no
                    ' upstream walk is done.
                    If nextminmaxID = -999 Then
                        pCount = False
                        Dim drPoint As IPoint
                        drPoint = pointFeat.ShapeCopy
                        cordincoming = New PointClass
                        cordincoming.PutCoords(drPoint.X, drPoint.Y)
                        'call find main flow path with cord for which catchment(other catchment ) doesnt exisit and dont iterate.
                    Else
                        ' The chosen line is the starting segment. If nothing flows into its
                        ' FROMNODE, it is also the headwater line whose shape supplies the pour
                        ' point.
                        drainFeat = drainLineFC.GetFeature(nextminmaxID)
                        outNodeObj = drainFeat.Value(fromnodeFldIndex)
                        nodeID = drainFeat.Value(outdrainFldIndex)
                        cancurv = drainFeat.ShapeCopy

                        drainQF = New QueryFilterClass
                        drainQF.WhereClause = (tonodeFldName & " = ") & outNodeObj
                        drainCur = drainLineFC.Search(drainQF, False)
                        'locate drainFeature based on the tonode.
                        drainFeat = drainCur.NextFeature

                        Dim drainAreafreturned As Object
                        Dim dAFeatrfromnode As Double
                        dAFeatrfromnode = 0

                        Dim newcntr As Integer
                        newcntr = 0
                        ' Walks upstream one node per pass. Among the lines whose TONODE is the
                        ' current FROMNODE, the one with the largest DRAINAREA wins. When the
                        ' cursor runs out, the search repeats from the winner's FROMNODE. The walk
                        ' ends when a node has no incoming line, leaving cancurv and nodeID on
                        ' that headwater line.
                        While Not drainFeat Is Nothing
                            newcntr += 1
                            drainAreafreturned = drainFeat.Value(drainageFldInd)

                            ' A null DRAINAREA or FROMNODE anywhere on the path abandons this
                            ' watershed with a message rather than guessing a branch.
                            If IsDBNull(drainAreafreturned) Then
                                tempExMessage = ("DrainArea is not populated in the Drainage Line feature class!")
                                GoTo NextWshd
                            End If

                            If IsDBNull(outNodeObj) Then
                                tempExMessage = ("FromNode is not populated in the Drainage Line feature class!")
                                GoTo NextWshd
                            End If

                            ' The first line of each node's group sets the baseline
                            ' unconditionally. Later lines in the group replace it only when
                            ' strictly larger, so on equal areas the first line returned wins.
                            If newcntr = 1 Then
                                dAFeatrfromnode = drainAreafreturned
                                cancurv = drainFeat.ShapeCopy
                                nodeID = drainFeat.Value(outdrainFldIndex)
                                outNodeObj = drainFeat.Value(fromnodeFldIndex)
                                'reduces the rework
                            ElseIf newcntr > 1 Then
                                If CDbl(drainAreafreturned) > dAFeatrfromnode Then
                                    outNodeObj = drainFeat.Value(fromnodeFldIndex)
                                    dAFeatrfromnode = CDbl(drainAreafreturned)
                                    nodeID = drainFeat.Value(outdrainFldIndex)
                                    cancurv = drainFeat.ShapeCopy
                                End If
                            End If
                            drainFeat = drainCur.NextFeature
                            ' dAFeatrfromnode and newcntr are reset before querying the next node,
                            ' so the new group's first line is compared against nothing from the
                            ' previous node.
                            If drainFeat Is Nothing Then
                                If Not drainCur Is Nothing Then
                                    Marshal.ReleaseComObject(drainCur)
                                    drainCur = Nothing
                                End If
                                newcntr = 0
                                dAFeatrfromnode = 0
                                drainQF = New QueryFilterClass
                                drainQF.WhereClause = (tonodeFldName & " = ") & outNodeObj
                                drainCur = drainLineFC.Search(drainQF, False)
                                'locate drainFeature based on the tonode.
                                drainFeat = drainCur.NextFeature
                            End If
                        End While

                        cordincoming = New PointClass
                        ' The pour point sits a quarter cell along the headwater line from its
                        ' start. With 30-unit cells that is 7.5 units in, which keeps it on the
                        ' line just inside its upstream end.
                        cancurv.QueryPoint(esriSegmentExtension.esriNoExtension, (0.25 * cellsz), False, cordincoming)
                    End If

                    ' The raster extent is clipped to the watershed polygon's envelope when no
                    ' line was found. Otherwise it is clipped to the catchment whose HydroID
                    ' equals the headwater line's DRAINID. If no such catchment exists, the extent
                    ' is left unchanged.
                    If nodeID = -999 Then
                        currentRasterEnv.SetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, wtrshdFeat.Extent.Envelope, ptFlow)
                        'restor the default environment
                        currentRasterEnv.SetAsNewDefaultEnvironment()

                    Else
                        catSpatialFilter = True
                        drainQF = New QueryFilterClass
                        drainQF.WhereClause = (hydroIDfldName & " = ") & nodeID
                        catCur = catFC.Search(drainQF, False)
                        catFeat = catCur.NextFeature
                        If Not catCur Is Nothing Then
                            Marshal.ReleaseComObject(catCur)
                            catCur = Nothing
                        End If
                        If Not catFeat Is Nothing Then
                            currentRasterEnv.SetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, catFeat.Extent.Envelope, ptFlow)
                            'restor the default environment
                            currentRasterEnv.SetAsNewDefaultEnvironment()
                        End If
                    End If

                    ' The pour point is stored as a feature because the hydrology operation needs
                    ' a feature-based source rather than a bare geometry.
                    tempNode = pointFC.CreateFeature
                    tempNode.Shape = cordincoming
                    tempNode.Store()

                    drainQF = New QueryFilterClass
                    ' The descriptor restricts the temp point class to the single point just
                    ' stored, with OID as the value field, so the delineation uses only this
                    ' watershed's pour point.
                    drainQF.WhereClause = pointFC.OIDFieldName & "=" & tempNode.OID
                    wtrshdClassDesc = New FeatureClassDescriptor
                    wtrshdClassDesc.Create(pointFC, drainQF, pointFC.OIDFieldName)
                    Dim featrctrDesc As IGeoDataset
                    featrctrDesc = wtrshdClassDesc


                    Dim watershedOutput As ESRI.ArcGIS.Geodatabase.IGeoDataset = Nothing
                    Dim myhyp As ESRI.ArcGIS.SpatialAnalyst.IHydrologyOp
                    Dim fdirectiongrid As ESRI.ArcGIS.Geodatabase.IGeoDataset
                    Dim fAccuGridDataset As ESRI.ArcGIS.Geodatabase.IGeoDataset

                    fdirectiongrid = ptFlow
                    myhyp = New ESRI.ArcGIS.SpatialAnalyst.RasterHydrologyOpClass
                    fAccuGridDataset = ptFAC
                    Try
                        ' Delineates the area draining to the pour point on the flow direction
                        ' grid within the extent set above. An exception skips to the next
                        ' watershed with a message naming the watershed's OID.
                        watershedOutput = myhyp.Watershed(fdirectiongrid, featrctrDesc)
                    Catch ex As Exception
                        tempExMessage = "Error when delineating bigwatershed. Make sure the watershed point associated to watershed with OID=" & wtrshdFeat.OID & " is correct." & vbCrLf & ex.Message & "."
                        If wtrshdClassDesc IsNot Nothing Then
                            Marshal.ReleaseComObject(wtrshdClassDesc)
                            wtrshdClassDesc = Nothing
                        End If
                        GoTo NextWshd
                    End Try

                    If wtrshdClassDesc IsNot Nothing Then
                        Marshal.ReleaseComObject(wtrshdClassDesc)
                        wtrshdClassDesc = Nothing
                    End If

                    ' Builds the longest flow path geometry from the delineated raster, DEM, flow
                    ' direction and flow accumulation, passing numCells rounded to a whole number.
                    ' A null result with a message counts as this watershed's failure.
                    bigWtrshdShp = ApConfigWSHP.ComputeLFPUSGSMethod(watershedOutput, ptDem, fdirectiongrid, fAccuGridDataset, CLng(numCells), tmpWorkspace, pCount, tempExMessage, pworkspace1, Nothing, False)

                End If
NextWshd:
                ' Each failure is prefixed with the watershed's OID and appended on its own line,
                ' so one run can report several watersheds. tempExMessage is cleared only after
                ' being reported.
                If bigWtrshdShp Is Nothing AndAlso Not tempExMessage = "" Then
                    tempExMessage = ("Error processing area with OID= " & wtrshdFeat.OID & ": " & tempExMessage)
                    If exMessage = "" Then
                        exMessage = tempExMessage
                    Else
                        exMessage = exMessage & vbCrLf & tempExMessage
                    End If

                    tempExMessage = ""
                End If


                If Not bigWtrshdShp Is Nothing Then


                    Dim featCtr As Integer
                    Dim strTag As String
                    Dim basinOutline As ICurve
                    Dim bigWtrshdLine As ICurve
                    Dim prePoint As IPoint
                    Dim theDist As Double
                    Dim bAftAftr As Double
                    Dim atRight As Boolean
                    Dim wshdptFeat As IFeature

                    Dim outputLine As ICurve
                    basinOutline = bigWtrshdShp
                    prePoint = pointFeat.ShapeCopy
                    nearPoint = New PointClass
                    ' Finds the point on the flow path nearest the watershed point and its
                    ' distance along the curve from the curve's start.
                    basinOutline.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, prePoint, False, nearPoint, theDist, bAftAftr, atRight)
                    ' Keeps the part of the path from its start up to the watershed point,
                    ' dropping anything beyond the point.
                    basinOutline.GetSubcurve(0, theDist, False, outputLine)
                    ' A piece shorter than 1/100 of a cell is treated as empty. With 30-unit cells
                    ' anything under 0.3 units is dropped, and the feature is still created with a
                    ' null shape.
                    If outputLine.Length < cellsz / 100.0# Then outputLine = Nothing
                    Dim existwshd As IFeature
                    existwshd = mfpFC.CreateFeature
                    ' The new feature carries the watershed's HydroID as DRAINID, which is also
                    ' what the delete step at the top of the loop matches on the next run.
                    existwshd.Value(drainageFieldIndex) = anNodeID
                    existwshd.Shape = outputLine
                    existwshd.Store()

                    'IS an edit session needed?
                    gpUtilities.CleanupEditSession(False)
                    gpUtilities.SetupEditSession(mfpFC)

                End If
                If Not drainCur Is Nothing Then
                    Marshal.ReleaseComObject(drainCur)
                    drainCur = Nothing
                End If
                ' Clears the mask and rebuilds the default environment from the flow direction
                ' raster, so the next watershed does not inherit this one's extent.
                If Not (currentRasterEnv Is Nothing) Then
                    currentRasterEnv.Mask = Nothing
                    currentRasterEnv = apUtils.SetAnalysisEnvironment(ptFlow, Nothing)
                    currentRasterEnv.SetAsNewDefaultEnvironment()
                End If
                wtrshdFeat = watershedCur.NextFeature
            End While
            gpUtilities.CleanupEditSession(False)
            Dim gp As New GeoProcessorClass
            Dim pGPParamArray As New VarArray
            pGPParamArray.Add(lyrmfp.FullDataPathFC)
            pGPParamArray.Add("OVERWRITE_NO")
            ' After all edits are saved, the HydroID assignment tool runs on the main flow path
            ' feature class with OVERWRITE_NO, using the same cancel tracker.
            DirectCast(gp, IGeoProcessor).Execute("AssignHydroID_archydro", pGPParamArray, trackcancel)
        Catch ex As Exception

            ' An unexpected exception ends the whole run. exMessage is overwritten with the full
            ' exception text, replacing any per-watershed messages gathered so far, and the edit
            ' session is cleaned up with True instead of False.
            exMessage = ex.ToString
            gpUtilities.CleanupEditSession(True)
        Finally
            ' COM objects are released explicitly so the geodatabase and cursor locks do not wait
            ' for garbage collection. Each is set to Nothing once released.
            If Not mfpCur Is Nothing Then Marshal.ReleaseComObject(mfpCur) : mfpCur = Nothing
            If Not pointSearch Is Nothing Then Marshal.ReleaseComObject(pointSearch) : pointSearch = Nothing
            If Not catCur Is Nothing Then Marshal.ReleaseComObject(catCur) : catCur = Nothing
            If Not wtrshdClassDesc Is Nothing Then Marshal.ReleaseComObject(wtrshdClassDesc) : wtrshdClassDesc = Nothing
            If Not drainCur Is Nothing Then Marshal.ReleaseComObject(drainCur) : drainCur = Nothing
            If Not drainSpatialCur Is Nothing Then Marshal.ReleaseComObject(drainSpatialCur) : drainCur = Nothing
            If Not watershedCur Is Nothing Then Marshal.ReleaseComObject(watershedCur) : watershedCur = Nothing
            ' The mask is cleared and the environment made the default again before release, so
            ' later raster operations in the session do not keep this run's settings.
            If Not currentRasterEnv Is Nothing Then currentRasterEnv.Mask = Nothing : currentRasterEnv.SetAsNewDefaultEnvironment() : Marshal.ReleaseComObject(currentRasterEnv) : currentRasterEnv = Nothing
            If Not tmpDataset Is Nothing Then Marshal.ReleaseComObject(tmpDataset) : tmpDataset = Nothing
            If Not tmpWorkspace Is Nothing Then Marshal.ReleaseComObject(tmpWorkspace) : tmpWorkspace = Nothing
        End Try
    End Function


End Class
