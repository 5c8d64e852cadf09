' Turns each polygon of a layer into a hexagonal lattice of center points, spaced so that circles
' of radius dR tile it, and stores those points in a point feature class tagged with a FEATUREID.
' It then buffers every point of that class by dR into a circle feature class, which it returns.
' ConstructCircles works one feature at a time: it buffers the polygon and lays two rows of points
' along two edges of the buffer's envelope. It joins matching points into cross lines, samples
' them at the row spacing, optionally shifts the lattice and keeps only the points inside the
' buffered polygon. Geoprocessor settings are changed for the run and put back in the Finally
' block, which also releases the feature cursor; failures are logged and yield Nothing.
Option Strict Off
Option Explicit On

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.esriSystem 'IVariantArray
Imports ESRI.ArcGIS.Geodatabase 'IWorkspaceFactory
Imports ESRI.ArcGIS.Geoprocessing 'IGPUtilities3
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesGDB 'SdeWorkspaceFactoryClass
Imports ESRI.ArcGIS.Carto

Imports ESRI.ArcGIS.DataSourcesRaster 'IRasterDataset2
Imports ESRI.ArcGIS.SpatialAnalyst 'IRasterAnalysisEnvironment, esrirastertype
Imports ESRI.ArcGIS.GeoAnalyst 'IFormattedTableWriter
Imports ESRI.ArcGIS.Catalog 'IGxCatalog
Imports ESRI.ArcGIS.Framework 'IApplication
Imports ESRI.ArcGIS.ArcMapUI 'IMxApplication
Imports ESRI.ArcGIS.Display
Imports System.Runtime.InteropServices
Imports ESRI.PRIREFEN



Partial Public Class ApConfig
    Inherits ESRI.PRIREFEN.ApFramework.ApConfigWork

#Region "Declarations"

#End Region


#Region "Subs and Functions"

    ''' <summary>
    ''' dR is the circle radius in map units, dShiftDelta and dShiftDir (in degrees) move the whole
    ''' lattice, and Path2Circles names the output, with an empty string meaning a default in the
    ''' point class's workspace. Bit 4 of debugLevel draws construction graphics, and the default 15
    ''' has that bit set.
    ''' </summary>
    Public Shared Function ConstructCircles(ByVal pFLPolygon As IFeatureLayer, ByRef pFCCenterPoint As IFeatureClass, _
                                      ByVal dR As Double, _
                                      ByVal dShiftDelta As Double, _
                                      ByVal dShiftDir As Double, _
                                      ByVal dLevel As Double, _
                                      ByVal Path2Circles As String, _
                                      Optional ByVal debugLevel As Integer = 15) As IFeatureClass

        Dim i As Integer, j As Integer
        Dim StartTime As Long = Date.Now.Ticks, dT As Long

        Dim n1stTierPointsPerSemiSpheroid As Integer, nCircles1stTier As Integer
        Dim nooverlap As Boolean
        Dim pPoint As IPoint, aPoints As List(Of IPoint), aPoints1stTier As List(Of IPoint), _
            aPoints2ndTier As List(Of IPoint), aInnerCirclePointsTier1 As List(Of IPoint), aInnerCirclePointsTier2 As List(Of IPoint)
        Dim pPointRotated As IPoint
        Dim pPolyline As IPolyline
        Dim pLines As List(Of IPolyline)
        Dim dRenvelope As Double, dHypotenuse As Double, dShortSide As Double
        '
        '1. Construct square grid points
        '

        Dim ETicks As Long = Date.Now.Ticks
        Dim pFeat As IFeature
        Dim DeltaX As Double = 0, DeltaY As Double = 0
        Dim FeatureID As Integer

        Dim pFCPolygon As IFeatureClass, pFeatCurs As IFeatureCursor = Nothing
        Dim pGPRestore As IGeoProcessor = Nothing, bOverwriteOutput As Boolean, bAddOutputs As Boolean

        Try
            ' The offset is computed once, so every polygon's lattice moves by the same vector;
            ' e.g. dShiftDelta=50 and dShiftDir=90 give DeltaX≈0 and DeltaY=50. A zero or negative
            ' delta leaves both at 0, and the shift step below is skipped.
            If dShiftDelta > 0 Then 'Make sure to initialize DeltaX and DeltaY for the whole process if necessary
                DeltaX = dShiftDelta * Math.Cos(dShiftDir / 180.0 * Math.PI)
                DeltaY = dShiftDelta * Math.Sin(dShiftDir / 180.0 * Math.PI)
            End If
            'create circles, aproximately like it's done in GIS
            dShortSide = 2 * dR * Math.Cos(Math.PI / 3)
            ' With dShortSide = R (2R·cos60°), circles along a row are 2R apart and rows are
            ' 2R·sin60° = R·√3 apart, which is the hexagonal spacing; for dR=100 this gives 100,
            ' 200 and about 173.2.
            dRenvelope = 2 * dR
            dHypotenuse = 2 * dR * Math.Sin(Math.PI / 3)

            'make sure that there is no overlap with dHypotenuse and dRenvelope
            Dim pGPU As IGPUtilities2 = New GPUtilitiesClass
            Dim pGP As IGeoProcessor = New GeoProcessorClass

            pFCPolygon = pFLPolygon.FeatureClass
            Dim FN_HydroIDPolygon As Integer = pFCPolygon.Fields.FindField("HYDROID")
            '
            Dim FN_FeatureIDCircles As Integer = pFCCenterPoint.Fields.FindField("FEATUREID")

            ' When the point class lacks FEATUREID, the AddField tool adds it as a nullable LONG
            ' and the index is looked up again; if it is still negative, points are saved without
            ' an ID.
            If FN_FeatureIDCircles < 0 Then
                Dim pArrV As IVariantArray = New VarArrayClass
                pArrV.Add(pFCCenterPoint)
                pArrV.Add("FEATUREID")
                pArrV.Add("LONG")
                pArrV.Add("")
                pArrV.Add("")
                pArrV.Add("")
                pArrV.Add("")
                pArrV.Add("NULLABLE")
                pArrV.Add("")
                pGP.Execute("AddField_management", pArrV, Nothing)
                FN_FeatureIDCircles = pFCCenterPoint.Fields.FindField("FEATUREID")
            End If

            ' The feature creation further down runs within the edit session set up here on the
            ' point class.
            pGPU.SetupEditSession(pFCCenterPoint)
            Dim pParam As IVariantArray = New VarArrayClass
            ' The current OverwriteOutput and AddOutputsToMap values are saved before pGPRestore
            ' is set, so the Finally block restores only values that were actually captured.
            ' Overwriting is enabled so that an existing Path2Circles output does not stop the
            ' Buffer tool.
            bOverwriteOutput = pGP.OverwriteOutput
            bAddOutputs = pGP.AddOutputsToMap
            pGPRestore = pGP
            pGP.AddOutputsToMap = False
            pGP.OverwriteOutput = True
            SetMsg("Boundary polygons created. dt=" & GetDSMsg(ETicks))

            ETicks = Date.Now.Ticks
            'get points from center polygons
            Dim pFSel As IFeatureSelection = pFLPolygon
            ' Only the layer's selected polygons are processed when a selection exists; otherwise
            ' every feature of the class is read.
            If pFSel.SelectionSet.Count > 0 Then
                pFSel.SelectionSet.Search(Nothing, False, pFeatCurs)
            Else
                pFeatCurs = pFCPolygon.Search(Nothing, False)
            End If

            Dim pFeature As IFeature

            pFeature = pFeatCurs.NextFeature
            Dim aExtPointsPerLine As List(Of IPoint), pLine As IPolyline, aPolylines As List(Of IPolyline) ' Level 1
            Dim pEnvelope As IEnvelope, pSETRect As IPolygon, pPc As IPointCollection, pPcLine As IPointCollection
            While Not pFeature Is Nothing
                ' Buffering by dR widens the area so that circles centered near the boundary still
                ' get centers; the same buffer is later used to filter the lattice points.
                pSETRect = CType(CType(pFeature.ShapeCopy, IPolygon), ITopologicalOperator).Buffer(dR)
                pEnvelope = pSETRect.Envelope
                pApProgMgr.pUtils.DrawExtent(pEnvelope, pMap)
                ' The buffer's envelope becomes a point collection whose vertices supply the edges
                ' below.
                pPc = ExtentToPolygon(pEnvelope)
                aPolylines = New List(Of IPolyline)
                Dim aLines As New List(Of IPolyline) 'points are going to be created from lines
                aPoints = New List(Of IPoint)
                aPoints1stTier = New List(Of IPoint)
                aPoints2ndTier = New List(Of IPoint)

                aInnerCirclePointsTier1 = New List(Of IPoint)
                aInnerCirclePointsTier2 = New List(Of IPoint)        'Level 1.5


                'first tier
                pLine = New PolylineClass
                pPcLine = pLine
                pPcLine.AddPoint(pPc.Point(0))
                pPcLine.AddPoint(pPc.Point(1))
                aLines.Add(pLine)

                pLine = New PolylineClass
                pPcLine = pLine
                pPcLine.AddPoint(pPc.Point(pPc.PointCount - 2))
                pPcLine.AddPoint(pPc.Point(pPc.PointCount - 3))
                aLines.Add(pLine)

                pLine = New PolylineClass
                pPcLine = pLine
                ' aPolylines gets two envelope edges, from the last vertex to the one before it
                ' and from vertex 1 to vertex 2; the lattice is built between these two.
                pPcLine.AddPoint(pPc.Point(pPc.PointCount - 1))
                pPcLine.AddPoint(pPc.Point(pPc.PointCount - 2))
                aPolylines.Add(pLine)

                pLine = New PolylineClass
                pPcLine = pLine
                pPcLine.AddPoint(pPc.Point(1))
                pPcLine.AddPoint(pPc.Point(2))
                aPolylines.Add(pLine)

                'second tier
                For i = 0 To aPolylines.Count - 1
                    pLine = aPolylines(i)
                    If i = 0 Then
                        ' The point count per edge comes from the first edge only and is reused
                        ' for the second, so both tiers always hold the same number of points and
                        ' index i pairs them later. For a 1000-unit edge and dR=100,
                        ' Int(1000/200)+1 = 6, so j runs 0..6 and the seven points reach 1200,
                        ' past the edge end, which esriExtendAtTo allows.
                        n1stTierPointsPerSemiSpheroid = Int(pLine.Length / dRenvelope) + 1
                    End If
                    For j = 0 To n1stTierPointsPerSemiSpheroid
                        'make sure that there is no overlap with dHypotenuse and dRenvelope
                        pPoint = New PointClass
                        Dim pPointInner As IPoint = New PointClass
                        If j = 0 Then
                            pLine.QueryFromPoint(pPoint)
                            ' Each inner point sits dShortSide (R) before its outer point. At j=0
                            ' it is placed R before the edge start by extending backwards; for j≥1
                            ' it is at (j-1)·2R+R. With dR=100 the inner points fall at -100, 100,
                            ' 300, ... against outer points at 0, 200, 400, ....
                            pLine.QueryPoint(esriSegmentExtension.esriExtendAtFrom, -1 * dShortSide, False, pPointInner)
                        Else
                            pLine.QueryPoint(esriSegmentExtension.esriExtendAtTo, j * dRenvelope, False, pPoint)
                            pLine.QueryPoint(esriSegmentExtension.esriExtendAtTo, (j - 1) * dRenvelope + dShortSide, False, pPointInner)
                        End If
                        If i = 0 Then
                            aPoints1stTier.Add(pPoint)
                            aInnerCirclePointsTier1.Add(pPointInner)
                        Else
                            aPoints2ndTier.Add(pPoint)
                            aInnerCirclePointsTier2.Add(pPointInner)
                        End If
                    Next

                    ' Bit 4 of debugLevel draws each edge line on the map.
                    If (debugLevel And 4) = 4 Then
                        pApProgMgr.pUtils.AddGraphicLine(pLine, pApProgMgr.pMap)
                    End If
                Next i

                'third tier
                pLine = New PolylineClass
                pPcLine = pLine
                pPcLine.AddPoint(aPoints1stTier.Item(0))
                pPcLine.AddPoint(aPoints2ndTier.Item(0))
                ' The row count is the distance between the first outer points of the two tiers
                ' divided by the row spacing, plus one; e.g. 800/173.2 gives 4+1 = 5.
                Dim nMaxNumOfRows As Integer = Int(pLine.Length / dHypotenuse) + 1
                ' This resets the loop bound to the last index of the tier lists, which share one
                ' length.
                n1stTierPointsPerSemiSpheroid = aPoints1stTier.Count - 1
                For i = 0 To n1stTierPointsPerSemiSpheroid Step 1
                    pLine = New PolylineClass
                    pPcLine = pLine
                    pPcLine.AddPoint(aPoints1stTier.Item(i))
                    pPcLine.AddPoint(aPoints2ndTier.Item(i))

                    Dim pLineInner As IPolyline = New PolylineClass
                    pPcLine = pLineInner
                    pPcLine.AddPoint(aInnerCirclePointsTier1.Item(i))
                    pPcLine.AddPoint(aInnerCirclePointsTier2.Item(i))

                    ' j steps by 2, so an outer-line point is taken at each even multiple of the
                    ' row spacing and an inner-line point at the odd multiple just after it.
                    ' Alternate rows are therefore offset by R along the edge, giving the
                    ' staggered hexagonal pattern. With nMaxNumOfRows=5, j is 0, 2 and 4,
                    ' producing rows at 0 through 5 spacings.
                    For j = 0 To nMaxNumOfRows Step 2
                        'make sure that there is no overlap with dHypotenuse and dRenvelope
                        pPoint = New PointClass
                        pLine.QueryPoint(esriSegmentExtension.esriExtendAtTo, j * dHypotenuse, False, pPoint)
                        If (debugLevel And 4) = 4 Then
                            pApProgMgr.pUtils.AddGraphicPoint(pPoint, pApProgMgr.pMap, 4, New RgbColor With {.Red = 127, .Green = 127})
                        End If

                        aPoints.Add(pPoint)
                        pPoint = New PointClass
                        ' The inner cross line starts R along the edge from the outer one, so its
                        ' point at (j+1)·spacing lies in the next row, shifted sideways by half
                        ' the circle spacing.
                        pLineInner.QueryPoint(esriSegmentExtension.esriExtendAtTo, (j + 1) * dHypotenuse, False, pPoint)

                        If (debugLevel And 4) = 4 Then
                            pApProgMgr.pUtils.AddGraphicPoint(pPoint, pApProgMgr.pMap, 4, New RgbColor With {.Red = 127, .Blue = 120})
                        End If
                        aPoints.Add(pPoint)
                    Next
                Next

                SetMsg(aPoints.Count & " centroid points. dt=" & GetDSMsg(ETicks))
                ETicks = Date.Now.Ticks

                'shift points
                If dShiftDelta > 0 Then
                    Dim aPointsShifted As New List(Of IPoint)
                    For Each pPoint In aPoints
                        ' The shift creates new point objects rather than moving the lattice
                        ' points in place.
                        pPointRotated = New PointClass With {.X = pPoint.X + DeltaX, .Y = pPoint.Y + DeltaY}
                        If (debugLevel And 4) = 4 Then
                            pApProgMgr.pUtils.AddGraphicPoint(pPointRotated, pApProgMgr.pMap, 3, New RgbColor With {.Red = 50, .Blue = 50, .Green = 50})
                        End If
                        aPointsShifted.Add(pPointRotated)
                    Next
                    aPoints = aPointsShifted
                    SetMsg(aPoints.Count & " center points shifted. dt=" & GetDSMsg(ETicks))
                    ETicks = Date.Now.Ticks
                End If

                ' create new circles
                'saving points in yet not existing circles
                If FN_HydroIDPolygon > 0 Then
                    ' The polygon's HYDROID becomes the FEATUREID when it parses as an integer.
                    ' Otherwise, or when the field index is not greater than 0, the polygon's OID
                    ' is used.
                    s = "" & pFeature.Value(FN_HydroIDPolygon)
                    Dim n As Integer
                    If Integer.TryParse(s, n) Then
                        FeatureID = n
                    Else
                        FeatureID = pFeature.OID
                    End If
                Else
                    FeatureID = pFeature.OID
                End If

                ' The lattice is passed through GetPointsInPolygon with the buffered polygon, and
                ' only the points it returns are stored.
                aPoints = GetPointsInPolygon(aPoints, pSETRect, 0)
                SetMsg(aPoints.Count & " centroid points selected. dt=" & GetDSMsg(ETicks))
                ETicks = Date.Now.Ticks
                For Each pPoint In aPoints
                    ' Each point becomes a new feature, stored at once and tagged with the
                    ' polygon's FeatureID; points from all polygons accumulate in the same class.
                    pFeat = pFCCenterPoint.CreateFeature
                    If FN_FeatureIDCircles >= 0 Then
                        pFeat.Value(FN_FeatureIDCircles) = FeatureID
                    End If
                    pFeat.Shape = pPoint
                    pFeat.Store()
                Next
                SetMsg(aPoints.Count & " centroid points saved. dt=" & GetDSMsg(ETicks))
                ETicks = Date.Now.Ticks
                pFeature = pFeatCurs.NextFeature
            End While
            '

            If (Path2Circles = "") Then
                Dim s1 As String = CType(pFCCenterPoint, IDataset).Workspace.PathName
                ' The default output path joins the point class's workspace path and EFMCircles,
                ' adding a backslash only when the path lacks one.
                s1 = CType(IIf(s1.EndsWith("\"), s1, s1 & "\"), String)
                Path2Circles = s1 & "EFMCircles"
            End If

            pGP.AddOutputsToMap = False
            pParam = New VarArrayClass
            pParam.Add(pFCCenterPoint)
            pParam.Add(Path2Circles)
            pParam.Add(dR)
            pParam.Add("FULL")
            pParam.Add("ROUND")
            ' The Buffer tool runs once, after the loop, on the whole point class, so it also
            ' buffers any points the class held before this call. The FULL and ROUND options make
            ' each point a circle of radius dR.
            pGP.Execute("Buffer_analysis", pParam, Nothing)

            pParam = New VarArrayClass
            pParam.Add(Path2Circles)
            pParam.Add("ValueSum")
            pParam.Add("DOUBLE")
            pParam.Add("10")
            pParam.Add("6")
            ' Two fields are then added to the circle output, a DOUBLE named ValueSum and a SHORT
            ' named by FN_IsValid, with precision 10 and scale 6 passed for both.
            pGP.Execute("AddField_management", pParam, Nothing)

            pParam = New VarArrayClass
            pParam.Add(Path2Circles)
            pParam.Add(FN_IsValid)
            pParam.Add("SHORT")
            pParam.Add("10")
            pParam.Add("6")
            pGP.Execute("AddField_management", pParam, Nothing)

            SetMsg("Circle polygons are created and saved to " & s & ". Getting Zonal Values.... dt=" & GetDSMsg(ETicks))
            ETicks = Date.Now.Ticks
            ' The output is reopened from its path and returned as a feature class.
            Return TryToOpenFeatureClassFromString(Path2Circles)
        Catch ex As Exception
            ' Any exception is logged with its full text, and the caller receives Nothing instead
            ' of the exception.
            Write2Log("ConstructCircles: " & ex.ToString)
            Return Nothing
        Finally
            If Not pGPRestore Is Nothing Then
                pGPRestore.OverwriteOutput = bOverwriteOutput
                pGPRestore.AddOutputsToMap = bAddOutputs
            End If
            ' The cursor is a COM object, so it is released explicitly whether the loop finished
            ' or an exception cut it short.
            If Not pFeatCurs Is Nothing Then
                Marshal.ReleaseComObject(pFeatCurs)
                pFeatCurs = Nothing
            End If
        End Try

    End Function

#End Region


End Class
