' Holds shared helpers for hydrology work on polygon and line feature classes: unioning polygons
' into one, turning selected catchment polygons into boundary lines, converting decimal degrees to
' degrees, minutes and seconds, running a shell command, and tracing connected rows through ID and
' down-ID fields. Polygon2Polyline is the longest path: it reads the layer's selection, widens it
' with neighbouring polygons, runs the PolygonToLine tool, prunes lines that only border the added
' neighbours, and can append the result into an existing class. Timing output is gated by bit 1 of
' ApConfigBasic.ProgDebugLevel and goes through WriteMsg, which also uses the shared pApProgMgr.
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Diagnostics
Imports System.Collections
Imports System.IO
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesGDB
Imports System.Windows.Forms
Imports RAS41
Partial Public Class ApHydroConfig
    Inherits ApConfig

    ''' <summary>
    ''' Result codes: -1 marks a system error, 0 success, small positive values a warning or a
    ''' missing map, configuration node or layer, and values above 1000 a stop request or an unfound
    ''' HUC unit.
    ''' </summary>
    Public Enum EnumReturns
        SystemErr = -1
        Success = 0
        Warning = 1
        MapIsNothing = 2
        ConfigNodeNotFound = 3
        LayerNotFound = 4
        StopProcessing = 1001
        HucUnitNotFound = 1002
    End Enum

    ''' <summary>
    ''' Summary operations are numbered from 1, so 0 is not a member of this enum.
    ''' </summary>
    Public Enum ApSummarizeOperation
        ApSum = 1
        ApMin = 2
        ApMax = 3
        ApAverage = 4
        ApCount = 5
        ApMedian = 6
        ApMode = 7
        ApStandardDeviation = 8
        ApWeightedAverage = 9
    End Enum
    ''' <summary>
    ''' Three-state progress flag in which failure is the only negative value.
    ''' </summary>
    Public Enum IsDone
        NotDone = 0
        Done = 1
        Failed = -1
    End Enum
    ''' <summary>
    ''' Pulls the Polygon of each MFeature into a list and hands it to the list overload. The For
    ''' Each casts every item to MFeature outside any Try, so an item of another type throws to the
    ''' caller.
    ''' </summary>
    Public Shared Function Try2MergePolygons(ByVal dFeatures As dCollection) As IPolygon
        Dim pPolygons As New List(Of IPolygon)
        For Each pf As MFeature In dFeatures
            pPolygons.Add(pf.Polygon)
        Next
        Return Try2MergePolygons(pPolygons)
    End Function
    ''' <summary>
    ''' Folds the list into one polygon by repeated Union. An empty list returns Nothing, and a
    ''' one-item list returns that polygon object itself. Inputs not flagged simple are simplified
    ''' in place, so the caller's geometries can change.
    ''' </summary>
    Public Shared Function Try2MergePolygons(ByVal lPolygons As List(Of IPolygon)) As IPolygon
        Dim pCatPolygon As IPolygon = Nothing
        Dim pPolygon As IPolygon

        ' Start tick for the elapsed time logged in Finally.
        Dim tN1 As Long = DateTime.Now.Ticks
        Try
            For Each pPolygon In lPolygons
                Try
                    Dim pTopoOp As ITopologicalOperator4 = pPolygon
                    ' Simplify runs only when the geometry is not already flagged simple, because
                    ' Union expects simple operands.
                    If pTopoOp.IsKnownSimple = False Then
                        pTopoOp.IsKnownSimple = False
                        pTopoOp.Simplify()
                    End If
                    ' The first polygon that gets through simplification becomes the accumulator.
                    ' If it throws, the next polygon takes its place.
                    If pCatPolygon Is Nothing Then
                        pCatPolygon = pTopoOp
                    Else
                        ' The accumulator is checked again because a Union result may not carry
                        ' the simple flag.
                        Dim pTopoOp2 As ITopologicalOperator4 = pCatPolygon
                        If pTopoOp2.IsKnownSimple = False Then
                            pTopoOp2.IsKnownSimple = False
                            pTopoOp2.Simplify()
                        End If

                        ' Union returns a new geometry, which replaces the accumulator, so the
                        ' inputs other than the first are not modified by this step.
                        pCatPolygon = pTopoOp2.Union(pPolygon)
                    End If
                Catch ex As Exception
                    ' A failure on one polygon is logged and that polygon is skipped, and the
                    ' union built so far is kept.
                    ApConfigBasic.write2Log("Try2MergePolygon,-857" & ex.Message, False)
                End Try
            Next
        Catch ex As Exception
            ApConfigBasic.write2Log("Try2MergePolygon,-861 " & ex.ToString(), False)
        Finally
            ' Elapsed time is logged only when bit 1 of the debug level is set.
            If (ApConfigBasic.ProgDebugLevel And 1) = 1 Then ApConfigBasic.write2Log("Try2MergePolygons: ", False, tN1)
        End Try
        Return pCatPolygon
    End Function

    ''' <summary>
    ''' Writes boundary lines for pFLPoly's selection to PolylineFCPath. With a selection, it adds
    ''' neighbouring polygons, converts them, deletes lines that touch only neighbours, and, when
    ''' the target already has features, appends only lines not yet present. lAllCatOIDs receives
    ''' the original IDs followed by the neighbour IDs. Tool errors go to exMessage and messages.
    ''' The return value is the last progress text.
    ''' </summary>
    Public Shared Function Polygon2Polyline(ByVal pFLPoly As IFeatureLayer, ByVal PolylineFCPath As String, _
      ByRef trackcancel As ITrackCancel, ByRef messages As IGPMessages, ByRef exMessage As String, _
      Optional ByVal bResetSelection As Boolean = False, Optional ByRef lAllCatOIDs As List(Of Integer) = Nothing) As String
        Dim strReport As String
        Dim pWorkspace As IWorkspace = Nothing
        Dim wFeatureCursor As IFeatureCursor = Nothing
        Dim pClsFilFeatureCrsrToApp As IFeatureCursor = Nothing
        Dim pFSelection As IFeatureSelection
        Dim pselectionset As ISelectionSet
        Dim lSelectedCat As List(Of Integer)
        Dim appGPUtils As IGPUtilities2
        Dim pGeoProcessor As GeoProcessor
        Dim pVariantArray As IVariantArray
        Dim pGPResult As IGeoProcessorResult
        Dim newFeatureClass As IFeatureClass
        Dim tN0 As Long = DateTime.Now.Ticks
        Dim tN1 As Long = DateTime.Now.Ticks
        ' Set when the target class already holds features. The tool then writes to a uniquely
        ' named class whose lines are appended into the target and which is deleted afterwards.
        Dim bDelShpFieldTable As Boolean = False
        Dim pDS As IDataset
        Dim NewTableName As String
        ' Counts the lines appended into the existing target class.
        Dim n As Integer = 0
        Dim sTableName As String = ""
        Dim pWFeatureFromApp As IFeature
        Try
            appGPUtils = New GPUtilitiesClass
            pGeoProcessor = New GeoProcessor

            pFSelection = pFLPoly
            pselectionset = pFSelection.SelectionSet
            lSelectedCat = New List(Of Integer)
            '' Make sure we process only features that are selected for both left and right
            If pselectionset.Count > 0 Then
                Try
                    'Select all polygons that intersect/adjoin polygons in current selection
                    Try
                        ' A target that cannot be opened is treated as absent, so the tool writes
                        ' straight to PolylineFCPath.
                        newFeatureClass = appGPUtils.OpenFeatureClassFromString(PolylineFCPath)
                    Catch ex As Exception
                        newFeatureClass = Nothing
                    End Try
                    If Not newFeatureClass Is Nothing Then
                        i = newFeatureClass.FeatureCount(Nothing)
                        If i > 0 Then
                            bDelShpFieldTable = True
                            pDS = newFeatureClass
                            sTableName = pDS.Name
                            ' The unique name keeps the tool from overwriting the populated class.
                            ' The path is rewritten to point at that name, while sTableName keeps
                            ' the target's name for messages.
                            NewTableName = pApProgMgr.pUtils.GetUniqueFeatureClassName(pDS.Workspace, sTableName)
                            PolylineFCPath = ApConfig.StringReplaceLast(PolylineFCPath, sTableName, NewTableName, True)
                        End If
                    End If
                    ' Receives only the IDs that the location selection adds beyond the user's
                    ' original selection.
                    Dim lReselectCat As New List(Of Integer)
                    Dim pEnumID As IEnumIDs = pselectionset.IDs
                    ' IEnumIDs.Next returns -1 when the IDs run out, which ends the loops below.
                    Dim iPID As Integer = pEnumID.Next
                    lAllCatOIDs = New List(Of Integer)
                    Do While iPID >= 0
                        lSelectedCat.Add(iPID)
                        lAllCatOIDs.Add(iPID)
                        iPID = pEnumID.Next
                    Loop
                    strReport = "Collect original " & pselectionset.Count & " selected features..."
                    WriteMsg(strReport, tN0, tN1)
                    tN1 = DateTime.Now.Ticks
                    Dim pFeatureCursor As IFeatureCursor

                    pVariantArray = New VarArray
                    pVariantArray.Add(pFLPoly)
                    pVariantArray.Add("INTERSECT")
                    ' SelectLayerByLocation gets only the layer and the relation, and the layer's
                    ' resulting selection is read back below.
                    pGPResult = CType(pGeoProcessor, IGeoProcessor).Execute("SelectLayerByLocation", pVariantArray, trackcancel)

                    pFSelection = CType(pFLPoly, IFeatureSelection)
                    pselectionset = pFSelection.SelectionSet
                    pEnumID = pselectionset.IDs
                    iPID = pEnumID.Next

                    ' Any ID not in the original list is a neighbour. For example, an original
                    ' selection {5} that grows to {5, 7, 9} gives a neighbour list of {7, 9}.
                    Do While iPID >= 0
                        If Not lSelectedCat.Contains(iPID) Then
                            lReselectCat.Add(iPID)
                            lAllCatOIDs.Add(iPID)
                        End If
                        iPID = pEnumID.Next
                    Loop
                    strReport = "Collect reselect " & pselectionset.Count & " selected features..."
                    If Not (messages Is Nothing) Then
                        messages.AddMessage("Adding neighboring catchments to selection. Processing " & pselectionset.Count & " features...")
                    End If
                    WriteMsg(strReport, tN0, tN1)
                    tN1 = DateTime.Now.Ticks
                    pVariantArray = New ESRI.ArcGIS.esriSystem.VarArray()
                    pVariantArray.Add(pFLPoly)
                    pVariantArray.Add(PolylineFCPath)
                    ' The geoprocessing tool acts on the layer's current selection, so the output
                    ' covers originals and neighbours. Its LEFT_FID and RIGHT_FID fields hold the
                    ' polygon on each side, or -1 where there is none.
                    pGPResult = CType(pGeoProcessor, IGeoProcessor).Execute("PolygonToLine_management", pVariantArray, trackcancel)
                    ' Severity 2 means an error. The messages are recorded, but the code still
                    ' goes on to open the output, and a missing output then throws into the outer
                    ' Catch.
                    If pGPResult.MaxSeverity < 2 Then
                        exMessage = ""
                    Else
                        exMessage = GDBHelper.ReturnGPMessages(pGPResult)
                        If Not (messages Is Nothing) Then
                            messages.AddError(2, exMessage)
                        End If
                    End If
                    Dim pLFC As IFeatureClass = appGPUtils.OpenFeatureClassFromString(PolylineFCPath)
                    pDS = pLFC
                    pWorkspace = pDS.Workspace
                    ' The deletions below run inside this edit operation on the output's
                    ' workspace.
                    appGPUtils.StartEditOperation(pWorkspace, False)
                    strReport = "PolygonToPolyline on " & pselectionset.Count & " selected features..."
                    WriteMsg(strReport, tN0, tN1)
                    tN1 = DateTime.Now.Ticks

                    'Special treatment for lines that did not associate with polygons.  
                    'One end of the line should be associated with a polygon.  If not, remove. 
                    Dim lDeleteLines As New List(Of Integer)
                    Dim lKeepLines As New List(Of Integer)
                    Dim iRField, iLField As Integer
                    iLField = pLFC.Fields.FindField(FN_LEFT_FID)
                    iRField = pLFC.Fields.FindField(FN_RIGHT_FID)
                    Dim iRFID, iLFID As Integer
                    Dim bLDeleted, bRDeleted As Boolean
                    pFeatureCursor = pLFC.Search(Nothing, False)
                    Dim pLFeature As IFeature = pFeatureCursor.NextFeature
                    'Loop in the polygonToLine feature class
                    Do Until pLFeature Is Nothing
                        ' Each flag tests the opposite side's FID: bLDeleted checks the right FID
                        ' and bRDeleted checks the left FID against the neighbour list.
                        iRFID = pLFeature.Value(iRField)
                        iLFID = pLFeature.Value(iLField)
                        bLDeleted = lReselectCat.Contains(iRFID)
                        bRDeleted = lReselectCat.Contains(iLFID)
                        'If either right or left is not selected and the other is, mark the line for deleting
                        If (iRFID = -1 AndAlso bRDeleted = True) OrElse (iLFID = -1 AndAlso bLDeleted = True) Then
                            lDeleteLines.Add(pLFeature.OID)
                        ElseIf (bRDeleted = True AndAlso bLDeleted = True) Then
                            'if both are deseletion marked, remove the line
                            lDeleteLines.Add(pLFeature.OID)
                        ElseIf (bRDeleted = True OrElse bLDeleted = True) Then
                            'if either is deseletion marked, mark the line as intersection
                            lKeepLines.Add(pLFeature.OID)
                        End If
                        pLFeature = pFeatureCursor.NextFeature
                    Loop
                    ' The search cursor is released before GetFeature and Delete, so deletions
                    ' never run while this cursor is open.
                    Marshal.ReleaseComObject(pFeatureCursor)
                    pFeatureCursor = Nothing
                    strReport = "Collect " & lDeleteLines.Count & " buffered lines to delete..."
                    WriteMsg(strReport, tN0, tN1)
                    tN1 = DateTime.Now.Ticks
                    'Remove the lines for which both sides deselected
                    For Each lid As Integer In lDeleteLines
                        pLFeature = pLFC.GetFeature(lid)
                        pLFeature.Delete()
                    Next
                    strReport = "Delete " & lDeleteLines.Count & " buffered lines."
                    WriteMsg(strReport, tN0, tN1)
                    ' Append path: copy the pruned lines into the populated target and then drop
                    ' the uniquely named class.
                    If bDelShpFieldTable Then
                        If Not pWorkspace Is Nothing Then
                            ' Closes the delete operation and opens a new one for the inserts.
                            appGPUtils.StopEditOperation(pWorkspace, "Polyline Created at " & PolylineFCPath)
                        End If
                        appGPUtils.StartEditOperation(pWorkspace, False)

                        tN1 = DateTime.Now.Ticks
                        Try
                            ' The insert cursor buffers its rows, and they are written by the
                            ' Flush in Finally.
                            pClsFilFeatureCrsrToApp = newFeatureClass.Insert(True)
                            Dim pClsFilFeatureBuffer As IFeatureBuffer = newFeatureClass.CreateFeatureBuffer
                            Dim pSpatialFilter As ISpatialFilter = New SpatialFilter
                            pSpatialFilter.GeometryField = newFeatureClass.ShapeFieldName
                            pSpatialFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects

                            ' Maps each editable, non-OID, non-geometry field of the new lines to
                            ' the target field with the same name. Fields absent from the target
                            ' are left out.
                            Dim trcFields As New TrnFields
                            For i = 0 To pLFC.Fields.FieldCount - 1
                                Dim pField As IField = pLFC.Fields.Field(i)
                                If pField.Type <> esriFieldType.esriFieldTypeOID AndAlso pField.Type <> esriFieldType.esriFieldTypeGeometry AndAlso pField.Editable Then
                                    Dim trcFld As New TrnField
                                    trcFld.lFromField = i
                                    trcFld.lToField = newFeatureClass.Fields.FindField(pField.Name)
                                    If trcFld.lToField >= 0 Then
                                        trcFld.FromField = pField.Name
                                        trcFields.Add(trcFld, "")
                                    End If
                                End If
                            Next
                            'insert the lines that are not yet present into the existing feature class
                            pFeatureCursor = pLFC.Search(Nothing, False)
                            pLFeature = pFeatureCursor.NextFeature()
                            While Not pLFeature Is Nothing
                                Dim currPLid As Integer = pLFeature.OID
                                Dim sFeaturePolyLine As IPolyline
                                sFeaturePolyLine = pLFeature.ShapeCopy
                                Dim bINSERTFeature As Boolean = True
                                Dim pOrigPoint As IPoint = New Point
                                ' Takes the line's midpoint, since the ratio flag makes 0.5 mean
                                ' halfway. It then buffers that point by a fiftieth of the length;
                                ' a 500-unit line gets a 10-unit radius. Any target feature
                                ' touching that circle counts as the line already being present.
                                sFeaturePolyLine.QueryPoint(esriSegmentExtension.esriNoExtension, 0.5, True, pOrigPoint)
                                Dim pOrigPointPolygon As IGeometry = CType(pOrigPoint, ITopologicalOperator).Buffer(sFeaturePolyLine.Length / 50)

                                pSpatialFilter.Geometry = pOrigPointPolygon
                                wFeatureCursor = newFeatureClass.Search(pSpatialFilter, False)
                                pWFeatureFromApp = wFeatureCursor.NextFeature()
                                If Not pWFeatureFromApp Is Nothing Then
                                    bINSERTFeature = False
                                    Marshal.ReleaseComObject(pWFeatureFromApp)
                                    pWFeatureFromApp = Nothing
                                End If
                                If Not wFeatureCursor Is Nothing Then
                                    Marshal.ReleaseComObject(wFeatureCursor)
                                    wFeatureCursor = Nothing
                                End If

                                If bINSERTFeature Then
                                    n = n + 1
                                    For Each trcFld As TrnField In trcFields
                                        Try
                                            ' A field that fails to copy is logged and the
                                            ' remaining fields are still copied. The buffer is
                                            ' reused across inserts.
                                            pClsFilFeatureBuffer.Value(trcFld.lToField) = pLFeature.Value(trcFld.lFromField)
                                        Catch ex As Exception
                                            ApConfig.Write2Log("Polygon2Polyline: -5555" & ex.ToString(), False, -1, True, "", Nothing)
                                        End Try
                                    Next
                                    ' ShapeCopy returns a copy of the geometry, so the inserted
                                    ' shape is separate from the source row's.
                                    pClsFilFeatureBuffer.Shape = sFeaturePolyLine
                                    pClsFilFeatureCrsrToApp.InsertFeature(pClsFilFeatureBuffer)
                                End If
                                ' Interim progress text, overwritten by the final count after the
                                ' loop.
                                If n Mod 100 = 0 Then
                                    strReport = n & " lines copied to " & sTableName
                                End If
                                pLFeature = pFeatureCursor.NextFeature()
                            End While

                        Catch ee As Exception
                            exMessage = ee.Message
                            If Not (messages Is Nothing) Then
                                messages.AddError(2, exMessage)
                            End If
                            ' Clearing pLFC stops Finally from deleting the temporary class after
                            ' a failed append.
                            pLFC = Nothing
                        Finally
                            If Not (pClsFilFeatureCrsrToApp Is Nothing) Then
                                pClsFilFeatureCrsrToApp.Flush()
                                Marshal.ReleaseComObject(pClsFilFeatureCrsrToApp)
                            End If
                            If Not pWorkspace Is Nothing Then
                                appGPUtils.StopEditOperation(pWorkspace, "Polyline Created " & sTableName)
                                pWorkspace = Nothing
                            End If
                            If Not (pFeatureCursor Is Nothing) Then
                                Marshal.ReleaseComObject(pFeatureCursor)
                                pFeatureCursor = Nothing
                            End If

                            If Not (wFeatureCursor Is Nothing) Then
                                Marshal.ReleaseComObject(wFeatureCursor)
                                wFeatureCursor = Nothing
                            End If
                            ' Forcing collection and finalizers releases leftover COM references
                            ' to the temporary class before it is deleted.
                            GC.Collect()
                            GC.WaitForPendingFinalizers()
                            If Not (pLFC Is Nothing) Then
                                pDS = pLFC
                                ' The temporary class is deleted only after the append finished
                                ' without an exception.
                                pDS.Delete()
                            End If
                        End Try
                    End If
                    strReport = n & " lines copied to " & sTableName
                    WriteMsg(strReport, tN0, tN1)
                    ' Restores the original selection without the neighbours added during the
                    ' location selection.
                    If bResetSelection Then
                        pFSelection = CType(pFLPoly, IFeatureSelection)
                        pFSelection.Clear()
                        pFSelection.SelectionSet.AddList(lSelectedCat.Count, lSelectedCat.ToArray()(0))
                        pFSelection.SelectionSet.Refresh()
                    End If
                Catch ex As Exception
                    If Not (messages Is Nothing) Then
                        messages.AddMessage(ex.ToString)
                    End If
                Finally
                    ' Covers the path without an append. The append path's Finally has already
                    ' stopped its operation and set pWorkspace to Nothing.
                    If Not pWorkspace Is Nothing Then
                        appGPUtils.StopEditOperation(pWorkspace, "Polyline Created at " & PolylineFCPath)
                    End If
                End Try
            Else
                ' With no selection, every feature is selected and converted, with no neighbour
                ' pruning and no append, and the selection is then cleared. strReport is never set
                ' on this path, so the function returns Nothing.
                pFSelection.SelectFeatures(Nothing, esriSelectionResultEnum.esriSelectionResultNew, False)
                pVariantArray = New ESRI.ArcGIS.esriSystem.VarArray()
                pVariantArray.Add(pFLPoly)
                pVariantArray.Add(PolylineFCPath)
                pGPResult = CType(pGeoProcessor, IGeoProcessor).Execute("PolygonToLine_management", pVariantArray, trackcancel)
                If pGPResult.MaxSeverity < 2 Then
                    exMessage = ""
                Else
                    exMessage = GDBHelper.ReturnGPMessages(pGPResult)
                    If Not (messages Is Nothing) Then
                        messages.AddError(2, exMessage)
                    End If
                End If
                pFSelection.Clear()
            End If
        Catch ex As Exception
            If Not (messages Is Nothing) Then
                messages.AddMessage(ex.ToString)
            End If
        End Try
        ' Holds the last progress text set on the selection path.
        Return strReport

    End Function

    ''' <summary>
    ''' Callers pass DateTime.Now.Ticks values: ds as the start of the whole run and dds as the
    ''' start of the current step. Nothing happens unless bit 1 of the debug level is set.
    ''' </summary>
    Public Shared Sub WriteMsg(ByVal sMsg As String, ByVal ds As Long, Optional ByVal dds As Long = -1)
        If (ApConfigBasic.ProgDebugLevel And 1) = 1 Then
            ' The step time is added only when a positive start tick is given. 10,000,000 is the
            ' number of DateTime ticks in one second, and the time is shown as seconds with two
            ' decimals.
            If dds > 0 Then sMsg &= " dds= " & ApConfigBasic.GetDSMsg(dds, -1, 10000000, "0.00", "s")
            pApProgMgr.pUtils.SetMsg(sMsg & " dt=" & ApConfigBasic.GetDSMsg(ds, -1, 10000000, "0.00", "s"))
            If (ApConfigBasic.ProgDebugLevel And 1) = 1 Then ApConfigBasic.write2Log(sMsg, False, ds)
            ' DoEvents lets the form repaint the message during long loops.
            System.Windows.Forms.Application.DoEvents()
        End If
    End Sub
    ''' <summary>
    ''' The degrees carry the sign, or the first non-zero part when the degrees are 0, and the other
    ''' parts stay positive. For example, 12.5125
    ''' gives 12, 30 and 45, and -12.5125 gives -12, 30 and 45. Seconds are rounded to whole
    ''' numbers. On an exception all three parts are set to 0 and False is returned.
    ''' </summary>
    Public Shared Function ConvertDecimalDegreesToDegMinSec(ByRef dCoordDD As Double, ByRef iDeg As Integer, ByRef iMin As Integer, ByRef iSec As Integer) As Boolean
        Dim sign As Integer
        Try
            ' The function value starts as False, so an exception returns False.
            ConvertDecimalDegreesToDegMinSec = False
            'Takes DecimalDegrees location data and returns it as 
            'Degree, Minute, Second components
            sign = Math.Sign(dCoordDD)
            Dim coordAbs As Double = Math.Abs(dCoordDD)
            ' Int truncates the absolute value toward zero, so the sign is handled separately
            ' below.
            iDeg = Int(coordAbs)
            iMin = Int((coordAbs - iDeg) * 60)

            ' Seconds are whatever is left after whole degrees and minutes, rounded to whole
            ' numbers, which can produce 60.
            iSec = Math.Round((coordAbs - iDeg - (iMin / 60)) * 3600, 0)
            ' Carry for rounding: 12.99999 gives 12 degrees, 59 minutes and 59.96 seconds, which
            ' rounds to 60. The carry then makes the result 13 degrees, 0 minutes and 0 seconds.
            If iSec = 60 Then
                iSec = 0
                iMin = iMin + 1
                If iMin = 60 Then
                    iMin = 0
                    iDeg = iDeg + 1
                End If
            End If

            ' The sign goes on the first non-zero part, so -0.25 gives 0, -15 and 0. An input of 0
            ' gives three zeros.
            If iDeg <> 0 Then
                iDeg = iDeg * sign
            ElseIf iMin <> 0 Then
                iMin = iMin * sign
            Else
                iSec = iSec * sign
            End If
            ConvertDecimalDegreesToDegMinSec = True
        Catch ex As Exception
            iDeg = 0
            iMin = 0
            iSec = 0
            iDeg = 0 : iMin = 0 : iSec = 0
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Runs Command through cmd /c with no window. stdout is read in the background while stderr is
    ''' read, and both are echoed to the console, stderr first. exMessage is overwritten only when stderr is non-empty, so an
    ''' earlier value survives a clean run.
    ''' </summary>
    Public Shared Sub ExecuteCommandSync(ByVal Command As Object, Optional ByRef exMessage As String = "")
        Try
            Dim Process As System.Diagnostics.Process

            ' Command is joined into the cmd /c argument as text, so quoting inside it is the
            ' caller's job.
            Dim start As ProcessStartInfo = New ProcessStartInfo("cmd", "/c " + Command)
            start.RedirectStandardOutput = True
            start.UseShellExecute = False
            start.CreateNoWindow = True
            start.RedirectStandardError = True

            Process = New Process() With {.StartInfo = start}
            Process.Start()
            ' Standard output is read on a delegate thread while standard error is read here. If
            ' either pipe fills while the other is being read to its end, the child process
            ' blocks, so both are drained at once.
            Dim readOut As Func(Of String) = AddressOf Process.StandardOutput.ReadToEnd
            Dim outResult As IAsyncResult = readOut.BeginInvoke(Nothing, Nothing)
            Dim err As String = Process.StandardError.ReadToEnd()
            Console.WriteLine(err)
            If Not (err = "") Then
                exMessage = err
            End If

            Console.WriteLine(readOut.EndInvoke(outResult))
            ' Both streams are fully read before the wait. On any exception only the message is
            ' printed, and exMessage is left as it was.
            Process.WaitForExit()
            Process.Dispose()
        Catch ex As Exception
            System.Console.WriteLine(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Walks the network from pRow and returns every connected row in one direction, without
    ''' including pRow itself unless a cycle leads back to it. Upstream, it finds rows whose down-ID
    ''' field equals the current row's ID. Downstream, it finds rows whose ID equals the current
    ''' row's down ID. Returns Nothing for a null pRow or on any exception, which goes to the log.
    ''' </summary>
    Public Shared Function TraceByIDs(ByVal pRow As IRow, ByVal lIDFld As Long, ByVal lDownIDFld As Long, ByVal bUpstream As Boolean, ByVal pSplitTable As ITable, ByVal lFeatureIDFld As Long, _
                Optional ByVal colNullIDs As Collection = Nothing, Optional ByRef htsortedID As Hashtable = Nothing) As ESRI.ArcGIS.esriSystem.ISet
        Dim pUpTable As ITable
        Dim pCur As ICursor
        Dim pSplitCur As ICursor
        Dim pRowToTbl As IRow
        Dim i As Integer
        Dim pQF As IQueryFilter
        Dim fldVal As Object
        Dim IDField As System.String
        Dim newIDField As String
        Dim oidFld As Object

        Dim pRowSet As ISet
        Dim colProcessed As Collection
        Dim colIDs2Check As Collection
        Dim lRowID As Long
        Dim lSortedIDFld As Long
        Try
            Dim pSortedRowCol As IRow
            Dim sortedID As Object
            Dim pSortQF As IQueryFilter
            Dim newIDFieldType As String
            Dim lFIDIDFld As Long
            Dim idFldType As ESRI.ArcGIS.Geodatabase.esriFieldType
            Dim iSortedID As Integer = 0

            ' htsortedID is replaced with a new table on each call, so earlier contents passed by
            ' the caller are lost.
            pRowSet = New SetClass
            htsortedID = New Hashtable
            If pRow Is Nothing Then
                Return Nothing
            End If
            pUpTable = pRow.Table
            colProcessed = New Collection()
            colIDs2Check = New Collection()
            ' Keeps the original ID field index for split-table lookups, because lIDFld is
            ' repointed in the downstream branch.
            lFIDIDFld = lIDFld
            '
            'find out the field name and value of the input row's ID value
            'It will be used to query the input table for Up- OR down- stream rows
            '
            If bUpstream Then
                'For UP_STREAM query, we need to find out
                'the rows with NEXTDOWNID=THIS.HYDROID... 
                IDField = pUpTable.Fields.Field(lDownIDFld).Name
                ' Upstream: the query field is the down-ID field and the value is the row's own
                ' ID, so the query finds rows that drain into this one.
                idFldType = pUpTable.Fields.Field(lDownIDFld).Type
                lIDFld = lIDFld
                newIDField = FN_NEXTDOWNID
                newIDFieldType = "FEATUREID"
            Else
                ' Downstream: the query field is the ID field and the value read is the row's down
                ' ID, so the query finds the row this one drains into.
                IDField = pUpTable.Fields.Field(lIDFld).Name
                idFldType = pUpTable.Fields.Field(lIDFld).Type
                lIDFld = lDownIDFld
                newIDField = "FEATUREID"
                newIDFieldType = FN_NEXTDOWNID
            End If
            ' The split table supplies extra links. Its ID column is FEATUREID upstream and the
            ' next-down ID downstream, and it is matched on the opposite column.
            If Not pSplitTable Is Nothing Then lSortedIDFld = pSplitTable.FindField(newIDFieldType)
            colIDs2Check.Add(pRow.OID)
            If colNullIDs Is Nothing Then colNullIDs = New Collection
            ' The upper bound is fixed at 1 when the loop starts. Each pass removes item 1 and
            ' sets i back to 0, so Next returns to 1 and the collection acts as a first-in,
            ' first-out queue until it is empty.
            For i = 1 To colIDs2Check.Count
                lRowID = colIDs2Check.Item(i)
                ' colProcessed is keyed by OID, so a row reached twice, as in a cycle, is expanded
                ' only once and the walk ends.
                If GDBHelper.KeyInCollection(colProcessed, CStr(lRowID)) = False Then
                    pRow = pUpTable.GetRow(lRowID)
                    ' Rows with a null ID cannot be queried on. Each is recorded once in
                    ' colNullIDs and not expanded, and a collection passed by the caller receives
                    ' these OIDs.
                    If Not IsDBNull(pRow.Value(lIDFld)) Then
                        fldVal = pRow.Value(lIDFld)
                        pQF = New QueryFilter
                        If idFldType = esriFieldType.esriFieldTypeString Then
                            pQF.WhereClause = IDField & " = '" & CStr(fldVal) & "'"
                        Else
                            pQF.WhereClause = IDField & " = " & fldVal
                        End If
                        If Not pSplitTable Is Nothing Then
                            oidFld = pRow.Value(lFIDIDFld)
                            pSortQF = New QueryFilter()
                            If TypeOf oidFld Is String Then
                                ' Single quotes in string IDs are doubled so the value stays one
                                ' SQL literal.
                                pSortQF.WhereClause = newIDField & " = '" & Replace(CStr(oidFld), "'", "''") & "'"
                            Else
                                pSortQF.WhereClause = newIDField & " = " & oidFld
                            End If
                            If Not (pSplitCur Is Nothing) Then Marshal.ReleaseComObject(pSplitCur)
                            pSplitCur = pSplitTable.Search(pSortQF, False)
                            pSortedRowCol = pSplitCur.NextRow
                            Do Until pSortedRowCol Is Nothing
                                ' Each split-table match gives a HYDROID whose rows are added to
                                ' the result and queued for expansion.
                                sortedID = pSortedRowCol.Value(lSortedIDFld)
                                If Not IsDBNull(sortedID) Then
                                    pSortQF = New QueryFilter()
                                    If TypeOf sortedID Is String Then
                                        pSortQF.WhereClause = "HYDROID = '" & Replace(CStr(sortedID), "'", "''") & "'"
                                    Else
                                        pSortQF.WhereClause = "HYDROID = " & sortedID
                                    End If
                                    If Not (pCur Is Nothing) Then Marshal.ReleaseComObject(pCur)
                                    pCur = pUpTable.Search(pSortQF, False)
                                    pRowToTbl = pCur.NextRow
                                    Do Until pRowToTbl Is Nothing
                                        pRowSet.Add(pRowToTbl)
                                        If GDBHelper.KeyInCollection(colIDs2Check, CStr(pRowToTbl.OID)) = False Then
                                            colIDs2Check.Add(pRowToTbl.OID)
                                        End If
                                        pRowToTbl = pCur.NextRow
                                    Loop
                                End If
                                pSortedRowCol = pSplitCur.NextRow
                            Loop
                        End If
                        If Not (pCur Is Nothing) Then Marshal.ReleaseComObject(pCur)
                        ' Main link query, which reuses pCur after releasing the previous cursor.
                        pCur = pUpTable.Search(pQF, False)
                        pRowToTbl = pCur.NextRow
                        Do Until pRowToTbl Is Nothing
                            'Get the ID val of the row we found so 
                            'that we won't process it twice
                            pRowSet.Add(pRowToTbl)
                            ' Only rows found by the main query get a running counter entry, from
                            ' 0 upward in discovery order. Rows found through the split table do
                            ' not get one.
                            ApConfigBasic.HashtableAddValue(htsortedID, iSortedID, pRowToTbl.OID, True)
                            iSortedID = iSortedID + 1
                            If GDBHelper.KeyInCollection(colIDs2Check, CStr(pRowToTbl.OID)) = False Then
                                colIDs2Check.Add(pRowToTbl.OID)
                            End If
                            pRowToTbl = pCur.NextRow
                        Loop
                    Else
                        If GDBHelper.KeyInCollection(colNullIDs, CStr(pRow.OID)) = False Then colNullIDs.Add(pRow.OID, CStr(pRow.OID))
                    End If
                    ' The row is marked processed whether or not its ID was null.
                    colProcessed.Add(pRow.OID, CStr(pRow.OID))
                End If
                colIDs2Check.Remove(i)

                i = i - 1
                If colIDs2Check.Count = 0 Then
                    Exit For
                End If
            Next
            ' Return captures the set before Finally runs, so clearing pRowSet there does not
            ' affect the caller's result.
            Return pRowSet
        Catch ex As Exception
            ApConfig.Write2Log("TraceByIDs " & ex.ToString(), True)
        Finally
            pUpTable = Nothing
            pRowToTbl = Nothing
            If Not (pCur Is Nothing) Then
                Marshal.ReleaseComObject(pCur)
                pCur = Nothing
            End If
            If Not (pSplitCur Is Nothing) Then
                Marshal.ReleaseComObject(pSplitCur)
                pSplitCur = Nothing
            End If
            pQF = Nothing
            colProcessed = Nothing
            colIDs2Check = Nothing
            pRowSet = Nothing
        End Try
    End Function
End Class
