' Builds the longest flow path of each selected drainage area polygon (all polygons when none are
' selected) and stores it in the longest flow path feature class. Existing paths whose midpoint
' lies in a processed polygon are deleted first. The polygons are then rasterized as zones, and
' the cells of maximum downstream flow length per zone are converted to start points. Cost paths
' traced from those points are stored, then clipped to their polygon, given DRAINID, length fields
' and orientation, and finally HydroIDs. Geoprocessor settings and the default raster environment
' are changed for the run and restored in the Finally block, and edit sessions are reopened every
' 100 edits.
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.EditorExt
Imports ESRI.ArcGIS.Framework
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.SpatialAnalyst
Imports System.IO

Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.NetworkAnalysis
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.ArcGIS.Editor
''' <summary>
''' Copy part of the file Operations.vb from the esri dotnet ArcHydro Tools.   
''' Operations.vb has functions mostly for arc hydro streams 1) delineation such as catchment polygon
''' 2) ArcHydro conceptual model and network preprocessing; it also included functions for 3) drainage of DEM raster
''' 4) Non ArcHydro spatial analysis.
''' We need to copy part of the operations.vb so as: 
''' 1) we can easily compare it with the original for updates from ESRI.
''' 2) minimize the code needs to be modified for non arc hydro spatial analysis.
''' </summary>
''' <history>
''' 8/24/2010:. this class contains arc hydro spatial analysis functions;  
''' </history>
''' <remarks>
''' 8/29/2010: Throughout this class, private functions all have estimated complexity less than 10.
''' </remarks>
Partial Public Class ArcHydroOp
#Region "Private Declare"
#End Region ' "Private Declarations"
#Region " Sub ComputeLongestFlowPath "

    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' Computes longest flow path in Drainage Area Feature class using FlowDirection, 
    ''' FlowLength and DrainageArea polygons.
    ''' </summary>
    ''' <param name="apLayers"></param>
    ''' <param name="trackcancel"></param>
    ''' <param name="debug"></param>
    ''' <param name="messages"></param>
    ''' <returns>error string</returns>
    ''' <remarks>
    ''' Return "Longest flow path computation successfully completed!" if no exception is raised.
    ''' </remarks>
    ''' <history>
    ''' 11/28/2011 - Some old GP tools sometimes generate slightly different feature shape. 
    ''' Current implementation done with GP tools make them difficult to implement. 
    ''' Thus, the current implementation cannot overcome this problem. 
    ''' 5/23/2012 - 
    ''' include cost raster implementation. To minimize the change, remove a check to 
    ''' make sure when using IDW, a pitRaster is required. 
    ''' </history>
    ''' -----------------------------------------------------------------------
    Public Shared Function ComputeLongestFlowpath(ByVal apLayers As ApFramework.ApLayers, ByVal debug As Integer, _
                                                  ByRef trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, _
                                                  ByRef messages As ESRI.ArcGIS.Geodatabase.IGPMessages, _
                                                  ByRef exMessage As String, _
                                                  Optional ByVal costRaster As IRaster = Nothing) As String
        ' Cursors are declared at function level and start as Nothing so the Finally block can
        ' release whichever ones are still open when an exception leaves the method early.
        Dim pFeatureCursor As IFeatureCursor = Nothing
        Dim pLFFeatureCursor As IFeatureCursor = Nothing

        Dim pRasterAnalysisEnvWrite As IRasterAnalysisEnvironment

        Dim pBGeoDataset As IGeoDataset
        Dim pFLenBGrid As IGeoDataset
        Dim pMaxFLenBGrid As IGeoDataset
        Dim pOutputBGrid As IGeoDataset
        Dim pNewPolygonFC As IFeatureClass
        Dim nError As Long
        Dim m_gpUtilities As IGPUtilities2
        Dim pZoneRasterDS As IRasterDataset
        Dim pHorizontalPW As IPointCollection
        Dim pLine As IFeatureClass

        Dim cnt As Long
        Dim pGeoProcessor As IGeoProcessor
        Dim pLayersArray As IVariantArray
        Dim pDALayer As ApFramework.ApLayer
        Dim pDrainageAreaPolygon As IFeatureClass
        Dim pLayer As ApFramework.ApLayer

        Dim featureQueryFilter As ISpatialFilter
        Dim pIndexFDS As IFeature
        Dim pLineFD As IFeature
        Dim legacyDefault As Boolean
        Dim legacyOverwrite As Boolean
        Dim chainLenD As Double
        Dim pFirstVertex As IPoint
        Dim EQ As IGeoDataset
        Dim tempLocation As String

        Dim relOp As IRelationalOperator
        Dim pFeatureCursor1 As IFeatureCursor = Nothing
        Dim pLFFeatureCursor1 As IFeatureCursor = Nothing
        Dim pDAWorkspace As IWorkspace
        Dim pFDesc As IFeatureClassDescriptor
        Dim pLFFileGDB As IWorkspace
        Dim bGDBCreated As Boolean

        Try

            Dim pUGN As New ApUtilsGen()

            m_gpUtilities = New GPUtilitiesClass
            pGeoProcessor = New GeoProcessorClass

            ' The caller's geoprocessor flags are saved here and written back in Finally. Outputs
            ' are kept off the map, and tool outputs may replace existing datasets with the same
            ' name.
            legacyDefault = pGeoProcessor.AddOutputsToMap
            legacyOverwrite = pGeoProcessor.OverwriteOutput
            pGeoProcessor.AddOutputsToMap = False
            pGeoProcessor.OverwriteOutput = True
            Dim pOutputExtent As String
            pOutputExtent = pGeoProcessor.GetEnvironmentValue("Extent")

            ' The flow direction grid is reused three times: as input to FlowLength, and as both
            ' the distance and backlink input of CostPathAsPolyline.
            pBGeoDataset = CType(CType(apLayers.GetApLayerByTagName("FlowDirGrid").pLayer, IRasterLayer).Raster, IGeoDataset)
            pLayer = apLayers.GetApLayerByTagName("LongestFlowPath")
            pLine = CType(pLayer.pLayer, IFeatureLayer).FeatureClass
            ' Refreshes the tag-to-index mapping against this feature class so the .index values
            ' used when writing DRAINID, LENGTHDOWN and LONGESTFL match its fields.
            pLayer.Fields.UpdateFieldsIndex(pLine)

            pDALayer = apLayers.GetApLayerByTagName("DrainageArea")
            Dim pDrainageAreaFLayer As IFeatureLayer
            pDrainageAreaFLayer = pDALayer.pLayer
            pDrainageAreaPolygon = pDrainageAreaFLayer.FeatureClass
            pDALayer.Fields.UpdateFieldsIndex(pDrainageAreaPolygon)

            Dim pDAHydroIDFld As ApFramework.ApField
            Dim pDrainageIDFld As ApFramework.ApField
            Dim pLengthDownFld As ApFramework.ApField
            Dim pLongestFlFld As ApFramework.ApField

            ' HYDROID of each drainage area is copied into DRAINID of the clipped path in the
            ' second pass below.
            pDAHydroIDFld = pDALayer.Fields.GetApFieldByTagName("HYDROID")

            pDrainageIDFld = pLayer.Fields.GetApFieldByTagName("DRAINID")
            pLengthDownFld = pLayer.Fields.GetApFieldByTagName("LENGTHDOWN")
            pLongestFlFld = pLayer.Fields.GetApFieldByTagName("LONGESTFL")
            pDAWorkspace = CType(pLine, IDataset).Workspace

            Dim pSelectionSet As ISelectionSet
            pSelectionSet = CType(pDrainageAreaFLayer, IFeatureSelection).SelectionSet
            ' With no selection on the layer, every drainage area feature is selected into an ID
            ' set. This selection set drives the delete pass, the zone raster and the attribute
            ' pass, so all three see the same polygons.
            If pSelectionSet.Count = 0 Then
                pSelectionSet = pDrainageAreaPolygon.Select(Nothing, esriSelectionType.esriSelectionTypeIDSet, esriSelectionOption.esriSelectionOptionNormal, pDAWorkspace)
            End If

            'Delete polylines that cross increment drainage area part1
            featureQueryFilter = New SpatialFilter
            featureQueryFilter.GeometryField = pLine.ShapeFieldName
            featureQueryFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects

            Dim relOp1 As IRelationalOperator
            ' Deletions below run inside their own edit session, which the Finally block closes
            ' whether or not the loop fails.
            m_gpUtilities.SetupEditSession(pLine)
            Try
                pSelectionSet.Search(Nothing, False, pFeatureCursor)
                pIndexFDS = pFeatureCursor.NextFeature
                cnt = 0
                ' A failure while handling one polygon is caught inside the loop, so processing
                ' continues with the next polygon.
                While Not pIndexFDS Is Nothing
                    Try
                        Dim pPolygon As IPolygon
                        pPolygon = pIndexFDS.ShapeCopy
                        featureQueryFilter.Geometry = pPolygon
                        relOp1 = CType(pPolygon, IRelationalOperator)
                        ' Every path intersecting the polygon is a candidate, but only those whose
                        ' midpoint falls inside the polygon are queued for deletion.
                        pLFFeatureCursor1 = pLine.Search(featureQueryFilter, False)
                        pLineFD = pLFFeatureCursor1.NextFeature
                        Dim pOIDlst As String = ""
                        Dim pointer As IPoint
                        While Not pLineFD Is Nothing
                            Dim pLineF As IPolyline
                            pLineF = pLineFD.ShapeCopy
                            pointer = New Point
                            ' A ratio of 0.5 with asRatio True gives the point halfway along the
                            ' line. For example, a 900 m line touching the polygon for only its
                            ' first 100 m has its midpoint outside and is kept.
                            pLineF.QueryPoint(esriSegmentExtension.esriNoExtension, 0.5, True, pointer)
                            If relOp1.Contains(pointer) Then
                                If pOIDlst = "" Then
                                    pOIDlst = pLineFD.OID
                                Else
                                    pOIDlst = pOIDlst & "," & pLineFD.OID
                                End If
                            End If
                            pLineFD = pLFFeatureCursor1.NextFeature
                        End While
                        If Not pLFFeatureCursor1 Is Nothing Then
                            Marshal.ReleaseComObject(pLFFeatureCursor1)
                            pLFFeatureCursor1 = Nothing
                        End If
                        If pOIDlst <> "" Then
                            Dim pQFilter As IQueryFilter
                            pQFilter = New QueryFilter
                            ' The OIDs gathered for this polygon become one delete statement, for
                            ' example "OBJECTID in (12,15,40)", so each polygon needs only one
                            ' DeleteSearchedRows call.
                            pQFilter.WhereClause = pLine.OIDFieldName & " in (" & pOIDlst & ")"
                            Try
                                CType(pLine, ITable).DeleteSearchedRows(pQFilter)
                            Catch ex As Exception
                            End Try
                        End If
                    Catch ex As Exception
                    Finally
                        If Not pLFFeatureCursor1 Is Nothing Then
                            Marshal.ReleaseComObject(pLFFeatureCursor1)
                            pLFFeatureCursor1 = Nothing
                        End If
                    End Try
                    pIndexFDS = pFeatureCursor.NextFeature
                End While
            Catch ex As Exception
            Finally
                m_gpUtilities.CleanupEditSession(False)
                If Not pFeatureCursor Is Nothing Then
                    Marshal.ReleaseComObject(pFeatureCursor)
                    pFeatureCursor = Nothing
                End If
            End Try

            'define output raster analysis environment
            pRasterAnalysisEnvWrite = RasterHelper.SetNewDefaultEnvironment(pBGeoDataset, exMessage, Nothing)

            Dim sTargetDir As String
            sTargetDir = pRasterAnalysisEnvWrite.OutWorkspace.PathName

            'convert drainage area polygons to grid
            Dim pConversionOp As IConversionOp
            Dim strGridDA As String

            pConversionOp = New RasterConversionOp
            pFDesc = New FeatureClassDescriptor
            ' The OID field is used as the raster value, so each zone cell holds the OID of the
            ' drainage area polygon it came from, not its HydroID.
            pFDesc.CreateFromSelectionSet((pSelectionSet), Nothing, pDrainageAreaPolygon.OIDFieldName)
            strGridDA = RasterHelper.GetTempBaseName()

            If Not messages Is Nothing Then messages.AddMessage("Creating zone raster from drainage area polygons")

            pZoneRasterDS = pConversionOp.ToRasterDataset(pFDesc, "GRID", pRasterAnalysisEnvWrite.OutWorkspace, strGridDA)
            pOutputBGrid = pZoneRasterDS

            ' The analysis extent is narrowed to the zone raster and made the thread default
            ' before the raster operators below are created. Flow length and zonal results
            ' therefore cover only the processed drainage areas, and the Finally block resets this
            ' environment.
            pRasterAnalysisEnvWrite.SetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, pOutputBGrid.Extent.Envelope)
            pRasterAnalysisEnvWrite.SetAsNewDefaultEnvironment() 'set new default environment for this thread

            Dim pHydroOpFL As IHydrologyOp
            Dim pConOp As IConditionalOp
            Dim pZonalOp As IZonalOp
            Dim pDistanceOp As IDistanceOp
            Dim pMathOp As ILogicalOp


            pHydroOpFL = New RasterHydrologyOp
            pZonalOp = New RasterZonalOp
            pConOp = New RasterConditionalOp
            pMathOp = New RasterMathOps
            pDistanceOp = New RasterDistanceOp

            If Not messages Is Nothing Then messages.AddMessage("Computing flow length")
            ' With True, length is measured downstream along the flow direction grid. When
            ' costRaster is supplied, each cell's step is weighted by it. When it is Nothing,
            ' plain distance is used.
            pFLenBGrid = pHydroOpFL.FlowLength(pBGeoDataset, True, costRaster)

            If Not messages Is Nothing Then messages.AddMessage("Computing maximum flow length")
            ' Every cell receives its zone's largest flow length, with NoData ignored. For
            ' example, a zone whose cells hold 120, 340 and 515 becomes 515 everywhere, so the
            ' later comparison yields 1, 1 and 0.
            pMaxFLenBGrid = pZonalOp.ZonalStatistics(pOutputBGrid, pFLenBGrid, esriGeoAnalysisStatisticsEnum.esriGeoAnalysisStatisticsMaximum, True)

            ' NotEqual gives 1 wherever a cell's flow length differs from its zone's maximum and 0
            ' at the farthest cells. SetNull then blanks the 1 cells and copies the zone's
            ' drainage area OID into the rest. The inlet raster therefore holds values only at
            ' each zone's farthest cells.
            EQ = pMathOp.NotEqual(pFLenBGrid, pMaxFLenBGrid)
            ' A unique name keeps the inlet raster from colliding with existing grids in the
            ' target folder.
            tempLocation = pUGN.GetUniqueName("inlet", sTargetDir)

            pLayersArray = New VarArrayClass()
            pLayersArray.Add(EQ)
            pLayersArray.Add(pOutputBGrid)
            pLayersArray.Add(sTargetDir & tempLocation)
            ' The tool takes paths, so the inlet raster is written as a named dataset in the
            ' target folder. It is deleted again once it has been converted to polygons.
            pGeoProcessor.Execute("SetNull_sa", pLayersArray, Nothing)

            ' With debug above zero, the flow length and maximum flow length grids are kept as
            ' FlowLength and MaxFlowLength in the target folder for inspection.
            If debug > 0 Then
                RasterHelper.MakePermanentGrid(CType(pFLenBGrid, IRaster), sTargetDir, "FlowLength", True, exMessage)
                RasterHelper.MakePermanentGrid(CType(pMaxFLenBGrid, IRaster), sTargetDir, "MaxFlowLength", True, exMessage)
            End If


            Dim sLFTempFC As String
            Dim FGDB As String = "AHTemp.gdb"
            sLFTempFC = RasterHelper.GetTempBaseName()
            ' AHTemp.gdb in the target folder holds the temporary polygon feature class. It is
            ' opened if present and created otherwise.
            pLFFileGDB = pUGN.Try2OpenOrCreateFileGDB(sTargetDir, FGDB, 0, bGDBCreated, Nothing, True)

            'convert raster to polygon
            Dim inletagreegate As String
            inletagreegate = RasterHelper.GetTempBaseName()

            s = ""
            Try
                pGeoProcessor.AddOutputsToMap = False
                pGeoProcessor.OverwriteOutput = True

                pLayersArray = New VarArrayClass()
                pLayersArray.Add(sTargetDir & tempLocation)
                pLayersArray.Add(sTargetDir & inletagreegate)
                ' Raster to Polygon accepts only integer rasters, hence this step.
                pGeoProcessor.Execute("Int_sa", pLayersArray, trackcancel)

                If Not messages Is Nothing Then messages.AddMessage("Converting " & sTargetDir & inletagreegate & " to " & pLFFileGDB.PathName & "\" & sLFTempFC)

                pLayersArray = New VarArrayClass()
                pLayersArray.Add(sTargetDir & inletagreegate)
                pLayersArray.Add(pLFFileGDB.PathName & "\" & sLFTempFC)
                ' NO_SIMPLIFY keeps polygon edges on cell boundaries, so each polygon covers
                ' exactly the farthest cells of its zone.
                pLayersArray.Add("NO_SIMPLIFY")

                pGeoProcessor.Execute("RasterToPolygon_conversion", pLayersArray, Nothing)
                pNewPolygonFC = m_gpUtilities.OpenFeatureClassFromString(pLFFileGDB.PathName & "\" & sLFTempFC)
                ' The two intermediate rasters are no longer needed once the polygons exist. A
                ' failed delete here is ignored and does not stop the run.
                Try
                    pLayersArray = New VarArrayClass()
                    pLayersArray.Add(sTargetDir & inletagreegate)
                    pGeoProcessor.Execute("Delete_management", pLayersArray, Nothing)
                    pLayersArray = New VarArrayClass()
                    pLayersArray.Add(sTargetDir & tempLocation)
                    pGeoProcessor.Execute("Delete_management", pLayersArray, Nothing)
                Catch ex As Exception
                End Try
            Catch ex As Exception
                pNewPolygonFC = Nothing
                exMessage = ex.ToString
                Return exMessage
            End Try

            Dim pOutputFeature As IFeature

            pFeatureCursor1 = pNewPolygonFC.Search(Nothing, False)
            pOutputFeature = pFeatureCursor1.NextFeature

            pHorizontalPW = New Multipoint
            Dim pZoneIDList As New List(Of Integer)
            ' RasterToPolygon writes each cell value to a field named gridcode, so this index
            ' gives the drainage area OID of each polygon.
            Dim iZoneFieldIdx As Integer = pNewPolygonFC.Fields.FindField("gridcode")
            Dim iZoneID As Integer
            Dim pArea As IArea
            ' Collect one centroid per zone as start points for the flow paths
            While (Not pOutputFeature Is Nothing)
                ' gridcode carries the drainage area OID from the inlet raster. Only the first
                ' polygon read for each zone adds a start point.
                iZoneID = pOutputFeature.Value(iZoneFieldIdx)
                ' Ties produce several polygons with the same gridcode. For example, two separate
                ' farthest cells in zone 7 yield two polygons, but only the centroid of the first
                ' one read becomes a start point.
                If Not pZoneIDList.Contains(iZoneID) Then
                    pZoneIDList.Add(iZoneID)
                    pArea = CType(pOutputFeature.ShapeCopy, IArea)
                    pHorizontalPW.AddPoint(pArea.Centroid)
                End If
                pOutputFeature = pFeatureCursor1.NextFeature
            End While

            If Not pFeatureCursor1 Is Nothing Then
                Marshal.ReleaseComObject(pFeatureCursor1)
                pFeatureCursor1 = Nothing
            End If

            If Not messages Is Nothing Then messages.AddMessage("Computing flow path from the maximum flow length points")

            Dim pMultiPCostPath As IGeometryCollection
            Dim geometryCount As Long
            Dim pCurveGeom As ICurve

            ' A cost path is traced from each start point. The flow direction grid is passed as
            ' both the cost distance and backlink raster, so paths follow the flow direction
            ' codes.
            pMultiPCostPath = pDistanceOp.CostPathAsPolyline(pHorizontalPW, pBGeoDataset, pBGeoDataset)
            m_gpUtilities.SetupEditSession(pLine)

            ' Loop through the new polyline shapes and add them to the longest flow path feature class

            If Not messages Is Nothing Then messages.AddMessage("Creating flow paths...")

            ' Each polyline in the returned collection becomes a new feature. Attributes are left
            ' empty here and are filled in the pass over drainage areas that follows.
            For geometryCount = 0 To pMultiPCostPath.GeometryCount - 1
                Dim pTempPLine As IPolyline
                pTempPLine = pMultiPCostPath.Geometry(geometryCount)


                Dim pOutFC As IFeature
                pOutFC = pLine.CreateFeature

                pOutFC.Shape = pMultiPCostPath.Geometry(geometryCount)
                pOutFC.Store()

                cnt = cnt + 1
                ' The edit session is closed and reopened after every 100 stored features. For
                ' example, 250 paths give cycles after features 100 and 200, and the last 50 are
                ' closed after the loop.
                If cnt = 100 Then
                    m_gpUtilities.CleanupEditSession(False)
                    m_gpUtilities.SetupEditSession(pLine)
                    cnt = 0
                End If
            Next
            m_gpUtilities.CleanupEditSession(False)

            pCurveGeom = Nothing

            ' A second pass runs over the same selection set and pairs each drainage area with the
            ' flow paths that intersect it.
            pSelectionSet.Search(Nothing, False, pFeatureCursor)

            pIndexFDS = pFeatureCursor.NextFeature
            cnt = 0
            m_gpUtilities.SetupEditSession(pLine)

            While Not pIndexFDS Is Nothing
                Dim iHydroid As Object
                iHydroid = pIndexFDS.Value(pDAHydroIDFld.index)
                ' SpatialQuery may return Nothing, and then the polygon is skipped without
                ' changing any path.
                pLFFeatureCursor1 = GDBHelper.SpatialQuery(pLine, pIndexFDS.ShapeCopy, esriSpatialRelEnum.esriSpatialRelIntersects, nError, exMessage)
                If Not pLFFeatureCursor1 Is Nothing Then
                    'See if the line starts within the drainage area polygon

                    pLineFD = pLFFeatureCursor1.NextFeature
                    While Not pLineFD Is Nothing
                        pCurveGeom = pLineFD.ShapeCopy
                        ' The unclipped length is kept before any change, because LENGTHDOWN
                        ' records the path's full length down to its end.
                        chainLenD = pCurveGeom.Length
                        pFirstVertex = New Point
                        pCurveGeom.QueryFromPoint(pFirstVertex)

                        relOp = CType(pIndexFDS.ShapeCopy, IRelationalOperator)

                        ' Only a path that begins inside this polygon belongs to it. Paths
                        ' entering from elsewhere and merely crossing it are left unchanged.
                        If relOp.Contains(pFirstVertex) Then
                            Dim pGeom As IGeometry
                            ' Clip the flow path to the drainage area polygon.
                            pGeom = CType(pIndexFDS.ShapeCopy, ITopologicalOperator).Intersect(pLineFD.ShapeCopy, esriGeometryDimension.esriGeometry1Dimension)
                            If Not pGeom Is Nothing Then
                                pLineFD.Shape = pGeom
                                ' DRAINID is written on every clipped path, whereas LENGTHDOWN and
                                ' LONGESTFL are written only when their fields are found on the
                                ' layer.
                                pLineFD.Value(pDrainageIDFld.index) = pIndexFDS.Value(pDAHydroIDFld.index)

                                If Not pLengthDownFld Is Nothing Then
                                    pLineFD.Value(pLengthDownFld.index) = chainLenD
                                End If

                                pCurveGeom = pLineFD.Shape

                                If Not pLongestFlFld Is Nothing Then
                                    ' LONGESTFL holds the clipped length. For example, a 1200 m
                                    ' path with 800 m inside its polygon stores LENGTHDOWN 1200
                                    ' and LONGESTFL 800.
                                    pLineFD.Value(pLongestFlFld.index) = pCurveGeom.Length
                                End If
                                ' When the end point of the clipped line still lies inside the
                                ' polygon, the line is reversed, so that point becomes its start.
                                If relOp.Contains(pCurveGeom.ToPoint) Then
                                    pCurveGeom.ReverseOrientation()
                                    pLineFD.Shape = pCurveGeom
                                End If
                                pLineFD.Store()

                                pGeom = Nothing
                                pCurveGeom = Nothing
                            End If

                        End If

                        pLineFD = pLFFeatureCursor1.NextFeature
                        ' The counter counts every path visited, stored or not, so the edit
                        ' session is recycled after every 100 visited lines.
                        cnt = cnt + 1
                        If cnt = 100 Then
                            m_gpUtilities.CleanupEditSession(False)
                            m_gpUtilities.SetupEditSession(pLine)
                            cnt = 0
                        End If
                    End While
                    ' The cursor is released for each polygon, because a new spatial query is
                    ' opened for the next one.
                    Marshal.ReleaseComObject(pLFFeatureCursor1)
                    pLFFeatureCursor1 = Nothing
                End If
                pIndexFDS = pFeatureCursor.NextFeature
            End While

            m_gpUtilities.CleanupEditSession(False)
            If Not pFeatureCursor Is Nothing Then
                Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If

            ' The tool receives the full path of the longest flow path feature class and an empty
            ' second argument.
            pLayersArray = New VarArrayClass()
            pLayersArray.Add(pLayer.FullDataPathFC)
            pLayersArray.Add("")

            'assign HydroIDs to the new flow paths
            pGeoProcessor.Execute("AssignHydroID_archydro", pLayersArray, trackcancel)

            ' The alias of the drainage area layer is recorded as the DrainageArea tag on the
            ' longest flow path layer, after HydroIDs have been assigned.
            pLayer.SetTagValue("DrainageArea", pDALayer.AliasName)
            Return "Longest flow path computation successfully completed!"
        Catch ex As Exception
            ' On failure, the open edit session is closed with True, unlike the False used on the
            ' normal paths. The exception text is both returned and posted with code -49602.
            If Not m_gpUtilities Is Nothing Then m_gpUtilities.CleanupEditSession(True)
            exMessage = ex.ToString
            If Not messages Is Nothing Then
                messages.AddMessage("-49602 Error in ComputeLongestFlowPath " & ex.ToString)
            End If
            Return exMessage
        Finally
            ' Runs on every exit, including the early return after a failed conversion. It resets
            ' the default raster environment and puts back the geoprocessor flags saved at the
            ' start.
            If Not pRasterAnalysisEnvWrite Is Nothing Then pRasterAnalysisEnvWrite.Reset()
            If Not pGeoProcessor Is Nothing Then
                pGeoProcessor.AddOutputsToMap = legacyDefault
                pGeoProcessor.OverwriteOutput = legacyOverwrite
            End If
            pDAWorkspace = Nothing
            pFLenBGrid = Nothing
            pMaxFLenBGrid = Nothing
            pFDesc = Nothing
            If Not pLFFeatureCursor1 Is Nothing Then
                Marshal.ReleaseComObject(pLFFeatureCursor1)
                pLFFeatureCursor1 = Nothing
            End If
            If Not pLFFeatureCursor Is Nothing Then
                Marshal.ReleaseComObject(pLFFeatureCursor)
                pLFFeatureCursor = Nothing
            End If
            If Not pFeatureCursor Is Nothing Then
                Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
            If Not pFeatureCursor1 Is Nothing Then
                Marshal.ReleaseComObject(pFeatureCursor1)
                pFeatureCursor1 = Nothing
            End If


            ' The zone raster and the temporary polygon feature class exist only for this run and
            ' are deleted when their datasets allow it.
            If Not pZoneRasterDS Is Nothing Then
                Dim pDS As IDataset
                pDS = pZoneRasterDS
                If pDS.CanDelete Then
                    pDS.Delete()
                End If
            End If

            If Not pNewPolygonFC Is Nothing Then
                Dim pDS As IDataset
                pDS = pNewPolygonFC
                If pDS.CanDelete Then
                    pDS.Delete()
                End If
            End If
            ' The temporary geodatabase itself is not deleted here; only its COM reference is
            ' released.
            If Not pLFFileGDB Is Nothing Then
                Marshal.ReleaseComObject(pLFFileGDB)
                pLFFileGDB = Nothing
            End If
        End Try

    End Function
#End Region ' "Sub ComputeLongestFlowPath"

End Class
