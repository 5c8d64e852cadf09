' Supplies shared geometry and processing helpers: merging polygons by repeated union, turning
' catchment polygons into boundary lines, timing messages, degree conversion and running shell
' commands. Polygon2Polyline is the main path. It reads the layer's selection, widens it with a
' location selection, converts the polygons to lines through geoprocessing, and then trims and
' optionally copies the resulting lines. It calls WriteMsg after each step, passing the run start
' and the step start in ticks. All methods are Shared and the class declares no fields, so calls
' share no state within it except the debug level and utilities they read from outside.
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports System.Collections.Generic

''' <summary>
''' Only bit 1 of ProgDebugLevel is tested here, and it switches both the timing log and the status
''' messages on.
''' </summary>
<CLSCompliant(False)> Public Class ApHydroConfig
    Inherits ApConfig

    ''' <summary>
    ''' Collects each MFeature's Polygon in collection order and passes the list to the list
    ''' overload, so an empty collection yields Nothing; an item that is not an MFeature fails here,
    ''' outside the overload's per-polygon error handling.
    ''' </summary>
    Public Shared Function Try2MergePolygons(ByVal dFeatures As dCollection) As IPolygon

        '' Create a list of polygons
        Dim pPolygons As New List(Of IPolygon)
        For Each pFeature As MFeature In dFeatures
            pPolygons.Add(pFeature.Polygon)
        Next
        Return Try2MergePolygons(pPolygons)

    End Function

    ''' <summary>
    ''' Folds the polygons into one by union, left to right: the first polygon that gets through the
    ''' simplify step becomes the starting result, and each later one is unioned onto it. A polygon
    ''' whose simplify or union throws is logged and skipped, so the result covers only the others.
    ''' An empty list, or one where every polygon fails, returns Nothing.
    ''' </summary>
    Public Shared Function Try2MergePolygons(ByVal lPolygons As List(Of IPolygon)) As IPolygon
        ' Start time in ticks, handed to the log in Finally so debug runs record how long the
        ' whole merge took.
        Dim lT0 As Long = DateTime.Now.Ticks
        Dim pResultPolygon As IPolygon = Nothing
        Try
            For Each pPolygon As IPolygon In lPolygons
                '' Use a topological operator to union the polygons together.
                Try
                    Dim pTopoOp As ESRI.ArcGIS.Geometry.ITopologicalOperator4 = pPolygon
                    ' ITopologicalOperator operations expect simple geometries, so any input not
                    ' flagged simple is simplified in place and callers see their polygon changed.
                    If Not pTopoOp.IsKnownSimple Then
                        pTopoOp.IsKnownSimple = False
                        pTopoOp.Simplify()
                    End If
                    If pResultPolygon Is Nothing Then
                        pResultPolygon = pTopoOp
                    Else

                        ' The running result is checked before each union as well, because it is
                        ' the operand Union is called on.
                        Dim pResultTopoOp As ESRI.ArcGIS.Geometry.ITopologicalOperator4 = pResultPolygon
                        If Not pResultTopoOp.IsKnownSimple Then
                            pResultTopoOp.IsKnownSimple = False
                            pResultTopoOp.Simplify()
                        End If
                        ' Union returns a new geometry that replaces the running result; for
                        ' example three squares A, B, C give (A union B) union C.
                        pResultPolygon = pResultTopoOp.Union(pPolygon)
                    End If
                Catch ex As Exception
                    ' Catching per polygon keeps the loop going, so one bad geometry costs only
                    ' its own area in the result.
                    ApConfigBasic.write2Log("Try2MergePolygon,-857" & ex.Message, False)
                End Try
            Next
        Catch ex As Exception
            ' Reached only when the enumeration itself fails, for instance a Nothing list;
            ' whatever was merged so far is still returned.
            ApConfigBasic.write2Log("Try2MergePolygon,-861 " & ex.ToString, False)
        Finally
            ' Written in Finally so the elapsed time is logged even after an error.
            If ((ProgDebugLevel And 1) = 1) Then ApConfigBasic.write2Log("Try2MergePolygons: ", False, lT0)
        End Try
        Return pResultPolygon
    End Function

    ''' <summary>
    ''' Converts a polygon layer to boundary lines at PolylineFCPath. With a selection, it adds
    ''' neighbouring polygons, converts them all, then deletes lines that bound only neighbours.
    ''' When the target class already holds features, it converts into a separate class and appends
    ''' lines not yet present. With no selection, it converts the whole layer. Errors are reported
    ''' through messages and exMessage, not thrown, and lAllCatOIDs returns the original OIDs
    ''' followed by the neighbours.
    ''' </summary>
    Public Shared Function Polygon2Polyline(ByVal pFLPoly As ESRI.ArcGIS.Carto.IFeatureLayer, ByVal PolylineFCPath As String, _
                                            ByRef trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, _
                                            ByRef messages As ESRI.ArcGIS.Geodatabase.IGPMessages, _
                                            ByRef exMessage As String, _
                                            Optional ByVal bResetSelection As Boolean = False, _
                                            Optional ByRef lAllCatOIDs As List(Of Integer) = Nothing) As String
        Dim sMsg As String

        Dim pGeoProcessor As ESRI.ArcGIS.Geoprocessing.GeoProcessor
        Dim pGpResult As ESRI.ArcGIS.Geoprocessing.IGeoProcessorResult
        Dim pGPArguments As ESRI.ArcGIS.esriSystem.IVariantArray
        Dim pDs As ESRI.ArcGIS.Geodatabase.IDataset
        Dim pWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace
        Dim pFSelection As ESRI.ArcGIS.Carto.IFeatureSelection
        Dim pSelectionSet As ESRI.ArcGIS.Geodatabase.ISelectionSet

        Dim pFCResult As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim lT0 As Long = DateTime.Now.Ticks
        Dim lTm As Long = DateTime.Now.Ticks
        ' True when the target class already had features; the output then goes to a separate
        ' class that is merged back into pFC.
        Dim bNewFCCreated As Boolean = False
        Dim pIFeature As ESRI.ArcGIS.Geodatabase.IFeature
        Dim pGPUtilities2 As ESRI.ArcGIS.Geoprocessing.IGPUtilities2
        Dim lBdyOIDs As List(Of Integer)
        Dim pEnumIDs As ESRI.ArcGIS.Geodatabase.IEnumIDs
        Dim iTmpOID As Integer
        Dim lOrginalCatOIDs As List(Of Integer)
        Dim sMyNewFCName As String
        Dim sCatFCName As String = ""
        Dim bUpstreamFound, bUpstreamIN, bDstFlwIN As Boolean
        Dim Upstream_OBJECTID, DSTFLW_CATCHO_As_Integer As Integer
        Dim iCopiedCount As Integer = 0

        Try
            pGPUtilities2 = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass
            Dim pFC As ESRI.ArcGIS.Geodatabase.IFeatureClass
            pGeoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessorClass

            ' The layer's current selection count chooses between the neighbour-trimming path and
            ' converting the whole layer.
            pFSelection = pFLPoly
            pSelectionSet = pFSelection.SelectionSet

            lOrginalCatOIDs = New List(Of Integer)
            If pSelectionSet.Count > 0 Then
                Try
                    Dim pField As ESRI.ArcGIS.Geodatabase.IField
                    Dim pFeatureBuffer As IFeatureBuffer
                    Dim pSpatialFilter As ISpatialFilter
                    Dim pFCursor As IFeatureCursor
                    Dim pFeatCursorSub As IFeatureCursor
                    Dim pFCBufferSub As IFeatureCursor
                    Dim pFeat As IFeature
                    Dim pGeo As ESRI.ArcGIS.Geometry.IGeometry
                    Dim pPolyline As ESRI.ArcGIS.Geometry.IPolyline
                    Dim pPt As ESRI.ArcGIS.Geometry.IPoint
                    Dim pTopoOp As ESRI.ArcGIS.Geometry.ITopologicalOperator
                    Dim pTrnflds As TrnFields
                    Dim pTrnfld As TrnField
                    Dim lOID As Integer
                    Dim bGood2BufferSub As Boolean
                    Dim lLeftFld, lRightFld As Integer
                    Dim lToDeleteLnIDs As List(Of Integer)
                    Dim lToDeleteBufferLnIDs As List(Of Integer)

                    Try
                        ' A path that cannot be opened is treated as having no existing class, so
                        ' conversion writes straight to that path.
                        pFC = pGPUtilities2.OpenFeatureClassFromString(PolylineFCPath)
                    Catch ex As Exception
                        pFC = Nothing
                    End Try

                    If pFC IsNot Nothing Then
                        i = pFC.FeatureCount(Nothing)
                        ' For an existing class with, say, 40 lines, a name from
                        ' GetUniqueFeatureClassName in the same workspace is put into
                        ' PolylineFCPath. Conversion then writes to that new class while pFC still
                        ' refers to the existing one; an empty existing class does not take this
                        ' branch.
                        If i > 0 Then
                            bNewFCCreated = True
                            pDs = pFC
                            sCatFCName = pDs.Name
                            sMyNewFCName = pApProgMgr.pUtils.GetUniqueFeatureClassName(pDs.Workspace, sCatFCName)
                            PolylineFCPath = ApConfig.StringReplaceLast(PolylineFCPath, sCatFCName, sMyNewFCName, True)
                        End If
                    End If

                    lBdyOIDs = New List(Of Integer)
                    pEnumIDs = pSelectionSet.IDs
                    iTmpOID = pEnumIDs.Next
                    ' A new list replaces whatever the caller passed, so nothing is appended to an
                    ' earlier list.
                    lAllCatOIDs = New List(Of Integer)
                    ' IEnumIDs.Next returns -1 once the IDs are exhausted, which ends the loop.
                    While iTmpOID >= 0
                        lOrginalCatOIDs.Add(iTmpOID)
                        lAllCatOIDs.Add(iTmpOID)
                        iTmpOID = pEnumIDs.Next
                    End While
                    sMsg = "Collect original " & pSelectionSet.Count & " selected features..."
                    WriteMsg(sMsg, lT0, lTm)
                    lTm = DateTime.Now.Ticks

                    ' Only the layer and the relation are passed; the layer's selection afterwards
                    ' is read back below to find what was added.
                    pGPArguments = New ESRI.ArcGIS.esriSystem.VarArray
                    pGPArguments.Add(pFLPoly)
                    pGPArguments.Add("INTERSECT")

                    pGpResult = pGeoProcessor.Execute("SelectLayerByLocation", pGPArguments, trackcancel)
                    pFSelection = pFLPoly
                    pSelectionSet = pFSelection.SelectionSet
                    '' Reselect the same and see what has been added
                    pEnumIDs = pSelectionSet.IDs
                    iTmpOID = pEnumIDs.Next

                    ' An OID absent from the original list is a neighbour: original {5,7} and
                    ' reselection {5,7,12,13} give lBdyOIDs {12,13} and lAllCatOIDs {5,7,12,13}.
                    While iTmpOID >= 0
                        If Not lOrginalCatOIDs.Contains(iTmpOID) Then
                            lBdyOIDs.Add(iTmpOID)
                            lAllCatOIDs.Add(iTmpOID)
                        End If
                        iTmpOID = pEnumIDs.Next
                    End While

                    sMsg = "Collect reselect " & pSelectionSet.Count & " selected features..."
                    If messages IsNot Nothing Then
                        messages.AddMessage("Adding neighboring catchments to selection. " & "Processing " & pSelectionSet.Count & " features...")
                    End If
                    WriteMsg(sMsg, lT0, lTm)
                    lTm = DateTime.Now.Ticks

                    pGPArguments = New ESRI.ArcGIS.esriSystem.VarArray
                    pGPArguments.Add(pFLPoly)
                    pGPArguments.Add(PolylineFCPath)
                    ' Run on the layer, so the conversion covers the widened selection rather than
                    ' the original one.
                    pGpResult = pGeoProcessor.Execute("PolygonToLine_management", pGPArguments, trackcancel)
                    ' Severity 2 is the error level; even after an error the method goes on to
                    ' open the output path below.
                    If pGpResult.MaxSeverity < 2 Then
                        exMessage = ""
                    Else
                        exMessage = GDBHelper.ReturnGPMessages(pGpResult)
                        If messages IsNot Nothing Then
                            messages.AddError(2, exMessage)
                        End If
                    End If
                    ' The output is opened from the possibly rewritten path, and an edit operation
                    ' is started on its workspace so the deletions below are grouped.
                    pFCResult = pGPUtilities2.OpenFeatureClassFromString(PolylineFCPath)
                    pDs = pFCResult
                    pWorkspace = pDs.Workspace
                    pGPUtilities2.StartEditOperation(pWorkspace, False)

                    sMsg = "PolygonToPolyline on " & pSelectionSet.Count & " selected features..."
                    WriteMsg(sMsg, lT0, lTm)
                    lTm = DateTime.Now.Ticks

                    ''find the lines that go with the selected polygons and their neighbors
                    ''check both left and right IDs against the list of neighboring catchments
                    lToDeleteLnIDs = New List(Of Integer)
                    lToDeleteBufferLnIDs = New List(Of Integer)
                    ' FindField gives the column indexes of the polygon IDs on each side of a
                    ' line; a missing field returns -1, and reading it throws into the catch
                    ' below.
                    lLeftFld = pFCResult.Fields.FindField(FN_LEFT_FID)
                    lRightFld = pFCResult.Fields.FindField(FN_RIGHT_FID)
                    pFCursor = pFCResult.Search(Nothing, False)
                    pFeat = pFCursor.NextFeature
                    While Not pFeat Is Nothing
                        bUpstreamFound = False
                        DSTFLW_CATCHO_As_Integer = pFeat.Value(lRightFld)
                        Upstream_OBJECTID = pFeat.Value(lLeftFld)
                        bDstFlwIN = lBdyOIDs.Contains(DSTFLW_CATCHO_As_Integer)
                        bUpstreamIN = lBdyOIDs.Contains(Upstream_OBJECTID)

                        ' A line is deleted when it bounds only neighbours or a neighbour and the
                        ' outside (-1). For example, left 12 (a neighbour) and right -1 is
                        ' deleted, while left 5 (an original) and right -1 is kept.
                        If DSTFLW_CATCHO_As_Integer = -1 AndAlso bUpstreamIN Then
                            lToDeleteLnIDs.Add(pFeat.OID)
                        ElseIf Upstream_OBJECTID = -1 AndAlso bDstFlwIN Then
                            lToDeleteLnIDs.Add(pFeat.OID)
                        Else
                            ' A line between two neighbours is deleted. A line between an original
                            ' and a neighbour, such as 5 and 12, only goes to the second list and
                            ' stays in the class.
                            If (bUpstreamIN And bDstFlwIN) Then
                                lToDeleteLnIDs.Add(pFeat.OID)
                            ElseIf bUpstreamIN Or bDstFlwIN Then
                                lToDeleteBufferLnIDs.Add(pFeat.OID)
                            End If
                        End If
                        pFeat = pFCursor.NextFeature
                    End While
                    ' The search cursor is released before lines are fetched and deleted by OID.
                    If pFCursor IsNot Nothing Then
                        Runtime.InteropServices.Marshal.ReleaseComObject(pFCursor)
                        pFCursor = Nothing
                    End If

                    sMsg = "Collect " & lToDeleteLnIDs.Count & " buffered lines to delete..."
                    WriteMsg(sMsg, lT0, lTm)
                    lTm = DateTime.Now.Ticks
                    For Each iTmpOID In lToDeleteLnIDs
                        pFeat = pFCResult.GetFeature(iTmpOID)
                        pFeat.Delete()
                    Next
                    sMsg = "Delete " & lToDeleteLnIDs.Count & " buffered lines."
                    WriteMsg(sMsg, lT0, lTm)
                    ''=============================================================================================
                    If bNewFCCreated Then
                        If pWorkspace IsNot Nothing Then pGPUtilities2.StopEditOperation(pWorkspace, "Polyline Created at " & PolylineFCPath)
                        pGPUtilities2.StartEditOperation(pWorkspace, False)

                        lTm = DateTime.Now.Ticks
                        ''==================================================================================

                        Try
                            ' The insert cursor buffers writes, and the spatial filter tests
                            ' intersection against the existing class's shape field.
                            pFCBufferSub = pFC.Insert(True)
                            pFeatureBuffer = pFC.CreateFeatureBuffer
                            pSpatialFilter = New ESRI.ArcGIS.Geodatabase.SpatialFilter
                            pSpatialFilter.GeometryField = pFC.ShapeFieldName
                            pSpatialFilter.SpatialRel = ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum.esriSpatialRelIntersects

                            pTrnflds = New TrnFields

                            For i = 0 To pFCResult.Fields.FieldCount - 1
                                pField = pFCResult.Fields.Field(i)
                                ' Builds a field map from the converted class to the existing
                                ' class by name. OID, geometry and read-only fields are left out,
                                ' as are names the existing class lacks.
                                If pField.Type <> ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeOID AndAlso _
                                   pField.Type <> ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeGeometry AndAlso _
                                   pField.Editable Then
                                    pTrnfld = New TrnField
                                    pTrnfld.lFromField = i
                                    pTrnfld.lToField = pFC.Fields.FindField(pField.Name)
                                    If pTrnfld.lToField >= 0 Then
                                        pTrnfld.FromField = pField.Name
                                        pTrnflds.Add(pTrnfld, "")
                                    End If
                                End If
                            Next

                            pFCursor = pFCResult.Search(Nothing, False)
                            pFeat = pFCursor.NextFeature
                            While Not pFeat Is Nothing
                                lOID = pFeat.OID
                                pPolyline = pFeat.ShapeCopy
                                bGood2BufferSub = True
                                pPt = New ESRI.ArcGIS.Geometry.PointClass
                                ' Takes the point halfway along the line, measured as a ratio of
                                ' its length.
                                pPolyline.QueryPoint(ESRI.ArcGIS.Geometry.esriSegmentExtension.esriNoExtension, 0.5, True, pPt)
                                pTopoOp = pPt
                                ' The search radius scales with the line: a 500-unit line gets a
                                ' 10-unit circle around its midpoint.
                                pGeo = pTopoOp.Buffer(pPolyline.Length / 50#)
                                pSpatialFilter.Geometry = pGeo
                                pFeatCursorSub = pFC.Search(pSpatialFilter, False)
                                pIFeature = pFeatCursorSub.NextFeature()

                                ' Any existing feature inside that circle marks the line as
                                ' already present, so it is not copied; only the first hit is
                                ' needed.
                                If Not pIFeature Is Nothing Then
                                    bGood2BufferSub = False
                                    Runtime.InteropServices.Marshal.ReleaseComObject(pIFeature)
                                    pIFeature = Nothing
                                End If

                                ' Releasing the per-line cursor each pass keeps one COM cursor
                                ' open at a time instead of one per line.
                                If pFeatCursorSub IsNot Nothing Then
                                    Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCursorSub)
                                    pFeatCursorSub = Nothing
                                End If
                                If bGood2BufferSub Then
                                    iCopiedCount = iCopiedCount + 1
                                    For Each pTrnfld In pTrnflds
                                        Try
                                            ' The one buffer is reused for every insert, so a
                                            ' field whose copy fails keeps the value from the
                                            ' previously inserted line.
                                            pFeatureBuffer.Value(pTrnfld.lToField) = pFeat.Value(pTrnfld.lFromField)
                                        Catch ex As Exception
                                            ApConfig.Write2Log("Polygon2Polyline: -5555" & ex.ToString, False, -1, True, "", Nothing)
                                        End Try
                                    Next
                                    pFeatureBuffer.Shape = pPolyline
                                    pFCBufferSub.InsertFeature(pFeatureBuffer)
                                End If
                                If iCopiedCount Mod 100 = 0 Then
                                    sMsg = iCopiedCount & " lines copied to " & sCatFCName
                                End If
                                pFeat = pFCursor.NextFeature
                            End While
                        Catch ex As Exception
                            ApConfig.Write2Log("Polygon2Polyline: -5556" & ex.ToString, False, -1, True, "", Nothing)
                            ' The temporary class is kept so the converted lines remain available.
                            pFCResult = Nothing
                        Finally
                            ' Flushing writes the buffered inserts before the cursor is released
                            ' and the edit operation stopped. Clearing pWorkspace stops the outer
                            ' Finally from stopping it a second time.
                            If pFCBufferSub IsNot Nothing Then
                                pFCBufferSub.Flush()
                                Runtime.InteropServices.Marshal.ReleaseComObject(pFCBufferSub)
                            End If

                            If pWorkspace IsNot Nothing Then pGPUtilities2.StopEditOperation(pWorkspace, "Polyline Created " & sCatFCName)
                            pWorkspace = Nothing
                            If pFCursor IsNot Nothing Then
                                Runtime.InteropServices.Marshal.ReleaseComObject(pFCursor)
                                pFCursor = Nothing
                            End If
                            If pFeatCursorSub IsNot Nothing Then
                                Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCursorSub)
                                pFeatCursorSub = Nothing
                            End If

                            ' Forcing collection lets leftover COM wrappers let go of the
                            ' converted class before it is deleted.
                            System.GC.Collect()
                            System.GC.WaitForPendingFinalizers()

                            ' The converted class is deleted only after a successful copy; after
                            ' an error pFCResult was cleared, so it stays.
                            If pFCResult IsNot Nothing Then
                                pDs = pFCResult
                                pDs.Delete()
                            End If
                        End Try
                    End If
                    ' The count covers only the lines inserted into the existing class; it stays 0
                    ' when no existing class was found.
                    sMsg = iCopiedCount & " lines copied to " & sCatFCName
                    WriteMsg(sMsg, lT0, lTm)
                    ''----------------------------------------------------------------------------------------
                    If bResetSelection Then
                        'restore the original selection
                        pFSelection = pFLPoly
                        ' The original OIDs are restored by count and first array element. The
                        ' list is not empty here, because this path only runs for a non-empty
                        ' selection.
                        pFSelection.Clear()

                        pFSelection.SelectionSet.AddList(lOrginalCatOIDs.Count, lOrginalCatOIDs.ToArray()(0))
                        pFSelection.SelectionSet.Refresh()
                    End If
                    ''----------------------------------------------------------------------------------------

                Catch ex As Exception
                    ' Failures on this path are added as ordinary messages rather than errors, and
                    ' the method still returns normally.
                    If messages IsNot Nothing Then
                        messages.AddMessage(ex.ToString)
                    End If
                Finally
                    ' Stops the edit operation still open when the copy branch did not run or
                    ' failed before its own Finally.
                    If pWorkspace IsNot Nothing Then pGPUtilities2.StopEditOperation(pWorkspace, "Polyline Created at " & PolylineFCPath)
                End Try

            Else
                ' With nothing selected, every feature is selected so the conversion covers the
                ' whole layer, and the selection is cleared again afterwards.
                pFSelection.SelectFeatures(Nothing, ESRI.ArcGIS.Carto.esriSelectionResultEnum.esriSelectionResultNew, False)
                pGPArguments = New ESRI.ArcGIS.esriSystem.VarArray
                pGPArguments.Add(pFLPoly)
                pGPArguments.Add(PolylineFCPath)
                pGpResult = pGeoProcessor.Execute("PolygonToLine_management", pGPArguments, trackcancel)
                If pGpResult.MaxSeverity < 2 Then
                    exMessage = ""
                Else
                    exMessage = GDBHelper.ReturnGPMessages(pGpResult)
                    If messages IsNot Nothing Then
                        messages.AddError(2, exMessage)
                    End If
                End If

                pFSelection.Clear()
            End If
        Catch ex As Exception
            If messages IsNot Nothing Then
                messages.AddMessage(ex.ToString)
            End If
        Finally
        End Try

        ' Returns the last progress text built on the selection path; the no-selection path
        ' assigns none, so it returns Nothing there.
        Return sMsg
    End Function


    ''' <summary>
    ''' ds is the tick count when the run began and dds when the current step began, as
    ''' Polygon2Polyline passes lT0 and lTm. Nothing happens unless bit 1 of ProgDebugLevel is set.
    ''' 10000000 is the number of DateTime ticks in a second.
    ''' </summary>
    Public Shared Sub WriteMsg(ByVal sMsg As String, ByVal ds As Long, Optional ByVal dds As Long = -1)
        If (ProgDebugLevel And 1) = 1 Then
            ' The default dds of -1 leaves out the step time and keeps only the total.
            If dds > 0 Then
                sMsg = sMsg & " dds= " & GetDSMsg(dds, -1, 10000000, "0.00", "s")
            End If
            pApProgMgr.pUtils.SetMsg(sMsg & " dt=" & GetDSMsg(ds, -1, 10000000, "0.00", "s"))
            If (ProgDebugLevel And 1) = 1 Then ApConfigBasic.write2Log(sMsg, False, ds)
            ' DoEvents processes pending window messages so the status text repaints during long
            ' runs.
            System.Windows.Forms.Application.DoEvents()
        End If
    End Sub
    ''' <summary>
    ''' Splits decimal degrees into whole degrees, minutes and rounded seconds. Only the degrees
    ''' carry the sign. For example, -45.7625 gives 45.7625, then 45 degrees, then Int(0.7625*60) =
    ''' 45 minutes, then round(0.0125*3600) = 45 seconds, so the result is -45 45 45. For values
    ''' between -1 and 0 the degrees are 0, so the first non-zero part carries the sign. It returns False with all outputs
    ''' set to 0 if an exception occurs.
    ''' </summary>
    Public Overloads Shared Function ConvertDecimalDegreesToDegMinSec(ByRef dCoordDD As Double, _
                                                                      ByRef iDeg As Integer, _
                                                                      ByRef iMin As Integer, _
                                                                      ByRef iSec As Integer) As Boolean
        Dim Negative As Integer
        Dim LatDD As Double

        Try
            ConvertDecimalDegreesToDegMinSec = False
            ' Math.Sign gives -1, 0 or 1; an input of 0 produces all zero parts.
            Negative = Math.Sign(dCoordDD)
            LatDD = Math.Abs(dCoordDD)
            ' Int truncates the absolute value, so the fractional part feeds the minutes and
            ' seconds.
            iDeg = Int(LatDD)
            iMin = Int((LatDD - iDeg) * 60)
            iSec = Math.Round(((LatDD - iDeg - (iMin / 60)) * 3600), 0)
            ' Rounding can reach 60 and carry upward: 10.99999 gives 10, 59 and round(59.96) = 60
            ' seconds, which becomes 0 seconds and 60 minutes, then 11 degrees 0 minutes 0
            ' seconds.
            If iSec = 60 Then iSec = 0 : iMin = iMin + 1
            If iMin = 60 Then iMin = 0 : iDeg = iDeg + 1
            If iDeg <> 0 Then
                iDeg = iDeg * Negative
            ElseIf iMin <> 0 Then
                iMin = iMin * Negative
            Else
                iSec = iSec * Negative
            End If
            ConvertDecimalDegreesToDegMinSec = True
        Catch ex As Exception
            ' On any exception all three outputs are reset to 0 and the function's result stays
            ' False.
            iDeg = 0
            iMin = 0
            iSec = 0
            iDeg = 0
            iMin = 0
            iSec = 0
        End Try
    End Function
    ''' <summary>
    ''' Runs the text through cmd /c in a hidden window and waits for it to end, echoing its output
    ''' and error text to the console. exMessage is changed only when the command writes to standard
    ''' error. A failure to start is printed and not raised, leaving exMessage untouched.
    ''' </summary>
    Public Shared Sub ExecuteCommandSync(ByVal Command As Object, Optional ByRef exMessage As String = "")
        Try
            'Create the ProcessStartInfo object
            Dim processInfo As New System.Diagnostics.ProcessStartInfo("cmd", "/c " + Command)

            'Set the standard output to redirected so that we can capture it
            processInfo.RedirectStandardOutput = True
            ' Redirecting the streams requires UseShellExecute to be False.
            processInfo.UseShellExecute = False
            processInfo.CreateNoWindow = True
            processInfo.RedirectStandardError = True

            'Create the process
            Dim process As New System.Diagnostics.Process()
            process.StartInfo = processInfo

            'Start the process
            process.Start()
            ' Standard output is read on another thread so that neither pipe can fill up
            ' while the other one is being read.
            Dim readOutput As Func(Of String) = AddressOf process.StandardOutput.ReadToEnd
            Dim outputResult As IAsyncResult = readOutput.BeginInvoke(Nothing, Nothing)
            Dim errormsg As String = process.StandardError.ReadToEnd
            Console.WriteLine(errormsg)
            ' Empty error text leaves whatever the caller had in exMessage.
            If errormsg <> "" Then
                exMessage = errormsg
            End If

            'Read the output from the external program
            Dim output As String = readOutput.EndInvoke(outputResult)
            Console.WriteLine(output)
            process.WaitForExit()
            process.Dispose()


        Catch ex As Exception
            ' Exceptions are printed only, so the caller gets no signal beyond an unchanged
            ' exMessage.
            Console.WriteLine(ex.Message)
        End Try

    End Sub

End Class
