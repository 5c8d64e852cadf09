' Builds, for each watershed polygon handed back by the selection helper, two points on its
' longest flow path: one a quarter cell in from the path's start, tagged Inlet, and one a quarter
' cell in from its end, tagged Outlet. Each point is snapped to a cell centre of the basin length
' grid clipped to that polygon and stored in the BasinLengthPoint feature class. Any points
' already stored for the same drain id are deleted first. All writes happen inside a GPUtilities
' edit session, which is flushed every 100 watersheds and rolled back on error or cancel.
' CalculateRegression only wraps ApConfigWSHP.ExportData.
Imports Microsoft.VisualBasic
Imports System
Imports System.Linq
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports proj = ESRI.ArcGIS.Carto
Imports geom = ESRI.ArcGIS.Geometry
Imports gdb = ESRI.ArcGIS.Geodatabase
Imports diag = System.Diagnostics
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Data.OleDb
Imports gis = ESRI.ArcGIS.esriSystem
Imports xcel = Microsoft.Office.Interop.Excel
Imports gp = ESRI.ArcGIS.Geoprocessing
Imports spa3d = ESRI.ArcGIS.SpatialAnalyst
Imports raster = ESRI.ArcGIS.DataSourcesRaster
Imports utils = ESRI.PRIREFEN.ApFramework
Imports hydro = ESRI.PRIREFEN.ApHydro
Imports hmgr = ESRI.PRIREFEN.ApUniqueIDMgr
Imports Microsoft.VisualBasic.FileIO
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Carto
Imports levent = ESRI.ArcGIS.esriSystem
Imports Scripting = Microsoft.VisualBasic

Partial Public Class ExtractParams


    ''' <summary>
    ''' Reports its outcome through exMessage: a success text, an error text, or an empty string
    ''' when the user cancels. The watershed, LongestFlowPath, BasinLengthPoint and BasinLengthGrid
    ''' layers are all looked up by tag in aplayers.
    ''' </summary>
    Public Shared Function BasinLengthPoints( _
                               ByRef aplayers As utils.ApLayers, _
                               ByRef trackCancel As gis.ITrackCancel, _
                               ByRef messages As gdb.IGPMessages, _
                               ByRef exMessage As String) As String
        ' pFCur1 and pFCur are declared outside the Try so that the Finally block can release
        ' whichever cursor is still open.
        Dim pFCur1 As gdb.IFeatureCursor = Nothing
        Dim pFCur As gdb.IFeatureCursor = Nothing
        Dim lCount As Long
        Dim pFeatSel As gdb.ISelectionSet = Nothing
        Dim bQueryOK As Boolean
        Dim gputil As gp.IGPUtilities2 = Nothing
        Dim stepProg As gis.IStepProgressor = Nothing
        Dim lEditCount As Long
        Try
            Dim utilhyd As New utils.ApUtilsGen
            gputil = New gp.GPUtilities()

            ' Get the themes
            Dim plBasinLength As gdb.IGeoDataset = CType(aplayers.GetApLayerByTagName("BasinLengthGrid").pLayer, proj.IRasterLayer).Raster
            ' WSHPARAMLYR gives the tag of the watershed polygon layer whose features drive the
            ' loop.
            Dim aplDmnLayer_1 As utils.ApLayer = aplayers.GetApLayerByTagName(WSHPARAMLYR)
            Dim pDmnFLayer_1 As proj.IFeatureLayer = CType(aplDmnLayer_1.pLayer, proj.IFeatureLayer)
            Dim pfDmnLayer_1 As gdb.IFeatureClass = pDmnFLayer_1.FeatureClass
            ' Field indexes are refreshed against the live feature class before the index lookups
            ' below. Without this, the indexes read later could point at the wrong columns.
            Call aplDmnLayer_1.Fields.UpdateFieldsIndex(pfDmnLayer_1)
            Dim aplLongestFlowPath As utils.ApLayer = aplayers.GetApLayerByTagName("LongestFlowPath")
            Dim pfLongestFlowPath As gdb.IFeatureClass = CType(aplLongestFlowPath.pLayer, proj.IFeatureLayer).FeatureClass
            Call aplLongestFlowPath.Fields.UpdateFieldsIndex(pfLongestFlowPath)
            Dim aplBasinLengthPoint As utils.ApLayer = aplayers.GetApLayerByTagName("BasinLengthPoint")
            Dim pfBasinLengthPoint As gdb.IFeatureClass = CType(aplBasinLengthPoint.pLayer, proj.IFeatureLayer).FeatureClass
            Call aplBasinLengthPoint.Fields.UpdateFieldsIndex(pfBasinLengthPoint)

            ' Get the fields
            Dim idxDmnHydroids_1 As Long = aplDmnLayer_1.Fields.GetApFieldByTagName("HYDROID").index
            Dim idxBasinLengthPoint_1 As Long = aplBasinLengthPoint.Fields.GetApFieldByTagName("DRAINID").index
            Dim sBasinLengthPtHydroids_1_Name As String = aplBasinLengthPoint.Fields.GetApFieldByTagName("DRAINID").Name
            Dim idxBasinLengthPoint_2 As Long = aplBasinLengthPoint.Fields.GetApFieldByTagName("SRCTYPE").index
            Dim idxLongestFlowPath_1 As Long = aplLongestFlowPath.Fields.GetApFieldByTagName("DRAINID").index
            Dim sLongestFlowPathHydroids_1_Name As String = aplLongestFlowPath.Fields.GetApFieldByTagName("DRAINID").Name

            ' pFCur2 is the cursor that finds existing basin length points for one drain id. It is
            ' opened and released once per watershed.
            Dim pFCur2 As gdb.IFeatureCursor = Nothing

            ' Check for Selection in the Drainage Areas themes and collect all the cursors
            Dim exMessageErrorSelection As String = hydro.ApConfig.GetSelectionFeatureLayer(pDmnFLayer_1, pFCur1, lCount, pFeatSel, bQueryOK)
            If exMessageErrorSelection <> "" Then
                exMessage = "Could not get the selection set for " & aplDmnLayer_1.Name & ",Operation cancelled!"
                Exit Function
            End If
            ' For the wait form
            Try
                ' If trackCancel does not implement IStepProgressor, the cast throws and the empty
                ' Catch swallows it. stepProg then stays Nothing, and all progress updates are
                ' skipped while cancel checks still work.
                If Not trackCancel Is Nothing Then
                    stepProg = CType(trackCancel, gis.IStepProgressor)
                End If
            Catch ex As Exception

            End Try
            ' skip for 1 record
            If lCount > 1 Then
                ' The progress bar is shown only when more than one watershed is processed. The
                ' per-feature Step call below uses the same lCount > 1 test.
                If Not stepProg Is Nothing Then
                    stepProg.MinRange = 0
                    stepProg.MaxRange = lCount
                    stepProg.StepValue = 1
                    stepProg.Message = "Computing basin length points..."
                    stepProg.Position = 0
                    stepProg.Show()
                End If
            End If

            ' The edit session is opened on the output class before any feature is deleted or
            ' created. Every exit path below ends it, passing True on failure or cancel and False
            ' on success.
            gputil.SetupEditSession(pfBasinLengthPoint)

            Dim pDataset As gdb.IDataset = pfBasinLengthPoint

            Dim j As Long = 0
            Dim pDmnFeat_1 As gdb.IFeature = pFCur1.NextFeature

            ' dGridDeltaX takes the larger of the two mean cell sizes. For cells of 10 by 12.5, it
            ' is 12.5. It sets the quarter-cell trim and is passed to the snapping helpers.
            Dim pRP As raster.IRasterProps = plBasinLength
            Dim dGridDeltaX As Double
            dGridDeltaX = IIf(pRP.MeanCellSize.X > pRP.MeanCellSize.Y, pRP.MeanCellSize.X, pRP.MeanCellSize.Y)


            ' The clip and snap steps in the loop depend on the environment set here from the
            ' basin length grid. If setting it fails, edits are abandoned before the loop starts.
            ApHydro.RasterHelper.SetNewDefaultEnvironment(plBasinLength, exMessage, Nothing)
            If exMessage <> "" Then
                Call gputil.CleanupEditSession(True)
                Return 20003
            End If
            While (Not pDmnFeat_1 Is Nothing)
                j = j + 1
                If Not trackCancel Is Nothing Then
                    ' Cancelling clears exMessage and ends the edit session with True, so the
                    ' caller sees an empty message rather than an error.
                    If Not trackCancel.Continue() Then
                        exMessage = ""
                        ' Operation cancelled
                        Call gputil.CleanupEditSession(True)
                        Exit Function
                    End If
                End If

                Dim DrainId_1 As Object = pDmnFeat_1.Value(idxDmnHydroids_1)
                ' A single watershed with a null id aborts the whole run, not just that feature,
                ' and ends the edit session with True.
                If IsDBNull(DrainId_1) Then
                    exMessage = "HydroId is not assigned to the watershed feature!"
                    Call gputil.CleanupEditSession(True)
                    Exit Function
                Else
                    Dim pQueryFilter As gdb.IQueryFilter
                    pQueryFilter = New gdb.QueryFilter
                    ' The drain id is concatenated into the where clause without quotes, so the
                    ' comparison only works when DRAINID holds numeric values. Only the first
                    ' matching flow path feature is used.
                    pQueryFilter.WhereClause = sLongestFlowPathHydroids_1_Name & " = " & DrainId_1 & ""
                    pFCur = pfLongestFlowPath.Search(pQueryFilter, False)
                    Dim pFeatureLongestFlowPath_1 As gdb.IFeature = pFCur.NextFeature
                    If pFeatureLongestFlowPath_1 Is Nothing Then
                        exMessage = "There is no longest flow path feature with " & sLongestFlowPathHydroids_1_Name & " = " & DrainId_1 & "."
                        Call gputil.CleanupEditSession(True)
                        Exit Function
                    Else
                        If Not pFCur Is Nothing Then
                            Marshal.ReleaseComObject(pFCur)
                            pFCur = Nothing
                        End If

                        ' Delete existing Basin Length Points
                        pQueryFilter = New gdb.QueryFilter
                        ' Deleting the earlier points for this drain id makes a rerun replace that
                        ' watershed's two points instead of adding duplicates.
                        pQueryFilter.WhereClause = sBasinLengthPtHydroids_1_Name & " = " & DrainId_1 & ""
                        pFCur2 = pfBasinLengthPoint.Search(pQueryFilter, False)
                        Dim pFeatureBasinLengthPoint As gdb.IFeature = pFCur2.NextFeature
                        While Not pFeatureBasinLengthPoint Is Nothing
                            Call pFeatureBasinLengthPoint.Delete()
                            pFeatureBasinLengthPoint = pFCur2.NextFeature
                        End While

                        If Not pFCur2 Is Nothing Then
                            Marshal.ReleaseComObject(pFCur2)
                            pFCur2 = Nothing
                        End If

                        'given longest flow path calculate basin length points
                        Dim pLongestFlowPath As geom.ICurve = CType(pFeatureLongestFlowPath_1.ShapeCopy, geom.ICurve)
                        Dim pTempFeature As gdb.IFeature = pfBasinLengthPoint.CreateFeature
                        Dim pToPoint As geom.IPoint
                        Dim pSubCurve As geom.ICurve = Nothing

                        ' The sub-curve drops a quarter cell from each end of the path, measured
                        ' along its length. With 30 m cells and a 1000 m path, it runs from 7.5 to
                        ' 992.5. Its two ends become the Inlet and Outlet candidates.
                        pLongestFlowPath.GetSubcurve(0.25 * dGridDeltaX, pLongestFlowPath.Length - 0.25 * dGridDeltaX, False, pSubCurve)
                        pToPoint = pSubCurve.FromPoint

                        Dim pPolygon As geom.IPolygon = CType(pDmnFeat_1.ShapeCopy, geom.IPolygon)

                        ' The grid is clipped to this watershed's polygon and wrapped in a raster
                        ' layer, so Identify reports values only from cells inside the watershed.
                        Dim pDestGrid As gdb.IGeoDataset = utilhyd.ExtractByPolygon(plBasinLength, pPolygon, 6, 0)
                        Dim pDestLayer As New proj.RasterLayer
                        pDestLayer.CreateFromRaster(CType(pDestGrid, gdb.IRaster))

                        ' Snapping to a cell centre makes the identify below read exactly one cell
                        ' of the clipped grid.
                        pToPoint = utilhyd.SnapToCellCenter(pToPoint, CType(pDestGrid, gdb.IRaster))

                        ' The cell value comes back as text through MapTip. NODATA means the
                        ' snapped point fell outside the clipped cells, so the helper looks for
                        ' the closest cell within the polygon, using the flow path's own start
                        ' point.
                        Dim pValues As gis.IArray = CType(pDestLayer, proj.IIdentify).Identify(pToPoint)
                        If Not pValues Is Nothing Then
                            Dim sValue As String = CType(pValues.Element(0), proj.IRasterIdentifyObj).MapTip
                            ' A numeric value means the point sits on a valid cell.
                            ' CheckClosestCells then decides whether it can stay; if not,
                            ' SnapToClosestOtherCellWithinPoly1 is called. Any other text, or a
                            ' null identify result, leaves the cell-centre point as it is.
                            If Not IsNumeric(sValue) Then
                                If UCase(sValue) = "NODATA" Then
                                    Call ApConfigWSHP.SnapToClosestCellWithinPoly1(pToPoint, pLongestFlowPath.FromPoint, pDestLayer, dGridDeltaX)
                                Else
                                End If
                            Else
                                If ApConfigWSHP.CheckClosestCells(pToPoint, pLongestFlowPath.FromPoint, pDestLayer, dGridDeltaX) Then
                                Else
                                    Call ApConfigWSHP.SnapToClosestOtherCellWithinPoly1(pToPoint, pLongestFlowPath.FromPoint, pDestLayer, dGridDeltaX)
                                End If
                            End If
                        Else
                        End If
                        ' pTempFeature was created before the point was computed and is stored
                        ' here with the drain id and the Inlet source type.
                        pTempFeature.Shape = pToPoint
                        pTempFeature.Value(idxBasinLengthPoint_1) = DrainId_1
                        pTempFeature.Value(idxBasinLengthPoint_2) = hydro.ApHydroConfig.SrcType.Inlet 'Source type
                        pTempFeature.Store()

                        ' This repeats the same snap, identify and adjust steps for the
                        ' sub-curve's end point. Here the flow path's ToPoint is the reference,
                        ' and the result is stored as the Outlet.
                        Dim pTempFeature2 As gdb.IFeature = pfBasinLengthPoint.CreateFeature
                        pToPoint = pSubCurve.ToPoint
                        pToPoint = utilhyd.SnapToCellCenter(pToPoint, CType(pDestGrid, gdb.IRaster))

                        pValues = CType(pDestLayer, proj.IIdentify).Identify(pToPoint)

                        If Not pValues Is Nothing Then
                            Dim sValue As String = CType(pValues.Element(0), proj.IRasterIdentifyObj).MapTip
                            If Not IsNumeric(sValue) Then
                                If UCase(sValue) = "NODATA" Then
                                    Call ApConfigWSHP.SnapToClosestCellWithinPoly1(pToPoint, pLongestFlowPath.ToPoint, pDestLayer, dGridDeltaX)
                                Else
                                End If
                            Else
                                If ApConfigWSHP.CheckClosestCells(pToPoint, pLongestFlowPath.ToPoint, pDestLayer, dGridDeltaX) Then
                                Else
                                    Call ApConfigWSHP.SnapToClosestOtherCellWithinPoly1(pToPoint, pLongestFlowPath.ToPoint, pDestLayer, dGridDeltaX)
                                End If
                            End If
                        Else
                        End If
                        pTempFeature2.Shape = pToPoint
                        pTempFeature2.Value(idxBasinLengthPoint_1) = DrainId_1
                        pTempFeature2.Value(idxBasinLengthPoint_2) = hydro.ApHydroConfig.SrcType.Outlet 'Source type
                        pTempFeature2.Store()
                    End If
                End If

                ' Every 100 watersheds the session is closed with False, as at the end of a
                ' successful run, and opened again. This limits how much work sits in one session.
                ' The counter counts watersheds, not features, so each batch holds up to 200 new
                ' points.
                lEditCount = lEditCount + 1
                If lEditCount = 100 Then
                    Call gputil.CleanupEditSession(False)
                    Call gputil.SetupEditSession(pfBasinLengthPoint)
                    lEditCount = 0
                End If

                If lCount > 1 Then
                    If Not stepProg Is Nothing Then
                        stepProg.Step()
                        stepProg.Message = "Computing basin length points " & j
                    End If
                End If

                pDmnFeat_1 = pFCur1.NextFeature
            End While

            ' The cursor is released and set to Nothing here, so the Finally block does not
            ' release it a second time.
            If Not pFCur1 Is Nothing Then
                Marshal.ReleaseComObject(pFCur1)
                pFCur1 = Nothing
            End If

            ' The AssignHydroID_archydro geoprocessing tool runs on the output feature class path,
            ' with an empty string as its second argument. It runs while the edit session is still
            ' open, before the final close.
            Dim geopro As New gp.GeoProcessor
            Dim v As New gis.VarArray
            v.Add(aplBasinLengthPoint.FullDataPathFC)
            v.Add("")
            geopro.Execute("AssignHydroID_archydro", v, trackCancel)

            exMessage = "Basin Length Points computation successfully completed."

            Call gputil.CleanupEditSession(False)

        Catch ex As Exception
            ' Any exception ends the edit session with True and puts the full exception text in
            ' exMessage.
            Call gputil.CleanupEditSession(True)
            exMessage = ex.ToString
        Finally

            ' The Finally block runs on every exit, including the early Exit Function paths. This
            ' keeps the progress bar from staying visible and releases any cursor still held.
            If Not stepProg Is Nothing Then
                stepProg.Hide()
            End If

            If Not pFCur1 Is Nothing Then
                Marshal.ReleaseComObject(pFCur1)
                pFCur1 = Nothing
            End If

            If Not pFCur Is Nothing Then
                Marshal.ReleaseComObject(pFCur)
                pFCur = Nothing
            End If
        End Try
    End Function
    ''' <summary>
    ''' Returns -1 when ExportData throws, and otherwise the default value 0. The reason of a failed
    ''' export is in exMessage.
    ''' </summary>
    Public Shared Function CalculateRegression( _
                               ByRef wshFeature As gdb.IFeature, _
                               ByVal ExcelWorkbook As String, _
                               ByRef apFields As utils.ApFields, _
                               ByVal worksheet As String, _
                               ByVal worksheetsaved As String, _
                               ByVal sTitle As String, _
                               ByRef sMessage As String, _
                               ByRef exMessage As String) As Long

        ' Because Return appears only in the Catch, success falls through to the Long default.
        Try
            Call ApConfigWSHP.ExportData(wshFeature, ExcelWorkbook, apFields, worksheet, worksheetsaved, exMessage)

        Catch ex As Exception
            exMessage = ex.ToString
            Return -1
        End Try

    End Function

End Class
