' Turns a user stream feature class into drainage lines snapped to DEM cell centres, then
' rasterizes those lines into a stream-link grid and a stream flow direction grid aligned with the
' raw DEM. A single shared function runs the whole chain in a fixed order. It copies the streams,
' merges and deletes short lines, densifies, numbers and links the lines with Arc Hydro
' geoprocessing tools, and sets aside structure lines. It then snaps every vertex to a cell centre
' while cutting loops, untangles lines that cross near shared end cells, writes one point per
' vertex, rasterizes those points, and appends the structure lines back. Layers and fields come
' from tag lookups in ApLayers, and the geoprocessor settings changed along the way are put back
' in the closing Finally block.
Option Strict Off
Option Explicit On

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst


Partial Public Class ArcHydroOp

    ''' <summary>
    ''' Returns True only when every stage runs to the end. A Null HydroID in the input, a user
    ''' cancel or an unhandled exception returns False with the reason in exMessage. stepsize and
    ''' nCells4ShortLine are counted in cells and scaled by the DEM's mean cell size. iThreshold is
    ''' the point count after which a rasterization pass runs when the extent needs no tiling.
    ''' lStructType2Exclude lists STRUCTTYPE values kept out of snapping and rasterization.
    ''' flowsplittablename is set to the flow split table path whenever that table opens.
    ''' </summary>
    Public Shared Function CreateDrainageLineStructures(ByVal apLayers As ApFramework.ApLayers, ByVal streamGPValue As String, ByVal stepsize As Double, ByVal startElevation As Double, ByVal bCleanRighAngle As Boolean, ByRef trackcancel As ITrackCancel, ByRef messages As IGPMessages, ByRef exMessage As String, Optional ByVal debugLevel As Integer = 0, Optional ByVal iThreshold As Integer = 150000, Optional ByVal nCells4ShortLine As Double = 2.9, Optional ByVal bUseRasterExtent As Boolean = False, Optional ByVal lStructType2Exclude As List(Of String) = Nothing, Optional ByRef flowsplittablename As String = "", Optional ByRef divFlagFieldName As String = "") As Boolean

        '*****************************************************************
        'The following operations are performed to generate the drainage line
        'structures:
        'I.	CopyFeature (GP function) To copy stream feature class supplied by user to drainagelines
        'II.	Densify (GP Function) To Add Points to DrainageLine Feature Class
        'IV.	Assign HydroID (ArcHydro Function)
        'V.	Create FNode and Tnode Features (ArcHydro Function) To Initialize FNode and Tnode
        'VI.	Find NextDownStreamLine (ArcHydro Function)
        '*****************************************************************

        Dim pFeatCursor As IFeatureCursor
        Dim pFeature As IFeature
        Dim pRasterAnalysisEnv As IRasterAnalysisEnvironment
        Dim pDLCurve As ICurve
        Dim pFeatureClassHydroPoints As IFeatureClass
        Dim pfeatCursor5 As IFeatureCursor
        Dim pQueryFilter As IQueryFilter
        Dim pCellCenterPoint As IPoint, pStartVertex As IPoint, pSnappedPoint As IPoint
        Dim pGeoProcessor As IGeoProcessor
        Dim pStepProg As IStepProgressor
        Dim tempWorkspace As IWorkspace
        Dim bTempWorkspaceExists As Boolean
        Dim pDEMSR As ISpatialReference
        Dim bOverWriteGP, bAddOutputsToMap As Boolean
        Dim sSnapRasterEnv As String, sEnvParameter As String, sOutputZFlag As String
        Dim gpUtilites2 As IGPUtilities2
        Dim sMsg As String
        Dim pSpatialRefStream As ISpatialReference
        Dim sPointExtent As String
        Dim pFlowSplitMgr As ApFlowSplitMgr
        Dim remainPoints As List(Of String) 'cell keys of the vertices kept for the current line
        Dim iCol As Integer, iRow As Integer
        Dim pLastAddedPoint As IPoint
        Dim pRelationalOperator As IRelationalOperator
        Dim dDirection As Double
        Dim oidList As List(Of Integer)
        Dim pTrgLineSeg As IPolyline
        Dim pTableFS As ITable
        Dim jPointIndex As Integer
        Dim pTrgPoints As IPointCollection
        Dim iAdjDir1 As Integer, iAdjDir2 As Integer
        Dim pDownCursor As IFeatureCursor
        Dim pDownFeature As IFeature
        Dim pRawDEMLayer As ApLayer
        Dim DEMGrid As IGeoDataset
        Dim lyrStreamFlowDir As ApLayer
        Dim pStreamLayer As ApLayer
        Dim pFromStreamFeatureClass As IFeatureClass
        Dim pDrainageLineLayer As ApLayer
        Dim pFeatureClassDL As IFeatureClass
        Dim pDLFieldHydroID As ApField
        Dim lHydroIDIdx As Long
        Dim pLinkLayer As ApLayer
        Dim fdxHydroID_StreamLayer As ApField
        ' Index of the divergence flag field in the input streams. It stays -1 when no name is
        ' passed or the name is not found, and only a found field lets the main-path NextDownID
        ' adjustment run later.
        Dim deblineStructFDX As Integer = -1
        Dim pDLFeatureIDField As ApField
        Dim pRasterEnvelope As IEnvelope
        Dim dMapExtentXMIN, dMapExtentYMIN, dMapExtentXMAX, dMapExtentYMAX As Double
        Dim dMeanCellSize As Double
        Dim pLinePoints As IPointCollection
        Dim lCounter As Long
        Dim apUtil As ApUtilsGen
        Dim copyparam As IVariantArray
        Dim pDrainageLineGridCodeField As ApField
        Dim pjFeature4 As IFeature
        Dim cnt As Integer
        Dim tmpworkspace As String
        ' Start time in .NET ticks for the elapsed-time messages. GetDSMsg is passed 10000000, the
        ' number of ticks in one second, together with a "0.00" format and an "s" suffix. The
        ' value is reset after each stage so each message times only its own stage.
        Dim stime As Long = DateTime.Now.Ticks
        Dim sEnvParameter2 As String
        Dim bExstr As Boolean = False
        Dim iVertex As Integer
        Dim pPoint As IPoint, pRemovedPoint As IPoint, pPrevPoint As IPoint, pNextPoint As IPoint
        Dim pNewPoints As IPointCollection
        Dim pNewLine As IPolyline, pOtherLine As IPolyline
        Dim pStreamGX As IGeoDataset
        ' OIDs of drainage lines whose crossings at a confluence could not be removed or moved
        ' away. They are listed together in one warning after the confluence stage, and each OID
        ' appears at most once.
        Dim linesToCheck As List(Of Integer) = New List(Of Integer)
        Dim iPointsBeforeCleanup As Integer
        Dim pFlowSplitTable As ITable
        Dim pPointGeoDataset As IGeoDataset
        Dim StructTypeIndex As Integer = -1
        Dim StructTypeWhereClause As String
        ' Comma-separated, single-quoted list of STRUCTTYPE values to set aside. It stays empty
        ' when no exclusion list is given, and an empty list turns off both the removal and the
        ' final re-append of structure lines.
        Dim cFDRStr As String = ""
        Dim sStructTypeLineLayerName As String
        ' Vertex index where point creation starts for a line. The value 1 skips the first vertex
        ' of lines listed downstream of a flow split, and 0 starts at the first vertex.
        Dim iStartVertex As Integer = 0
        Dim i As Integer
        Dim j As Integer
        Dim s As String
        Dim iHydroID As Long
        Dim pPointFC As IFeatureClass
        Dim pRasterProps As IRasterProps
        Dim apflfields As ApFields
        Dim pShapeField As ApField
        Dim pInsertCursor As IFeatureCursor

        ' Scratch feature class that holds the structure lines between their removal from the
        ' drainage lines and their re-append at the very end.
        sStructTypeLineLayerName = "%scratchworkspace%\StructType"
        ' HydroIDs of the removed structure lines. A drainage line whose NEXTDOWNID is in this
        ' list gets an end-of-line point during point creation, exactly as an outlet does.
        Dim lStructHydroIDs As List(Of Integer) = New List(Of Integer)

        Try
            apUtil = ApConfigWork.pApProgMgr.pUtils

            ' The raw DEM sets the cell size, the grid origin used for cell keys, and the spatial
            ' reference used for snapping and for the output grids.
            pRawDEMLayer = apLayers.GetApLayerByTagName("RawDEM")
            DEMGrid = CType(CType(pRawDEMLayer.pLayer, IRasterLayer).Raster, IGeoDataset)
            pDEMSR = DEMGrid.SpatialReference

            lyrStreamFlowDir = apLayers.GetApLayerByTagName("StreamFlowDir")
            pStreamLayer = apLayers.GetApLayerByTagName("Stream")
            pFromStreamFeatureClass = CType(pStreamLayer.pLayer, IFeatureLayer).FeatureClass
            ' The stream spatial reference is given to every new point built during snapping and
            ' crossing repair. It also stands in for the DEM's reference when the DEM has none.
            pStreamGX = CType(pFromStreamFeatureClass, IGeoDataset) : pSpatialRefStream = pStreamGX.SpatialReference
            ' Refreshes the stream layer's field indexes against the actual feature class before
            ' the HYDROID field is looked up by tag.
            pStreamLayer.Fields.UpdateFieldsIndex(CType(pFromStreamFeatureClass, ITable))

            fdxHydroID_StreamLayer = pStreamLayer.Fields.GetApFieldByTagName("HYDROID")

            ' An empty divergence field name skips the divergence handling entirely. A name that
            ' is given but not found only produces a warning.
            If divFlagFieldName <> "" Then
                deblineStructFDX = pFromStreamFeatureClass.FindField(divFlagFieldName)
                If deblineStructFDX = -1 AndAlso Not (messages Is Nothing) Then
                    messages.AddWarning("Divergence flag field name " & divFlagFieldName & " not found in input " & pStreamLayer.Name & ". dt=" & ApFramework.ApConfigBasic.GetDSMsg(stime, -1, 10000000, "0.00", "s"))
                End If
            End If

            pDrainageLineLayer = apLayers.GetApLayerByTagName("DrainageLine")
            pDLFieldHydroID = pDrainageLineLayer.Fields.GetApFieldByTagName("HYDROID")
            pDLFeatureIDField = pDrainageLineLayer.Fields.GetApFieldByTagName("FEATUREID")
            pDrainageLineGridCodeField = pDrainageLineLayer.Fields.GetApFieldByTagName("GRIDID")
            ' The StreamLink layer's data path is where the final link grid is written.
            pLinkLayer = apLayers.GetApLayerByTagName("StreamLink")

            ' QueryCoords fills the four extent values by reference. XMIN with YMAX is the
            ' top-left corner and is passed as the origin for row and column cell keys. XMIN with
            ' YMIN is what the cell-centre snapping receives.
            pRasterEnvelope = DEMGrid.Extent
            pRasterEnvelope.QueryCoords(dMapExtentXMIN, dMapExtentYMIN, dMapExtentXMAX, dMapExtentYMAX)
            pPoint = New ESRI.ArcGIS.Geometry.Point With {.X = dMapExtentXMIN, .Y = dMapExtentYMAX}

            ' Debug bit 4 draws the DEM extent and a red marker at its top-left corner on the map.
            If (debugLevel And 4) = 4 Then
                'add demextent:
                ApConfigWork.pApProgMgr.pUtils.AddGraphicExtent(pRasterEnvelope, ApConfigWork.pApProgMgr.pMap, esriSimpleLineStyle.esriSLSSolid, 2, Nothing, _
                esriSimpleFillStyle.esriSFSHollow, Nothing, "poly", False, 0, False)
                ApConfigWork.pApProgMgr.pUtils.AddGraphicPoint(pPoint, ApConfigWork.pApProgMgr.pMap, 8, New RgbColor With {.Red = 200}, 0, "pnt", False, 0, False)
            End If

            pRasterProps = CType(DEMGrid, IRasterProps)
            ' GetMeanCellSize yields one cell size that is used for both axes. Every distance
            ' threshold below is a multiple of this value.
            dMeanCellSize = RasterHelper.GetMeanCellSize(CType(DEMGrid, IRaster), exMessage)
            ' stepsize arrives in cells and leaves in map units. For example, a stepsize of 1 on a
            ' DEM with 30 unit cells becomes a densify distance of 30.
            stepsize = stepsize * dMeanCellSize

            pQueryFilter = New QueryFilter
            ' Any input line with a Null HydroID stops the run with False before any output is
            ' written.
            pQueryFilter.WhereClause = fdxHydroID_StreamLayer.Name & " Is Null"
            If pFromStreamFeatureClass.FeatureCount(pQueryFilter) > 0 Then
                exMessage = "Null value found for HydroID in " & pStreamLayer.Name
                CreateDrainageLineStructures = False
                Exit Function
            End If

            'Setup the progressbar
            cnt = pFromStreamFeatureClass.FeatureCount(Nothing)

            If Not (messages Is Nothing) Then
                messages.AddMessage("Creating Drainage Lines from input streams. dt=" & ApFramework.ApConfigBasic.GetDSMsg(stime, -1, 10000000, "0.00", "s"))
            End If

            '*** GP Variable
            pGeoProcessor = New GeoProcessor
            ' The geoprocessor's own map and overwrite settings are saved here and restored in the
            ' Finally block. Meanwhile outputs stay off the map and existing outputs may be
            ' overwritten.
            bAddOutputsToMap = pGeoProcessor.AddOutputsToMap
            pGeoProcessor.AddOutputsToMap = False
            bOverWriteGP = pGeoProcessor.OverwriteOutput
            pGeoProcessor.OverwriteOutput = True

            '*** First Copy the Stream Data Into the drainage line data set
            '***************************************************************
            sOutputZFlag = CStr(pGeoProcessor.GetEnvironmentValue("OutputZFlag"))
            ' Z values are switched off for the copy, and the saved value is restored once the
            ' short lines have been handled.
            pGeoProcessor.SetEnvironmentValue("OutputZFlag", "disabled")
            ' The current Extent is saved so it can be restored right after the copy, whatever
            ' bUseRasterExtent asked for.
            sEnvParameter = CStr(pGeoProcessor.GetEnvironmentValue("Extent"))

            ' The DEM extent as "XMin YMin XMax YMax", the string form that the Extent environment
            ' takes.
            sEnvParameter2 = CStr(DEMGrid.Extent.XMin) & " " & CStr(DEMGrid.Extent.YMin) & " " & CStr(DEMGrid.Extent.XMax) & " " & CStr(DEMGrid.Extent.YMax)

            ' With bUseRasterExtent set, the copy is limited to the DEM extent. Without it, the
            ' extent in force before the call applies.
            If bUseRasterExtent Then
                pGeoProcessor.SetEnvironmentValue("Extent", sEnvParameter2)
            End If

            ' Structure lines are handled only when the input streams carry a STRUCTTYPE field.
            ' Otherwise the exclusion list is ignored.
            StructTypeIndex = pFromStreamFeatureClass.Fields.FindField("STRUCTTYPE")
            If StructTypeIndex >= 0 Then

                ' Build the where clause to omit structures that should not be there
                If Not (lStructType2Exclude Is Nothing) AndAlso lStructType2Exclude.Count > 0 Then
                    cFDRStr = ""
                    ' Single quotes inside a value are doubled for SQL. For example, the values
                    ' Culvert and Dam's give 'Culvert','Dam''s'.
                    For Each s In lStructType2Exclude

                        If (cFDRStr = "") Then
                            cFDRStr = "'" & Replace(s, "'", "''") & "'"
                        Else
                            cFDRStr &= ",'" & Replace(s, "'", "''") & "'"
                        End If

                    Next
                End If
            End If

            ' CopyFeatures writes the drainage line feature class as a copy of the input streams.
            ' It therefore carries their fields, including STRUCTTYPE and HYDROID, which later
            ' stages read.
            copyparam = New VarArray
            copyparam.Add(pStreamLayer.FullDataPathFC)
            copyparam.Add(pDrainageLineLayer.FullDataPathFC)
            pGeoProcessor.Execute("CopyFeatures_management", copyparam, trackcancel)

            pGeoProcessor.SetEnvironmentValue("Extent", sEnvParameter)

            ' GPUtilities opens feature classes by path and manages the edit sessions wrapped
            ' around each cursor-based stage.
            gpUtilites2 = New GPUtilitiesClass

            ' The drainage lines are opened from their data path, so the cursors below work on the
            ' copy just written.
            pFeatureClassDL = gpUtilites2.OpenFeatureClassFromString(pDrainageLineLayer.FullDataPathFC)
            Dim qcValueIdx As Integer = pFeatureClassDL.Fields.FindField("QCVALUE")
            ' QCVALUE is added as a nullable LONG field when missing, and the class is reopened so
            ' the new field index can be found. The field gathers per-line quality flags as bits,
            ' and each stage adds its own flag.
            If (qcValueIdx < 0) Then
                copyparam = New VarArray
                copyparam.Add(pDrainageLineLayer.FullDataPathFC)
                copyparam.Add("QCVALUE")
                copyparam.Add("LONG")
                copyparam.Add("")
                copyparam.Add("")
                copyparam.Add("")
                copyparam.Add("QCVALUE")
                copyparam.Add("NULLABLE")
                copyparam.Add("")
                pGeoProcessor.Execute("AddField_management", copyparam, Nothing)
                pFeatureClassDL = gpUtilites2.OpenFeatureClassFromString(pDrainageLineLayer.FullDataPathFC)
                qcValueIdx = pFeatureClassDL.Fields.FindField("QCVALUE")
            End If
            ' The short-line merge edits features directly, so it runs inside an edit session that
            ' the deletion block closes in its Finally.
            gpUtilites2.SetupEditSession(pFeatureClassDL)
            lCounter = 1

            Dim strRC As String
            Dim cPointsProcessed As Integer = 0
            Dim numOfPointsRemoved As Integer = 0
            Dim lastIndex As Integer = 0
            Dim bCellRevisited As Boolean = False
            Dim pStepLine As IPolyline
            Dim uPs As IPointCollection
            Dim pActualPoint As IPoint
            Dim FlowDir As Integer
            Dim dStepLength As Double
            Dim k As Integer
            Dim pCenterPoint As IPoint
            Dim dDeltaX As Double, dDeltaY As Double
            Dim pSidePoint As IPoint
            ' Maps an "X,Y" text key of each snapped line end point to the OIDs of lines that
            ' start or end there. It is filled during snapping and read during confluence
            ' processing.
            Dim dictIDonPoint As Dictionary(Of String, List(Of Integer))
            Dim iOID As Integer
            Dim pSrcLineSeg As IPolyline
            ' Lines shorter than nCells4ShortLine cells are merge candidates. With the default 2.9
            ' and a 10 unit cell, the limit is 29.
            Dim dTestLength As Double = nCells4ShortLine * dMeanCellSize
            Dim pSpatialFilter As ISpatialFilter
            Dim pGeometry As IGeometry
            Dim uPs0 As IPointCollection
            ' 1.42 cells is just above the diagonal of one cell (about 1.414). A line shorter than
            ' that covers no more than one cell step.
            Dim dSegmentLineThreshold As Double = dMeanCellSize * 1.42
            Dim sDensifyDistance As String, sUnits As String, sTempLayerName As String
            Dim progfrequency As Integer, iFoundIndex As Integer, iLastIdx As Integer, iFirstRemoveIdx As Integer
            Dim strLastRC As String
            Dim bPointsRemoved As Boolean
            Dim iFirstVertex As Integer, iLastVertex As Integer
            Dim d8OP As Dir8Op
            Dim iSingleCount As Integer, iMultipleCount As Integer, iXPointCount As Integer
            Dim piFeature4 As IFeature
            ' Working copies of the lines meeting at one confluence key, stored by OID and trimmed
            ' at their ends.
            Dim dictIDonLine As Dictionary(Of Integer, IPolyline)
            Dim iKeyCount As Integer, jOID As Integer, iPointIndex As Integer
            Dim bResolved As Boolean
            Dim dNeighborDistance As Double
            Dim pOtherFeature As IFeature
            Dim kPointID As Integer
            Dim pRelOp2 As IRelationalOperator2
            Dim pIntersectPoints As IPointCollection
            Dim iLine As Integer
            Dim sTemp As String
            Dim fBuffer As IFeatureBuffer
            Dim iLinkIDIdx, iFlowDirIdx, iHydroIDIdx, iNextDownIDIdx, iLineHydroID, iNextDownID, iTotalPoints, iPointsAdded As Integer
            Dim strNext As String
            Dim pDLExtent As IEnvelope
            Dim nRows, nCols, nFishnetRows, nFishnetCols, iFishnetCellSize As Integer
            Dim bUseFishnet As Boolean
            Dim pTopoOp As ITopologicalOperator

            '******************************************************************************
            'Delete short lines (targetted feature nCells4ShortLine*CellSize)
            '***this first loop handles deletes and the merging of simple lines
            Try
                ' Collects the OIDs of short lines whose vertices were merged into a neighbour.
                ' They are deleted only after the search cursor has been released.
                oidList = New List(Of Integer)
                pQueryFilter = New QueryFilter
                ' The clause reads like "Shape_Length < 29" and uses the class's own length field
                ' name.
                pQueryFilter.WhereClause = pFeatureClassDL.LengthField.Name & " < " & CStr(dTestLength)

                pFeatCursor = pFeatureClassDL.Search(pQueryFilter, False)
                pFeature = pFeatCursor.NextFeature()
                Do While (Not pFeature Is Nothing)
                    ' ShapeCopy gives a detached geometry. Adding points to it in the downstream
                    ' branch changes nothing stored until it is assigned to a feature.
                    pSrcLineSeg = CType(pFeature.ShapeCopy, IPolyline)

                    ' Lines shorter than 1.42 cells get the SegmentLTCellSize quality flag. A Null
                    ' field takes the flag directly, and otherwise the flag is added only while
                    ' bit 2 is clear.
                    If Not qcValueIdx < 0 AndAlso pSrcLineSeg.Length < dSegmentLineThreshold Then
                        If "" & pFeature.Value(qcValueIdx) = "" Then
                            pFeature.Value(qcValueIdx) = ApConfig.RiverQC.SegmentLTCellSize
                            pFeature.Store()
                        ElseIf (CInt(pFeature.Value(qcValueIdx)) And 2) <> 2 Then
                            pFeature.Value(qcValueIdx) = pFeature.Value(qcValueIdx) + ApConfig.RiverQC.SegmentLTCellSize
                            pFeature.Store()
                        End If
                    End If

                    ' The short line's own vertices, ready to be appended to the end of the line
                    ' that flows into it.
                    uPs0 = CType(pSrcLineSeg, IPointCollection)

                    pActualPoint = New PointClass
                    pSrcLineSeg.QueryFromPoint(pActualPoint)
                    ' A buffer of 0.0001 cells around the start point gives a small tolerance for
                    ' lines that touch it. A 10 unit cell gives a radius of 0.001.
                    pGeometry = CType(pActualPoint, ITopologicalOperator).Buffer(0.0001 * dMeanCellSize)

                    pSpatialFilter = New SpatialFilterClass
                    pSpatialFilter.Geometry = pGeometry
                    pSpatialFilter.GeometryField = pFeatureClassDL.ShapeFieldName
                    pSpatialFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                    ' Excludes the short line itself from the count of touching lines.
                    pSpatialFilter.WhereClause = pFeatureClassDL.OIDFieldName & "<>" & CStr(pFeature.OID)

                    ' Exactly one other line at the start point means a simple chain, not a
                    ' confluence. With none or with two or more, the downstream end is tried
                    ' instead.
                    If pFeatureClassDL.FeatureCount(pSpatialFilter) = 1 Then
                        'Merge short line onto the end of the line that flows into it
                        Try
                            pfeatCursor5 = pFeatureClassDL.Search(pSpatialFilter, False)

                            pjFeature4 = pfeatCursor5.NextFeature
                            Do While Not (pjFeature4 Is Nothing)

                                pTrgLineSeg = CType(pjFeature4.Shape, IPolyline)      'line to be to be "merged in"
                                pPoint = New PointClass
                                pTrgLineSeg.QueryToPoint(pPoint)

                                pRelationalOperator = CType(pGeometry, IRelationalOperator)
                                ' Merge only when the other line ends at this start point, that
                                ' is, when it flows into the short line. The merged line then
                                ' holds two vertices within the tiny tolerance of each other at
                                ' the junction.
                                If Not pRelationalOperator.Disjoint(pPoint) Then
                                    'vertices and line merging
                                    uPs = CType(pTrgLineSeg, IPointCollection)

                                    ' The short line's vertices are appended after the upstream
                                    ' line's own vertices, in order.
                                    For i = 0 To uPs0.PointCount - 1
                                        uPs.AddPoint(uPs0.Point(i))
                                    Next
                                    ' The short line is queued for deletion because its geometry
                                    ' now lives in the upstream line.
                                    oidList.Add(pFeature.OID)

                                    ' pTrgLineSeg came from Shape and now holds the extra
                                    ' vertices. Assigning it back to Shape and storing it records
                                    ' the change.
                                    pjFeature4.Shape = pTrgLineSeg

                                    'check for qcvalue existance
                                    If Not qcValueIdx < 0 Then
                                        ' The upstream line gets the SimpleLineMergedIn flag. It
                                        ' is added only while bit 32 is clear, or set directly
                                        ' when the field is Null.
                                        If "" & pjFeature4.Value(qcValueIdx) = "" Then
                                            pjFeature4.Value(qcValueIdx) = ApConfig.RiverQC.SimpleLineMergedIn
                                        ElseIf (CInt(pjFeature4.Value(qcValueIdx)) And 32) <> 32 Then
                                            pjFeature4.Value(qcValueIdx) = pjFeature4.Value(qcValueIdx) + ApConfig.RiverQC.SimpleLineMergedIn
                                        End If
                                    End If

                                    pjFeature4.Store()

                                    ' Only the first matching line receives the vertices.
                                    Exit Do
                                End If

                                pjFeature4 = pfeatCursor5.NextFeature
                            Loop
                        Catch ex As Exception
                            ' A failure in one merge is reported, and the loop moves on to the
                            ' next short line.
                            ApConfig.ShowMsgGP(messages, "CreateDrainageLineStructures: -94111 " & ex.ToString, True, True, Nothing, 3)
                        Finally
                            If pfeatCursor5 IsNot Nothing Then
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(pfeatCursor5)
                                pfeatCursor5 = Nothing
                            End If
                        End Try
                    Else
                        'Merge short line onto the start of the line it flows into
                        pActualPoint = New PointClass
                        ' Same test at the downstream end: the short line's end point is buffered
                        ' and exactly one other line must touch it.
                        pSrcLineSeg.QueryToPoint(pActualPoint)
                        pGeometry = CType(pActualPoint, ITopologicalOperator).Buffer(0.0001 * dMeanCellSize)

                        pSpatialFilter = New SpatialFilterClass
                        pSpatialFilter.Geometry = pGeometry
                        pSpatialFilter.GeometryField = pFeatureClassDL.ShapeFieldName
                        pSpatialFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                        pSpatialFilter.WhereClause = pFeatureClassDL.OIDFieldName & " <> " & CStr(pFeature.OID)
                        If pFeatureClassDL.FeatureCount(pSpatialFilter) = 1 Then
                            Try
                                pfeatCursor5 = pFeatureClassDL.Search(pSpatialFilter, False)

                                pjFeature4 = pfeatCursor5.NextFeature
                                Do While Not (pjFeature4 Is Nothing)

                                    pTrgLineSeg = CType(pjFeature4.Shape, IPolyline)      'line to be to be "merged in"
                                    pPoint = New PointClass
                                    pTrgLineSeg.QueryFromPoint(pPoint)

                                    pRelationalOperator = CType(pGeometry, IRelationalOperator)
                                    ' Merge only when the other line starts at this end point, so
                                    ' the short line flows into it.
                                    If Not pRelationalOperator.Disjoint(pPoint) Then
                                        'vertices and line merging
                                        uPs = CType(pTrgLineSeg, IPointCollection)

                                        ' Here the other line's vertices are appended after the
                                        ' short line's own vertices.
                                        For i = 0 To uPs.PointCount - 1
                                            uPs0.AddPoint(uPs.Point(i))
                                        Next
                                        oidList.Add(pFeature.OID)

                                        ' The combined shape goes to the downstream feature, which
                                        ' keeps its attributes and OID while the short feature is
                                        ' queued for deletion.
                                        pjFeature4.Shape = pSrcLineSeg

                                        'check for qcvalue existance
                                        If Not qcValueIdx < 0 Then
                                            If "" & pjFeature4.Value(qcValueIdx) = "" Then
                                                pjFeature4.Value(qcValueIdx) = ApConfig.RiverQC.SimpleLineMergedIn
                                            ElseIf (CInt(pjFeature4.Value(qcValueIdx)) And 32) <> 32 Then
                                                pjFeature4.Value(qcValueIdx) = pjFeature4.Value(qcValueIdx) + ApConfig.RiverQC.SimpleLineMergedIn
                                            End If
                                        End If

                                        pjFeature4.Store()

                                        Exit Do
                                    End If

                                    pjFeature4 = pfeatCursor5.NextFeature
                                Loop
                            Catch ex As Exception
                                ApConfig.ShowMsgGP(messages, "CreateDrainageLineStructures: -94153 " & ex.ToString, True, True, Nothing, 3)
                            Finally
                                If pfeatCursor5 IsNot Nothing Then
                                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pfeatCursor5)
                                    pfeatCursor5 = Nothing
                                End If
                                If pSrcLineSeg IsNot Nothing Then
                                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pSrcLineSeg)
                                    pSrcLineSeg = Nothing
                                End If
                                If pTrgLineSeg IsNot Nothing Then
                                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pTrgLineSeg)
                                    pTrgLineSeg = Nothing
                                End If
                                If pRelationalOperator IsNot Nothing Then
                                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pRelationalOperator)
                                    pRelationalOperator = Nothing
                                End If
                            End Try
                        End If
                    End If

                    pFeature = pFeatCursor.NextFeature()
                Loop
            Catch ex As Exception
                ' A failure anywhere in the merge pass is reported but does not stop the run.
                ' Deletion of the lines queued so far still follows.
                ApConfig.ShowMsgGP(messages, "CreateDrainageLineStructures: -94277 " & ex.ToString, True, True, Nothing, 3)
            Finally
                If pFeatCursor IsNot Nothing Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCursor)
                    pFeatCursor = Nothing
                End If
                If pFeature IsNot Nothing Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeature)
                    pFeature = Nothing
                End If
            End Try

            '*** Now delete small lines.....
            Try
                ' The queued OIDs become one clause such as "OBJECTID in (12,40,57)" and are
                ' deleted in a single DeleteSearchedRows call.
                If Not oidList Is Nothing AndAlso oidList.Count > 0 Then
                    s = ""
                    For Each i In oidList

                        If (s = "") Then
                            s = CStr(i)
                        Else
                            s &= "," & CStr(i)
                        End If

                    Next

                    If s <> "" Then
                        s = pFeatureClassDL.OIDFieldName & " in (" & s & ")"

                        pQueryFilter = New QueryFilter
                        pQueryFilter.WhereClause = s
                        pTableFS = CType(pFeatureClassDL, ITable)
                        pTableFS.DeleteSearchedRows(pQueryFilter)

                    End If

                    If Not (messages Is Nothing) Then
                        sMsg = "Merging/Deleting " & CStr(oidList.Count) & " short lines.  " & s
                        messages.AddMessage(sMsg & " dt=" & ApFramework.ApConfigBasic.GetDSMsg(stime, -1, 10000000, "0.00", "s"))
                        stime = DateTime.Now.Ticks
                    End If
                End If
            Catch ex As Exception
                ApConfig.ShowMsgGP(messages, "CreateDrainageLineStructures: -94557 " & ex.Message, True, False, Nothing, 3)
            Finally
                ' Closing the edit session, releasing the COM references and forcing finalizers
                ' frees the drainage line class before the geoprocessing tools that follow rewrite
                ' it.
                gpUtilites2.CleanupEditSession(False)

                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureClassDL)
                If pTableFS IsNot Nothing Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pTableFS)
                    pTableFS = Nothing
                End If
                pFeatureClassDL = Nothing

                GC.Collect()
                System.GC.WaitForPendingFinalizers()

                ' The class is reopened from its path for the field lookups and cursors that come
                ' later.
                pFeatureClassDL = gpUtilites2.OpenFeatureClassFromString(pDrainageLineLayer.FullDataPathFC)
            End Try

            ' The Z setting saved before the copy is restored before densifying.
            pGeoProcessor.SetEnvironmentValue("OutputZFlag", sOutputZFlag)

            '**********************************************************************************
            '*** Densify
            sDensifyDistance = CStr(stepsize)
            ' The linear unit of the stream data chooses the unit word for the densify distance.
            ' If the lookup reports an error, the unit falls back to Feet.
            sUnits = GDBHelper.ReturnLinearUnitName(pStreamGX, sMsg, Nothing)
            If sMsg <> "" Then
                sUnits = "Feet"
            End If
            ' METER becomes Meters and FOOT_US becomes Feet. A METERS name keeps the string
            ' returned by the lookup, and any other unit becomes Feet. For example, stepsize 30
            ' with METER gives "30 Meters".
            Select Case Trim(UCase(sUnits))
                Case "METERS"
                Case "METER"
                    sUnits = "Meters"
                Case "FOOT_US"
                    sUnits = "Feet"
                Case Else
                    sUnits = "Feet"
            End Select
            sDensifyDistance = CStr(stepsize) & " " & sUnits

            copyparam = New VarArray
            copyparam.Add(pDrainageLineLayer.FullDataPathFC)
            copyparam.Add("DISTANCE")
            copyparam.Add(sDensifyDistance)
            ' Densify inserts vertices no farther apart than the given distance. With a step of
            ' one cell or less, consecutive vertices are at most one cell apart when the snapping
            ' stage reads them.
            pGeoProcessor.Execute("Densify_edit", copyparam, trackcancel)

            ' The HydroID index comes from the class as opened before densifying, and the snapping
            ' loop reads the field through it.
            lHydroIDIdx = pFeatureClassDL.FindField(pDLFieldHydroID.Name)
            If pFeatureClassDL.FindField(pDLFeatureIDField.Name) < 0 Then
                GDBHelper.AddFieldToObjectClass(pDrainageLineLayer.FullDataPathFC, "FEATUREID", "LONG", exMessage, False)
            End If

            ' FEATUREID is filled from HydroID before AssignHydroID overwrites HydroID. FEATUREID
            ' therefore keeps the input stream's HydroID.
            copyparam = New VarArray
            copyparam.Add(pDrainageLineLayer.FullDataPathFC)
            copyparam.Add(pDLFeatureIDField.Name)
            copyparam.Add("!" & pDLFieldHydroID.Name & "!")
            copyparam.Add("PYTHON")
            pGeoProcessor.Execute("CalculateField_management", copyparam, trackcancel)

            '*** Assign HydroID
            copyparam = New VarArray
            ' AssignHydroID with OVERWRITE_YES gives every drainage line a new HydroID, replacing
            ' the copied stream values.
            copyparam.Add(pDrainageLineLayer.FullDataPathFC)
            copyparam.Add("OVERWRITE_YES")
            pGeoProcessor.Execute("AssignHydroID_archydro", copyparam, trackcancel)

            ' GRIDID copies the new HydroID, so it must be computed after AssignHydroID. The field
            ' is created as LONG when missing.
            If pFeatureClassDL.FindField(pDrainageLineGridCodeField.Name) < 0 Then
                GDBHelper.AddFieldToObjectClass(pDrainageLineLayer.FullDataPathFC, pDrainageLineGridCodeField.Name, "LONG", exMessage, False)
            End If
            If pFeatureClassDL.FindField(pDrainageLineGridCodeField.Name) > 0 Then
                pDrainageLineGridCodeField = pDrainageLineLayer.Fields.GetApFieldByTagName("GRIDID")
                copyparam = New VarArray
                copyparam.Add(pDrainageLineLayer.FullDataPathFC)
                copyparam.Add(pDrainageLineGridCodeField.Name)
                copyparam.Add("!" & pDLFieldHydroID.Name & "!")
                copyparam.Add("PYTHON")
                pGeoProcessor.Execute("CalculateField_management", copyparam, trackcancel)
            End If

            '*** FNode/TNode and NextDownStreamLine
            copyparam = New VarArray
            ' Node generation runs before the downstream-line search. NEXTDOWNID, read later to
            ' find outlets, is taken as these tools leave it.
            copyparam.Add(pDrainageLineLayer.FullDataPathFC)
            pGeoProcessor.Execute("GenerateFNodeTNode_archydro", copyparam, trackcancel)

            copyparam = New VarArray
            copyparam.Add(pDrainageLineLayer.FullDataPathFC)
            pGeoProcessor.Execute("FindNextDownstreamLine_archydro", copyparam, trackcancel)

            ' The flow split table path is TargetLocation, plus a backslash when needed, then the
            ' class alias and "_FS". For example, Out.gdb with alias DrainageLine gives
            ' Out.gdb\DrainageLine_FS.
            s = CStr(IIf(pDrainageLineLayer.TargetLocation.EndsWith("\"), pDrainageLineLayer.TargetLocation, pDrainageLineLayer.TargetLocation & "\") & pFeatureClassDL.AliasName & "_FS")
            pFlowSplitTable = ApConfig.TryToOpenTableFromString(s, gpUtilites2)
            If Not pFlowSplitTable Is Nothing Then
                flowsplittablename = s
            End If

            ' When the divergence flag field exists, the main-path adjustment tool runs with that
            ' field and the flow split table name. Its failures are ignored.
            If deblineStructFDX > -1 Then
                Try
                    copyparam = New VarArray
                    copyparam.Add(pDrainageLineLayer.FullDataPathFC)
                    copyparam.Add(divFlagFieldName)
                    copyparam.Add(flowsplittablename)
                    pGeoProcessor.Execute("AdjustNextDownIDforMainPath_archydro", copyparam, trackcancel)
                Catch ex As Exception
                End Try
            End If

            ' The drainage lines and the flow split table are reopened after the tools have run. A
            ' flow split manager is built only when the table exists, and without it no line skips
            ' its first vertex during point creation.
            pFeatureClassDL = gpUtilites2.OpenFeatureClassFromString(pDrainageLineLayer.FullDataPathFC)
            s = CStr(IIf(pDrainageLineLayer.TargetLocation.EndsWith("\"), pDrainageLineLayer.TargetLocation, pDrainageLineLayer.TargetLocation & "\") & pFeatureClassDL.AliasName & "_FS")
            pFlowSplitTable = ApConfig.TryToOpenTableFromString(s, gpUtilites2)
            If Not pFlowSplitTable Is Nothing Then
                flowsplittablename = s
                pFlowSplitMgr = New ApFlowSplitMgr(pFlowSplitTable)
            End If

            ' A forced collection releases COM objects left by the tool calls before the structure
            ' lines are split off.
            GC.Collect()
            System.GC.WaitForPendingFinalizers()

            '*** Remove the structure lines from the drainage lines, keep a copy to append them back later
            sTempLayerName = "FL4Copy2DL"
            ' Structure lines are copied to the scratch class through a temporary layer filtered
            ' on STRUCTTYPE. Their HydroIDs are then recorded and the lines deleted from the
            ' drainage lines, so they are neither snapped nor rasterized.
            If StructTypeIndex >= 0 AndAlso cFDRStr <> "" Then
                StructTypeWhereClause = "STRUCTTYPE in (" & cFDRStr & ")"
                pGeoProcessor.OverwriteOutput = True
                copyparam = New VarArray
                copyparam.Add(pDrainageLineLayer.FullDataPathFC)
                copyparam.Add(sTempLayerName)
                copyparam.Add(StructTypeWhereClause)
                pGeoProcessor.Execute("MakeFeatureLayer_management", copyparam, trackcancel)
                ' Debug bit 2 puts the scratch copy on the map. Map output is switched off again
                ' right after.
                If (debugLevel And 2) = 2 Then
                    pGeoProcessor.AddOutputsToMap = True
                End If
                copyparam = New VarArray
                copyparam.Add(sTempLayerName)
                copyparam.Add(sStructTypeLineLayerName)
                pGeoProcessor.Execute("CopyFeatures_management", copyparam, trackcancel)
                If (debugLevel And 2) = 2 Then
                    pGeoProcessor.AddOutputsToMap = False
                End If

                pQueryFilter = New QueryFilter
                pQueryFilter.WhereClause = StructTypeWhereClause
                Try
                    pFeatCursor = pFeatureClassDL.Search(pQueryFilter, False)
                    pFeature = pFeatCursor.NextFeature()
                    Do While Not pFeature Is Nothing
                        ' HydroID values that do not parse as an Integer are left out of
                        ' lStructHydroIDs. A read error ends the collection without stopping the
                        ' run.
                        s = ApConfigWork.pApProgMgr.pUtils.GetValue(pFeature, "HYDROID")
                        If Integer.TryParse(s, i) Then
                            lStructHydroIDs.Add(i)
                        End If
                        pFeature = pFeatCursor.NextFeature()
                    Loop
                Catch ex As Exception
                Finally
                    If pFeatCursor IsNot Nothing Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCursor)
                        pFeatCursor = Nothing
                    End If
                    GC.Collect()
                    System.GC.WaitForPendingFinalizers()
                End Try
                ' The deletion reuses the STRUCTTYPE clause and runs after the collecting cursor
                ' has been released.
                pTableFS = CType(pFeatureClassDL, ITable)
                pTableFS.DeleteSearchedRows(pQueryFilter)
            End If

            '********************************************************************************
            'Snap vertices to cell centers and remove points that fall in an already visited cell
            '********************************************************************************
            stime = DateTime.Now.Ticks
            ' An update cursor over every line. Each line's shape is rewritten from its snapped
            ' vertices inside one edit session that ends after the loop.
            gpUtilites2.SetupEditSession(pFeatureClassDL)
            pFeatCursor = pFeatureClassDL.Update(Nothing, False)
            pFeature = pFeatCursor.NextFeature()

            If Not (trackcancel Is Nothing) Then
                Try
                    ' The cancel tracker also serves as the progress bar when it implements
                    ' IStepProgressor. If the cast fails, there is simply no progress display.
                    pStepProg = CType(trackcancel, IStepProgressor)
                Catch
                End Try
            End If

            ' Progress and cancel checks run every progfrequency lines, based on cnt, the input
            ' line count. For example, 5000 lines check every 50, 500 lines also every 50, and 50
            ' lines every line.
            progfrequency = 1
            If Not pStepProg Is Nothing Then
                If (cnt > 1000) Then
                    progfrequency = CInt(cnt / 100)
                ElseIf (cnt > 100) Then
                    progfrequency = CInt(cnt / 10)
                Else
                    progfrequency = 1
                End If

                pStepProg.MinRange = 0
                pStepProg.MaxRange = 100
                pStepProg.StepValue = 1
                pStepProg.Message = "Snapping vertices and removing points in the same cell."
                pStepProg.Position = 0
                pStepProg.Show()
            End If

            tmpworkspace = RasterHelper.GetTempRasterWorkspace("")
            ' The file geodatabase AHTemp.gdb in the temporary raster workspace later holds the
            ' HydroRiverPoints class and the fishnet.
            tempWorkspace = CType(apUtil.Try2OpenOrCreateFileGDB(tmpworkspace, "AHTemp.gdb", 0, bTempWorkspaceExists, Nothing, True), IWorkspace)

            iFoundIndex = 0
            bPointsRemoved = False
            numOfPointsRemoved = 0
            dictIDonPoint = New Dictionary(Of String, List(Of Integer))

            Do While Not pFeature Is Nothing
                ' Exit Function inside the Try still runs the Finally block. The geoprocessor
                ' settings and edit sessions are therefore restored on cancel too.
                If lCounter Mod progfrequency = 0 AndAlso Not trackcancel Is Nothing Then
                    If Not trackcancel.Continue() Then
                        exMessage = "Operation cancelled by the user!"
                        CreateDrainageLineStructures = False
                        Exit Function
                    End If
                    If Not pStepProg Is Nothing Then
                        sMsg = "Snapping vertices and removing points in the same cell. " & CStr(lCounter) & " of " & CStr(cnt) & " lines processed. Points Processed:Removed=" & CStr(cPointsProcessed) & ":" & CStr(numOfPointsRemoved)
                        pStepProg.Message = sMsg
                    End If
                End If

                iHydroID = CLng(pFeature.Value(CInt(lHydroIDIdx)))
                bPointsRemoved = False
                pSrcLineSeg = CType(pFeature.ShapeCopy, IPolyline)
                pLinePoints = CType(pSrcLineSeg, IPointCollection)
                iFirstVertex = -1
                strRC = ""
                strLastRC = ""
                ' A line with no points is passed back to the cursor unchanged.
                If Not pLinePoints Is Nothing AndAlso pLinePoints.PointCount > 0 Then
                    pNewLine = New PolylineClass
                    pNewPoints = CType(pNewLine, IPointCollection)
                    ' remainPoints and pNewPoints grow and shrink together at every step, so
                    ' remainPoints(i) is the cell key of pNewPoints(i). Loop removal depends on
                    ' this index match.
                    remainPoints = New List(Of String)

                    'first vertex inside the raster
                    Do While strRC = "" AndAlso iFirstVertex < pLinePoints.PointCount - 1
                        iFirstVertex += 1
                        pStartVertex = pLinePoints.Point(iFirstVertex)
                        strRC = RasterHelper.GetPointIJForCreateDL(dMapExtentXMIN, dMapExtentYMAX, pStartVertex, dMeanCellSize, iCol, iRow, exMessage)
                    Loop
                    ' The scan above stops at the first vertex with a non-empty cell key, which is
                    ' snapped to its cell centre and becomes the new line's first vertex. If no
                    ' vertex has a key, the new line stays empty and still replaces the shape.
                    If strRC <> "" Then
                        remainPoints.Add(strRC)
                        pPrevPoint = pStartVertex
                        pCellCenterPoint = New PointClass
                        pCellCenterPoint.PutCoords(pStartVertex.X, pStartVertex.Y)
                        pCellCenterPoint = RasterHelper.SnapToCellCenterWithXYMin(pCellCenterPoint, dMapExtentXMIN, dMapExtentYMIN, dMeanCellSize, dMeanCellSize)
                        pNewPoints.AddPoint(pCellCenterPoint)
                        pLastAddedPoint = pCellCenterPoint
                    End If

                    'last vertex inside the raster
                    lastIndex = pLinePoints.PointCount - 1
                    ' The same scan runs backwards to find the last vertex with a key. That
                    ' vertex's cell key, strLastRC, is reserved for the final vertex, so earlier
                    ' vertices in that cell are not kept.
                    iLastVertex = lastIndex + 1
                    Do While strLastRC = "" AndAlso iLastVertex > 0
                        iLastVertex -= 1
                        pPoint = pLinePoints.Point(iLastVertex)
                        strLastRC = RasterHelper.GetPointIJForCreateDL(dMapExtentXMIN, dMapExtentYMAX, pPoint, dMeanCellSize, iCol, iRow, exMessage)
                    Loop

                    ' Every vertex between the first and last keyed vertices is tested once.
                    ' cPointsProcessed counts them for the progress text and the later pass
                    ' estimate.
                    For iVertex = iFirstVertex + 1 To iLastVertex
                        cPointsProcessed += 1
                        pPoint = pLinePoints.Point(iVertex)
                        strRC = RasterHelper.GetPointIJForCreateDL(dMapExtentXMIN, dMapExtentYMAX, pPoint, dMeanCellSize, iCol, iRow, exMessage)
                        If strRC <> "" Then
                            ' A vertex is kept when its cell is not yet on the line and is not the
                            ' final vertex's cell, or when it is the final vertex itself.
                            If (Not remainPoints.Contains(strRC) AndAlso strRC <> strLastRC) OrElse iVertex = iLastVertex Then
                                pSnappedPoint = New PointClass
                                pSnappedPoint.PutCoords(pPoint.X, pPoint.Y)
                                pSnappedPoint = RasterHelper.SnapToCellCenterWithXYMin(pSnappedPoint, dMapExtentXMIN, dMapExtentYMIN, dMeanCellSize, dMeanCellSize)
                                ' Just after a loop has been cut, the next kept cell can lie far
                                ' from the point the line was cut back to. A gap of more than 1.42
                                ' cells, meaning more than one diagonal step, is filled cell by
                                ' cell.
                                If bCellRevisited Then
                                    If Math.Sqrt((pLastAddedPoint.X - pSnappedPoint.X) * (pLastAddedPoint.X - pSnappedPoint.X) + (pLastAddedPoint.Y - pSnappedPoint.Y) * (pLastAddedPoint.Y - pSnappedPoint.Y)) > 1.42 * dMeanCellSize Then
                                        'fill the gap cell by cell
                                        k = 0
                                        ' Each pass steps one cell from the last added point
                                        ' toward the target. It stops once the target is within
                                        ' 1.45 cells or after 100 steps.
                                        Do
                                            k += 1
                                            If k > 100 Then
                                                Exit Do
                                            End If
                                            pStepLine = New PolylineClass
                                            uPs = CType(pStepLine, IPointCollection)
                                            uPs.AddPoint(pLastAddedPoint)
                                            uPs.AddPoint(pSnappedPoint)
                                            FlowDir = ApConfig.GetFlowDir8(pLastAddedPoint, pSnappedPoint, dDirection, dMeanCellSize)
                                            ' D8 codes 1, 4, 16 and 64 are straight steps of one
                                            ' cell, and 2, 8, 32 and 128 are diagonal steps of
                                            ' about 1.414 cells. A 10 unit cell therefore steps 10
                                            ' or 14.142 to reach the next cell centre.
                                            Select Case FlowDir
                                                Case 1, 4, 16, 64
                                                    dStepLength = dMeanCellSize
                                                Case 2, 8, 32, 128
                                                    dStepLength = dMeanCellSize * 1.4142135623730951
                                                Case Else
                                                    dStepLength = dMeanCellSize
                                            End Select
                                            pActualPoint = New PointClass
                                            ' QueryPoint takes the point that far along the
                                            ' straight two-point line running from the last added
                                            ' point to the target.
                                            pStepLine.QueryPoint(esriSegmentExtension.esriNoExtension, dStepLength, False, pActualPoint)
                                            ' Gap cells are keyed with GetPointIJ rather than the
                                            ' helper used for original vertices, again from the
                                            ' top-left origin.
                                            strRC = RasterHelper.GetPointIJ(dMapExtentXMIN, dMapExtentYMAX, pActualPoint, dMeanCellSize, iCol, iRow, exMessage, False)
                                            i = remainPoints.IndexOf(strRC)
                                            ' A cell not yet on the line is kept and becomes the
                                            ' base for the next step.
                                            If i < 0 Then
                                                remainPoints.Add(strRC)
                                                pCenterPoint = RasterHelper.SnapToCellCenterWithXYMin(pActualPoint, dMapExtentXMIN, dMapExtentYMIN, dMeanCellSize, dMeanCellSize)
                                                pNewPoints.AddPoint(pCenterPoint)
                                                pLastAddedPoint = pCenterPoint
                                            Else
                                                'cell already used, try the cells to either side
                                                dDeltaX = pActualPoint.X - pLastAddedPoint.X
                                                dDeltaY = pActualPoint.Y - pLastAddedPoint.Y
                                                pSidePoint = New ESRI.ArcGIS.Geometry.Point With {.SpatialReference = pSpatialRefStream}
                                                ' The step vector (dx, dy) turned by 90 degrees
                                                ' gives the left neighbour (-dy, dx) and then the
                                                ' right neighbour (dy, -dx). For example, a step
                                                ' from (0, 0) to (10, 0) tries (10, 10) and then
                                                ' (10, -10).
                                                pSidePoint.PutCoords(pActualPoint.X - dDeltaY, pActualPoint.Y + dDeltaX)
                                                strRC = RasterHelper.GetPointIJ(dMapExtentXMIN, dMapExtentYMAX, pSidePoint, dMeanCellSize, iCol, iRow, exMessage, False)
                                                i = remainPoints.IndexOf(strRC)
                                                If i < 0 Then
                                                    pCenterPoint = RasterHelper.SnapToCellCenterWithXYMin(pSidePoint, dMapExtentXMIN, dMapExtentYMIN, dMeanCellSize, dMeanCellSize)
                                                    pNewPoints.AddPoint(pCenterPoint)
                                                    pLastAddedPoint = pCenterPoint
                                                    remainPoints.Add(strRC)
                                                Else
                                                    pSidePoint = New ESRI.ArcGIS.Geometry.Point With {.SpatialReference = pSpatialRefStream}
                                                    pSidePoint.PutCoords(pActualPoint.X + dDeltaY, pActualPoint.Y - dDeltaX)
                                                    strRC = RasterHelper.GetPointIJ(dMapExtentXMIN, dMapExtentYMAX, pSidePoint, dMeanCellSize, iCol, iRow, exMessage, False)
                                                    i = remainPoints.IndexOf(strRC)
                                                    If i < 0 Then
                                                        pCenterPoint = RasterHelper.SnapToCellCenterWithXYMin(pSidePoint, dMapExtentXMIN, dMapExtentYMIN, dMeanCellSize, dMeanCellSize)
                                                        pNewPoints.AddPoint(pCenterPoint)
                                                        pLastAddedPoint = pCenterPoint
                                                        remainPoints.Add(strRC)
                                                    Else
                                                        ' When both side cells are already used, a warning
                                                        ' names the line and the vertex. Nothing is added,
                                                        ' so the next step starts again from the same point
                                                        ' until the 100-step cap ends the loop.
                                                        sMsg = "Potential problem at line OID=" & CStr(pFeature.OID) & " at vertices index=" & CStr(iVertex) & " of " & CStr(lastIndex)
                                                        If Not (messages Is Nothing) Then
                                                            messages.AddWarning(sMsg)
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        Loop Until Math.Sqrt((pLastAddedPoint.X - pSnappedPoint.X) * (pLastAddedPoint.X - pSnappedPoint.X) + (pLastAddedPoint.Y - pSnappedPoint.Y) * (pLastAddedPoint.Y - pSnappedPoint.Y)) < 1.45 * dMeanCellSize
                                        ' Once the gap is bridged, the target point itself is kept
                                        ' and the revisit flag is cleared.
                                        strRC = RasterHelper.GetPointIJ(dMapExtentXMIN, dMapExtentYMAX, pSnappedPoint, dMeanCellSize, iCol, iRow, exMessage, False)
                                        pNewPoints.AddPoint(pSnappedPoint)
                                        remainPoints.Add(strRC)
                                        pLastAddedPoint = pSnappedPoint
                                        bCellRevisited = False
                                    Else
                                        strRC = RasterHelper.GetPointIJ(dMapExtentXMIN, dMapExtentYMAX, pSnappedPoint, dMeanCellSize, iCol, iRow, exMessage, False)
                                        pNewPoints.AddPoint(pSnappedPoint)
                                        remainPoints.Add(strRC)
                                        pLastAddedPoint = pSnappedPoint
                                        bCellRevisited = False
                                    End If
                                Else
                                    strRC = RasterHelper.GetPointIJ(dMapExtentXMIN, dMapExtentYMAX, pSnappedPoint, dMeanCellSize, iCol, iRow, exMessage, False)
                                    pNewPoints.AddPoint(pSnappedPoint)
                                    remainPoints.Add(strRC)
                                    pLastAddedPoint = pSnappedPoint
                                    bCellRevisited = False
                                End If
                            Else
                                'the line comes back to a cell already used: remove the loop
                                iFoundIndex = remainPoints.IndexOf(strRC)
                                ' The revisited cell's index in remainPoints is also its index in
                                ' pNewPoints. Every point after it is removed from the end
                                ' backwards, and the line continues from the revisited cell. For
                                ' example, kept cells A, B, C, D and a vertex in B remove D, then
                                ' C. A vertex in the final vertex's cell that is not yet kept
                                ' gives -1 and removes nothing.
                                If iFoundIndex >= 0 AndAlso iFoundIndex < pNewPoints.PointCount Then
                                    iLastIdx = pNewPoints.PointCount - 1
                                    iFirstRemoveIdx = iFoundIndex + 1
                                    pLastAddedPoint = pNewPoints.Point(iFoundIndex)
                                    For i = iLastIdx To iFirstRemoveIdx Step -1
                                        pRemovedPoint = pNewPoints.Point(i)
                                        numOfPointsRemoved += 1
                                        ' With debugging on, removed points are drawn on the map.
                                        ' The last removed point is green, the current vertex has
                                        ' its own colour, the first removed point uses the
                                        ' default, and the points between are blue.
                                        If iLastIdx > iFirstRemoveIdx AndAlso debugLevel <> 0 AndAlso Not ApConfigWork.pApProgMgr.pMap Is Nothing Then
                                            If i = iLastIdx Then
                                                ApConfigWork.pApProgMgr.pUtils.AddGraphicPoint(pRemovedPoint, ApConfigWork.pApProgMgr.pMap, 6, New RgbColor With {.Green = 255}, 0, "pnt", False, 0, False)
                                                ApConfigWork.pApProgMgr.pUtils.AddGraphicPoint(pPoint, ApConfigWork.pApProgMgr.pMap, 8, New RgbColor With {.Green = 220, .Red = 250}, 0, "pnt", False, 0, False)
                                            ElseIf i = iFirstRemoveIdx Then
                                                ApConfigWork.pApProgMgr.pUtils.AddGraphicPoint(pRemovedPoint, ApConfigWork.pApProgMgr.pMap, 6, Nothing, 0, "pnt", False, 0, False)
                                            Else
                                                ApConfigWork.pApProgMgr.pUtils.AddGraphicPoint(pRemovedPoint, ApConfigWork.pApProgMgr.pMap, 6, New RgbColor With {.Blue = 255}, 0, "pnt", False, 0, False)
                                            End If
                                        End If
                                        bPointsRemoved = True
                                        ' Removing from the highest index down keeps the lower
                                        ' indices of both lists valid during the loop.
                                        pNewPoints.RemovePoints(i, 1)
                                        remainPoints.RemoveAt(i)
                                    Next
                                End If
                                ' The flag makes the next kept vertex check its distance to the
                                ' point the line was cut back to.
                                bCellRevisited = True
                            End If
                        End If
                    Next

                    lCounter += 1
                    Try
                        ' Lines that lost points get the VerticesWithinCell flag, added only while
                        ' bit 1 is clear. Errors while flagging are ignored.
                        If qcValueIdx >= 0 Then
                            If bPointsRemoved Then
                                If "" & pFeature.Value(qcValueIdx) = "" Then
                                    pFeature.Value(qcValueIdx) = ApConfig.RiverQC.VerticesWithinCell
                                ElseIf (CInt(pFeature.Value(qcValueIdx)) And 1) <> 1 Then
                                    pFeature.Value(qcValueIdx) = pFeature.Value(qcValueIdx) + ApConfig.RiverQC.VerticesWithinCell
                                End If
                            End If
                        End If
                    Catch ex As Exception
                    End Try

                    ' The snapped, loop-free line replaces the feature's shape through the update
                    ' cursor.
                    pFeature.Shape = pNewLine
                    pFeatCursor.UpdateFeature(pFeature)

                    'register the end points of the line
                    pPoint = New ESRI.ArcGIS.Geometry.Point With {.SpatialReference = pSpatialRefStream}
                    ' Both end points are registered under an "X,Y" key built with CStr. Lines
                    ' whose ends were snapped to the same coordinates share a key, and a line is
                    ' listed once per key.
                    pNewLine.QueryFromPoint(pPoint)
                    strRC = CStr(pPoint.X) & "," & CStr(pPoint.Y)
                    k = pFeature.OID
                    If Not dictIDonPoint.ContainsKey(strRC) Then
                        oidList = New List(Of Integer)
                        oidList.Add(k)
                        dictIDonPoint.Add(strRC, oidList)
                    Else
                        oidList = dictIDonPoint(strRC)
                        If Not oidList.Contains(k) Then
                            oidList.Add(k)
                        End If
                    End If

                    pPoint = New ESRI.ArcGIS.Geometry.Point With {.SpatialReference = pSpatialRefStream}
                    pNewLine.QueryToPoint(pPoint)
                    strRC = CStr(pPoint.X) & "," & CStr(pPoint.Y)
                    If Not dictIDonPoint.ContainsKey(strRC) Then
                        oidList = New List(Of Integer)
                        oidList.Add(k)
                        dictIDonPoint.Add(strRC, oidList)
                    Else
                        oidList = dictIDonPoint(strRC)
                        If Not oidList.Contains(k) Then
                            oidList.Add(k)
                        End If
                    End If

                    If Not pNewPoints Is Nothing Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(pNewPoints)
                        pNewPoints = Nothing
                    End If
                End If
                ' Lines with no points also pass through this update before the cursor moves on.
                pFeatCursor.UpdateFeature(pFeature)
                pFeature = pFeatCursor.NextFeature()
            Loop

            If Not (messages Is Nothing) Then
                sMsg = "Snapping vertices and removing points in same cell completed. dt= " & ApFramework.ApConfigBasic.GetDSMsg(stime, -1, 10000000, "0.00", "s")
                messages.AddMessage(sMsg)
                stime = DateTime.Now.Ticks
            End If

            ' The snapping edit session is closed here, and the confluence stage opens a new one.
            gpUtilites2.CleanupEditSession(False)
            If Not pStartVertex Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pStartVertex)
                pStartVertex = Nothing
            End If
            If Not pCellCenterPoint Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCellCenterPoint)
                pCellCenterPoint = Nothing
            End If
            If Not pDLCurve Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pDLCurve)
                pDLCurve = Nothing
            End If
            ' iPointsBeforeCleanup, the number of vertices tested during snapping, is used later
            ' to estimate the number of rasterization passes.
            iPointsBeforeCleanup = cPointsProcessed
            If Not pFeatCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCursor)
                pFeatCursor = Nothing
            End If

            '********************************************************************************
            'Process vertices shared by several lines (confluences)
            '********************************************************************************
            k = dictIDonPoint.Count
            gpUtilites2.SetupEditSession(pFeatureClassDL)
            sMsg = "Snapping vertices and removing points in same cell. " & CStr(lCounter) & " of " & CStr(cnt) & " line processed. Points Processed:Removed=" & CStr(cPointsProcessed) & ":" & CStr(numOfPointsRemoved) & " TotalVertices=" & CStr(remainPoints.Count)

            ' Dir8Op, built from the cell size, supplies D8Points, the coordinate offsets that
            ' move a crossing vertex to another neighbour of its previous vertex.
            d8OP = New Dir8Op(dMeanCellSize)
            iSingleCount = 0
            iMultipleCount = 0
            iXPointCount = 0
            iKeyCount = dictIDonPoint.Count
            lastIndex = 0
            If Not pStepProg Is Nothing Then
                If iKeyCount > 100 Then
                    progfrequency = CInt(iKeyCount / 100)
                Else
                    progfrequency = 1
                End If
                pStepProg.MinRange = 0
                pStepProg.MaxRange = 100
                pStepProg.StepValue = 1
                pStepProg.Message = "Processing overlapping vertices between lines"
                pStepProg.Position = 0
                pStepProg.Show()
            End If

            lCounter = 0
            ' 1.5 cells is the limit for two vertices counting as neighbours. A diagonal neighbour
            ' is 1.414 cells away, while a cell two steps away is at least 2 cells away.
            dNeighborDistance = 1.5 * dMeanCellSize
            ' Each end-point key shared by two or more lines is a confluence where lines may
            ' overlap or cross. Keys with a single line are only counted.
            For Each strRC In dictIDonPoint.Keys
                Try
                    If lCounter Mod progfrequency = 0 AndAlso Not trackcancel Is Nothing Then
                        If Not trackcancel.Continue() Then
                            exMessage = "Operation cancelled by the user!"
                            CreateDrainageLineStructures = False
                            Exit Function
                        End If
                        If Not pStepProg Is Nothing Then
                            sMsg = "Processing overlapping vertices between lines " & CStr(lCounter) & " of " & CStr(iKeyCount) & " confluences processed. Single/Multiple/XPoints/XLinesNeedChk=" & CStr(iSingleCount) & "/" & CStr(iMultipleCount) & "/" & CStr(iXPointCount) & "/" & CStr(linesToCheck.Count)
                            pStepProg.Message = sMsg
                        End If
                    End If
                    lCounter += 1
                    oidList = dictIDonPoint(strRC)
                    ' Only shared keys are examined. iMultipleCount and iSingleCount feed the
                    ' progress text.
                    If oidList.Count > 1 Then
                        iMultipleCount += 1
                        dictIDonLine = New Dictionary(Of Integer, IPolyline)
                        'copy of each line without the shared end point
                        For Each iOID In oidList
                            piFeature4 = pFeatureClassDL.GetFeature(iOID)
                            pOtherLine = CType(piFeature4.ShapeCopy, IPolyline)
                            uPs = CType(pOtherLine, IPointCollection)
                            pNewLine = CType(piFeature4.ShapeCopy, IPolyline)
                            pNewPoints = CType(pNewLine, IPointCollection)
                            If uPs.PointCount > 2 Then
                                pPoint = pNewPoints.Point(pNewPoints.PointCount - 1)
                                pNewPoints.RemovePoints(pNewPoints.PointCount - 1, 1)
                                strRC = CStr(pPoint.X) & "," & CStr(pPoint.Y)
                                k = 0
                                Do
                                    k += 1
                                    If k > 20 Then
                                        Exit Do
                                    End If
                                    Try
                                        pActualPoint = pNewPoints.Point(pNewPoints.PointCount - 1)
                                        s = CStr(pActualPoint.X) & "," & CStr(pActualPoint.Y)
                                        If s = strRC Then
                                            pNewPoints.RemovePoints(pNewPoints.PointCount - 1, 1)
                                        Else
                                            Exit Do
                                        End If
                                    Catch ex As Exception
                                    End Try
                                Loop
                                ' Short lines keep their first vertex, so a very short line is not
                                ' reduced to almost nothing.
                                If pNewLine.Length > dTestLength Then
                                    pNewPoints.RemovePoints(0, 1)
                                End If
                            End If
                            If Not dictIDonLine.ContainsKey(iOID) Then
                                dictIDonLine.Add(iOID, pNewLine)
                            End If
                        Next

                        iLine = 0
                        ' Every pair is compared once. With lines a, b and c, the pairs are a-b,
                        ' a-c and b-c.
                        For iLine = 0 To oidList.Count - 2
                            iOID = oidList(iLine)
                            piFeature4 = pFeatureClassDL.GetFeature(iOID)
                            ' Shape rather than ShapeCopy is used here, so a vertex removed or
                            ' moved below is stored straight into this feature.
                            pSrcLineSeg = CType(piFeature4.Shape, IPolyline)
                            pNewLine = dictIDonLine(iOID)
                            pTopoOp = CType(pNewLine, ITopologicalOperator)
                            For k = iLine + 1 To oidList.Count - 1
                                jOID = oidList(k)
                                pOtherFeature = pFeatureClassDL.GetFeature(jOID)
                                pTrgLineSeg = CType(pOtherFeature.ShapeCopy, IPolyline)
                                pOtherLine = dictIDonLine(jOID)
                                Try
                                    ' Crossings are found between the trimmed working copies. Each
                                    ' crossing is then located on the full geometry: the first
                                    ' remedy drops the crossing vertex, and the second moves it to
                                    ' another cell.
                                    pIntersectPoints = PolylineIntersects(pNewLine, pOtherLine)
                                    If Not pIntersectPoints Is Nothing AndAlso pIntersectPoints.PointCount > 0 Then
                                        iXPointCount += pIntersectPoints.PointCount
                                        For kPointID = 0 To pIntersectPoints.PointCount - 1
                                            pActualPoint = pIntersectPoints.Point(kPointID)
                                            bResolved = False
                                            uPs = CType(pSrcLineSeg, IPointCollection)
                                            ' GetPointIndex finds the crossing among the line's
                                            ' vertices. Only an interior index, neither first nor
                                            ' last, allows either remedy on this line.
                                            iPointIndex = ApConfig.GetPointIndex(uPs, pActualPoint, False)
                                            bResolved = False
                                            'remove the crossing vertex if its neighbours are close
                                            If iPointIndex > 0 AndAlso iPointIndex < uPs.PointCount - 1 Then
                                                pPrevPoint = uPs.Point(iPointIndex - 1)
                                                pNextPoint = uPs.Point(iPointIndex + 1)
                                                If Math.Sqrt((pNextPoint.X - pPrevPoint.X) * (pNextPoint.X - pPrevPoint.X) + (pNextPoint.Y - pPrevPoint.Y) * (pNextPoint.Y - pPrevPoint.Y)) < dNeighborDistance Then
                                                    uPs.RemovePoints(iPointIndex, 1)
                                                    piFeature4.Shape = pSrcLineSeg
                                                    piFeature4.Store()
                                                    bResolved = True
                                                End If
                                            End If
                                            ' The same removal test is applied to the other line
                                            ' of the pair.
                                            If Not bResolved Then
                                                pTrgPoints = CType(pTrgLineSeg, IPointCollection)
                                                jPointIndex = ApConfig.GetPointIndex(pTrgPoints, pActualPoint, False)
                                                bResolved = False
                                                If jPointIndex > 0 AndAlso jPointIndex < pTrgPoints.PointCount - 1 Then
                                                    pPrevPoint = pTrgPoints.Point(jPointIndex - 1)
                                                    pNextPoint = pTrgPoints.Point(jPointIndex + 1)
                                                    If Math.Sqrt((pNextPoint.X - pPrevPoint.X) * (pNextPoint.X - pPrevPoint.X) + (pNextPoint.Y - pPrevPoint.Y) * (pNextPoint.Y - pPrevPoint.Y)) < dNeighborDistance Then
                                                        pTrgPoints.RemovePoints(jPointIndex, 1)
                                                        pOtherFeature.Shape = pTrgLineSeg
                                                        pOtherFeature.Store()
                                                        bResolved = True
                                                    End If
                                                End If
                                            End If
                                            'move the crossing vertex to an adjacent cell
                                            If Not bResolved Then
                                                ' The vertex is moved instead. Starting from the
                                                ' previous vertex, the two D8 directions that
                                                ' GetAdjDir gives for the current step are tried in
                                                ' turn.
                                                If iPointIndex > 0 AndAlso iPointIndex < uPs.PointCount - 1 Then
                                                    pPrevPoint = uPs.Point(iPointIndex - 1)
                                                    pNextPoint = uPs.Point(iPointIndex + 1)
                                                    pPoint = uPs.Point(iPointIndex)
                                                    FlowDir = ApConfig.GetFlowDir8(pPrevPoint, pPoint, dDirection, dMeanCellSize)
                                                    ' GetAdjDir fills iAdjDir1 and iAdjDir2, which index
                                                    ' D8Points to give the two candidate offsets.
                                                    Dir8Op.GetAdjDir(FlowDir, iAdjDir1, iAdjDir2)
                                                    pActualPoint = New ESRI.ArcGIS.Geometry.Point With {.SpatialReference = pSpatialRefStream}
                                                    pActualPoint.PutCoords(pPrevPoint.X + d8OP.D8Points(iAdjDir1).x, pPrevPoint.Y + d8OP.D8Points(iAdjDir1).y)
                                                    pStepLine = New PolylineClass
                                                    pNewPoints = CType(pStepLine, IPointCollection)
                                                    pNewPoints.AddPoint(pPrevPoint)
                                                    pNewPoints.AddPoint(pActualPoint)
                                                    pRelOp2 = CType(pOtherLine, IRelationalOperator2)
                                                    ' A candidate is accepted only if the step to it
                                                    ' stays clear of the other line's working copy, it
                                                    ' is not already a vertex of this line, and it lies
                                                    ' within 1.5 cells of the next vertex, so the line
                                                    ' stays connected cell to cell.
                                                    If pRelOp2.Disjoint(pStepLine) Then
                                                        i = ApConfig.GetPointIndex(uPs, pActualPoint, False)
                                                        If i < 0 AndAlso Math.Sqrt((pActualPoint.X - pNextPoint.X) * (pActualPoint.X - pNextPoint.X) + (pActualPoint.Y - pNextPoint.Y) * (pActualPoint.Y - pNextPoint.Y)) < dNeighborDistance Then
                                                            bResolved = True
                                                        End If
                                                    End If
                                                    If Not bResolved Then
                                                        pActualPoint = New ESRI.ArcGIS.Geometry.Point With {.SpatialReference = pSpatialRefStream}
                                                        pActualPoint.PutCoords(pPrevPoint.X + d8OP.D8Points(iAdjDir2).x, pPrevPoint.Y + d8OP.D8Points(iAdjDir2).y)
                                                        pStepLine = New PolylineClass
                                                        pNewPoints = CType(pStepLine, IPointCollection)
                                                        pNewPoints.AddPoint(pPrevPoint)
                                                        pNewPoints.AddPoint(pActualPoint)
                                                        If pRelOp2.Disjoint(pStepLine) Then
                                                            i = ApConfig.GetPointIndex(uPs, pActualPoint, False)
                                                            If i < 0 AndAlso Math.Sqrt((pActualPoint.X - pNextPoint.X) * (pActualPoint.X - pNextPoint.X) + (pActualPoint.Y - pNextPoint.Y) * (pActualPoint.Y - pNextPoint.Y)) < dNeighborDistance Then
                                                                bResolved = True
                                                            End If
                                                        End If
                                                    End If
                                                    ' The accepted position replaces the crossing
                                                    ' vertex, and the feature is stored at once.
                                                    If bResolved Then
                                                        uPs.ReplacePoints(iPointIndex, 1, 1, pActualPoint)
                                                        piFeature4.Shape = pSrcLineSeg
                                                        piFeature4.Store()
                                                    End If
                                                End If
                                                ' The same move is tried on the other line when the
                                                ' first line could not be moved.
                                                If Not bResolved AndAlso jPointIndex > 0 AndAlso jPointIndex < pTrgPoints.PointCount - 1 Then
                                                    pPrevPoint = pTrgPoints.Point(jPointIndex - 1)
                                                    pNextPoint = pTrgPoints.Point(jPointIndex + 1)
                                                    pPoint = pTrgPoints.Point(jPointIndex)
                                                    FlowDir = ApConfig.GetFlowDir8(pPrevPoint, pPoint, dDirection, dMeanCellSize)
                                                    Dir8Op.GetAdjDir(FlowDir, iAdjDir1, iAdjDir2)
                                                    pActualPoint = New ESRI.ArcGIS.Geometry.Point With {.SpatialReference = pSpatialRefStream}
                                                    pActualPoint.PutCoords(pPrevPoint.X + d8OP.D8Points(iAdjDir1).x, pPrevPoint.Y + d8OP.D8Points(iAdjDir1).y)
                                                    pStepLine = New PolylineClass
                                                    pNewPoints = CType(pStepLine, IPointCollection)
                                                    pNewPoints.AddPoint(pPrevPoint)
                                                    pNewPoints.AddPoint(pActualPoint)
                                                    ' For the other line, the first line's working copy
                                                    ' is the geometry its new step must stay clear of.
                                                    pRelOp2 = CType(pNewLine, IRelationalOperator2)
                                                    If debugLevel <> 0 AndAlso Not ApConfigWork.pApProgMgr.pMap Is Nothing Then
                                                        ApConfigWork.pApProgMgr.pUtils.AddGraphicLine(CType(pSrcLineSeg, ICurve), ApConfigWork.pApProgMgr.pMap, 2, Nothing, 0, "line", False, 0, False)
                                                    End If
                                                    If pRelOp2.Disjoint(pStepLine) Then
                                                        i = ApConfig.GetPointIndex(pTrgPoints, pActualPoint, False)
                                                        If i < 0 AndAlso Math.Sqrt((pActualPoint.X - pNextPoint.X) * (pActualPoint.X - pNextPoint.X) + (pActualPoint.Y - pNextPoint.Y) * (pActualPoint.Y - pNextPoint.Y)) < dNeighborDistance Then
                                                            bResolved = True
                                                        End If
                                                    End If
                                                    If Not bResolved Then
                                                        pActualPoint = New ESRI.ArcGIS.Geometry.Point With {.SpatialReference = pSpatialRefStream}
                                                        pActualPoint.PutCoords(pPrevPoint.X + d8OP.D8Points(iAdjDir2).x, pPrevPoint.Y + d8OP.D8Points(iAdjDir2).y)
                                                        pStepLine = New PolylineClass
                                                        pNewPoints = CType(pStepLine, IPointCollection)
                                                        pNewPoints.AddPoint(pPrevPoint)
                                                        pNewPoints.AddPoint(pActualPoint)
                                                        If pRelOp2.Disjoint(pStepLine) Then
                                                            i = ApConfig.GetPointIndex(pTrgPoints, pActualPoint, False)
                                                            If i < 0 AndAlso Math.Sqrt((pActualPoint.X - pNextPoint.X) * (pActualPoint.X - pNextPoint.X) + (pActualPoint.Y - pNextPoint.Y) * (pActualPoint.Y - pNextPoint.Y)) < dNeighborDistance Then
                                                                bResolved = True
                                                            End If
                                                        End If
                                                    End If
                                                    If bResolved Then
                                                        pTrgPoints.ReplacePoints(jPointIndex, 1, 1, pActualPoint)
                                                        pOtherFeature.Shape = pTrgLineSeg
                                                        pOtherFeature.Store()
                                                    End If
                                                End If
                                            End If
                                            ' A crossing that no remedy removes marks both lines
                                            ' for the warning issued after this stage.
                                            If Not bResolved Then
                                                If Not linesToCheck.Contains(iOID) Then
                                                    linesToCheck.Add(iOID)
                                                End If
                                                If Not linesToCheck.Contains(jOID) Then
                                                    linesToCheck.Add(jOID)
                                                End If
                                            End If
                                        Next
                                        ' Any pair with crossings flags both lines with
                                        ' LinesParallelOrX. The value is added only when its bits
                                        ' are not already set, or set directly on a Null field.
                                        If qcValueIdx >= 0 Then
                                            Try
                                                If qcValueIdx >= 0 Then
                                                    If "" & piFeature4.Value(qcValueIdx) = "" Then
                                                        piFeature4.Value(qcValueIdx) = ApConfig.RiverQC.LinesParallelOrX
                                                    ElseIf (piFeature4.Value(qcValueIdx) And ApConfig.RiverQC.LinesParallelOrX) <> ApConfig.RiverQC.LinesParallelOrX Then
                                                        piFeature4.Value(qcValueIdx) = piFeature4.Value(qcValueIdx) + ApConfig.RiverQC.LinesParallelOrX
                                                    End If
                                                    piFeature4.Store()
                                                    If "" & pOtherFeature.Value(qcValueIdx) = "" Then
                                                        pOtherFeature.Value(qcValueIdx) = ApConfig.RiverQC.LinesParallelOrX
                                                    ElseIf (pOtherFeature.Value(qcValueIdx) And ApConfig.RiverQC.LinesParallelOrX) <> ApConfig.RiverQC.LinesParallelOrX Then
                                                        pOtherFeature.Value(qcValueIdx) = pOtherFeature.Value(qcValueIdx) + ApConfig.RiverQC.LinesParallelOrX
                                                    End If
                                                    pOtherFeature.Store()
                                                End If
                                            Catch ex As Exception
                                            End Try
                                        End If
                                    End If
                                Catch ex As Exception
                                    ' An error for one pair is reported as a warning and the next
                                    ' pair is tried. An error for a whole key is handled the same
                                    ' way one level up.
                                    If Not (messages Is Nothing) Then
                                        messages.AddWarning("-89017: " & ex.ToString)
                                    End If
                                End Try
                            Next
                        Next
                    Else
                        iSingleCount += 1
                    End If
                Catch ex As Exception
                    If Not (messages Is Nothing) Then
                        messages.AddWarning("-89027: " & ex.ToString)
                    End If
                End Try
            Next

            s = ""
            If Not (messages Is Nothing) Then
                sMsg = "Processing overlapping vertices between lines, completed. dt= " & ApFramework.ApConfigBasic.GetDSMsg(stime, -1, 10000000, "0.00", "s")
                messages.AddMessage(sMsg)
                stime = DateTime.Now.Ticks
            End If
            ' The warning ends in text such as "OBJECTID=12,40" when two lines could not be
            ' untangled.
            If linesToCheck.Count > 0 Then
                For Each iOID In linesToCheck
                    If s = "" Then
                        s = CStr(iOID)
                    Else
                        s &= "," & CStr(iOID)
                    End If
                Next
                s = "Check these lines for potential problems. FeatureClassName=" & pFeatureClassDL.AliasName & " OBJECTID=" & s
                If Not (messages Is Nothing) Then
                    messages.AddWarning(s)
                End If
            End If

            If Not pStepProg Is Nothing Then
                pStepProg.Hide()
            End If
            ' A cancel requested during the confluence stage ends the run here with False.
            If Not trackcancel Is Nothing AndAlso Not trackcancel.Continue() Then
                CreateDrainageLineStructures = False
                Exit Function
            End If
            If Not pFeatCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCursor)
                pFeatCursor = Nothing
            End If

            ' An optional right-angle cleanup with a 1.5-cell tolerance runs first. Removal of
            ' zero-length lines follows, using a 1.0E-12 tolerance and the flow split table.
            If bCleanRighAngle Then
                CleanUpRightAngle(pFeatureClassDL, 1.5 * dMeanCellSize, trackcancel, messages, exMessage, cnt)
            End If
            RemoveZeroLengthLines(pFeatureClassDL, 1.0E-12, pFlowSplitTable, trackcancel, messages, debugLevel)

            ' SnapRaster and Extent are saved before being changed so the Finally block can
            ' restore them.
            sSnapRasterEnv = CStr(pGeoProcessor.GetEnvironmentValue("SnapRaster"))
            sEnvParameter = CStr(pGeoProcessor.GetEnvironmentValue("Extent"))
            sEnvParameter2 = CStr(DEMGrid.Extent.XMin) & " " & CStr(DEMGrid.Extent.YMin) & " " & CStr(DEMGrid.Extent.XMax) & " " & CStr(DEMGrid.Extent.YMax)

            ' Snapping to the raw DEM keeps the cells of every grid made below aligned with the
            ' DEM cells.
            pGeoProcessor.SetEnvironmentValue("SnapRaster", pRawDEMLayer.FullDataPathFC)

            If Not (messages Is Nothing) Then
                messages.AddMessage("Adjusting flow direction under edit points. dt=" & ApFramework.ApConfigBasic.GetDSMsg(stime, -1, 10000000, "0.00", "s"))
            End If

            sTemp = "HydroRiverPoints"

            '*** Set the Output point Feature Class's Spatial Refrence to That of the DEM
            If pDEMSR Is Nothing Then
                pDEMSR = pSpatialRefStream
            End If
            ' The point class takes the DEM's spatial reference, or the stream's when the DEM has
            ' none, so the grids made from it match the DEM.
            pFeatureClassHydroPoints = GDBHelper.CreateFeatureClassGP(tempWorkspace.PathName, sTemp, esriGeometryType.esriGeometryPoint, exMessage, "", "DISABLED", "DISABLED", pDEMSR, False)

            '*** Add a LinkID and FlowDir field to the HydroPoint Data Set
            GDBHelper.AddFieldToObjectClass(tempWorkspace.PathName & "\" & sTemp, "LINKID", "LONG", exMessage, False)
            ' LINKID carries the line's HydroID and FLOWDIR the D8 direction from each vertex to
            ' the next. The two grids are made from these two fields.
            GDBHelper.AddFieldToObjectClass(tempWorkspace.PathName & "\" & sTemp, "FLOWDIR", "LONG", exMessage, False)

            ' The drainage line session is closed, and from here on only the point class is
            ' edited.
            If Not gpUtilites2 Is Nothing Then
                gpUtilites2.CleanupEditSession(False)
            End If

            '*****************************************************************
            'Create HydroPoints
            '*****************************************************************
            gpUtilites2.SetupEditSession(pFeatureClassHydroPoints)
            ' A buffered insert cursor: points reach the class only on Flush. Flush happens at
            ' each progress interval and before every rasterization pass.
            pInsertCursor = pFeatureClassHydroPoints.Insert(True)
            fBuffer = pFeatureClassHydroPoints.CreateFeatureBuffer
            iLinkIDIdx = pFeatureClassHydroPoints.FindField("LINKID")
            iFlowDirIdx = pFeatureClassHydroPoints.FindField("FLOWDIR")

            If Not pStepProg Is Nothing Then
                If cnt > 100 Then
                    progfrequency = CInt(cnt / 100)
                Else
                    progfrequency = 1
                End If
                pStepProg.MinRange = 0
                pStepProg.MaxRange = 100
                pStepProg.StepValue = 1
                pStepProg.Message = "Generating river line vertices"
                pStepProg.Position = 0
                pStepProg.Show()
            End If

            iHydroIDIdx = pFeatureClassDL.FindField("HYDROID")
            ' NEXTDOWNID is read per line to find outlets (negative values) and lines that flow
            ' into a removed structure line.
            iNextDownIDIdx = pFeatureClassDL.FindField("NEXTDOWNID")
            lCounter = 0
            iTotalPoints = 0
            iPointsAdded = 0
            iPointsAdded = 0
            j = 0

            ' The extent is refreshed after editing, so the tile count reflects the snapped lines.
            CType(pFeatureClassDL, IFeatureClassManage).UpdateExtent()
            pDLExtent = CType(pFeatureClassDL, IGeoDataset).Extent
            ' Rows and columns of the line extent, in cells. With a 10 unit cell, an extent 120000
            ' wide and 30000 high gives 12001 columns and 3001 rows.
            nRows = CInt(Int(Math.Abs((pDLExtent.YMax - pDLExtent.YMin) / dMeanCellSize) + 1))
            nCols = CInt(Int(Math.Abs((pDLExtent.XMax - pDLExtent.XMin) / dMeanCellSize) + 1))
            ' Tiles are 5000 cells on a side. The example above gives Int(12001/5000)+1 = 3 tile
            ' columns and Int(3001/5000)+1 = 1 tile row.
            iFishnetCellSize = 5000
            nFishnetRows = CInt(Int(nRows / iFishnetCellSize) + 1)
            nFishnetCols = CInt(Int(nCols / iFishnetCellSize) + 1)
            If Not (messages Is Nothing) Then
                messages.AddMessage("drainage line extent: rows = " & CStr(nRows) & " columns = " & CStr(nCols))
                messages.AddMessage("fishnet rows = " & CStr(nFishnetRows) & " fishnet columns = " & CStr(nFishnetCols))
            End If

            bUseFishnet = False
            ' More than one tile in either direction switches to tile-by-tile processing, with one
            ' rasterization pass per tile that holds points.
            If nFishnetRows > 1 Or nFishnetCols > 1 Then
                'large extent: process the lines tile by tile
                bUseFishnet = True
                ' CreateFishnet receives the output path and an origin at the extent's lower left.
                ' A y-axis point 10 units straight above the origin keeps the tiles unrotated.
                ' Zero cell width and height let the row and column counts set the tile size. The
                ' opposite corner, no label points, no template and polygon tiles follow.
                copyparam = New VarArray
                copyparam.Add(tempWorkspace.PathName & "\fishnet")
                copyparam.Add(CStr(pDLExtent.XMin) & " " & CStr(pDLExtent.YMin))
                copyparam.Add(CStr(pDLExtent.XMin) & " " & CStr(pDLExtent.YMin + 10))
                copyparam.Add("0")
                copyparam.Add("0")
                copyparam.Add(nFishnetRows)
                copyparam.Add(nFishnetCols)
                copyparam.Add(CStr(pDLExtent.XMax) & " " & CStr(pDLExtent.YMax))
                copyparam.Add("NO_LABELS")
                copyparam.Add("#")
                copyparam.Add("POLYGON")
                pGeoProcessor.Execute("CreateFishnet", copyparam, trackcancel)

                Dim pFishnetCursor As IFeatureCursor
                Dim pFishnetCell As IFeature
                Dim pCellGeometry As IGeometry
                Dim pCellFilter As ISpatialFilter
                Dim lCellStart As Long = DateTime.Now.Ticks
                ' The fishnet is read tile by tile, and only tiles that intersect some drainage
                ' line are processed.
                pFishnetCursor = gpUtilites2.OpenFeatureClassFromString(tempWorkspace.PathName & "\fishnet").Search(Nothing, False)
                pFishnetCell = pFishnetCursor.NextFeature()
                Do While Not pFishnetCell Is Nothing
                    lCellStart = DateTime.Now.Ticks
                    pCellGeometry = pFishnetCell.ShapeCopy
                    pCellFilter = New SpatialFilterClass
                    pCellFilter.Geometry = pCellGeometry
                    pCellFilter.GeometryField = pFeatureClassDL.ShapeFieldName
                    pCellFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                    ' A line that crosses several tiles is picked up by each of them, so its
                    ' points are written and rasterized once per tile it touches.
                    If pFeatureClassDL.FeatureCount(pCellFilter) > 0 Then
                        pFeatCursor = pFeatureClassDL.Search(pCellFilter, False)
                        pFeature = pFeatCursor.NextFeature()
                        Do While Not pFeature Is Nothing
                            Try
                                iLineHydroID = CInt(pFeature.Value(iHydroIDIdx))
                                iNextDownID = CInt(pFeature.Value(iNextDownIDIdx))
                                pSrcLineSeg = CType(pFeature.Shape, IPolyline)
                                uPs = CType(pSrcLineSeg, IPointCollection)
                                ' Lines with fewer than two points produce no points.
                                If Not pSrcLineSeg Is Nothing AndAlso uPs.PointCount > 1 Then
                                    pPoint = uPs.Point(uPs.PointCount - 1)
                                    ' The last vertex's key lets interior vertices lying on the
                                    ' same spot as the end be skipped.
                                    strRC = CStr(pPoint.X) & "," & CStr(pPoint.Y)
                                    lastIndex = uPs.PointCount - 2
                                    ' Lines listed downstream of a flow split start at their
                                    ' second vertex, so their first cell gets no point from them.
                                    If Not pFlowSplitMgr Is Nothing AndAlso Not pFlowSplitMgr.AllDownStreamLineIDs Is Nothing AndAlso pFlowSplitMgr.AllDownStreamLineIDs.Contains(iLineHydroID) Then
                                        iStartVertex = 1
                                    Else
                                        iStartVertex = 0
                                    End If
                                    ' One point is written per vertex except the last. Vertices at
                                    ' the same coordinates as the last vertex or the next one are
                                    ' skipped, so every point has a real step to take a D8
                                    ' direction from.
                                    For i = iStartVertex To lastIndex
                                        pPoint = uPs.Point(i)
                                        s = CStr(pPoint.X) & "," & CStr(pPoint.Y)
                                        If strRC <> s Then
                                            pNextPoint = uPs.Point(i + 1)
                                            strNext = CStr(pNextPoint.X) & "," & CStr(pNextPoint.Y)
                                            If s <> strNext Then
                                                FlowDir = ApConfig.GetFlowDir8(pPoint, pNextPoint, dDirection, dMeanCellSize)
                                                fBuffer.Value(iFlowDirIdx) = FlowDir
                                                fBuffer.Value(iLinkIDIdx) = iLineHydroID
                                                fBuffer.Shape = pPoint
                                                pInsertCursor.InsertFeature(fBuffer)
                                                iPointsAdded += 1
                                            End If
                                        End If
                                    Next
                                    ' The final vertex gets a point only at an outlet or above a
                                    ' removed structure line. It is marked with C_LastCellFdir, so
                                    ' it enters the link grid but is left out of the flow
                                    ' direction grid.
                                    If iNextDownID < 0 OrElse lStructHydroIDs.Contains(iNextDownID) Then
                                        pPoint = uPs.Point(uPs.PointCount - 1)
                                        fBuffer.Value(iLinkIDIdx) = iLineHydroID
                                        fBuffer.Value(iFlowDirIdx) = C_LastCellFdir
                                        fBuffer.Shape = pPoint
                                        pInsertCursor.InsertFeature(fBuffer)
                                        iPointsAdded += 1
                                    End If
                                    lCounter += 1
                                    ' Every progfrequency lines, the buffered points are flushed
                                    ' and cancellation is checked.
                                    If lCounter Mod progfrequency = 0 Then
                                        pInsertCursor.Flush()
                                        If Not trackcancel Is Nothing Then
                                            If Not trackcancel.Continue() Then
                                                exMessage = "Operation cancelled by the user!"
                                                CreateDrainageLineStructures = False
                                                Exit Function
                                            End If
                                            If Not pStepProg Is Nothing Then
                                                sMsg = "Generating river line vertices " & CStr(lCounter) & " of " & CStr(cnt) & " line processed. " & CStr(iPointsAdded) & " points added."
                                                pStepProg.Message = sMsg
                                            End If
                                        End If
                                    End If
                                End If
                            Catch ex As Exception
                                ' An error on one line is reported, and the next line is read.
                                If Not (messages Is Nothing) Then
                                    messages.AddMessage(ex.Message)
                                End If
                            End Try
                            pFeature = pFeatCursor.NextFeature()
                        Loop
                        If Not pFeatCursor Is Nothing Then
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCursor)
                            pFeatCursor = Nothing
                        End If
                        ' Each tile that produced points is rasterized at once. The first tile's
                        ' grids are written to the final link and flow direction layers, and later
                        ' tiles go to numbered grids in the temporary workspace that are mosaicked
                        ' in afterwards.
                        If iPointsAdded > 0 Then
                            If Not (messages Is Nothing) Then
                                messages.AddMessage(CStr(iPointsAdded) & " points created. Creating associated strlnk and strfdr grids. Iteration " & CStr(j + 1) & ".")
                            End If
                            pInsertCursor.Flush()
                            gpUtilites2.CleanupEditSession(False)
                            ' While lines remain to be read, the point class extent is recomputed
                            ' to set this pass's Extent.
                            If lCounter <> cnt Then
                                pPointFC = gpUtilites2.OpenFeatureClassFromString(tempWorkspace.PathName & "\" & sTemp)
                                CType(pPointFC, IFeatureClassManage).UpdateExtent()
                                pPointGeoDataset = CType(pPointFC, IGeoDataset)
                                sPointExtent = CStr(pPointGeoDataset.Extent.XMin) & " " & CStr(pPointGeoDataset.Extent.YMin) & " " & CStr(pPointGeoDataset.Extent.XMax) & " " & CStr(pPointGeoDataset.Extent.YMax)
                                If Not (messages Is Nothing) Then
                                    messages.AddMessage("Point Extent " & sPointExtent)
                                End If
                            End If
                            If Not (messages Is Nothing) Then
                                messages.AddMessage("Creating StreamLink grid from HydroPoints. dt=" & ApFramework.ApConfigBasic.GetDSMsg(stime, -1, 10000000, "0.00", "s") & ". ddt=" & ApFramework.ApConfigBasic.GetDSMsg(lCellStart, -1, 10000000, "0.00", "s"))
                            End If
                            copyparam = New VarArray
                            copyparam.Add(tempWorkspace.PathName & "\" & sTemp)
                            copyparam.Add("LINKID")
                            ' The Extent environment limits each pass's grids to the extent of the
                            ' points that pass holds.
                            pGeoProcessor.SetEnvironmentValue("Extent", sPointExtent)
                            If j = 0 Then
                                copyparam.Add(pLinkLayer.FullDataPathFC)
                            Else
                                copyparam.Add(tmpworkspace & "\" & pLinkLayer.Name & CStr(j))
                            End If
                            copyparam.Add("")
                            copyparam.Add("")
                            copyparam.Add(dMeanCellSize)
                            ' PointToRaster gets the points, the value field, the output, empty
                            ' cell assignment and priority arguments, and the DEM cell size.
                            pGeoProcessor.Execute("PointToRaster_conversion", copyparam, trackcancel)

                            If Not (messages Is Nothing) Then
                                messages.AddMessage("Creating Stream Flow Direction Grid. dt=" & ApFramework.ApConfigBasic.GetDSMsg(stime, -1, 10000000, "0.00", "s") & ". ddt=" & ApFramework.ApConfigBasic.GetDSMsg(lCellStart, -1, 10000000, "0.00", "s"))
                            End If
                            copyparam = New VarArray
                            copyparam.Add(tempWorkspace.PathName & "\" & sTemp)
                            copyparam.Add("RivFdir_V")
                            copyparam.Add("FLOWDIR<>" & CStr(C_LastCellFdir))
                            ' The flow direction grid is built from a layer that leaves out the
                            ' end points marked with C_LastCellFdir.
                            pGeoProcessor.Execute("MakeFeatureLayer_management", copyparam, trackcancel)
                            copyparam = New VarArray
                            copyparam.Add("RivFdir_V")
                            copyparam.Add("FLOWDIR")
                            If j = 0 Then
                                copyparam.Add(lyrStreamFlowDir.FullDataPathFC)
                            Else
                                copyparam.Add(tmpworkspace & "\" & lyrStreamFlowDir.Name & CStr(j))
                            End If
                            ' j counts finished tile passes. The link and flow direction grids of
                            ' the next pass share the name suffix j.
                            j += 1
                            copyparam.Add("")
                            copyparam.Add("")
                            copyparam.Add(dMeanCellSize)
                            pGeoProcessor.Execute("PointToRaster_conversion", copyparam, trackcancel)

                            strNext = CStr(IIf(pDrainageLineLayer.TargetLocation.EndsWith("\"), pDrainageLineLayer.TargetLocation, pDrainageLineLayer.TargetLocation & "\"))
                            ' With program debug bit 4, the pass's points are copied next to the
                            ' drainage lines under "xx", the point class name and the pass number.
                            If (ApFramework.ApConfigBasic.ProgDebugLevel And 4) = 4 Then
                                Try
                                    copyparam = New VarArray
                                    copyparam.Add(tempWorkspace.PathName & "\" & sTemp)
                                    copyparam.Add(strNext & "xx" & sTemp & CStr(j))
                                    pGeoProcessor.Execute("CopyFeatures_management", copyparam, trackcancel)
                                Catch ex As Exception
                                End Try
                            End If
                            iTotalPoints += iPointsAdded
                            iPointsAdded = 0
                            ' The point class is emptied after each pass so the next pass
                            ' rasterizes only its own points, and an edit session on it restarts.
                            copyparam = New VarArray
                            copyparam.Add(tempWorkspace.PathName & "\" & sTemp)
                            pGeoProcessor.Execute("TruncateTable_management", copyparam, trackcancel)
                            gpUtilites2.SetupEditSession(pFeatureClassHydroPoints)
                        End If
                    End If
                    If Not pCellFilter Is Nothing Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(pCellFilter)
                        pCellFilter = Nothing
                    End If
                    pFishnetCell = pFishnetCursor.NextFeature()
                Loop
                If Not pFishnetCursor Is Nothing Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pFishnetCursor)
                    pFishnetCursor = Nothing
                End If
            Else
                If Not (messages Is Nothing) Then
                    ' Pass estimate example: 400000 points with a 150000 threshold gives
                    ' Int(2.67)+1 = 3 passes.
                    messages.AddMessage("Points before cleanup: " & CStr(iPointsBeforeCleanup) & ", Processing Threshold " & CStr(iThreshold) & ", Maximum Potential Passes: " & CStr(Int(iPointsBeforeCleanup / iThreshold) + 1) & ".")
                End If
                ' Without tiling, all lines are read in one cursor, and a pass runs each time the
                ' buffered points exceed iThreshold.
                pFeatCursor = pFeatureClassDL.Search(Nothing, False)
                pFeature = pFeatCursor.NextFeature()
                Do While Not pFeature Is Nothing
                    Try
                        iLineHydroID = CInt(pFeature.Value(iHydroIDIdx))
                        iNextDownID = CInt(pFeature.Value(iNextDownIDIdx))
                        pSrcLineSeg = CType(pFeature.Shape, IPolyline)
                        uPs = CType(pSrcLineSeg, IPointCollection)
                        If Not pSrcLineSeg Is Nothing AndAlso uPs.PointCount > 1 Then
                            pPoint = uPs.Point(uPs.PointCount - 1)
                            strRC = CStr(pPoint.X) & "," & CStr(pPoint.Y)
                            lastIndex = uPs.PointCount - 2
                            If Not pFlowSplitMgr Is Nothing AndAlso Not pFlowSplitMgr.AllDownStreamLineIDs Is Nothing AndAlso pFlowSplitMgr.AllDownStreamLineIDs.Contains(iLineHydroID) Then
                                iStartVertex = 1
                            Else
                                iStartVertex = 0
                            End If
                            For i = iStartVertex To lastIndex
                                pPoint = uPs.Point(i)
                                s = CStr(pPoint.X) & "," & CStr(pPoint.Y)
                                If strRC <> s Then
                                    pNextPoint = uPs.Point(i + 1)
                                    strNext = CStr(pNextPoint.X) & "," & CStr(pNextPoint.Y)
                                    If s <> strNext Then
                                        FlowDir = ApConfig.GetFlowDir8(pPoint, pNextPoint, dDirection, dMeanCellSize)
                                        fBuffer.Value(iFlowDirIdx) = FlowDir
                                        fBuffer.Value(iLinkIDIdx) = iLineHydroID
                                        fBuffer.Shape = pPoint
                                        pInsertCursor.InsertFeature(fBuffer)
                                        iPointsAdded += 1
                                    End If
                                End If
                            Next
                            If iNextDownID < 0 OrElse lStructHydroIDs.Contains(iNextDownID) Then
                                pPoint = uPs.Point(uPs.PointCount - 1)
                                fBuffer.Value(iLinkIDIdx) = iLineHydroID
                                fBuffer.Value(iFlowDirIdx) = C_LastCellFdir
                                fBuffer.Shape = pPoint
                                pInsertCursor.InsertFeature(fBuffer)
                                iPointsAdded += 1
                            End If
                            lCounter += 1
                            If lCounter Mod progfrequency = 0 Then
                                pInsertCursor.Flush()
                                If Not trackcancel Is Nothing Then
                                    If Not trackcancel.Continue() Then
                                        exMessage = "Operation cancelled by the user!"
                                        CreateDrainageLineStructures = False
                                        Exit Function
                                    End If
                                    If Not pStepProg Is Nothing Then
                                        sMsg = "Generating river line vertices " & CStr(lCounter) & " of " & CStr(cnt) & " line processed. " & CStr(iPointsAdded) & " points added."
                                        pStepProg.Message = sMsg
                                    End If
                                End If
                            End If
                        End If
                    Catch ex As Exception
                        If Not (messages Is Nothing) Then
                            messages.AddMessage(ex.Message)
                        End If
                    End Try

                    ' Once the points since the last pass exceed iThreshold, they are rasterized
                    ' and the point class is emptied.
                    If iThreshold > 0 AndAlso iPointsAdded > iThreshold AndAlso Not (messages Is Nothing) Then
                        messages.AddMessage(CStr(iPointsAdded) & " points created. Creating associated strlnk and strfdr grids. Iteration " & CStr(j + 1) & ".")
                        pInsertCursor.Flush()
                        gpUtilites2.CleanupEditSession(False)
                        If lCounter <> cnt Then
                            pPointFC = gpUtilites2.OpenFeatureClassFromString(tempWorkspace.PathName & "\" & sTemp)
                            CType(pPointFC, IFeatureClassManage).UpdateExtent()
                            pPointGeoDataset = CType(pPointFC, IGeoDataset)
                            sPointExtent = CStr(pPointGeoDataset.Extent.XMin) & " " & CStr(pPointGeoDataset.Extent.YMin) & " " & CStr(pPointGeoDataset.Extent.XMax) & " " & CStr(pPointGeoDataset.Extent.YMax)
                            If Not (messages Is Nothing) Then
                                messages.AddMessage("Point Extent " & sPointExtent)
                            End If
                        End If
                        If Not (messages Is Nothing) Then
                            messages.AddMessage("Creating StreamLink grid from HydroPoints. dt=" & ApFramework.ApConfigBasic.GetDSMsg(stime, -1, 10000000, "0.00", "s"))
                        End If
                        copyparam = New VarArray
                        copyparam.Add(tempWorkspace.PathName & "\" & sTemp)
                        copyparam.Add("LINKID")
                        ' If the last line has been read, the pass writes straight to the final
                        ' grids, using the DEM extent with bUseRasterExtent or else the point
                        ' extent. Otherwise j grows first and the grids get numbered temporary
                        ' names.
                        If lCounter = cnt Then
                            If bUseRasterExtent Then
                                pGeoProcessor.SetEnvironmentValue("Extent", sEnvParameter2)
                            Else
                                pGeoProcessor.SetEnvironmentValue("Extent", sPointExtent)
                            End If
                            copyparam.Add(pLinkLayer.FullDataPathFC)
                        Else
                            j += 1
                            pGeoProcessor.SetEnvironmentValue("Extent", sPointExtent)
                            copyparam.Add(tmpworkspace & "\" & pLinkLayer.Name & CStr(j))
                        End If
                        copyparam.Add("")
                        copyparam.Add("")
                        copyparam.Add(dMeanCellSize)
                        pGeoProcessor.Execute("PointToRaster_conversion", copyparam, trackcancel)

                        If Not (messages Is Nothing) Then
                            messages.AddMessage("Creating Stream Flow Direction Grid. dt=" & ApFramework.ApConfigBasic.GetDSMsg(stime, -1, 10000000, "0.00", "s"))
                        End If
                        copyparam = New VarArray
                        copyparam.Add(tempWorkspace.PathName & "\" & sTemp)
                        copyparam.Add("RivFdir_V")
                        copyparam.Add("FLOWDIR<>" & CStr(C_LastCellFdir))
                        pGeoProcessor.Execute("MakeFeatureLayer_management", copyparam, trackcancel)
                        copyparam = New VarArray
                        copyparam.Add("RivFdir_V")
                        copyparam.Add("FLOWDIR")
                        If lCounter = cnt Then
                            copyparam.Add(lyrStreamFlowDir.FullDataPathFC)
                        Else
                            copyparam.Add(tmpworkspace & "\" & lyrStreamFlowDir.Name & CStr(j))
                        End If
                        copyparam.Add("")
                        copyparam.Add("")
                        copyparam.Add(dMeanCellSize)
                        pGeoProcessor.Execute("PointToRaster_conversion", copyparam, trackcancel)

                        strNext = CStr(IIf(pDrainageLineLayer.TargetLocation.EndsWith("\"), pDrainageLineLayer.TargetLocation, pDrainageLineLayer.TargetLocation & "\"))
                        If (ApFramework.ApConfigBasic.ProgDebugLevel And 4) = 4 Then
                            Try
                                copyparam = New VarArray
                                copyparam.Add(tempWorkspace.PathName & "\" & sTemp)
                                copyparam.Add(strNext & "xx" & sTemp & CStr(j))
                                pGeoProcessor.Execute("CopyFeatures_management", copyparam, trackcancel)
                            Catch ex As Exception
                            End Try
                        End If
                        iTotalPoints += iPointsAdded
                        iPointsAdded = 0
                        copyparam = New VarArray
                        copyparam.Add(tempWorkspace.PathName & "\" & sTemp)
                        pGeoProcessor.Execute("TruncateTable_management", copyparam, trackcancel)
                        gpUtilites2.SetupEditSession(pFeatureClassHydroPoints)
                    End If
                    pFeature = pFeatCursor.NextFeature()
                Loop

                ' Points left after the last pass are flushed here and rasterized into the final
                ' grids below.
                If iPointsAdded > 0 Then
                    iTotalPoints += iPointsAdded
                    pInsertCursor.Flush()
                    gpUtilites2.CleanupEditSession(False)
                End If
                If Not (messages Is Nothing) Then
                    sMsg = "Generating river line vertices " & CStr(lCounter) & " of " & CStr(cnt) & " line processed. " & CStr(iTotalPoints) & " points added. dt=" & ApFramework.ApConfigBasic.GetDSMsg(stime, -1, 10000000, "0.00", "s")
                    messages.AddMessage(sMsg)
                    stime = DateTime.Now.Ticks
                End If
                If Not pInsertCursor Is Nothing Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pInsertCursor)
                    pInsertCursor = Nothing
                End If
                If Not pFeatCursor Is Nothing Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCursor)
                    pFeatCursor = Nothing
                End If

                If iPointsAdded > 0 Then
                    ' The last pass uses the DEM extent with bUseRasterExtent, and otherwise the
                    ' extent of the remaining points.
                    If bUseRasterExtent Then
                        pGeoProcessor.SetEnvironmentValue("Extent", sEnvParameter2)
                    Else
                        pPointFC = gpUtilites2.OpenFeatureClassFromString(tempWorkspace.PathName & "\" & sTemp)
                        CType(pPointFC, IFeatureClassManage).UpdateExtent()
                        pPointGeoDataset = CType(pPointFC, IGeoDataset)
                        sPointExtent = CStr(pPointGeoDataset.Extent.XMin) & " " & CStr(pPointGeoDataset.Extent.YMin) & " " & CStr(pPointGeoDataset.Extent.XMax) & " " & CStr(pPointGeoDataset.Extent.YMax)
                        pGeoProcessor.SetEnvironmentValue("Extent", sPointExtent)
                    End If
                    If Not (messages Is Nothing) Then
                        messages.AddMessage("Creating StreamLink grid from HydroPoints. dt=" & ApFramework.ApConfigBasic.GetDSMsg(stime, -1, 10000000, "0.00", "s"))
                    End If
                    copyparam = New VarArray
                    copyparam.Add(tempWorkspace.PathName & "\" & sTemp)
                    copyparam.Add("LINKID")
                    copyparam.Add(pLinkLayer.FullDataPathFC)
                    copyparam.Add("")
                    copyparam.Add("")
                    copyparam.Add(dMeanCellSize)
                    pGeoProcessor.Execute("PointToRaster_conversion", copyparam, trackcancel)

                    If Not (messages Is Nothing) Then
                        messages.AddMessage("Creating Stream Flow Direction Grid. dt=" & ApFramework.ApConfigBasic.GetDSMsg(stime, -1, 10000000, "0.00", "s"))
                    End If
                    copyparam = New VarArray
                    copyparam.Add(tempWorkspace.PathName & "\" & sTemp)
                    copyparam.Add("RivFdir_V")
                    copyparam.Add("FLOWDIR<>" & CStr(C_LastCellFdir))
                    pGeoProcessor.Execute("MakeFeatureLayer_management", copyparam, trackcancel)
                    copyparam = New VarArray
                    copyparam.Add("RivFdir_V")
                    copyparam.Add("FLOWDIR")
                    copyparam.Add(lyrStreamFlowDir.FullDataPathFC)
                    copyparam.Add("")
                    copyparam.Add("")
                    copyparam.Add(dMeanCellSize)
                    pGeoProcessor.Execute("PointToRaster_conversion", copyparam, trackcancel)

                    strNext = CStr(IIf(pDrainageLineLayer.TargetLocation.EndsWith("\"), pDrainageLineLayer.TargetLocation, pDrainageLineLayer.TargetLocation & "\"))
                    If (ApFramework.ApConfigBasic.ProgDebugLevel And 4) = 4 Then
                        Try
                            copyparam = New VarArray
                            copyparam.Add(tempWorkspace.PathName & "\" & sTemp)
                            copyparam.Add(strNext & "xx" & sTemp)
                            pGeoProcessor.Execute("CopyFeatures_management", copyparam, trackcancel)
                        Catch ex As Exception
                        End Try
                    End If
                End If
            End If

            '*** Mosaic the grids created in several passes
            If (Not bUseFishnet And j > 0) Or (bUseFishnet And j > 1) Then
                ' Passes that wrote numbered grids are merged into the final grids. Without tiles,
                ' the numbered grids are 1 to j. With tiles, the first tile wrote the final grids,
                ' so they are 1 to j-1; for example, three tiles give j=3 and grids 1 and 2.
                Dim sFdrGrids As String = tmpworkspace & "\" & lyrStreamFlowDir.Name & "1"
                Dim sLinkGrids As String = tmpworkspace & "\" & pLinkLayer.Name & "1"
                Dim iGrid As Integer
                If Not bUseFishnet Then
                    If j > 1 Then
                        For iGrid = 2 To j
                            sFdrGrids = sFdrGrids & ";" & tmpworkspace & "\" & lyrStreamFlowDir.Name & CStr(iGrid)
                            sLinkGrids = sLinkGrids & ";" & tmpworkspace & "\" & pLinkLayer.Name & CStr(iGrid)
                        Next
                    End If
                ElseIf bUseFishnet Then
                    If j > 2 Then
                        For iGrid = 2 To j - 1
                            sFdrGrids = sFdrGrids & ";" & tmpworkspace & "\" & lyrStreamFlowDir.Name & CStr(iGrid)
                            sLinkGrids = sLinkGrids & ";" & tmpworkspace & "\" & pLinkLayer.Name & CStr(iGrid)
                        Next
                    End If
                End If
                ' The numbered grids, joined with semicolons, are mosaicked onto the final grids
                ' with the LAST rule, so where inputs overlap the later one supplies the cell
                ' value.
                copyparam = New VarArray
                copyparam.Add(sLinkGrids)
                copyparam.Add(pLinkLayer.FullDataPathFC)
                copyparam.Add("LAST")
                pGeoProcessor.Execute("Mosaic_management", copyparam, trackcancel)
                copyparam = New VarArray
                copyparam.Add(sFdrGrids)
                copyparam.Add(lyrStreamFlowDir.FullDataPathFC)
                copyparam.Add("LAST")
                pGeoProcessor.Execute("Mosaic_management", copyparam, trackcancel)
            End If

            ' The DEM's spatial reference is written onto both grids. Failures are ignored, as are
            ' failures of the attribute table builds that follow.
            If Not DEMGrid.SpatialReference Is Nothing Then
                Try
                    copyparam = New VarArray
                    copyparam.Add(pLinkLayer.FullDataPathFC)
                    copyparam.Add(DEMGrid.SpatialReference)
                    pGeoProcessor.Execute("DefineProjection_management", copyparam, trackcancel)
                Catch ex As Exception
                End Try
                Try
                    copyparam = New VarArray
                    copyparam.Add(lyrStreamFlowDir.FullDataPathFC)
                    copyparam.Add(DEMGrid.SpatialReference)
                    pGeoProcessor.Execute("DefineProjection_management", copyparam, trackcancel)
                Catch ex As Exception
                End Try
            End If

            Try
                copyparam = New VarArray
                copyparam.Add(pLinkLayer.FullDataPathFC)
                copyparam.Add("Overwrite")
                pGeoProcessor.Execute("BuildRasterAttributeTable_management", copyparam, trackcancel)
            Catch ex As Exception
            End Try
            Try
                copyparam = New VarArray
                copyparam.Add(lyrStreamFlowDir.FullDataPathFC)
                copyparam.Add("Overwrite")
                pGeoProcessor.Execute("BuildRasterAttributeTable_management", copyparam, trackcancel)
            Catch ex As Exception
            End Try

            If Not (messages Is Nothing) Then
                messages.AddMessage("Cleaning up. dt=" & ApFramework.ApConfigBasic.GetDSMsg(stime, -1, 10000000, "0.00", "s"))
            End If

            '*** Append the structure lines back into the drainage lines
            If StructTypeIndex >= 0 Then
                ' Structure lines are put back. Each is extended at both ends by its snapped
                ' end-cell centres, and drainage lines touching its start cell are pointed at it.
                apflfields = New ApFields
                pShapeField = New ApField With {.Name = pFeatureClassDL.ShapeFieldName, .FieldType = esriFieldType.esriFieldTypeGeometry}
                apflfields.Add(pShapeField, pShapeField.Name)
                Try
                    sMsg = ""
                    If StructTypeIndex >= 0 AndAlso cFDRStr <> "" Then
                        ' The scratch copy made before snapping is read back, and i counts the
                        ' lines appended for the summary message.
                        pFeatCursor = CType(ApConfig.TryToOpenFeatureClassFromString(sStructTypeLineLayerName, gpUtilites2), IFeatureClass).Search(Nothing, False)
                        i = 0
                        piFeature4 = pFeatCursor.NextFeature()
                        Do While Not piFeature4 Is Nothing
                            Try
                                pSrcLineSeg = CType(piFeature4.ShapeCopy, IPolyline)
                                pTrgLineSeg = New PolylineClass
                                pTrgPoints = CType(pTrgLineSeg, IPointCollection)
                                uPs = CType(pSrcLineSeg, IPointCollection)
                                pPoint = uPs.Point(0)
                                ' The start vertex is snapped to its cell centre with the same
                                ' origin and cell size as the drainage line vertices.
                                pCellCenterPoint = RasterHelper.SnapToCellCenterWithXYMin(pPoint, dMapExtentXMIN, dMapExtentYMIN, dMeanCellSize, dMeanCellSize)
                                Try
                                    ' Every drainage line within one cell of the snapped start
                                    ' point gets NEXTDOWNID set to the structure line's HydroID
                                    ' and is stored.
                                    pGeometry = CType(pCellCenterPoint, ITopologicalOperator).Buffer(dMeanCellSize)
                                    pSpatialFilter = New SpatialFilterClass
                                    pSpatialFilter.GeometryField = pFeatureClassDL.ShapeFieldName
                                    pSpatialFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                                    pSpatialFilter.Geometry = pGeometry
                                    pDownCursor = pFeatureClassDL.Search(pSpatialFilter, False)
                                    pDownFeature = pDownCursor.NextFeature()
                                    Do While Not pDownFeature Is Nothing
                                        ApConfigWork.pApProgMgr.pUtils.SetValue(pDownFeature, "NEXTDOWNID", ApConfigWork.pApProgMgr.pUtils.GetValue(piFeature4, "HYDROID"))
                                        pDownFeature.Store()
                                        pDownFeature = pDownCursor.NextFeature()
                                    Loop
                                Catch ex As Exception
                                Finally
                                    If Not pDownCursor Is Nothing Then
                                        System.Runtime.InteropServices.Marshal.FinalReleaseComObject(pDownCursor)
                                        pDownCursor = Nothing
                                    End If
                                End Try
                                ' The new shape runs from the snapped start centre, through the
                                ' original vertices copied as plain X/Y points, to the snapped end
                                ' centre.
                                pTrgPoints.AddPoint(pCellCenterPoint)
                                If debugLevel <> 0 AndAlso Not ApConfigWork.pApProgMgr.pMap Is Nothing Then apUtil.AddGraphicPoint(pCellCenterPoint, ApConfigWork.pApProgMgr.pMap, 6, New RgbColor With {.Green = 255}, 0, "pnt", False, 0, False)
                                lastIndex = uPs.PointCount - 1
                                For iCol = 0 To lastIndex
                                    pPoint = uPs.Point(iCol)
                                    pActualPoint = New ESRI.ArcGIS.Geometry.Point With {.X = pPoint.X, .Y = pPoint.Y}
                                    pTrgPoints.AddPoint(pActualPoint)
                                Next
                                pPoint = uPs.Point(lastIndex)
                                pCellCenterPoint = RasterHelper.SnapToCellCenterWithXYMin(pPoint, dMapExtentXMIN, dMapExtentYMIN, dMeanCellSize, dMeanCellSize)
                                If debugLevel <> 0 AndAlso Not ApConfigWork.pApProgMgr.pMap Is Nothing Then apUtil.AddGraphicPoint(pCellCenterPoint, ApConfigWork.pApProgMgr.pMap, 6, Nothing, 0, "pnt", False, 0, False)
                                pTrgPoints.AddPoint(pCellCenterPoint)
                                ' CopyRow2Table adds the row to the drainage lines, using a field
                                ' list that holds only the shape field. The new shape is then set
                                ' and stored.
                                pOtherFeature = CType(ApConfig.CopyRow2Table(CType(pFeatureClassDL, ITable), piFeature4, apflfields, Nothing), IFeature)
                                pOtherFeature.Shape = pTrgLineSeg
                                pOtherFeature.Store()
                                i += 1
                            Catch ex As Exception
                                ' A failure on one structure line is reported as a warning, and
                                ' the remaining lines are still appended.
                                If Not (messages Is Nothing) Then
                                    messages.AddWarning("Appending river lines of Culvert, Aqueduct and Syphon type back into the " & pFeatureClassDL.AliasName & " layer: -96286 " & ex.Message)
                                End If
                            End Try
                            piFeature4 = pFeatCursor.NextFeature()
                        Loop
                        ' Str puts a leading space before a non-negative count in the summary
                        ' message.
                        sMsg = Str(i) & " river line(s) of " & cFDRStr & " type are appended to the " & pFeatureClassDL.AliasName & " layer."
                    End If
                Catch ex As Exception
                    If Not (messages Is Nothing) Then
                        messages.AddWarning("Appending river lines of Culvert, Aqueduct and Syphon type back into the " & pFeatureClassDL.AliasName & " layer: -96308 " & ex.Message)
                    End If
                Finally
                    If Not pFeatCursor Is Nothing Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCursor)
                        pFeatCursor = Nothing
                    End If
                    If Not (messages Is Nothing) AndAlso sMsg <> "" Then
                        messages.AddMessage(sMsg)
                    End If
                End Try
            End If

            ' Success is recorded only after every stage has run.
            bExstr = True

        Catch ex As Exception
            ' An unhandled error returns False with the full exception text in exMessage, which is
            ' also reported to messages as an error.
            bExstr = False
            exMessage = ex.ToString
            If Not (messages Is Nothing) Then
                messages.AddError(2, exMessage)
            End If
        Finally
            ' Runs on success, on error and on every early exit. It releases COM objects, restores
            ' the geoprocessor's map, overwrite, SnapRaster, Extent and OutputZFlag settings, and
            ' ends any open edit session.
            If Not pInsertCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pInsertCursor)
                pInsertCursor = Nothing
            End If
            If Not pFeatureClassHydroPoints Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureClassHydroPoints)
                pFeatureClassHydroPoints = Nothing
            End If
            If Not (tempWorkspace Is Nothing) Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(tempWorkspace)
                tempWorkspace = Nothing
            End If

            If Not (pDEMSR Is Nothing) Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pDEMSR)
                pDEMSR = Nothing
            End If

            If Not (pSpatialRefStream Is Nothing) Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pSpatialRefStream)
                pSpatialRefStream = Nothing
            End If

            If Not (pFeatCursor Is Nothing) Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCursor)
                pFeatCursor = Nothing
            End If
            If Not (pfeatCursor5 Is Nothing) Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pfeatCursor5)
                pfeatCursor5 = Nothing
            End If
            If Not (pQueryFilter Is Nothing) Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pQueryFilter)
                pQueryFilter = Nothing
            End If
            If Not (pRasterAnalysisEnv Is Nothing) Then
                pRasterAnalysisEnv.RestoreToPreviousDefaultEnvironment()
            End If

            If pGeoProcessor IsNot Nothing Then
                pGeoProcessor.AddOutputsToMap = bAddOutputsToMap
                pGeoProcessor.OverwriteOutput = bOverWriteGP

                pGeoProcessor.SetEnvironmentValue("SnapRaster", sSnapRasterEnv)
                pGeoProcessor.SetEnvironmentValue("Extent", sEnvParameter)

                ' OutputZFlag is restored only when a non-empty value was saved.
                If (sOutputZFlag <> "") Then
                    pGeoProcessor.SetEnvironmentValue("OutputZFlag", sOutputZFlag)
                End If

            End If
            If Not (gpUtilites2 Is Nothing) Then
                '*****************************************************************
                'End Editing
                '*****************************************************************
                gpUtilites2.CleanupEditSession(False)
            End If
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try
        ' Reached only when no Exit Function was taken. The early exits have already set the
        ' result to False.
        CreateDrainageLineStructures = bExstr
    End Function


End Class
