' Derives stream elevations from the node network of a line feature class and then burns those
' elevations into a DEM. AssignStreamSlope links each line to its neighbours through its
' FromNode/ToNode values, walks downstream from every head line lowering the elevation by a fixed
' drop at each line, and writes the results to the FromElev/ToElev fields. BurnStreamSlope reads
' those fields back, so it needs AssignStreamSlope to have run first, and it fails on any null
' value. It samples each stream line into EditPoints features, converts them to a raster and
' merges that raster into the DEM as a new grid. The two functions share no state except the
' stream feature class fields.
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports System.Data.OleDb
Imports System.Runtime.InteropServices
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports Microsoft.VisualBasic
Imports System.Math
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.GeoAnalyst
Imports System.IO

Partial Public Class ArcHydroOp

    ''' <summary>
    ''' Returns Nothing on success, on cancel and when a field is missing (with exMessage set), and
    ''' returns a message string on null node values or an exception, so callers must check both the
    ''' return value and exMessage.
    ''' </summary>
    Public Shared Function AssignStreamSlope(ByVal lineFC As ESRI.ArcGIS.Geodatabase.IFeatureClass, _
            ByVal fromNodeFieldName As String, _
            ByVal toNodeFieldName As String, _
            ByVal fromElevFieldName As String, _
            ByVal toElevFieldName As String, _
            ByVal startElevation As Double, _
            ByVal dropElevation As Double, _
            ByRef trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, _
            ByRef messages As ESRI.ArcGIS.Geodatabase.IGPMessages, _
            ByRef exMessage As String) As String

        Dim pGPUtilities As ESRI.ArcGIS.Geoprocessing.IGPUtilities2 = New ESRI.ArcGIS.Geoprocessing.GPUtilities
        Try
            ' FindField gives -1 for a missing field, which the next check catches before any edit
            ' session is opened.
            Dim fromNodeField As Long = lineFC.FindField(fromNodeFieldName)
            Dim toNodeField As Long = lineFC.FindField(toNodeFieldName)
            Dim fromElevField As Long = lineFC.FindField(fromElevFieldName)
            Dim toElevField As Long = lineFC.FindField(toElevFieldName)

            If fromNodeField < 0 Or toNodeField < 0 Or fromElevField < 0 Or toElevField < 0 Then
                exMessage = lineFC.AliasName() & " must have FromNode/ToNode/FromElev/ToElev field"
                Return Nothing
            End If

            ' All stores below run inside this edit session; the final phase commits it every 100
            ' lines, and any early exit aborts it with CleanupEditSession(True).
            pGPUtilities.SetupEditSession(lineFC)

            Dim pFeatureCursor As IFeatureCursor = lineFC.Search(Nothing, False)
            Dim feat As IFeature = pFeatureCursor.NextFeature()
            ' Work queue of walk start lines: it first holds head lines (nothing flows into their
            ' start), and later also the extra branches found at splits.
            Dim streamWithoutUpStream As ISet = New SetClass
            ' StreamIDUp maps an OID to the lines whose FromNode equals this line's ToNode (lines
            ' leaving its end); streamIDDown maps an OID to the lines whose ToNode equals its
            ' FromNode (lines entering its start). Keys are Val(OID) Doubles, so every lookup uses
            ' Val as well.
            Dim StreamIDUp As New Hashtable
            Dim streamIDDown As New Hashtable
            ' Maps OID to the FromElev value to write; only lines present here are updated in the
            ' final phase.
            Dim streamElevations As New Hashtable
            Dim visitedLine As New Hashtable

            If Not messages Is Nothing Then
                messages.AddMessage("Identifying head rivers")
            End If

            Do While Not feat Is Nothing
                Dim nodeIDUp As Object = feat.Value(fromNodeField)
                Dim nodeIDDown As Object = feat.Value(toNodeField)
                ' One null node value cancels the whole run and aborts the edit session before
                ' anything is stored.
                If IsDBNull(nodeIDUp) Or IsDBNull(nodeIDDown) Then
                    Marshal.ReleaseComObject(pFeatureCursor)
                    pGPUtilities.CleanupEditSession(True)
                    Return "Null value found for FromNode/ToNode. Please assign FromNode/ToNode and try again!"
                End If

                Dim querryFilter As ESRI.ArcGIS.Geodatabase.IQueryFilter = New ESRI.ArcGIS.Geodatabase.QueryFilter
                querryFilter.WhereClause = toNodeFieldName & " = " & nodeIDUp

                Dim pFeatureCurosrDownStreamSameNode As IFeatureCursor = lineFC.Search(querryFilter, False)
                Dim LineDownStream As IFeature = pFeatureCurosrDownStreamSameNode.NextFeature()
                ' No line ends at this line's FromNode, so it is a head line and starts at
                ' startElevation.
                If LineDownStream Is Nothing Then
                    streamWithoutUpStream.Add(feat)
                    streamElevations.Add(Val(feat.OID), startElevation)
                End If

                Dim LineDownStreamArr As New ArrayList
                Do While Not (LineDownStream Is Nothing)
                    LineDownStreamArr.Add(LineDownStream)
                    LineDownStream = pFeatureCurosrDownStreamSameNode.NextFeature()
                Loop
                ' Every feature gets an entry, even an empty list, so the later Item lookups find
                ' a list for any OID.
                streamIDDown.Add(Val(feat.OID), LineDownStreamArr)
                If Not pFeatureCurosrDownStreamSameNode Is Nothing Then
                    Marshal.ReleaseComObject(pFeatureCurosrDownStreamSameNode)
                    pFeatureCurosrDownStreamSameNode = Nothing
                End If

                querryFilter.WhereClause = fromNodeFieldName & " = " & nodeIDDown

                Dim pFeatureCurosrUpStreamSameNode As IFeatureCursor = lineFC.Search(querryFilter, False)
                Dim LineUpStream As IFeature = pFeatureCurosrUpStreamSameNode.NextFeature()
                Dim lineUpstreamArr As New ArrayList
                Do While Not (LineUpStream Is Nothing)
                    lineUpstreamArr.Add(LineUpStream)
                    LineUpStream = pFeatureCurosrUpStreamSameNode.NextFeature()
                Loop
                StreamIDUp.Add(Val(feat.OID), lineUpstreamArr)
                If Not pFeatureCurosrUpStreamSameNode Is Nothing Then
                    Marshal.ReleaseComObject(pFeatureCurosrUpStreamSameNode)
                    pFeatureCurosrUpStreamSameNode = Nothing
                End If

                feat = pFeatureCursor.NextFeature()
            Loop
            If Not pFeatureCursor Is Nothing Then
                Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
            If Not trackcancel Is Nothing Then
                If Not (trackcancel.[Continue]()) Then
                    pGPUtilities.CleanupEditSession(True)
                    Return Nothing
                End If
            End If

            If Not messages Is Nothing Then
                messages.AddMessage("Identifying flow splits")
            End If
            ' Second phase: follow each queued line downstream and give every reached line a
            ' FromElev lower than the line above it.
            streamWithoutUpStream.Reset()
            Dim fTemp As IFeature = streamWithoutUpStream.Next
            ' Each pass removes the line just walked, then Reset/Next takes whatever is now first,
            ' so branches added during a walk are also walked, and the loop ends only when the set
            ' is empty.
            Do Until fTemp Is Nothing
                Dim elevationUp As Long = streamElevations.Item(Val(fTemp.OID))
                Dim idUp As Long = fTemp.OID
                Dim lineArr As ArrayList = StreamIDUp.Item(Val(fTemp.OID))

                Dim lineUpcount As Long = lineArr.Count
                ' idUp serves only as a stop flag; the walk moves by replacing lineArr with the
                ' downstream list of the chosen continuation line.
                Do While idUp <> -1
                    Dim sameElev As Long = 0
                    Dim otherId As Long = 0
                    Dim fUpcount As Long = lineUpcount - 1

                    ' The first downstream line not already queued becomes the continuation; each
                    ' further one is queued as a new walk start at one drop lower. E.g. with
                    ' current elevation 1000, drop 1 and lines B then C leaving the node, B is
                    ' followed and C is queued at 999.
                    For i As Integer = 0 To fUpcount
                        Dim fTemp1 As IFeature = lineArr.Item(i)
                        If Not streamWithoutUpStream.Find(fTemp1) Then
                            sameElev = sameElev + 1
                            If sameElev > 1 Then
                                streamWithoutUpStream.Add(fTemp1)
                                streamElevations.Remove(Val(fTemp1.OID))
                                streamElevations.Add(Val(fTemp1.OID), elevationUp - dropElevation)
                            Else
                                otherId = fTemp1.OID
                            End If
                        End If
                    Next
                    ' A line already reached by an earlier walk keeps its elevation if that is
                    ' lower than the current one; otherwise it gets current minus drop. E.g.
                    ' current 998 and stored 990 gives 990; stored 999 gives 997. Either way the
                    ' walk continues from the new value.
                    If otherId <> 0 Then
                        Dim elevationTemp As Long
                        If streamElevations.ContainsKey((Val(otherId))) Then
                            elevationTemp = streamElevations.Item(Val(otherId))
                            If elevationTemp >= elevationUp Then
                                elevationTemp = elevationUp - dropElevation
                            End If
                            elevationUp = elevationTemp
                            streamElevations.Remove(Val(otherId))
                        Else
                            elevationTemp = elevationUp - dropElevation
                            elevationUp = elevationTemp
                        End If
                        streamElevations.Add(Val(otherId), elevationTemp)
                        lineArr = StreamIDUp.Item(Val(otherId))
                        lineUpcount = lineArr.Count
                        ' A line with nothing downstream ends this walk.
                        If lineUpcount = 0 Then                                               'no upstream link
                            idUp = -1
                        End If
                    Else
                        idUp = -1
                    End If
                Loop
                ' Removal ensures this start line is not walked again by the Reset/Next below.
                streamWithoutUpStream.Remove(fTemp)
                streamWithoutUpStream.Reset()
                fTemp = streamWithoutUpStream.Next
            Loop

            If Not trackcancel Is Nothing Then
                If Not (trackcancel.[Continue]()) Then
                    pGPUtilities.CleanupEditSession(True)
                    Return Nothing
                End If
            End If

            If Not messages Is Nothing Then
                messages.AddMessage("Assigning stream slopes")
            End If

            ' Third phase: write FromElev for each line that received an elevation, and copy it as
            ' ToElev onto the lines ending at its start, so that elevations match at shared nodes.
            Dim feature_count As Long = 0
            Dim streamKeys As Collections.ICollection = streamElevations.Keys
            For Each streamId As Object In streamKeys
                feat = lineFC.GetFeature(streamId)
                feat.Value(fromElevField) = streamElevations.Item(streamId)
                Dim lineArr As ArrayList = StreamIDUp.Item(Val(feat.OID))
                ' A line with no downstream line has no neighbour to supply its ToElev, so it gets
                ' its own FromElev minus one drop.
                If lineArr.Count = 0 Then
                    feat.Value(toElevField) = streamElevations.Item(streamId) - dropElevation
                End If
                feat.Store()

                Dim LineDownStreamArr As ArrayList = streamIDDown.Item(Val(feat.OID))
                For i As Integer = 0 To LineDownStreamArr.Count - 1
                    feat = LineDownStreamArr(i)
                    ' The line is fetched again with GetFeature so that the store goes to a fresh
                    ' feature and not the object kept from the first phase's cursor.
                    feat = lineFC.GetFeature(feat.OID)
                    feat.Value(toElevField) = streamElevations.Item(streamId)
                    feat.Store()
                Next

                feature_count = feature_count + 1
                ' Counts lines, not stores; every 100 lines the session is committed and reopened
                ' to bound the size of one edit operation.
                If (feature_count = 100) Then
                    pGPUtilities.CleanupEditSession(False)
                    pGPUtilities.SetupEditSession(lineFC)
                    feature_count = 0
                End If
            Next
            ' Commits the last partial batch; the function then ends without a Return and yields
            ' Nothing.
            pGPUtilities.CleanupEditSession(False)

        Catch ex As Exception
            'clean up
            pGPUtilities.CleanupEditSession(True)

            'catch exception
            exMessage = ex.ToString()
            ' The same exception text goes to both exMessage and the return value, after the open
            ' edits are aborted.
            Return ex.ToString()
        End Try

    End Function

    ''' <summary>
    ''' Samples every stream line into EditPoints (DEM value in ELEVOLD, stream elevation in
    ''' ELEVNEW), rasterizes ELEVNEW and merges it into the DEM, saving the result as the StrSlpDEM
    ''' grid. Returns Nothing on failure, cancel or null elevations, with exMessage set for failures
    ''' and null elevations.
    ''' </summary>
    Public Shared Function BurnStreamSlope(ByVal apLayers As ApFramework.ApLayers, _
            ByVal stepsize As Double, _
            ByVal startElevation As Double, _
            ByRef trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, _
            ByRef messages As ESRI.ArcGIS.Geodatabase.IGPMessages, _
            ByRef exMessage As String) As ESRI.ArcGIS.Geodatabase.IRasterDataset

        Dim pFeatureCursor As IFeatureCursor = Nothing
        Dim newRasterEnv As IRasterAnalysisEnvironment = Nothing
        Dim pGPUtilities As ESRI.ArcGIS.Geoprocessing.IGPUtilities2 = Nothing
        Dim dataset_naming_strimgSlopeBurn As String = Nothing
        Dim inputCurFeatureBuffer As ESRI.ArcGIS.Geodatabase.IFeatureCursor = Nothing
        Dim inputEditFeatureBuffer As ESRI.ArcGIS.Geodatabase.IFeatureBuffer = Nothing
        'get gdb and grid dem
        Dim dbHelper As New GDBHelper
        Try

            pGPUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilities
            ' Layers are looked up by tag; DEM, StrSlpDEM, Stream and EditPoints must all be
            ' present in apLayers.
            Dim demRasterLayer As IRasterLayer = CType(apLayers.GetApLayerByTagName("DEM").pLayer, IRasterLayer)
            Dim demDs As IGeoDataset = demRasterLayer.Raster
            Dim apStrmslpDem As ApLayer = apLayers.GetApLayerByTagName("StrSlpDEM")

            'Get apstreamlayer
            Dim apStreamLayer As ApFramework.ApLayer = apLayers.GetApLayerByTagName("Stream")
            Dim pFC As IFeatureClass = CType(apStreamLayer.pLayer, IFeatureLayer).FeatureClass
            ' Field indexes are refreshed against the actual feature class before the indexes are
            ' read below.
            apStreamLayer.Fields.UpdateFieldsIndex(pFC)

            'Get index of Stream layer fields
            Dim fromElevFieldStream As Long = apStreamLayer.Fields.GetApFieldByTagName("FROMELEV").index
            Dim toElevFieldStream As Long = apStreamLayer.Fields.GetApFieldByTagName("TOELEV").index

            'Get apEditpoint layer
            Dim apEditLayer As ApFramework.ApLayer = apLayers.GetApLayerByTagName("EditPoints")
            Dim pFC_EditLayer As IFeatureClass = CType(apEditLayer.pLayer, IFeatureLayer).FeatureClass
            apEditLayer.Fields.UpdateFieldsIndex(pFC_EditLayer)

            'Get index of edit layer fields
            Dim elevOldFieldEdit As Long = apEditLayer.Fields.GetApFieldByTagName("ELEVOLD").index
            Dim elevNewFieldEdit As Long = apEditLayer.Fields.GetApFieldByTagName("ELEVNEW").index

            Dim demDsExtent As ESRI.ArcGIS.Geometry.IEnvelope = demDs.Extent
            Dim demDsMinx, demDsMaxx, demDsMiny, demDsMaxy As Double
            demDsExtent.QueryCoords(demDsMinx, demDsMiny, demDsMaxx, demDsMaxy)
            Dim pRasterProps As ESRI.ArcGIS.DataSourcesRaster.IRasterProps = CType(demDs, ESRI.ArcGIS.DataSourcesRaster.IRasterProps)
            Dim demCellsize As Double = RasterHelper.GetMeanCellSize(CType(demDs, IRaster), exMessage)
            ' stepsize is given in cells and becomes map units here; e.g. 0.5 with a 10-unit cell
            ' samples every 5 units.
            stepsize = stepsize * demCellsize

            Dim demIdentify As IIdentify = CType(demRasterLayer, IIdentify)


            'start edit session
            pGPUtilities.SetupEditSession(pFC_EditLayer)
            ' Buffered insert cursor; features are written on Flush, which happens every 5000
            ' stream lines and once at the end.
            inputCurFeatureBuffer = pFC_EditLayer.Insert(True)

            Dim points_new_feature_count As Long = 0

            Dim valArr As ESRI.ArcGIS.esriSystem.IArray
            Dim identFeature As ESRI.ArcGIS.Geometry.IPoint
            Dim curLine, Cur_Sub_Line As ESRI.ArcGIS.Geometry.ICurve
            Dim pPoint_from As ESRI.ArcGIS.Geometry.IPoint
            Dim pPoint_to As ESRI.ArcGIS.Geometry.IPoint
            Dim resultst As String
            Dim elevOld As Object
            Dim elevTo As Object
            Dim currentID As String
            Dim lineLength, posLength, elevStart, elevEnd, avg, average_edit, dElev As Double
            Dim pPoint_to_sub As ESRI.ArcGIS.Geometry.IPoint
            Dim b_same_cell, bAdded As Boolean

            ' hashCoords holds point keys already inserted, so a shared node or sample is written
            ' once; hashCalArr holds the elevation chosen per DEM cell, keyed by column_row.
            Dim hashCoords As New Hashtable
            Dim hashCalArr As New Hashtable
            pFeatureCursor = pFC.Search(Nothing, False)
            Dim pFeature As IFeature = pFeatureCursor.NextFeature
            If Not messages Is Nothing Then
                messages.AddMessage("Interpolating elevation and creating edit points...")
            End If
            Do While Not pFeature Is Nothing

                points_new_feature_count = points_new_feature_count + 1
                curLine = pFeature.ShapeCopy
                lineLength = curLine.Length

                pPoint_from = curLine.FromPoint
                elevOld = pFeature.Value(fromElevFieldStream)

                pPoint_to = curLine.ToPoint
                elevTo = pFeature.Value(toElevFieldStream)

                ' Null elevations mean AssignStreamSlope has not run or did not reach this line;
                ' the edit session is aborted and nothing is kept.
                If IsDBNull(elevOld) Then
                    exMessage = "Null value found for From Elevation field. Run Assign Stream Slope first and try again! "
                    pGPUtilities.CleanupEditSession(True)
                    Return Nothing
                End If
                If IsDBNull(elevTo) Then
                    exMessage = "Null value found for To Elevation field. Run Assign Stream Slope first and try again! "
                    pGPUtilities.CleanupEditSession(True)
                    Return Nothing
                End If

                ' E.g. X 1234.5 and Y 678.123 give "1234.50678.12", so two points that round to
                ' the same hundredths share one key.
                resultst = Format(pPoint_from.X, "0.00") & Format(pPoint_from.Y, "0.00") 'resultst is string that converts x and y values of point into strings and uses them together to create a unique id for each point
                If hashCoords.ContainsKey(resultst) = False Then
                    inputEditFeatureBuffer = pFC_EditLayer.CreateFeatureBuffer

                    ' Shape and ELEVOLD are set only when the DEM identify returns a numeric
                    ' value, while ELEVNEW is always set from FromElev.
                    valArr = demIdentify.Identify(pPoint_from)
                    If Not valArr Is Nothing Then
                        Dim s As String = (CType(valArr.Element(0), IRasterIdentifyObj)).MapTip
                        If (IsNumeric(s)) Then
                            identFeature = New ESRI.ArcGIS.Geometry.Point
                            identFeature.PutCoords(pPoint_from.X, pPoint_from.Y)
                            inputEditFeatureBuffer.Shape = identFeature
                            inputEditFeatureBuffer.Value(elevOldFieldEdit) = CDbl(s)
                        End If
                    End If
                    inputEditFeatureBuffer.Value(elevNewFieldEdit) = elevOld

                    inputCurFeatureBuffer.InsertFeature(inputEditFeatureBuffer)
                    hashCoords.Add(resultst, resultst)
                End If

                Dim spatialFilter As ESRI.ArcGIS.Geodatabase.ISpatialFilter = New ESRI.ArcGIS.Geodatabase.SpatialFilterClass
                spatialFilter.Geometry = pPoint_to
                spatialFilter.GeometryField = "SHAPE"
                spatialFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                ' The intersect count includes this line itself, so 1 means no other stream line
                ' touches its end, and only then is the end point written here.
                Dim m As Long = pFC.FeatureCount(spatialFilter)
                If (m = 1) Then

                    resultst = Format(pPoint_to.X, "0.00") & Format(pPoint_to.Y, "0.00") 'resultst is string that converts x and y values of point into strings and uses them together to create a unique id for each point
                    If hashCoords.ContainsKey(resultst) = False Then
                        inputEditFeatureBuffer = pFC_EditLayer.CreateFeatureBuffer

                        valArr = demIdentify.Identify(pPoint_to)
                        If Not valArr Is Nothing Then
                            Dim s As String = (CType(valArr.Element(0), IRasterIdentifyObj)).MapTip
                            If (IsNumeric(s)) Then
                                identFeature = New ESRI.ArcGIS.Geometry.Point
                                identFeature.PutCoords(pPoint_to.X, pPoint_to.Y)
                                inputEditFeatureBuffer.Shape = identFeature
                                inputEditFeatureBuffer.Value(elevOldFieldEdit) = CDbl(s)
                            End If
                        End If
                        inputEditFeatureBuffer.Value(elevNewFieldEdit) = elevTo

                        inputCurFeatureBuffer.InsertFeature(inputEditFeatureBuffer)
                        hashCoords.Add(resultst, resultst)
                    End If
                End If
                ' Elevation change per unit length along the line; e.g. FromElev 100, ToElev 90
                ' over 50 units gives -0.2, so a point 10 units along is at 98.
                dElev = (elevTo - elevOld) / lineLength
                ' Sampling starts half a step in, so each sample lies mid-step;
                ' Cur_Sub_Line.ToPoint is the point at distance posLength along the line.
                posLength = stepsize / 2
                curLine.GetSubcurve(0, posLength, False, Cur_Sub_Line)
                elevStart = 0
                elevEnd = 0
                average_edit = 0
                Do Until posLength >= lineLength
                    elevStart = 0
                    elevEnd = 0
                    ' Samples falling in the same DEM cell as either end point are skipped,
                    ' because those cells already got an end point with an exact elevation.
                    b_same_cell = RasterHelper.CheckSameCell(demDsMinx, demDsMaxy, pPoint_from, Cur_Sub_Line.ToPoint, demCellsize, exMessage)
                    If Not b_same_cell Then
                        b_same_cell = RasterHelper.CheckSameCell(demDsMinx, demDsMaxy, pPoint_to, Cur_Sub_Line.ToPoint, demCellsize, exMessage)
                    End If
                    If Not b_same_cell Then
                        Dim disPos As Double
                        Dim pPoints As ESRI.ArcGIS.Geometry.IPoint
                        Dim bElevSame As Boolean
                        Dim pCur_Sub_Line As ESRI.ArcGIS.Geometry.ICurve
                        disPos = posLength
                        bElevSame = True
                        ' Steps ahead while the next position stays in the sample's cell, adding
                        ' the linear elevation at each step's start and moving posLength past
                        ' those steps. E.g. if only one further step is in the cell, the average
                        ' covers posLength and posLength+stepsize.
                        Do While bElevSame
                            disPos = disPos + stepsize
                            curLine.GetSubcurve(0, disPos, False, pCur_Sub_Line)
                            bElevSame = RasterHelper.CheckSameCell(demDsMinx, demDsMaxy, pCur_Sub_Line.ToPoint, Cur_Sub_Line.ToPoint, demCellsize, exMessage)
                            If bElevSame Then
                                posLength = posLength + stepsize
                            End If
                            elevEnd = elevEnd + ((dElev * (disPos - stepsize)) + elevOld)
                            elevStart = elevStart + 1
                        Loop
                        average_edit = elevEnd / elevStart

                        Dim column, row As Long
                        Dim upCell As Double
                        ' Column and row of the sample's DEM cell, used as the hashCalArr key.
                        exMessage = RasterHelper.ReturnIJofPixelBlock(demDsMinx, demDsMaxy, Cur_Sub_Line.ToPoint, demCellsize, column, row, exMessage)
                        Dim cellCol_Row As String = column & "_" & row
                        ' If another line already set this cell, the new point takes the lower of
                        ' the two averages. The cell key joins column and row with a separator.
                        If hashCalArr.ContainsKey(cellCol_Row) Then
                            upCell = CType(hashCalArr(cellCol_Row), Double)
                            hashCalArr.Remove(cellCol_Row)
                            If (upCell < average_edit) Then
                                average_edit = upCell
                            End If
                        End If
                        hashCalArr.Add(cellCol_Row, average_edit)

                        pPoints = New ESRI.ArcGIS.Geometry.Point
                        pPoints.PutCoords(Cur_Sub_Line.ToPoint.X, Cur_Sub_Line.ToPoint.Y)
                        resultst = Format(pPoints.X, "0.00") & Format(pPoints.Y, "0.00") 'resultst is string that converts x and y values of point into strings and uses them together to create a unique id for each point
                        ' A sample whose rounded coordinates were already written is not inserted
                        ' again, so a lowered hashCalArr value only takes effect for points
                        ' inserted later.
                        If hashCoords.ContainsKey(resultst) = False Then
                            inputEditFeatureBuffer = pFC_EditLayer.CreateFeatureBuffer
                            inputEditFeatureBuffer.Shape = pPoints
                            valArr = demIdentify.Identify(Cur_Sub_Line.ToPoint)
                            If Not valArr Is Nothing Then
                                Dim s As String = (CType(valArr.Element(0), IRasterIdentifyObj)).MapTip
                                If (IsNumeric(s)) Then
                                    inputEditFeatureBuffer.Value(elevOldFieldEdit) = CDbl(s)
                                End If
                            End If

                            inputEditFeatureBuffer.Value(elevNewFieldEdit) = average_edit
                            inputCurFeatureBuffer.InsertFeature(inputEditFeatureBuffer)
                            hashCoords.Add(resultst, resultst)
                        End If
                        elevStart = 0
                        elevEnd = 0
                    End If

                    ' Moves to the next sample; the inner walk may already have pushed posLength
                    ' past the steps it merged.
                    posLength = posLength + stepsize
                    curLine.GetSubcurve(0, posLength, False, Cur_Sub_Line)
                    average_edit = 0
                    avg = average_edit
                Loop

                ' Every 5000 stream lines the buffered points are flushed and cancellation is
                ' checked; a cancel aborts the edit session.
                If points_new_feature_count = 5000 Then
                    inputCurFeatureBuffer.Flush()
                    points_new_feature_count = 0
                    If Not trackcancel Is Nothing Then
                        If Not (trackcancel.[Continue]()) Then
                            pGPUtilities.CleanupEditSession(True)
                            Return Nothing
                        End If
                    End If
                End If

                pFeature = pFeatureCursor.NextFeature
            Loop

            ' The points are flushed and the edit session committed only after all lines are
            ' sampled and a final cancel check passes.
            If Not pFeatureCursor Is Nothing Then
                Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
            If Not trackcancel Is Nothing Then
                If Not (trackcancel.[Continue]()) Then
                    pGPUtilities.CleanupEditSession(True)
                    Return Nothing
                End If
            End If
            If Not inputCurFeatureBuffer Is Nothing Then
                inputCurFeatureBuffer.Flush()
            End If
            pGPUtilities.CleanupEditSession(False)
            If Not inputCurFeatureBuffer Is Nothing Then
                Marshal.ReleaseComObject(inputCurFeatureBuffer)
                inputCurFeatureBuffer = Nothing
            End If
            If Not inputEditFeatureBuffer Is Nothing Then
                Marshal.ReleaseComObject(inputEditFeatureBuffer)
                inputEditFeatureBuffer = Nothing
            End If

            'now we use flow to bum in the elevation by steps

            If Not messages Is Nothing Then
                messages.AddMessage("Converting edit points to raster...")
            End If

            'Convert EditPoints to raster
            Dim fcd As IFeatureClassDescriptor
            Dim elevPoints As IGeoDataset

            ' The raster analysis environment is set from the DEM, so the point raster aligns with
            ' DEM cells; the previous environment is restored in Finally.
            newRasterEnv = RasterHelper.SetNewDefaultEnvironment(demDs, exMessage, Nothing)

            fcd = New FeatureClassDescriptor
            ' Only the ELEVNEW field is rasterized; cells with no edit point become NoData.
            fcd.Create(pFC_EditLayer, Nothing, "ELEVNEW")

            Dim rasConvert As IRasterConvertHelper = New RasterConvertHelper
            elevPoints = rasConvert.ToRaster1(fcd, "GRID", newRasterEnv)

            If Not trackcancel Is Nothing Then
                If Not (trackcancel.[Continue]()) Then
                    Return Nothing
                End If
            End If

            'now burn in the elevation
            If Not messages Is Nothing Then
                messages.AddMessage("Burning slope")
            End If

            Dim rasterMakerOp As IRasterMakerOp = New RasterMakerOpClass

            ' The burn shifts stream elevations so that startElevation maps to the DEM minimum:
            ' result = demMin - (startElevation - ELEVNEW). E.g. min 50, start 1000 and ELEVNEW
            ' 990 give 40.
            Dim minElevation As Double = RasterHelper.GetRasterStatistics(CType(demDs, IRaster), exMessage).Minimum
            Dim demStartEle, demMin As IGeoDataset
            demStartEle = rasterMakerOp.MakeConstant(startElevation, True)
            demMin = rasterMakerOp.MakeConstant(minElevation, True)

            Dim rasMathOp As IMathOp = New RasterMathOps
            Dim pElevDif As IGeoDataset = rasMathOp.Minus(demStartEle, elevPoints)

            Dim pElevDifBurned, pElevDifBurnedCon, pElevDifBurnedNoNull, pElevDifBurnedPlus1, pNullPointRas As IGeoDataset
            pElevDifBurned = rasMathOp.Minus(demMin, pElevDif)
            Dim ConOp As IConditionalOp = New RasterConditionalOp
            Dim logicalOpIsNull As ESRI.ArcGIS.SpatialAnalyst.ILogicalOp = New RasterMathOps
            Dim elevNew_IsNull_RasDs, demDEM_IsNull_RasDs As ESRI.ArcGIS.Geodatabase.IGeoDataset

            'Flag null values as NOT 1 to remain unchanged and value of 1 for cells to be burned

            elevNew_IsNull_RasDs = logicalOpIsNull.IsNull(elevPoints)

            ' Cells without an edit point keep the DEM value; cells with a point take the burned
            ' value.
            pElevDifBurnedCon = ConOp.Con(elevNew_IsNull_RasDs, demDs, pElevDifBurned)

            minElevation = RasterHelper.GetRasterStatistics(CType(pElevDifBurnedCon, IRaster), exMessage).Minimum
            ' A negative minimum raises the whole raster; e.g. min -3.4 gives Int -4, minus 10 is
            ' -14, so 14 is added and the minimum becomes 10.6.
            If minElevation < 0 Then
                minElevation = Abs(Int(minElevation) - 10)
                pElevDifBurnedPlus1 = rasMathOp.Plus(CType(pElevDifBurnedCon, IGeoDataset), rasterMakerOp.MakeConstant(minElevation, False))
            Else
                pElevDifBurnedPlus1 = pElevDifBurnedCon
            End If
            demDEM_IsNull_RasDs = logicalOpIsNull.IsNull(demDs)

            ' Where the DEM is NoData, the DEM value is taken again, so the burned grid keeps the
            ' DEM's NoData cells.
            pNullPointRas = ConOp.Con(demDEM_IsNull_RasDs, demDs, pElevDifBurnedPlus1)

            dbHelper.GetApLayerFullPath(apStrmslpDem, dataset_naming_strimgSlopeBurn)
            ' The grid is saved at the path GDBHelper gives for the StrSlpDEM layer and is
            ' returned as the function result.
            BurnStreamSlope = RasterHelper.MakePermanentGrid(CType(pNullPointRas, IRaster), dataset_naming_strimgSlopeBurn, apStrmslpDem.Name, True, exMessage)


        Catch ex As Exception
            'clean up
            If Not pGPUtilities Is Nothing Then
                pGPUtilities.CleanupEditSession(True)
            End If

            'catch exception
            exMessage = ex.ToString()
            Return Nothing

        Finally

            'clean up
            If Not (pFeatureCursor Is Nothing) Then
                Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If

            If Not (inputCurFeatureBuffer Is Nothing) Then
                Marshal.ReleaseComObject(inputCurFeatureBuffer)
                inputCurFeatureBuffer = Nothing
            End If

            If Not inputEditFeatureBuffer Is Nothing Then
                Marshal.ReleaseComObject(inputEditFeatureBuffer)
                inputEditFeatureBuffer = Nothing
            End If

            If Not newRasterEnv Is Nothing Then
                newRasterEnv.RestoreToPreviousDefaultEnvironment()
            End If
        End Try

    End Function

End Class
