' Builds a stream-conditioned flow direction grid by sampling each stream line into snapped
' cell-centre points, dropping right-angle corners, and writing the points as edit points joined
' into drainage lines. It then runs Arc Hydro geoprocessing tools on the drainage lines, adjusts
' flow direction under the edit points and rasterises the river points into a link grid.
' FlowDirectionWithStreams1 drives the work: it builds a Hashtable of point collections keyed by
' stream HydroID, passes it through CleanUp90Degress, then through CreateEditPointsAndLines. The
' output of each step is the next step's input, so they must run in that order. Failures come back
' as a Nothing result plus text in the ByRef exMessage, which callers test for a non-empty value.
Imports System.IO
Imports System.Data.OleDb
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.PRIREFEN.ApHydro.ToolOperations
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.EditorExt
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.NetworkAnalysis

Partial Public Class ArcHydroOp

#Region "Terrain Preprocessing"

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Creates edit points and drainage lines along the stream vectors, adjusts the
    ''' flow direction grid under the edit points and creates the link grid.
    ''' </summary>
    ''' <param name="apLayers"></param>
    ''' <param name="stepsize"></param>
    ''' <param name="startElevation"></param>
    ''' <returns>The adjusted flow direction raster dataset, or Nothing on failure.</returns>
    ''' -----------------------------------------------------------------------------
    Public Shared Function FlowDirectionWithStreams1(ByVal apLayers As ApLayers, ByVal stepsize As Double, ByVal startElevation As Double, ByRef trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByRef messages As IGPMessages, ByRef exMessage As String) As IRasterDataset
        ' Cursors and the raster environment are declared outside the Try so the Finally block can
        ' release or restore them on every exit path, including early Returns and exceptions.
        Dim pFeatCur As IFeatureCursor = Nothing
        Dim pRasEnv As IRasterAnalysisEnvironment = Nothing
        Dim pfeatCurDN As IFeatureCursor = Nothing
        Dim gdb As New GDBHelper

        Try
            ' Layers are resolved by tag name, so every tag used here must be present in apLayers;
            ' a missing one fails on member access and is reported through the Catch block.
            Dim fdGridApLayer As ApLayer = apLayers.GetApLayerByTagName("FlowDirGrid")
            Dim pFdGridLayer As IRasterLayer = CType(fdGridApLayer.pLayer, IRasterLayer)
            Dim pGeoDataset As IGeoDataset = CType(pFdGridLayer.Raster, IGeoDataset)

            ' FdrStrAdj is never read here; only its name and target location are used, to name
            ' the adjusted flow direction output and later reopen it.
            Dim pFeatApLayer As ApLayer = apLayers.GetApLayerByTagName("FdrStrAdj")
            Dim strApLayer As ApLayer = apLayers.GetApLayerByTagName("Stream")
            Dim pStrFeatClass As IFeatureClass = CType(strApLayer.pLayer, IFeatureLayer).FeatureClass
            ' Field indexes are refreshed against the live table before they are read, so the
            ' cached index values match the current schema.
            strApLayer.Fields.UpdateFieldsIndex(CType(pStrFeatClass, ITable))
            Dim pStrHydroIDFieldInfo As ApField = strApLayer.Fields.GetApFieldByTagName("HYDROID")
            Dim StrHydroIDIndex As Long = pStrHydroIDFieldInfo.index

            ' The edit point, river point and drainage line classes are all refreshed the same way
            ' before CreateEditPointsAndLines and the later searches use their indexes.
            Dim pEdit As ApLayer = apLayers.GetApLayerByTagName("EditPoints")
            Dim pEditPtFC As IFeatureClass = CType(pEdit.pLayer, IFeatureLayer).FeatureClass
            pEdit.Fields.UpdateFieldsIndex(CType(pEditPtFC, ITable))

            Dim rpApLayer As ApLayer = apLayers.GetApLayerByTagName("HydroRiverPoints")
            Dim pRiverPtsFC As IFeatureClass = CType(rpApLayer.pLayer, IFeatureLayer).FeatureClass
            rpApLayer.Fields.UpdateFieldsIndex(CType(pRiverPtsFC, ITable))

            Dim pDrgApLayer As ApLayer = apLayers.GetApLayerByTagName("DrainageLine")
            Dim pDrgFeatureCls As IFeatureClass = CType(pDrgApLayer.pLayer, IFeatureLayer).FeatureClass
            pDrgApLayer.Fields.UpdateFieldsIndex(CType(pDrgFeatureCls, ITable))
            Dim pDrgHydroIDFieldInfo As ApField = pDrgApLayer.Fields.GetApFieldByTagName("HYDROID")
            Dim DrgHydroIDIndex As Long = pDrgHydroIDFieldInfo.index
            Dim pDrgFeatureIDFieldInfo As ApField = pDrgApLayer.Fields.GetApFieldByTagName("FEATUREID")
            Dim DrgFeatureIDIndex As Long = pDrgFeatureIDFieldInfo.index

            ' StreamLink supplies the dataset location for the adjusted flow direction output and
            ' the destination of the link grid.
            Dim strPtsApLayer As ApLayer = apLayers.GetApLayerByTagName("StreamLink")

            Dim xMin As Double, xMax As Double, yMin As Double, yMax As Double
            Dim pRasterProps As IRasterProps
            ' xMin and yMax (the upper-left corner of the flow direction grid) are the origin that
            ' every CheckSameCell call and the cleanup step use to place points in cells.
            pGeoDataset.Extent.QueryCoords(xMin, yMin, xMax, yMax)
            pRasterProps = CType(pGeoDataset, IRasterProps)

            Dim cellSize As Double = RasterHelper.GetMeanCellSize(CType(pGeoDataset, IRaster), exMessage)
            ' The stepsize argument is given in cells and converted to map units here; for example
            ' 0.25 with a 10 unit cell gives a 2.5 unit step.
            stepsize = stepsize * cellSize

            ''Make sure streams have HydroID populated
            Dim pQFilter As IQueryFilter = New QueryFilter
            ' A stream with a null HydroID could not serve as a Hashtable key or be matched to its
            ' drainage line, so the run stops before any data is changed.
            pQFilter.WhereClause = pStrHydroIDFieldInfo.Name + " Is Null"
            If (pStrFeatClass.FeatureCount(pQFilter) > 0) Then
                exMessage = "Null value found for HydroID in " + strApLayer.Name
                Return Nothing
            End If

            ' Maps each stream HydroID to a Multipoint of snapped sample points in
            ' upstream-to-downstream digitising order; a duplicate HydroID makes Hashtable.Add
            ' throw, which ends the run through the Catch block.
            Dim streamHash As Hashtable = New Hashtable
            'this could time long
            pFeatCur = pStrFeatClass.Search(Nothing, False)
            Dim pFeat As IFeature = pFeatCur.NextFeature
            If (Not messages Is Nothing) Then messages.AddMessage(("Interpolating elevation and creating edit points..."))
            Dim util As New ApUtilsGen
            ' The cancel check runs once per stream feature, so a cancel takes effect between
            ' features and leaves no partial entry for the current one.
            While Not pFeat Is Nothing
                If Not trackcancel Is Nothing Then
                    If Not trackcancel.Continue Then
                        exMessage = "Operation cancelled by the user!"
                        Return Nothing
                    End If
                End If
                Dim featureID As Long = CType(pFeat.Value(StrHydroIDIndex), Long)
                ' Each collection always starts with the snapped from point and ends with the
                ' snapped to point, so it holds at least two points even for very short lines.
                Dim pPtColl As IPointCollection = New Multipoint
                Dim pCurve As ICurve = CType(pFeat.ShapeCopy, ICurve)
                Dim totalLen As Double = pCurve.Length
                Dim pFromPt As IPoint = pCurve.FromPoint
                Dim pToPt As IPoint = pCurve.ToPoint
                Dim pNewPt As IPoint = New PointClass
                pNewPt.PutCoords(pFromPt.X, pFromPt.Y)
                ' Snapping to the cell centre means points in the same cell coincide exactly,
                ' which the angle test in CleanUp90Degress relies on.
                pNewPt = util.SnapToCellCenter(pNewPt, CType(pGeoDataset, IRaster))

                pPtColl.AddPoint(pNewPt)
                ' Sampling starts half a step in, so with a 2.5 unit step the samples fall at
                ' 1.25, 3.75, 6.25 and so on along the line.
                Dim currLen As Double = stepsize / 2 'half way channel cell

                Dim pSCurve0 As ICurve
                ' pSCurve0 is the part of the line from its start to currLen, so its ToPoint is
                ' the current sample position.
                pCurve.GetSubcurve(0, currLen, False, pSCurve0)
                While currLen < totalLen
                    ' A sample for which CheckSameCell returns True against the from point or the
                    ' to point is skipped, because those end cells are already represented by the
                    ' first and last points.
                    Dim doLoop As Boolean = RasterHelper.CheckSameCell(xMin, yMax, pFromPt, pSCurve0.ToPoint, cellSize, exMessage)
                    If Not doLoop Then doLoop = RasterHelper.CheckSameCell(xMin, yMax, pToPt, pSCurve0.ToPoint, cellSize, exMessage)
                    If Not doLoop Then
                        Dim tempLen As Double = currLen
                        Dim doNextStep As Boolean = True
                        ' Moves a look-ahead forward one step at a time while CheckSameCell still
                        ' returns True for it against the current sample, and advances currLen
                        ' with it, so a run of samples in one cell collapses to a single point.
                        While doNextStep
                            tempLen = tempLen + stepsize
                            Dim pSCurve9 As ICurve
                            pCurve.GetSubcurve(0, tempLen, False, pSCurve9)
                            ' pSCurve0 is not updated inside this loop, so the point added next is
                            ' the first sample that entered the cell, not the last one.
                            doNextStep = RasterHelper.CheckSameCell(xMin, yMax, pSCurve9.ToPoint, pSCurve0.ToPoint, cellSize, exMessage)
                            If doNextStep Then
                                currLen = currLen + stepsize
                            End If
                        End While
                        ' A new point is built from the coordinates before snapping, so
                        ' SnapToCellCenter works on a separate point and not on the subcurve's own
                        ' end point.
                        Dim pPointsOnCurve As IPoint = New PointClass
                        pPointsOnCurve.PutCoords(pSCurve0.ToPoint.X, pSCurve0.ToPoint.Y)
                        pPointsOnCurve = util.SnapToCellCenter(pPointsOnCurve, CType(pGeoDataset, IRaster))
                        pPtColl.AddPoint(pPointsOnCurve)
                    End If
                    ' Steps past the last sample examined; the outer loop ends once currLen
                    ' reaches the line length, and the to point is then added separately.
                    currLen = currLen + stepsize
                    pCurve.GetSubcurve(0, currLen, False, pSCurve0)
                End While

                Dim pSFilter As ISpatialFilter = New SpatialFilter
                pSFilter.Geometry = pToPt
                pSFilter.GeometryField = "SHAPE"
                pSFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                Dim pPointOnToPt As IPoint = New PointClass
                pPointOnToPt.PutCoords(pToPt.X, pToPt.Y)
                pPointOnToPt = util.SnapToCellCenter(pPointOnToPt, CType(pGeoDataset, IRaster))
                pPtColl.AddPoint(pPointOnToPt)
                ' The to point is added last whatever the sampling produced, so the collection's
                ' end always matches the line's end cell.
                streamHash.Add(featureID, pPtColl)
                pFeat = pFeatCur.NextFeature
            End While

            ' The stream cursor is released as soon as the scan ends, before the editing steps; it
            ' is set to Nothing so the Finally block does not release it a second time.
            If Not pFeatCur Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCur)
                pFeatCur = Nothing
            End If

            If Not trackcancel Is Nothing Then
                If Not trackcancel.Continue Then Return Nothing
            End If
            If (Not messages Is Nothing) Then messages.AddMessage(("Cleaning edit points..."))
            ' Because the cleanup reports failure only through exMessage, the run stops on any
            ' non-empty message; the returned table has the same keys as streamHash.
            Dim pEditPtsColl As Hashtable = CleanUp90Degress(cellSize, xMin, yMax, streamHash, exMessage, trackcancel)
            If exMessage <> "" Then
                If (Not messages Is Nothing) Then messages.AddMessage(exMessage)
                Return Nothing
            End If

            If (Not messages Is Nothing) Then messages.AddMessage(("Creating drainage line from points..."))
            ' Rewrites the edit point and drainage line classes from the cleaned points and
            ' returns, keyed by stream HydroID, the edit points that landed on data cells.
            Dim DlFeatureHash As Hashtable = CreateEditPointsAndLines(pEditPtFC, pDrgApLayer, pFdGridLayer, pEditPtsColl, exMessage, trackcancel)
            If exMessage <> "" Then
                If (Not messages Is Nothing) Then messages.AddMessage(exMessage)
                Return Nothing
            End If

            Dim gp As IGeoProcessor = New GeoProcessor
            Dim params As ESRI.ArcGIS.esriSystem.IVariantArray
            params = New ESRI.ArcGIS.esriSystem.VarArray
            ' AssignHydroID gives the newly inserted drainage lines their own HydroIDs, and the
            ' next tool copies each HydroID into the GRIDID field through a Python expression.
            params.Add(pDrgApLayer.FullDataPathFC)
            params.Add("")
            gp.Execute("AssignHydroID_archydro", params, trackcancel)

            Dim pGridIDField As ApField = pDrgApLayer.Fields.GetApFieldByTagName("GRIDID")
            params = New ESRI.ArcGIS.esriSystem.VarArray
            params.Add(pDrgApLayer.FullDataPathFC)
            params.Add(pGridIDField.Name)
            params.Add("!HYDROID!")
            params.Add("PYTHON")
            gp.Execute("CalculateField_management", params, trackcancel)

            ' Maps each drainage line's FEATUREID (the HydroID of its source stream) to its new
            ' HydroID, so flow direction adjustment can link stream keys to drainage lines; there
            ' is one line per stream, so keys do not repeat.
            Dim featureHydroIDHash As Hashtable = New Hashtable
            pfeatCurDN = pDrgFeatureCls.Search(Nothing, False)
            Dim pFeatureDN As IFeature = pfeatCurDN.NextFeature
            While Not pFeatureDN Is Nothing
                Dim HydroID As Long = CType(pFeatureDN.Value(DrgHydroIDIndex), Long)
                Dim FeatureID As Long = CType(pFeatureDN.Value(DrgFeatureIDIndex), Long)
                featureHydroIDHash.Add(FeatureID, HydroID)
                pFeatureDN = pfeatCurDN.NextFeature
            End While

            If Not pfeatCurDN Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pfeatCurDN)
                pfeatCurDN = Nothing
            End If

            ' From-node and to-node values must exist before the next downstream line can be
            ' found, so these two tools run in this order after HydroIDs are assigned.
            params = New ESRI.ArcGIS.esriSystem.VarArray
            params.Add(pDrgApLayer.FullDataPathFC)
            gp.Execute("GenerateFNodeTNode_archydro", params, trackcancel)
            params = New ESRI.ArcGIS.esriSystem.VarArray
            params.Add(pDrgApLayer.FullDataPathFC)
            gp.Execute("FindNextDownstreamLine_archydro", params, trackcancel)

            If (Not messages Is Nothing) Then messages.AddMessage(("Adjusting flow direction under edit points..."))
            ' The analysis environment is set from the flow direction grid so the rasterised link
            ' grid below shares its extent and cell alignment; Finally restores the previous
            ' default.
            pRasEnv = RasterHelper.SetNewDefaultEnvironment(pGeoDataset, exMessage, Nothing)
            ' The adjusted grid is written under FdrStrAdj's target location plus StreamLink's
            ' dataset, using FdrStrAdj's name, which is the same path reopened at the end.
            Dim bIsAdjusted As Boolean = AdjustFlowDirectionUnderEditPoints(pFeatApLayer.TargetLocation + strPtsApLayer.TargetDataset, CType(pFdGridLayer.Raster, IRaster), pFeatApLayer.Name, xMin, yMax, DlFeatureHash, pRiverPtsFC, featureHydroIDHash, exMessage, trackcancel)
            ' A False result is reported as a message only; the run goes on to build the link grid
            ' and still tries to open the adjusted raster.
            If Not bIsAdjusted AndAlso Not messages Is Nothing Then messages.AddMessage(exMessage)

            Dim pLinkField As ApField = rpApLayer.Fields.GetApFieldByTagName("LINKID")
            Dim pFeatDescriptor As IFeatureClassDescriptor = New FeatureClassDescriptorClass
            ' The descriptor makes the river points rasterise by their LINKID field, so each cell
            ' in the link grid carries the link value of the point that falls in it.
            pFeatDescriptor.Create(pRiverPtsFC, Nothing, pLinkField.Name)

            If (Not messages Is Nothing) Then messages.AddMessage(("Creating HydroLink grid from HydroPoints..."))

            Dim pRaster As ESRI.ArcGIS.Geodatabase.IRaster = CType((New RasterConvertHelper), IRasterConvertHelper).ToRaster1(CType(pFeatDescriptor, IGeoDataset), "GRID", pRasEnv)

            ' The link grid is saved under StreamLink's location, dataset and name; the final True
            ' is passed straight to MakePermanentGrid.
            Dim Dest As String = strPtsApLayer.TargetLocation + strPtsApLayer.TargetDataset
            RasterHelper.MakePermanentGrid(pRaster, Dest, strPtsApLayer.Name, True, exMessage)

            ' The adjusted grid is reopened from its saved location rather than returned from
            ' memory, so the caller gets the persisted dataset.
            Return util.OpenRasterDataset(pFeatApLayer.Name, pFeatApLayer.TargetLocation, Nothing)

            'Exception handling
        Catch ex As Exception
            ' All failures, including a duplicate HydroID key or a missing layer tag, end here
            ' with the full exception text in exMessage.
            exMessage = ex.ToString
            Return Nothing
        Finally
            'release the cusor
            If Not pFeatCur Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCur)
                pFeatCur = Nothing
            End If

            If Not pfeatCurDN Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pfeatCurDN)
                pfeatCurDN = Nothing
            End If

            ' Runs on every exit, so the global raster environment changed above never stays in
            ' effect after this function.
            If Not pRasEnv Is Nothing Then pRasEnv.RestoreToPreviousDefaultEnvironment()
        End Try

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Removes the points at 90 degree corners from the point collection of each line.
    ''' </summary>
    ''' <param name="trackcancel">progressor object for existing progressor</param>
    ''' <returns>Hashtable of line ID and cleaned point collection.</returns>
    ''' -----------------------------------------------------------------------------
    Public Shared Function CleanUp90Degress(ByVal cellsize As Double, _
                                            ByVal xMin As Double, _
                                            ByVal yMax As Double, _
                                            ByVal lineIDHash As Hashtable, _
                                            ByRef exMessage As String, _
                                            ByRef trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel) As Hashtable
        ' On an exception the Catch block sets exMessage and the function returns Nothing, which
        ' the caller detects by testing exMessage.
        Try
            Dim LineIDColl As New Hashtable
            Dim CollectionIDHash As New Hashtable

            ' trackcancel may not also be a step progressor; a failed cast is swallowed and
            ' progress display is simply skipped.
            Dim pStepProg As IStepProgressor = Nothing
            Try
                If Not trackcancel Is Nothing Then
                    pStepProg = CType(trackcancel, IStepProgressor)
                End If
            Catch ex As Exception
            End Try

            If Not pStepProg Is Nothing Then
                pStepProg.MinRange = 0
                pStepProg.MaxRange = lineIDHash.Count * 2
                pStepProg.StepValue = 1
                pStepProg.Message = "Cleaning edit points"
                pStepProg.Position = 0
                pStepProg.Show()
            End If
            ' Every input line yields exactly one output entry under the same key, keeping the
            ' first and last points and filtering only the interior ones.
            For Each lineID As Long In lineIDHash.Keys
                Dim pMultiPtColl As IPointCollection = CType(lineIDHash(lineID), IPointCollection)
                Dim pNewMultiPtColl As IPointCollection = New Multipoint
                pNewMultiPtColl.AddPoint(pMultiPtColl.Point(0))
                'get rid of sequenced 90 degree corner points
                'for example: Point0:(x0,y0) is the from point and Point4 is last point
                Dim i As Long
                ' Only interior points are tested; with two points the loop body never runs and
                ' only the end points are kept.
                For i = 1 To pMultiPtColl.PointCount - 2
                    Dim Point0 As IPoint = pMultiPtColl.Point(i)
                    Dim Point1 As IPoint = pMultiPtColl.Point(i + 1)
                    Dim tempPoint As IPoint
                    ' tempPoint starts as point 0 and afterwards holds the last point that was
                    ' kept, so each angle is measured from the previous surviving point, not the
                    ' previous input point.
                    If i = 1 Then
                        tempPoint = pMultiPtColl.Point(i - 1)
                    End If
                    'Creating triangle
                    Dim a As Double = Math.Sqrt(((tempPoint.X - Point0.X) ^ 2 + (tempPoint.Y - Point0.Y) ^ 2))
                    ' a, b and c are the side lengths of the triangle formed by the previous kept
                    ' point, the current point and the next point, with the angle of interest at
                    ' the current point.
                    Dim b As Double = Math.Sqrt(((Point1.X - Point0.X) ^ 2 + (Point1.Y - Point0.Y) ^ 2))
                    Dim c As Double = Math.Sqrt(((tempPoint.X - Point1.X) ^ 2 + (tempPoint.Y - Point1.Y) ^ 2))
                    ' Law of cosines gives the cosine of the angle at Point0; for example (0,0),
                    ' (30,0), (30,30) gives a=30, b=30, c=42.43 and cos=0.
                    Dim cosec As Double = (a ^ 2 + b ^ 2 - c ^ 2) / (2 * a * b)
                    ' The angle is converted to degrees and truncated, so only angles from 90 up
                    ' to just under 91 drop the point; the example's 90 is dropped, while a
                    ' straight run with cos=-1 gives 180 and is kept.
                    If Int((360 * Math.Acos(cosec)) / (2 * Math.PI)) <> 90 Then
                        pNewMultiPtColl.AddPoint(Point0)
                        tempPoint = Point0
                    End If
                Next
                ' After the For loop, i equals PointCount - 1, so this adds the original last
                ' point.
                pNewMultiPtColl.AddPoint(pMultiPtColl.Point(i))
                CollectionIDHash.Add(lineID, pNewMultiPtColl)
                If Not pStepProg Is Nothing Then
                    pStepProg.Step()
                End If

            Next

            If Not pStepProg Is Nothing Then
                pStepProg.Hide()
            End If

            Return CollectionIDHash
        Catch ex As Exception
            ' Failures are reported only through exMessage; the function's return value is then
            ' Nothing.
            exMessage = ex.ToString
        End Try

    End Function
    ''' <summary>
    ''' Replaces the contents of the edit point and drainage line classes with one edit point per
    ''' snapped sample on a data cell and one drainage line per stream, and returns the kept edit
    ''' points per stream HydroID.
    ''' </summary>
    Private Shared Function CreateEditPointsAndLines(ByVal editpointFC As IFeatureClass, _
                                                      ByVal dlApLayer As ApLayer, _
                                                      ByVal rasterLayer As IRasterLayer, _
                                                      ByVal lineIDHash As Hashtable, _
                                                      ByRef exMessage As String, _
                                                      ByRef trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel) As Hashtable
        Dim pFeatCur As IFeatureCursor = Nothing
        Dim pdrgFeatCur As IFeatureCursor = Nothing
        Dim pGPUtilities As IGPUtilities2 = Nothing

        Try
            pGPUtilities = New GPUtilitiesClass

            Dim layerCount As Long = 0
            Dim drglineFC As IFeatureClass = CType(dlApLayer.pLayer, IFeatureLayer).FeatureClass
            dlApLayer.Fields.UpdateFieldsIndex(CType(drglineFC, ITable))
            Dim pFeatureIDField As ApField = dlApLayer.Fields.GetApFieldByTagName("FEATUREID")
            Dim FeatureIDFldIdx As Long = pFeatureIDField.index
            ' The edit point FEATUREID field is optional: FindField returns -1 when it is absent,
            ' and the writes below are then skipped.
            Dim editFeatureIDIdx As Long = editpointFC.FindField("FEATUREID")

            Dim StreamHash As New Hashtable
            Dim pid As Long
            Dim stepPoint As IPoint
            Dim nextStepPoint As IPoint

            Dim pIdentify As IIdentify = CType(rasterLayer, IIdentify)
            Dim pArray As IArray
            ' The mean cell size sets the minimum gap between two consecutive points that gets a
            ' gap-filling midpoint.
            Dim cellsize As Double = RasterHelper.GetMeanCellSize(rasterLayer.Raster, exMessage)
            Dim retValue As System.Windows.Forms.DialogResult

            ' Both classes are emptied inside the edit session before the insert cursors open, so
            ' a rerun never mixes old and new features.
            pGPUtilities.SetupEditSession(editpointFC)
            CType(editpointFC, ITable).DeleteSearchedRows(Nothing)
            CType(drglineFC, ITable).DeleteSearchedRows(Nothing)
            ' Buffered insert cursors with one reused feature buffer each; rows are written on
            ' Flush, every 5000 lines and once more at the end.
            pFeatCur = editpointFC.Insert(True)
            Dim pFtBuf As IFeatureBuffer = editpointFC.CreateFeatureBuffer
            Dim pEditPtFt As IFeature = CType(pFtBuf, IFeature) 'pEditPtFeature
            pdrgFeatCur = drglineFC.Insert(True)
            Dim pDrglineFtBuf As IFeatureBuffer = drglineFC.CreateFeatureBuffer
            Dim pDrglineFt As IFeature = CType(pDrglineFtBuf, IFeature)

            Dim pSegPtsColl As IPointCollection
            Dim NewdrglinePtsColl As IPointCollection
            Dim newDrglinPath As IPath
            Dim newDrgLine As IPolyline
            Dim totalSegLen As Double
            Dim tempDistLast As Double
            Dim pNewSegLine As ILine
            Dim pNewSegCurve As ICurve
            Dim pNewSegCurve1 As ICurve
            Dim pOutMidPoint As IPoint
            Dim DlFeatureHash As New Hashtable
            Dim pDrgPtColl As IPointCollection
            Dim util As New ApUtilsGen

            Dim pStepProg As IStepProgressor = Nothing
            Try
                If Not trackcancel Is Nothing Then
                    pStepProg = CType(trackcancel, IStepProgressor)
                End If
            Catch ex As Exception
            End Try

            If Not pStepProg Is Nothing Then

                pStepProg.MinRange = 0
                pStepProg.MaxRange = lineIDHash.Count
                pStepProg.StepValue = 1
                pStepProg.Message = "Creating drainage line from edit points..."
                pStepProg.Position = 0
                pStepProg.Show()
            End If
            For Each streamLineID As Long In lineIDHash.Keys
                pDrgPtColl = New Multipoint
                pSegPtsColl = CType(lineIDHash(streamLineID), IPointCollection)
                NewdrglinePtsColl = New ESRI.ArcGIS.Geometry.Path
                For i As Long = 0 To pSegPtsColl.PointCount - 1
                    stepPoint = pSegPtsColl.Point(i)
                    ' Identify on the raster layer reads the cell under the point; a numeric
                    ' MapTip marks a cell with a value, and a point on a cell with no value is
                    ' neither stored nor added to the line.
                    pArray = pIdentify.Identify(stepPoint)
                    If Not pArray Is Nothing Then
                        If IsNumeric(CType(pArray.Element(0), IRasterIdentifyObj).MapTip) Then
                            'insert an edit point
                            pFtBuf.Shape = stepPoint
                            ' Each edit point records the HydroID of the stream it was sampled
                            ' from.
                            If editFeatureIDIdx > -1 Then pFtBuf.Value(editFeatureIDIdx) = streamLineID
                            pFeatCur.InsertFeature(pFtBuf)
                            NewdrglinePtsColl.AddPoint(stepPoint)
                            pDrgPtColl.AddPoint(stepPoint)
                        End If
                    End If

                    'We insert line segment end points one by one, make sure
                    'the line segment is long enough, _
                    'Chechking the line segment lengh versus cellsize is a safer _
                    'way to avoid insertion of tiny line segements, rather than _
                    'finding the two neighboring edit points are at 45 degree angle _
                    'in which case it will spill out slanted tiny line.
                    If i < pSegPtsColl.PointCount - 1 Then
                        ' Gap filling happens between each point and the next, so a point off the
                        ' raster still gets a midpoint toward its neighbour.
                        nextStepPoint = pSegPtsColl.Point(i + 1)
                        pNewSegLine = New Line
                        pNewSegLine.PutCoords(stepPoint, nextStepPoint)
                        ' Since the square root of 2 times the cell size exceeds the cell size, a
                        ' midpoint is added only when the gap is at least a diagonal cell step
                        ' plus 1; with 30 unit cells the limit is 43.43, so a 60 unit gap gets
                        ' one.
                        If Not ((pNewSegLine.Length - cellsize < 1) Or _
                                (pNewSegLine.Length - Math.Pow(2, 0.5) * cellsize < 1)) Then
                            pNewSegCurve = pNewSegLine
                            ' GetSubcurve with True takes the first half of the segment, so its
                            ' FromPoint is normally the segment start; the check below then picks
                            ' the ToPoint, which is the midpoint.
                            pNewSegCurve.GetSubcurve(0, 0.5, True, pNewSegCurve1)
                            pOutMidPoint = pNewSegCurve1.FromPoint
                            If CType(pOutMidPoint, IRelationalOperator).Equals(pNewSegCurve.FromPoint) Then
                                pOutMidPoint = pNewSegCurve1.ToPoint
                            End If
                            ' The midpoint is snapped to a cell centre and tested for data in the
                            ' same way as a sample point before it is stored.
                            pOutMidPoint = util.SnapToCellCenter(pOutMidPoint, rasterLayer.Raster)
                            pArray = pIdentify.Identify(pOutMidPoint)
                            If Not pArray Is Nothing Then
                                If IsNumeric(CType(pArray.Element(0), IRasterIdentifyObj).MapTip) Then
                                    'insert an edit point
                                    pFtBuf.Shape = pOutMidPoint
                                    If editFeatureIDIdx > -1 Then pFtBuf.Value(editFeatureIDIdx) = streamLineID
                                    pFeatCur.InsertFeature(pFtBuf)
                                    NewdrglinePtsColl.AddPoint(pOutMidPoint)
                                    pDrgPtColl.AddPoint(pOutMidPoint)
                                End If
                            End If
                        End If
                    End If

                    ' The point references held for this step are released and cleared at the end
                    ' of each step, so the next step starts with fresh references.
                    If Not stepPoint Is Nothing Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(stepPoint)
                        stepPoint = Nothing
                    End If
                    If Not nextStepPoint Is Nothing Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(nextStepPoint)
                        nextStepPoint = Nothing
                    End If
                    If Not pOutMidPoint Is Nothing Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(pOutMidPoint)
                        pOutMidPoint = Nothing
                    End If
                Next 'pt in pts collection
                ' The path of kept points becomes a one-part polyline; with fewer than two
                ' distinct points its length is zero.
                Dim geoCol As IGeometryCollection
                geoCol = New Polyline
                geoCol.AddGeometry(CType(NewdrglinePtsColl, IGeometry))
                newDrgLine = CType(geoCol, IPolyline)
                ' Streams whose line has zero length get no drainage line and no entry in the
                ' returned table, although their edit points were already inserted.
                If newDrgLine.Length <> 0 Then
                    pDrglineFtBuf.Shape = newDrgLine
                    pDrglineFtBuf.Value(FeatureIDFldIdx) = streamLineID 'drain line id
                    pdrgFeatCur.InsertFeature(pDrglineFtBuf)
                    ' The returned table holds, per stream HydroID, the same kept points as the
                    ' drainage line, in line order.
                    DlFeatureHash.Add(streamLineID, pDrgPtColl)
                End If
                layerCount = layerCount + 1
                ' Every 5000 lines the buffered rows are flushed and the edit session is closed
                ' and reopened, which limits how much is pending in one session.
                If layerCount = 5000 Then
                    pFeatCur.Flush()
                    pdrgFeatCur.Flush()
                    pGPUtilities.CleanupEditSession(False)
                    pGPUtilities.SetupEditSession(editpointFC)
                    layerCount = 0
                End If
                If Not pStepProg Is Nothing Then
                    pStepProg.Step()
                End If
            Next
            ' The final flush writes the rows still buffered since the last 5000-line checkpoint
            ' before the session is closed.
            pFeatCur.Flush()
            pdrgFeatCur.Flush()
            pGPUtilities.CleanupEditSession(False)
            If Not pStepProg Is Nothing Then
                pStepProg.Hide()
            End If
            Return DlFeatureHash
            'Exception handeling
        Catch ex As Exception
            exMessage = ex.ToString
            ' The error path passes True to CleanupEditSession where the normal path passes False;
            ' the function then returns Nothing with the exception text in exMessage.
            pGPUtilities.CleanupEditSession(True)
        Finally
            If Not pFeatCur Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCur)
                pFeatCur = Nothing
            End If
            If Not pdrgFeatCur Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pdrgFeatCur)
                pdrgFeatCur = Nothing
            End If
        End Try

    End Function

#End Region 'end region "Terrain Preprocessing"

End Class
