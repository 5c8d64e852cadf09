' Shared helpers for profiling a line over terrain: reproject a geometry from a source spatial
' reference, densify station points along a polyline, sample raster elevations at those points,
' and collect the basin polygons a line crosses. InsertPoints builds a list of PointElev whose S
' is distance along the polyline. GetPointElevations reads X and Y from such a list and writes Z
' and a rescaled S back onto its points. Apart from Write2Log, the methods share no state.
Imports System.IO.File
Imports Microsoft.VisualBasic
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.NetworkAnalysis
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.DataSourcesFile

Imports ESRI.PRIREFEN.ApFramework.ApConfigBasic
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApFramework

Partial Public Class ApConfigImpact
    Inherits ApConfig

#Region "Spatial projections"
    ''' <summary>
    ''' Uses ipFromSpRef when given; otherwise it builds the source reference from FromProjText,
    ''' then from FromProjFileName. A clone of pGeom gets that source reference and is passed to
    ''' GeometryHelper.projectGeo. Any exception, including an undefined source, is logged and not
    ''' rethrown.
    ''' </summary>
    Public Shared Function doProjection2(ByVal pGeom As IGeometry,
                                        ByVal ipToSpRef As ISpatialReference,
                                        Optional ByVal ipFromSpRef As ISpatialReference2 = Nothing,
                                        Optional FromProjText As String = "", Optional ByVal FromProjFileName As String = "") As IGeometry
        Try
            If ipFromSpRef Is Nothing Then
                Dim pSpRefFact As ISpatialReferenceFactory
                pSpRefFact = New SpatialReferenceEnvironmentClass()
                If Not FromProjText = "" Then
                    ipFromSpRef = pSpRefFact.CreateESRISpatialReferenceFromPRJ(FromProjText)
                End If
                If ipFromSpRef Is Nothing Then
                    Dim blb As Boolean = False
                    ' A file name that is not found as given is retried with AppPath() prefixed;
                    ' if that is also missing, the source stays undefined.
                    If Not fileExist(FromProjFileName) Then
                        FromProjFileName = AppPath() & FromProjFileName
                        If fileExist(FromProjFileName) Then blb = True Else blb = False
                    Else
                        blb = True
                    End If
                    If blb = True Then
                        ipFromSpRef = pSpRefFact.CreateESRISpatialReferenceFromPRJFile(FromProjFileName)
                    End If
                End If
            End If
            If ipFromSpRef Is Nothing Then
                Throw New ApplicationException("FromProjection is not defined.")
            End If

            Dim opSpace As IGeometry
            ' Cloning keeps the caller's geometry from having its SpatialReference overwritten.
            opSpace = CType(pGeom, IClone).Clone
            opSpace.SpatialReference = ipFromSpRef
            ' Because the result is set before projecting, a failure inside projectGeo returns the
            ' unprojected clone rather than Nothing.
            doProjection2 = opSpace

            doProjection2 = GeometryHelper.projectGeo(opSpace, ipToSpRef)
            Return doProjection2


        Catch ex As Exception
            Write2Log("doProjection:" & ex.ToString(), True)
        End Try

    End Function
#End Region

#Region "Elevation - raster"

    ''' <summary>
    ''' find elevations of points.
    ''' </summary>
    Public Shared Function GetPointElevations(ByVal lPoints As List(Of PointElev),
                                ByVal pDEMLayer As IRasterLayer,
                                ByVal iStart As Integer, ByVal iEnd As Integer,
                                Optional ByVal outUnit As String = "Meter",
                                Optional ByVal dOutputUnitInMeter As Double = 1.0) As Boolean

        ' Returns False only when setup fails. Per-point errors are swallowed, so those points
        ' keep their old values.
        Dim bRet As Boolean = True
        Try
            Dim pOIdentify As IIdentify = CType(pDEMLayer, IIdentify)
            'Convert units for elevations
            Dim sFactor As Double, sBaseValue As Double, sInput As ApConfigBasic.OtherUnit = ApConfigBasic.OtherUnit.Meter
            Dim sLinearUnit As String = "", sPUnit As String = ""
            ' Fills sBaseValue and sFactor for the raster's linear unit; both scale Z below, and
            ' sFactor alone scales S.
            getDatasetLinearUnitConv(CType(pDEMLayer, IGeoDataset), sInput, sBaseValue, sFactor, sLinearUnit, sPUnit)

            ' Clamps the range. With 10 points, iStart -1 becomes 0 and iEnd 100 becomes 9. If
            ' iStart exceeds the original iEnd, it resets to 0, so (5, 3) becomes (0, 3).
            If iStart < 0 Or iStart > iEnd Then iStart = 0
            If iEnd < 0 Or iEnd > lPoints.Count - 1 Then iEnd = lPoints.Count - 1

            Dim curPoint As PointElev
            Dim ipPoint As IPoint
            Dim pElev As ESRI.ArcGIS.Carto.IRasterIdentifyObj
            Dim pCollection As IArray
            Dim dElev As Double
            For i As Integer = iStart To iEnd
                Try
                    curPoint = lPoints.Item(i)

                    ipPoint = New Point
                    ipPoint.X = curPoint.X
                    ipPoint.Y = curPoint.Y
                    pCollection = pOIdentify.Identify(ipPoint)
                    If Not pCollection Is Nothing Then
                        ' Only the first identify result is read, as the cell value under the
                        ' point.
                        pElev = CType(pCollection.Element(0), ESRI.ArcGIS.Carto.IRasterIdentifyObj)
                        ' NoData or a non-numeric MapTip leaves Z unchanged.
                        If Not (pElev.MapTip = "NoData") Then
                            If Double.TryParse(pElev.MapTip, dElev) = True Then
                                ' With a raw 100, both factors 1 and dOutputUnitInMeter 0.3048, Z
                                ' = 100 / 0.3048 ≈ 328.08.
                                curPoint.Z = (dElev * sFactor * sBaseValue) / dOutputUnitInMeter
                            End If
                        End If
                    End If
                    ' Runs even when no elevation was found, so every point in the range has its S
                    ' rescaled. Calling this twice on one list scales S twice.
                    curPoint.S = curPoint.S * sFactor / dOutputUnitInMeter
                Catch ex As Exception

                End Try
            Next
        Catch ex As Exception
            bRet = False
        End Try
        Return bRet
    End Function

#End Region

    ''' <summary>
    ''' Keeps every input point and inserts evenly spaced points between each pair whose S gap
    ''' exceeds dCellSize, placing them on pPolyline by distance. Spacing never drops below
    ''' dCellSize. Gap 100, cell 10, 5 intervals gives 4 new points 20 apart. Gap 100, cell 30 gives
    ''' floor(100/30) = 3 intervals, so 2 points 33.33 apart.
    ''' </summary>
    Public Shared Function InsertPoints(ByVal pPolyline As IPolyline,
                            ByVal lPoints As List(Of PointElev),
                            ByVal nIntervals As Integer,
                            ByVal dCellSize As Double) As List(Of PointElev)
        Dim ipPoint As IPoint = New Point
        InsertPoints = New List(Of PointElev)
        Dim dTopDistance As Double, dNewInterval As Double
        Dim bAddZ As Boolean = False
        Try
            If CType(pPolyline, IZAware).ZAware Then
                bAddZ = True
            End If
            ' A non-positive interval count defaults to 5.
            If nIntervals <= 0 Then nIntervals = 5
            InsertPoints = New List(Of PointElev)
            Dim iPointCount As Integer = lPoints.Count
            Dim nIntervalsAsked As Integer = nIntervals
            ' With fewer than two input points the loop never runs and an empty list is returned.
            For i = 0 To iPointCount - 2
                Try
                    Dim ptFrom As PointElev = lPoints(i)
                    Dim ptTo As PointElev = lPoints(i + 1)
                    InsertPoints.Add(ptFrom)
                    Dim dElev As Double = ptFrom.S
                    dTopDistance = ptTo.S - dElev
                    If dTopDistance > dCellSize Then
                        ' Restored for each pair because the step below may lower it.
                        nIntervals = nIntervalsAsked
                        dNewInterval = dTopDistance / nIntervals
                        If dNewInterval < dCellSize Then
                            nIntervals = Math.Floor(dTopDistance / dCellSize)
                            dNewInterval = dTopDistance / nIntervals
                        End If
                        If dNewInterval >= dCellSize Then
                            ' A gap under twice the cell size yields one interval and no inserts.
                            ' Gap 50 with cell 30 gives floor(1.67) = 1.
                            If nIntervals > 1 Then
                                For j = 1 To nIntervals - 1
                                    Dim dNewS As Double = dElev + dNewInterval * j
                                    ' S is read as a distance from the polyline start, not a
                                    ' ratio. The shared ipPoint is copied out immediately, so
                                    ' reusing it is harmless.
                                    pPolyline.QueryPoint(esriSegmentExtension.esriNoExtension,
                                                        dNewS, False, ipPoint)
                                    Dim ptNew As PointElev = New PointElev
                                    ptNew.S = dNewS
                                    ptNew.X = ipPoint.X
                                    ptNew.Y = ipPoint.Y
                                    ' Z comes from the polyline only when it is Z-aware; otherwise
                                    ' the new point keeps its default Z.
                                    If bAddZ Then ptNew.Z = ipPoint.Z
                                    ptNew.IsUserPoint = False
                                    InsertPoints.Add(ptNew)
                                Next
                            End If
                        End If
                    End If
                    ' Inner points are added as the next pair's ptFrom, so only the final point
                    ' needs adding here.
                    If i = iPointCount - 2 Then InsertPoints.Add(ptTo)
                Catch ex As Exception
                    Write2Log("InsertPoints:" & ex.ToString)
                End Try
            Next
        Catch ex As Exception
            Write2Log("InsertPoints:" & ex.ToString)
        End Try
    End Function

#Region "Hydro basin"
    ''' <summary>
    ''' Finds polygons in fcHucPoly that intersect pPolyline and joins their distinct
    ''' intintFieldIndex values into a comma-separated string. The string is returned even if a
    ''' later step fails, so it may be partial, and it is "" when nothing intersects.
    ''' </summary>
    Public Shared Function GetHUCControlPoints(ByVal pPolyline As ESRI.ArcGIS.Geometry.Polyline,
                                              ByVal fcHucPoly As IFeatureClass,
                                              intFieldIndex As Integer,
                                              ByRef lstOfPoints As List(Of IPointCollection),
                                              Optional bGetIntersectPoints As Boolean = True) As String
        Dim startTime As Long = DateTime.Now.Ticks
        Dim pSF As ISpatialFilter
        Dim pFt As IFeature, pFtCursor As IFeatureCursor =
            Nothing

        Dim pHUC As String, pHUCs As String = ""
        Dim pInterPoints As IPointCollection
        GetHUCControlPoints = ""
        Try
            If bGetIntersectPoints Then
                ' A list is created only when intersection points are requested and the caller
                ' passed Nothing.
                If lstOfPoints Is Nothing Then lstOfPoints = New List(Of IPointCollection)
            End If
            Dim htControdlPoints As Hashtable = New Hashtable()
            Dim sectionPt As IPointCollection, curPoint As IPoint
            Dim pNewLine As IPolyline = New Polyline()
            sectionPt = CType(pNewLine, IPointCollection)
            Dim pLinePoints As IPointCollection = CType(pPolyline, IPointCollection)
            For iSec = 0 To pLinePoints.PointCount - 1

                Dim pNewPoint As Point = New Point()
                curPoint = pLinePoints.Point(iSec)
                pNewPoint.X = curPoint.X
                pNewPoint.Y = curPoint.Y
            Next
            pSF = New SpatialFilter
            pSF.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
            pSF.GeometryField = fcHucPoly.ShapeFieldName
            pSF.Geometry = pPolyline
            ' A non-recycling cursor gives each feature its own object, so pFt.Shape stays valid
            ' while the next feature is fetched.
            pFtCursor = fcHucPoly.Search(pSF, False)

            pFt = pFtCursor.NextFeature()

            Do While Not pFt Is Nothing
                Try
                    pHUC = "" & pFt.Value(intFieldIndex)

                    If pHUCs = "" Then
                        pHUCs = pHUC
                        HashtableAddValue(htControdlPoints, pHUC, pHUC)

                    Else

                        ' The hashtable removes duplicate codes. A code whose lookup returns "" is
                        ' treated as new and appended.
                        If HashtableGetString(htControdlPoints, pHUC) = "" Then
                            pHUCs = pHUCs & "," & pHUC
                            HashtableAddValue(htControdlPoints, pHUC, pHUC)

                        End If
                    End If
                    '' find intersections

                    If bGetIntersectPoints Then
                        ' Crossing points are added once per feature, so a code that repeats
                        ' across features still adds an entry each time.
                        pInterPoints = CType(CType(pFt.Shape, ITopologicalOperator2).Intersect(pPolyline, esriGeometryDimension.esriGeometry0Dimension), IPointCollection)
                        lstOfPoints.Add(pInterPoints)
                    End If

                Catch ex As Exception
                    Write2Log("GetHucControPoints:" & ex.ToString())
                End Try
                pFt = pFtCursor.NextFeature
            Loop
        Catch ex As Exception
            pHUC = ""
            Write2Log("getHucIndex: " & ex.ToString, True, startTime)
        Finally
            ' Releasing the filter and cursor in Finally frees the COM objects even when the
            ' search throws.
            If Not pSF Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pSF)
                pSF = Nothing
            End If
            If Not pFtCursor Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pFtCursor)
                pFtCursor = Nothing
            End If
            ' The timing log is written only when the lowest bit of WebDebug is set.
            If WebDebug And 1 Then
                Write2Log("getHucControlPoints: ", False, startTime)
            End If
        End Try
        GetHUCControlPoints = pHUCs
    End Function

#End Region
End Class
