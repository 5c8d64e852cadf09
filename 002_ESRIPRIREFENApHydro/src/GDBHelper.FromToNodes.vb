' Assigns integer node numbers to the two end points of each line feature in a feature class and
' writes them into a from-node and a to-node field, so that lines meeting at an end point carry
' the same number. One variant matches ends by squared distance against a tolerance derived from
' the shortest line. Two others match ends by their coordinates formatted as text, looked up in a
' dictionary or searched in a list. Each variant opens an edit session, walks an update cursor
' once, writes both fields per feature and ends the session before the cursor is released in its
' Finally block. Helpers supply the shortest line length and field statistics, build a text-keyed
' lookup of point features, and read the units of a spatial reference.
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geoprocessor
Imports ESRI.ArcGIS.Utility
Imports ESRI.ArcGIS.Analyst3D

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports System
Imports System.Windows.Forms
Imports System.Data
Imports System.Drawing
Imports System.Collections.Generic

Partial Public Class GDBHelper

#Region "Set From And To Nodes"

    ''' <summary>
    ''' Numbers line ends by proximity: each end point is compared with every node kept so far, and
    ''' an end within the tolerance reuses that node, otherwise it is appended as a new one. Node
    ''' numbers start at 1 and are list position plus one. On a normal run the return value is the
    ''' number of distinct nodes. Cancelling returns the count of features already written.
    ''' </summary>
    Public Shared Function SetFromToNode(pFC As IFeatureClass, debug As Integer, ByRef trackcancel As ITrackCancel, ByRef messages As IGPMessages, ByRef exMessage As String, Optional ByVal FromNodeFld As String = "FROM_NODE", Optional ByVal ToNodeFld As String = "TO_NODE") As Long
        Dim rstCursor As IFeatureCursor = Nothing
        Dim pFeat As IFeature
        Dim nTotal As Integer = 0
        Dim nTotal2 As Integer = 0
        Dim NodeDict As System.Collections.Generic.Dictionary(Of ESRI.ArcGIS.Geometry.WKSPoint, Integer)
        Dim Tol As Double = 0
        Dim FieldIndx As Integer
        Dim DecFormat As String = "0.000000"
        Dim nTtlFeat As Integer = 0
        Dim dt1 As Date = New Date
        Dim Cnt As Integer = 0
        Dim ProgressStep As Integer = 1000
        Dim pProgressor As IStepProgressor
        Dim pField As IField
        Dim FN1 As Integer
        Dim FN2 As Integer
        Dim FromPoints As List(Of ESRI.ArcGIS.Geometry.Point)
        Dim CurPnt As ESRI.ArcGIS.Geometry.IPoint
        Dim pLn As ESRI.ArcGIS.Geometry.IPolyline
        Dim FNode As ESRI.ArcGIS.Geometry.IPoint
        Dim TNode As ESRI.ArcGIS.Geometry.IPoint
        Dim FromPnt As ESRI.ArcGIS.Geometry.IPoint
        Dim ToPnt As ESRI.ArcGIS.Geometry.IPoint
        Dim iFNodeIndex As Integer
        Dim iTNodeIndex As Integer
        Dim TotalRecs As Integer = 0
        Dim sWhere As String = ""
        Dim nTotalFT As Integer
        Dim nPrint As Integer
        Dim t1 As Date = Date.Now()
        Dim npSubString As Integer = 10000
        Dim pGPUtilities2 As IGPUtilities2
        Try
            pGPUtilities2 = New GPUtilities()

            Dim dMin As Double
            Dim dMean As Double
            Dim dMax As Double
            Dim dSum As Double

            Dim dAverageLen As Double = 0

            ' Statistics on the length field give both the shortest length, which sets the
            ' tolerance, and the record count, which sizes the node list below.
            FN1 = pFC.Fields.FindField("Shape_Length")
            If FN1 > 0 Then
                pField = pFC.Fields.Field(FN1)
                npSubString = GDBHelper.GetStats(pFC, pField.Name, dMax, dMin, dMean, dSum)
            End If

            ' If the length field is absent, dMin keeps its default of 0. If statistics fail or
            ' report a non-positive minimum, the geometry is scanned directly instead.
            If (dMin <= 0) Then
                dMin = GDBHelper.GetMinLengthFC(pFC, exMessage)
            End If

            ' --------------------------------------------------------------------------------------------------
            ' must square it in order to compare SqLength and Distance to Tolerance
            ' --------------------------------------------------------------------------------------------------
            Tol = dMin / 20
            ' Worked example: a shortest line of 2.0 gives 2.0 / 20 = 0.1, squared to 0.01, so two
            ' end points count as the same node only when they are at most 0.1 apart. When dMin
            ' is 0, only end points that coincide exactly share a node.
            Tol *= Tol

            ' The initial capacity is the record count from the statistics, or 10000 when the
            ' length field was not found. The list holds one point per distinct node.
            FromPoints = New List(Of ESRI.ArcGIS.Geometry.Point)(npSubString)

            FN1 = pFC.Fields.FindField(FromNodeFld)
            FN2 = pFC.Fields.FindField(ToNodeFld)

            ' Set up step bar
            If Not trackcancel Is Nothing Then
                Try
                    ' The assignment casts the cancel tracker to a step progressor. The empty
                    ' handler leaves pProgressor Nothing when that cast fails, and all progress
                    ' updates are then skipped.
                    pProgressor = trackcancel
                Catch ex As Exception
                End Try
                nTotalFT = pFC.FeatureCount(Nothing)
            End If

            If Not pProgressor Is Nothing Then
                pProgressor.MinRange = 0
                pProgressor.MaxRange = nTotalFT * 2
                pProgressor.StepValue = 1
                pProgressor.Message = "Populating From_Node and To_Node attributes..."
                pProgressor.Position = 0
                pProgressor.Show()
            End If
            ' The edit session must exist before the update cursor is opened. Each exit path below
            ' (cancel, normal end, outer failure) cleans it up.
            pGPUtilities2.SetupEditSession(pFC)
            rstCursor = pFC.Update(Nothing, False)

            pFeat = rstCursor.NextFeature
            Do Until pFeat Is Nothing
                If Not trackcancel Is Nothing Then
                    ' The cancel check comes before TotalRecs is incremented, so the value
                    ' returned on cancel counts only features whose fields were already handled.
                    If trackcancel.Continue() = False Then
                        If Not messages Is Nothing Then messages.AddWarning("Operation cancelled by the user!")
                        pGPUtilities2.CleanupEditSession(False)
                        Return TotalRecs
                    End If
                End If
                TotalRecs += 1
                Try
                    ' The shape is read as a polyline. A feature whose shape is not a polyline
                    ' throws here, is caught below, and keeps its old field values.
                    pLn = pFeat.ShapeCopy
                    FNode = pLn.FromPoint
                    TNode = pLn.ToPoint

                    iFNodeIndex = -1
                    iTNodeIndex = -1

                    ' The first record skips matching, so its two ends become nodes 1 and 2, or
                    ' node 1 for both ends of a closed line.
                    If (TotalRecs > 1) Then
                        nTotal = FromPoints.Count - 1
                        ' The scan runs from the newest node to the oldest, so the most recently
                        ' added match wins. It stops as soon as both ends are matched. The cost
                        ' per feature grows with the number of nodes found so far.
                        For i = nTotal To 0 Step -1
                            CurPnt = FromPoints(i)
                            If (iFNodeIndex < 0) Then
                                ' Squared distances are compared with the squared tolerance, which
                                ' avoids a square root per comparison.
                                If (((CurPnt.X - FNode.X) * (CurPnt.X - FNode.X)) + ((CurPnt.Y - FNode.Y) * (CurPnt.Y - FNode.Y))) <= Tol Then
                                    iFNodeIndex = i + 1
                                End If
                            End If
                            If (iTNodeIndex < 0) Then
                                If (((CurPnt.X - TNode.X) * (CurPnt.X - TNode.X)) + ((CurPnt.Y - TNode.Y) * (CurPnt.Y - TNode.Y))) <= Tol Then
                                    iTNodeIndex = i + 1
                                End If
                            End If
                            If (iFNodeIndex > 0 And iTNodeIndex > 0) Then
                                Exit For
                            End If
                        Next

                    End If
                    ' The unmatched from end is appended before the to end, so a new from node
                    ' always gets the lower number. An unmatched to end within tolerance of the
                    ' from end, as on a closed line, takes the from node.
                    If (iFNodeIndex < 0) Then
                        FromPoints.Add(FNode)
                        iFNodeIndex = FromPoints.Count
                    End If
                    If (iTNodeIndex < 0) AndAlso (((TNode.X - FNode.X) * (TNode.X - FNode.X)) + ((TNode.Y - FNode.Y) * (TNode.Y - FNode.Y))) <= Tol Then
                        iTNodeIndex = iFNodeIndex
                    End If
                    If (iTNodeIndex < 0) Then
                        FromPoints.Add(TNode)
                        iTNodeIndex = FromPoints.Count
                    End If

                    ' Example with a tolerance well below 5: line (0,0)-(5,0) gets nodes 1 and 2.
                    ' The next line, (5,0)-(9,0), matches its from end to list index 1 and gets
                    ' node 2; its to end is new and gets node 3.
                    pFeat.Value(FN1) = iFNodeIndex
                    pFeat.Value(FN2) = iTNodeIndex
                    rstCursor.UpdateFeature(pFeat)

                Catch ex As Exception
                    ' A failure on one feature only records its message, overwriting any earlier
                    ' one, and the loop moves on to the next feature.
                    exMessage = "SetFromToNode,-289 " & ex.ToString & ", " & TotalRecs
                End Try
                pFeat = rstCursor.NextFeature

                ' Increment progress bar
                If Not pProgressor Is Nothing Then
                    pProgressor.Step()
                End If
                If TotalRecs Mod ProgressStep = 0 Then
                    ' Buffered updates are flushed every 1000 features rather than only when the
                    ' cursor is released.
                    rstCursor.Flush()
                End If
            Loop
            pGPUtilities2.CleanupEditSession(False)
            ' The return value is the size of the node list, that is, the number of distinct
            ' nodes.
            SetFromToNode = FromPoints.Count
        Catch ex As Exception
            ' Outer failures end the edit session with True, whereas the normal and cancelled
            ' paths pass False.
            If Not pGPUtilities2 Is Nothing Then pGPUtilities2.CleanupEditSession(True)
            If Not messages Is Nothing Then messages.AddMessage("SetFromToNode,_3049 " & ex.ToString)
        Finally
            If Not rstCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(rstCursor)
                rstCursor = Nothing
            End If

            If Not messages Is Nothing Then
                ' This runs in Finally, so the summary is posted on every exit path, including
                ' cancellation and failure.
                messages.AddMessage(TotalRecs.ToString + " records processed. " + SetFromToNode.ToString + " nodes found.")
            End If
        End Try
    End Function

    ''' <summary>
    ''' Numbers line ends by exact text: each end point is formatted as "x,y" with sPrecisionFormat,
    ''' and ends with identical text share a node. A dictionary from that text to the node number
    ''' makes each lookup a hash lookup rather than a scan. Null or empty shapes are counted but
    ''' left unwritten. The return value is the dictionary size, which equals the number of nodes.
    ''' </summary>
    Public Shared Function SetFromToNodeDict(pFC As IFeatureClass, debug As Integer, ByRef trackcancel As ITrackCancel, ByRef messages As IGPMessages, ByRef exMessage As String, Optional ByVal FromNodeFld As String = "FROM_NODE", Optional ByVal ToNodeFld As String = "TO_NODE", Optional ByRef sMsg As String = "", Optional ByVal sPrecisionFormat As String = "0.000000") As Long
        Dim rstCursor As IFeatureCursor = Nothing
        Dim pFeat As IFeature
        Dim nTotal As Integer = 0
        Dim nTotal2 As Integer = 0
        Dim NodeDict As System.Collections.Generic.Dictionary(Of String, Integer)
        Dim Tol As Double = 0
        Dim FieldIndx As Integer
        Dim DecFormat As String = "0.000000"
        Dim nTtlFeat As Integer = 0
        Dim dt1 As Date = New Date
        Dim Cnt As Integer = 0
        Dim ProgressStep As Integer = 10000
        Dim pProgressor As IStepProgressor
        Dim hlid As Integer
        Dim pField As IField
        Dim FN1 As Integer
        Dim FN2 As Integer
        Dim FromPoints As List(Of ESRI.ArcGIS.Geometry.Point)
        Dim CurPnt As ESRI.ArcGIS.Geometry.IPoint
        Dim pLn As ESRI.ArcGIS.Geometry.IPolyline
        Dim FNode As ESRI.ArcGIS.Geometry.IPoint
        Dim TNode As ESRI.ArcGIS.Geometry.IPoint
        Dim FromPnt As ESRI.ArcGIS.Geometry.IPoint
        Dim ToPnt As ESRI.ArcGIS.Geometry.IPoint
        Dim iFNodeIndex As Integer
        Dim iTNodeIndex As Integer
        Dim TotalRecs As Integer = 0
        Dim sWhere As String = ""
        Dim nTotalFT As Integer
        Dim nPrint As Integer
        Dim t1 As Date = Date.Now()
        Dim npSubString As Integer
        Dim pGPUtilities2 As IGPUtilities2
        Dim pNodePt As ESRI.ArcGIS.Geometry.IPoint
        Dim sNode As String
        Dim sCrossPoint As String
        Dim pQueryFilter As ESRI.ArcGIS.Geodatabase.IQueryFilter

        Try
            pGPUtilities2 = New GPUtilities()

            ' Each key is the formatted "x,y" text and each value is its node number. A number is
            ' always assigned as Count + 1 at insertion, so numbers run from 1 with no gaps.
            NodeDict = New Dictionary(Of String, Integer)()
            FN1 = pFC.Fields.FindField(FromNodeFld)
            FN2 = pFC.Fields.FindField(ToNodeFld)

            nTotalFT = pFC.FeatureCount(Nothing)

            Try
                If Not trackcancel Is Nothing Then
                    pProgressor = trackcancel
                End If
            Catch ex As Exception
            End Try

            If Not pProgressor Is Nothing Then
                pProgressor.MinRange = 0
                pProgressor.MaxRange = nTotalFT
                pProgressor.StepValue = 1
                pProgressor.Message = "Populating From_Node and To_Node attributes..."
                pProgressor.Position = 0
                pProgressor.Show()
            End If
            pGPUtilities2.SetupEditSession(pFC)
            pQueryFilter = New ESRI.ArcGIS.Geodatabase.QueryFilter()
            pQueryFilter.SubFields = FromNodeFld & "," & ToNodeFld

            ' The whole table is updated: a Nothing filter opens the cursor over every record.
            rstCursor = pFC.Update(Nothing, False)

            pFeat = rstCursor.NextFeature
            Do Until pFeat Is Nothing

                TotalRecs += 1
                Try
                    pLn = pFeat.ShapeCopy
                    If Not pLn Is Nothing Then
                        If Not pLn.IsEmpty Then
                            FromPnt = pLn.FromPoint
                            ToPnt = pLn.ToPoint

                            ' Rounding is what merges nearby ends. With "0.000000", X values
                            ' 1.0000004 and 1.0000001 both become "1.000000", while 1.0000006
                            ' becomes "1.000001" and forms a separate node.
                            sNode = Format(FromPnt.X, sPrecisionFormat) & "," & Format(FromPnt.Y, sPrecisionFormat)
                            sCrossPoint = Format(ToPnt.X, sPrecisionFormat) & "," & Format(ToPnt.Y, sPrecisionFormat)
                            ' Different texts mean an open line that needs two nodes. Equal texts
                            ' mean a closed line, handled in the Else branch with a single node.
                            If sCrossPoint <> sNode Then
                                iFNodeIndex = -1
                                iTNodeIndex = -1
                                ' On the first record the dictionary is empty, so both ends are
                                ' added without lookups.
                                If (TotalRecs > 1) Then
                                    If NodeDict.ContainsKey(sNode) Then
                                        iFNodeIndex = NodeDict(sNode)
                                    End If
                                    If NodeDict.ContainsKey(sCrossPoint) Then
                                        iTNodeIndex = NodeDict(sCrossPoint)
                                    End If
                                    If (iFNodeIndex < 0) Then
                                        ' The from end is added before the to end, so when both
                                        ' are new the from node gets the lower number. For
                                        ' example, "0.000000,0.000000" becomes 1 and
                                        ' "5.000000,0.000000" becomes 2. A later line starting at
                                        ' "5.000000,0.000000" then reuses 2.
                                        iFNodeIndex = NodeDict.Count + 1
                                        NodeDict.Add(sNode, iFNodeIndex)
                                    End If
                                    If (iTNodeIndex < 0) Then
                                        iTNodeIndex = NodeDict.Count + 1
                                        NodeDict.Add(sCrossPoint, iTNodeIndex)
                                    End If
                                Else
                                    iFNodeIndex = NodeDict.Count + 1
                                    NodeDict.Add(sNode, iFNodeIndex)
                                    iTNodeIndex = NodeDict.Count + 1
                                    NodeDict.Add(sCrossPoint, iTNodeIndex)
                                End If

                                pFeat.Value(FN1) = iFNodeIndex
                                pFeat.Value(FN2) = iTNodeIndex
                                rstCursor.UpdateFeature(pFeat)
                            Else
                                ' For a closed line, both fields receive the one node found or
                                ' created for its shared end.
                                iFNodeIndex = -1
                                If NodeDict.ContainsKey(sNode) Then
                                    iFNodeIndex = NodeDict(sNode)
                                End If
                                If (iFNodeIndex < 0) Then
                                    iFNodeIndex = NodeDict.Count + 1
                                    NodeDict.Add(sNode, iFNodeIndex)
                                End If
                                iTNodeIndex = iFNodeIndex
                                pFeat.Value(FN1) = iFNodeIndex
                                pFeat.Value(FN2) = iTNodeIndex
                                rstCursor.UpdateFeature(pFeat)
                            End If
                            ' The per-feature COM objects are released right away rather than left
                            ' for garbage collection, which keeps their number bounded on large
                            ' tables.
                            If Not FromPnt Is Nothing Then
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(FromPnt)
                                FromPnt = Nothing
                            End If
                            If Not ToPnt Is Nothing Then
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(ToPnt)
                                ToPnt = Nothing
                            End If
                            If Not pLn Is Nothing Then
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(pLn)
                                pLn = Nothing
                            End If
                            If Not pFeat Is Nothing Then
                                ' pFeat is released only after UpdateFeature has used it. It is
                                ' set to Nothing so that the next NextFeature call supplies a
                                ' fresh object.
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeat)
                                pFeat = Nothing
                            End If
                        End If
                    End If
                Catch ex As Exception
                    exMessage = "SetFromToNode,-289 " & ex.ToString & ", " & TotalRecs
                End Try
                pFeat = rstCursor.NextFeature

                ' Increment progress bar
                If Not pProgressor Is Nothing Then
                    pProgressor.Step()
                End If

            Loop
            ' The count is taken before the edit session is ended.
            SetFromToNodeDict = NodeDict.Count
            pGPUtilities2.CleanupEditSession(False)

        Catch ex As Exception
            If Not NodeDict Is Nothing Then
                ' After a failure, the return value is the number of nodes created up to that
                ' point.
                SetFromToNodeDict = NodeDict.Count
            End If
            If Not pGPUtilities2 Is Nothing Then pGPUtilities2.CleanupEditSession(True)
            exMessage = "SetFromToNode,_3049 " & ex.ToString
            If Not messages Is Nothing Then messages.AddMessage(exMessage)
        Finally
            If Not rstCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(rstCursor)
                rstCursor = Nothing
            End If
            If Not pQueryFilter Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pQueryFilter)
                pQueryFilter = Nothing
            End If

            If Not pFC Is Nothing Then
                ' The caller's feature class reference is released here, so callers must not use
                ' their pFC object after this call returns.
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFC)
                pFC = Nothing
            End If

            If Not NodeDict Is Nothing Then
                NodeDict.Clear()
                NodeDict = Nothing
            End If
            ' sMsg is passed ByRef and receives the summary on every exit path, as well as being
            ' posted to messages.
            sMsg = TotalRecs.ToString + " features processed and " + SetFromToNodeDict.ToString + " nodes identified."
            If Not messages Is Nothing Then
                messages.AddMessage(sMsg)
            End If

        End Try
    End Function

    ''' <summary>
    ''' Works like SetFromToNodeDict, but keeps node texts in a list whose index is the node number,
    ''' and searches it with LastIndexOf. Each lookup therefore scans the list, and its cost grows
    ''' with the number of nodes. Progress is reported in percent steps, each with a timing message.
    ''' The returned count includes the placeholder entry at index 0.
    ''' </summary>
    Public Shared Function SetFromToNodeList(pFC As IFeatureClass, debug As Integer, ByRef trackcancel As ITrackCancel, ByRef messages As IGPMessages, ByRef exMessage As String, Optional ByVal FromNodeFld As String = "FROM_NODE", Optional ByVal ToNodeFld As String = "TO_NODE", Optional ByRef sMsg As String = "", Optional ByVal sPrecisionFormat As String = "0.000000") As Long
        Dim rstCursor As IFeatureCursor = Nothing
        Dim pFeat As IFeature
        Dim nTotal As Integer = 0
        Dim nTotal2 As Integer = 0
        Dim NodeDict As System.Collections.Generic.List(Of String)
        Dim Tol As Double = 0
        Dim FieldIndx As Integer
        Dim DecFormat As String = "0.000000"
        Dim nTtlFeat As Integer = 0
        Dim dt1 As Date = New Date
        Dim Cnt As Integer = 0
        Dim ProgressStep As Integer = 10000
        Dim pProgressor As IStepProgressor
        Dim hlid As Integer
        Dim pField As IField
        Dim FN1 As Integer
        Dim FN2 As Integer
        Dim FromPoints As List(Of ESRI.ArcGIS.Geometry.Point)
        Dim CurPnt As ESRI.ArcGIS.Geometry.IPoint
        Dim pLn As ESRI.ArcGIS.Geometry.IPolyline
        Dim FNode As ESRI.ArcGIS.Geometry.IPoint
        Dim TNode As ESRI.ArcGIS.Geometry.IPoint
        Dim FromPnt As ESRI.ArcGIS.Geometry.IPoint
        Dim ToPnt As ESRI.ArcGIS.Geometry.IPoint
        Dim iFNodeIndex As Integer
        Dim iTNodeIndex As Integer
        Dim TotalRecs As Integer = 0
        Dim sWhere As String = ""
        Dim nTotalFT As Integer
        Dim nPrint As Integer
        Dim t1 As Date = Date.Now()
        Dim npSubString As Integer
        Dim pGPUtilities2 As IGPUtilities2
        Dim pNodePt As ESRI.ArcGIS.Geometry.IPoint
        Dim sNode As String
        Dim sCrossPoint As String
        Dim pQueryFilter As ESRI.ArcGIS.Geodatabase.IQueryFilter
        Dim nPrintStep As Integer
        Dim dMsg As String
        Dim nProgressor As Integer
        Dim lTicks As Long = Date.Now.Ticks

        Try
            pGPUtilities2 = New GPUtilities()

            NodeDict = New List(Of String)()
            FN1 = pFC.Fields.FindField(FromNodeFld)
            FN2 = pFC.Fields.FindField(ToNodeFld)

            nTotalFT = pFC.FeatureCount(Nothing)

            Try
                If Not trackcancel Is Nothing Then
                    pProgressor = trackcancel
                End If
            Catch ex As Exception
            End Try
            ' The Integer conversion rounds to even. With 250 features, 2.5 becomes 2, so a step
            ' occurs every 2 features. With 150 features, 1.5 becomes 2. With fewer than 50
            ' features the result is 0, and the next line raises it to 1.
            nProgressor = nTotalFT / 100
            If nProgressor = 0 Then nProgressor = 1
            If Not pProgressor Is Nothing Then
                pProgressor.MinRange = 0
                ' The bar uses a fixed 0 to 100 range and advances once per nProgressor features,
                ' so each step is roughly one percent.
                pProgressor.MaxRange = 100
                pProgressor.StepValue = 1
                pProgressor.Message = "Populating From_Node and To_Node attributes..."
                pProgressor.Position = 0
                pProgressor.Show()
            End If
            pGPUtilities2.SetupEditSession(pFC)

            ' The placeholder fills index 0, so the first real node gets number 1. A formatted key
            ' always contains a comma, so the placeholder can never match a key.
            NodeDict.Add("0")

            pQueryFilter = New ESRI.ArcGIS.Geodatabase.QueryFilter()
            pQueryFilter.SubFields = FromNodeFld & "," & ToNodeFld

            rstCursor = pFC.Update(Nothing, False)

            pFeat = rstCursor.NextFeature
            Do Until pFeat Is Nothing

                TotalRecs += 1
                Try
                    pLn = pFeat.ShapeCopy
                    If Not pLn Is Nothing Then
                        If Not pLn.IsEmpty Then
                            FromPnt = pLn.FromPoint
                            ToPnt = pLn.ToPoint

                            sNode = Format(FromPnt.X, sPrecisionFormat) & "," & Format(FromPnt.Y, sPrecisionFormat)
                            sCrossPoint = Format(ToPnt.X, sPrecisionFormat) & "," & Format(ToPnt.Y, sPrecisionFormat)
                            If sCrossPoint <> sNode Then
                                iFNodeIndex = -1
                                iTNodeIndex = -1
                                If (TotalRecs > 1) Then
                                    ' LastIndexOf searches from the end and returns -1 when the
                                    ' text is absent. The "> 0" test also excludes the placeholder
                                    ' at index 0.
                                    Dim lIndex As Long = NodeDict.LastIndexOf(sNode)
                                    If lIndex > 0 Then
                                        iFNodeIndex = lIndex
                                    Else
                                        ' Count read before Add equals the index the new entry
                                        ' will occupy, which becomes its node number.
                                        iFNodeIndex = NodeDict.Count
                                        NodeDict.Add(sNode)
                                    End If

                                    lIndex = NodeDict.LastIndexOf(sCrossPoint)
                                    If lIndex > 0 Then
                                        iTNodeIndex = lIndex
                                    Else
                                        iTNodeIndex = NodeDict.Count
                                        NodeDict.Add(sCrossPoint)
                                    End If
                                Else
                                    iFNodeIndex = NodeDict.Count
                                    NodeDict.Add(sNode)
                                    iTNodeIndex = NodeDict.Count
                                    NodeDict.Add(sCrossPoint)
                                End If

                                pFeat.Value(FN1) = iFNodeIndex
                                pFeat.Value(FN2) = iTNodeIndex
                                rstCursor.UpdateFeature(pFeat)
                            Else
                                iFNodeIndex = -1
                                ' For a closed line, LastIndexOf returns -1 when the shared end is
                                ' new, and the end is then appended.
                                iFNodeIndex = NodeDict.LastIndexOf(sNode)
                                If (iFNodeIndex < 0) Then
                                    iFNodeIndex = NodeDict.Count
                                    NodeDict.Add(sNode)
                                End If

                                iTNodeIndex = iFNodeIndex
                                pFeat.Value(FN1) = iFNodeIndex
                                pFeat.Value(FN2) = iTNodeIndex

                                rstCursor.UpdateFeature(pFeat)
                            End If
                        End If
                        If Not FromPnt Is Nothing Then
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(FromPnt)
                            FromPnt = Nothing
                        End If
                        If Not ToPnt Is Nothing Then
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(ToPnt)
                            ToPnt = Nothing
                        End If
                        If Not pLn Is Nothing Then
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(pLn)
                            pLn = Nothing
                        End If
                        If Not pFeat Is Nothing Then
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeat)
                            pFeat = Nothing
                        End If
                    End If
                Catch ex As Exception
                    exMessage = "SetFromToNode,-289 " & ex.ToString & ", " & TotalRecs
                End Try
                pFeat = rstCursor.NextFeature

                ' Progress and the timing message are issued only every nProgressor features.
                ' lTicks is reset after each report, so the next report starts from the tick count
                ' of this one.
                If Not pProgressor Is Nothing AndAlso TotalRecs Mod nProgressor = 0 Then
                    pProgressor.Step()
                    dMsg = TotalRecs.ToString() + " of " + nTotalFT.ToString() + ". dt=" + ApConfigBasic.GetDSMsg(lTicks, -1, 10000000, "0.00", "s") + " " + Date.Now.ToString()
                    pProgressor.Message = "Processing " + dMsg
                    If Not messages Is Nothing Then messages.AddMessage(dMsg)
                    lTicks = Date.Now.Ticks
                End If
            Loop
            ' The placeholder is included in this count. For example, a single open line leaves
            ' "0" plus two keys, so the method returns 3.
            SetFromToNodeList = NodeDict.Count
            pGPUtilities2.CleanupEditSession(False)

        Catch ex As Exception
            If Not NodeDict Is Nothing Then
                SetFromToNodeList = NodeDict.Count
            End If
            If Not pGPUtilities2 Is Nothing Then pGPUtilities2.CleanupEditSession(True)
            exMessage = "SetFromToNode,_3049 " & ex.ToString
            If Not messages Is Nothing Then messages.AddMessage(exMessage)
        Finally
            If Not rstCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(rstCursor)
                rstCursor = Nothing
            End If
            If Not pQueryFilter Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pQueryFilter)
                pQueryFilter = Nothing
            End If

            If Not pFC Is Nothing Then
                ' As in the dictionary variant, the caller's feature class reference is released
                ' here.
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFC)
                pFC = Nothing
            End If

            If Not NodeDict Is Nothing Then
                NodeDict.Clear()
                NodeDict = Nothing
            End If
            sMsg = TotalRecs.ToString + " features processed and " + SetFromToNodeList.ToString + " nodes identified."
            If Not messages Is Nothing Then
                messages.AddMessage(sMsg)
            End If

        End Try
    End Function

    ''' <summary>
    ''' Builds a lookup from each point feature's formatted "x,y" text to the object ID of the first
    ''' feature found there. A read-only search cursor is used, with no edit session. The dictionary
    ''' is returned even after a failure, holding whatever entries were added before it.
    ''' </summary>
    Public Shared Function SetPointDict(pFC As IFeatureClass, debug As Integer, ByRef trackcancel As ITrackCancel, ByRef messages As IGPMessages, ByRef exMessage As String, Optional ByRef sMsg As String = "", Optional ByVal sPrecisionFormat As String = "0.000000") As System.Collections.Generic.Dictionary(Of String, Integer)
        Dim hlids As System.Collections.Generic.List(Of Integer)

        Dim rstCursor As IFeatureCursor = Nothing
        Dim pFeat As IFeature
        Dim nTotal As Integer = 0
        Dim nTotal2 As Integer = 0
        Dim PointDict As System.Collections.Generic.Dictionary(Of String, Integer)
        Dim Tol As Double = 0
        Dim FieldIndx As Integer
        Dim DecFormat As String = "0.000000"
        Dim nTtlFeat As Integer = 0
        Dim dt1 As Date = New Date
        Dim Cnt As Integer = 0
        Dim ProgressStep As Integer = 10000
        Dim pProgressor As IStepProgressor
        Dim hlid As Integer
        Dim pField As IField
        Dim FN1 As Integer
        Dim pLn As ESRI.ArcGIS.Geometry.IPoint
        Dim NodePt As ESRI.ArcGIS.Geometry.IPoint
        Dim FNode As Long
        Dim TobePrinted As Boolean = False
        Dim TotalRecs As Integer = 0
        Dim sWhere As String = ""
        Dim nTotalFT As Integer
        Dim nPrint As Integer
        Dim t1 As Date = Date.Now()
        Dim sPoint As String
        Dim lTicks As Long
        Dim nTotalCount As Integer

        Try
            PointDict = New Dictionary(Of String, Integer)()

            nTotalFT = pFC.FeatureCount(Nothing)

            Try
                If Not trackcancel Is Nothing Then
                    pProgressor = trackcancel
                End If
            Catch ex As Exception
            End Try

            If Not pProgressor Is Nothing Then
                pProgressor.MinRange = 0
                pProgressor.MaxRange = nTotalFT
                pProgressor.StepValue = 1
                pProgressor.Message = "Setting up Point dictionary..."
                pProgressor.Position = 0
                pProgressor.Show()
            End If
            ' A read-only search with a Nothing filter visits every feature, and nothing is
            ' written back.
            rstCursor = pFC.Search(Nothing, False)
            pFeat = rstCursor.NextFeature
            Do Until pFeat Is Nothing
                TotalRecs += 1
                Try
                    ' The shape is assigned to a point. Features whose shape is not a point throw
                    ' here, are caught below, and get no entry.
                    pLn = pFeat.ShapeCopy
                    If Not pLn Is Nothing Then
                        If Not pLn.IsEmpty Then
                            sPoint = Format(pLn.X, sPrecisionFormat) & "," & Format(pLn.Y, sPrecisionFormat)
                            ' If several points format to the same text, the first one encountered
                            ' keeps the entry and the later object IDs are dropped.
                            If Not PointDict.ContainsKey(sPoint) Then
                                PointDict.Add(sPoint, pFeat.OID)
                            End If

                            If Not pLn Is Nothing Then
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(pLn)
                                pLn = Nothing
                            End If
                            If Not pFeat Is Nothing Then
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeat)
                                pFeat = Nothing
                            End If

                        End If
                    End If
                Catch ex As Exception
                    exMessage = "SetPointDict,-289 " & ex.ToString & ", " & TotalRecs
                End Try
                pFeat = rstCursor.NextFeature

                ' Increment progress bar
                If Not pProgressor Is Nothing Then
                    pProgressor.Step()
                End If
            Loop
            ' nTotalCount counts distinct point texts, which is not the number of features
            ' processed.
            nTotalCount = PointDict.Count

        Catch ex As Exception
            If Not PointDict Is Nothing Then
                nTotalCount = PointDict.Count
            End If

            exMessage = "SetPointDict,_3049 " & ex.ToString
            If Not messages Is Nothing Then messages.AddMessage(exMessage)
        Finally
            If Not rstCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(rstCursor)
                rstCursor = Nothing
            End If

            sMsg = TotalRecs.ToString + " features processed and " + nTotalCount.ToString + " nodes identified."
            If Not messages Is Nothing Then
                messages.AddMessage(sMsg)
            End If

        End Try
        ' This value is returned after a failure as well, possibly with only part of the entries.
        Return PointDict
    End Function

    ''' <summary>
    ''' Finds the shortest polyline length by scanning every feature. Features whose shape cannot be
    ''' read as a polyline are skipped silently. Returns 0 when no length was read, and fills
    ''' exMessage only when the cursor itself fails.
    ''' </summary>
    Public Shared Function GetMinLengthFC(pFC As IFeatureClass, ByRef exMessage As String) As Double
        Dim pCursor As IFeatureCursor = Nothing
        Dim pFeat As IFeature = Nothing

        Dim dMinLen As Double
        Dim bFound As Boolean = False

        Try
            pCursor = pFC.Search(Nothing, False)
            pFeat = pCursor.NextFeature

            Dim dLen As Double

            Do Until pFeat Is Nothing
                Try
                    dLen = CType(pFeat.Shape, IPolyline).Length
                    ' bFound makes the first readable length the starting minimum, so the default
                    ' 0 never wins. For lengths 3.0, 1.5 and 2.0, the result is 1.5.
                    If Not bFound OrElse dLen < dMinLen Then
                        dMinLen = dLen
                        bFound = True
                    End If
                Catch ex As Exception
                End Try
                pFeat = pCursor.NextFeature
            Loop

        Catch ex As Exception
            exMessage = "GetMinLengthFC,-3087 " & ex.Message
        Finally
            If Not pCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If

        End Try

        Return dMinLen
    End Function

    ''' <summary>
    ''' Returns the minimum of a numeric field. Double.MinValue marks failure, whether statistics
    ''' returned no records or threw an exception.
    ''' </summary>
    Public Shared Function GetMinValue(pTable As ITable, FieldName As String, ByRef exMessage As String) As Double
        Dim dMinVal As Double
        Dim dMaxVal As Double
        Dim dSumVal As Double
        Dim dMean As Double

        Try
            ' GetStats handles its own exceptions and returns 0 in that case, so failures inside
            ' it reach the same Double.MinValue result through this test.
            If GetStats(pTable, FieldName, dMaxVal, dMinVal, dMean, dSumVal) <= 0 Then
                dMinVal = Double.MinValue
            End If
        Catch ex As Exception
            dMinVal = Double.MinValue
        End Try
        GetMinValue = dMinVal
    End Function

    ''' <summary>
    ''' Computes the maximum, minimum, sum and mean of one field over every row and returns the row
    ''' count. Any exception is swallowed, and the count stays 0. ByRef outputs assigned before the
    ''' failure keep their new values; the others keep what the caller passed in.
    ''' </summary>
    Public Shared Function GetStats(pTable As ITable, FieldName As String, ByRef dMax As Double, ByRef dMin As Double, ByRef dMean As Double, ByRef dSum As Double) As Long
        Dim pCursor As ICursor = Nothing
        Dim pFeature As IFeature
        Dim lFeatCount As Integer
        Dim i As Integer, nIndx As Integer
        Dim nStep = 0
        Dim pFields As IFields
        Dim pField As IField
        Dim aVals() As Double
        Dim pStatisticsResults As IStatisticsResults = Nothing
        Dim dataStatistics As IDataStatistics = Nothing
        Dim nTotalCount As Long = 0

        Try
            pCursor = pTable.Search(Nothing, False)
            dataStatistics = New DataStatistics()
            dataStatistics.Field = FieldName
            dataStatistics.Cursor = pCursor
            ' Statistics are computed over the whole search cursor supplied on the previous lines,
            ' so the cursor has to be assigned before this call.
            pStatisticsResults = dataStatistics.Statistics()
            dMax = pStatisticsResults.Maximum
            dMin = pStatisticsResults.Minimum
            nTotalCount = pStatisticsResults.Count
            dSum = pStatisticsResults.Sum
            dMean = pStatisticsResults.Mean
        Catch ex As Exception
        Finally
            If Not dataStatistics Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(dataStatistics)
                dataStatistics = Nothing
            End If
            If Not pStatisticsResults Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pStatisticsResults)
                pStatisticsResults = Nothing
            End If
            If Not pCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
        End Try

        ' SetFromToNode uses this count to size its node list, and GetMinValue treats 0 or less as
        ' failure.
        Return nTotalCount
    End Function

    ''' <summary>
    ''' Returns the units value reported by the dataset's spatial reference alongside its false
    ''' origin. Returns 0 when there is no spatial reference. On an error it fills exceptionMessage
    ''' and returns the value reached so far.
    ''' </summary>
    Public Shared Function ReturnXYTolerance(ByVal geoData As IGeoDataset, ByRef exceptionMessage As String) As Double
        Dim sRef As ISpatialReference
        Dim origX, origY, xyTol As Double
        Dim dUnits As Double
        Dim intOut As Double = xyTol

        Try
            sRef = geoData.SpatialReference
            If Not sRef Is Nothing Then
                ' GetFalseOriginAndUnits fills the origin and units through ByRef arguments. Only
                ' the units value is returned.
                sRef.GetFalseOriginAndUnits(origX, origY, dUnits)
            End If
            ' When sRef is Nothing, dUnits keeps its default of 0, and that 0 is what the method
            ' returns.
            intOut = dUnits
        Catch err As Exception
            exceptionMessage = err.Message + "," + err.StackTrace
        End Try
        Return intOut
    End Function

#End Region
End Class
