' Fills a center-point feature class with a triangular grid of points laid over each polygon, then
' buffers those points into circles of radius dR in a new feature class. For each polygon taken
' from the layer's selection, or from every feature when nothing is selected, the polygon is
' buffered by dR. Two sides of that buffer's envelope serve as templates that give staggered
' columns of points, which may be shifted and are then filtered against the buffered polygon. The
' remaining points are stored with the polygon's id, and geoprocessing tools then buffer them and
' add the ValueSum and FN_IsValid fields. Geoprocessor settings changed on the way are restored in
' the Finally block.
#Region "Imports"
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.GeoAnalyst
Imports System.Runtime.InteropServices
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports System.IO

#End Region


Partial Public Class ApConfig
    Inherits ApConfigWork

#Region "Build Geometric Networks"

    ''' <summary>
    ''' Construct Circles
    ''' </summary>
    ''' <param name="pFLPolygon">polygon featurelayer</param>
    ''' <param name="pFCCenterPoint">center point feature class</param>
    ''' <param name="dR">Radius of circles<para>Perimeter must fall on edge of polygon with these many radii.</para></param>
    ''' <param name="dShiftDelta">Shift distance deltas.  Shifting is rarely needed.</param>
    ''' <param name="dShiftDir">Direction to shift in degrees from east counterclockwise.  Shifting in rarely needed.</param>
    ''' <param name="Path2Circles">path to circles feature class</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ConstructCircles(ByVal pFLPolygon As IFeatureLayer, ByRef pFCCenterPoint As IFeatureClass, ByVal dR As Double, _
                                            ByVal dShiftDelta As Double, ByVal dShiftDir As Double, _
                                            ByVal dLevel As Double, ByVal Path2Circles As String, _
                                            Optional ByVal debugLevel As Integer = 15) As IFeatureClass
        Dim pFeatureCursor As IFeatureCursor = Nothing
        Dim pGP As IGeoProcessor = Nothing
        Dim bOverwriteOut As Boolean
        Dim bViewOut As Boolean
        Dim bSettingsSaved As Boolean = False
        Try
            Dim m As Double = 0
            Dim n As Double = 0
            ' The shift is split into x and y parts with the angle measured counterclockwise from
            ' east, so dShiftDelta=1 with dShiftDir=90 gives m≈0 and n=1; with no positive delta
            ' both stay 0 and no shift is applied later.
            If dShiftDelta > 0 Then
                m = dShiftDelta * Math.Cos(dShiftDir / 180 * Math.PI)
                n = dShiftDelta * Math.Sin(dShiftDir / 180 * Math.PI)
            End If

            ' Grid spacings: dR2 = 2*dR*cos60 = dR is the half-step that staggers alternate
            ' columns, dR4 = 2*dR is the step between columns, and dR5 = 2*dR*sin60 = dR*√3 is the
            ' row step. When the template directions are perpendicular, neighboring points end up
            ' 2*dR apart, so circles of radius dR just touch.
            Dim dR2 As Double = 2 * dR * Math.Cos(Math.PI / 180 * 60)
            Dim dR4 As Double = 2 * dR
            Dim dR5 As Double = 2 * dR * Math.Sin(Math.PI / 180 * 60)

            Dim pGPU As IGPUtilities2 = New GPUtilities
            pGP = New GeoProcessor
            Dim pFC As IFeatureClass = pFLPolygon.FeatureClass

            ' HYDROID is only read later to label the generated points, and a missing field is
            ' handled there by falling back to the OID.
            Dim iCol_HydroID As Integer = pFC.Fields.FindField("HYDROID")
            Dim iCol_FEATUREID As Integer = pFCCenterPoint.Fields.FindField("FEATUREID")

            ' When FEATUREID is missing it is added as a nullable LONG through
            ' AddField_management. The index is then looked up again because the earlier lookup
            ' returned a negative value.
            If iCol_FEATUREID < 0 Then
                Dim pVariantArray As New VarArray
                pVariantArray.Add(pFCCenterPoint)
                pVariantArray.Add("FEATUREID")
                pVariantArray.Add("LONG")
                pVariantArray.Add("")
                pVariantArray.Add("")
                pVariantArray.Add("")
                pVariantArray.Add("")
                pVariantArray.Add("NULLABLE")
                pVariantArray.Add("")
                pGP.Execute("AddField_management", pVariantArray, Nothing)
                iCol_FEATUREID = pFCCenterPoint.Fields.FindField("FEATUREID")
            End If


            ' The edit session is set up before the cursor loop, because the loop creates and
            ' stores features in pFCCenterPoint.
            pGPU.SetupEditSession(pFCCenterPoint)

            Dim pVariantArray2 As IVariantArray = New VarArray
            ' The caller's geoprocessor settings are captured before they are changed, and
            ' bSettingsSaved tells the Finally block whether there is anything to restore.
            ' Overwrite is turned on so that an existing output at Path2Circles can be replaced by
            ' Buffer_analysis.
            bOverwriteOut = pGP.OverwriteOutput
            bViewOut = pGP.AddOutputsToMap
            bSettingsSaved = True
            pGP.AddOutputsToMap = False
            pGP.OverwriteOutput = True

            ' Timestamps are in .NET ticks (10,000,000 per second), and that matches the divisor
            ' passed to GetDSMsg for the elapsed-time messages.
            Dim dt01 As Long = DateTime.Now.Ticks

            Dim msgStr As String

            msgStr = "Boundary polygons created. dt=" & ApConfigBasic.GetDSMsg(dt01, -1, 10000000, "0.00", "s")
            SetMsg(msgStr)
            dt01 = DateTime.Now.Ticks

            Dim pPolygon As IPolygon
            Dim pPC1 As IPointCollection
            Dim pPL1 As IPolyline
            Dim pBoundaryPG As IPointCollection

            Dim pPt1 As IPoint
            Dim pPtOrig As IPoint
            Dim list_pPt As List(Of IPoint)
            Dim list_pCentroidPts As List(Of IPoint)
            Dim list_pPtsLine2 As List(Of IPoint)
            Dim list_pPtsLineA1 As List(Of IPoint)
            Dim list_pPtsLineA2 As List(Of IPoint)

            Dim pPt As IPoint
            Dim pF2 As IFeature
            Dim pFsel As IFeatureSelection

            Dim x1 As Integer
            Dim x2 As Integer
            Dim x2max As Integer
            Dim iFEATUREID As Integer

            Dim iPointCount2 As Integer = 0
            Dim dblMaxD As Double = 0
            Dim iPCount1 As Integer

            'buffer centerpoints and clip to pFCL
            pFsel = CType(pFLPolygon, IFeatureSelection)
            ' Only the selected polygons are processed when the layer has a selection. Otherwise
            ' the whole feature class is scanned.
            If pFsel.SelectionSet.Count > 0 Then
                pFsel.SelectionSet.Search(Nothing, False, pFeatureCursor)
            Else
                pFeatureCursor = pFC.Search(Nothing, False)
            End If

            pF2 = pFeatureCursor.NextFeature

            Do While Not (pF2 Is Nothing)
                ' A copy of the shape is buffered by dR so the grid reaches dR beyond the
                ' polygon's edge. The buffer, and not the original polygon, is what the points are
                ' filtered against later.
                pPolygon = CType(pF2.ShapeCopy, IPolygon)
                Dim pTopo As ITopologicalOperator = pPolygon
                Dim pPolygon2 As IPolygon = pTopo.Buffer(dR)
                Dim pEnv As IEnvelope = pPolygon2.Envelope
                pApProgMgr.pUtils.DrawExtent(pEnv, pMap, False, "ExtentRect", False)

                pBoundaryPG = ExtentToPolygon(pEnv)

                Dim list_pTemplateL As List(Of IPolyline) = New List(Of IPolyline)
                Dim list_pTemplateL2 As List(Of IPolyline) = New List(Of IPolyline)

                'construct column centroid point
                list_pPt = New List(Of IPoint)
                list_pCentroidPts = New List(Of IPoint)
                'template line J-->K
                list_pPtsLineA1 = New List(Of IPoint)
                'template line H-->L
                list_pPtsLineA2 = New List(Of IPoint)
                'constructed line KOY-->HLP
                list_pPtsLine2 = New List(Of IPoint)

                'Contruct template
                'line parallel to base through origin
                pPL1 = New Polyline
                ' The template lines come from vertices of the envelope rectangle. Only the two
                ' lines in list_pTemplateL2 are used below to lay out the point columns.
                pPC1 = CType(pPL1, IPointCollection)
                pPC1.AddPoint(pBoundaryPG.Point(0))
                pPC1.AddPoint(pBoundaryPG.Point(1))

                list_pTemplateL.Add(pPL1)

                'line parallel to base through other base point
                pPL1 = New Polyline
                pPC1 = CType(pPL1, IPointCollection)
                pPC1.AddPoint(pBoundaryPG.Point(pBoundaryPG.PointCount - 2))
                pPC1.AddPoint(pBoundaryPG.Point(pBoundaryPG.PointCount - 3))
                list_pTemplateL.Add(pPL1)

                'line 2 from j to k
                pPL1 = New Polyline
                pPC1 = CType(pPL1, IPointCollection)
                pPC1.AddPoint(pBoundaryPG.Point(pBoundaryPG.PointCount - 1))
                pPC1.AddPoint(pBoundaryPG.Point(pBoundaryPG.PointCount - 2))
                list_pTemplateL2.Add(pPL1)

                'line 2 from L-H
                pPL1 = New Polyline
                pPC1 = CType(pPL1, IPointCollection)
                pPC1.AddPoint(pBoundaryPG.Point(1))
                pPC1.AddPoint(pBoundaryPG.Point(2))
                list_pTemplateL2.Add(pPL1)

                For x1 = 0 To list_pTemplateL2.Count - 1

                    pPL1 = CType(list_pTemplateL2(x1), IPolyline)

                    ' The column count comes from the first line only and is reused for the
                    ' second, so both lists get the same number of points and can be paired by
                    ' index. For example, a length of 95 with dR=10 gives Int(95/20)+1 = 5, so six
                    ' columns with x2 = 0..5, the last one extended past the line end.
                    If x1 = 0 Then
                        dblMaxD = pPL1.Length
                        x2max = CInt(Int(dblMaxD / dR4) + 1)
                    End If

                    For x2 = 0 To x2max
                        pPt1 = New Point
                        pPtOrig = New Point
                        ' Main columns sit at x2*dR4 along the line and offset columns sit dR2
                        ' earlier. With dR=10 the main points fall at 0, 20, 40… and the offset
                        ' points at -10, 10, 30…; the -10 point lies before the From end, which is
                        ' why it uses esriExtendAtFrom.
                        If x2 = 0 Then
                            pPL1.QueryFromPoint(pPt1)
                            pPL1.QueryPoint(esriSegmentExtension.esriExtendAtFrom, -1 * dR2, False, pPtOrig)
                        Else
                            pPL1.QueryPoint(esriSegmentExtension.esriExtendAtTo, x2 * dR4, False, pPt1)
                            pPL1.QueryPoint(esriSegmentExtension.esriExtendAtTo, (x2 - 1) * dR4 + dR2, False, pPtOrig)
                        End If

                        If x1 = 0 Then
                            list_pPt.Add(pPt1)
                            list_pPtsLineA1.Add(pPtOrig)
                        Else
                            list_pCentroidPts.Add(pPt1)
                            list_pPtsLineA2.Add(pPtOrig)
                        End If

                    Next

                    ' Bit 4 of debugLevel turns on the debug graphics. The default of 15 includes
                    ' that bit, so they are drawn unless the caller clears it.
                    If (debugLevel And 4) = 4 Then
                        pApProgMgr.pUtils.AddGraphicLine(CType(pPL1, ICurve), pApProgMgr.pMap, 2, Nothing, 0, "line", False, 0, False)
                    End If

                Next

                pPL1 = New Polyline
                pPC1 = CType(pPL1, IPointCollection)
                pPC1.AddPoint(list_pPt(0))
                pPC1.AddPoint(list_pCentroidPts(0))
                dblMaxD = pPL1.Length
                ' The row count is measured on the first column and reused for every column. For
                ' example, a column length of 100 with dR=10 gives Int(100/17.32)+1 = 6.
                iPointCount2 = CInt(Int(dblMaxD / dR5) + 1)

                iPCount1 = list_pPt.Count - 1
                For x1 = 0 To iPCount1
                    'for each line construct alternate points
                    'line 1: to top, alternate with line 2 at bottom
                    pPL1 = New Polyline
                    pPC1 = CType(pPL1, IPointCollection)
                    pPC1.AddPoint(list_pPt(x1))
                    pPC1.AddPoint(list_pCentroidPts(x1))

                    'line 2: to bottom
                    Dim pPL2 As IPolyline
                    Dim pPC2 As IPointCollection
                    pPL2 = New Polyline
                    pPC2 = CType(pPL2, IPointCollection)
                    pPC2.AddPoint(list_pPtsLineA1(x1))
                    pPC2.AddPoint(list_pPtsLineA2(x1))

                    ' Rows step by 2, with main columns taking even multiples of dR5 and offset
                    ' columns taking odd ones. With iPointCount2=6 the main points fall at 0, 2,
                    ' 4, 6 × dR5 and the offset points at 1, 3, 5, 7 × dR5, which makes the
                    ' triangular pattern.
                    For x2 = 0 To iPointCount2 Step 2

                        pPt = New Point
                        pPL1.QueryPoint(esriSegmentExtension.esriExtendAtTo, x2 * dR5, False, pPt)
                        If (debugLevel And 4) = 4 Then
                            pApProgMgr.pUtils.AddGraphicPoint(pPt, pApProgMgr.pMap, esriSimpleMarkerStyle.esriSMSDiamond, New RgbColor With {.Red = 127, .Green = 127}, 0, "pnt", False, 0, False)
                        End If
                        list_pPtsLine2.Add(pPt)

                        pPt = New Point
                        pPL2.QueryPoint(esriSegmentExtension.esriExtendAtTo, (x2 + 1) * dR5, False, pPt)
                        If (debugLevel And 4) = 4 Then
                            pApProgMgr.pUtils.AddGraphicPoint(pPt, pApProgMgr.pMap, esriSimpleMarkerStyle.esriSMSDiamond, New RgbColor With {.Red = 127, .Blue = 120}, 0, "pnt", False, 0, False)
                        End If
                        list_pPtsLine2.Add(pPt)

                    Next x2
                Next x1

                msgStr = list_pPtsLine2.Count & " centroid points. dt=" & ApConfigBasic.GetDSMsg(dt01, -1, 10000000, "0.00", "s")
                SetMsg(msgStr)
                dt01 = DateTime.Now.Ticks

                'must shift points here to take care of exactly touching
                If dShiftDelta > 0 Then

                    Dim list_pPt2 As New List(Of IPoint)
                    For Each pPt1 In list_pPtsLine2
                        pPt = New Point()
                        pPt.X = pPt1.X + m
                        pPt.Y = pPt1.Y + n

                        If (debugLevel And 4) = 4 Then
                            pApProgMgr.pUtils.AddGraphicPoint(pPt, pApProgMgr.pMap, esriSimpleMarkerStyle.esriSMSX, New RgbColor With {.Red = 50, .Blue = 50, .Green = 50}, 0, "pnt", False, 0, False)
                        End If
                        list_pPt2.Add(pPt)
                    Next
                    list_pPtsLine2 = list_pPt2
                    msgStr = list_pPtsLine2.Count & " center points shifted. dt=" & ApConfigBasic.GetDSMsg(dt01, -1, 10000000, "0.00", "s")
                    SetMsg(msgStr)
                    dt01 = DateTime.Now.Ticks
                End If

                ' The id stored on the points is the polygon's HYDROID when it parses as an
                ' integer; a null value becomes "" and fails to parse. In every other case the
                ' polygon's OID is used, and an index of 0 is treated the same as a missing field.
                If iCol_HydroID > 0 Then
                    s = "" & pF2.Value(iCol_HydroID)
                    If Not Integer.TryParse(s, iFEATUREID) Then
                        iFEATUREID = pF2.OID
                    End If
                Else
                    iFEATUREID = pF2.OID
                End If

                ' Only the points that GetPointsInPolygon returns for the buffered polygon are
                ' kept, and this list replaces the column end points that were built earlier.
                list_pCentroidPts = GetPointsInPolygon(list_pPtsLine2, pPolygon2, 0)
                msgStr = list_pCentroidPts.Count & " centroid points selected. dt=" & ApConfigBasic.GetDSMsg(dt01, -1, 10000000, "0.00", "s")
                SetMsg(msgStr)
                dt01 = DateTime.Now.Ticks

                ' pF2 is reused here for the new features. That is safe only because it is
                ' reassigned from the cursor right after this loop and before the Do While test.
                For Each pPt1 In list_pCentroidPts
                    pF2 = pFCCenterPoint.CreateFeature
                    If iCol_FEATUREID >= 0 Then pF2.Value(iCol_FEATUREID) = iFEATUREID
                    pF2.Shape = pPt1
                    pF2.Store()
                Next
                msgStr = list_pCentroidPts.Count & " centroid points saved. dt=" & ApConfigBasic.GetDSMsg(dt01, -1, 10000000, "0.00", "s")
                SetMsg(msgStr)
                dt01 = DateTime.Now.Ticks

                'End polygon loop
                pF2 = pFeatureCursor.NextFeature
            Loop


            ' With no output path, the circles go to EFMCircles in the center-point workspace, and
            ' a trailing backslash is added when the path lacks one.
            If Path2Circles = "" Then
                Dim pDS As IDataset = pFCCenterPoint
                Dim pWS As IWorkspace
                pWS = pDS.Workspace
                Dim sPath As String = pWS.PathName
                sPath = IIf(sPath.EndsWith("\"), sPath, sPath & "\")
                Path2Circles = sPath & "EFMCircles"
            End If

            pGP.AddOutputsToMap = False
            pVariantArray2 = New VarArray
            pVariantArray2.Add(pFCCenterPoint)
            pVariantArray2.Add(Path2Circles)
            pVariantArray2.Add(dR)
            pVariantArray2.Add("FULL")
            pVariantArray2.Add("ROUND")
            ' Each stored point is buffered by dR with FULL side type and ROUND ends, so every
            ' point becomes one circle in the output feature class.
            pGP.Execute("Buffer_analysis", pVariantArray2, Nothing)

            pVariantArray2 = New VarArray
            pVariantArray2.Add(Path2Circles)
            pVariantArray2.Add("ValueSum")
            pVariantArray2.Add("DOUBLE")
            pVariantArray2.Add("10")
            pVariantArray2.Add("6")
            ' ValueSum is added as a DOUBLE with precision 10 and scale 6. The message below shows
            ' that zonal values are meant to be written there.
            pGP.Execute("AddField_management", pVariantArray2, Nothing)

            pVariantArray2 = New VarArray
            pVariantArray2.Add(Path2Circles)
            pVariantArray2.Add(FN_IsValid)
            pVariantArray2.Add("SHORT")
            pVariantArray2.Add("10")
            pVariantArray2.Add("6")
            pGP.Execute("AddField_management", pVariantArray2, Nothing)

            msgStr = "Circle polygons are created and saved to " & Path2Circles & ". Getting Zonal Values.... dt=" & ApConfigBasic.GetDSMsg(dt01, -1, 10000000, "0.00", "s")
            SetMsg(msgStr)
            dt01 = DateTime.Now.Ticks


            ' The result is opened again from its path, because the geoprocessor calls work on
            ' path strings and do not return a feature class object.
            ConstructCircles = CType(TryToOpenFeatureClassFromString(Path2Circles, Nothing), IFeatureClass)

        Catch ex As Exception
            ' Any failure is logged and swallowed, and the function then returns Nothing because
            ' no result was assigned.
            Write2Log("ConstructCircles: " & ex.ToString, False, -1, True, "", Nothing)
        Finally
            ' The original settings are restored only if they were read, so a failure before that
            ' point cannot overwrite the caller's settings with default values.
            If bSettingsSaved Then
                pGP.OverwriteOutput = bOverwriteOut
                pGP.AddOutputsToMap = bViewOut
            End If
            ' The cursor is a COM object and is released explicitly, so it does not keep holding
            ' its data source until garbage collection runs.
            If pFeatureCursor IsNot Nothing Then
                Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
        End Try

    End Function
#End Region
End Class
