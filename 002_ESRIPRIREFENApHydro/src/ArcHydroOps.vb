' Builds a longest flow path line for each selected subwatershed and writes it to the
' LongestFlowPath feature class, tagged with the subwatershed's HydroID in DRAINID. For each
' subwatershed it deletes the old paths with that DRAINID, then either stores a shapeless record
' (a single-cell subwatershed) or traces a path. The trace takes the catchment that holds the
' subwatershed point and runs Spatial Analyst steps on the flow direction grid clipped to the area
' shared by subwatershed and catchment. All writes happen inside one geoprocessing edit session,
' and the Arc Hydro AssignHydroID tool runs only after that session is saved. Geoprocessor and
' raster environment settings are changed per subwatershed and put back afterwards.
Option Strict Off
Option Explicit On

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Imports System
Imports System.IO
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.PRIREFEN.ApFramework.ApUtils
Imports ESRI.PRIREFEN.ApFramework.ApUtilsGen
Imports SDF2XML
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Catalog

Partial Public Class ArcHydroOp

    ''' <summary>
    ''' Needs the layer tags FlowDirGrid, Catchment, Subwatershed, SubwatershedPoint,
    ''' LongestFlowPathCat and LongestFlowPath in apLayers. Returns 20000 on cancel and 20003 on
    ''' missing or invalid input; exMessage holds the text. Those early returns go through Finally,
    ''' which cleans up the still-open edit session with True, the same flag the Catch uses, and
    ''' puts the geoprocessor settings back.
    ''' </summary>
    Public Shared Function LongestFlowPathforSubwatersheds(ByVal apLayers As ESRI.PRIREFEN.ApFramework.ApLayers, ByVal debug As Integer, ByRef trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByRef messages As ESRI.ArcGIS.Geodatabase.IGPMessages, ByRef exMessage As String) As Integer
        Dim gptEdit As ESRI.ArcGIS.Geoprocessing.IGPUtilities2
        Dim pGp As ESRI.ArcGIS.Geoprocessing.IGeoProcessor
        Dim addOutputToMap As Boolean
        Dim overwrite As Boolean
        Dim snapdir As String
        Dim inExtent As String
        Dim pFeatureCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim pSWPointLFPCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim pLFPSearchCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim pLFPSearchFeatureCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim pFeatureCursor_Cat As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim pLFPCatCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim stepProgressor As ESRI.ArcGIS.esriSystem.IStepProgressor
        Dim pEnv As IRasterAnalysisEnvironment
        Dim pRasterPointFC As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim pFeatDataset As ESRI.ArcGIS.Geodatabase.IDataset
        Dim pNumString(0) As Integer
        Dim editSessionOpen As Boolean = False
        Try
            gptEdit = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass
            Dim pApUtilsGen As New ESRI.PRIREFEN.ApFramework.ApUtilsGen

            'sometimes the tool cannot find the output rasters due to env setting
            pGp = New ESRI.ArcGIS.Geoprocessing.GeoProcessor
            'need to intially set envoirments first
            addOutputToMap = pGp.AddOutputsToMap
            ' The current geoprocessor flags and the SnapRaster and Extent values are saved here
            ' so Finally can restore them whether the run succeeds, returns early or throws.
            overwrite = pGp.OverwriteOutput
            snapdir = pGp.GetEnvironmentValue("SnapRaster")
            inExtent = pGp.GetEnvironmentValue("Extent")


            pGp.OverwriteOutput = True 'raster works will not create if raster exists.
            pGp.AddOutputsToMap = False

            '4.1 open layers
            Dim pApDirGridLayer As ApLayer = apLayers.GetApLayerByTagName("FlowDirGrid")
            Dim pDirRaster As ESRI.ArcGIS.Geodatabase.IRaster
            Dim pDirGeoDataset As ESRI.ArcGIS.Geodatabase.IGeoDataset
            pDirGeoDataset = CType(CType(pApDirGridLayer.pLayer, ESRI.ArcGIS.Carto.IRasterLayer).Raster, ESRI.ArcGIS.Geodatabase.IGeoDataset)
            ' Snapping to the flow direction grid keeps every temporary raster written by the
            ' Con_sa and SetNull_sa tools on the same cell grid, so later cell-by-cell operations
            ' line up.
            pGp.SetEnvironmentValue("SnapRaster", pApDirGridLayer.FullDataPathFC)

            'open the catchment layer
            Dim pApCatLayer As ApLayer
            pApCatLayer = apLayers.GetApLayerByTagName("Catchment")
            Dim pCatchmentFC As ESRI.ArcGIS.Geodatabase.IFeatureClass = CType(pApCatLayer.pLayer, ESRI.ArcGIS.Carto.IFeatureLayer).FeatureClass
            ' Each layer's field index table is refreshed against its feature class before
            ' GetApFieldByTagName is used, because the index values are later passed straight to
            ' IFeature.Value.
            pApCatLayer.Fields.UpdateFieldsIndex(CType(pCatchmentFC, ESRI.ArcGIS.Geodatabase.ITable))

            'open the subwatershed layer
            Dim pApSubWSLayer As ApLayer
            pApSubWSLayer = apLayers.GetApLayerByTagName("Subwatershed")
            Dim pSubWSFeatureLayer As ESRI.ArcGIS.Carto.IFeatureLayer = CType(pApSubWSLayer.pLayer, ESRI.ArcGIS.Carto.IFeatureLayer)
            Dim pSubWSFC As ESRI.ArcGIS.Geodatabase.IFeatureClass = pSubWSFeatureLayer.FeatureClass
            pApSubWSLayer.Fields.UpdateFieldsIndex(CType(pSubWSFC, ESRI.ArcGIS.Geodatabase.ITable))

            'open the subwatershed point layer
            Dim pApSWPointLayer As ApLayer
            pApSWPointLayer = apLayers.GetApLayerByTagName("SubwatershedPoint")
            Dim pSWPointFC As ESRI.ArcGIS.Geodatabase.IFeatureClass = CType(pApSWPointLayer.pLayer, ESRI.ArcGIS.Carto.IFeatureLayer).FeatureClass
            pApSWPointLayer.Fields.UpdateFieldsIndex(CType(pSWPointFC, ESRI.ArcGIS.Geodatabase.ITable))

            'open the longest catchment flow path layer layer
            Dim pApLFPCatLayer As ApLayer
            pApLFPCatLayer = apLayers.GetApLayerByTagName("LongestFlowPathCat")
            Dim pLFPCatFC As ESRI.ArcGIS.Geodatabase.IFeatureClass = CType(pApLFPCatLayer.pLayer, ESRI.ArcGIS.Carto.IFeatureLayer).FeatureClass
            pApLFPCatLayer.Fields.UpdateFieldsIndex(CType(pLFPCatFC, ESRI.ArcGIS.Geodatabase.ITable))

            'open the longest flow path layer
            Dim pApLFPLayer As ApLayer
            pApLFPLayer = apLayers.GetApLayerByTagName("LongestFlowPath")
            Dim pLFPFC As ESRI.ArcGIS.Geodatabase.IFeatureClass = CType(pApLFPLayer.pLayer, ESRI.ArcGIS.Carto.IFeatureLayer).FeatureClass
            pApLFPLayer.Fields.UpdateFieldsIndex(CType(pLFPFC, ESRI.ArcGIS.Geodatabase.ITable))

            '5.1 get field
            Dim pCatHydroIDField As ApField
            ' The HYDROID field comes from the subwatershed layer, even though the variable name
            ' refers to the catchment; its value becomes the DRAINID of the new path.
            pCatHydroIDField = pApSubWSLayer.Fields.GetApFieldByTagName("HYDROID")

            Dim pLFPDrainIDField, pLFPLengthDownField As ApField
            pLFPDrainIDField = pApLFPLayer.Fields.GetApFieldByTagName("DRAINID")
            ' DRAINID belongs to the output layer, but LENGTHDOWN is read from the catchment
            ' longest flow path layer, where it is used to choose among candidate lines.
            pLFPLengthDownField = pApLFPCatLayer.Fields.GetApFieldByTagName("LENGTHDOWN")

            Dim pSWPointDrainIDField As ApField
            pSWPointDrainIDField = pApSWPointLayer.Fields.GetApFieldByTagName("DRAINID")

            '5.2 open edit session by gpeditor
            gptEdit.SetupEditSession(CType(pLFPFC, ESRI.ArcGIS.Geodatabase.IClass))
            ' The flag lets Finally tell whether the session still needs cleanup; the success path
            ' clears it after saving, and the Catch clears it after its own cleanup, so cleanup
            ' never runs twice.
            editSessionOpen = True

            Dim pQueryFilter As ESRI.ArcGIS.Geodatabase.IQueryFilter
            Dim selectFlag As Boolean = False
            Dim inFeatureSelection As Long
            Dim pSelectionSet As ESRI.ArcGIS.Geodatabase.ISelectionSet

            '5.3 load subwatershed selection
            Dim selectionOK As String = ApConfig.GetSelectionFeatureLayer(pSubWSFeatureLayer, pFeatureCursor, inFeatureSelection, pSelectionSet, selectFlag)

            ' A non-empty string from GetSelectionFeatureLayer means failure. On success it fills
            ' pFeatureCursor, which drives the main loop, and inFeatureSelection, which sizes the
            ' progress bar.
            If selectionOK <> "" Then
                exMessage = "Could not get the selection set for " & pApSubWSLayer.Name & ",Operation cancelled!"
                Return 20003
            End If

            Dim pFeatureSelection As ESRI.ArcGIS.Carto.IFeatureSelection
            Dim pesriSy As ESRI.ArcGIS.esriSystem.ITrackCancel
            Dim pStatusBar As ESRI.ArcGIS.esriSystem.IStatusBar

            Try
                If trackcancel Is Nothing = False Then
                    ' With Option Strict Off this is a runtime cast. If the tracker does not also
                    ' implement IStepProgressor, the cast throws, the empty Catch swallows it, and
                    ' stepProgressor stays Nothing, so no progress bar is shown.
                    stepProgressor = trackcancel ' as IStepProgressor
                End If
            Catch ex As Exception

            End Try

            ' The progress bar is set up only when more than one subwatershed is processed; the
            ' same test guards each Step call at the bottom of the loop.
            If inFeatureSelection > 1 AndAlso stepProgressor Is Nothing = False Then
                stepProgressor.MinRange = 0
                stepProgressor.MaxRange = inFeatureSelection
                stepProgressor.StepValue = 1
                stepProgressor.Message = "Generating longest flow path for subwatersheds..."
                stepProgressor.Position = 0
                stepProgressor.Show()
            End If

            ' The new default raster environment is based on the flow direction grid. Its output
            ' workspace path becomes the folder for temporary grids, and the AHTemp.gdb file
            ' geodatabase is opened or created there to hold temporary point feature classes.
            pEnv = RasterHelper.SetNewDefaultEnvironment(pDirGeoDataset, exMessage)
            Dim tempWorkspace, tempName As String
            tempWorkspace = pEnv.OutWorkspace.PathName
            Dim tempWKS As ESRI.ArcGIS.Geodatabase.IWorkspace = pEnv.OutWorkspace
            Dim aExist As Boolean = False
            Dim pTempFgdbWS As ESRI.ArcGIS.Geodatabase.IWorkspace = pApUtilsGen.Try2OpenOrCreateFileGDB(tempWorkspace, "AHTemp.gdb", 0, aExist)
            Dim pRasterProp As IRasterProps
            pRasterProp = CType(pDirGeoDataset, IRasterProps)
            ' Area of one cell, used to spot single-cell subwatersheds. For example, a 10 by 10
            ' cell gives 100.
            Dim drcArea As Double = pRasterProp.MeanCellSize.X * pRasterProp.MeanCellSize.Y

            Dim currentSWOrder As Long = 0
            Dim pQueryFilter_SW, pQueryFilter_SWPoint, pQueryFilter_Cat As IQueryFilter
            Dim pSWPointLFP As ESRI.ArcGIS.Geometry.IGeometry
            Dim pCatHYDROIDFieldValue, pLFPDrainIDFieldValue, pLFPLengthDownFieldValue, pSWPointDRAINFieldValue As Object
            Dim pFeature_SW, pFeature_SWPoint, pFeatureCat As IFeature
            Dim pSWPointLFPFeature As IFeature
            Dim pLFPCatFeature As IFeature
            Dim pLfpCatSelectedFeature As IFeature
            Dim Length As Double
            Dim flowLengthDownObject As Object
            Dim pCurve_SWPoint, pCurve_Cat As ICurve
            Dim pLFP_Cat As ESRI.ArcGIS.Geometry.IPath
            Dim pIntersectCurve As ICurve
            Dim pLFPFeatureCursor As IFeatureCursor

            Dim pLFPSearchFeature As IFeature
            Dim pLFPLineFeature As IFeature

            Dim pPointCol As ESRI.ArcGIS.Geometry.IPointCollection
            Dim interpLFPFeature As IFeature

            Dim intersectGeometry As ESRI.ArcGIS.Geometry.IGeometry
            Dim intesectGeometry_SWPoint As ESRI.ArcGIS.Geometry.IGeometry

            Dim pDistanceOp As ESRI.ArcGIS.SpatialAnalyst.IDistanceOp
            Dim pLogicalOp As ESRI.ArcGIS.SpatialAnalyst.ILogicalOp
            Dim pTempDataset As ESRI.ArcGIS.Geodatabase.IGeoDataset
            Dim pControlRaster As ESRI.ArcGIS.Geodatabase.IGeoDataset
            Dim pFlowLengthDataset As ESRI.ArcGIS.Geodatabase.IGeoDataset
            Dim pZonalDataset As ESRI.ArcGIS.Geodatabase.IGeoDataset
            Dim pFinalZoneRaster As ESRI.ArcGIS.Geodatabase.IGeoDataset
            Dim tmpFlowRaster As ESRI.ArcGIS.Geodatabase.IGeoDataset
            Dim tmpRasterName As String
            Dim pVariantArray As ESRI.ArcGIS.esriSystem.IVariantArray

            Dim pTrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel
            pTrackCancel = trackcancel
            If pTrackCancel Is Nothing Then
                pTrackCancel = New ESRI.ArcGIS.Display.CancelTracker
            End If

            ' loop each subwatershed
            Dim intBoundary As ESRI.ArcGIS.Geometry.ITopologicalOperator
            Dim projectedInGeometry As ESRI.ArcGIS.Geometry.IGeometry

            Dim concatfieldsInRasterFilePoint As String


            ' One iteration per selected subwatershed. The order inside the loop matters: old
            ' paths are deleted first, then the new one is built, then the per-feature raster and
            ' extent settings are reset before the next feature is fetched.
            pFeature_SW = pFeatureCursor.NextFeature
            While Not pFeature_SW Is Nothing
                currentSWOrder = currentSWOrder + 1
                ' Cancellation is checked on the trackcancel argument, or on a tracker created
                ' in this method when none is passed.
                If pTrackCancel.Continue() = False Then
                    exMessage = "Operation cancelled by the user!"
                    Return 20000
                End If
                pCatHYDROIDFieldValue = pFeature_SW.Value(pCatHydroIDField.index)
                ' A null HydroID stops the whole run. The paths of subwatersheds processed earlier
                ' in the loop are rolled back with the edit session.
                If IsDBNull(pCatHYDROIDFieldValue) Then
                    exMessage = "HydroID is not assigned to the drainage feature!"
                    Return 20003
                End If
                'delete the exist longest flowpath feature having the drainid
                pQueryFilter_SW = New ESRI.ArcGIS.Geodatabase.QueryFilter
                ' The HydroID is concatenated without quotes, so the clause is numeric, for
                ' example "DRAINID = 42". Deleting the matches first means a rerun replaces
                ' earlier paths instead of adding duplicates.
                pQueryFilter_SW.WhereClause = pLFPDrainIDField.Name & " = " & pCatHYDROIDFieldValue & ""
                pLFPSearchFeatureCursor = pLFPFC.Search(pQueryFilter_SW, False)
                pLFPSearchFeature = pLFPSearchFeatureCursor.NextFeature
                While Not pLFPSearchFeature Is Nothing
                    pLFPSearchFeature.Delete()
                    pLFPSearchFeature = pLFPSearchFeatureCursor.NextFeature
                End While
                If Not pLFPSearchFeatureCursor Is Nothing Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pLFPSearchFeatureCursor)
                    pLFPSearchFeatureCursor = Nothing
                End If
                'test if pSWFeature is a island of some basin
                If Math.Round(CType(pFeature_SW.ShapeCopy, ESRI.ArcGIS.Geometry.IArea).Area, 0) = Math.Round(drcArea, 0) Then
                    'create a line to represent the area, add drainage id
                    pLFPLineFeature = pLFPFC.CreateFeature()
                    'add drainid
                    pLFPLineFeature.Value(pLFPDrainIDField.index) = pCatHYDROIDFieldValue
                    pLFPLineFeature.Store()

                Else
                    'bug: the polyline from lfp raster contains the duplicate intersected point of subwatershed 
                    'and the geometry of it duplicate several times
                    'the query should always generate at leat 1 feature of longest flowpath in subwatershed
                    pQueryFilter_SWPoint = New ESRI.ArcGIS.Geodatabase.QueryFilter
                    ' Only the first subwatershed point with the matching DRAINID is used; any
                    ' others are ignored.
                    pQueryFilter_SWPoint.WhereClause = pSWPointDrainIDField.Name & " = " & pCatHYDROIDFieldValue & ""
                    pSWPointLFPCursor = pSWPointFC.Search(pQueryFilter_SWPoint, False)
                    pSWPointLFPFeature = pSWPointLFPCursor.NextFeature()
                    If pSWPointLFPFeature Is Nothing Then
                        exMessage = "No corresponding SubWatershed point found for SubWatershed!"
                        Return 20003
                    End If
                    If Not pSWPointLFPCursor Is Nothing Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(pSWPointLFPCursor)
                        pSWPointLFPCursor = Nothing
                    End If

                    ' The catchment chosen is the first one the subwatershed point falls within.
                    ' Its polygon later bounds the raster work through the intersection with the
                    ' subwatershed.
                    pQueryFilter_Cat = New ESRI.ArcGIS.Geodatabase.SpatialFilter()
                    CType(pQueryFilter_Cat, ISpatialFilter).Geometry = pSWPointLFPFeature.ShapeCopy
                    CType(pQueryFilter_Cat, ISpatialFilter).GeometryField = "SHAPE"
                    CType(pQueryFilter_Cat, ISpatialFilter).SpatialRel = esriSpatialRelEnum.esriSpatialRelWithin
                    pFeatureCursor_Cat = pCatchmentFC.Search(pQueryFilter_Cat, False)
                    pFeatureCat = pFeatureCursor_Cat.NextFeature
                    If pFeatureCat Is Nothing Then
                        exMessage = "No corresponding catchment found for SubWatershed!"
                        Return 20003
                    End If
                    If Not pFeatureCursor_Cat Is Nothing Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor_Cat)
                        pFeatureCursor_Cat = Nothing
                    End If

                    'find the catchment.........get the longest flow path geometry from catchment layer
                    'simplify the longest flow path on the catchment
                    CType(pQueryFilter_Cat, ESRI.ArcGIS.Geodatabase.ISpatialFilter).Geometry = pFeature_SW.ShapeCopy
                    CType(pQueryFilter_Cat, ESRI.ArcGIS.Geodatabase.ISpatialFilter).SpatialRel = esriSpatialRelEnum.esriSpatialRelContains
                    pLFPCatCursor = pLFPCatFC.Search(pQueryFilter_Cat, False)
                    pLFPCatFeature = pLFPCatCursor.NextFeature
                    If pLFPCatFeature Is Nothing Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(pLFPCatCursor)
                        'the subwatershed intersect with lfpcat only at the flow path node and when it is a island of
                        'some basin. (on the top of upper slope of the basin. )
                        pQueryFilter_Cat = New ESRI.ArcGIS.Geodatabase.SpatialFilter
                        ' This fallback builds a fresh filter with Intersects, catching lines that
                        ' only touch or cross the subwatershed. If this also finds nothing,
                        ' intersectWithLFPCat becomes False and only the raster trace is used.
                        CType(pQueryFilter_Cat, ESRI.ArcGIS.Geodatabase.ISpatialFilter).Geometry = pFeature_SW.ShapeCopy
                        CType(pQueryFilter_Cat, ESRI.ArcGIS.Geodatabase.ISpatialFilter).GeometryField = "SHAPE"
                        CType(pQueryFilter_Cat, ESRI.ArcGIS.Geodatabase.ISpatialFilter).SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                        pLFPCatCursor = pLFPCatFC.Search(pQueryFilter_Cat, False)
                        pLFPCatFeature = pLFPCatCursor.NextFeature
                    End If
                    'intersectWithLFPCat
                    Dim intersectWithLFPCat As Boolean = True
                    If pLFPCatFeature Is Nothing Then
                        intersectWithLFPCat = False
                    End If
                    If intersectWithLFPCat = True Then
                        pLfpCatSelectedFeature = Nothing
                        ' 201802
                        '  simplify sub will not work cause the drainid match is wrong
                        '   cannot use it as pointer to conduct feature
                        'maybe the find the greatest flowlength down.
                        'can use from vertices. flow length down is measured from vertices to 
                        Length = 0
                        ' Keeps the candidate with the largest non-null LENGTHDOWN. For example,
                        ' values 120, null and 340 select the 340 line. Because the comparison
                        ' starts at 0, lines with null or non-positive values are never chosen.
                        While Not pLFPCatFeature Is Nothing
                            flowLengthDownObject = pLFPCatFeature.Value(pLFPLengthDownField.index)

                            If Not (IsDBNull(flowLengthDownObject)) AndAlso (CDbl(flowLengthDownObject) > Length) Then
                                Length = CDbl(flowLengthDownObject)
                                pLfpCatSelectedFeature = pLFPCatFeature
                            End If
                            pLFPCatFeature = pLFPCatCursor.NextFeature
                        End While
                        If Not pLFPCatCursor Is Nothing Then
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(pLFPCatCursor)
                            pLFPCatCursor = Nothing
                        End If

                        ' If every candidate had a null or non-positive LENGTHDOWN, nothing was
                        ' selected and the run stops.
                        If pLfpCatSelectedFeature Is Nothing Then
                            exMessage = "No valid LengthDown value found for catchment longest flow paths!"
                            Return 20003
                        End If
                        'the start point on lfP of catchment based on downslope
                        pCurve_Cat = pLfpCatSelectedFeature.ShapeCopy
                        ' The start vertex of the chosen line is used as the seed for a new trace
                        ' down the full flow direction grid.
                        Dim startPointOfLfpCat As ESRI.ArcGIS.Geometry.IPoint = pCurve_Cat.FromPoint
                        'find the lfp flow path
                        pPointCol = New ESRI.ArcGIS.Geometry.MultiPoint
                        pPointCol.AddPoint(startPointOfLfpCat)
                        pEnv.OutWorkspace = tempWKS
                        pDistanceOp = New ESRI.ArcGIS.SpatialAnalyst.RasterDistanceOp
                        Dim geoLFPCatCostPath As ESRI.ArcGIS.Geometry.IGeometry
                        ' The flow direction grid is passed as both the cost distance and the
                        ' backlink raster, so the cost path follows flow directions downstream
                        ' from the seed. Only the first geometry of the result is used.
                        geoLFPCatCostPath = pDistanceOp.CostPathAsPolyline(pPointCol, pDirGeoDataset, pDirGeoDataset).Geometry(0)
                        ' A one-dimensional intersection keeps just the part of that downstream
                        ' path that lies inside the subwatershed polygon. Its length is compared
                        ' later with the raster-traced path.
                        pIntersectCurve = CType(pFeature_SW.ShapeCopy, ITopologicalOperator2).Intersect(geoLFPCatCostPath, esriGeometryDimension.esriGeometry1Dimension)
                    End If
                    '201804 pLFP_Cat is not going to be intersected with lfpcatselected feature
                    intersectGeometry = CType(pFeature_SW.ShapeCopy, ITopologicalOperator2).Intersect(pFeatureCat.ShapeCopy, esriGeometryDimension.esriGeometry2Dimension)
                    intersectGeometry = ApConfig.SimplifyGeometry(intersectGeometry)

                    If Not pDistanceOp Is Nothing Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(pDistanceOp)
                        pDistanceOp = Nothing
                    End If
                    If Not pPointCol Is Nothing Then
                        pPointCol = Nothing
                    End If

                    'project the into geometry
                    projectedInGeometry = intersectGeometry
                    'clip the dem with the intersect geometry of subwatershed and catchment
                    pEnv.SetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, projectedInGeometry.Envelope, pDirGeoDataset)
                    pEnv.SetAsNewDefaultEnvironment()
                    Dim geoFlowExtractionDirection As ESRI.ArcGIS.SpatialAnalyst.IHydrologyOp
                    geoFlowExtractionDirection = New ESRI.ArcGIS.SpatialAnalyst.RasterHydrologyOp
                    Dim zonalOp As ESRI.ArcGIS.SpatialAnalyst.IZonalOp = New ESRI.ArcGIS.SpatialAnalyst.RasterZonalOp
                    Dim conditionalOp As ESRI.ArcGIS.SpatialAnalyst.IConditionalOp = New ESRI.ArcGIS.SpatialAnalyst.RasterConditionalOp
                    pLogicalOp = New ESRI.ArcGIS.SpatialAnalyst.RasterMathOps
                    pDistanceOp = New ESRI.ArcGIS.SpatialAnalyst.RasterDistanceOp
                    Dim extractOp As ESRI.ArcGIS.SpatialAnalyst.IExtractionOp = New ESRI.ArcGIS.SpatialAnalyst.RasterExtractionOp
                    Dim OpFactory As ESRI.ArcGIS.GeoAnalyst.IConversionOp = New ESRI.ArcGIS.GeoAnalyst.RasterConversionOp
                    ' pTempDataset is the flow direction grid clipped to the shared polygon. It
                    ' feeds both the flow length calculation and the final cost path trace.
                    pTempDataset = ApConfigWork.pApProgMgr.pUtils.ExtractByPolygon(pDirGeoDataset, CType(projectedInGeometry, ESRI.ArcGIS.Geometry.IPolygon), 6, 0)
                    'create a control raster to pTempDataset to give the raster-object-in-outraster
                    pControlRaster = CType(New ESRI.ArcGIS.GeoAnalyst.RasterMakerOp, ESRI.ArcGIS.GeoAnalyst.IRasterMakerOp).MakeConstant(1, True)
                    tmpRasterName = pApUtilsGen.GetUniqueName("geozone", pEnv.OutWorkspace.PathName)

                    pVariantArray = New ESRI.ArcGIS.esriSystem.VarArray
                    pVariantArray.Add(pTempDataset)
                    pVariantArray.Add(pControlRaster)
                    pVariantArray.Add(pEnv.OutWorkspace.PathName + tmpRasterName)
                    pGp.Execute("Con_sa", pVariantArray, Nothing)

                    'output pTempDataset2
                    pControlRaster = CType(gptEdit.OpenRasterDatasetFromString(pEnv.OutWorkspace.PathName + tmpRasterName).CreateDefaultRaster, ESRI.ArcGIS.Geodatabase.IGeoDataset)

                    pNumString(0) = 1
                    Dim pNumValue As Object
                    pNumValue = pNumString
                    Dim pShrinkInputRast As ESRI.ArcGIS.Geodatabase.IGeoDataset
                    'when invalid values , the bandcolletction cannot convert into the rastervarible inside
                    'the rasterOp.byMask
                    pShrinkInputRast = CType(New ESRI.ArcGIS.SpatialAnalyst.RasterGeneralizeOp, ESRI.ArcGIS.SpatialAnalyst.IGeneralizeOp).Shrink(pControlRaster, 1, pNumValue)
                    Dim bitwiseop As ESRI.ArcGIS.SpatialAnalyst.IBitwiseOp
                    bitwiseop = New ESRI.ArcGIS.SpatialAnalyst.RasterMathOps
                    tmpRasterName = pApUtilsGen.GetUniqueName("geobnd", pEnv.OutWorkspace.PathName)
                    pVariantArray = New ESRI.ArcGIS.esriSystem.VarArray
                    ' IsNull of the shrunk mask is 1 on the removed ring and 0 inside. ANDing with
                    ' the mask leaves NoData outside, so Con_sa writes a raster whose only value-1
                    ' cells are the boundary ring of the clipped area.
                    pVariantArray.Add(CType(bitwiseop.And(pLogicalOp.IsNull(pShrinkInputRast), pControlRaster), ESRI.ArcGIS.Geodatabase.IGeoDataset))
                    pVariantArray.Add(pControlRaster)
                    pVariantArray.Add(pEnv.OutWorkspace.PathName + tmpRasterName)
                    pGp.Execute("Con_sa", pVariantArray, Nothing)

                    pControlRaster = CType(gptEdit.OpenRasterDatasetFromString(pEnv.OutWorkspace.PathName + tmpRasterName).CreateDefaultRaster, ESRI.ArcGIS.Geodatabase.IGeoDataset)

                    ' This is downstream flow length on the clipped direction grid, measured from
                    ' each cell to where its flow leaves the clipped area.
                    pFlowLengthDataset = geoFlowExtractionDirection.FlowLength(pTempDataset, True, Nothing)
                    'create zonal raster based on control raster considering the outWS order
                    pZonalDataset = zonalOp.ZonalStatistics(pControlRaster, pFlowLengthDataset, esriGeoAnalysisStatisticsEnum.esriGeoAnalysisStatsMaximum, True)
                    ' NotEqual gives 0 where a cell's flow length equals the zone maximum. For
                    ' example, ring cells of 50, 210 and 180 against a maximum of 210 give 1, 0
                    ' and 1.
                    pFinalZoneRaster = pLogicalOp.NotEqual(pFlowLengthDataset, pZonalDataset)
                    tmpRasterName = pApUtilsGen.GetUniqueName("geoinpt", pEnv.OutWorkspace.PathName)


                    'save pFinalZoneRaster to a raster
                    pVariantArray = New ESRI.ArcGIS.esriSystem.VarArray
                    pVariantArray.Add(pFinalZoneRaster)
                    pVariantArray.Add(pZonalDataset)
                    pVariantArray.Add(pEnv.OutWorkspace.PathName + tmpRasterName)
                    ' SetNull_sa turns cells where the NotEqual result is true into NoData and
                    ' keeps the zonal value elsewhere, leaving only the ring cell or cells with
                    ' the greatest downstream flow length. In the example, only the 210 cell
                    ' survives.
                    pGp.Execute("SetNull_sa", pVariantArray, Nothing)

                    tmpFlowRaster = CType(gptEdit.OpenRasterDatasetFromString(pEnv.OutWorkspace.PathName + tmpRasterName).CreateDefaultRaster, ESRI.ArcGIS.Geodatabase.IGeoDataset)

                    ' The unique name is checked in AHTemp.gdb, where RasterToPoint writes the
                    ' start cells below.
                    concatfieldsInRasterFilePoint = pApUtilsGen.GetUniqueFeatureClassName(CType(pTempFgdbWS, ESRI.ArcGIS.Geodatabase.IFeatureWorkspace), "InPntTemp")
                    Dim tmpFilePointGridName As String
                    tmpFilePointGridName = RasterHelper.GetTempBaseName()
                    'accumulation only accept the persistent grid file
                    RasterHelper.MakePermanentGrid(CType(tmpFlowRaster, ESRI.ArcGIS.Geodatabase.IRaster), tempWorkspace, tmpFilePointGridName, True, exMessage)
                    ' The geoprocessor Extent is given as "XMin YMin XMax YMax" of the same
                    ' envelope, so the conversion tool works on this window. It is reset to the
                    ' saved value after each subwatershed and in Finally.
                    Dim extentStr As String = projectedInGeometry.Envelope.XMin & " " & projectedInGeometry.Envelope.YMin & " " & projectedInGeometry.Envelope.XMax & " " & projectedInGeometry.Envelope.YMax
                    pGp.SetEnvironmentValue("Extent", extentStr)
                    ' If the conversion fails, s keeps the exception text and the exception is
                    ' passed on, so the run stops here.
                    s = ""
                    Try
                        pVariantArray = New ESRI.ArcGIS.esriSystem.VarArray
                        pVariantArray.Add(tempWorkspace + tmpFilePointGridName)
                        pVariantArray.Add(pTempFgdbWS.PathName + "\" + concatfieldsInRasterFilePoint)
                        pGp.Execute("RasterToPoint_conversion", pVariantArray, Nothing)
                        pRasterPointFC = gptEdit.OpenFeatureClassFromString(pTempFgdbWS.PathName + "\" + concatfieldsInRasterFilePoint)
                    Catch ex As Exception
                        s = ex.ToString
                        pRasterPointFC = Nothing
                        Throw
                    End Try

                    If pRasterPointFC Is Nothing = False Then
                        pLFPSearchCursor = pRasterPointFC.Search(Nothing, False)
                        Dim pLFPSearchSingleFeature As IFeature
                        ' Only the first converted point is used as the start. If several boundary
                        ' cells tie for the maximum flow length, the rest are ignored.
                        pLFPSearchSingleFeature = pLFPSearchCursor.NextFeature

                        'the extracted(extract the layer from starting point to spill point) raster fc poly line for current sw
                        Dim pCostFlowLine As ESRI.ArcGIS.Geometry.ICurve
                        pPointCol = New ESRI.ArcGIS.Geometry.MultiPoint
                        pPointCol.AddPoint(CType(pLFPSearchSingleFeature.Shape, ESRI.ArcGIS.Geometry.IPoint))
                        ' This pDistanceOp was recreated above after the earlier one was released.
                        ' Tracing the cost path over the clipped grid follows flow directions from
                        ' the start cell to where flow leaves the clipped area.
                        pCostFlowLine = pDistanceOp.CostPathAsPolyline(pPointCol, pTempDataset, pTempDataset).Geometry(0)

                        pLFPLineFeature = pLFPFC.CreateFeature()
                        'handle the condition that this sw is the island of some basin (pLFLFPCatFeature is nothing but pLFPcatFeature is not)
                        If intersectWithLFPCat = True Then
                            'if the lfp cat part inside the subwatershed is longer than the extracted lfp of the subwatershed,
                            'use the lfp cat part
                            If pIntersectCurve.Length > pCostFlowLine.Length Then
                                pLFPLineFeature.Shape = pIntersectCurve
                            Else 'otherwise use the extracted lfp of the subwatershed
                                pLFPLineFeature.Shape = pCostFlowLine
                            End If
                        Else
                            pLFPLineFeature.Shape = pCostFlowLine
                        End If

                        ' The new path is tagged with the subwatershed HydroID so a later run's
                        ' delete step finds and replaces it.
                        pLFPLineFeature.Value(pLFPDrainIDField.index) = pCatHYDROIDFieldValue
                        pLFPLineFeature.Store()

                        If Not pLFPSearchCursor Is Nothing Then
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(pLFPSearchCursor)
                            pLFPSearchCursor = Nothing
                        End If
                        ' The temporary point feature class is deleted once its start point has
                        ' been read, so the next iteration can pick a new unique name in
                        ' AHTemp.gdb.
                        pFeatDataset = CType(pRasterPointFC, ESRI.ArcGIS.Geodatabase.IDataset)
                        If pFeatDataset.CanDelete() Then
                            pFeatDataset.Delete()
                        End If

                        If Not pRasterPointFC Is Nothing Then
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(pRasterPointFC)
                            pRasterPointFC = Nothing
                        End If

                    End If
                End If
                ' Per-iteration cleanup runs for both island and traced subwatersheds before
                ' moving on.
                If Not intersectGeometry Is Nothing Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(intersectGeometry)
                    intersectGeometry = Nothing
                End If
                If Not pEnv Is Nothing Then
                    ' The narrowed extent is dropped by restoring the previous default
                    ' environment. A fresh default environment is then built from the flow
                    ' direction grid with the saved temporary workspace, so the next subwatershed
                    ' starts from the full extent.
                    pEnv.RestoreToPreviousDefaultEnvironment()
                    pEnv = RasterHelper.SetNewDefaultEnvironment(pDirGeoDataset, exMessage, tempWKS)
                End If
                If pGp Is Nothing = False Then
                    ' The geoprocessor Extent set for the point conversion is put back to the
                    ' value saved at the start.
                    pGp.SetEnvironmentValue("Extent", inExtent)
                End If
                pFeature_SW = pFeatureCursor.NextFeature

                ' The message uses the 1-based counter of the subwatershed that has just finished.
                If inFeatureSelection > 1 AndAlso stepProgressor Is Nothing = False Then
                    stepProgressor.Step()
                    stepProgressor.Message = "Computing longest flow path " & currentSWOrder
                End If
            End While

            ' The session is saved with False before AssignHydroID runs, because that tool opens
            ' the LongestFlowPath feature class from its path and needs the new features already
            ' committed.
            gptEdit.CleanupEditSession(False)
            editSessionOpen = False

            pVariantArray = New ESRI.ArcGIS.esriSystem.VarArray
            pVariantArray.Add(pApLFPLayer.FullDataPathFC)
            pVariantArray.Add("OVERWRITE_NO")
            ' The feature class path and the OVERWRITE_NO option are passed to the Arc Hydro tool,
            ' along with the caller's cancel tracker.
            pGp.Execute("AssignHydroID_archydro", pVariantArray, trackcancel)

        Catch ex As Exception
            If Not gptEdit Is Nothing Then
                ' Any exception, including one rethrown from the point conversion, cleans up the
                ' edit session with True and clears the flag so Finally does not clean it up
                ' again. The exception text goes to exMessage.
                gptEdit.CleanupEditSession(True)
            End If
            editSessionOpen = False
            exMessage = ex.ToString
        Finally
            ' This cleanup runs only when the session is still open, which happens on the early
            ' Return paths inside the loop.
            If editSessionOpen AndAlso Not gptEdit Is Nothing Then
                gptEdit.CleanupEditSession(True)
            End If
            If Not pGp Is Nothing Then
                ' Puts back the overwrite and add-to-map flags and the Extent and SnapRaster
                ' values saved at the start, so later tools see the caller's settings.
                pGp.OverwriteOutput = overwrite
                pGp.AddOutputsToMap = addOutputToMap
                pGp.SetEnvironmentValue("Extent", inExtent)
                pGp.SetEnvironmentValue("SnapRaster", snapdir)
            End If
            ' Each cursor is released here if it was still held when the method left, because
            ' early returns and exceptions can skip the releases inside the loop.
            If Not pFeatureCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If

            If Not pSWPointLFPCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pSWPointLFPCursor)
                pSWPointLFPCursor = Nothing
            End If

            If Not pLFPSearchCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pLFPSearchCursor)
                pLFPSearchCursor = Nothing
            End If

            If Not pLFPSearchFeatureCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pLFPSearchFeatureCursor)
                pLFPSearchFeatureCursor = Nothing
            End If

            If Not pFeatureCursor_Cat Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor_Cat)
                pFeatureCursor_Cat = Nothing
            End If

            If Not pLFPCatCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pLFPCatCursor)
                pLFPCatCursor = Nothing
            End If

            If Not stepProgressor Is Nothing Then
                stepProgressor.Hide()
            End If

            ' Resetting clears the raster analysis environment built for this run.
            If Not pEnv Is Nothing Then
                pEnv.Reset()
            End If

            'delete temp fc
            If Not pRasterPointFC Is Nothing Then
                ' A temporary point feature class is still referenced here only if the method left
                ' between creating it and deleting it inside the loop; this removes it from
                ' AHTemp.gdb.
                pFeatDataset = CType(pRasterPointFC, ESRI.ArcGIS.Geodatabase.IDataset)
                If pFeatDataset.CanDelete() Then
                    pFeatDataset.Delete()
                End If
            End If
        End Try
    End Function
End Class
