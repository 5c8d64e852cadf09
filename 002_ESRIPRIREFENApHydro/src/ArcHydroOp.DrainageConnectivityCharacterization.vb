' Links pitted drainage areas into the HydroEdge network by writing Boundary Link edges across
' drainage boundaries, adding boundary and sink node junctions to HydroJunction and copying each
' link into BoundaryDrainageLine. Layers and field positions are resolved from ApLayers by tag,
' eligible boundaries come from the layer selection or the whole class, and very large sets are
' split into fishnet parts that each run as one loop iteration. Within an iteration the first pass
' fills two scratch point classes, Spatial Analyst tools turn the snap points into connected line
' features, and the second pass joins those lines to the stored lowest vertices and sets ISDONE.
' One point-key dictionary spans all iterations, so no second junction is added at a rounded
' location that already has one. The geoprocessor's output settings, Extent and SnapRaster are
' saved before they are changed and written back in the Finally block.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Analyst3D

Partial Public Class ArcHydroOp

    ''' <summary>
    ''' This operation computes the drainage connectivity attribute of the HydroJunction feature class.
    ''' </summary>
    Public Shared Function DrainageConnectivityCharacterization(ByVal apLayers As ApLayers, ByVal debug As Integer, ByRef trackcancel As ITrackCancel, ByRef messages As IGPMessages, ByRef exMessage As String, Optional ByVal maxInputFeaturesToProcess As Integer = 200000, Optional ByVal FishNetRowColumnCountDivider As Integer = 400) As String
        ' Runs two passes per iteration. The first pass visits each eligible boundary that
        ' touches a pitted drainage area: it adds boundary and sink junctions, writes straight
        ' Boundary Links where no cost path is needed, and stores snap points and the
        ' boundary's lowest vertex. Cost path tools then trace paths from the snap points over
        ' the flow direction grid. The second pass turns each path into a Boundary Link edge
        ' and boundary drainage line and marks the boundary done. Returns a success text, an
        ' error text (also placed in exMessage), or an empty string when cancelled.
        Dim pDrawatFeatureCursor1 As IFeatureCursor = Nothing
        ' Search cursors for the drainage areas named by FEATUREID1 and FEATUREID2 of a DrainConn
        ' row. Each is released as soon as its first feature has been read, and the Finally block
        ' releases any cursor still held when an exception interrupts that step.
        Dim pDrawatFeatureCursor2 As IFeatureCursor = Nothing
        Dim pFeatureCursorENF As IFeatureCursor = Nothing
        Dim pFeatureCursorENT As IFeatureCursor = Nothing
        ' Search cursor over DrainagePoint, opened once for each pitted side of a boundary to find
        ' the drain point whose DRAINID equals the drainage area's HydroID, and released after
        ' each lookup.
        Dim drainPointFeatureCursor As IFeatureCursor = Nothing
        ' Update cursor over the eligible boundaries. The first pass reads it to the end, and
        ' before the second pass it is replaced by a new update cursor with the same filter, so
        ' both passes visit the same boundaries and the second one can write ISDONE.
        Dim featureCursor As IFeatureCursor = Nothing
        Dim drainageAreaFeatureClass As IFeatureClass = Nothing
        Dim boundaryFeatureClass As IFeatureClass = Nothing
        Dim drainPointFeatureClass As IFeatureClass = Nothing
        Dim hydroEdgeFC As IFeatureClass = Nothing
        ' Spatial reference of HydroEdge, taken once. Cost path edges are projected into it before
        ' insertion, while the straight links of the first pass are inserted as built, without
        ' projection.
        Dim pSptialReference As ISpatialReference = Nothing
        Dim hydroJunctionFeatureClass As IFeatureClass = Nothing
        Dim pBoundaryDrainageLineLayer As IFeatureLayer = Nothing
        Dim pBoundaryDrainageLineFC As IFeatureClass = Nothing

        Dim pDemSurface As ESRI.ArcGIS.Geodatabase.ISurface = Nothing
        Dim pRasterSurface As IRasterSurface = Nothing
        Dim pRasterBandCollection As ESRI.ArcGIS.DataSourcesRaster.IRasterBandCollection = Nothing

        ' DrainConn table: for each boundary, found by FEATUREID, it names the drainage areas on
        ' its two sides in FEATUREID1 and FEATUREID2, where -1 marks a side the code skips.
        Dim drainConnTable As ITable = Nothing
        Dim cursor As ICursor = Nothing

        ' Selection interface cast from the boundary feature layer. It is narrowed to the eligible
        ' boundaries during the run and given back its starting selection set at the end.
        Dim drainageAreaFeatureSelection As IFeatureSelection = Nothing
        ' Selection set of the boundary layer for the current fishnet part. It is only filled when
        ' more than one iteration runs, where it opens the part's update cursors and counts the
        ' part's OIDs.
        Dim drawatFeatureSelectionSet As ISelectionSet2 = Nothing

        ' Progress bar taken from trackcancel by a cast. If the cast fails it keeps its earlier
        ' value, so with no progressor it stays Nothing and every progress call is skipped.
        Dim stepProgressor As IStepProgressor = Nothing
        Dim gpUtil As IGPUtilities2 = Nothing

        Dim hydroJunctionFeatureCursor As IFeatureCursor = Nothing
        Dim hydroEdgeFeatureCursor As IFeatureCursor = Nothing
        Dim hydroEdgeFeatureCursor2 As IFeatureCursor = Nothing

        Dim boundaryFeature As IFeature = Nothing
        Dim drainPointFeature As IFeature = Nothing

        ' Raster analysis environment built from the flow direction grid. It is rebuilt with a
        ' narrowed extent for every drainage area that is snapped, reset before each rebuild, and
        ' built once more from the grid before the cost path tools run.
        Dim pRExtEnv As IRasterAnalysisEnvironment = Nothing

        ' Vertices of the current boundary, read from a copy of its shape and searched for the
        ' vertex with the lowest Z.
        Dim pPtColl As IPointCollection = Nothing
        Dim pPtColl2 As IGeometryCollection = Nothing
        Dim pDAPt As IPoint = Nothing
        Dim pDAPtMinZ As Double
        Dim iDAPt As Long
        Dim DAMinPt As IPoint = Nothing
        Dim pDist As ESRI.ArcGIS.SpatialAnalyst.IDistanceOp = Nothing
        ' Snapped locations in the first and second drainage areas of a boundary. In the second
        ' pass snapPoint is reused to hold each stored snap point read back from the scratch
        ' class.
        Dim snapPoint As IPoint = Nothing
        Dim snapPoint2 As IPoint = Nothing
        Dim thePolyline As ICurve = Nothing
        Dim thePolyline2 As ICurve = Nothing
        Dim pLinePtColl As IPointCollection = Nothing
        Dim dDistAcross As Double
        Dim bRightSide As Boolean
        Dim pNearestPt As IPoint = Nothing
        Dim pCurve As ICurve = Nothing
        Dim pCurveCopy As ICurve = Nothing

        Dim pRasProp As ESRI.ArcGIS.DataSourcesRaster.IRasterProps = Nothing
        Dim drawatPolyline As IPolyline = Nothing
        Dim pLine As IPolyline = Nothing

        ' Map from a point key, X and Y each formatted with snapPtStr and joined by a comma, to an
        ' ID. Only the keys are consulted in this method, through ContainsKey, to decide whether a
        ' junction already stands at a location; the values added here are the boundary HydroID or
        ' the drainage area HydroID that produced the junction.
        Dim dictSP As Dictionary(Of String, Integer) = Nothing
        Dim gp As IGeoProcessor = Nothing
        ' Point collection view of the edge being built in the second pass; vertices appended to
        ' it extend pathCurve, whose collection it is.
        Dim pathPtColl As IPointCollection = Nothing
        Dim drainPointPt As IPoint = Nothing
        Dim boolLocal As Boolean
        Dim projectWorkspace As IWorkspace = Nothing
        ' Scratch point classes recreated under new names in every iteration: SnappointPts holds
        ' the snap points that need cost paths, and pathFC holds one lowest boundary vertex per
        ' processed boundary.
        Dim SnappointPts As IFeatureClass = Nothing
        Dim pathFC As IFeatureClass = Nothing
        Dim addOutputsToMap As Boolean
        Dim overwriteOutput As Boolean
        ' Line features produced by StreamToFeature from the cost path links, opened from the
        ' edgepaths path; their FROM_NODE and TO_NODE values chain the lines for the downstream
        ' walk.
        Dim costPathFC As IFeatureClass = Nothing
        Dim junctionQueryFilter As IQueryFilter = Nothing
        Dim junctionCursor As IFeatureCursor = Nothing
        Dim junctionFeature As IFeature = Nothing
        Dim nextPathFeature As IFeature = Nothing
        Dim nextPathCursor As IFeatureCursor = Nothing
        Dim pQueryPoint As IPoint = Nothing
        Dim nextPathQueryFilter As IQueryFilter = Nothing
        Dim pathQueryFilter As IQueryFilter = Nothing
        Dim pathPolyline As IPolyline = Nothing
        ' Geoprocessor Extent and SnapRaster values captured just before the cost path stage
        ' changes them. They remain Nothing when no iteration reaches that stage, and the Finally
        ' block writes them back in either case.
        Dim savedSnapRaster As String = Nothing
        Dim savedExtent As String = Nothing
        ' Full path of the edgepaths feature class. It is set to an empty string after a
        ' successful delete, so an iteration that skips the cost path stage does not delete it a
        ' second time.
        Dim edgePathsFC As String = Nothing
        ' Number of boundaries between progress bar steps, recomputed for each pass from that
        ' pass's count.
        Dim cStepProgressor As Integer
        Dim pathCursor As IFeatureCursor = Nothing
        ' Number of cost path lines that GDBHelper.SpatialQuery reports for the current snap
        ' point's buffer; it decides between taking the single line, scanning several, and taking
        ' none.
        Dim pathCount As Long
        Dim pathFeature As IFeature = Nothing
        Dim pOutPoint As IPoint = Nothing
        Dim dDistFromCurve As Double
        Dim dDistAlongCurve As Double
        Dim pathCurve As ICurve = Nothing
        Dim pathPoint As IPoint = Nothing

        'layers
        Dim drawatLayer As ApLayer
        Dim boundaryLayer As ApLayer
        Dim boundaryFeatureLayer As IFeatureLayer
        Dim drainPointFeatureLayer As IFeatureLayer
        Dim hydroEdgeFCLayer As ApLayer
        Dim hydroJunctionFCLayer As ApLayer
        Dim junctionGeoDataset As IGeoDataset
        Dim boundaryLineApLayer As ApLayer
        Dim flowDirLayer As ApLayer
        Dim flowDirRasterLayer As IRasterLayer
        Dim pFlowDirGrid As IGeoDataset
        Dim demLayer As IRasterLayer
        Dim drainConnLayer As ApLayer

        ' Counter reused for several counts in turn: the eligible boundaries overall, then those
        ' of the current fishnet part, then the boundaries visited by the first pass, and finally
        ' the boundaries handled by the second pass. Messages and progress ranges read whichever
        ' count it holds at that moment.
        Dim TOTALSELECTIONINTERNAL As Long
        Dim queryFilter As IQueryFilter
        Dim drainageAreaSelectionSet As ISelectionSet2
        Dim selectionSet As ISelectionSet2
        ' Denominator for the start-up message: the size of the user's selection when there is
        ' one, otherwise the feature count of the whole boundary class.
        Dim totalSelectedFeatures As Long

        'field names and indexes
        Dim drawatCP_name As String
        Dim Featureid1_name As String
        Dim Featureid2_name As String
        Dim iDrawatFidIdx As Integer
        Dim pDrawatLyrIsPittedFiledIdx As Integer
        Dim pHydroID As String
        Dim featureID1Idx As Integer
        Dim featureID2Idx As Integer
        Dim drainIDName As String
        Dim edgeDrainIDIdx As Integer
        Dim edgeFlowDirIdx As Integer
        Dim edgeFTypeIdx As Integer
        Dim edgeTypeIdx As Integer
        Dim edgeEnabledIdx As Integer
        Dim nextDownIDIdx As Integer
        Dim ftypeIdx As Integer
        Dim enabledIdx As Integer
        Dim ancillaryRoleIdx As Integer
        Dim schemaRoleIdx As Integer
        Dim junctionPlacementDescIdx As Integer
        Dim hydraulicTypeDescIdx As Integer
        Dim elevationIdx As Integer
        Dim linkIDIdx As Integer
        Dim linkDrainIDIdx As Integer
        Dim linkFTypeIdx As Integer
        Dim iBoundarFidIdx As Integer
        Dim iIsIncludedIdx As Integer
        Dim iIsDoneIdx As Integer
        Dim featureIDIdx As Integer
        Dim junctionHydroIDName As String
        ' Fishnet part being processed, from 1 to numberOfIterations; it is also the key used to
        ' read that part's OID list.
        Dim iter As Integer

        Dim hydroJunctionFeatureBuffer As IFeatureBuffer
        Dim hydroEdgeFeatureBuffer As IFeatureBuffer
        Dim boundaryLineFeatureCursor As IFeatureCursor
        Dim boundaryLineFeatureBuffer As IFeatureBuffer
        Dim snapPointFeatureCursor As IFeatureCursor
        Dim snapPointFeatureBuffer As IFeatureBuffer
        Dim pathFeatureCursor As IFeatureCursor
        Dim pathFeatureBuffer As IFeatureBuffer

        Dim boundaryID As Object
        Dim featureID1Value As Object
        Dim featureID2Value As Object
        Dim junctionIDValue As Object
        ' In the second pass, whether the snap point being processed came from a pitted drainage
        ' area; it decides whether the downstream walk looks for an ending junction.
        Dim isPitted As Boolean
        Dim DrainageAreaIsPittedClass As Object
        ' Flags for the FEATUREID1 side (Class) and the FEATUREID2 side (Link) of the boundary.
        ' Both are cleared at the top of each boundary and set only when the drainage area on that
        ' side has ISPITTED equal to 1.
        Dim pDABoundaryLayerIsPittedClass As Boolean
        Dim DrainageAreaIsPittedLink As Object
        Dim pDABoundaryLayerIsPittedLink As Boolean
        Dim drainageArea1Feature As IFeature
        Dim drainageArea2Feature As IFeature
        Dim snapptBuffer As ITopologicalOperator
        ' Flow direction grid cell size and its square, set at the start of each iteration; both
        ' are in the grid's map units.
        Dim cellSize As Double
        Dim cellArea As Double
        Dim drainAreaShape As IArea
        Dim drainConnRow As IRow
        ' Boundaries since the last flush of the insert cursors; the first pass flushes at 10000
        ' and the second at 500.
        Dim flushCounter As Long
        ' Boundaries read by the first pass in the current iteration, including those without a
        ' DrainConn row or a pitted side; it is reported after the pass.
        Dim iTotalNumRecs As Long
        ' Boundary sides where the snapped cell coincided with the drain point, so a straight link
        ' was written instead of a snap point. Together with the snap point count it decides
        ' whether HydroIDs are assigned.
        Dim cntDPT As Integer
        Dim sPt As String
        Dim snapPtStr As String = "0.000"
        Dim vArr As IVariantArray
        Dim pApUtilsG As ApUtilsGen
        Dim pTmpPt As IPoint
        Dim maxDist As Double
        Dim snapPtFullStr As String
        Dim snapPointDrainIDIdx As Long
        Dim snapPointFeatureIDIdx As Long
        Dim snapPointIsPittedIdx As Long
        Dim snapPointJunctionIDIdx As Long
        Dim rasterWorkspace As String
        Dim outputWorkspace As IWorkspace
        Dim snappointFCName As String
        Dim pathFCName As String
        Dim pathFeatureIDIdx As Long
        Dim snapPointQueryFilter As IQueryFilter
        Dim searchShape As IGeometry
        Dim isFound As Boolean
        Dim extentStr As String
        ' Stays 1 unless the fishnet split runs and returns a table; then it equals the number of
        ' parts in that table.
        Dim numberOfIterations As Integer = 1
        ' Reference time for the dt values. GetDSMsg divides tick differences by 10000000, the
        ' number of 100-nanosecond ticks in a second.
        Dim beginTicks As Long = DateTime.Now.Ticks
        Dim startTicks As Long
        ' Set once the reclassified flow direction grid exists, so later iterations reuse it
        ' rather than building it again.
        Dim pCostModifiedFDGridCreated As Boolean
        Dim flowDirModifiedGrid As String
        Dim snapPathDir As String
        Dim pathFCNamePath As String
        Dim costPathGrid As String
        Dim snapPointGrid As String
        Dim costPathLinkGrid As String
        ' Every path from GetTempFileName is kept here so the Finally block can delete those files
        ' whether the run succeeds, fails or is cancelled.
        Dim tempFiles As New List(Of String)

        Try
            ' The flag and grid path start cleared, so the final clean up deletes the reclassified
            ' grid only if an iteration created it.
            pCostModifiedFDGridCreated = False
            flowDirModifiedGrid = ""
            pApUtilsG = New ApUtilsGen()
            ' Created near the top because both the Catch and the Finally block call
            ' CleanupEditSession on it.
            gpUtil = New GPUtilitiesClass()

            ' Each layer is found by its tag, its configured field names are refreshed against the
            ' real class with UpdateFieldsIndex, and positions are then taken with FindField,
            ' which gives -1 for a name the class lacks.
            drawatLayer = apLayers.GetApLayerByTagName("DrainageArea")
            drainageAreaFeatureClass = CType(drawatLayer.pLayer, IFeatureLayer).FeatureClass
            drawatLayer.Fields.UpdateFieldsIndex(drainageAreaFeatureClass)
            ' Position of JUNCTIONID in DrainageArea. For a side that is not pitted, its value is
            ' stored on the snap point and later used to find the HydroJunction where the cost
            ' path stops.
            iDrawatFidIdx = drainageAreaFeatureClass.FindField(drawatLayer.Fields.GetApFieldByTagName("JUNCTIONID").Name)
            pDrawatLyrIsPittedFiledIdx = drainageAreaFeatureClass.FindField(drawatLayer.Fields.GetApFieldByTagName("ISPITTED").Name)
            ' Name, not position, of the drainage area HydroID field; it builds the lookups by
            ' FEATUREID1 and FEATUREID2.
            pHydroID = drawatLayer.Fields.GetApFieldByTagName("HYDROID").Name

            boundaryLayer = apLayers.GetApLayerByTagName("DrainageBoundary")
            boundaryFeatureLayer = CType(boundaryLayer.pLayer, IFeatureLayer)
            boundaryFeatureClass = boundaryFeatureLayer.FeatureClass
            boundaryLayer.Fields.UpdateFieldsIndex(boundaryFeatureClass)
            Dim dataset As IDataset = CType(boundaryFeatureClass, IDataset)
            ' The boundary HydroID becomes boundaryID, the key that ties DrainConn rows, path
            ' points, snap points and LINKID values back to their boundary.
            iBoundarFidIdx = boundaryFeatureClass.FindField(boundaryLayer.Fields.GetApFieldByTagName("HYDROID").Name)
            iIsIncludedIdx = boundaryFeatureClass.FindField(boundaryLayer.Fields.GetApFieldByTagName("ISINCLUDED").Name)
            ' Position of ISDONE, written as 1 once the second pass has handled a boundary.
            iIsDoneIdx = boundaryFeatureClass.FindField(boundaryLayer.Fields.GetApFieldByTagName("ISDONE").Name)

            Dim drainPointLayer As ApLayer = apLayers.GetApLayerByTagName("DrainagePoint")
            drainPointFeatureLayer = CType(drainPointLayer.pLayer, IFeatureLayer)
            drainPointFeatureClass = drainPointFeatureLayer.FeatureClass
            drainPointLayer.Fields.UpdateFieldsIndex(drainPointFeatureClass)
            ' Name of the DrainagePoint field matched against a drainage area HydroID when looking
            ' for a sink's drain point.
            drainIDName = drainPointLayer.Fields.GetApFieldByTagName("DRAINID").Name

            hydroEdgeFCLayer = apLayers.GetApLayerByTagName("HydroEdge")
            hydroEdgeFC = CType(hydroEdgeFCLayer.pLayer, IFeatureLayer).FeatureClass
            hydroEdgeFCLayer.Fields.UpdateFieldsIndex(hydroEdgeFC)
            pSptialReference = CType(hydroEdgeFC, IGeoDataset).SpatialReference
            ' Positions of the HydroEdge attributes set on every Boundary Link inserted by either
            ' pass.
            edgeDrainIDIdx = hydroEdgeFC.FindField(hydroEdgeFCLayer.Fields.GetApFieldByTagName("DRAINID").Name)
            edgeFlowDirIdx = hydroEdgeFC.FindField(hydroEdgeFCLayer.Fields.GetApFieldByTagName("FLOWDIR").Name)
            edgeFTypeIdx = hydroEdgeFC.FindField(hydroEdgeFCLayer.Fields.GetApFieldByTagName("FTYPE").Name)
            edgeTypeIdx = hydroEdgeFC.FindField(hydroEdgeFCLayer.Fields.GetApFieldByTagName("EDGETYPE").Name)
            edgeEnabledIdx = hydroEdgeFC.FindField(hydroEdgeFCLayer.Fields.GetApFieldByTagName("ENABLED").Name)

            hydroJunctionFCLayer = apLayers.GetApLayerByTagName("HydroJunction")
            hydroJunctionFeatureClass = CType(hydroJunctionFCLayer.pLayer, IFeatureLayer).FeatureClass
            hydroJunctionFCLayer.Fields.UpdateFieldsIndex(hydroJunctionFeatureClass)
            junctionGeoDataset = CType(hydroJunctionFeatureClass, IGeoDataset)
            ' Positions of the HydroJunction attributes written on the boundary and sink node
            ' junctions created in the first pass.
            nextDownIDIdx = hydroJunctionFeatureClass.FindField(hydroJunctionFCLayer.Fields.GetApFieldByTagName("NEXTDOWNID").Name)
            ftypeIdx = hydroJunctionFeatureClass.FindField(hydroJunctionFCLayer.Fields.GetApFieldByTagName("FTYPE").Name)
            enabledIdx = hydroJunctionFeatureClass.FindField(hydroJunctionFCLayer.Fields.GetApFieldByTagName("ENABLED").Name)
            ancillaryRoleIdx = hydroJunctionFeatureClass.FindField(hydroJunctionFCLayer.Fields.GetApFieldByTagName("ANCILLARYROLE").Name)
            schemaRoleIdx = hydroJunctionFeatureClass.FindField(hydroJunctionFCLayer.Fields.GetApFieldByTagName("SCHEMAROLE").Name)
            junctionPlacementDescIdx = hydroJunctionFeatureClass.FindField(hydroJunctionFCLayer.Fields.GetApFieldByTagName("JUNCTION_PLACEMENT_DESC").Name)
            hydraulicTypeDescIdx = hydroJunctionFeatureClass.FindField(hydroJunctionFCLayer.Fields.GetApFieldByTagName("HYDRAULIC_TYPE_DESC").Name)
            elevationIdx = hydroJunctionFeatureClass.FindField(hydroJunctionFCLayer.Fields.GetApFieldByTagName("ELEV").Name)
            junctionHydroIDName = hydroJunctionFCLayer.Fields.GetApFieldByTagName("HYDROID").Name

            boundaryLineApLayer = apLayers.GetApLayerByTagName("BoundaryDrainageLine")
            pBoundaryDrainageLineLayer = CType(boundaryLineApLayer.pLayer, IFeatureLayer)
            pBoundaryDrainageLineFC = pBoundaryDrainageLineLayer.FeatureClass
            boundaryLineApLayer.Fields.UpdateFieldsIndex(pBoundaryDrainageLineFC)
            ' Positions of the BoundaryDrainageLine fields: LINKID takes the boundary HydroID and
            ' DRAINID the drainage area HydroID.
            linkIDIdx = pBoundaryDrainageLineFC.FindField(boundaryLineApLayer.Fields.GetApFieldByTagName("LINKID").Name)
            linkDrainIDIdx = pBoundaryDrainageLineFC.FindField(boundaryLineApLayer.Fields.GetApFieldByTagName("DRAINID").Name)
            linkFTypeIdx = pBoundaryDrainageLineFC.FindField(boundaryLineApLayer.Fields.GetApFieldByTagName("FTYPE").Name)

            ' The DEM layer is what the snapping helper receives, together with each drainage area
            ' polygon and the cell size.
            demLayer = CType(apLayers.GetApLayerByTagName("DEM").pLayer, IRasterLayer)
            Dim demRaster As IRaster = demLayer.Raster
            pRasterSurface = New RasterSurfaceClass()
            pRasterBandCollection = CType(demRaster, ESRI.ArcGIS.DataSourcesRaster.IRasterBandCollection)
            pRasterSurface.RasterBand = pRasterBandCollection.Item(0)
            pDemSurface = CType(pRasterSurface, ESRI.ArcGIS.Geodatabase.ISurface)

            flowDirLayer = apLayers.GetApLayerByTagName("FlowDirGrid")
            flowDirRasterLayer = CType(flowDirLayer.pLayer, IRasterLayer)
            ' Flow direction raster as a dataset: it seeds each raster environment and gives the
            ' cell size and extent, while its layer's name and path feed the geoprocessing tools.
            pFlowDirGrid = CType(flowDirRasterLayer.Raster, IGeoDataset)

            drainConnLayer = apLayers.GetApLayerByTagName("DrainConn")
            drainConnTable = drainConnLayer.pTable
            drainConnLayer.Fields.UpdateFieldsIndex(drainConnTable)
            featureIDIdx = drainConnTable.FindField(drainConnLayer.Fields.GetApFieldByTagName("FEATUREID").Name)
            featureID1Idx = drainConnTable.FindField(drainConnLayer.Fields.GetApFieldByTagName("FEATUREID1").Name)
            featureID2Idx = drainConnTable.FindField(drainConnLayer.Fields.GetApFieldByTagName("FEATUREID2").Name)

            ' Field names used in the DrainConn where clauses and to name the attribute indexes
            ' created below.
            drawatCP_name = drainConnLayer.Fields.GetApFieldByTagName("FEATUREID").Name
            Featureid1_name = drainConnLayer.Fields.GetApFieldByTagName("FEATUREID1").Name
            Featureid2_name = drainConnLayer.Fields.GetApFieldByTagName("FEATUREID2").Name

            drainageAreaFeatureSelection = CType(boundaryFeatureLayer, IFeatureSelection)
            ' The selection present when the run starts, captured before anything changes it; with
            ' no user selection its Count is 0 and the whole class is processed.
            drainageAreaSelectionSet = CType(drainageAreaFeatureSelection.SelectionSet, ISelectionSet2)
            queryFilter = New QueryFilterClass()

            ' Eligible boundaries have ISINCLUDED = 1, are not yet done (ISDONE 0 or null) and
            ' have a HydroID. The same clause is rebuilt for each fishnet part.
            queryFilter.WhereClause = boundaryLayer.Fields.GetApFieldByTagName("ISINCLUDED").Name & " = 1 AND (" & boundaryLayer.Fields.GetApFieldByTagName("ISDONE").Name & " = 0 OR " & boundaryLayer.Fields.GetApFieldByTagName("ISDONE").Name & " is null)"
            queryFilter.WhereClause = queryFilter.WhereClause & " AND (" & boundaryLayer.Fields.GetApFieldByTagName("HYDROID").Name & " is not null)"

            Dim OIDList As Hashtable
            Dim fileFolder As String
            Dim SpatialRefObj As ISpatialReference
            Dim rowOID As List(Of Integer)

            ' With a selection on the boundary layer, only selected features that pass the
            ' filter are processed, and the layer selection is narrowed to them. The original
            ' selection set is restored at the end.
            If drainageAreaSelectionSet.Count > 0 Then
                ' Update fills featureCursor with an update cursor over the selected boundaries
                ' that pass the filter, without changing the selection set itself, so
                ' totalSelectedFeatures still counts the full user selection.
                drainageAreaSelectionSet.Update(queryFilter, False, featureCursor)
                totalSelectedFeatures = drainageAreaSelectionSet.Count
                'only use the selected features
                boundaryFeature = featureCursor.NextFeature()
                If boundaryFeature Is Nothing Then
                    TOTALSELECTIONINTERNAL = 0
                Else
                    ' projectWorkspace has not been opened yet at this point, so Select receives
                    ' Nothing as its workspace argument.
                    selectionSet = CType(drainageAreaSelectionSet.Select(queryFilter, esriSelectionType.esriSelectionTypeIDSet, esriSelectionOption.esriSelectionOptionNormal, projectWorkspace), ISelectionSet2)
                    TOTALSELECTIONINTERNAL = selectionSet.Count
                    drainageAreaFeatureSelection.SelectionSet = selectionSet
                    drainageAreaFeatureSelection.SelectionSet.Refresh()
                End If
            Else
                ' Without a selection, the whole class is read through an update cursor. If
                ' not every feature qualifies, the qualifying ones become the layer selection.
                featureCursor = boundaryFeatureClass.Update(queryFilter, False)
                TOTALSELECTIONINTERNAL = boundaryFeatureClass.FeatureCount(queryFilter)
                ' The total feature count is only used for the "out of" part of the message.
                totalSelectedFeatures = boundaryFeatureClass.FeatureCount(Nothing)
                boundaryFeature = featureCursor.NextFeature()
                If totalSelectedFeatures <> TOTALSELECTIONINTERNAL Then
                    ' Only when some boundaries fail the filter does the layer get a selection of
                    ' the eligible ones; if all of them qualify, no selection is set.
                    selectionSet = CType(boundaryFeatureClass.Select(queryFilter, esriSelectionType.esriSelectionTypeIDSet, esriSelectionOption.esriSelectionOptionNormal, projectWorkspace), ISelectionSet2)
                    drainageAreaFeatureSelection.SelectionSet = selectionSet
                    drainageAreaFeatureSelection.SelectionSet.Refresh()
                End If
            End If

            ' Nothing qualifies, so the reason is returned as the result text.
            If TOTALSELECTIONINTERNAL = 0 Then
                exMessage = "None of the selected features in " & boundaryFeatureClass.AliasName & " met the condition " & vbCrLf & queryFilter.WhereClause & "."
                Return exMessage.ToString()
            End If

            ' messages may be Nothing, so every message in the method is guarded by this test.
            If messages IsNot Nothing Then
                If TOTALSELECTIONINTERNAL = totalSelectedFeatures Then
                    messages.AddMessage("Processing " & CStr(TOTALSELECTIONINTERNAL) & " " & boundaryFeatureClass.AliasName & " feature(s)...")
                Else
                    messages.AddMessage("Processing " & CStr(TOTALSELECTIONINTERNAL) & " " & boundaryFeatureClass.AliasName & " feature(s) out of " & CStr(totalSelectedFeatures) & " potential feature(s)...")
                End If
            End If

            If queryFilter IsNot Nothing Then
                Marshal.ReleaseComObject(queryFilter)
                queryFilter = Nothing
            End If

            ' Stays empty when the boundaries are not split, in which case no OID list is read.
            OIDList = New Hashtable()
            ' Folder for the temporary grids snappointgr, costpath, costpathlnk and fdrzero, and
            ' for the AHTemp.gdb scratch geodatabase.
            rasterWorkspace = RasterHelper.GetTempRasterWorkspace("")
            ' Scratch file geodatabase for the fishnet, snap points, path points and edge
            ' paths.
            projectWorkspace = CType(pApUtilsG.Try2OpenOrCreateFileGDB(rasterWorkspace, "AHTemp.gdb", 0, boolLocal, Nothing, True), IWorkspace)

            ' The temporary file name only supplies a unique base name. GetTempFileName also
            ' creates an empty file in the temp folder.
            tempFiles.Add(System.IO.Path.GetTempFileName())
            ' The temp file's base name becomes the name of a feature dataset in the scratch
            ' geodatabase, which receives the fishnet.
            fileFolder = System.IO.Path.GetFileNameWithoutExtension(tempFiles(tempFiles.Count - 1))
            SpatialRefObj = CType(drainageAreaFeatureClass, IGeoDataset).SpatialReference

            ' The feature dataset is created only if it is missing, with the drainage area spatial
            ' reference.
            If CType(pApUtilsG.GetDatasetByName(0, "", "", fileFolder, esriDatasetType.esriDTFeatureDataset, projectWorkspace), IFeatureDataset) Is Nothing Then
                pApUtilsG.CreateDataset(fileFolder, projectWorkspace, SpatialRefObj)
            End If

            ' Above maxInputFeaturesToProcess (200000 by default), the boundaries are split
            ' into fishnet parts. Each part is processed as one iteration with its own
            ' temporary data; otherwise a single iteration covers them all.
            If TOTALSELECTIONINTERNAL > maxInputFeaturesToProcess Then
                ' Passes the fishnet path, the boundary layer, the eligible count and the divider.
                ' The returned table holds, for each iteration number, a List of boundary OIDs; if
                ' it is Nothing the run continues as one iteration over all boundaries.
                OIDList = CreateFishnetForProcessingByPart(projectWorkspace.PathName & "\" & fileFolder & "\fishnet", boundaryFeatureLayer, CInt(TOTALSELECTIONINTERNAL), FishNetRowColumnCountDivider, trackcancel, messages, exMessage)
                If OIDList IsNot Nothing Then
                    ' A table with no entries sets the count to 0, so the loop below does not run
                    ' and the success text is returned without processing any boundary.
                    numberOfIterations = OIDList.Count
                End If
            End If

            If messages IsNot Nothing Then
                messages.AddMessage("Total number of iteration(s): " & CStr(numberOfIterations) & ".")
            End If

            If trackcancel IsNot Nothing AndAlso Not trackcancel.Continue() Then
                Return ""
            End If

            ' Point-key dictionary seeded from existing HydroJunction features with the same
            ' "0.000" format, so no second junction is placed on an existing one.
            dictSP = GDBHelper.SetPointDict(hydroJunctionFeatureClass, 0, Nothing, Nothing, exMessage, "", snapPtStr)

            gp = New GeoProcessorClass()
            ' Saves the geoprocessor's output settings so the Finally block can restore them.
            addOutputsToMap = gp.AddOutputsToMap
            overwriteOutput = gp.OverwriteOutput
            gp.AddOutputsToMap = False

            ' Attribute indexes on the fields queried once per boundary. A failure to add one
            ' is ignored and processing continues.
            If Not ApConfigWork.pApProgMgr.pUtils.FieldIndexExists(drainConnTable, drawatCP_name & "_Index") Then
                ApConfigWork.pApProgMgr.pUtils.AddFieldIndex(drainConnTable, drawatCP_name, drawatCP_name & "_Index")
            End If

            Try
                ' The index counts as present if one is named after the field or after the field
                ' plus _Index; And evaluates both checks.
                If Not pApUtilsG.FieldIndexExists(drainConnTable, Featureid1_name) And Not pApUtilsG.FieldIndexExists(drainConnTable, Featureid1_name & "_Index") Then
                    vArr = New VarArrayClass()
                    vArr.Add(drainConnTable)
                    vArr.Add(Featureid1_name)
                    vArr.Add(Featureid1_name & "_Index")
                    vArr.Add("NON_UNIQUE")
                    vArr.Add("ASCENDING")
                    ' AddIndex_management receives the table, the field, the index name,
                    ' NON_UNIQUE and ASCENDING; any error is swallowed by the empty Catch.
                    gp.Execute("AddIndex_management", vArr, trackcancel)
                End If
            Catch ex As Exception
            End Try

            Try
                If Not pApUtilsG.FieldIndexExists(drainConnTable, Featureid2_name) And Not pApUtilsG.FieldIndexExists(drainConnTable, Featureid2_name & "_Index") Then
                    vArr = New VarArrayClass()
                    vArr.Add(drainConnTable)
                    vArr.Add(Featureid2_name)
                    vArr.Add(Featureid2_name & "_Index")
                    vArr.Add("NON_UNIQUE")
                    vArr.Add("ASCENDING")
                    gp.Execute("AddIndex_management", vArr, trackcancel)
                End If
            Catch ex As Exception
            End Try

            Try
                ' The DRAINID index serves the drain point lookup made for every pitted
                ' drainage area.
                If Not pApUtilsG.FieldIndexExists(drainPointFeatureClass, drainIDName) And Not pApUtilsG.FieldIndexExists(drainPointFeatureClass, drainIDName & "_Index") Then
                    gp = New GeoProcessorClass()
                    vArr = New VarArrayClass()
                    ' Here the DrainagePoint layer, not its feature class, is passed as the table
                    ' to index.
                    vArr.Add(drainPointFeatureLayer)
                    vArr.Add(drainIDName)
                    vArr.Add(drainIDName & "_Index")
                    vArr.Add("NON_UNIQUE")
                    vArr.Add("ASCENDING")
                    gp.Execute("AddIndex_management", vArr, trackcancel)
                End If
            Catch ex As Exception
            End Try

            ' One turn per fishnet part; with no split it runs once over all eligible boundaries.
            For iter = 1 To numberOfIterations
                If trackcancel IsNot Nothing AndAlso Not trackcancel.Continue() Then
                    Return ""
                End If

                Dim iDistanceCount As Integer

                ' For a single iteration the first boundary was already read when eligibility was
                ' checked, so the cursor from that step is used as is. For several parts a new
                ' update cursor is opened here for each part.
                If numberOfIterations > 1 Then
                    ' Replaces the layer selection with this part's OIDs, then keeps only
                    ' those that still pass the filter.
                    rowOID = DirectCast(ApConfigBasic.HashtableGetValue(OIDList, iter, Nothing, True), List(Of Integer))
                    Dim pDrawatFeatureSelection As IFeatureSelection = CType(boundaryFeatureLayer, IFeatureSelection)
                    pDrawatFeatureSelection.Clear()
                    drawatFeatureSelectionSet = CType(pDrawatFeatureSelection.SelectionSet, ISelectionSet2)
                    drawatFeatureSelectionSet.AddList(rowOID.Count, rowOID.ToArray()(0))
                    drawatFeatureSelectionSet.Refresh()
                    ' pRExtEnv and outputWorkspace are set here from the flow direction grid, then
                    ' replaced further down when the iteration opens the raster workspace.
                    pRExtEnv = RasterHelper.SetNewDefaultEnvironment(pFlowDirGrid, exMessage, Nothing)
                    outputWorkspace = pRExtEnv.OutWorkspace

                    ' The scratch geodatabase is reopened for every part.
                    projectWorkspace = CType(pApUtilsG.Try2OpenOrCreateFileGDB(rasterWorkspace, "AHTemp.gdb", 0, boolLocal, Nothing, True), IWorkspace)

                    If featureCursor IsNot Nothing Then
                        Marshal.ReleaseComObject(featureCursor)
                        featureCursor = Nothing
                    End If

                    queryFilter = New QueryFilterClass()
                    queryFilter.WhereClause = boundaryLayer.Fields.GetApFieldByTagName("ISINCLUDED").Name & " = 1 AND (" & boundaryLayer.Fields.GetApFieldByTagName("ISDONE").Name & " = 0 OR " & boundaryLayer.Fields.GetApFieldByTagName("ISDONE").Name & " is null)"
                    queryFilter.WhereClause = queryFilter.WhereClause & " AND (" & boundaryLayer.Fields.GetApFieldByTagName("HYDROID").Name & " is not null)"

                    ' Update fills featureCursor with an update cursor over the part's OIDs that
                    ' pass the filter, and Select with the same filter gives the count of those.
                    drawatFeatureSelectionSet.Update(queryFilter, False, featureCursor)
                    selectionSet = CType(drawatFeatureSelectionSet.Select(queryFilter, esriSelectionType.esriSelectionTypeIDSet, esriSelectionOption.esriSelectionOptionNormal, projectWorkspace), ISelectionSet2)
                    TOTALSELECTIONINTERNAL = selectionSet.Count

                    If queryFilter IsNot Nothing Then
                        Marshal.ReleaseComObject(queryFilter)
                        queryFilter = Nothing
                    End If

                    ' Differing counts mean some OIDs of this part are not eligible, and the
                    ' message then reports both numbers.
                    If TOTALSELECTIONINTERNAL <> drawatFeatureSelectionSet.Count Then
                        If messages IsNot Nothing Then
                            messages.AddMessage("Iteration " & CStr(iter) & " of " & CStr(numberOfIterations) & ". Processing " & CStr(TOTALSELECTIONINTERNAL) & " feature(s) out of " & CStr(drawatFeatureSelectionSet.Count) & " potential feature(s). (dt= " & ApConfigBasic.GetDSMsg(beginTicks, -1, 10000000, "0", "s") & ")")
                        End If
                    ElseIf messages IsNot Nothing Then
                        messages.AddMessage("Iteration " & CStr(iter) & " of " & CStr(numberOfIterations) & ". Processing " & CStr(drawatFeatureSelectionSet.Count) & " feature(s). (dt= " & ApConfigBasic.GetDSMsg(beginTicks, -1, 10000000, "0", "s") & ")")
                    End If
                    boundaryFeature = featureCursor.NextFeature()
                End If

                If trackcancel IsNot Nothing Then
                    Try
                        ' A trackcancel that does not implement IStepProgressor makes the cast
                        ' throw, and the empty Catch leaves stepProgressor as it was.
                        stepProgressor = CType(trackcancel, IStepProgressor)
                    Catch ex As Exception
                    End Try
                End If

                ' The progress bar is set up only when a progressor exists and there is something
                ' to process; its range is the eligible count.
                If TOTALSELECTIONINTERNAL > 0 AndAlso stepProgressor IsNot Nothing Then
                    stepProgressor.MinRange = 0
                    stepProgressor.MaxRange = CInt(TOTALSELECTIONINTERNAL)
                    stepProgressor.StepValue = 1
                    stepProgressor.Message = "Generating drainage link(s) between pitted drainage areas..."
                    stepProgressor.Position = 0
                    ' CInt rounds halves to even: 150 boundaries give 2 and 250 give 2. Fewer
                    ' than 51 boundaries give 0, which is raised to 1.
                    cStepProgressor = CInt(TOTALSELECTIONINTERNAL / 100)
                    If cStepProgressor < 1 Then
                        cStepProgressor = 1
                    End If
                    stepProgressor.Show()
                End If

                startTicks = DateTime.Now.Ticks
                If messages IsNot Nothing Then
                    messages.AddMessage("Storing snappoint on each side of the HydroJunction on the Drainage Boundary...")
                End If
                flushCounter = 0
                TOTALSELECTIONINTERNAL = 0

                ' Temporary grids go to the raster workspace at rasterWorkspace, and every raster
                ' environment built in this iteration uses it as output workspace.
                outputWorkspace = CType(pApUtilsG.OpenRasterWorkspace(rasterWorkspace), IWorkspace)
                pRExtEnv = RasterHelper.SetNewDefaultEnvironment(pFlowDirGrid, exMessage, outputWorkspace)

                pRasProp = CType(pFlowDirGrid, ESRI.ArcGIS.DataSourcesRaster.IRasterProps)
                ' The cell size is the flow direction grid's mean X cell size, and cellArea is
                ' its square (10 gives 100).
                cellSize = pRasProp.MeanCellSize().X
                cellArea = cellSize ^ 2
                ' maxDist is one hundredth of a cell, so 30-unit cells give 0.3. It is the
                ' snap point search radius and the tolerance for reaching a junction in the
                ' second pass.
                maxDist = cellSize / 100

                ' Each iteration creates snap point and path point classes under new unique
                ' names.
                tempFiles.Add(System.IO.Path.GetTempFileName())
                snappointFCName = System.IO.Path.GetFileNameWithoutExtension(tempFiles(tempFiles.Count - 1))
                ' Snap point scratch class in the scratch geodatabase, in the HydroJunction
                ' spatial reference; its four attribute fields are added by path next, and their
                ' positions are taken once they exist.
                SnappointPts = GDBHelper.CreateFeatureClassGP(projectWorkspace.PathName, snappointFCName, esriGeometryType.esriGeometryPoint, exMessage, "", "DISABLED", "DISABLED", junctionGeoDataset.SpatialReference, False)

                snapPathDir = projectWorkspace.PathName & "\" & snappointFCName
                GDBHelper.AddFieldToObjectClass(snapPathDir, "DRAINID", "LONG", exMessage, False)
                GDBHelper.AddFieldToObjectClass(snapPathDir, "FEATUREID", "LONG", exMessage, False)
                GDBHelper.AddFieldToObjectClass(snapPathDir, "ISPITTED", "SHORT", exMessage, False)
                GDBHelper.AddFieldToObjectClass(snapPathDir, "JUNCTIONID", "LONG", exMessage, False)

                snapPointDrainIDIdx = SnappointPts.FindField("DRAINID")
                snapPointFeatureIDIdx = SnappointPts.FindField("FEATUREID")
                snapPointIsPittedIdx = SnappointPts.FindField("ISPITTED")
                snapPointJunctionIDIdx = SnappointPts.FindField("JUNCTIONID")

                tempFiles.Add(System.IO.Path.GetTempFileName())
                pathFCName = System.IO.Path.GetFileNameWithoutExtension(tempFiles(tempFiles.Count - 1))
                ' Path point scratch class, one point per processed boundary, with a single
                ' FEATUREID field holding the boundary HydroID.
                pathFC = GDBHelper.CreateFeatureClassGP(projectWorkspace.PathName, pathFCName, esriGeometryType.esriGeometryPoint, exMessage, "", "DISABLED", "DISABLED", junctionGeoDataset.SpatialReference, False)
                pathFCNamePath = projectWorkspace.PathName & "\" & pathFCName
                GDBHelper.AddFieldToObjectClass(pathFCNamePath, "FEATUREID", "LONG", exMessage, False)

                pathFeatureIDIdx = pathFC.FindField("FEATUREID")
                ' Edit session for the first pass; the inserts into HydroJunction, HydroEdge,
                ' BoundaryDrainageLine and both scratch classes run between this call and the
                ' CleanupEditSession that follows the last flush.
                gpUtil.SetupEditSession(hydroJunctionFeatureClass)

                ' One buffered insert cursor and one reusable buffer per target class. A buffer
                ' keeps the values of its last insert, so each insert in this method sets the same
                ' fields every time; a new kind of row must set all of them as well.
                hydroJunctionFeatureCursor = hydroJunctionFeatureClass.Insert(True)
                hydroJunctionFeatureBuffer = hydroJunctionFeatureClass.CreateFeatureBuffer()

                hydroEdgeFeatureCursor = hydroEdgeFC.Insert(True)
                hydroEdgeFeatureBuffer = hydroEdgeFC.CreateFeatureBuffer()

                boundaryLineFeatureCursor = pBoundaryDrainageLineFC.Insert(True)
                boundaryLineFeatureBuffer = pBoundaryDrainageLineFC.CreateFeatureBuffer()

                snapPointFeatureCursor = SnappointPts.Insert(True)
                snapPointFeatureBuffer = SnappointPts.CreateFeatureBuffer()

                pathFeatureCursor = pathFC.Insert(True)
                pathFeatureBuffer = pathFC.CreateFeatureBuffer()

                iTotalNumRecs = 0
                cntDPT = 0

                ' First pass: one turn per eligible boundary, ending when the cursor returns
                ' Nothing.
                While boundaryFeature IsNot Nothing
                    iTotalNumRecs = iTotalNumRecs + 1
                    pDABoundaryLayerIsPittedClass = False
                    pDABoundaryLayerIsPittedLink = False

                    ' A cancellation returns at once; the Finally block still closes the edit
                    ' session and releases the open cursors.
                    If trackcancel IsNot Nothing AndAlso Not trackcancel.Continue() Then
                        Return ""
                    End If

                    ' The HydroID value is concatenated unquoted into the where clauses below.
                    boundaryID = boundaryFeature.Value(iBoundarFidIdx)

                    queryFilter = New QueryFilterClass()
                    ' With a boundary HydroID of 57 the clause reads FEATUREID = 57 AND
                    ' (FEATUREID1 is not null) AND (FEATUREID2 is not null), using the configured
                    ' field names.
                    queryFilter.WhereClause = drawatCP_name & " = " & boundaryID
                    queryFilter.WhereClause = queryFilter.WhereClause & " AND (" & Featureid1_name & " is not null) AND (" & Featureid2_name & " is not null)"

                    ' Only the first DrainConn row for the boundary is used. A boundary
                    ' without a row is passed over and is not marked done.
                    cursor = drainConnTable.Search(queryFilter, False)
                    drainConnRow = cursor.NextRow()

                    ' The DrainConn cursor is released right after its first row is read.
                    If cursor IsNot Nothing Then
                        Marshal.ReleaseComObject(cursor)
                        cursor = Nothing
                    End If

                    If queryFilter IsNot Nothing Then
                        Marshal.FinalReleaseComObject(queryFilter)
                        queryFilter = Nothing
                    End If

                    If drainConnRow IsNot Nothing Then
                        ' Both IDs stay Objects and are concatenated into the drainage area and
                        ' drain point where clauses.
                        featureID1Value = drainConnRow.Value(featureID1Idx)
                        featureID2Value = drainConnRow.Value(featureID2Idx)

                        queryFilter = New QueryFilterClass()
                        ' Looks up the FEATUREID1 drainage area by HydroID, using only its first
                        ' match. For -1 whatever the search returns is ignored below.
                        queryFilter.WhereClause = pHydroID & " = " & featureID1Value
                        pDrawatFeatureCursor1 = drainageAreaFeatureClass.Search(queryFilter, False)
                        drainageArea1Feature = pDrawatFeatureCursor1.NextFeature()

                        If pDrawatFeatureCursor1 IsNot Nothing Then
                            Marshal.ReleaseComObject(pDrawatFeatureCursor1)
                            pDrawatFeatureCursor1 = Nothing
                        End If

                        If queryFilter IsNot Nothing Then
                            Marshal.FinalReleaseComObject(queryFilter)
                            queryFilter = Nothing
                        End If

                        ' A FEATUREID1 of -1 is accepted without a matching drainage area, and
                        ' that side is skipped below. The value goes through CStr and CDbl so
                        ' numeric and text IDs compare alike. Nulls were already excluded by
                        ' the DrainConn query.
                        If CDbl(CStr(featureID1Value)) <> -1 Then
                            ' A missing drainage area for any other ID ends the whole run with
                            ' this message.
                            If drainageArea1Feature Is Nothing Then
                                exMessage = vbCrLf & "Corresponding drainage area feature could not be found " & vbCrLf & "for link = " & boundaryID
                                Return exMessage
                            End If

                            ' ISPITTED is compared with 1 through late binding; a null or any
                            ' other value leaves the side not pitted.
                            DrainageAreaIsPittedClass = drainageArea1Feature.Value(pDrawatLyrIsPittedFiledIdx)
                            If Not IsDBNull(DrainageAreaIsPittedClass) AndAlso DrainageAreaIsPittedClass = 1 Then
                                pDABoundaryLayerIsPittedClass = True
                            End If
                        End If

                        queryFilter = New QueryFilterClass()
                        ' Same lookup for the FEATUREID2 side.
                        queryFilter.WhereClause = pHydroID & " = " & featureID2Value
                        pDrawatFeatureCursor2 = drainageAreaFeatureClass.Search(queryFilter, False)
                        drainageArea2Feature = pDrawatFeatureCursor2.NextFeature()

                        If pDrawatFeatureCursor2 IsNot Nothing Then
                            Marshal.ReleaseComObject(pDrawatFeatureCursor2)
                            pDrawatFeatureCursor2 = Nothing
                        End If

                        If queryFilter IsNot Nothing Then
                            Marshal.FinalReleaseComObject(queryFilter)
                            queryFilter = Nothing
                        End If

                        ' Same rule for FEATUREID2: -1 needs no drainage area, and any other
                        ' value must match one.
                        If CDbl(CStr(featureID2Value)) <> -1 Then
                            If drainageArea2Feature Is Nothing Then
                                exMessage = vbCrLf & "Corresponding drainage area feature could not be found " & vbCrLf & "for link = " & boundaryID
                                Return exMessage
                            End If

                            DrainageAreaIsPittedLink = drainageArea2Feature.Value(pDrawatLyrIsPittedFiledIdx)
                            If Not IsDBNull(DrainageAreaIsPittedLink) AndAlso DrainageAreaIsPittedLink = 1 Then
                                pDABoundaryLayerIsPittedLink = True
                            End If
                        End If

                        ' Only boundaries touching at least one pitted drainage area get
                        ' junctions, links or snap points.
                        If pDABoundaryLayerIsPittedClass Or pDABoundaryLayerIsPittedLink Then
                            ' Releases the vertex collection left from an earlier boundary before
                            ' taking a new copy.
                            If pPtColl IsNot Nothing Then
                                Marshal.FinalReleaseComObject(pPtColl)
                                pPtColl = Nothing
                            End If

                            ' ShapeCopy gives a separate geometry, so disabling Z on the chosen
                            ' vertex leaves the boundary feature unchanged.
                            pPtColl = CType(boundaryFeature.ShapeCopy, IPointCollection)

                            'find the vertex with the minimum elevation along the boundary
                            For j = 0 To pPtColl.PointCount - 1
                                pDAPt = pPtColl.Point(j)
                                If CType(pDAPt, IZAware).ZAware Then
                                    ' iDAPt counts Z-aware vertices, and the first one seeds
                                    ' the minimum. Using <= makes the last of several equal
                                    ' minima win. Vertices that are not Z-aware are ignored,
                                    ' so a boundary without Z values has no minimum and the
                                    ' run stops below. iDAPt and pDAPtMinZ are reset after
                                    ' each processed boundary.
                                    If iDAPt = 0 Then
                                        pDAPtMinZ = pDAPt.Z
                                        DAMinPt = pDAPt
                                    ElseIf pDAPt.Z <= pDAPtMinZ Then
                                        pDAPtMinZ = pDAPt.Z
                                        DAMinPt = pDAPt
                                    End If
                                    iDAPt = iDAPt + 1
                                End If
                            Next

                            ' This error ends the whole run, not only this boundary.
                            If DAMinPt Is Nothing Then
                                exMessage = vbCrLf & "Point with minimum elevation could not be established along the boundary " & vbCrLf & "for link = " & boundaryID
                                Return exMessage
                            End If

                            pTmpPt = DAMinPt
                            ' pTmpPt is the same object as DAMinPt, so this turns Z off on
                            ' both. The minimum elevation survives in pDAPtMinZ and is written
                            ' to ELEV.
                            CType(pTmpPt, IZAware).ZAware = False

                            ' Stores one path point per processed boundary, at its lowest
                            ' vertex. The second pass uses it both to decide which boundaries
                            ' to link and as the start of each cost path edge.
                            pathFeatureBuffer.Shape = pTmpPt
                            ' FEATUREID on the path point is the boundary HydroID, which the
                            ' second pass searches for.
                            pathFeatureBuffer.Value(pathFeatureIDIdx) = boundaryID
                            pathFeatureCursor.InsertFeature(pathFeatureBuffer)

                            ' Point keys use snapPtStr ("0.000"); for example, X 512345.6789
                            ' and Y 4100000.1 give "512345.679,4100000.100". Points that round
                            ' to the same key share one junction. dictSP was seeded from
                            ' existing HydroJunction points with the same format.
                            sPt = Format(DAMinPt.X, snapPtStr) & "," & Format(DAMinPt.Y, snapPtStr)

                            ' Adds a boundary node junction at the lowest vertex with
                            ' NEXTDOWNID null. HYDROID is left for AssignHydroID at the end of
                            ' the iteration.
                            If Not dictSP.ContainsKey(sPt) Then
                                hydroJunctionFeatureBuffer.Shape = pTmpPt
                                hydroJunctionFeatureBuffer.Value(enabledIdx) = 1
                                hydroJunctionFeatureBuffer.Value(ancillaryRoleIdx) = 0
                                hydroJunctionFeatureBuffer.Value(ftypeIdx) = "Boundary Node"
                                hydroJunctionFeatureBuffer.Value(schemaRoleIdx) = 1
                                hydroJunctionFeatureBuffer.Value(junctionPlacementDescIdx) = "AH"
                                hydroJunctionFeatureBuffer.Value(hydraulicTypeDescIdx) = "NO"
                                hydroJunctionFeatureBuffer.Value(nextDownIDIdx) = System.DBNull.Value
                                hydroJunctionFeatureBuffer.Value(elevationIdx) = pDAPtMinZ
                                hydroJunctionFeatureCursor.InsertFeature(hydroJunctionFeatureBuffer)
                                ' The key is recorded with the boundary HydroID so a later
                                ' boundary with its lowest vertex at this location adds no second
                                ' junction; CInt requires the HydroID to fit an Integer.
                                dictSP.Add(sPt, CInt(boundaryID))
                            End If

                            'first drainage area
                            If CDbl(CStr(featureID1Value)) <> -1 Then
                                ' Area and centroid of the first drainage area are taken from a
                                ' copy of its shape.
                                drainAreaShape = CType(drainageArea1Feature.ShapeCopy, IArea)
                                If pDABoundaryLayerIsPittedClass Then
                                    queryFilter = New QueryFilterClass()
                                    sPt = ""
                                    ' The drain point is found by matching its DRAINID to the
                                    ' drainage area's HydroID. Only the first match is used,
                                    ' and no junction is added when none exists.
                                    queryFilter.WhereClause = drainIDName & " = " & featureID1Value
                                    drainPointFeatureCursor = drainPointFeatureClass.Search(queryFilter, False)
                                    drainPointFeature = drainPointFeatureCursor.NextFeature()
                                    If drainPointFeature IsNot Nothing Then
                                        ' The drain point location is kept for a possible straight
                                        ' link from the boundary's lowest vertex.
                                        drainPointPt = CType(drainPointFeature.ShapeCopy, IPoint)
                                        sPt = Format(drainPointPt.X, snapPtStr) & "," & Format(drainPointPt.Y, snapPtStr)
                                        ' Adds a sink node junction at the pitted area's drain
                                        ' point, with NEXTDOWNID -1 and no elevation.
                                        If Not dictSP.ContainsKey(sPt) Then
                                            ' The junction takes a copy of the drain point shape,
                                            ' not the rounded key location.
                                            hydroJunctionFeatureBuffer.Shape = drainPointFeature.ShapeCopy
                                            hydroJunctionFeatureBuffer.Value(enabledIdx) = 1
                                            hydroJunctionFeatureBuffer.Value(ancillaryRoleIdx) = 0
                                            hydroJunctionFeatureBuffer.Value(ftypeIdx) = "Sink Node"
                                            hydroJunctionFeatureBuffer.Value(schemaRoleIdx) = 1
                                            hydroJunctionFeatureBuffer.Value(junctionPlacementDescIdx) = "AH"
                                            hydroJunctionFeatureBuffer.Value(hydraulicTypeDescIdx) = "STOR"
                                            hydroJunctionFeatureBuffer.Value(elevationIdx) = System.DBNull.Value
                                            hydroJunctionFeatureBuffer.Value(nextDownIDIdx) = -1
                                            hydroJunctionFeatureCursor.InsertFeature(hydroJunctionFeatureBuffer)
                                            ' Recorded under the drainage area HydroID, so a drain
                                            ' point reached from several boundaries gets one sink
                                            ' junction.
                                            dictSP.Add(sPt, CInt(featureID1Value))
                                        End If
                                    End If

                                    If drainPointFeatureCursor IsNot Nothing Then
                                        Marshal.ReleaseComObject(drainPointFeatureCursor)
                                        drainPointFeatureCursor = Nothing
                                    End If

                                    If queryFilter IsNot Nothing Then
                                        Marshal.FinalReleaseComObject(queryFilter)
                                        queryFilter = Nothing
                                    End If
                                End If

                                ' A drainage area whose area rounds to one cell's area gets a
                                ' straight link from the boundary's lowest vertex to its
                                ' centroid instead of a cost path. With 10-unit cells cellArea
                                ' is 100, so areas from 99.5 to 100.5 match. Math.Round rounds
                                ' midpoints to even: 100.5 gives 100, while 101.5 gives 102.
                                If Math.Round(drainAreaShape.Area, 0) <> Math.Round(cellArea, 0) Then
                                    If pRExtEnv IsNot Nothing Then
                                        ' The previous environment is reset and released before a
                                        ' new one is built for this area.
                                        pRExtEnv.Reset()
                                        Marshal.ReleaseComObject(pRExtEnv)
                                        pRExtEnv = Nothing
                                    End If

                                    pRExtEnv = RasterHelper.SetNewDefaultEnvironment(pFlowDirGrid, exMessage, outputWorkspace)
                                    ' Restricts the raster environment to this drainage area's
                                    ' envelope, aligned to the flow direction grid, before
                                    ' snapping. It is rebuilt for every area.
                                    pRExtEnv.SetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, drainageArea1Feature.Extent.Envelope, pFlowDirGrid)
                                    pRExtEnv.SetAsNewDefaultEnvironment()

                                    If snapPoint IsNot Nothing Then
                                        Marshal.FinalReleaseComObject(snapPoint)
                                        snapPoint = Nothing
                                    End If

                                    ' A fresh point object receives the snapped location from the
                                    ' helper.
                                    snapPoint = New PointClass()
                                    ' The snapped location for this area is written into
                                    ' snapPoint. If it comes back empty, the call is made once
                                    ' more with a new point.
                                    RasterHelper.SnapToLowestNeighboringCellWithinPoly(DAMinPt, snapPoint, drainageArea1Feature.ShapeCopy, demLayer, cellSize)
                                    If snapPoint Is Nothing OrElse snapPoint.IsEmpty Then
                                        snapPoint = New PointClass()
                                        RasterHelper.SnapToLowestNeighboringCellWithinPoly(DAMinPt, snapPoint, drainageArea1Feature.ShapeCopy, demLayer, cellSize)
                                    End If

                                    ' Key of the snapped location, in the same format as sPt, for
                                    ' the comparison below.
                                    snapPtFullStr = Format(snapPoint.X, snapPtStr) & "," & Format(snapPoint.Y, snapPtStr)

                                    ' sPt holds the key of the last point set above. When this
                                    ' area is pitted and has a drain point, that is the drain
                                    ' point. A pitted area without a drain point leaves an
                                    ' empty string, which never matches a formatted point. A
                                    ' match means the snapped cell is that point, so a
                                    ' straight Boundary Link is written and no cost path is
                                    ' needed for this side.
                                    If sPt = snapPtFullStr Then
                                        cntDPT = cntDPT + 1

                                        If pLinePtColl IsNot Nothing Then
                                            Marshal.FinalReleaseComObject(pLinePtColl)
                                            pLinePtColl = Nothing
                                        End If

                                        pLinePtColl = New PolylineClass()
                                        ' A two-vertex line from the boundary's lowest vertex to
                                        ' the drain point.
                                        pLinePtColl.AddPoint(DAMinPt)
                                        pLinePtColl.AddPoint(drainPointPt)
                                        thePolyline = CType(pLinePtColl, ICurve)

                                        hydroEdgeFeatureBuffer.Shape = thePolyline
                                        ' Straight links get the same attribute values as the cost
                                        ' path links of the second pass: FLOWDIR 0, EDGETYPE 1 and
                                        ' ENABLED 1.
                                        hydroEdgeFeatureBuffer.Value(edgeFlowDirIdx) = 0
                                        hydroEdgeFeatureBuffer.Value(edgeFTypeIdx) = "Boundary Link"
                                        hydroEdgeFeatureBuffer.Value(edgeTypeIdx) = 1
                                        hydroEdgeFeatureBuffer.Value(edgeEnabledIdx) = 1
                                        ' DRAINID of the edge is the HydroID of the drainage area
                                        ' on this side.
                                        hydroEdgeFeatureBuffer.Value(edgeDrainIDIdx) = featureID1Value
                                        hydroEdgeFeatureCursor.InsertFeature(hydroEdgeFeatureBuffer)

                                        boundaryLineFeatureBuffer.Shape = thePolyline
                                        ' The copy in BoundaryDrainageLine carries the boundary
                                        ' HydroID as LINKID, so each link can be traced to its
                                        ' boundary.
                                        boundaryLineFeatureBuffer.Value(linkIDIdx) = boundaryID
                                        boundaryLineFeatureBuffer.Value(linkDrainIDIdx) = featureID1Value
                                        boundaryLineFeatureBuffer.Value(linkFTypeIdx) = "Boundary Link"
                                        boundaryLineFeatureCursor.InsertFeature(boundaryLineFeatureBuffer)
                                    Else
                                        ' The snap point is kept for the cost path stage.
                                        ' FEATUREID ties it back to its boundary. Pitted areas
                                        ' store a null JUNCTIONID and others store the
                                        ' drainage area's JUNCTIONID, which the second pass
                                        ' uses to end the path at that junction.
                                        snapPointFeatureBuffer.Shape = snapPoint
                                        ' DRAINID of the snap point becomes the DRAINID of the
                                        ' edge built from it in the second pass.
                                        snapPointFeatureBuffer.Value(snapPointDrainIDIdx) = featureID1Value
                                        snapPointFeatureBuffer.Value(snapPointFeatureIDIdx) = boundaryID
                                        snapPointFeatureBuffer.Value(snapPointIsPittedIdx) = pDABoundaryLayerIsPittedClass
                                        If pDABoundaryLayerIsPittedClass Then
                                            snapPointFeatureBuffer.Value(snapPointJunctionIDIdx) = System.DBNull.Value
                                        Else
                                            ' JUNCTIONID of the non-pitted drainage area, later
                                            ' matched against HydroJunction HYDROID.
                                            junctionIDValue = drainageArea1Feature.Value(iDrawatFidIdx)
                                            snapPointFeatureBuffer.Value(snapPointJunctionIDIdx) = junctionIDValue
                                        End If
                                        snapPointFeatureCursor.InsertFeature(snapPointFeatureBuffer)
                                    End If
                                Else
                                    If pLinePtColl IsNot Nothing Then
                                        Marshal.FinalReleaseComObject(pLinePtColl)
                                        pLinePtColl = Nothing
                                    End If

                                    pLinePtColl = New PolylineClass()
                                    pLinePtColl.AddPoint(DAMinPt)
                                    ' Single-cell area: the link goes from the boundary's
                                    ' lowest vertex to the area's centroid.
                                    pLinePtColl.AddPoint(drainAreaShape.Centroid)
                                    thePolyline = CType(pLinePtColl, ICurve)

                                    hydroEdgeFeatureBuffer.Shape = thePolyline
                                    hydroEdgeFeatureBuffer.Value(edgeFlowDirIdx) = 0
                                    hydroEdgeFeatureBuffer.Value(edgeFTypeIdx) = "Boundary Link"
                                    hydroEdgeFeatureBuffer.Value(edgeTypeIdx) = 1
                                    hydroEdgeFeatureBuffer.Value(edgeEnabledIdx) = 1
                                    hydroEdgeFeatureBuffer.Value(edgeDrainIDIdx) = featureID1Value
                                    hydroEdgeFeatureCursor.InsertFeature(hydroEdgeFeatureBuffer)

                                    boundaryLineFeatureBuffer.Shape = thePolyline
                                    boundaryLineFeatureBuffer.Value(linkIDIdx) = boundaryID
                                    boundaryLineFeatureBuffer.Value(linkDrainIDIdx) = featureID1Value
                                    boundaryLineFeatureBuffer.Value(linkFTypeIdx) = "Boundary Link"
                                    boundaryLineFeatureCursor.InsertFeature(boundaryLineFeatureBuffer)
                                End If

                                ' The shape copy and drain point of this side are released so the
                                ' second side starts without them.
                                If drainAreaShape IsNot Nothing Then
                                    Marshal.FinalReleaseComObject(drainAreaShape)
                                    drainAreaShape = Nothing
                                End If

                                If drainPointPt IsNot Nothing Then
                                    Marshal.ReleaseComObject(drainPointPt)
                                    drainPointPt = Nothing
                                End If
                            End If

                            'second drainage area
                            If CDbl(CStr(featureID2Value)) <> -1 Then
                                drainAreaShape = CType(drainageArea2Feature.ShapeCopy, IArea)
                                If pDABoundaryLayerIsPittedLink Then
                                    queryFilter = New QueryFilterClass()
                                    ' sPt is cleared only when this side is pitted; otherwise it
                                    ' keeps the last key set earlier for this boundary.
                                    sPt = ""
                                    queryFilter.WhereClause = drainIDName & " = " & featureID2Value
                                    drainPointFeatureCursor = drainPointFeatureClass.Search(queryFilter, False)
                                    drainPointFeature = drainPointFeatureCursor.NextFeature()
                                    If drainPointFeature IsNot Nothing Then
                                        drainPointPt = CType(drainPointFeature.ShapeCopy, IPoint)
                                        sPt = Format(drainPointPt.X, snapPtStr) & "," & Format(drainPointPt.Y, snapPtStr)
                                        If Not dictSP.ContainsKey(sPt) Then
                                            hydroJunctionFeatureBuffer.Shape = drainPointFeature.ShapeCopy
                                            hydroJunctionFeatureBuffer.Value(enabledIdx) = 1
                                            hydroJunctionFeatureBuffer.Value(ancillaryRoleIdx) = 0
                                            hydroJunctionFeatureBuffer.Value(ftypeIdx) = "Sink Node"
                                            hydroJunctionFeatureBuffer.Value(schemaRoleIdx) = 1
                                            hydroJunctionFeatureBuffer.Value(junctionPlacementDescIdx) = "AH"
                                            hydroJunctionFeatureBuffer.Value(hydraulicTypeDescIdx) = "STOR"
                                            hydroJunctionFeatureBuffer.Value(elevationIdx) = System.DBNull.Value
                                            hydroJunctionFeatureBuffer.Value(nextDownIDIdx) = -1
                                            hydroJunctionFeatureCursor.InsertFeature(hydroJunctionFeatureBuffer)
                                            dictSP.Add(sPt, CInt(featureID2Value))
                                        End If
                                    End If

                                    If drainPointFeatureCursor IsNot Nothing Then
                                        Marshal.ReleaseComObject(drainPointFeatureCursor)
                                        drainPointFeatureCursor = Nothing
                                    End If

                                    If queryFilter IsNot Nothing Then
                                        Marshal.FinalReleaseComObject(queryFilter)
                                        queryFilter = Nothing
                                    End If
                                End If

                                ' Same one-cell test as for the first area.
                                If Math.Round(drainAreaShape.Area, 0) <> Math.Round(cellArea, 0) Then
                                    If pRExtEnv IsNot Nothing Then
                                        pRExtEnv.Reset()
                                        Marshal.ReleaseComObject(pRExtEnv)
                                        pRExtEnv = Nothing
                                    End If

                                    pRExtEnv = RasterHelper.SetNewDefaultEnvironment(pFlowDirGrid, exMessage, outputWorkspace)
                                    pRExtEnv.SetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, drainageArea2Feature.Extent.Envelope, pFlowDirGrid)
                                    pRExtEnv.SetAsNewDefaultEnvironment()

                                    isPitted = False

                                    If snapPoint2 IsNot Nothing Then
                                        Marshal.FinalReleaseComObject(snapPoint2)
                                        snapPoint2 = Nothing
                                    End If

                                    snapPoint2 = New PointClass()
                                    ' Snapping starts from the same lowest boundary vertex as for
                                    ' the first side, but inside the second drainage area's
                                    ' polygon.
                                    RasterHelper.SnapToLowestNeighboringCellWithinPoly(DAMinPt, snapPoint2, drainageArea2Feature.ShapeCopy, demLayer, cellSize)
                                    If snapPoint2 Is Nothing OrElse snapPoint2.IsEmpty Then
                                        snapPoint2 = New PointClass()
                                        RasterHelper.SnapToLowestNeighboringCellWithinPoly(DAMinPt, snapPoint2, drainageArea2Feature.ShapeCopy, demLayer, cellSize)
                                    End If

                                    snapPtFullStr = Format(snapPoint2.X, snapPtStr) & "," & Format(snapPoint2.Y, snapPtStr)

                                    'If they coincide - this is a boundary link
                                    If sPt = snapPtFullStr Then
                                        ' cntDPT counts sides linked directly; the summary
                                        ' reports it as drainage points used as snap points.
                                        cntDPT = cntDPT + 1

                                        If pLinePtColl IsNot Nothing Then
                                            Marshal.FinalReleaseComObject(pLinePtColl)
                                            pLinePtColl = Nothing
                                        End If

                                        pLinePtColl = New PolylineClass()
                                        pLinePtColl.AddPoint(DAMinPt)
                                        pLinePtColl.AddPoint(drainPointPt)
                                        thePolyline2 = CType(pLinePtColl, ICurve)

                                        hydroEdgeFeatureBuffer.Shape = thePolyline2
                                        hydroEdgeFeatureBuffer.Value(edgeFlowDirIdx) = 0
                                        hydroEdgeFeatureBuffer.Value(edgeFTypeIdx) = "Boundary Link"
                                        hydroEdgeFeatureBuffer.Value(edgeTypeIdx) = 1
                                        hydroEdgeFeatureBuffer.Value(edgeEnabledIdx) = 1
                                        hydroEdgeFeatureBuffer.Value(edgeDrainIDIdx) = featureID2Value
                                        hydroEdgeFeatureCursor.InsertFeature(hydroEdgeFeatureBuffer)

                                        boundaryLineFeatureBuffer.Shape = thePolyline2
                                        boundaryLineFeatureBuffer.Value(linkIDIdx) = boundaryID
                                        boundaryLineFeatureBuffer.Value(linkDrainIDIdx) = featureID2Value
                                        boundaryLineFeatureBuffer.Value(linkFTypeIdx) = "Boundary Link"
                                        boundaryLineFeatureCursor.InsertFeature(boundaryLineFeatureBuffer)
                                    Else
                                        snapPointFeatureBuffer.Shape = snapPoint2
                                        snapPointFeatureBuffer.Value(snapPointDrainIDIdx) = featureID2Value
                                        snapPointFeatureBuffer.Value(snapPointFeatureIDIdx) = boundaryID
                                        snapPointFeatureBuffer.Value(snapPointIsPittedIdx) = pDABoundaryLayerIsPittedLink
                                        If pDABoundaryLayerIsPittedLink Then
                                            snapPointFeatureBuffer.Value(snapPointJunctionIDIdx) = System.DBNull.Value
                                        Else
                                            junctionIDValue = drainageArea2Feature.Value(iDrawatFidIdx)
                                            snapPointFeatureBuffer.Value(snapPointJunctionIDIdx) = junctionIDValue
                                        End If
                                        snapPointFeatureCursor.InsertFeature(snapPointFeatureBuffer)
                                    End If
                                Else
                                    If pLinePtColl IsNot Nothing Then
                                        Marshal.FinalReleaseComObject(pLinePtColl)
                                        pLinePtColl = Nothing
                                    End If

                                    pLinePtColl = New PolylineClass()
                                    pLinePtColl.AddPoint(DAMinPt)
                                    pLinePtColl.AddPoint(drainAreaShape.Centroid)
                                    thePolyline2 = CType(pLinePtColl, ICurve)

                                    hydroEdgeFeatureBuffer.Shape = thePolyline2
                                    hydroEdgeFeatureBuffer.Value(edgeFlowDirIdx) = 0
                                    hydroEdgeFeatureBuffer.Value(edgeFTypeIdx) = "Boundary Link"
                                    hydroEdgeFeatureBuffer.Value(edgeTypeIdx) = 1
                                    hydroEdgeFeatureBuffer.Value(edgeEnabledIdx) = 1
                                    hydroEdgeFeatureBuffer.Value(edgeDrainIDIdx) = featureID2Value
                                    hydroEdgeFeatureCursor.InsertFeature(hydroEdgeFeatureBuffer)

                                    boundaryLineFeatureBuffer.Shape = thePolyline2
                                    boundaryLineFeatureBuffer.Value(linkIDIdx) = boundaryID
                                    boundaryLineFeatureBuffer.Value(linkDrainIDIdx) = featureID2Value
                                    boundaryLineFeatureBuffer.Value(linkFTypeIdx) = "Boundary Link"
                                    boundaryLineFeatureCursor.InsertFeature(boundaryLineFeatureBuffer)
                                End If

                                If drainAreaShape IsNot Nothing Then
                                    Marshal.FinalReleaseComObject(drainAreaShape)
                                    drainAreaShape = Nothing
                                End If

                                ' The drain point feature is released only here, after both sides.
                                If drainPointFeature IsNot Nothing Then
                                    Marshal.ReleaseComObject(drainPointFeature)
                                    drainPointFeature = Nothing
                                End If

                                If drainPointPt IsNot Nothing Then
                                    Marshal.ReleaseComObject(drainPointPt)
                                    drainPointPt = Nothing
                                End If
                            End If

                            ' Per-boundary state is reset here; iDAPt must return to 0 so the next
                            ' boundary's first Z-aware vertex seeds the minimum.
                            isPitted = False
                            iDAPt = 0
                            pDAPtMinZ = 0

                            ' Releases the features and geometries of this boundary before the
                            ' next one is read.
                            If drainageArea1Feature IsNot Nothing Then
                                Marshal.FinalReleaseComObject(drainageArea1Feature)
                                drainageArea1Feature = Nothing
                            End If
                            If drainageArea2Feature IsNot Nothing Then
                                Marshal.FinalReleaseComObject(drainageArea2Feature)
                                drainageArea2Feature = Nothing
                            End If
                            If DAMinPt IsNot Nothing Then
                                Marshal.FinalReleaseComObject(DAMinPt)
                                DAMinPt = Nothing
                            End If
                            If pDAPt IsNot Nothing Then
                                Marshal.FinalReleaseComObject(pDAPt)
                                pDAPt = Nothing
                            End If
                            If pPtColl IsNot Nothing Then
                                Marshal.FinalReleaseComObject(pPtColl)
                                pPtColl = Nothing
                            End If
                            If pTmpPt IsNot Nothing Then
                                Marshal.ReleaseComObject(pTmpPt)
                                pTmpPt = Nothing
                            End If
                            If pNearestPt IsNot Nothing Then
                                Marshal.FinalReleaseComObject(pNearestPt)
                                pNearestPt = Nothing
                            End If
                            If thePolyline IsNot Nothing Then
                                Marshal.FinalReleaseComObject(thePolyline)
                                thePolyline = Nothing
                            End If
                            If thePolyline2 IsNot Nothing Then
                                Marshal.FinalReleaseComObject(thePolyline2)
                                thePolyline2 = Nothing
                            End If
                            If pCurve IsNot Nothing Then
                                Marshal.FinalReleaseComObject(pCurve)
                                pCurve = Nothing
                            End If
                            If pCurveCopy IsNot Nothing Then
                                Marshal.FinalReleaseComObject(pCurveCopy)
                                pCurveCopy = Nothing
                            End If
                            If pLinePtColl IsNot Nothing Then
                                Marshal.FinalReleaseComObject(pLinePtColl)
                                pLinePtColl = Nothing
                            End If
                            If drawatPolyline IsNot Nothing Then
                                Marshal.FinalReleaseComObject(drawatPolyline)
                                drawatPolyline = Nothing
                            End If
                            If pLine IsNot Nothing Then
                                Marshal.FinalReleaseComObject(pLine)
                                pLine = Nothing
                            End If
                            If pathPtColl IsNot Nothing Then
                                Marshal.ReleaseComObject(pathPtColl)
                                pathPtColl = Nothing
                            End If
                            If cursor IsNot Nothing Then
                                Marshal.ReleaseComObject(cursor)
                                cursor = Nothing
                            End If
                            If drainConnRow IsNot Nothing Then
                                Marshal.ReleaseComObject(drainConnRow)
                                drainConnRow = Nothing
                            End If
                        End If
                    End If

                    ' Insert cursors are buffered (Insert(True)). Flushing every 10000
                    ' boundaries writes the pending rows in batches during long runs.
                    If flushCounter = 10000 Then
                        snapPointFeatureCursor.Flush()
                        hydroJunctionFeatureCursor.Flush()
                        hydroEdgeFeatureCursor.Flush()
                        boundaryLineFeatureCursor.Flush()
                        pathFeatureCursor.Flush()
                        flushCounter = 0
                        ' Forces collection of released COM wrappers during long runs.
                        GC.Collect()
                        GC.WaitForPendingFinalizers()
                    End If

                    ' TOTALSELECTIONINTERNAL was reset to 0 before the loop and now counts the
                    ' boundaries visited in this pass. That count sets the progress range for
                    ' the second pass.
                    TOTALSELECTIONINTERNAL = TOTALSELECTIONINTERNAL + 1
                    flushCounter = flushCounter + 1

                    If stepProgressor IsNot Nothing Then
                        ' Steps about once per percent; 2500 boundaries give a cStepProgressor
                        ' of 25.
                        If TOTALSELECTIONINTERNAL Mod cStepProgressor = 0 Then
                            stepProgressor.Step()
                        End If
                        stepProgressor.Message = "Generating snappoints  for the link " & boundaryID & ", now processing " & CStr(TOTALSELECTIONINTERNAL) & " ... Hit Esc to Cancel"
                    End If

                    ' Next boundary; Nothing ends the first pass.
                    boundaryFeature = featureCursor.NextFeature()
                End While

                If stepProgressor IsNot Nothing Then
                    stepProgressor.Hide()
                End If

                ' Writes the remaining buffered rows before the snap point count and the
                ' geoprocessing tools read these tables.
                snapPointFeatureCursor.Flush()
                hydroJunctionFeatureCursor.Flush()
                hydroEdgeFeatureCursor.Flush()
                boundaryLineFeatureCursor.Flush()
                pathFeatureCursor.Flush()
                ' Closes the first pass's edit session after all buffered rows are written; the
                ' Catch block calls it with True instead.
                gpUtil.CleanupEditSession(False)

                ' The first pass's insert cursors and buffers are released here; the second pass
                ' opens its own.
                If snapPointFeatureBuffer IsNot Nothing Then
                    Marshal.ReleaseComObject(snapPointFeatureBuffer)
                    snapPointFeatureBuffer = Nothing
                End If
                If snapPointFeatureCursor IsNot Nothing Then
                    Marshal.ReleaseComObject(snapPointFeatureCursor)
                    snapPointFeatureCursor = Nothing
                End If
                If pathFeatureBuffer IsNot Nothing Then
                    Marshal.ReleaseComObject(pathFeatureBuffer)
                    pathFeatureBuffer = Nothing
                End If
                If pathFeatureCursor IsNot Nothing Then
                    Marshal.ReleaseComObject(pathFeatureCursor)
                    pathFeatureCursor = Nothing
                End If
                If hydroEdgeFeatureCursor IsNot Nothing Then
                    Marshal.ReleaseComObject(hydroEdgeFeatureCursor)
                    hydroEdgeFeatureCursor = Nothing
                End If
                If hydroEdgeFeatureBuffer IsNot Nothing Then
                    Marshal.ReleaseComObject(hydroEdgeFeatureBuffer)
                    hydroEdgeFeatureBuffer = Nothing
                End If
                If boundaryLineFeatureCursor IsNot Nothing Then
                    Marshal.ReleaseComObject(boundaryLineFeatureCursor)
                    boundaryLineFeatureCursor = Nothing
                End If
                If boundaryLineFeatureBuffer IsNot Nothing Then
                    Marshal.ReleaseComObject(boundaryLineFeatureBuffer)
                    boundaryLineFeatureBuffer = Nothing
                End If
                If hydroJunctionFeatureCursor IsNot Nothing Then
                    Marshal.ReleaseComObject(hydroJunctionFeatureCursor)
                    hydroJunctionFeatureCursor = Nothing
                End If
                If hydroJunctionFeatureBuffer IsNot Nothing Then
                    Marshal.ReleaseComObject(hydroJunctionFeatureBuffer)
                    hydroJunctionFeatureBuffer = Nothing
                End If

                GC.Collect()
                GC.WaitForPendingFinalizers()

                ' Only snap points need cost paths. Direct links were already written and
                ' counted in cntDPT.
                iDistanceCount = SnappointPts.FeatureCount(Nothing)

                If messages IsNot Nothing Then
                    ' Reports boundaries read, snap points stored and sides linked straight to a
                    ' drain point.
                    messages.AddMessage(CStr(iTotalNumRecs) & " boundary line(s) processed. " & CStr(iDistanceCount) & " snap point(s) created (" & CStr(cntDPT) & " drainage point(s) used as snap point(s)). (Elapsed Time: " & ApConfigBasic.GetDSMsg(startTicks, -1, 10000000, "0", "s") & ")")
                End If

                ' If every link was direct, the raster stage and second pass are skipped, but
                ' HydroIDs are still assigned below.
                If iDistanceCount > 0 Then
                    startTicks = DateTime.Now.Ticks

                    If messages IsNot Nothing Then
                        messages.AddMessage("Generating cost paths for " & CStr(iDistanceCount) & " snap point(s). (dt= " & ApConfigBasic.GetDSMsg(beginTicks, -1, 10000000, "0", "s") & ")")
                    End If

                    ' Discards the per-area extent left by the last snapping call.
                    If pRExtEnv IsNot Nothing Then
                        pRExtEnv.Reset()
                        Marshal.ReleaseComObject(pRExtEnv)
                        pRExtEnv = Nothing
                    End If

                    ' A fresh environment from the flow direction grid, with the raster workspace
                    ' as output.
                    pRExtEnv = RasterHelper.SetNewDefaultEnvironment(pFlowDirGrid, exMessage, outputWorkspace)

                    ' Mean cell size of the flow direction grid, given to PointToRaster as its
                    ' cell size.
                    Dim meanCellSize As Double = RasterHelper.GetMeanCellSize(CType(pFlowDirGrid, IRaster), exMessage)

                    ' Earlier steps narrowed the raster environment to single drainage areas,
                    ' so the geoprocessor extent is widened to the whole flow direction grid
                    ' for the cost path tools. The previous Extent and SnapRaster are saved
                    ' and restored in the Finally block.
                    If pFlowDirGrid IsNot Nothing Then
                        ' Extent string as XMin YMin XMax YMax separated by spaces; a grid from
                        ' 500000 to 510000 in X and 4100000 to 4110000 in Y gives "500000 4100000
                        ' 510000 4110000".
                        extentStr = pFlowDirGrid.Extent.XMin & " " & pFlowDirGrid.Extent.YMin & " " & pFlowDirGrid.Extent.XMax & " " & pFlowDirGrid.Extent.YMax
                        savedExtent = CStr(gp.GetEnvironmentValue("Extent"))
                        gp.SetEnvironmentValue("Extent", extentStr)
                    End If

                    ' The snap raster is named by the flow direction layer's name.
                    savedSnapRaster = CStr(gp.GetEnvironmentValue("SnapRaster"))
                    gp.SetEnvironmentValue("SnapRaster", flowDirRasterLayer.Name)

                    snapPointGrid = rasterWorkspace & "\snappointgr"
                    ' The snap point raster is the default cost path source; the Catch below
                    ' switches to the snap point feature class.
                    Dim costPathSource As String = snapPointGrid

                    Dim snapPointFeature As IFeature
                    Dim snapPointCursor As IFeatureCursor
                    Dim drainID As Object
                    Dim pathPointCursor As IFeatureCursor
                    Dim pathPointFeature As IFeature
                    Dim toNode As Object

                    Try
                        snapPointGrid = rasterWorkspace & "\snappointgr"
                        vArr = New VarArrayClass()
                        ' PointToRaster arguments: the snap point class path, the OID field as
                        ' value field, the output grid, empty cell assignment and priority field,
                        ' and the cell size.
                        vArr.Add(snapPathDir)
                        vArr.Add(SnappointPts.OIDFieldName)
                        vArr.Add(snapPointGrid)
                        vArr.Add("")
                        vArr.Add("")
                        vArr.Add(meanCellSize)
                        ' Rasterises the snap points with their OID as cell value at the flow
                        ' direction grid's mean cell size. With SnapRaster set above, the
                        ' cells line up with that grid. If the conversion throws, the snap
                        ' point feature class itself becomes the cost path source.
                        gp.Execute("PointToRaster_conversion", vArr, trackcancel)

                        ' A failed VAT build ends the whole run. Boundaries of this and later
                        ' iterations stay unmarked.
                        If Not RasterHelper.BuildVATNew(snapPointGrid, exMessage) Then
                            exMessage = "Building VAT failed for " & snapPointGrid & "."
                            If messages IsNot Nothing Then
                                messages.AddMessage(exMessage)
                            End If
                            Return exMessage
                        End If
                    Catch ex As Exception
                        ' Also reached when the VAT step throws; any exception in this block makes
                        ' the feature class the source.
                        costPathSource = snapPathDir
                    End Try

                    GC.Collect()
                    GC.WaitForPendingFinalizers()

                    costPathGrid = rasterWorkspace & "\costpath"
                    ' A new geoprocessor with OverwriteOutput on, since the grids keep the same
                    ' fixed names in every iteration.
                    gp = New GeoProcessorClass()
                    gp.AddOutputsToMap = False
                    gp.OverwriteOutput = True
                    vArr = New VarArrayClass()
                    ' CostPath arguments: the source, the flow direction grid twice, the output
                    ' grid, path type EACH_CELL and destination field VALUE.
                    vArr.Add(costPathSource)
                    vArr.Add(flowDirLayer.FullDataPathFC)
                    vArr.Add(flowDirLayer.FullDataPathFC)
                    vArr.Add(costPathGrid)
                    vArr.Add("EACH_CELL")
                    vArr.Add("VALUE")
                    ' EACH_CELL traces a separate path from every snap cell. The flow
                    ' direction grid is given as both the cost distance and the back-link
                    ' input.
                    gp.Execute("CostPath_sa", vArr, trackcancel)

                    If messages IsNot Nothing Then
                        messages.AddMessage("Generating cost paths completed. (Elapsed Time: " & ApConfigBasic.GetDSMsg(startTicks, -1, 10000000, "0", "s") & ")")
                    End If

                    GC.Collect()
                    GC.WaitForPendingFinalizers()

                    ' The snap point raster is deleted only when it was the cost path source.
                    ' In the fallback case the source is the feature class, which is deleted
                    ' with the other temporary data.
                    If costPathSource = snapPointGrid Then
                        Try
                            vArr = New VarArrayClass()
                            vArr.Add(snapPointGrid)
                            gp.Execute("Delete_management", vArr, Nothing)
                        Catch ex As Exception
                        End Try
                    End If

                    startTicks = DateTime.Now.Ticks
                    If messages IsNot Nothing Then
                        messages.AddMessage("Generating cost path links for " & CStr(iDistanceCount) & " snap points. (dt= " & ApConfigBasic.GetDSMsg(beginTicks, -1, 10000000, "0", "s") & ")")
                    End If

                    costPathLinkGrid = rasterWorkspace & "\costpathlnk"
                    vArr = New VarArrayClass()
                    ' StreamLink arguments: the cost path grid, the flow direction grid and the
                    ' output grid.
                    vArr.Add(costPathGrid)
                    vArr.Add(flowDirLayer.FullDataPathFC)
                    vArr.Add(costPathLinkGrid)
                    ' StreamLink gives each section of the cost path raster between
                    ' intersections its own value, so StreamToFeature can turn each section
                    ' into one line.
                    gp.Execute("StreamLink_sa", vArr, trackcancel)

                    If messages IsNot Nothing Then
                        messages.AddMessage("Generating cost path links completed (Elapsed Time: " & ApConfigBasic.GetDSMsg(startTicks, -1, 10000000, "0", "s") & ")")
                    End If

                    ' The cost path grid is no longer needed once its links exist; a failed delete
                    ' is ignored.
                    Try
                        vArr = New VarArrayClass()
                        vArr.Add(costPathGrid)
                        gp.Execute("Delete_management", vArr, Nothing)
                    Catch ex As Exception
                    End Try

                    If Not pCostModifiedFDGridCreated Then
                        If messages IsNot Nothing Then
                            messages.AddMessage("Computing modified flow direction grid. (dt= " & ApConfigBasic.GetDSMsg(beginTicks, -1, 10000000, "0", "s") & ")")
                        End If

                        startTicks = DateTime.Now.Ticks

                        ' Fixed name in the raster workspace; this is the only place the grid is
                        ' created.
                        flowDirModifiedGrid = rasterWorkspace & "\fdrzero"
                        vArr = New VarArrayClass()
                        vArr.Add(flowDirLayer.FullDataPathFC)
                        vArr.Add("VALUE")
                        ' Remaps flow direction value 255 to 0; with "Data", every other cell
                        ' keeps its value. This is built once, on the first iteration that
                        ' reaches this stage, reused by later iterations, and deleted in the
                        ' final clean up.
                        vArr.Add("255 0")
                        vArr.Add(flowDirModifiedGrid)
                        vArr.Add("Data")
                        gp.Execute("Reclassify_sa", vArr, trackcancel)
                        pCostModifiedFDGridCreated = True

                        If messages IsNot Nothing Then
                            messages.AddMessage("Generating modified flow direction grid completed. (Elapsed Time: " & ApConfigBasic.GetDSMsg(startTicks, -1, 10000000, "0", "s") & ")")
                        End If
                    End If

                    If messages IsNot Nothing Then
                        messages.AddMessage("Generating paths. (dt= " & ApConfigBasic.GetDSMsg(beginTicks, -1, 10000000, "0", "s") & ")")
                    End If

                    startTicks = DateTime.Now.Ticks
                    ' Fixed name in the scratch geodatabase; the clean up at the end of the
                    ' iteration deletes it.
                    edgePathsFC = projectWorkspace.PathName & "\edgepaths"
                    vArr = New VarArrayClass()
                    ' StreamToFeature arguments: the link grid, the reclassified flow direction
                    ' grid, the output lines and NO_SIMPLIFY.
                    vArr.Add(costPathLinkGrid)
                    vArr.Add(flowDirModifiedGrid)
                    vArr.Add(edgePathsFC)
                    vArr.Add("NO_SIMPLIFY")
                    ' NO_SIMPLIFY keeps every cell-to-cell vertex. The output's FROM_NODE and
                    ' TO_NODE fields drive the downstream walk in the second pass.
                    gp.Execute("StreamToFeature_sa", vArr, trackcancel)

                    If messages IsNot Nothing Then
                        messages.AddMessage("Generating paths completed (Elapsed Time: " & ApConfigBasic.GetDSMsg(startTicks, -1, 10000000, "0", "s") & ")")
                    End If

                    ' The link grid is deleted once the lines exist.
                    Try
                        vArr = New VarArrayClass()
                        vArr.Add(costPathLinkGrid)
                        gp.Execute("Delete_management", vArr, Nothing)
                    Catch ex As Exception
                    End Try

                    ' Opens the new lines for the spatial queries and the FROM_NODE walk.
                    costPathFC = gpUtil.OpenFeatureClassFromString(edgePathsFC)

                    If queryFilter IsNot Nothing Then
                        Marshal.ReleaseComObject(queryFilter)
                        queryFilter = Nothing
                    End If
                    ' Same eligibility filter as the first pass; the first pass does not write
                    ' ISDONE, so the same boundaries qualify again.
                    queryFilter = New QueryFilterClass()
                    queryFilter.WhereClause = boundaryLayer.Fields.GetApFieldByTagName("ISINCLUDED").Name & " = 1 AND (" & boundaryLayer.Fields.GetApFieldByTagName("ISDONE").Name & " = 0 OR " & boundaryLayer.Fields.GetApFieldByTagName("ISDONE").Name & " is null)"
                    queryFilter.WhereClause = queryFilter.WhereClause & " AND (" & boundaryLayer.Fields.GetApFieldByTagName("HYDROID").Name & " is not null)"
                    If featureCursor IsNot Nothing Then
                        Marshal.ReleaseComObject(featureCursor)
                        featureCursor = Nothing
                    End If

                    ' Reopens an update cursor over the same source the first pass used (the
                    ' fishnet part selection, the user's selection or the whole class) so the
                    ' second pass can write ISDONE.
                    If numberOfIterations > 1 Then
                        drawatFeatureSelectionSet.Update(queryFilter, False, featureCursor)
                    ElseIf drainageAreaSelectionSet.Count > 0 Then
                        drainageAreaSelectionSet.Update(queryFilter, False, featureCursor)
                    Else
                        featureCursor = boundaryFeatureClass.Update(queryFilter, False)
                    End If

                    If queryFilter IsNot Nothing Then
                        Marshal.ReleaseComObject(queryFilter)
                        queryFilter = Nothing
                    End If

                    Try
                        ' Indexes on the fields queried in the second pass: snap and path
                        ' points by FEATUREID, cost path lines by FROM_NODE and TO_NODE, and
                        ' junctions by HYDROID. Failures are ignored.
                        If Not pApUtilsG.FieldIndexExists(SnappointPts, "FEATUREID") And Not pApUtilsG.FieldIndexExists(SnappointPts, "FEATUREID_Index") Then
                            vArr = New VarArrayClass()
                            vArr.Add(SnappointPts)
                            vArr.Add("FEATUREID")
                            vArr.Add("FEATUREID_Index")
                            vArr.Add("NON_UNIQUE")
                            vArr.Add("ASCENDING")
                            gp.Execute("AddIndex_management", vArr, trackcancel)
                        End If
                    Catch ex As Exception
                    End Try

                    Try
                        If Not pApUtilsG.FieldIndexExists(costPathFC, "FROM_NODE") And Not pApUtilsG.FieldIndexExists(costPathFC, "FROM_NODE_Index") Then
                            vArr = New VarArrayClass()
                            vArr.Add(costPathFC)
                            vArr.Add("FROM_NODE")
                            vArr.Add("FROM_NODE_Index")
                            vArr.Add("NON_UNIQUE")
                            vArr.Add("ASCENDING")
                            gp.Execute("AddIndex_management", vArr, trackcancel)
                        End If
                    Catch ex As Exception
                    End Try

                    Try
                        If Not pApUtilsG.FieldIndexExists(costPathFC, "TO_NODE") And Not pApUtilsG.FieldIndexExists(costPathFC, "TO_NODE_Index") Then
                            vArr = New VarArrayClass()
                            vArr.Add(costPathFC)
                            vArr.Add("TO_NODE")
                            vArr.Add("TO_NODE_Index")
                            vArr.Add("NON_UNIQUE")
                            vArr.Add("ASCENDING")
                            gp.Execute("AddIndex_management", vArr, trackcancel)
                        End If
                    Catch ex As Exception
                    End Try

                    Try
                        If Not pApUtilsG.FieldIndexExists(pathFC, "FEATUREID") And Not pApUtilsG.FieldIndexExists(pathFC, "FEATUREID_Index") Then
                            vArr = New VarArrayClass()
                            vArr.Add(pathFC)
                            vArr.Add("FEATUREID")
                            vArr.Add("FEATUREID_Index")
                            vArr.Add("NON_UNIQUE")
                            vArr.Add("ASCENDING")
                            gp.Execute("AddIndex_management", vArr, trackcancel)
                        End If
                    Catch ex As Exception
                    End Try

                    Try
                        If Not pApUtilsG.FieldIndexExists(hydroJunctionFeatureClass, "HYDROID") And Not pApUtilsG.FieldIndexExists(hydroJunctionFeatureClass, "HYDROID_Index") Then
                            vArr = New VarArrayClass()
                            vArr.Add(hydroJunctionFeatureClass)
                            vArr.Add("HYDROID")
                            vArr.Add("HYDROID_Index")
                            vArr.Add("NON_UNIQUE")
                            vArr.Add("ASCENDING")
                            gp.Execute("AddIndex_management", vArr, trackcancel)
                        End If
                    Catch ex As Exception
                    End Try

                    ' The progress range is the first pass's visited count.
                    If TOTALSELECTIONINTERNAL > 0 AndAlso stepProgressor IsNot Nothing Then
                        stepProgressor.MinRange = 0
                        stepProgressor.MaxRange = CInt(TOTALSELECTIONINTERNAL)
                        stepProgressor.StepValue = 1
                        stepProgressor.Message = "Generating drainage link between pitted drainage areas..."
                        stepProgressor.Position = 0
                        cStepProgressor = CInt(TOTALSELECTIONINTERNAL / 100)
                        If cStepProgressor < 1 Then
                            cStepProgressor = 1
                        End If
                        stepProgressor.Show()
                    End If

                    If messages IsNot Nothing Then
                        messages.AddMessage("Generating final drainage link between pitted drainage areas for " & CStr(TOTALSELECTIONINTERNAL) & " drainage boundary lines. (dt= " & ApConfigBasic.GetDSMsg(beginTicks, -1, 10000000, "0", "s") & ")")
                    End If

                    startTicks = DateTime.Now.Ticks

                    ' Edit session for the second pass, set up on HydroEdge.
                    gpUtil.SetupEditSession(hydroEdgeFC)
                    ' Opens fresh insert cursors for the second pass, because the first pass's
                    ' cursors were released after its final flush.
                    hydroEdgeFeatureCursor2 = hydroEdgeFC.Insert(True)
                    ' New buffers as well, since the first pass released its own.
                    hydroEdgeFeatureBuffer = hydroEdgeFC.CreateFeatureBuffer()
                    boundaryLineFeatureCursor = pBoundaryDrainageLineFC.Insert(True)
                    boundaryLineFeatureBuffer = pBoundaryDrainageLineFC.CreateFeatureBuffer()

                    ' The second pass restarts from the first boundary. Its counter restarts
                    ' at 0 for progress and for the final link count.
                    boundaryFeature = featureCursor.NextFeature()
                    flushCounter = 0
                    TOTALSELECTIONINTERNAL = 0

                    While boundaryFeature IsNot Nothing
                        If trackcancel IsNot Nothing AndAlso Not trackcancel.Continue() Then
                            Return ""
                        End If

                        ' HydroID of the boundary, matched against FEATUREID in both scratch
                        ' classes.
                        boundaryID = boundaryFeature.Value(iBoundarFidIdx)
                        pathQueryFilter = New QueryFilterClass()
                        ' The path point class holds one vertex per boundary that reached the
                        ' first-pass linking step, keyed by FEATUREID. Boundaries without one
                        ' are skipped here and keep ISDONE unset.
                        pathQueryFilter.WhereClause = "FEATUREID=" & boundaryID
                        pathPointCursor = pathFC.Search(pathQueryFilter, False)
                        pathPointFeature = pathPointCursor.NextFeature()

                        If pathPointFeature IsNot Nothing Then
                            ' The lowest vertex stored for this boundary, with Z already turned
                            ' off.
                            pathPoint = CType(pathPointFeature.ShapeCopy, IPoint)
                            snapPointQueryFilter = New QueryFilterClass()
                            ' Each side stores at most one snap point, so the loop below runs
                            ' zero, one or two times per boundary.
                            snapPointQueryFilter.WhereClause = "FEATUREID=" & boundaryID
                            snapPointCursor = SnappointPts.Search(snapPointQueryFilter, False)
                            snapPointFeature = snapPointCursor.NextFeature()

                            While snapPointFeature IsNot Nothing
                                snapPoint = CType(snapPointFeature.ShapeCopy, IPoint)
                                snapptBuffer = CType(snapPoint, ITopologicalOperator)
                                ' The search radius is maxDist, one hundredth of a cell, so
                                ' only lines passing at or very near the snap point are
                                ' returned; 10-unit cells give a radius of 0.1.
                                searchShape = snapptBuffer.Buffer(maxDist)
                                ' DRAINID of the snap point becomes the DRAINID of the edge.
                                drainID = snapPointFeature.Value(snapPointDrainIDIdx)

                                ' Cost path lines meeting the small buffer; pathCount tells how
                                ' many.
                                pathCursor = GDBHelper.SpatialQuery(costPathFC, searchShape, esriSpatialRelEnum.esriSpatialRelIntersects, pathCount, exMessage)
                                If pathCursor IsNot Nothing Then
                                    snapPtFullStr = Format(snapPoint.X, snapPtStr) & "," & Format(snapPoint.Y, snapPtStr)
                                    ' Several cost path lines can touch the search buffer. The
                                    ' one whose first vertex formats to the same key as the
                                    ' snap point is used. If none does, the cursor runs out,
                                    ' pathFeature ends as Nothing, and no edge is written for
                                    ' this snap point.
                                    pathFeature = Nothing
                                    If pathCount > 1 Then
                                        isFound = False
                                        While Not isFound
                                            pathFeature = pathCursor.NextFeature()
                                            If pathFeature Is Nothing Then
                                                Exit While
                                            End If
                                            pathPolyline = CType(pathFeature.ShapeCopy, IPolyline)
                                            sPt = Format(pathPolyline.FromPoint.X, snapPtStr) & "," & Format(pathPolyline.FromPoint.Y, snapPtStr)
                                            If sPt = snapPtFullStr Then
                                                isFound = True
                                                Exit While
                                            End If
                                        End While
                                    ElseIf pathCount = 1 Then
                                        ' With a single line it is taken without checking where it
                                        ' starts.
                                        pathFeature = pathCursor.NextFeature()
                                    End If

                                    If pathFeature IsNot Nothing Then
                                        pathPolyline = CType(pathFeature.ShapeCopy, IPolyline)
                                        sPt = Format(pathPolyline.FromPoint.X, snapPtStr) & "," & Format(pathPolyline.FromPoint.Y, snapPtStr)
                                        ' When the chosen line does not start at the snap
                                        ' cell, the part before the snap point's position is
                                        ' cut off so the edge begins there. asRatio is False,
                                        ' so the distance is in map units.
                                        If sPt <> snapPtFullStr Then
                                            pOutPoint = New PointClass()
                                            ' Finds how far along the line the snap point lies, in
                                            ' map units, and keeps the rest of the line from there
                                            ' to its end.
                                            pathPolyline.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, snapPoint, False, pOutPoint, dDistAlongCurve, dDistFromCurve, bRightSide)
                                            pathPolyline.GetSubcurve(dDistAlongCurve, pathPolyline.Length, False, pathCurve)
                                        Else
                                            ' The line already starts at the snap cell and is used
                                            ' whole.
                                            pathCurve = pathPolyline
                                        End If

                                        If pathPtColl IsNot Nothing Then
                                            Marshal.ReleaseComObject(pathPtColl)
                                            pathPtColl = Nothing
                                        End If

                                        ' pQueryPoint receives the nearest-point output of the
                                        ' query below.
                                        pQueryPoint = New PointClass()
                                        If pathCurve IsNot Nothing Then
                                            If pathCurve.IsEmpty Then
                                                ' An empty curve is kept as it is, with a warning
                                                ' listing the line start key and the snap point key;
                                                ' the walk below still appends to its point
                                                ' collection.
                                                pathPtColl = CType(pathCurve, IPointCollection)
                                                If messages IsNot Nothing Then
                                                    messages.AddWarning("FeatureID= " & boundaryID & " DrainID= " & drainID & " sXY <> sXYSnapPoint " & sPt & " : " & snapPtFullStr)
                                                End If
                                            Else
                                                ' pathPoint is the lowest boundary vertex saved in
                                                ' the first pass. If the path passes within maxDist
                                                ' / 100 of it (0.003 units for 30-unit cells), the
                                                ' part before that position is dropped. Whenever the
                                                ' vertex is off the path at all, it is then inserted
                                                ' as the first vertex, so every edge starts on the
                                                ' boundary.
                                                pathCurve.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pathPoint, False, pQueryPoint, dDistAlongCurve, dDistAcross, bRightSide)
                                                If dDistAcross < maxDist / 100 Then
                                                    pathCurve.GetSubcurve(dDistAlongCurve, pathCurve.Length, False, pathCurve)
                                                End If
                                                pathPtColl = CType(pathCurve, IPointCollection)
                                                If dDistAcross > 0 Then
                                                    pathPtColl.AddPoint(pathPoint, 0)
                                                End If
                                            End If
                                        End If

                                        If pQueryPoint IsNot Nothing Then
                                            Marshal.ReleaseComObject(pQueryPoint)
                                            pQueryPoint = Nothing
                                        End If

                                        ' ISPITTED was written from a Boolean into a SHORT
                                        ' field, and any nonzero value reads back as True.
                                        ' Pitted snap points keep their whole downstream path.
                                        ' Non-pitted ones look up the drainage area's junction
                                        ' by HYDROID so the path can be cut where it reaches
                                        ' that junction.
                                        isPitted = CBool(snapPointFeature.Value(snapPointIsPittedIdx))
                                        If Not isPitted Then
                                            junctionQueryFilter = New QueryFilterClass()
                                            ' The junction's HydroID is compared with the
                                            ' JUNCTIONID stored on the snap point.
                                            junctionQueryFilter.WhereClause = "HYDROID= " & snapPointFeature.Value(snapPointJunctionIDIdx)
                                            junctionCursor = hydroJunctionFeatureClass.Search(junctionQueryFilter, False)
                                            junctionFeature = junctionCursor.NextFeature()
                                            If junctionCursor IsNot Nothing Then
                                                Marshal.ReleaseComObject(junctionCursor)
                                                junctionCursor = Nothing
                                            End If
                                            If junctionQueryFilter IsNot Nothing Then
                                                Marshal.ReleaseComObject(junctionQueryFilter)
                                                junctionQueryFilter = Nothing
                                            End If
                                        End If

                                        'follow the downstream paths until the junction is reached
                                        toNode = pathFeature.Value(pathFeature.Fields.FindField("TO_NODE"))
                                        ' For a line whose TO_NODE is 12 the filter reads
                                        ' FROM_NODE =12; each appended line then supplies the next
                                        ' node.
                                        nextPathQueryFilter = New QueryFilterClass()
                                        nextPathQueryFilter.WhereClause = "FROM_NODE =" & toNode
                                        isFound = False
                                        ' Walks the StreamToFeature lines downstream by
                                        ' matching FROM_NODE to the last TO_NODE and appending
                                        ' each line's vertices. Only the first line starting
                                        ' at a node is taken. The walk stops when a non-pitted
                                        ' snap point's junction is reached, when no line
                                        ' starts at the current node, or when the search
                                        ' returns no cursor.
                                        While Not isFound
                                            nextPathCursor = costPathFC.Search(nextPathQueryFilter, False)
                                            If nextPathCursor IsNot Nothing Then
                                                nextPathFeature = nextPathCursor.NextFeature()
                                                If nextPathFeature IsNot Nothing Then
                                                    ' pathPtColl is the point collection of pathCurve,
                                                    ' so appending here extends the edge geometry in
                                                    ' place.
                                                    pathPtColl.AddPointCollection(CType(nextPathFeature.ShapeCopy, IPointCollection))
                                                    If Not isPitted AndAlso junctionFeature IsNot Nothing Then
                                                        pQueryPoint = New PointClass()
                                                        pathCurve.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, CType(junctionFeature.ShapeCopy, IPoint), True, pQueryPoint, dDistAlongCurve, dDistFromCurve, bRightSide)
                                                        ' QueryPointAndDistance is called with asRatio True
                                                        ' here, so dDistAlongCurve is a fraction of the
                                                        ' curve length from 0 to 1 and the first test always
                                                        ' holds. The junction is accepted when it lies
                                                        ' within maxDist of the path. GetSubcurve with the
                                                        ' same ratio then cuts the path at the junction's
                                                        ' position; for example, a ratio of 0.4 on a
                                                        ' 250-unit path keeps the first 100 units and ends
                                                        ' the walk.
                                                        If dDistAlongCurve <= 1 And dDistFromCurve < maxDist Then
                                                            pathCurve.GetSubcurve(0, dDistAlongCurve, True, pathCurve)
                                                            isFound = True
                                                        End If
                                                        If pQueryPoint IsNot Nothing Then
                                                            Marshal.ReleaseComObject(pQueryPoint)
                                                            pQueryPoint = Nothing
                                                        End If
                                                    End If
                                                    If Not isFound Then
                                                        ' The TO_NODE index is looked up on pathFeature's
                                                        ' fields but read from nextPathFeature; both rows
                                                        ' come from costPathFC, so they share one schema and
                                                        ' the index is valid.
                                                        toNode = nextPathFeature.Value(pathFeature.Fields.FindField("TO_NODE"))
                                                        If nextPathQueryFilter IsNot Nothing Then
                                                            Marshal.ReleaseComObject(nextPathQueryFilter)
                                                            nextPathQueryFilter = Nothing
                                                        End If
                                                        nextPathQueryFilter = New QueryFilterClass()
                                                        nextPathQueryFilter.WhereClause = "FROM_NODE =" & toNode
                                                    End If
                                                Else
                                                    ' No line starts at this node, so the walk ends
                                                    ' here.
                                                    isFound = True
                                                    If Not isPitted AndAlso junctionFeature IsNot Nothing Then
                                                        pQueryPoint = New PointClass()
                                                        pathCurve.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, CType(junctionFeature.ShapeCopy, IPoint), True, pQueryPoint, dDistAlongCurve, dDistFromCurve, bRightSide)
                                                        ' Same junction test as inside the walk, made once
                                                        ' more when no further line exists, so a junction on
                                                        ' the last line still clips the edge.
                                                        If dDistAlongCurve <= 1 And dDistFromCurve < maxDist Then
                                                            pathCurve.GetSubcurve(0, dDistAlongCurve, True, pathCurve)
                                                            isFound = True
                                                        End If
                                                        If pQueryPoint IsNot Nothing Then
                                                            Marshal.ReleaseComObject(pQueryPoint)
                                                            pQueryPoint = Nothing
                                                        End If
                                                    End If
                                                End If
                                            Else
                                                isFound = True
                                                If Not isPitted AndAlso junctionFeature IsNot Nothing Then
                                                    pQueryPoint = New PointClass()
                                                    pathCurve.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, CType(junctionFeature.ShapeCopy, IPoint), True, pQueryPoint, dDistAlongCurve, dDistFromCurve, bRightSide)
                                                    ' Same junction test for the case where the search
                                                    ' returned no cursor.
                                                    If dDistAlongCurve <= 1 And dDistFromCurve < maxDist Then
                                                        pathCurve.GetSubcurve(0, dDistAlongCurve, True, pathCurve)
                                                        isFound = True
                                                    End If
                                                    If pQueryPoint IsNot Nothing Then
                                                        Marshal.ReleaseComObject(pQueryPoint)
                                                        pQueryPoint = Nothing
                                                    End If
                                                End If
                                            End If

                                            If nextPathCursor IsNot Nothing Then
                                                Marshal.ReleaseComObject(nextPathCursor)
                                                nextPathCursor = Nothing
                                            End If
                                            If nextPathFeature IsNot Nothing Then
                                                Marshal.ReleaseComObject(nextPathFeature)
                                                nextPathFeature = Nothing
                                            End If
                                        End While

                                        ' Edges are written in the HydroEdge spatial
                                        ' reference. Projection is skipped when either
                                        ' reference is missing.
                                        If pathCurve.SpatialReference IsNot Nothing And pSptialReference IsNot Nothing Then
                                            pathCurve.Project(pSptialReference)
                                        End If

                                        ' The finished edge goes through the second pass's insert
                                        ' cursor with the same Boundary Link values as the
                                        ' straight links.
                                        hydroEdgeFeatureBuffer.Shape = pathCurve
                                        hydroEdgeFeatureBuffer.Value(edgeFlowDirIdx) = 0
                                        hydroEdgeFeatureBuffer.Value(edgeFTypeIdx) = "Boundary Link"
                                        hydroEdgeFeatureBuffer.Value(edgeTypeIdx) = 1
                                        hydroEdgeFeatureBuffer.Value(edgeEnabledIdx) = 1
                                        hydroEdgeFeatureBuffer.Value(edgeDrainIDIdx) = drainID
                                        hydroEdgeFeatureCursor2.InsertFeature(hydroEdgeFeatureBuffer)

                                        boundaryLineFeatureBuffer.Shape = pathCurve
                                        boundaryLineFeatureBuffer.Value(linkIDIdx) = boundaryID
                                        boundaryLineFeatureBuffer.Value(linkDrainIDIdx) = drainID
                                        boundaryLineFeatureBuffer.Value(linkFTypeIdx) = "Boundary Link"
                                        boundaryLineFeatureCursor.InsertFeature(boundaryLineFeatureBuffer)

                                        ' The junction of a non-pitted snap point is released
                                        ' after its edge is written.
                                        If junctionFeature IsNot Nothing Then
                                            Marshal.ReleaseComObject(junctionFeature)
                                            junctionFeature = Nothing
                                        End If
                                    End If

                                    If pathCursor IsNot Nothing Then
                                        Marshal.ReleaseComObject(pathCursor)
                                        pathCursor = Nothing
                                    End If
                                End If

                                ' Releases the geometries of this snap point before the next one.
                                If snapPoint IsNot Nothing Then
                                    Marshal.ReleaseComObject(snapPoint)
                                    snapPoint = Nothing
                                End If
                                If pathCurve IsNot Nothing Then
                                    Marshal.ReleaseComObject(pathCurve)
                                    pathCurve = Nothing
                                End If
                                If pathPolyline IsNot Nothing Then
                                    Marshal.ReleaseComObject(pathPolyline)
                                    pathPolyline = Nothing
                                End If
                                If pathPtColl IsNot Nothing Then
                                    Marshal.ReleaseComObject(pathPtColl)
                                    pathPtColl = Nothing
                                End If
                                If searchShape IsNot Nothing Then
                                    Marshal.ReleaseComObject(searchShape)
                                    searchShape = Nothing
                                End If
                                If snapptBuffer IsNot Nothing Then
                                    Marshal.ReleaseComObject(snapptBuffer)
                                    snapptBuffer = Nothing
                                End If

                                ' Next snap point of this boundary.
                                snapPointFeature = snapPointCursor.NextFeature()
                            End While

                            If snapPointCursor IsNot Nothing Then
                                Marshal.ReleaseComObject(snapPointCursor)
                                snapPointCursor = Nothing
                            End If
                            If snapPointQueryFilter IsNot Nothing Then
                                Marshal.ReleaseComObject(snapPointQueryFilter)
                                snapPointQueryFilter = Nothing
                            End If

                            If stepProgressor IsNot Nothing Then
                                If TOTALSELECTIONINTERNAL Mod cStepProgressor = 0 Then
                                    stepProgressor.Step()
                                End If
                                stepProgressor.Message = "Generating boundary links  for the link " & boundaryID & ", now processing " & CStr(TOTALSELECTIONINTERNAL) & " ... Hit Esc to Cancel"
                            End If

                            ' Counts boundaries that had a path point; unlike the first pass,
                            ' skipped boundaries are not counted.
                            flushCounter = flushCounter + 1
                            TOTALSELECTIONINTERNAL = TOTALSELECTIONINTERNAL + 1
                            ' Flushes the buffered edge and line inserts every 500 boundaries.
                            If flushCounter = 500 Then
                                hydroEdgeFeatureCursor2.Flush()
                                boundaryLineFeatureCursor.Flush()
                                flushCounter = 0
                            End If

                            ' Only boundaries that had a path point get ISDONE = 1. The
                            ' selection filter requires ISDONE to be 0 or null, so these
                            ' boundaries drop out of later runs, while skipped boundaries stay
                            ' eligible.
                            boundaryFeature.Value(iIsDoneIdx) = 1
                            featureCursor.UpdateFeature(boundaryFeature)
                        End If

                        If pathPointFeature IsNot Nothing Then
                            Marshal.ReleaseComObject(pathPointFeature)
                            pathPointFeature = Nothing
                        End If
                        If pathPointCursor IsNot Nothing Then
                            Marshal.ReleaseComObject(pathPointCursor)
                            pathPointCursor = Nothing
                        End If
                        If pathPoint IsNot Nothing Then
                            Marshal.ReleaseComObject(pathPoint)
                            pathPoint = Nothing
                        End If
                        If pathQueryFilter IsNot Nothing Then
                            Marshal.ReleaseComObject(pathQueryFilter)
                            pathQueryFilter = Nothing
                        End If

                        ' Next boundary of the second pass.
                        boundaryFeature = featureCursor.NextFeature()
                    End While

                    ' Writes the remaining edges and lines, then closes the second pass's edit
                    ' session.
                    hydroEdgeFeatureCursor2.Flush()
                    boundaryLineFeatureCursor.Flush()
                    gpUtil.CleanupEditSession(False)

                    If stepProgressor IsNot Nothing Then
                        stepProgressor.Hide()
                    End If

                    If hydroEdgeFeatureCursor2 IsNot Nothing Then
                        Marshal.ReleaseComObject(hydroEdgeFeatureCursor2)
                        hydroEdgeFeatureCursor2 = Nothing
                    End If
                    If boundaryLineFeatureCursor IsNot Nothing Then
                        Marshal.ReleaseComObject(boundaryLineFeatureCursor)
                        boundaryLineFeatureCursor = Nothing
                    End If
                    If featureCursor IsNot Nothing Then
                        Marshal.ReleaseComObject(featureCursor)
                        featureCursor = Nothing
                    End If
                    If pathCursor IsNot Nothing Then
                        Marshal.ReleaseComObject(pathCursor)
                        pathCursor = Nothing
                    End If

                    If messages IsNot Nothing Then
                        ' The count reported is of boundaries handled in the second pass.
                        messages.AddMessage(CStr(TOTALSELECTIONINTERNAL) & " link(s) created. (Elapsed Time: " & ApConfigBasic.GetDSMsg(startTicks, -1, 10000000, "0", "s") & ")")
                    End If
                End If

                ' HydroIDs are assigned only when this iteration created snap points or direct
                ' links. OVERWRITE_NO leaves existing IDs untouched, so only the newly
                ' inserted edges and junctions get IDs.
                If iDistanceCount + cntDPT > 0 Then
                    If messages IsNot Nothing Then
                        messages.AddMessage("Assigning HydroIDs to HydroEdge and HydroJunction feature classes. (dt= " & ApConfigBasic.GetDSMsg(beginTicks, -1, 10000000, "0", "s") & ")")
                    End If
                    ' AssignHydroID_archydro runs on HydroEdge and then on HydroJunction, each
                    ' addressed by its full data path.
                    gp = New GeoProcessorClass()
                    gp.AddOutputsToMap = False
                    vArr = New VarArrayClass()
                    vArr.Add(hydroEdgeFCLayer.FullDataPathFC)
                    vArr.Add("OVERWRITE_NO")
                    gp.Execute("AssignHydroID_archydro", vArr, trackcancel)
                    vArr = New VarArrayClass()
                    vArr.Add(hydroJunctionFCLayer.FullDataPathFC)
                    vArr.Add("OVERWRITE_NO")
                    gp.Execute("AssignHydroID_archydro", vArr, trackcancel)
                End If

                If messages IsNot Nothing Then
                    messages.AddMessage("Cleaning up temporary data. (dt= " & ApConfigBasic.GetDSMsg(beginTicks, -1, 10000000, "0", "s") & ")")
                End If

                ' The edge paths class object is released before Delete_management runs on its
                ' path.
                If costPathFC IsNot Nothing Then
                    Marshal.ReleaseComObject(costPathFC)
                    costPathFC = Nothing
                End If

                ' This iteration's temporary data is deleted before the next one starts. A
                ' failed delete is ignored.
                If edgePathsFC <> "" Then
                    Try
                        vArr = New VarArrayClass()
                        vArr.Add(edgePathsFC)
                        gp.Execute("Delete_management", vArr, Nothing)
                        edgePathsFC = ""
                    Catch ex As Exception
                    End Try
                End If

                ' The snap point class object is released before its path is deleted.
                If SnappointPts IsNot Nothing Then
                    Marshal.ReleaseComObject(SnappointPts)
                    SnappointPts = Nothing
                End If

                If snapPathDir <> "" Then
                    Try
                        vArr = New VarArrayClass()
                        vArr.Add(snapPathDir)
                        gp.Execute("Delete_management", vArr, Nothing)
                        snapPathDir = ""
                    Catch ex As Exception
                    End Try
                End If

                ' The path point class object is released before its path is deleted.
                If pathFC IsNot Nothing Then
                    Marshal.ReleaseComObject(pathFC)
                    pathFC = Nothing
                End If

                If pathFCNamePath <> "" Then
                    Try
                        vArr = New VarArrayClass()
                        vArr.Add(pathFCNamePath)
                        gp.Execute("Delete_management", vArr, Nothing)
                        pathFCNamePath = ""
                    Catch ex As Exception
                    End Try
                End If
            Next

            If messages IsNot Nothing Then
                messages.AddMessage("Final clean up. (dt= " & ApConfigBasic.GetDSMsg(beginTicks, -1, 10000000, "0", "s") & ")")
            End If

            ' The reclassified flow direction grid shared by all iterations is deleted once, after
            ' the last one.
            If flowDirModifiedGrid <> "" Then
                Try
                    vArr = New VarArrayClass()
                    vArr.Add(flowDirModifiedGrid)
                    gp.Execute("Delete_management", vArr, Nothing)
                Catch ex As Exception
                End Try
            End If

            ' Restores the boundary layer selection captured at the start.
            drainageAreaFeatureSelection.Clear()
            ' When no boundaries were selected at the start, this set is empty and the layer ends
            ' with no selection.
            If drainageAreaSelectionSet IsNot Nothing Then
                drainageAreaFeatureSelection.SelectionSet = drainageAreaSelectionSet
                drainageAreaFeatureSelection.SelectionSet.Refresh()
            End If

            Return "Drainage Connectivity Characterization computed successfully!"
        Catch ex As Exception
            ' Any exception ends the run and is returned as text instead of being rethrown.
            exMessage = ex.ToString()
            ' The edit session is cleaned up with True here, and the Finally block then calls
            ' CleanupEditSession with False as well.
            gpUtil.CleanupEditSession(True)
            Return ex.ToString()
        Finally
            ' Runs on every exit, including the early returns for cancellation, missing data and a
            ' failed VAT build.
            gpUtil.CleanupEditSession(False)
            ' gp is replaced several times during the run. The saved settings and environment
            ' values are applied to whichever instance is current here.
            If gp IsNot Nothing Then
                gp.AddOutputsToMap = addOutputsToMap
                gp.OverwriteOutput = overwriteOutput
                gp.SetEnvironmentValue("Extent", savedExtent)
                gp.SetEnvironmentValue("SnapRaster", savedSnapRaster)
            End If
            If pDist IsNot Nothing Then
                Marshal.ReleaseComObject(pDist)
                pDist = Nothing
            End If
            If pDrawatFeatureCursor1 IsNot Nothing Then
                Marshal.ReleaseComObject(pDrawatFeatureCursor1)
                pDrawatFeatureCursor1 = Nothing
            End If
            If featureCursor IsNot Nothing Then
                Marshal.ReleaseComObject(featureCursor)
                featureCursor = Nothing
            End If
            If hydroEdgeFeatureCursor IsNot Nothing Then
                Marshal.ReleaseComObject(hydroEdgeFeatureCursor)
                hydroEdgeFeatureCursor = Nothing
            End If
            If hydroEdgeFeatureCursor2 IsNot Nothing Then
                Marshal.ReleaseComObject(hydroEdgeFeatureCursor2)
                hydroEdgeFeatureCursor2 = Nothing
            End If
            If hydroJunctionFeatureCursor IsNot Nothing Then
                Marshal.ReleaseComObject(hydroJunctionFeatureCursor)
                hydroJunctionFeatureCursor = Nothing
            End If
            If snapPointFeatureCursor IsNot Nothing Then
                Marshal.ReleaseComObject(snapPointFeatureCursor)
                snapPointFeatureCursor = Nothing
            End If
            If pathFeatureCursor IsNot Nothing Then
                Marshal.ReleaseComObject(pathFeatureCursor)
                pathFeatureCursor = Nothing
            End If
            If boundaryLineFeatureCursor IsNot Nothing Then
                Marshal.ReleaseComObject(boundaryLineFeatureCursor)
                boundaryLineFeatureCursor = Nothing
            End If
            If drawatFeatureSelectionSet IsNot Nothing Then
                Marshal.ReleaseComObject(drawatFeatureSelectionSet)
                drawatFeatureSelectionSet = Nothing
            End If
            If drainageAreaFeatureSelection IsNot Nothing Then
                Marshal.ReleaseComObject(drainageAreaFeatureSelection)
                drainageAreaFeatureSelection = Nothing
            End If
            If boundaryFeatureClass IsNot Nothing Then
                Marshal.ReleaseComObject(boundaryFeatureClass)
                boundaryFeatureClass = Nothing
            End If
            If pBoundaryDrainageLineLayer IsNot Nothing Then
                Marshal.ReleaseComObject(pBoundaryDrainageLineLayer)
                pBoundaryDrainageLineLayer = Nothing
            End If
            If pFeatureCursorENF IsNot Nothing Then
                Marshal.ReleaseComObject(pFeatureCursorENF)
                pFeatureCursorENF = Nothing
            End If
            If pDrawatFeatureCursor2 IsNot Nothing Then
                Marshal.ReleaseComObject(pDrawatFeatureCursor2)
                pDrawatFeatureCursor2 = Nothing
            End If
            If pFeatureCursorENT IsNot Nothing Then
                Marshal.ReleaseComObject(pFeatureCursorENT)
            End If
            If drainPointFeatureCursor IsNot Nothing Then
                Marshal.ReleaseComObject(drainPointFeatureCursor)
                drainPointFeatureCursor = Nothing
            End If
            If pDemSurface IsNot Nothing Then
                Marshal.FinalReleaseComObject(pDemSurface)
                pDemSurface = Nothing
            End If
            If pRasterSurface IsNot Nothing Then
                Marshal.FinalReleaseComObject(pRasterSurface)
                pRasterSurface = Nothing
            End If
            If pRasterBandCollection IsNot Nothing Then
                Marshal.FinalReleaseComObject(pRasterBandCollection)
                pRasterBandCollection = Nothing
            End If
            If cursor IsNot Nothing Then
                Marshal.ReleaseComObject(cursor)
                cursor = Nothing
            End If
            If pRasProp IsNot Nothing Then
                Marshal.ReleaseComObject(pRasProp)
                pRasProp = Nothing
            End If
            If drainageAreaFeatureClass IsNot Nothing Then
                Marshal.ReleaseComObject(drainageAreaFeatureClass)
                drainageAreaFeatureClass = Nothing
            End If
            If boundaryFeatureClass IsNot Nothing Then
                Marshal.ReleaseComObject(boundaryFeatureClass)
                boundaryFeatureClass = Nothing
            End If
            If drainPointFeatureClass IsNot Nothing Then
                Marshal.ReleaseComObject(drainPointFeatureClass)
                drainPointFeatureClass = Nothing
            End If
            If hydroEdgeFC IsNot Nothing Then
                Marshal.ReleaseComObject(hydroEdgeFC)
                hydroEdgeFC = Nothing
            End If
            If hydroJunctionFeatureClass IsNot Nothing Then
                Marshal.ReleaseComObject(hydroJunctionFeatureClass)
                hydroJunctionFeatureClass = Nothing
            End If
            If pBoundaryDrainageLineFC IsNot Nothing Then
                Marshal.ReleaseComObject(pBoundaryDrainageLineFC)
                pBoundaryDrainageLineFC = Nothing
            End If
            If drainConnTable IsNot Nothing Then
                Marshal.ReleaseComObject(drainConnTable)
                drainConnTable = Nothing
            End If
            If boundaryFeature IsNot Nothing Then
                Marshal.ReleaseComObject(boundaryFeature)
                boundaryFeature = Nothing
            End If
            If pRExtEnv IsNot Nothing Then
                Marshal.ReleaseComObject(pRExtEnv)
                pRExtEnv = Nothing
            End If
            ' Clears the point-key dictionary built from HydroJunction and extended during the
            ' run.
            If dictSP IsNot Nothing Then
                dictSP.Clear()
                dictSP = Nothing
            End If
            If pathPtColl IsNot Nothing Then
                Marshal.ReleaseComObject(pathPtColl)
                pathPtColl = Nothing
            End If
            If snapPoint IsNot Nothing Then
                Marshal.ReleaseComObject(snapPoint)
                snapPoint = Nothing
            End If
            If snapPoint2 IsNot Nothing Then
                Marshal.ReleaseComObject(snapPoint2)
                snapPoint2 = Nothing
            End If
            If pPtColl2 IsNot Nothing Then
                Marshal.ReleaseComObject(pPtColl2)
                pPtColl2 = Nothing
            End If
            If projectWorkspace IsNot Nothing Then
                Marshal.ReleaseComObject(projectWorkspace)
                projectWorkspace = Nothing
            End If
            If pathFC IsNot Nothing Then
                Marshal.ReleaseComObject(pathFC)
                pathFC = Nothing
            End If
            If costPathFC IsNot Nothing Then
                Marshal.ReleaseComObject(costPathFC)
                costPathFC = Nothing
            End If
            If SnappointPts IsNot Nothing Then
                Marshal.ReleaseComObject(SnappointPts)
                SnappointPts = Nothing
            End If
            If junctionQueryFilter IsNot Nothing Then
                Marshal.ReleaseComObject(junctionQueryFilter)
                junctionQueryFilter = Nothing
            End If
            If junctionFeature IsNot Nothing Then
                Marshal.ReleaseComObject(junctionFeature)
                junctionFeature = Nothing
            End If
            If junctionCursor IsNot Nothing Then
                Marshal.ReleaseComObject(junctionCursor)
                junctionCursor = Nothing
            End If
            If junctionFeature IsNot Nothing Then
                Marshal.ReleaseComObject(junctionFeature)
                junctionFeature = Nothing
            End If
            If nextPathFeature IsNot Nothing Then
                Marshal.ReleaseComObject(nextPathFeature)
                nextPathFeature = Nothing
            End If
            If nextPathCursor IsNot Nothing Then
                Marshal.ReleaseComObject(nextPathCursor)
                nextPathCursor = Nothing
            End If
            If pQueryPoint IsNot Nothing Then
                Marshal.ReleaseComObject(pQueryPoint)
                pQueryPoint = Nothing
            End If
            If nextPathQueryFilter IsNot Nothing Then
                Marshal.ReleaseComObject(nextPathQueryFilter)
                nextPathQueryFilter = Nothing
            End If
            If pathQueryFilter IsNot Nothing Then
                Marshal.ReleaseComObject(pathQueryFilter)
                pathQueryFilter = Nothing
            End If
            If pSptialReference IsNot Nothing Then
                Marshal.ReleaseComObject(pSptialReference)
                pSptialReference = Nothing
            End If
            ' Deletes the empty temp files whose names served as unique dataset names; errors are
            ' ignored.
            For Each tempFile As String In tempFiles
                Try
                    System.IO.File.Delete(tempFile)
                Catch ex As Exception
                End Try
            Next
            ' Lets pending window messages run and collects the remaining COM wrappers before
            ' returning.
            Application.DoEvents()
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try
    End Function

End Class
