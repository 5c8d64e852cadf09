Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Editor
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Partial Public Class ArcHydroOp


#Region "Elevation Related Subs"
    '''<summary>
    ''' Get Points elevation from a DEM layer. The elevation unit is determined 
    ''' by both dem layer and output unit. If the output unit and use unit are not the same
    ''' the elevation is converted to the output unit.
    '''    Input: 
    '''     lPoints, list of points with X,Y values. The value can be in DEM unit or output unit.
    '''     pDEMLayer: DEM layer
    '''     outUnit: elevation unit in which the elevationis to be returned. It is not necessarily in meter.
    '''     dOutputUnitInMeter: factor used to convert meter to outputUnit.
    '''    Output:
    '''     lPoints, list of points with Z values in OutputUnit.
    ''' </summary>
    Public Shared Function GetPointElevations(ByVal lPoints As List(Of PointElev), ByVal pDEMLayer As IRasterLayer, ByVal iStart As Integer, ByVal iEnd As Integer, Optional ByVal outUnit As String = "Meter", Optional ByVal dOutputUnitInMeter As Double = 1) As Boolean
        ' set the start and end tick.
        ' this can be used to meansure the time used to perform the function.
        Dim lStart As Long = DateTime.Now.Ticks

        Try
            Dim pZ As Double
            ' used to convert elevation from dem layer unit to output unit.
            Dim dUnitConv As Double = 1

            'get the interface to used to identify the rasterDataset.
            Dim pIdentify As IIdentify = TryCast(pDEMLayer, IIdentify)
            Dim pGeodata As IGeoDataset = pDEMLayer

            ApConfig.getDatasetLinearUnitConv(pGeodata, ApConfigBasic.OtherUnit.Meter, dUnitConv, dOutputUnitInMeter, "", outUnit)
            pDEMLayer = TryCast(pGeodata, IRasterLayer)

            ' check if the start and end are with in the range from 0 to the count of the points list. 
            ' If not, set the default start as 0 and default end as the points count minus1.
            If iStart < 0 Or iStart > iEnd Then
                iStart = 0
            End If

            If (iEnd < 0 Or iEnd > lPoints.Count - 1) Then
                iEnd = lPoints.Count - 1
            End If


            ' loop through the points from iStart to iEnd.
            Dim i As Integer
            For i = iStart To iEnd
                ' A failing point is logged and skipped, and the rest still get elevations.
                Try
                    ' assign the X, Y value to the point.
                    ' get the point elevation from iarray.
                    Dim PPointElev As PointElev = lPoints.Item(i)
                    Dim pPoint2 As IPoint = New PointClass
                    pPoint2.X = PPointElev.X
                    pPoint2.Y = PPointElev.Y
                    Dim pArr As ESRI.ArcGIS.esriSystem.IArray = pIdentify.Identify(pPoint2)

                    If Not pArr Is Nothing Then
                        ' Only the first identify result is read.
                        Dim pRasterIdentifyObj As IRasterIdentifyObj = CType(pArr.Element(0), IRasterIdentifyObj)

                        If pRasterIdentifyObj.MapTip <> "NoData" Then
                            Dim dvalue As Double
                            If Double.TryParse(pRasterIdentifyObj.MapTip, dvalue) Then
                                pZ = dvalue
                                ' For example, dUnitConv 0.3048 and a factor of 1 turn a cell
                                ' value of 100 into 30.48. Z keeps its old value when the cell
                                ' is NoData or the map tip is not a number.
                                PPointElev.Z = (pZ * dUnitConv * dOutputUnitInMeter)
                            End If
                        End If
                    End If
                    ' S is scaled on every pass, even when no elevation was found, so S must
                    ' still be in DEM units on entry or it is converted twice.
                    PPointElev.S = PPointElev.S * dUnitConv * dOutputUnitInMeter

                Catch ex As Exception
                    ApConfig.Write2Log("ArcHydroOp, " + ex.ToString)
                End Try
            Next

        Catch ex As Exception
            ApConfig.Write2Log("ArcHydroOp, " + ex.ToString)
            Return False

        Finally
            ' set the end tick. Calculate the difference the time used to perform the function.
            If (ApConfigBasic.ProgDebugLevel And 1) = 1 Then
                ApConfig.Write2Log("ArcHydroOpGetPointElev: id " & CStr((iEnd - iStart + 1)) & " points", False, lStart)
            End If
        End Try

        ' Returns True even if single points failed; False only when setup throws.
        Return True
    End Function
    ''' <summary>
    ''' Get Points Z values from 3DLine. the input polyline is assumed to be 3D.
    ''' </summary>
    Private Function GetPointElevationsFrom3DLine(ByVal lPoints As List(Of PointElev), ByVal iStart As Integer, ByVal iEnd As Integer) As Boolean
        Dim lStart As Long = DateTime.Now.Ticks

        Try
            If iStart < 0 Or iStart > iEnd Then
                iStart = 0
            End If

            If (iEnd < 0 Or iEnd > lPoints.Count) Then
                iEnd = lPoints.Count - 1
            End If

            ' loop through the entire list of points.
            Dim i As Integer
            For i = 0 To (lPoints.Count - 1)
                Try
                    Dim PPointElev As PointElev = lPoints.Item(i)
                    Dim pPoint As IPoint = New PointClass
                    pPoint.X = PPointElev.X
                    pPoint.Y = PPointElev.Y
                    ' Z is only written to the log and the list is left unchanged.
                    ApConfig.Write2Log("z= " & PPointElev.Z, False)
                Catch ex As Exception
                    ApConfig.Write2Log("ArcHydroOp, " + ex.ToString)
                End Try
            Next
        Catch ex As Exception
            ApConfig.Write2Log("ArcHydroOp, " + ex.ToString)
            Return False
        Finally
            If (ApConfigBasic.ProgDebugLevel And 1) = 1 Then
                ApConfig.Write2Log("ArcHydroOpGetPointElev: id " & CStr((iEnd - iStart + 1)) & " points", False, lStart)
            End If
        End Try

        Return True
    End Function
#End Region

#Region "Segments"

    '''<summary>
    ''' Insert Points along a polyline
    ''' </summary>
    Public Overloads Shared Function InsertPoints(ByVal pPolyline As IPolyline, ByVal lPoints As List(Of PointElev), ByVal nIntervals As Integer, ByVal dCellSize As Double) As List(Of PointElev)
        Dim pPoint As IPoint = New PointClass

        Dim lPointsInterp As New System.Collections.Generic.List(Of PointElev)
        Try
            Dim bZAware As Boolean = False
            'Is Z aware so elevation is present
            Dim pZaware As IZAware
            pZaware = CType(pPolyline, IZAware)
            If pZaware.ZAware = True Then bZAware = True
            If nIntervals <= 0 Then nIntervals = 5

            lPointsInterp = New System.Collections.Generic.List(Of PointElev)
            Dim k As Integer = lPoints.Count
            ' loop through all the points.
            Dim i As Integer
            ' Each pass adds the segment start only, and the final end point is added on the
            ' last pass, so shared vertices are not duplicated. With fewer than two points
            ' nothing is added.
            For i = 0 To k - 2 ' new code takes end point of current and start point of next, k-2 is 2 to go.
                Try
                    Dim pPtOne As PointElev = lPoints.Item(i)
                    Dim pPtTwo As PointElev = lPoints.Item(i + 1)
                    lPointsInterp.Add(pPtOne)
                    Dim D0 As Double = pPtOne.S
                    Dim dLength As Double = pPtTwo.S - D0
                    ' Segments no longer than one cell get no inserted points.
                    If dLength > dCellSize Then
                        'D = L / (Segments)
                        Dim nSegIntervals As Integer = nIntervals
                        Dim d As Double = dLength / nSegIntervals
                        ' Keeps spacing at least one cell. For example, length 100, 5
                        ' intervals and cell 30 give d = 20, so the count drops to
                        ' floor(100/30) = 3 and d becomes 33.3. The reduced count applies
                        ' to this segment only.
                        If d < dCellSize Then
                            nSegIntervals = CInt(System.Math.Floor(dLength / dCellSize))
                            d = dLength / nSegIntervals
                        End If
                        ' One interval has no interior points. This happens for a length of 50
                        ' with cell 30.
                        If (d >= dCellSize) AndAlso (nSegIntervals > 1) Then 'Loop through and place new points
                            Dim j As Integer
                            For j = 1 To nSegIntervals - 1
                                Dim S As Double = D0 + d * j
                                ' With asRatio False, S is a distance from the polyline start,
                                ' so the S values of the input points must use that same
                                ' measure. The shared pPoint is overwritten by each query, so
                                ' its values are copied out before the next one.
                                pPolyline.QueryPoint(esriSegmentExtension.esriNoExtension, S, False, pPoint)
                                Dim pPointElev As PointElev = New PointElev
                                pPointElev.S = S
                                pPointElev.X = pPoint.X
                                pPointElev.Y = pPoint.Y
                                ' Z is copied only from a Z-aware polyline; otherwise it is
                                ' left at its default.
                                If bZAware = True Then pPointElev.Z = pPoint.Z
                                pPointElev.IsUserPoint = False
                                lPointsInterp.Add(pPointElev)
                            Next
                        End If
                    End If
                    'Add last end point
                    If i = k - 2 Then lPointsInterp.Add(pPtTwo)
                Catch ex As Exception
                    ' If the last segment fails, its end point is not added.
                    ApConfig.Write2Log("InsertPoints:" + ex.ToString())
                End Try
            Next
        Catch ex As Exception
            ApConfig.Write2Log("InsertPoints:" + ex.ToString())
        End Try
        ' If setup fails, the list comes back empty, or partly filled if a later step fails.
        Return lPointsInterp
    End Function
#End Region

End Class
