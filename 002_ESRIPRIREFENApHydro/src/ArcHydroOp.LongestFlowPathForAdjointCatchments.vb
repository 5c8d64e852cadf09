' Builds one downstream flow path line for each selected adjoint catchment polygon and writes it
' to the adjoint-catchment flow path feature class, with the catchment's HydroID in the output's
' drain ID field. For each catchment it looks at the intersecting catchment longest-flow-path
' lines whose midpoints fall inside the polygon and keeps the one with the largest downstream
' length. It then traces a path over the flow direction grid from that line's start point, clips
' it to the polygon and orients it to start at that point. The output class is emptied first and
' filled inside one edit session that is closed on every exit. Afterwards a geoprocessing tool
' assigns HydroIDs to the new features.
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework
Imports System
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Carto
Imports System.Math
Imports ESRI.ArcGIS.esriSystem
Imports System.Runtime.InteropServices.Marshal
Imports ESRI.ArcGIS.Framework
Imports System.Windows.Forms.Cursor
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports SDF2XML
Imports ESRI.ArcGIS.ArcMapUI
Imports System.Data.SqlClient
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesFile


Partial Public Class ArcHydroOp

#Region " Longest Flow Path for Adjoint Catchments "

    ''' <summary>
    ''' Returns 0 on success, 20000 when the user cancels through trackcancel, and 20003 on any
    ''' failure, with exMessage holding the reason. debug is not read here.
    ''' </summary>
    Public Shared Function LongestFlowPathForAdjointCatchments(ByVal apLayers As ApLayers, ByVal debug As Integer, ByRef trackcancel As ITrackCancel _
                                                          , ByRef messages As IGPMessages, ByRef exMessage As String) As Integer
        Dim gputil As IGPUtilities2
        Dim pADcatCursor As IFeatureCursor
        Dim pSearchCursor As IFeatureCursor
        Dim pGPProcessor As IGeoProcessor
        Dim AddOutputOldValue As Boolean
        Dim OverwriteOldValue As Boolean
        Dim pRasterAnalysisEnv1 As IRasterAnalysisEnvironment
        Try
            gputil = New GPUtilitiesClass
            Dim pFpathFeature, pFeature, pStartFeature, pMinFeature As IFeature
            Dim pSpatialFilter As ISpatialFilter
            Dim pDistanceOp As IDistanceOp
            Dim pPointColl As IPointCollection
            Dim pGeoColl As IGeometryCollection
            ' Holds the adjoint catchment's HydroID, which is copied unchanged into the output
            ' feature's drain ID field.
            Dim vDrainID As Object
            Dim ApUtils As New ApUtilsGen
            pGPProcessor = New GeoProcessorClass
            ' The geoprocessor's current output settings are saved here so the Finally block can
            ' write them back.
            AddOutputOldValue = pGPProcessor.AddOutputsToMap
            OverwriteOldValue = pGPProcessor.OverwriteOutput

            Dim pFdirGrid As IGeoDataset, pFdirLayer As IRasterLayer
            Dim pADcatLayer As ApLayer, pADcatFLayer As IFeatureLayer, pADcatFClass As IFeatureClass
            Dim fADcatint As Integer
            Dim pLenLayer As ApLayer, pLenFclass As IFeatureClass

            Dim pFPathAdjLayer As ApLayer, pFPathAdjFClass As IFeatureClass
            Dim index As Integer
            Dim fCount As Integer

            Dim pApField As ApField
            Dim lFldIndex As Integer

            ' set the flow direction grid
            pFdirLayer = CType(apLayers.GetApLayerByTagName("FlowDirGrid").pLayer, IRasterLayer)
            pFdirGrid = pFdirLayer.Raster

            pADcatLayer = apLayers.GetApLayerByTagName("AdjointCatchment")
            pADcatFLayer = CType(pADcatLayer.pLayer, IFeatureLayer)
            pADcatFClass = pADcatFLayer.FeatureClass
            pADcatLayer.Fields.UpdateFieldsIndex(pADcatFClass)

            ' Field indexes are refreshed from the feature class before use, so the tagged fields
            ' resolve to the positions in the actual data.
            fADcatint = pADcatLayer.Fields.GetApFieldByTagName("HYDROID").index

            pLenLayer = apLayers.GetApLayerByTagName("LongestFlowPathCat")
            pLenFclass = CType(pLenLayer.pLayer, IFeatureLayer).FeatureClass
            pLenLayer.Fields.UpdateFieldsIndex(pLenFclass)
            ' LENGTHDOWN decides which candidate flow path is kept: the largest value wins.
            index = pLenLayer.Fields.GetApFieldByTagName("LENGTHDOWN").index

            pFPathAdjLayer = apLayers.GetApLayerByTagName("LongestFlowPathAdjCat")
            pFPathAdjFClass = CType(pFPathAdjLayer.pLayer, IFeatureLayer).FeatureClass

            pApField = pFPathAdjLayer.Fields.GetApFieldByTagName("DRAINID")
            ' The drain ID index is looked up by field name on the output feature class itself,
            ' not through the layer's cached index.
            lFldIndex = pFPathAdjFClass.FindField(pApField.Name)

            'First delete all the existing records so you don't have duplicate IDs
            Try
                ' Clearing the output first keeps a rerun from leaving two lines for the same
                ' catchment. Any exception in this block is ignored and the run goes on.
                fCount = pFPathAdjFClass.FeatureCount(Nothing)
                If fCount > 0 Then
                    If (Not messages Is Nothing) Then
                        messages.AddMessage("Deleting existing records in " & pFPathAdjLayer.Name & " (" & fCount & " records)")
                    End If
                    ' set up edit session
                    gputil.SetupEditSession(pFPathAdjFClass)
                    ' DELETE all records
                    CType(pFPathAdjFClass, ITable).DeleteSearchedRows(Nothing)
                    ' Stop the Edit Session
                    gputil.CleanupEditSession(False)
                End If
            Catch ex As Exception
            End Try

            ' Environment settings
            pRasterAnalysisEnv1 = RasterHelper.SetNewDefaultEnvironment(pFdirGrid, exMessage, Nothing)

            ' The temporary file geodatabase is opened or created under the raster environment's
            ' output workspace, after that environment is built from the flow direction grid.
            Dim outputWorkspaceName As String = pRasterAnalysisEnv1.OutWorkspace.PathName
            Dim tmpFGDBName As String = "AHTemp.gdb"
            Dim tmpGDBExisted As Boolean
            Dim TempWorkspace As IWorkspace = ApUtils.Try2OpenOrCreateFileGDB(outputWorkspaceName, tmpFGDBName, 0, tmpGDBExisted, Nothing, True)

            ' A single edit session spans every CreateFeature and Store below. Each early return
            ' passes True to CleanupEditSession, and the normal path passes False after the loop.
            gputil.SetupEditSession(pFPathAdjFClass)

            ' Get the selection set for Adjoint Catchment layer
            Dim lCount As Long
            Dim pFSelection As ISelectionSet

            ' The helper returns a cursor over the layer's selection, and lCount is the number of
            ' rows it reports. A nonzero return ends the run before any feature is written.
            If GDBHelper.GetLayerSelection(pADcatFLayer, pADcatCursor, lCount, exMessage, pFSelection, False) <> 0 Then
                exMessage = "Could not get the selection set for " & pADcatLayer.Name & "."
                gputil.CleanupEditSession(True)
                Return 20003
            End If

            ' set up stepprogressor
            Dim pStepProg As IStepProgressor
            ' The progressor is only available when trackcancel also supports IStepProgressor. If
            ' the cast fails, pStepProg stays Nothing and progress is not reported.
            Try
                If Not trackcancel Is Nothing Then pStepProg = CType(trackcancel, IStepProgressor)
            Catch ex As Exception
                ' do nothing
            End Try
            ' The progress bar is shown only when there is more than one catchment to process.
            If lCount > 1 Then
                If Not pStepProg Is Nothing Then
                    pStepProg.MinRange = 0
                    pStepProg.MaxRange = lCount
                    pStepProg.StepValue = 1
                    pStepProg.Message = "Generating Longest Flow Paths for Adjoint Catchments..."
                    pStepProg.Position = 0
                    pStepProg.Show()
                End If
            End If

            Dim lADcount As Long = 0
            pDistanceOp = New RasterDistanceOp
            pFeature = pADcatCursor.NextFeature
            Do While (Not pFeature Is Nothing)
                ' i counts the candidate lines accepted for the current catchment, so the first
                ' accepted candidate seeds the maximum.
                i = 0
                lADcount += 1
                If Not trackcancel Is Nothing AndAlso Not trackcancel.Continue Then
                    gputil.CleanupEditSession(True)
                    Return 20000
                End If
                'Extent will reduce the analysis when the region is huge.
                pRasterAnalysisEnv1.SetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, pFeature.Extent.Envelope, pFdirGrid)
                ' Before this line the analysis extent is set to the catchment's envelope, so the
                ' cost path trace only covers that area and not the whole grid.
                pRasterAnalysisEnv1.SetAsNewDefaultEnvironment()

                ' A catchment without a HydroID stops the whole run, not just that feature.
                vDrainID = pFeature.Value(fADcatint)
                If IsDBNull(vDrainID) Then
                    exMessage = "HydroID is not assigned to the adjoint catchment feature!"
                    gputil.CleanupEditSession(True)
                    Return 20003
                End If
                ' The filter finds every longest-flow-path line that touches the catchment,
                ' including lines from neighbouring catchments that only cross its edge.
                pSpatialFilter = New SpatialFilter
                pSpatialFilter.Geometry = pFeature.ShapeCopy
                pSpatialFilter.GeometryField = "SHAPE"
                pSpatialFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                pSearchCursor = pLenFclass.Search(pSpatialFilter, False)

                pStartFeature = pSearchCursor.NextFeature
                If pStartFeature Is Nothing Then
                    exMessage = "No corresponding flowpath found for catchments!"
                    gputil.CleanupEditSession(True)
                    Return 20003
                End If

                Dim pCurve As ICurve
                Dim pRelOper As IRelationalOperator
                Dim t As Double

                Dim pEndPoint As IPoint

                ' Each candidate is kept only if its midpoint lies inside the catchment, which
                ' drops lines that merely cross the boundary.
                Do While (Not pStartFeature Is Nothing)


                    pCurve = pStartFeature.ShapeCopy

                    pEndPoint = New Point

                    ' With asRatio True, 0.5 is half the curve's length, so on a 1000 m line the
                    ' point is taken 500 m from its start.
                    pCurve.QueryPoint(esriSegmentExtension.esriNoExtension, 0.5, True, pEndPoint)
                    pRelOper = CType(pFeature.ShapeCopy, IRelationalOperator)
                    If pRelOper.Contains(pEndPoint) Then
                        If i = 0 Then
                            ' If multiple points, set up the holders
                            pMinFeature = pStartFeature
                            t = pStartFeature.Value(index)
                        Else
                            ' Keeps the candidate with the largest LENGTHDOWN. For example,
                            ' contained lines with 1200, 3400 and 2100 leave t = 3400 and that
                            ' feature in pMinFeature.
                            If pStartFeature.Value(index) > t Then
                                t = pStartFeature.Value(index)
                                pMinFeature = pStartFeature
                            End If
                        End If
                        i += 1
                    End If

                    ' COM geometry objects are released on each pass so large catchment sets do
                    ' not pile up unmanaged references.
                    If Not pRelOper Is Nothing Then
                        ReleaseComObject(pRelOper)
                        pRelOper = Nothing
                    End If
                    If Not pCurve Is Nothing Then
                        ReleaseComObject(pCurve)
                        pCurve = Nothing
                    End If
                    If Not pEndPoint Is Nothing Then
                        ReleaseComObject(pEndPoint)
                        pEndPoint = Nothing
                    End If
                    pStartFeature = pSearchCursor.NextFeature
                Loop
                If Not pSpatialFilter Is Nothing Then
                    ReleaseComObject(pSpatialFilter)
                    pSpatialFilter = Nothing
                End If
                If Not pSearchCursor Is Nothing Then
                    ReleaseComObject(pSearchCursor)
                    pSearchCursor = Nothing
                End If

                ' Reached when lines intersect the catchment but none has its midpoint inside it.
                If pMinFeature Is Nothing Then
                    exMessage = "No corresponding flowpath found for catchments!"
                    gputil.CleanupEditSession(True)
                    Return 20003
                End If
                pCurve = pMinFeature.ShapeCopy
                Dim Frompnt As IPoint
                Frompnt = New Point
                ' The start point of the chosen line is the source of the trace.
                pCurve.QueryFromPoint(Frompnt)
                If Not pCurve Is Nothing Then
                    ReleaseComObject(pCurve)
                    pCurve = Nothing
                End If

                pPointColl = New Multipoint
                pPointColl.AddPoint(Frompnt)
                ' The flow direction grid is passed as both the cost distance raster and the
                ' backlink raster, so the path follows flow directions downstream from the point.
                ' Only the first geometry of the result is used.
                pGeoColl = pDistanceOp.CostPathAsPolyline(pPointColl, pFdirGrid, pFdirGrid)
                Dim ipgeometry, IntersectPoly As IGeometry
                If Not pPointColl Is Nothing Then
                    pPointColl.RemovePoints(0, pPointColl.PointCount)
                    ReleaseComObject(pPointColl)
                    pPointColl = Nothing
                End If

                ipgeometry = pGeoColl.Geometry(0)
                ' Clipping to the polygon keeps only the part of the traced path inside this
                ' catchment, as a line result.
                IntersectPoly = CType(pFeature.ShapeCopy, ITopologicalOperator).Intersect(ipgeometry, esriGeometryDimension.esriGeometry1Dimension)

                ' If the clip leaves nothing, the full traced path is stored instead, so every
                ' catchment still gets a feature.
                If IntersectPoly.IsEmpty Then IntersectPoly = ipgeometry
                pFpathFeature = pFPathAdjFClass.CreateFeature

                pFpathFeature.Shape = IntersectPoly
                ' The drain ID is written now. The output's own HydroIDs are assigned by the tool
                ' run after the loop.
                pFpathFeature.Value(lFldIndex) = vDrainID
                pFpathFeature.Store()
                'end of getting longest flow path


                If Not pMinFeature Is Nothing Then
                    ReleaseComObject(pMinFeature)
                    pMinFeature = Nothing
                End If

                pRelOper = CType(Frompnt, IRelationalOperator)
                Dim pGeom As IGeometry

                pCurve = CType(pFpathFeature.Shape, ICurve)

                ' If the stored line does not start exactly at the trace's start point, the check
                ' is repeated with a buffer of one XY tolerance around that point. The line is
                ' reversed only when its start point is still outside the buffer.
                If Not pRelOper.Equals(pCurve.FromPoint) Then
                    ' currently, the only alternative is to reverse the curve's orientation
                    'but we do not know for sure that this is required
                    'first, buffer inlet to allow for some tolerance in coordinates
                    Dim pTopoOper As ITopologicalOperator
                    ' The buffer distance is the XY tolerance of the line's spatial reference, so
                    ' small coordinate snapping differences do not cause a reversal.
                    Dim dBufferDistance As Double = CType(pCurve.SpatialReference, ISpatialReferenceTolerance).XYTolerance
                    pTopoOper = CType(Frompnt, ITopologicalOperator)
                    pGeom = pTopoOper.Buffer(dBufferDistance)
                    'if pCurve.FromPoint is not within pGeom, reverse curve orientation
                    pRelOper = CType(pCurve.FromPoint, IRelationalOperator)
                    If Not pRelOper.Within(pGeom) Then
                        pCurve.ReverseOrientation()
                        ' After reversing, the shape is assigned and stored again so the new
                        ' orientation is saved.
                        pFpathFeature.Shape = pCurve
                        pFpathFeature.Store()
                    End If
                    If Not pTopoOper Is Nothing Then
                        ReleaseComObject(pTopoOper)
                        pTopoOper = Nothing
                    End If
                    If Not pRelOper Is Nothing Then
                        ReleaseComObject(pRelOper)
                        pRelOper = Nothing
                    End If
                    If Not pGeom Is Nothing Then
                        ReleaseComObject(pGeom)
                        pGeom = Nothing
                    End If
                End If
                If Not Frompnt Is Nothing Then
                    ReleaseComObject(Frompnt)
                    Frompnt = Nothing
                End If
                If Not pGeoColl Is Nothing Then
                    pGeoColl.RemoveGeometries(0, pGeoColl.GeometryCount)
                    ReleaseComObject(pGeoColl)
                    pGeoColl = Nothing
                End If
                If Not ipgeometry Is Nothing Then
                    ReleaseComObject(ipgeometry)
                    ipgeometry = Nothing
                End If
                If Not IntersectPoly Is Nothing Then
                    ReleaseComObject(IntersectPoly)
                    IntersectPoly = Nothing
                End If
                ' i is reset so the next catchment's candidate search starts fresh.
                i = 0

                pFeature = pADcatCursor.NextFeature
                ' Every 100 catchments (at counts 100, 200, and so on) a full garbage collection
                ' and finalizer wait frees COM wrappers left over from earlier iterations.
                If lADcount Mod 100 = 0 Then GC.Collect() : GC.WaitForPendingFinalizers()
                If Not pStepProg Is Nothing Then
                    pStepProg.Step()
                    pStepProg.Message = "Computing longest flow path for adjoint catchment " & lADcount
                End If
            Loop
            ' The edit session is closed with False only after every selected catchment has been
            ' processed.
            If Not pStepProg Is Nothing Then pStepProg.Hide()

            ' Stop the Edit Session
            gputil.CleanupEditSession(False)

            ' create a variant array to hold the parameters
            Dim pParamValues As IVariantArray = New VarArray

            ' populate the variant array with parameters
            pParamValues.Add(pFPathAdjLayer.FullDataPathFC)
            ' The output path and an empty second parameter are passed to the tool that assigns
            ' HydroIDs to the new flow path features. The tool runs after the edit session is
            ' closed.
            pParamValues.Add("") ' same name as Adjoint Catchments

            ' Execute the tool.
            pGPProcessor.Execute("AssignHydroID_archydro", pParamValues, trackcancel)
            Return 0

        Catch ex As Exception
            ' Any unexpected exception ends the edit session with True and returns the full
            ' exception text.
            If Not gputil Is Nothing Then gputil.CleanupEditSession(True)
            exMessage = ex.ToString
            Return 20003
        Finally
            If Not pADcatCursor Is Nothing Then
                ReleaseComObject(pADcatCursor)
                pADcatCursor = Nothing
            End If
            If Not pSearchCursor Is Nothing Then
                ReleaseComObject(pSearchCursor)
                pSearchCursor = Nothing
            End If
            ' Restores the geoprocessor output settings saved at the start, whichever way the
            ' function exits.
            If Not pGPProcessor Is Nothing Then
                pGPProcessor.AddOutputsToMap = AddOutputOldValue
                pGPProcessor.OverwriteOutput = OverwriteOldValue
            End If
            ' The raster analysis environment is reset and fully released, so the per-catchment
            ' extents set as the default do not stay in effect after this call.
            If Not pRasterAnalysisEnv1 Is Nothing Then
                pRasterAnalysisEnv1.Reset()
                If Not pRasterAnalysisEnv1 Is Nothing Then
                    FinalReleaseComObject(pRasterAnalysisEnv1)
                    pRasterAnalysisEnv1 = Nothing
                End If
            End If
        End Try
    End Function
#End Region

End Class
