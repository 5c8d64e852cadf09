' Builds a copy of a stream line feature class whose vertices sit on DEM cell centers, and flags
' problem streams through a QC field on both the source and the copy. Geoprocessing tools make the
' copy, short segments are merged into a neighbour and deleted, and the copy is densified and
' renumbered before each line is snapped cell by cell. A dictionary from copy OID to source OID
' links each QC line back to its stream for flagging. A node dictionary filled while snapping
' drives the final check for crossings between lines that share an end node. Geoprocessor settings
' are saved first and restored in cleanup.
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesRaster
Imports System.Runtime.InteropServices

Partial Public Class ApConfigGP
    Inherits ApConfig

#Region "QAQC"
    ''' <summary>
    ''' Runs the whole QC pass and returns True only when control reaches the end of the main block.
    ''' Many stage errors are only reported to pMessages and do not stop the run. It returns False
    ''' on cancellation, on a null HydroID, when the QC field cannot be added, or on an uncaught
    ''' exception, with the reason in exMessage where one is set. pApLayers must resolve the DEM
    ''' layer (LN_DEM), the stream layer (LN_STREAM) and a layer tagged "StreamQC", whose path
    ''' receives the copy. dStepSize is given in cells, and a nonzero iDebugLevel draws removed loop
    ''' vertices on the map.
    ''' </summary>
    Public Shared Function StreamLinesQC(ByVal pApLayers As ApLayers, ByVal dStepSize As Double, ByRef pTrackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, _
                           ByRef pMessages As ESRI.ArcGIS.Geodatabase.IGPMessages, _
                           ByRef exMessage As String, Optional ByVal iDebugLevel As Integer = 0) As Boolean

        Dim pFCSearch As IFeatureCursor
        Dim pFeature As IFeature
        Dim pEnvMgr As IRasterAnalysisEnvironment
        Dim pPtCurve As ICurve
        Dim pQCSearch As IFeatureCursor
        Dim qFilter As IQueryFilter
        Dim pSnapPoint, pFirstPoint As IPoint
        Dim pGP As IGeoProcessor
        Dim ipSprog As IStepProgressor
        Dim pAHTempWSpace As IWorkspace
        Dim IsTempWSCreated As Boolean
        Dim pSpRefRaster As ISpatialReference
        Dim IsAddOutputsToMap, IsOverwriteOutput As Boolean
        Dim sDEMSnapRaster, sExtent, sZMFlag As String
        Dim pGPUtil As IGPUtilities2
        Dim msg As String
        Dim pSpRef As ISpatialReference
        Dim pCellList As List(Of String)
        Dim iRow, iCol As Integer
        Dim pRelOp As IRelationalOperator
        Dim dFlowDist As Double
        Dim pLineIDs As List(Of Integer)
        Dim pPolyline As IPolyline
        Dim pOutputTable As ITable
        ' Keyed by the OID of a line in the QC copy, valued by the OID of the source stream it was
        ' copied from. It is filled once right after the copy and read each time a source stream
        ' is flagged. Looking up an OID that is not present throws, and the surrounding handlers
        ' catch that.
        Dim pQCStrmAdjFIDNFIDDic As Dictionary(Of Integer, Integer)
        Dim iStrmQC_FeatureIDcol As Integer
        Dim pOutCursor As IFeatureCursor
        Dim iIdx2 As Integer
        Dim pPtColl2 As IPointCollection
        Dim iAdjDir1, iAdjDir2 As Integer

        Dim i As Integer
        Dim sIDs As String
        Dim pGDSLayer As IGeoDataset
        Dim pStreamLayer As ApLayer
        Dim pStreamFC As IFeatureClass
        Dim pStreamQCLayer As ApLayer
        Dim pOutputFC As IFeatureClass
        Dim pstrmQC_HydroID As ApField
        Dim iHydroIDCol As Long
        Dim pstrmF_HydroID, pstrmQC_featureID As ApField
        Dim dXMax, dXMin, dYMax, dYMin, cellSize As Double
        Dim pSnappedPt As IPoint
        Dim pPointColl As IPointCollection
        Dim lCount As Long
        Dim pUtils As ApUtilsGen
        Dim pVarArray As IVariantArray
        Dim pQCFeature As IFeature
        Dim iFCCount As Integer
        Dim sTempWkspace As String
        Dim dt As Long = DateTime.Now.Ticks
        Dim bQCStreamLines As Boolean = False
        Dim j As Integer
        Dim pTempPoint, pRemPoint, pPrevVertex, pNextVertex As IPoint
        Dim pNewPtColl As IPointCollection
        Dim pNewPolyline, pNewPolyline2 As IPolyline
        Dim pGDS As IGeoDataset
        ' Collects QC line OIDs whose crossings could not be resolved, each at most once, for the
        ' warning issued at the end.
        Dim pCheckLineIDs As List(Of Integer) = New List(Of Integer)
        Dim sCellKey As String
        Dim iNumPntsProcessed As Integer = 0
        Dim iNumPntsRemoved As Integer = 0
        Dim iLastIndex As Integer = 0
        Dim pPrevPoint As IPoint
        ' Set after a vertex revisits a cell and the trailing loop is cut off. The next vertex
        ' that is kept then measures the gap back to the cut point and, if it is longer than 1.5
        ' cells, fills it cell by cell.
        Dim bPrevPtSnpd As Boolean = False
        Dim pJoinLine As IPolyline
        Dim pTmpPtColl As IPointCollection
        Dim pProcessPoint As IPoint
        Dim iFlowDir As Integer
        Dim dStepDist As Double
        Dim iCnt As Integer
        Dim pCellCenter As IPoint
        Dim dDX, dDY As Double
        Dim pPerpPoint As IPoint
        ' Keyed by the exact X,Y text of each line end point after snapping. Each value lists the
        ' QC line OIDs that start or end at that point, with no OID repeated within one list.
        Dim pNodeDict As Dictionary(Of String, List(Of Integer))
        Dim iLineOID As Integer
        Dim pQCStrmPolyLn As IPolyline
        Dim flLength As Double
        Dim pSpatialFilter As ISpatialFilter
        Dim tstBuffer As IGeometry
        Dim pQCPlLnColl As IPointCollection
        Dim iQCFieldCol As Integer
        Dim pCurFeature As IFeature
        Dim iQCValue As Integer
        Dim pRasterProps As IRasterProps
        Dim lFeatureHydroID As Long
        Dim pTopoOp As ITopologicalOperator

        Try
            pUtils = ApConfigWork.pApProgMgr.pUtils

            ' A new geoprocessor keeps outputs off the map and allows overwriting, so CopyFeatures
            ' can replace an existing StreamQC class. The previous values, along with the
            ' SnapRaster and Extent environments, are kept here and written back in the final
            ' Finally block.
            pGP = New ESRI.ArcGIS.Geoprocessing.GeoProcessorClass
            IsAddOutputsToMap = pGP.AddOutputsToMap
            pGP.AddOutputsToMap = False
            IsOverwriteOutput = pGP.OverwriteOutput
            pGP.OverwriteOutput = True
            sDEMSnapRaster = CStr(pGP.GetEnvironmentValue("SnapRaster"))
            sExtent = CStr(pGP.GetEnvironmentValue("Extent"))

            ' The DEM raster supplies the cell grid. Its extent gives the grid origin, and its
            ' mean cell size sets every distance threshold used below.
            pGDSLayer = DirectCast(DirectCast(pApLayers.GetApLayerByTagName(LN_DEM).pLayer, IRasterLayer).Raster, IGeoDataset)
            pSpRefRaster = pGDSLayer.SpatialReference

            pStreamLayer = pApLayers.GetApLayerByTagName(LN_STREAM)
            pStreamFC = DirectCast(pStreamLayer.pLayer, IFeatureLayer).FeatureClass

            pGDS = CType(pStreamFC, IGeoDataset)
            pSpRef = pGDS.SpatialReference

            ' Refreshes the field indexes of the stream layer's field set from the live table, so
            ' the HYDROID tag resolves against the current schema.
            pStreamLayer.Fields.UpdateFieldsIndex(CType(pStreamFC, ITable))
            pstrmF_HydroID = pStreamLayer.Fields.GetApFieldByTagName("HYDROID")

            ' Makes sure the stream feature class has the QC field. If FindField reports it
            ' missing (a negative index), AddField creates it as a nullable LONG, with precision,
            ' scale and length left empty and the field name reused as its alias.
            Dim flName As String = FN_QCValue
            iQCFieldCol = pStreamFC.Fields.FindField(flName)
            If iQCFieldCol < 0 Then
                pVarArray = New VarArrayClass
                pVarArray.Add(pStreamLayer.FullDataPathFC)
                pVarArray.Add(flName)
                pVarArray.Add("LONG")
                pVarArray.Add("")
                pVarArray.Add("")
                pVarArray.Add("")
                pVarArray.Add(flName)
                pVarArray.Add("NULLABLE")
                pVarArray.Add("")
                pGP.Execute("AddField_management", pVarArray, pTrackcancel)
            End If

            ' The field is looked up again after the tool runs. If it is still missing, Exit Try
            ' jumps to the Finally block, which restores the geoprocessor, and the function
            ' returns False.
            iQCFieldCol = pStreamFC.Fields.FindField(flName)
            If iQCFieldCol < 0 Then
                exMessage = "Failled to append field " & flName & " to " & pStreamFC.AliasName
                pMessages.AddError(-464, exMessage)
                bQCStreamLines = False
                Exit Try
            End If

            ' XMin and YMax of the DEM extent are the origin passed to every GetPointIJ call, so
            ' all cell keys built in this method refer to the same DEM grid.
            pGDSLayer.Extent.QueryCoords(dXMin, dYMin, dXMax, dYMax)
            pRasterProps = CType(pGDSLayer, IRasterProps)
            cellSize = RasterHelper.GetMeanCellSize(CType(pGDSLayer, IRaster), exMessage)

            ' dStepSize arrives in cells and becomes a map distance here. For example, 0.5 with a
            ' 10-unit cell gives a densify step of 5.
            dStepSize *= cellSize

            pStreamQCLayer = pApLayers.GetApLayerByTagName("StreamQC")
            pstrmQC_HydroID = pStreamQCLayer.Fields.GetApFieldByTagName("HYDROID")
            pstrmQC_featureID = pStreamQCLayer.Fields.GetApFieldByTagName("FEATUREID")

            ' Any stream with a null HydroID stops the run at once with False. The Return still
            ' passes through the Finally block, so the geoprocessor settings are restored.
            qFilter = New QueryFilterClass
            qFilter.WhereClause = pstrmF_HydroID.Name & " Is Null"
            If pStreamFC.FeatureCount(qFilter) > 0 Then
                exMessage = "Null value found for HydroID in " & pStreamLayer.Name
                Return False
            End If

            ' Source feature count, used only for progress intervals and progress text.
            iFCCount = pStreamFC.FeatureCount(Nothing)

            'Store the OBJECTID of each stream in the QC field
            pVarArray = New VarArrayClass
            pVarArray.Add(pStreamLayer.FullDataPathFC)
            pVarArray.Add(FN_QCValue) 'QC value
            ' The QC field temporarily holds each stream's own OID (the Python expression !OID!),
            ' so the value is carried into the copy. The dictionary built after the copy reads it
            ' back, and then both QC fields are reset to zero.
            pVarArray.Add("!" & pStreamFC.OIDFieldName & "!")
            pVarArray.Add("Python")
            pGP.Execute("CalculateField_management", pVarArray, pTrackcancel)

            ' Z output is switched off so the QC lines are written without Z values. The previous
            ' setting is put back once the merge step is done, and again in the final cleanup.
            sZMFlag = CStr(pGP.GetEnvironmentValue("OutputZFlag"))
            pGP.SetEnvironmentValue("OutputZFlag", "disabled")

            pVarArray = New VarArrayClass
            pVarArray.Add(pStreamLayer.FullDataPathFC)
            pVarArray.Add(pStreamQCLayer.FullDataPathFC)
            ' Writes the stream features, whose QC field now holds their source OIDs, to the
            ' StreamQC path. Because OverwriteOutput is on, this replaces any earlier output at
            ' that path.
            pGP.Execute("CopyFeatures_management", pVarArray, pTrackcancel)

            pGPUtil = New GPUtilitiesClass
            pOutputFC = pGPUtil.OpenFeatureClassFromString(pStreamQCLayer.FullDataPathFC)

            ' Both classes get an edit session before the first Store call in the merge step. The
            ' sessions are closed in the Finally of the delete step and opened again before
            ' snapping.
            pGPUtil.SetupEditSession(pOutputFC)
            pGPUtil.SetupEditSession(pStreamFC) 'opens the edit session only

            ' Segments shorter than 5.8 cells count as short; with a 10-unit cell the limit is 58.
            ' The same length later decides whether a trimmed line also loses its first vertex
            ' before the crossing checks.
            flLength = 5.8 * cellSize

            Dim pStrmFeat As IFeature
            Dim sDensifyStep, sProjectUnit As String
            Dim lDisplayEvery, iCellIndex, iLastPos, iFirstRemPos As Integer
            Dim pDir8Op As Dir8Op
            Dim iNumSingle, iNumMultiple, iNumXPoints As Integer
            Dim pLineFeat1 As IFeature
            Dim pTrimmedLines As Dictionary(Of Integer, IPolyline)
            Dim iNodeCount, iLineOID2, iIdx1 As Integer
            Dim bFixed As Boolean
            Dim pLineFeat2 As IFeature
            Dim dMaxDist As Double
            Dim iX As Integer
            Dim pRelOp2 As IRelationalOperator2
            Dim pIntersectPts As IPointCollection
            Dim iA As Integer

            'Map each QC line OID to the OBJECTID of its source stream
            Try
                ' Reads the copied QC field back as the source OID of each QC line. This runs
                ' before anything is deleted, so entries remain for short lines that are later
                ' merged away. A failure here is reported but does not stop the run; later lookups
                ' then throw and are caught locally.
                iStrmQC_FeatureIDcol = pOutputFC.Fields.FindField(FN_QCValue)
                pQCStrmAdjFIDNFIDDic = New Dictionary(Of Integer, Integer)
                pOutCursor = pOutputFC.Search(Nothing, False)
                pCurFeature = pOutCursor.NextFeature()
                While Not pCurFeature Is Nothing
                    pQCStrmAdjFIDNFIDDic.Add(pCurFeature.OID, CInt(pCurFeature.Value(iStrmQC_FeatureIDcol)))
                    pCurFeature = pOutCursor.NextFeature()
                End While
            Catch ex As Exception
                pMessages.AddError(-600, ex.Message)
            Finally
                If Not pOutCursor Is Nothing Then
                    Marshal.ReleaseComObject(pOutCursor)
                    pOutCursor = Nothing
                End If
            End Try

            ' With the link captured, the QC fields of both source and copy are set to 0, so from
            ' here on they hold only bit flags.
            pVarArray = New VarArrayClass
            pVarArray.Add(pStreamLayer.FullDataPathFC)
            pVarArray.Add(FN_QCValue) 'QC value
            pVarArray.Add(0) 'QC value = 0
            pVarArray.Add("Python")
            pGP.Execute("CalculateField_management", pVarArray, pTrackcancel)

            pVarArray = New VarArrayClass
            pVarArray.Add(pStreamQCLayer.FullDataPathFC)
            pVarArray.Add(FN_QCValue) 'QC value
            pVarArray.Add(0) 'QC value = 0
            pVarArray.Add("Python")
            pGP.Execute("CalculateField_management", pVarArray, pTrackcancel)

            If Not pMessages Is Nothing Then
                pMessages.AddMessage("Creating Drainage Lines from input streams. dt=" & ApConfigBasic.GetDSMsg(dt, -1, 10000000, "0.00", "s"))
            End If

            ' Counts processed lines for the progress checks in the snapping pass.
            lCount = 1

            'This section looks for all stream segments whose lengths are less than the QC threshold.
            'Join all these short sections with the adjacent line sections
            Try
                pLineIDs = New List(Of Integer)
                qFilter = New QueryFilterClass
                ' Selects copy lines whose stored length is below the short-segment limit. The
                ' where clause is built from the class's length field, so the class must have one.
                qFilter.WhereClause = pOutputFC.LengthField.Name & " < " & flLength
                pFCSearch = pOutputFC.Search(qFilter, False)
                pFeature = pFCSearch.NextFeature()

                While Not pFeature Is Nothing

                    Try
                        ' Adds RiverQC.SegmentLTCellSize to the QC value of the short QC line and
                        ' of its source stream, unless bit 2 is already set, so a line is not
                        ' counted twice. A missing dictionary entry or a null value ends this
                        ' flagging silently through the empty handler.
                        iQCValue = CInt(pFeature.Value(iStrmQC_FeatureIDcol))
                        If Not ((iQCValue And 2) = 2) Then
                            pFeature.Value(iStrmQC_FeatureIDcol) = pFeature.Value(iStrmQC_FeatureIDcol) + RiverQC.SegmentLTCellSize
                            pFeature.Store()
                        End If

                        pStrmFeat = pStreamFC.GetFeature(pQCStrmAdjFIDNFIDDic.Item(pFeature.OID))
                        iQCValue = CInt(pStrmFeat.Value(iQCFieldCol))

                        If Not ((iQCValue And 2) = 2) Then
                            pStrmFeat.Value(iQCFieldCol) = pStrmFeat.Value(iQCFieldCol) + RiverQC.SegmentLTCellSize
                            pStrmFeat.Store()
                        End If

                    Catch ex As Exception
                    End Try

                    ' Works on a copy of the short line's shape and tries its start point first. A
                    ' buffer of 0.0001 cells around that point (0.001 units for a 10-unit cell)
                    ' catches only lines that touch that exact point.
                    pQCStrmPolyLn = pFeature.ShapeCopy
                    pQCPlLnColl = pQCStrmPolyLn

                    pProcessPoint = New PointClass
                    pQCStrmPolyLn.QueryFromPoint(pProcessPoint)
                    tstBuffer = DirectCast(pProcessPoint, ITopologicalOperator).Buffer(0.0001 * cellSize)

                    pSpatialFilter = New SpatialFilterClass
                    pSpatialFilter.Geometry = tstBuffer
                    pSpatialFilter.GeometryField = pOutputFC.ShapeFieldName
                    pSpatialFilter.SpatialRel = ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum.esriSpatialRelIntersects
                    ' Excludes the short line itself, so the count covers only other lines
                    ' touching its start point.
                    pSpatialFilter.WhereClause = pOutputFC.OIDFieldName & "<>" & pFeature.OID

                    ' The start is merged only when exactly one other line touches it. Where two
                    ' or more lines meet, the start is left alone and the end point is tried
                    ' instead.
                    If pOutputFC.FeatureCount(pSpatialFilter) = 1 Then
                        Try
                            pQCSearch = pOutputFC.Search(pSpatialFilter, False)

                            pQCFeature = pQCSearch.NextFeature()

                            Do Until pQCFeature Is Nothing
                                pPolyline = pQCFeature.Shape
                                pTempPoint = New PointClass
                                pPolyline.QueryToPoint(pTempPoint)

                                pRelOp = tstBuffer
                                ' The neighbour must end at the short line's start. Its points are
                                ' extended by the short line's points, the neighbour is stored
                                ' with the longer shape, and the short line's OID is queued for
                                ' deletion. The joining point then appears twice; the snapping
                                ' pass later skips the repeated cell.
                                If Not pRelOp.Disjoint(pTempPoint) Then
                                    pTmpPtColl = pPolyline

                                    For i = 0 To pQCPlLnColl.PointCount - 1
                                        pTmpPtColl.AddPoint(pQCPlLnColl.Point(i))
                                    Next
                                    pLineIDs.Add(pFeature.OID)
                                    pQCFeature.Shape = pPolyline
                                    pQCFeature.Store()

                                    pStrmFeat = pStreamFC.GetFeature(pQCStrmAdjFIDNFIDDic.Item(pFeature.OID))
                                    If Not pStrmFeat Is Nothing Then
                                        pStrmFeat.Value(iQCFieldCol) = RiverQC.SegmentLTCellSize
                                        pStrmFeat.Store()
                                    End If
                                    ' Only the first neighbour that matches is used.
                                    Exit Do
                                End If

                                pQCFeature = pQCSearch.NextFeature()
                            Loop
                        Catch ex As Exception
                            If Not pMessages Is Nothing Then
                                pMessages.AddError(-785, ex.Message)
                            End If
                        Finally
                            If Not pQCSearch Is Nothing Then
                                Marshal.ReleaseComObject(pQCSearch)
                                pQCSearch = Nothing
                            End If
                        End Try

                    Else

                        ' The start point was not merged, so the same test is run on the end
                        ' point, looking for exactly one other line that starts there.
                        pProcessPoint = New PointClass
                        pQCStrmPolyLn.QueryToPoint(pProcessPoint)
                        tstBuffer = DirectCast(pProcessPoint, ITopologicalOperator).Buffer(0.0001 * cellSize)

                        pSpatialFilter = New SpatialFilterClass
                        pSpatialFilter.Geometry = tstBuffer
                        pSpatialFilter.GeometryField = pOutputFC.ShapeFieldName
                        pSpatialFilter.SpatialRel = ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum.esriSpatialRelIntersects
                        pSpatialFilter.WhereClause = pOutputFC.OIDFieldName & " <> " & pFeature.OID

                        If pOutputFC.FeatureCount(pSpatialFilter) = 1 Then
                            Try
                                pQCSearch = pOutputFC.Search(pSpatialFilter, False)

                                pQCFeature = pQCSearch.NextFeature()

                                Do Until pQCFeature Is Nothing
                                    pPolyline = pQCFeature.Shape

                                    pTempPoint = New PointClass
                                    pPolyline.QueryFromPoint(pTempPoint)
                                    pRelOp = tstBuffer
                                    ' The neighbour starts at the short line's end. The
                                    ' neighbour's points are appended to the short line, that
                                    ' combined shape replaces the neighbour's geometry, and the
                                    ' short line is queued for deletion. The resulting line runs
                                    ' from the short line's start to the neighbour's end.
                                    If Not pRelOp.Disjoint(pTempPoint) Then

                                        pTmpPtColl = pPolyline

                                        For i = 0 To pTmpPtColl.PointCount - 1
                                            pQCPlLnColl.AddPoint(pTmpPtColl.Point(i))
                                        Next
                                        pLineIDs.Add(pFeature.OID)

                                        pQCFeature.Shape = pQCStrmPolyLn
                                        pQCFeature.Store()

                                        pStrmFeat = pStreamFC.GetFeature(pQCStrmAdjFIDNFIDDic.Item(pFeature.OID))
                                        If Not pStrmFeat Is Nothing Then
                                            pStrmFeat.Value(iQCFieldCol) = RiverQC.SegmentLTCellSize
                                            pStrmFeat.Store()
                                        End If
                                        Exit Do

                                    End If

                                    pQCFeature = pQCSearch.NextFeature()

                                Loop
                            Catch ex As Exception
                                If Not pMessages Is Nothing Then
                                    pMessages.AddError(-836, ex.Message)
                                End If
                            Finally
                                If Not pQCSearch Is Nothing Then
                                    Marshal.ReleaseComObject(pQCSearch)
                                    pQCSearch = Nothing
                                End If
                                ' The working shapes and relational operator of this end-point
                                ' attempt are released before the next short line is read.
                                If Not pQCStrmPolyLn Is Nothing Then
                                    Marshal.ReleaseComObject(pQCStrmPolyLn)
                                    pQCStrmPolyLn = Nothing
                                End If

                                If Not pPolyline Is Nothing Then
                                    Marshal.ReleaseComObject(pPolyline)
                                    pPolyline = Nothing
                                End If

                                If Not pRelOp Is Nothing Then
                                    Marshal.ReleaseComObject(pRelOp)
                                    pRelOp = Nothing
                                End If

                            End Try

                        End If
                    End If

                    pFeature = pFCSearch.NextFeature()

                End While

            Catch ex As Exception
                If Not pMessages Is Nothing Then
                    pMessages.AddError(-862, ex.Message)
                End If
            Finally
                ' The search cursor is released even when the loop stops on an error, before the
                ' queued deletes run.
                If Not pFCSearch Is Nothing Then
                    Marshal.ReleaseComObject(pFCSearch)
                    pFCSearch = Nothing
                End If
                If Not pFeature Is Nothing Then
                    Marshal.ReleaseComObject(pFeature)
                    pFeature = Nothing
                End If
            End Try

            'Delete the short lines that were merged into adjacent lines
            Try
                ' Deletes all merged short lines in one statement, for example OBJECTID in
                ' (3,7,12). Lines that found no single neighbour at either end stay in the copy,
                ' with only their flag set.
                If Not pLineIDs Is Nothing AndAlso pLineIDs.Count > 0 Then

                    sIDs = ""
                    For Each i In pLineIDs
                        If sIDs = "" Then
                            sIDs = CStr(i)
                        Else
                            sIDs = sIDs & "," & i
                        End If
                    Next

                    If sIDs <> "" Then
                        sIDs = pOutputFC.OIDFieldName & " in (" & sIDs & ")"
                        qFilter = New QueryFilterClass
                        qFilter.WhereClause = sIDs
                        pOutputTable = pOutputFC

                        pOutputTable.DeleteSearchedRows(qFilter)

                    End If
                    If Not pMessages Is Nothing Then
                        msg = "Merging/Deleting " & pLineIDs.Count & " short lines.  " & sIDs
                        pMessages.AddMessage(msg & " dt=" & ApConfigBasic.GetDSMsg(dt, -1, 10000000, "0.00", "s"))
                        dt = DateTime.Now.Ticks
                    End If
                End If

            Catch ex As Exception
                If Not pMessages Is Nothing Then
                    pMessages.AddError(-900, ex.Message)
                End If
            Finally
                ' The edit session closes whether or not the delete succeeded. The class is then
                ' released and a collection is forced, so its COM wrappers are freed now rather
                ' than at some later collection, before the class is reopened from its path.
                pGPUtil.CleanupEditSession(False)
                Marshal.ReleaseComObject(pOutputFC)
                If Not pOutputTable Is Nothing Then
                    Marshal.ReleaseComObject(pOutputTable)
                    pOutputTable = Nothing
                End If
                pOutputFC = Nothing
                GC.Collect()
                GC.WaitForPendingFinalizers()
                pOutputFC = pGPUtil.OpenFeatureClassFromString(pStreamQCLayer.FullDataPathFC)
            End Try

            ' The Z setting is restored here because the copy has already been written; the final
            ' cleanup restores it again.
            pGP.SetEnvironmentValue("OutputZFlag", sZMFlag)

            ' The densify distance needs a unit name. Only a linear unit reported as METER or
            ' METERS, in any case, gives Meters. An error message from the lookup, or any other
            ' unit, falls back to Feet.
            sProjectUnit = GDBHelper.ReturnLinearUnitName(pGDS, msg, Nothing)
            If msg <> "" Then
                sProjectUnit = "Feet"
            End If

            Select Case Trim(UCase(sProjectUnit))
                Case "METERS"
                    sProjectUnit = "Meters"
                Case "METER"
                    sProjectUnit = "Meters"
                Case Else
                    sProjectUnit = "Feet"
            End Select

            ' A step of 5 in a metric projection gives the string "5 Meters". Densify then adds
            ' vertices so that no segment of a QC line is longer than that distance.
            sDensifyStep = CType(dStepSize, String) & " " & sProjectUnit

            pVarArray = New VarArrayClass
            pVarArray.Add(pStreamQCLayer.FullDataPathFC)
            pVarArray.Add("DISTANCE")
            pVarArray.Add(sDensifyStep)
            pGP.Execute("Densify_edit", pVarArray, pTrackcancel)

            ' The HydroID column index is taken before AssignHydroID runs, and is still used as
            ' the column index after the class is reopened.
            iHydroIDCol = pOutputFC.FindField(pstrmQC_HydroID.Name)

            ' FEATUREID is added if it is missing and filled with each line's current HydroID.
            ' This happens before AssignHydroID overwrites HydroID, so FEATUREID keeps the value
            ' each QC line carried over from its source stream.
            If pOutputFC.FindField(pstrmQC_featureID.Name) < 0 Then
                Call GDBHelper.AddFieldToObjectClass(pStreamQCLayer.FullDataPathFC, "FEATUREID", "LONG", exMessage, False)
            End If

            pVarArray = New VarArrayClass
            pVarArray.Add(pStreamQCLayer.FullDataPathFC)
            pVarArray.Add(pstrmQC_featureID.Name)
            pVarArray.Add("!" & pstrmQC_HydroID.Name & "!")
            pVarArray.Add("PYTHON")
            pGP.Execute("CalculateField_management", pVarArray, pTrackcancel)

            ' Arc Hydro tools are run by name on the QC copy in this order: new HydroIDs, then
            ' from/to nodes, then the next downstream line.
            pVarArray = New VarArrayClass
            pVarArray.Add(pStreamQCLayer.FullDataPathFC)
            pVarArray.Add("OVERWRITE_YES")
            pGP.Execute("AssignHydroID_archydro", pVarArray, pTrackcancel)

            pVarArray = New VarArrayClass
            pVarArray.Add(pStreamQCLayer.FullDataPathFC)
            pGP.Execute("GenerateFNodeTNode_archydro", pVarArray, pTrackcancel)

            pVarArray = New VarArrayClass
            pVarArray.Add(pStreamQCLayer.FullDataPathFC)
            pGP.Execute("FindNextDownstreamLine_archydro", pVarArray, pTrackcancel)

            ' The class is reopened after the tools have run, and a collection is forced so
            ' wrappers left over from the earlier handle are freed.
            pOutputFC = pGPUtil.OpenFeatureClassFromString(pStreamQCLayer.FullDataPathFC)
            GC.Collect()
            GC.WaitForPendingFinalizers()

            dt = DateTime.Now.Ticks

            ' Edit sessions are reopened for the snapping pass, which stores copy lines through an
            ' update cursor and source streams through Store.
            pGPUtil.SetupEditSession(pOutputFC)
            pGPUtil.SetupEditSession(pStreamFC)

            ' An update cursor over every QC line; each rebuilt shape is written back with
            ' UpdateFeature.
            pOutCursor = pOutputFC.Update(Nothing, False)
            pCurFeature = pOutCursor.NextFeature()

            ' The cancel tracker may or may not also be a step progressor. If the cast fails, the
            ' progressor stays Nothing and all progress text is skipped.
            If Not pTrackcancel Is Nothing Then
                Try
                    ipSprog = CType(pTrackcancel, IStepProgressor)
                Catch
                End Try
            End If

            ' Cancel and progress checks run every lDisplayEvery lines. With 2500 lines that is
            ' every 25th line; with 100 or fewer it is every line.
            lDisplayEvery = 1
            If Not ipSprog Is Nothing Then
                If iFCCount > 100 Then
                    lDisplayEvery = CInt(iFCCount / 100)
                Else
                    lDisplayEvery = 1
                End If
                ipSprog.MinRange = 0
                ipSprog.MaxRange = 100
                ipSprog.StepValue = 1
                ipSprog.Message = "Snapping vertices and removing points in same cell"
                ipSprog.Position = 0
                ipSprog.Show()
            End If

            ' Opens or creates AHTemp.gdb in the temporary raster workspace; the handle is
            ' released in the final cleanup.
            sTempWkspace = RasterHelper.GetTempRasterWorkspace("")
            pAHTempWSpace = pUtils.Try2OpenOrCreateFileGDB(sTempWkspace, "AHTemp.gdb", 0, IsTempWSCreated, Nothing, True)

            iCellIndex = 0
            iNumPntsRemoved = 0
            pNodeDict = New Dictionary(Of String, List(Of Integer))

            'Snap the vertices of each line to the cell centers and remove points in the same cell
            While Not pCurFeature Is Nothing
                ' Returning here still passes through the Finally block, so the geoprocessor and
                ' the edit session are reset.
                If lCount Mod lDisplayEvery = 0 AndAlso Not pTrackcancel Is Nothing Then
                    If Not pTrackcancel.Continue() Then
                        exMessage = "Operation cancelled by the user!"
                        Return False
                    End If
                    If Not ipSprog Is Nothing Then
                        msg = "Snapping vertices and removing points in same cell. " & lCount & " of " & iFCCount & " line processed. Points Processed:Removed=" & iNumPntsProcessed & ":" & iNumPntsRemoved
                        ipSprog.Message = msg
                    End If
                End If

                lFeatureHydroID = CLng(pCurFeature.Value(CInt(iHydroIDCol)))
                pQCStrmPolyLn = pCurFeature.ShapeCopy
                pPointColl = pQCStrmPolyLn

                ' Lines with no points are skipped entirely. Their shape is left as it is, and
                ' they never enter the node dictionary.
                If Not pPointColl Is Nothing AndAlso pPointColl.PointCount > 0 Then
                    pNewPolyline = New PolylineClass
                    pNewPtColl = pNewPolyline
                    ' pCellList holds the cell key of each point in pNewPtColl at the same index.
                    ' Every add and removal below changes both lists, which is what allows a cell
                    ' index to be used as a point index.
                    pCellList = New List(Of String)

                    pFirstPoint = pPointColl.Point(0)
                    pPrevVertex = pFirstPoint
                    ' The first vertex opens both lists and is moved to the center of its DEM
                    ' cell. It becomes the reference for the distance tests on later vertices.
                    sCellKey = RasterHelper.GetPointIJ(dXMin, dYMax, pFirstPoint, cellSize, iRow, iCol, exMessage, True)
                    pCellList.Add(sCellKey)

                    pSnapPoint = New PointClass
                    pSnapPoint.PutCoords(pFirstPoint.X, pFirstPoint.Y)
                    pSnapPoint = pUtils.SnapToCellCenter(pSnapPoint, CType(pGDSLayer, IRaster))
                    pNewPtColl.AddPoint(pSnapPoint)
                    pPrevPoint = pSnapPoint

                    iLastIndex = pPointColl.PointCount - 1
                    For j = 1 To iLastIndex
                        iNumPntsProcessed += 1
                        pTempPoint = pPointColl.Point(j)
                        sCellKey = RasterHelper.GetPointIJ(dXMin, dYMax, pTempPoint, cellSize, iRow, iCol, exMessage, True)

                        ' A vertex is kept when its cell has not yet been seen on this line. The
                        ' last vertex is always kept, even in a revisited cell, so the line still
                        ' reaches its end node.
                        If Not pCellList.Contains(sCellKey) OrElse j = iLastIndex Then
                            pSnappedPt = New PointClass
                            pSnappedPt.PutCoords(pTempPoint.X, pTempPoint.Y)
                            pSnappedPt = pUtils.SnapToCellCenter(pSnappedPt, CType(pGDSLayer, IRaster))

                            ' After a loop cut, the last kept point may be several cells away. If
                            ' the new snapped point is more than 1.5 cells from it, the loop below
                            ' inserts intermediate cell centers; otherwise the point is appended
                            ' directly.
                            If bPrevPtSnpd Then
                                If Math.Sqrt((pPrevPoint.X - pSnappedPt.X) * (pPrevPoint.X - pSnappedPt.X) + (pPrevPoint.Y - pSnappedPt.Y) * (pPrevPoint.Y - pSnappedPt.Y)) > 1.5 * cellSize Then
                                    'Fill the gap between the previous point and the snapped point cell by cell
                                    iCnt = 0
                                    ' Each pass steps from the last kept point toward the snapped
                                    ' point and adds one cell center. It stops once within 1.45
                                    ' cells, or after 100 passes. Example with a 10-unit cell, if
                                    ' GetFlowDir8 returns 1, 4, 16 or 64: from (5,5) toward (35,5)
                                    ' the step lands at (15,5), a new cell, which is added. Next
                                    ' (25,5) is added; it is 10 from (35,5), under 14.5, so the
                                    ' loop ends.
                                    Do
                                        iCnt += 1
                                        If iCnt > 100 Then
                                            Exit Do
                                        End If

                                        pJoinLine = New PolylineClass
                                        pTmpPtColl = pJoinLine
                                        pTmpPtColl.AddPoint(pPrevPoint)
                                        pTmpPtColl.AddPoint(pSnappedPt)

                                        iFlowDir = ApConfig.GetFlowDir8(pPrevPoint, pSnappedPt, dFlowDist, cellSize)
                                        ' The step is one cell for codes 1, 4, 16 and 64, and one
                                        ' cell times the square root of two for 2, 8, 32 and 128.
                                        ' Any other code also steps one cell.
                                        Select Case iFlowDir
                                            Case 1, 4, 16, 64
                                                dStepDist = cellSize
                                            Case 2, 8, 32, 128
                                                dStepDist = cellSize * 1.4142135623730951
                                            Case Else
                                                dStepDist = cellSize
                                        End Select

                                        pProcessPoint = New PointClass
                                        ' QueryPoint measures dStepDist along the two-point join
                                        ' line from its start, as a distance rather than a ratio.
                                        pJoinLine.QueryPoint(esriSegmentExtension.esriNoExtension, dStepDist, False, pProcessPoint)
                                        sCellKey = RasterHelper.GetPointIJ(dXMin, dYMax, pProcessPoint, cellSize, iRow, iCol, exMessage, True)
                                        i = pCellList.IndexOf(sCellKey)
                                        If i < 0 Then
                                            pCellList.Add(sCellKey)
                                            pCellCenter = pUtils.SnapToCellCenter(pProcessPoint, CType(pGDSLayer, IRaster))
                                            pNewPtColl.AddPoint(pCellCenter)
                                            pPrevPoint = pCellCenter
                                        Else
                                            dDX = pProcessPoint.X - pPrevPoint.X
                                            dDY = pProcessPoint.Y - pPrevPoint.Y
                                            pPerpPoint = New PointClass With {.SpatialReference = pSpRef}
                                            pPerpPoint.PutCoords(pProcessPoint.X - dDY, pProcessPoint.Y + dDX)
                                            sCellKey = RasterHelper.GetPointIJ(dXMin, dYMax, pPerpPoint, cellSize, iRow, iCol, exMessage, True)
                                            i = pCellList.IndexOf(sCellKey)
                                            If i < 0 Then
                                                pCellCenter = pUtils.SnapToCellCenter(pPerpPoint, CType(pGDSLayer, IRaster))
                                                pNewPtColl.AddPoint(pCellCenter)
                                                pPrevPoint = pCellCenter
                                                pCellList.Add(sCellKey)
                                            Else
                                                pPerpPoint = New PointClass With {.SpatialReference = pSpRef}
                                                pPerpPoint.PutCoords(pProcessPoint.X + dDY, pProcessPoint.Y - dDX)
                                                sCellKey = RasterHelper.GetPointIJ(dXMin, dYMax, pPerpPoint, cellSize, iRow, iCol, exMessage, True)
                                                i = pCellList.IndexOf(sCellKey)
                                                If i < 0 Then
                                                    pCellCenter = pUtils.SnapToCellCenter(pPerpPoint, CType(pGDSLayer, IRaster))
                                                    pNewPtColl.AddPoint(pCellCenter)
                                                    pPrevPoint = pCellCenter
                                                    pCellList.Add(sCellKey)
                                                Else
                                                    msg = "Potential problem at line OID=" & pCurFeature.OID & " at vertices index=" & j & " of " & iLastIndex
                                                    If Not pMessages Is Nothing Then
                                                        pMessages.AddWarning(msg)
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Loop Until Math.Sqrt((pPrevPoint.X - pSnappedPt.X) * (pPrevPoint.X - pSnappedPt.X) + (pPrevPoint.Y - pSnappedPt.Y) * (pPrevPoint.Y - pSnappedPt.Y)) < 1.45 * cellSize

                                    ' The snapped point closes the gap. Its key is added beside it
                                    ' to keep both lists aligned.
                                    sCellKey = RasterHelper.GetPointIJ(dXMin, dYMax, pSnappedPt, cellSize, iRow, iCol, exMessage, True)
                                    pNewPtColl.AddPoint(pSnappedPt)
                                    pCellList.Add(sCellKey)
                                    pPrevPoint = pSnappedPt
                                    bPrevPtSnpd = False
                                Else
                                    sCellKey = RasterHelper.GetPointIJ(dXMin, dYMax, pSnappedPt, cellSize, iRow, iCol, exMessage, True)
                                    pNewPtColl.AddPoint(pSnappedPt)
                                    pCellList.Add(sCellKey)
                                    pPrevPoint = pSnappedPt
                                    bPrevPtSnpd = False
                                End If
                            Else
                                sCellKey = RasterHelper.GetPointIJ(dXMin, dYMax, pSnappedPt, cellSize, iRow, iCol, exMessage, True)
                                pNewPtColl.AddPoint(pSnappedPt)
                                pCellList.Add(sCellKey)
                                pPrevPoint = pSnappedPt
                                bPrevPtSnpd = False
                            End If
                        Else
                            'The line comes back to a cell it already visited, remove the loop
                            iCellIndex = pCellList.IndexOf(sCellKey)
                            ' IndexOf gives the first point of the line in the revisited cell. If
                            ' that point is not at index 0, every point after it is dropped, so
                            ' the line returns to that cell. Example: with six kept points (0 to
                            ' 5), revisiting index 1 removes points 5 down to 2 and leaves two.
                            ' Revisiting the last point's cell puts the first removal position
                            ' past the end, so nothing is removed and the vertex is simply
                            ' skipped.
                            If iCellIndex > 0 AndAlso iCellIndex < pNewPtColl.PointCount Then
                                iLastPos = pNewPtColl.PointCount - 1
                                iFirstRemPos = iCellIndex + 1
                                ' Only a cut of three or more points (last position more than one
                                ' past the first removed) sets bit 1 on the source stream and on
                                ' the QC line. Adding 1 only while bit 1 is clear keeps the value
                                ' a flag.
                                If iLastPos - iFirstRemPos > 1 Then
                                    pStrmFeat = pStreamFC.GetFeature(pQCStrmAdjFIDNFIDDic.Item(pCurFeature.OID))
                                    iQCValue = CInt(pStrmFeat.Value(iQCFieldCol))
                                    If Not ((iQCValue And 1) = 1) Then
                                        pStrmFeat.Value(iQCFieldCol) = iQCValue + 1
                                        pStrmFeat.Store()
                                    End If

                                    iQCValue = CInt(pCurFeature.Value(iStrmQC_FeatureIDcol))
                                    If Not ((iQCValue And 1) = 1) Then
                                        pCurFeature.Value(iStrmQC_FeatureIDcol) = iQCValue + 1
                                        pCurFeature.Store()
                                    End If
                                End If

                                ' Removal runs from the end backward so the lower indexes stay
                                ' valid. Each point is removed together with its cell key, keeping
                                ' the two lists aligned.
                                For i = iLastPos To iFirstRemPos Step -1
                                    pRemPoint = pNewPtColl.Point(i)
                                    iNumPntsRemoved += 1
                                    ' Debug drawing only, when iDebugLevel is nonzero and a map
                                    ' exists. The last removed point is drawn green, the
                                    ' revisiting vertex in a second color, the first removed point
                                    ' with the default color, and the rest blue.
                                    If iLastPos > iFirstRemPos AndAlso iDebugLevel <> 0 AndAlso Not ApConfigWork.pApProgMgr.pMap Is Nothing Then
                                        If i = iLastPos Then
                                            ApConfigWork.pApProgMgr.pUtils.AddGraphicPoint(pRemPoint, ApConfigWork.pApProgMgr.pMap, 6, New RgbColorClass With {.Green = 255}, 0, "pnt", False, 0, False)
                                            ApConfigWork.pApProgMgr.pUtils.AddGraphicPoint(pTempPoint, ApConfigWork.pApProgMgr.pMap, 8, New RgbColorClass With {.Green = 220, .Red = 250}, 0, "pnt", False, 0, False)
                                        ElseIf i = iFirstRemPos Then
                                            ApConfigWork.pApProgMgr.pUtils.AddGraphicPoint(pRemPoint, ApConfigWork.pApProgMgr.pMap, 6, Nothing, 0, "pnt", False, 0, False)
                                        Else
                                            ApConfigWork.pApProgMgr.pUtils.AddGraphicPoint(pRemPoint, ApConfigWork.pApProgMgr.pMap, 6, New RgbColorClass With {.Blue = 255}, 0, "pnt", False, 0, False)
                                        End If
                                    End If
                                    pNewPtColl.RemovePoints(i, 1)
                                    pCellList.RemoveAt(i)
                                Next
                            End If
                            ' The next kept vertex must check its distance from the new end of the
                            ' line, because the cut may have moved that end several cells back.
                            bPrevPtSnpd = True
                        End If
                    Next

                    lCount += 1
                    ' The rebuilt, cell-snapped shape replaces the line's geometry through the
                    ' update cursor.
                    pCurFeature.Shape = pNewPolyline
                    pOutCursor.UpdateFeature(pCurFeature)

                    'Collect the lines that meet at each end point
                    pTempPoint = New PointClass With {.SpatialReference = pSpRef}
                    pNewPolyline.QueryFromPoint(pTempPoint)
                    ' Keys are the coordinates as text. Because end points sit on snapped cell
                    ' centers, lines meeting in one cell produce identical keys. Each OID is
                    ' listed once per node, even when a line starts and ends at the same point.
                    sCellKey = pTempPoint.X & "," & pTempPoint.Y
                    iCnt = pCurFeature.OID
                    If Not pNodeDict.ContainsKey(sCellKey) Then
                        pLineIDs = New List(Of Integer)
                        pLineIDs.Add(iCnt)
                        pNodeDict.Add(sCellKey, pLineIDs)
                    Else
                        pLineIDs = pNodeDict(sCellKey)
                        If Not pLineIDs.Contains(iCnt) Then
                            pLineIDs.Add(iCnt)
                        End If
                    End If

                    pTempPoint = New PointClass With {.SpatialReference = pSpRef}
                    pNewPolyline.QueryToPoint(pTempPoint)
                    sCellKey = pTempPoint.X & "," & pTempPoint.Y
                    If Not pNodeDict.ContainsKey(sCellKey) Then
                        pLineIDs = New List(Of Integer)
                        pLineIDs.Add(iCnt)
                        pNodeDict.Add(sCellKey, pLineIDs)
                    Else
                        pLineIDs = pNodeDict(sCellKey)
                        If Not pLineIDs.Contains(iCnt) Then
                            pLineIDs.Add(iCnt)
                        End If
                    End If

                    If Not pNewPtColl Is Nothing Then
                        Marshal.ReleaseComObject(pNewPtColl)
                        pNewPtColl = Nothing
                    End If
                End If

                pCurFeature = pOutCursor.NextFeature()
            End While

            If Not pMessages Is Nothing Then
                msg = "Snapping vertices and removing points in same cell completed. dt= " & ApConfigBasic.GetDSMsg(dt, -1, 10000000, "0.00", "s")
                pMessages.AddMessage(msg)
                dt = DateTime.Now.Ticks
            End If

            ' Geometry and cursor objects left over from the snapping pass are released before the
            ' node pass starts.
            If Not pFirstPoint Is Nothing Then
                Marshal.ReleaseComObject(pFirstPoint)
                pFirstPoint = Nothing
            End If
            If Not pSnapPoint Is Nothing Then
                Marshal.ReleaseComObject(pSnapPoint)
                pSnapPoint = Nothing
            End If
            If Not pPtCurve Is Nothing Then
                Marshal.ReleaseComObject(pPtCurve)
                pPtCurve = Nothing
            End If
            If Not pOutCursor Is Nothing Then
                Marshal.ReleaseComObject(pOutCursor)
                pOutCursor = Nothing
            End If

            iCnt = pNodeDict.Count
            msg = "Snapping vertices and removing points in same cell. " & lCount & " of " & iFCCount & " line processed. Points Processed:Removed=" & iNumPntsProcessed & ":" & iNumPntsRemoved & " TotalVertices=" & pCellList.Count

            ' Dir8Op, built for this cell size, supplies the coordinate offset of each direction
            ' code. The node pass uses these offsets to move a crossing vertex by one cell.
            pDir8Op = New Dir8Op(cellSize)
            iNumSingle = 0
            iNumMultiple = 0
            iNumXPoints = 0
            iNodeCount = pNodeDict.Count
            iLastIndex = 0

            If Not ipSprog Is Nothing Then
                If iNodeCount > 100 Then
                    lDisplayEvery = CInt(iNodeCount / 100)
                Else
                    lDisplayEvery = 1
                End If
                ipSprog.MinRange = 0
                ipSprog.MaxRange = 100
                ipSprog.StepValue = 1
                ipSprog.Message = "Processing overlapping vertices between lines"
                ipSprog.Position = 0
                ipSprog.Show()
            End If

            lCount = 0
            ' Two vertices count as neighbours when closer than 1.5 cells. With a 10-unit cell, a
            ' diagonal neighbour at 14.14 qualifies, but a point two cells away at 20 does not.
            dMaxDist = 1.5 * cellSize

            'Process overlapping vertices between lines that meet at the same node
            For Each sCellKey In pNodeDict.Keys
                Try
                    If lCount Mod lDisplayEvery = 0 AndAlso Not pTrackcancel Is Nothing Then
                        If Not pTrackcancel.Continue() Then
                            exMessage = "Operation cancelled by the user!"
                            Return False
                        End If
                        If Not ipSprog Is Nothing Then
                            msg = "Processing overlapping vertices between lines. " & lCount & " of " & iNodeCount & " confluences processed. Single/Multiple/XPoints/XLinesNeedChk=" & iNumSingle & "/" & iNumMultiple & "/" & iNumXPoints & "/" & pCheckLineIDs.Count
                            ipSprog.Message = msg
                        End If
                    End If

                    lCount += 1
                    pLineIDs = pNodeDict(sCellKey)
                    If pLineIDs.Count > 1 Then
                        iNumMultiple += 1
                        pTrimmedLines = New Dictionary(Of Integer, IPolyline)

                        ' Builds trimmed copies that are used only to find crossings. The last
                        ' point is dropped, along with up to 20 more trailing points at the same
                        ' coordinates. If the line is still longer than the short-segment limit,
                        ' its first point is dropped as well. Removing the end points keeps lines
                        ' that merely meet at a node from counting as crossing there.
                        For Each iLineOID In pLineIDs
                            pLineFeat1 = pOutputFC.GetFeature(iLineOID)
                            pNewPolyline2 = pLineFeat1.ShapeCopy
                            pTmpPtColl = pNewPolyline2
                            pNewPolyline = pLineFeat1.ShapeCopy
                            pNewPtColl = pNewPolyline
                            pTempPoint = pNewPtColl.Point(pNewPtColl.PointCount - 1)
                            pNewPtColl.RemovePoints(pNewPtColl.PointCount - 1, 1)
                            sCellKey = pTempPoint.X & "," & pTempPoint.Y

                            iCnt = 0
                            Do
                                iCnt += 1
                                If iCnt > 20 Then
                                    Exit Do
                                End If
                                Try
                                    pProcessPoint = pNewPtColl.Point(pNewPtColl.PointCount - 1)
                                    sIDs = pProcessPoint.X & "," & pProcessPoint.Y
                                    If sIDs = sCellKey Then
                                        pNewPtColl.RemovePoints(pNewPtColl.PointCount - 1, 1)
                                    Else
                                        Exit Do
                                    End If
                                Catch ex As Exception
                                End Try
                            Loop

                            If pNewPolyline.Length > flLength Then
                                pNewPtColl.RemovePoints(0, 1)
                            End If

                            If Not pTrimmedLines.ContainsKey(iLineOID) Then
                                pTrimmedLines.Add(iLineOID, pNewPolyline)
                            End If
                        Next

                        iA = 0
                        For iA = 0 To pLineIDs.Count - 2
                            iLineOID = pLineIDs(iA)
                            pLineFeat1 = pOutputFC.GetFeature(iLineOID)
                            pQCStrmPolyLn = pLineFeat1.Shape
                            pNewPolyline = pTrimmedLines(iLineOID)
                            pTopoOp = CType(pNewPolyline, ITopologicalOperator)

                            For iCnt = iA + 1 To pLineIDs.Count - 1
                                iLineOID2 = pLineIDs(iCnt)
                                pLineFeat2 = pOutputFC.GetFeature(iLineOID2)
                                pPolyline = pLineFeat2.ShapeCopy
                                pNewPolyline2 = pTrimmedLines(iLineOID2)
                                Try
                                    ' Each point returned by ArcHydroOp.PolylineIntersects is
                                    ' handled in turn. Any one of the remedies below may resolve
                                    ' it, by editing either line.
                                    pIntersectPts = ArcHydroOp.PolylineIntersects(pNewPolyline, pNewPolyline2)
                                    If Not pIntersectPts Is Nothing AndAlso pIntersectPts.PointCount > 0 Then
                                        iNumXPoints += pIntersectPts.PointCount
                                        For iX = 0 To pIntersectPts.PointCount - 1
                                            pTempPoint = pIntersectPts.Point(iX)
                                            pProcessPoint = pIntersectPts.Point(iX)
                                            bFixed = False

                                            'Try removing the crossing vertex from the first line
                                            pTmpPtColl = pQCStrmPolyLn
                                            iIdx1 = ApConfig.GetPointIndex(pTmpPtColl, pProcessPoint, False)
                                            bFixed = False
                                            If iIdx1 > 0 AndAlso iIdx1 < pTmpPtColl.PointCount - 1 Then
                                                pPrevVertex = pTmpPtColl.Point(iIdx1 - 1)
                                                pNextVertex = pTmpPtColl.Point(iIdx1 + 1)
                                                If Math.Sqrt((pNextVertex.X - pPrevVertex.X) * (pNextVertex.X - pPrevVertex.X) + (pNextVertex.Y - pPrevVertex.Y) * (pNextVertex.Y - pPrevVertex.Y)) < dMaxDist Then
                                                    pTmpPtColl.RemovePoints(iIdx1, 1)
                                                    pLineFeat1.Shape = pQCStrmPolyLn
                                                    pLineFeat1.Store()
                                                    bFixed = True
                                                End If
                                            End If

                                            'Try removing the crossing vertex from the second line
                                            If Not bFixed Then
                                                pPtColl2 = pPolyline
                                                iIdx2 = ApConfig.GetPointIndex(pPtColl2, pProcessPoint, False)
                                                bFixed = False
                                                If iIdx2 > 0 AndAlso iIdx2 < pPtColl2.PointCount - 1 Then
                                                    pPrevVertex = pPtColl2.Point(iIdx2 - 1)
                                                    pNextVertex = pPtColl2.Point(iIdx2 + 1)
                                                    If Math.Sqrt((pNextVertex.X - pPrevVertex.X) * (pNextVertex.X - pPrevVertex.X) + (pNextVertex.Y - pPrevVertex.Y) * (pNextVertex.Y - pPrevVertex.Y)) < dMaxDist Then
                                                        pPtColl2.RemovePoints(iIdx2, 1)
                                                        pLineFeat2.Shape = pPolyline
                                                        pLineFeat2.Store()
                                                        bFixed = True
                                                    End If
                                                End If
                                            End If

                                            'Try moving the crossing vertex to an adjacent cell
                                            If Not bFixed Then
                                                If iIdx1 > 0 AndAlso iIdx1 < pTmpPtColl.PointCount - 1 Then
                                                    pPrevVertex = pTmpPtColl.Point(iIdx1 - 1)
                                                    pNextVertex = pTmpPtColl.Point(iIdx1 + 1)
                                                    pTempPoint = pTmpPtColl.Point(iIdx1)
                                                    iFlowDir = ApConfig.GetFlowDir8(pPrevVertex, pTempPoint, dFlowDist, cellSize)
                                                    Dir8Op.GetAdjDir(iFlowDir, iAdjDir1, iAdjDir2)

                                                    pProcessPoint = New PointClass With {.SpatialReference = pSpRef}
                                                    pProcessPoint.PutCoords(pPrevVertex.X + pDir8Op.D8Points(iAdjDir1).x, pPrevVertex.Y + pDir8Op.D8Points(iAdjDir1).y)
                                                    pJoinLine = New PolylineClass
                                                    pNewPtColl = pJoinLine
                                                    pNewPtColl.AddPoint(pPrevVertex)
                                                    pNewPtColl.AddPoint(pProcessPoint)
                                                    pRelOp2 = pPolyline
                                                    If pRelOp2.Disjoint(pJoinLine) Then
                                                        i = ApConfig.GetPointIndex(pTmpPtColl, pProcessPoint, False)
                                                        If i < 0 AndAlso Math.Sqrt((pProcessPoint.X - pNextVertex.X) * (pProcessPoint.X - pNextVertex.X) + (pProcessPoint.Y - pNextVertex.Y) * (pProcessPoint.Y - pNextVertex.Y)) < dMaxDist Then
                                                            bFixed = True
                                                        End If
                                                    End If

                                                    If Not bFixed Then
                                                        pProcessPoint = New PointClass With {.SpatialReference = pSpRef}
                                                        pProcessPoint.PutCoords(pPrevVertex.X + pDir8Op.D8Points(iAdjDir2).x, pPrevVertex.Y + pDir8Op.D8Points(iAdjDir2).y)
                                                        pJoinLine = New PolylineClass
                                                        pNewPtColl = pJoinLine
                                                        pNewPtColl.AddPoint(pPrevVertex)
                                                        pNewPtColl.AddPoint(pProcessPoint)
                                                        If pRelOp2.Disjoint(pJoinLine) Then
                                                            i = ApConfig.GetPointIndex(pTmpPtColl, pProcessPoint, False)
                                                            If i < 0 AndAlso Math.Sqrt((pProcessPoint.X - pNextVertex.X) * (pProcessPoint.X - pNextVertex.X) + (pProcessPoint.Y - pNextVertex.Y) * (pProcessPoint.Y - pNextVertex.Y)) < dMaxDist Then
                                                                bFixed = True
                                                            End If
                                                        End If
                                                    End If

                                                    If bFixed Then
                                                        pTmpPtColl.ReplacePoints(iIdx1, 1, 1, pProcessPoint)
                                                        pLineFeat1.Shape = pQCStrmPolyLn
                                                        pLineFeat1.Store()
                                                    End If
                                                End If

                                                If Not bFixed AndAlso iIdx2 > 0 AndAlso iIdx2 < pPtColl2.PointCount - 1 Then
                                                    pPrevVertex = pPtColl2.Point(iIdx2 - 1)
                                                    pNextVertex = pPtColl2.Point(iIdx2 + 1)
                                                    pTempPoint = pPtColl2.Point(iIdx2)
                                                    iFlowDir = ApConfig.GetFlowDir8(pPrevVertex, pTempPoint, dFlowDist, cellSize)
                                                    Dir8Op.GetAdjDir(iFlowDir, iAdjDir1, iAdjDir2)

                                                    pProcessPoint = New PointClass With {.SpatialReference = pSpRef}
                                                    pProcessPoint.PutCoords(pPrevVertex.X + pDir8Op.D8Points(iAdjDir1).x, pPrevVertex.Y + pDir8Op.D8Points(iAdjDir1).y)
                                                    pJoinLine = New PolylineClass
                                                    pNewPtColl = pJoinLine
                                                    pNewPtColl.AddPoint(pPrevVertex)
                                                    pNewPtColl.AddPoint(pProcessPoint)
                                                    pRelOp2 = pQCStrmPolyLn
                                                    If pRelOp2.Disjoint(pJoinLine) Then
                                                        i = ApConfig.GetPointIndex(pPtColl2, pProcessPoint, False)
                                                        If i < 0 AndAlso Math.Sqrt((pProcessPoint.X - pNextVertex.X) * (pProcessPoint.X - pNextVertex.X) + (pProcessPoint.Y - pNextVertex.Y) * (pProcessPoint.Y - pNextVertex.Y)) < dMaxDist Then
                                                            bFixed = True
                                                        End If
                                                    End If

                                                    If Not bFixed Then
                                                        pProcessPoint = New PointClass With {.SpatialReference = pSpRef}
                                                        pProcessPoint.PutCoords(pPrevVertex.X + pDir8Op.D8Points(iAdjDir2).x, pPrevVertex.Y + pDir8Op.D8Points(iAdjDir2).y)
                                                        pJoinLine = New PolylineClass
                                                        pNewPtColl = pJoinLine
                                                        pNewPtColl.AddPoint(pPrevVertex)
                                                        pNewPtColl.AddPoint(pProcessPoint)
                                                        If pRelOp2.Disjoint(pJoinLine) Then
                                                            i = ApConfig.GetPointIndex(pPtColl2, pProcessPoint, False)
                                                            If i < 0 AndAlso Math.Sqrt((pProcessPoint.X - pNextVertex.X) * (pProcessPoint.X - pNextVertex.X) + (pProcessPoint.Y - pNextVertex.Y) * (pProcessPoint.Y - pNextVertex.Y)) < dMaxDist Then
                                                                bFixed = True
                                                            End If
                                                        End If
                                                    End If

                                                    If bFixed Then
                                                        pPtColl2.ReplacePoints(iIdx2, 1, 1, pProcessPoint)
                                                        pLineFeat2.Shape = pPolyline
                                                        pLineFeat2.Store()
                                                    End If
                                                End If
                                            End If

                                            ' The crossing is still unresolved, so both OIDs go on
                                            ' the check list and the point is drawn on the map.
                                            ' Bit 4 is then set on the QC value of both source
                                            ' streams and both QC lines, each only if it is not
                                            ' already set.
                                            If Not bFixed Then
                                                If Not pCheckLineIDs.Contains(iLineOID) Then
                                                    pCheckLineIDs.Add(iLineOID)
                                                End If
                                                If Not pCheckLineIDs.Contains(iLineOID2) Then
                                                    pCheckLineIDs.Add(iLineOID2)
                                                End If
                                            End If

                                            If Not bFixed Then
                                                ApConfigWork.pApProgMgr.pUtils.AddGraphicPoint(pTempPoint, ApConfigWork.pApProgMgr.pMap, 6, Nothing, 0, "pnt", False, 0, False)

                                                pStrmFeat = pStreamFC.GetFeature(pQCStrmAdjFIDNFIDDic.Item(iLineOID))
                                                iQCValue = CInt(pStrmFeat.Value(iQCFieldCol))
                                                If Not ((iQCValue And 4) = 4) Then
                                                    pStrmFeat.Value(iQCFieldCol) = iQCValue + 4
                                                    pStrmFeat.Store()
                                                End If

                                                pStrmFeat = pStreamFC.GetFeature(pQCStrmAdjFIDNFIDDic.Item(iLineOID2))
                                                iQCValue = CInt(pStrmFeat.Value(iQCFieldCol))
                                                If Not ((iQCValue And 4) = 4) Then
                                                    pStrmFeat.Value(iQCFieldCol) = iQCValue + 4
                                                    pStrmFeat.Store()
                                                End If

                                                iQCValue = CInt(pLineFeat1.Value(iStrmQC_FeatureIDcol))
                                                If Not ((iQCValue And 4) = 4) Then
                                                    pLineFeat1.Value(iStrmQC_FeatureIDcol) = iQCValue + 4
                                                    pLineFeat1.Store()
                                                End If

                                                iQCValue = CInt(pLineFeat2.Value(iStrmQC_FeatureIDcol))
                                                If Not ((iQCValue And 4) = 4) Then
                                                    pLineFeat2.Value(iStrmQC_FeatureIDcol) = iQCValue + 4
                                                    pLineFeat2.Store()
                                                End If

                                                iNumXPoints += pIntersectPts.PointCount
                                            End If
                                        Next
                                    End If
                                Catch ex As Exception
                                    If Not pMessages Is Nothing Then
                                        pMessages.AddWarning("-89017: " & ex.ToString())
                                    End If
                                End Try
                            Next
                        Next
                    Else
                        iNumSingle += 1
                    End If
                Catch ex As Exception
                    If Not pMessages Is Nothing Then
                        pMessages.AddWarning("-89027: " & ex.ToString())
                    End If
                End Try
            Next

            sIDs = ""
            If Not pMessages Is Nothing Then
                msg = "Processing overlapping vertices between lines, completed. dt= " & ApConfigBasic.GetDSMsg(dt, -1, 10000000, "0.00", "s")
                pMessages.AddMessage(msg)
                dt = DateTime.Now.Ticks
            End If

            ' Ends with one warning naming every QC line that still has an unresolved crossing,
            ' for example OBJECTID=4,9.
            If pCheckLineIDs.Count > 0 Then
                For Each iLineOID In pCheckLineIDs
                    If sIDs = "" Then
                        sIDs = CStr(iLineOID)
                    Else
                        sIDs = sIDs & "," & iLineOID
                    End If
                Next
                sIDs = "Check these lines for potential problems. FeatureClassName=" & pOutputFC.AliasName & " OBJECTID=" & sIDs
                If Not pMessages Is Nothing Then
                    pMessages.AddWarning(sIDs)
                End If
            End If

            If Not ipSprog Is Nothing Then
                ipSprog.Hide()
            End If

            ' One last cancel check, so a cancellation during the final pass returns False instead
            ' of True.
            If Not pTrackcancel Is Nothing AndAlso Not pTrackcancel.Continue() Then
                Return False
            End If

            If Not pFCSearch Is Nothing Then
                Marshal.ReleaseComObject(pFCSearch)
                pFCSearch = Nothing
            End If

            ' Reached only when no cancellation and no uncaught exception has occurred.
            bQCStreamLines = True

        Catch ex As Exception
            ' An exception not handled by an inner block ends the run with False, and the full
            ' exception text goes into exMessage.
            bQCStreamLines = False
            exMessage = ex.ToString()
            If Not pMessages Is Nothing Then
                pMessages.AddError(2, exMessage)
            End If
        Finally
            ' Runs on every exit, including the early Return statements. It releases COM objects,
            ' restores the geoprocessor's AddOutputsToMap, OverwriteOutput, SnapRaster and Extent
            ' values, and closes the edit session.
            If Not pAHTempWSpace Is Nothing Then
                Marshal.ReleaseComObject(pAHTempWSpace)
                pAHTempWSpace = Nothing
            End If
            If Not pSpRefRaster Is Nothing Then
                Marshal.ReleaseComObject(pSpRefRaster)
                pSpRefRaster = Nothing
            End If
            If Not pSpRef Is Nothing Then
                Marshal.ReleaseComObject(pSpRef)
                pSpRef = Nothing
            End If
            If Not pFCSearch Is Nothing Then
                Marshal.ReleaseComObject(pFCSearch)
                pFCSearch = Nothing
            End If
            If Not pQCSearch Is Nothing Then
                Marshal.ReleaseComObject(pQCSearch)
                pQCSearch = Nothing
            End If
            If Not pOutCursor Is Nothing Then
                Marshal.ReleaseComObject(pOutCursor)
                pOutCursor = Nothing
            End If
            If Not qFilter Is Nothing Then
                Marshal.ReleaseComObject(qFilter)
                qFilter = Nothing
            End If
            If Not pEnvMgr Is Nothing Then pEnvMgr.RestoreToPreviousDefaultEnvironment()
            If Not pGP Is Nothing Then
                pGP.AddOutputsToMap = IsAddOutputsToMap
                pGP.OverwriteOutput = IsOverwriteOutput
                pGP.SetEnvironmentValue("SnapRaster", sDEMSnapRaster)
                pGP.SetEnvironmentValue("Extent", sExtent)
                ' An empty saved OutputZFlag is not written back.
                If sZMFlag <> "" Then
                    pGP.SetEnvironmentValue("OutputZFlag", sZMFlag)
                End If
            End If

            If Not pGPUtil Is Nothing Then
                pGPUtil.CleanupEditSession(False)
            End If
            ' Forces collection so the COM wrappers released above are freed before the caller
            ' continues.
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try

        Return bQCStreamLines

    End Function

#End Region

End Class
