' Cleans up hydrography line data and derives point data from lines. RemoveZeroLengthLines reads
' every line at or below a length threshold into memory and deletes those lines. It then
' reconnects each upstream line to the removed line's ToNode and NextDownID, sets QC flags, and
' moves the removed line's flow-direction table entries onto the upstream line. CleanUpRightAngle
' edits shapes in place to drop short right-angle vertices, and the two polyline helpers test
' intersection and disjointness with fallbacks when the geometry operation throws.
' GenerateHydroRiverPoints empties a point class and refills it inside an edit session, writing
' one flow-direction point per line vertex.
Imports System.Runtime.InteropServices.Marshal

Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Catalog

Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.PRIREFEN.ApFramework

Partial Public Class ArcHydroOp

    ''' <summary>
    ''' remove lines with length &lt;= dLength ( default 1e-11)
    ''' remove entries for these lines from pTableFS that has FEATUREID and NEXTDOWNID
    ''' these zero length lines typically cause many problem
    ''' </summary>
    ''' <param name="dlFC">Drainage line feature class </param>
    ''' <param name="dLength">cut up length</param>
    ''' <param name="pTableFS">Optional FlowDir Table</param>
    ''' <returns>number of zero-length lines removed</returns>
    Public Shared Function RemoveZeroLengthLines(ByVal dlFC As IFeatureClass, Optional ByVal dLength As Double = 0.00000000001, _
                                                 Optional ByVal pTableFS As ITable = Nothing, _
                                                 Optional ByRef trackcancel As ITrackCancel = Nothing, _
                                                 Optional ByRef messages As IGPMessages = Nothing, Optional ByVal DebugLevel As Integer = 0) As Integer
        Dim FCCount As Integer, pFeature As IFeature
        Dim pFCursor As IFeatureCursor = Nothing
        Dim pQf As IQueryFilter

        Dim lFromNodeIDX As Integer, lToNodeIDX As Integer, lFeatureID As Integer
        Dim lNextDownIDX As Integer, lHydroIDX As Integer, lQCIDX As Integer = -1
        Dim lNextDownID As Integer
        Dim pCursor As ICursor = Nothing, pRow As IRow, pQf2 As IQueryFilter
        Dim strNodeName As String, zeroLines As List(Of ZeroLengthLine), zeroLine As ZeroLengthLine
        Dim nextDownIDs As List(Of Integer)
        Dim nextDownID As Integer
        Dim nextDownFeature As IFeature
        Dim lFeatureIDIdx As Integer
        Dim HydroID As Integer
        Dim pds As IDataset

        Try
            Dim qf As New QueryFilterClass()
            ' The threshold is joined into the SQL as text, so the filter depends on how the
            ' Double converts to a string and on the data source accepting that form.
            qf.WhereClause = dlFC.LengthField.Name & " <= " & dLength
            pQf = qf
            ' QCVALUE is optional; FindField gives -1 when it is absent, and every QC update below
            ' is guarded by lQCIDX >= 0.
            lQCIDX = dlFC.Fields.FindField("QCVALUE")
            FCCount = dlFC.FeatureCount(pQf)
            ' With nothing to remove, the method returns before any edit; otherwise this count is
            ' also the final return value, whatever is rewired later.
            If FCCount <= 0 Then Return FCCount 'no need to do anything
            ApConfig.ShowMsgGP(messages, "Cleaning up " & FCCount & _
                   " zero-length lines from " & dlFC.AliasName & " layer.", False, True, Nothing, 3)
            'here save them into a list as delete is not working for the time being
            'should remove all zero-length lines from the dlFC for now as it is general NHD cleanup operation
            zeroLines = New List(Of ZeroLengthLine)()
            ' Holds whichever to-node field name actually exists, because the upstream search
            ' below builds its where clause from this name.
            strNodeName = "TO_NODE"
            Try
                ' The flow-table field indexes and pds are only set when a table is passed, so
                ' every later use of them sits behind a pTableFS check.
                If pTableFS IsNot Nothing Then
                    lFeatureID = pTableFS.Fields.FindField("FEATUREID")
                    lNextDownID = pTableFS.Fields.FindField("NEXTDOWNID")
                    pds = CType(pTableFS, IDataset)
                End If
                lFromNodeIDX = dlFC.Fields.FindField("FROM_NODE")
                lToNodeIDX = dlFC.Fields.FindField("TO_NODE")
                ' Fallback to the spellings without an underscore when the first names are not
                ' found.
                If lFromNodeIDX < 0 Then lFromNodeIDX = dlFC.Fields.FindField("FROMNODE")
                If lToNodeIDX < 0 Then
                    lToNodeIDX = dlFC.Fields.FindField("TONODE")
                    strNodeName = "TONODE"
                End If
                lHydroIDX = dlFC.Fields.FindField("HYDROID")
                lNextDownIDX = dlFC.Fields.FindField("NEXTDOWNID")
                lFeatureIDIdx = dlFC.Fields.FindField("FEATUREID")
                pFCursor = dlFC.Search(pQf, False)
                pFeature = pFCursor.NextFeature
                While Not pFeature Is Nothing
                    zeroLine = New ZeroLengthLine
                    ' FeatureID is optional; if the read fails, the ZeroLengthLine keeps its
                    ' default value and the loop goes on.
                    If lFeatureIDIdx >= 0 Then
                        Try
                            zeroLine.FeatureID = pFeature.Value(lFeatureIDIdx)
                        Catch ex As Exception

                        End Try
                    End If
                    ' These four fields are read without index checks; a missing field throws, and
                    ' the exception reaches the outer handler before anything has been deleted.
                    zeroLine.FromNode = pFeature.Value(lFromNodeIDX)
                    zeroLine.ToNode = pFeature.Value(lToNodeIDX)
                    zeroLine.HydroID = pFeature.Value(lHydroIDX)
                    zeroLine.NextDownID = pFeature.Value(lNextDownIDX)
                    zeroLines.Add(zeroLine)
                    pFeature = pFCursor.NextFeature
                End While
            Catch ex As Exception
                ' Rethrown so that a failed read aborts the method before the delete below runs;
                ' the Finally still releases the cursor.
                Throw
            Finally
                If Not pFCursor Is Nothing Then
                    ReleaseComObject(pFCursor)
                    pFCursor = Nothing
                End If

            End Try
            ' The delete comes only after every attribute has been copied, because the rows can't
            ' be read once they are gone; it uses the same filter as the count and the search.
            CType(dlFC, ITable).DeleteSearchedRows(pQf)
            Dim modifiedCount As Integer
            modifiedCount = 0
            ' For each removed line: move its flow-table entries, then patch every line that flows
            ' into it.
            If zeroLines IsNot Nothing AndAlso zeroLines.Count > 0 Then
                For Each zeroLine In zeroLines
                    If Not pTableFS Is Nothing Then 'remove entries from FS table
                        Dim qf2 As New QueryFilterClass()
                        ' Flow-table rows are keyed by the removed line's HydroID in FEATUREID;
                        ' their NEXTDOWNID values are collected before the rows are deleted so
                        ' they can be reassigned to the upstream line.
                        qf2.WhereClause = "FEATUREID=" & zeroLine.HydroID
                        pQf2 = qf2
                        nextDownIDs = New List(Of Integer)
                        Try
                            pCursor = pTableFS.Search(pQf2, False)
                            pRow = pCursor.NextRow
                            While Not pRow Is Nothing
                                nextDownIDs.Add(pRow.Value(lNextDownID))
                                pRow = pCursor.NextRow
                            End While
                        Catch ex As Exception
                        Finally
                            If Not pCursor Is Nothing Then
                                ReleaseComObject(pCursor)
                                pCursor = Nothing
                            End If
                        End Try
                        ' Runs even when the search above failed, because that catch is empty.
                        pTableFS.DeleteSearchedRows(pQf2)
                        ApConfig.ShowMsgGP(messages, "Delete entries from " & pds.Name & " where " & pQf2.WhereClause, True, False, Nothing, 3)
                    End If
                    Dim qf3 As New QueryFilterClass()
                    ' Upstream lines are those whose to-node equals the removed line's from-node.
                    ' Example: removed line HydroID 50 has FromNode 7, ToNode 9 and NextDownID 60;
                    ' a line with TO_NODE 7 becomes TO_NODE 9 with NEXTDOWNID 60, bypassing 50.
                    qf3.WhereClause = strNodeName & "=" & zeroLine.FromNode
                    ' Reusing pQf is possible here because the length filter is no longer needed
                    ' once the delete has run.
                    pQf = qf3
                    pFCursor = dlFC.Search(pQf, False)
                    pFeature = pFCursor.NextFeature
                    While Not pFeature Is Nothing
                        ' Counts upstream features edited across all removed lines; it is only
                        ' used in the progress messages.
                        modifiedCount += 1
                        'modify pFeature
                        HydroID = pFeature.Value(lHydroIDX)
                        pFeature.Value(lToNodeIDX) = zeroLine.ToNode
                        pFeature.Value(lNextDownIDX) = zeroLine.NextDownID
                        If lQCIDX >= 0 Then
                            ' Concatenating with "" turns a null QC value into an empty string, so
                            ' the flag is written directly. Otherwise it is added only when bit
                            ' 128 is clear, so running the method again doesn't add the flag a
                            ' second time.
                            If "" & pFeature.Value(lQCIDX) = "" Then
                                pFeature.Value(lQCIDX) = ApConfig.RiverQC.DownStreamLineRemoved
                            ElseIf (CInt(pFeature.Value(lQCIDX)) And 128) <> 128 Then 'if the value for DownStreamLineRemoved is not set to 1 then set it here
                                pFeature.Value(lQCIDX) += ApConfig.RiverQC.DownStreamLineRemoved
                            End If
                        End If

                        ' The upstream feature is stored before the downstream line is touched, so
                        ' a failure while flagging the downstream line can't lose this edit.
                        pFeature.Store()
                        If lQCIDX >= 0 Then
                            Try
                                ' Flags the line below the removed one; this runs once per
                                ' upstream feature, and the bit test keeps the flag from being
                                ' added twice. Lookup errors are ignored.
                                nextDownFeature = ApConfig.GetRowByID(CType(dlFC, ITable), zeroLine.NextDownID, "HYDROID")
                                If Not nextDownFeature Is Nothing Then
                                    If "" & nextDownFeature.Value(lQCIDX) = "" Then
                                        nextDownFeature.Value(lQCIDX) = ApConfig.RiverQC.UpStreamLineRemoved
                                    ElseIf (nextDownFeature.Value(lQCIDX) And ApConfig.RiverQC.UpStreamLineRemoved) <> ApConfig.RiverQC.UpStreamLineRemoved Then 'if the value for UpStreamLineRemoved is not set to 1 then set it here
                                        nextDownFeature.Value(lQCIDX) += ApConfig.RiverQC.UpStreamLineRemoved
                                    End If
                                    nextDownFeature.Store()
                                End If
                            Catch ex As Exception

                            End Try
                        End If
                        ApConfig.ShowMsgGP(messages, modifiedCount & " zero-length line removed: FeatureID=" & zeroLine.FeatureID & _
                                                                    ",HydroID=" & zeroLine.HydroID & _
                                                                    ",NextDownID=" & zeroLine.NextDownID & _
                                                                    ",FromNode=" & zeroLine.FromNode & _
                                                                    ",ToNode=" & zeroLine.ToNode, True, False, Nothing, 3)
                        If Not pTableFS Is Nothing AndAlso nextDownIDs.Count > 0 Then 'need to add or update FLOWDIR table
                            For Each nextDownID In nextDownIDs
                                pRow = pTableFS.CreateRow()
                                pRow.Value(lFeatureID) = HydroID
                                pRow.Value(lNextDownID) = nextDownID
                                pRow.Store()
                                If lQCIDX >= 0 Then
                                    Try
                                        ' Each flow-table target also receives the
                                        ' UpStreamLineRemoved flag, using the same null check and
                                        ' bit test as above.
                                        nextDownFeature = ApConfig.GetRowByID(CType(dlFC, ITable), nextDownID, "HYDROID")
                                        If Not nextDownFeature Is Nothing Then
                                            If "" & nextDownFeature.Value(lQCIDX) = "" Then
                                                nextDownFeature.Value(lQCIDX) = ApConfig.RiverQC.UpStreamLineRemoved
                                            ElseIf (nextDownFeature.Value(lQCIDX) And ApConfig.RiverQC.UpStreamLineRemoved) <> ApConfig.RiverQC.UpStreamLineRemoved Then 'if the value is UpStreamLineRemoved is not set to 1 then set it here
                                                nextDownFeature.Value(lQCIDX) += ApConfig.RiverQC.UpStreamLineRemoved
                                            End If
                                            nextDownFeature.Store()
                                        End If
                                    Catch ex As Exception

                                    End Try
                                End If
                                ApConfig.ShowMsgGP(messages, "Adding record FeatureID=" & HydroID & ", NextDownID=" & nextDownID & " to " & pds.Name, False, False, Nothing, 3)
                            Next
                        End If
                        pFeature = pFCursor.NextFeature
                    End While
                    ' Released for each removed line, because the next loop pass opens a new
                    ' search cursor.
                    ReleaseComObject(pFCursor)
                    pFCursor = Nothing
                Next
            End If
        Catch ex As Exception
            ' Errors after the delete end up here with the edits made so far kept; the error is
            ' only reported as a message, and the method still returns the count.
            If Not pFCursor Is Nothing Then
                ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If
            ApConfig.ShowMsgGP(messages, "RemoveZeroLengthLines: " & ex.Message, True, False, Nothing, 3)
        End Try
        Return FCCount
    End Function
    ''' <summary>
    ''' Returns the point intersection of two polylines. When that throws or is empty, it falls back
    ''' to the one-dimensional overlap, whose polyline vertices are exposed through the same
    ''' IPointCollection. The result is Nothing if both attempts fail.
    ''' </summary>
    Public Shared Function PolylineIntersects(ByVal pPolyline As IPolyline, ByVal pPolyline2 As IPolyline) As IPointCollection
        Dim pPointColl As IPointCollection
        Try
            pPointColl = DirectCast(DirectCast(pPolyline, ITopologicalOperator).Intersect(pPolyline2, esriGeometryDimension.esriGeometry0Dimension), IPointCollection)
        Catch ex As Exception
            pPointColl = Nothing
        End Try
        ' An empty point result leads to the overlap test, so collinear lines that share segments
        ' still give a result.
        If pPointColl Is Nothing OrElse pPointColl.PointCount = 0 Then
            Try
                pPointColl = DirectCast(DirectCast(pPolyline, ITopologicalOperator).Intersect(pPolyline2, esriGeometryDimension.esriGeometry1Dimension), IPolyline)
            Catch ex As Exception
                pPointColl = Nothing
            End Try
        End If

        Return pPointColl
    End Function
    ''' <summary>
    ''' Returns True when the lines are disjoint. If Disjoint throws, it treats an empty or null
    ''' point intersection as disjoint, and it returns False when both tests throw.
    ''' </summary>
    Public Shared Function PolylineDisadjoint(ByVal pPolyline As IPolyline, ByVal pPolyline2 As IPolyline) As Boolean
        Dim pPointColl As IPointCollection
        Try
            Return DirectCast(pPolyline, IRelationalOperator).Disjoint(pPolyline2)
        Catch ex As Exception
            'try intersect result
            Try
                pPointColl = DirectCast(DirectCast(pPolyline, ITopologicalOperator2).Intersect(pPolyline2, esriGeometryDimension.esriGeometry0Dimension), IPointCollection)
                Return pPointColl Is Nothing OrElse pPointColl.PointCount <= 0
            Catch ex2 As Exception
                'Return false in the case of exceptions
            End Try
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Removes interior vertices where the line turns about 90 degrees and the two neighbouring
    ''' vertices are closer than dMaxPointDist, writing changed shapes back through an update
    ''' cursor. Returns False on cancel or on an error outside the per-feature handler.
    ''' </summary>
    Public Shared Function CleanUpRightAngle(ByRef fcRiver As IFeatureClass, ByVal dMaxPointDist As Double, _
                                             ByRef trackcancel As ITrackCancel, ByRef messages As IGPMessages, ByRef exMessage As String, _
                                             Optional ByVal lFeatureCnt As Integer = -1) As Boolean
        Dim polyline As IPolyline
        Dim feature As IFeature
        Dim fCursor As IFeatureCursor = Nothing
        Dim pStepProgessor As IStepProgressor
        ' Tolerance on the dot product of the two segment vectors; it is absolute, so its effect
        ' depends on the coordinate units.
        Dim dFraction As Double = 0.01
        Dim sMsg As String = ""
        Dim iFeature As Integer = 0, Interval As Integer, iVertexRemoved As Integer = 0
        Dim iVertexInit As Integer, iVertexProcessed As Long = 0
        Dim ipoints As IPointCollection, bSuccess As Boolean = True
        Dim p0 As IPoint, p1 As IPoint, p2 As IPoint, i As Integer
        Dim startTick As Long = DateTime.Now.Ticks

        Try
            Try
                Interval = 1
                If Not trackcancel Is Nothing Then
                    pStepProgessor = CType(trackcancel, IStepProgressor)
                    ' The progressor is only set up when the caller gives no count; with a
                    ' supplied count, Interval stays 1 and cancel is checked on every feature.
                    If lFeatureCnt < 0 Then
                        lFeatureCnt = fcRiver.FeatureCount(Nothing)
                        If lFeatureCnt > 100 Then
                            ' Example: 25,000 features gives an Interval of 250, so cancel and the
                            ' progress message are checked every 250 features, about 100 times in
                            ' total.
                            Interval = CInt(lFeatureCnt / 100.0)
                        Else
                            Interval = 1
                        End If
                        With pStepProgessor
                            .MinRange = 0
                            .MaxRange = 100
                            .StepValue = 1
                            .Message = "Cleaning river line vertices with 90 degree turns"
                            .Position = 0
                            .Show()
                        End With
                    End If
                End If
            Catch ex As Exception

            End Try

            ' A Nothing filter makes the update cursor visit every feature in the class.
            fCursor = fcRiver.Update(Nothing, False)
            feature = fCursor.NextFeature
            iFeature = 0

            While Not feature Is Nothing
                Try
                    If iFeature Mod Interval = 0 AndAlso Not trackcancel Is Nothing Then
                        If Not trackcancel.Continue Then
                            exMessage = "Operation cancelled by the user!"
                            ' Returning inside the Try still runs the Finally, which logs the last
                            ' progress text and releases the cursor.
                            Return False
                        End If
                        If Not pStepProgessor Is Nothing Then
                            sMsg = "Cleaning river line vertices with 90 degree turns. " & _
                            iFeature & " of " & lFeatureCnt & _
                            " line processed. vertices processed:removed=" & iVertexProcessed & ":" & iVertexRemoved
                            pStepProgessor.Message = sMsg
                        End If
                    End If

                    polyline = feature.Shape
                    ipoints = polyline
                    iVertexInit = ipoints.PointCount
                    iVertexProcessed += iVertexInit
                    ' Walking backward from the second-to-last vertex to the second means removing
                    ' vertex i leaves i-1 and lower in place. Endpoints are never candidates, and
                    ' later tests use the already thinned shape.
                    For i = iVertexInit - 2 To 1 Step -1
                        'calculate left angle of vertex i
                        p0 = ipoints.Point(i)
                        p1 = ipoints.Point(i - 1)
                        p2 = ipoints.Point(i + 1)
                        ' The first term is the dot product of the incoming vector p0-p1 and the
                        ' outgoing vector p2-p0; near zero means they are perpendicular. Example:
                        ' p1 (0,0), p0 (0,1), p2 (1,1) gives a dot product of 0 and a chord of
                        ' about 1.414, so the vertex is removed when dMaxPointDist is above 1.414.
                        If Math.Abs(((p2.X - p0.X) * (p0.X - p1.X) + (p2.Y - p0.Y) * (p0.Y - p1.Y))) < dFraction AndAlso _
                            Math.Sqrt((p2.X - p1.X) * (p2.X - p1.X) + (p2.Y - p1.Y) * (p2.Y - p1.Y)) < dMaxPointDist Then
                            'intersecting right angle is found so remove the vertex.
                            ipoints.RemovePoints(i, 1)
                            iVertexRemoved += 1
                        End If
                    Next
                    ' Only shapes that lost vertices are written back; per-feature errors are
                    ' swallowed so one bad geometry doesn't stop the run.
                    If iVertexInit - ipoints.PointCount <> 0 Then 'changed
                        feature.Shape = polyline
                        fCursor.UpdateFeature(feature)
                    End If
                Catch ex As Exception
                End Try
                feature = fCursor.NextFeature
                iFeature += 1
            End While
            sMsg = "Cleaning river line vertices with 90 degree turns. " & _
                      iFeature & " of " & lFeatureCnt & _
                      " line processed. vertices processed:removed=" & iVertexProcessed & ":" & iVertexRemoved
        Catch
            ' A bare Catch marks failure; sMsg then still holds the last progress text for the
            ' Finally message.
            bSuccess = False
        Finally
            ' Reports the summary together with the time elapsed since startTick; 10,000,000 ticks
            ' make one second.
            If Not messages Is Nothing Then messages.AddMessage(String.Concat(sMsg, " ds=", ApConfigBasic.GetDSMsg(startTick, -1L, 10000000L, "0.00", "s")))
            If Not fCursor Is Nothing Then
                ReleaseComObject(fCursor)
                fCursor = Nothing
            End If
        End Try
        Return bSuccess
    End Function

    ''' <summary>
    ''' lineIDHash maps a line key to its vertex collection, and hydroIDHash maps the same key to
    ''' the LINKID value. Writes one point for each vertex except the last, coded with the
    ''' eight-direction value toward the next vertex. A line's first vertex is skipped when an
    ''' earlier line already started at the same rounded coordinates.
    ''' </summary>
    Private Shared Function GenerateHydroRiverPoints(ByVal lineIDHash As Hashtable, ByVal rivPointFC As IFeatureClass, _
                                                     ByVal hydroIDHash As Hashtable, ByRef exMessage As String, _
                                                     ByRef trackcancel As ITrackCancel) As Boolean
        Dim pPoint As IPoint
        Dim pGPUTIL As IGPUtilities2
        Dim FDIDX As Long, LINKIDX As Long
        Dim pPointColl As IPointCollection, plid As Long
        Dim j As Long
        Dim ipoint1 As IPoint
        Dim ftrCursorP As IFeatureCursor = Nothing
        Dim nFeatureBuffer As IFeatureBuffer
        Dim sKey As String
        Dim vertexHash As New Dictionary(Of String, String)
        Dim bInsert As Boolean
        Dim pStepProgessor As IStepProgressor
        Dim flowdir As Integer
        Dim bEditSession As Boolean = False

        Try
            pGPUTIL = New GPUtilitiesClass()
            LINKIDX = rivPointFC.FindField("LINKID")
            FDIDX = rivPointFC.FindField("FLOWDIR")
            ' Every existing point is deleted before the edit session opens, so the class holds
            ' only this run's output.
            CType(rivPointFC, ITable).DeleteSearchedRows(Nothing)
            pGPUTIL.SetupEditSession(rivPointFC)
            bEditSession = True
            ' A buffered insert cursor; rows are flushed every 5000 inserts and once more at the
            ' end.
            ftrCursorP = rivPointFC.Insert(True)
            nFeatureBuffer = rivPointFC.CreateFeatureBuffer()
            Dim inserted_count As Long
            inserted_count = 0
            Dim tot_feature As Integer
            tot_feature = lineIDHash.Count
            Try
                If trackcancel IsNot Nothing Then
                    pStepProgessor = CType(trackcancel, IStepProgressor)
                End If
            Catch ex As Exception

            End Try
            If pStepProgessor IsNot Nothing Then
                With pStepProgessor
                    .MinRange = 0
                    .MaxRange = tot_feature
                    .StepValue = 1
                    .Message = "Generating HydroRiverPoints..."
                    .Position = 0
                    .Show()
                End With
            End If

            For Each plid In lineIDHash.Keys
                pPointColl = DirectCast(lineIDHash(plid), IPointCollection)
                ' Ending at PointCount - 2 leaves out the last vertex; a line with fewer than two
                ' points adds nothing.
                For j = 0 To (pPointColl.PointCount - 2) Step 1  'to be consistent with HR line, do not append the last point

                    'insert a point
                    pPoint = pPointColl.Point(j)
                    ' Key is X and Y each rounded to two decimals and joined, e.g. (10.004, 5.1)
                    ' gives "10.005.10"; only first vertices are stored and checked, so duplicates
                    ' are only suppressed among start points.
                    sKey = Format(pPoint.X, "0.00") & Format(pPoint.Y, "0.00")
                    bInsert = False
                    If j = 0 Then
                        If Not vertexHash.ContainsKey(sKey) Then
                            bInsert = True
                        End If
                    Else
                        bInsert = True
                    End If
                    If bInsert Then
                        ipoint1 = pPointColl.Point(j + 1)
                        Dim dx As Double
                        Dim dy As Double
                        dx = ipoint1.X - pPoint.X
                        dy = ipoint1.Y - pPoint.Y

                        Dim angle As Double
                        ' A vertical segment goes to pi/2 when dy is positive and to 3pi/2
                        ' otherwise, which includes a zero-length segment.
                        If dx = 0.0 Then
                            If dy > 0.0 Then
                                angle = Math.PI / 2.0
                            Else
                                angle = Math.PI * 3.0 / 2.0
                            End If
                        Else
                            ' Acos of dx over the segment length gives 0 to pi, and mirroring when
                            ' dy is negative extends it to 0 to 2pi. Example: dx 1, dy -1 gives
                            ' pi/4, mirrored to 7pi/4, which falls in the SE sector, code 2.
                            angle = Math.Acos((ipoint1.X - pPoint.X) / Math.Sqrt((ipoint1.X - pPoint.X) * (ipoint1.X - pPoint.X) + (ipoint1.Y - pPoint.Y) * (ipoint1.Y - pPoint.Y)))
                            If dy < 0.0 Then
                                angle = Math.PI * 2.0 - angle
                            End If
                        End If

                        ' Eight sectors of pi/4 each are centred on the compass directions; And
                        ' binds tighter than Or, so the first test is (0 <= angle < pi/8) or angle
                        ' > 15pi/8.
                        If angle >= 0.0 And angle < Math.PI / 8.0 Or angle > Math.PI * 15.0 / 8.0 Then
                            flowdir = 1 'E
                        ElseIf angle >= Math.PI / 8.0 And angle < Math.PI * 3.0 / 8.0 Then
                            flowdir = 128 'NE
                        ElseIf angle >= Math.PI * 3.0 / 8.0 And angle < Math.PI * 5.0 / 8.0 Then
                            flowdir = 64 'N
                        ElseIf angle >= Math.PI * 5.0 / 8.0 And angle < Math.PI * 7.0 / 8.0 Then
                            flowdir = 32 'NW
                        ElseIf angle >= Math.PI * 7.0 / 8.0 And angle < Math.PI * 9.0 / 8.0 Then
                            flowdir = 16 'W
                        ElseIf angle >= Math.PI * 9.0 / 8.0 And angle < Math.PI * 11.0 / 8.0 Then
                            flowdir = 8 'SW
                        ElseIf angle >= Math.PI * 11.0 / 8.0 And angle < Math.PI * 13.0 / 8.0 Then
                            flowdir = 4 'S
                        ElseIf angle >= Math.PI * 13.0 / 8.0 And angle < Math.PI * 15.0 / 8.0 Then
                            flowdir = 2 'SE
                        End If
                        '
                        ' calculate the flow direction code of this point to its
                        ' next point based on angle.
                        '
                        ipoint1 = pPointColl.Point(j + 1)
                        ' The start key is recorded only after the insert decision, so later lines
                        ' starting at the same rounded spot are skipped.
                        If j = 0 Then 'first point
                            vertexHash.Add(sKey, sKey)
                        End If
                        nFeatureBuffer.Shape = pPoint
                        ' LINKID comes from hydroIDHash using the same key as the vertex
                        ' collection.
                        nFeatureBuffer.Value(LINKIDX) = hydroIDHash.Item(plid)
                        ' FLOWDIR is optional; without it only the shape and LINKID are written.
                        If FDIDX > -1 Then
                            nFeatureBuffer.Value(FDIDX) = flowdir
                        End If
                        ftrCursorP.InsertFeature(nFeatureBuffer)
                        inserted_count = inserted_count + 1
                        If inserted_count = 5000 Then
                            ftrCursorP.Flush()
                            inserted_count = 0
                        End If
                    End If

                    ' Both point objects are released on each pass to free their COM references.
                    If Not ipoint1 Is Nothing Then ReleaseComObject(ipoint1)
                    If Not pPoint Is Nothing Then
                        ReleaseComObject(pPoint)
                        pPoint = Nothing
                    End If
                Next
                If pStepProgessor IsNot Nothing Then pStepProgessor.Step()
            Next
            If pStepProgessor IsNot Nothing Then pStepProgessor.Hide()
            ftrCursorP.Flush()
            ' Cleared first so that an exception inside CleanupEditSession doesn't trigger a
            ' second cleanup in the Catch.
            bEditSession = False
            pGPUTIL.CleanupEditSession(False)
            Return True
        Catch ex As Exception
            exMessage = ex.ToString
            ' The edit session is closed only if it was opened, and exMessage gets the full
            ' exception text.
            If bEditSession Then pGPUTIL.CleanupEditSession(False)
            Return False
        Finally
            If Not ftrCursorP Is Nothing Then
                ReleaseComObject(ftrCursorP)
                ftrCursorP = Nothing
            End If
            ' Forces collection after the cursor release so the remaining COM wrappers are
            ' finalized before returning.
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try
    End Function


End Class
