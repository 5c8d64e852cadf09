' Shared helpers for polygon geometry, linear units and clipping. GetMaxDistantPointPair reduces a
' polygon's vertices to its extreme points in X and Y, removes duplicates by formatted
' coordinates, and pairs every remaining point to pick the pair with the largest Distance.
' GetMetersPerLinearUnit returns -1 with a message instead of throwing, so callers must test the
' sign before using the factor. ClipFCByPolygon does all its edits inside one edit session: it
' opens the session, intersects each feature with the clip polygon, optionally deletes the
' features left empty, then releases the cursor and closes the session according to whether the
' work succeeded.
Imports System.CodeDom
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase


Partial Public Class ApConfigGPSS
    Inherits ApConfigGP

    ''' <summary>
    ''' lPoints receives up to four distinct extreme vertices and lPointsPair receives every pair of
    ''' them. Exceptions are swallowed, so an empty polygon yields Nothing. Example: ring
    ''' (0,0),(0,1),(1,1),(1,0),(0,0) gives MinX=MinY=(0,0), MaxX=(1,1) and MaxY=(0,1), so there are
    ''' three points, three pairs, and the pair (0,0)-(1,1) is returned.
    ''' </summary>
    Public Shared Function GetMaxDistantPointPair(ByVal pPolygon As ESRI.ArcGIS.Geometry.IPolygon, _
                                                  ByRef lPoints As List(Of ESRI.ArcGIS.Geometry.IPoint), _
                                                  ByRef lPointsPair As List(Of ApFPatch.ApPointsPair), _
                                                  Optional sFormat As String = "0.000000") As ApFPatch.ApPointsPair
        ' Opposite extremes make the first vertex set all four trackers.
        Dim MinX As Double = Double.MaxValue
        Dim MinY As Double = Double.MaxValue
        Dim MaxX As Double = Double.MinValue
        Dim MaxY As Double = Double.MinValue

        Dim pPntColl As ESRI.ArcGIS.Geometry.IPointCollection
        Dim i As Integer
        Dim pPoint As ESRI.ArcGIS.Geometry.IPoint
        Dim pPoint_MaxX As ESRI.ArcGIS.Geometry.IPoint
        Dim pPoint_MaxY As ESRI.ArcGIS.Geometry.IPoint
        Dim pPoint_MinX As ESRI.ArcGIS.Geometry.IPoint
        Dim pPoint_MinY As ESRI.ArcGIS.Geometry.IPoint

        Dim sPntCoord As String
        Dim lPntCoords As New List(Of String)()

        lPointsPair = New List(Of ApFPatch.ApPointsPair)
        Dim j As Integer
        Dim pPnt1 As ESRI.ArcGIS.Geometry.IPoint
        Dim pPnt2 As ESRI.ArcGIS.Geometry.IPoint
        Dim pPointPair As ApFPatch.ApPointsPair
        Dim pMaxPointPair As ApFPatch.ApPointsPair

        Try
            pPntColl = pPolygon
            For i = 0 To pPntColl.PointCount - 1
                pPoint = pPntColl.Point(i)
                ' Strict comparisons keep the first vertex reached on ties, so the repeated
                ' closing vertex of a ring never replaces it.
                If pPoint.X > MaxX Then
                    pPoint_MaxX = pPoint
                    MaxX = pPoint.X
                End If
                If pPoint.Y > MaxY Then
                    pPoint_MaxY = pPoint
                    MaxY = pPoint.Y
                End If
                If pPoint.X < MinX Then
                    pPoint_MinX = pPoint
                    MinX = pPoint.X
                End If
                If pPoint.Y < MinY Then
                    pPoint_MinY = pPoint
                    MinY = pPoint.Y
                End If
            Next

            lPoints = New List(Of ESRI.ArcGIS.Geometry.IPoint)
            ' Points are compared by their formatted text. With the default format, two extremes
            ' that agree to six decimals count as one point.
            sPntCoord = Format(pPoint_MinX.X, sFormat) & "," & Format(pPoint_MinX.Y, sFormat)
            lPoints.Add(pPoint_MinX)
            lPntCoords.Add(sPntCoord)

            sPntCoord = Format(pPoint_MinY.X, sFormat) & "," & Format(pPoint_MinY.Y, sFormat)
            If Not lPntCoords.Contains(sPntCoord) Then
                lPoints.Add(pPoint_MinY)
                lPntCoords.Add(sPntCoord)
            End If

            sPntCoord = Format(pPoint_MaxX.X, sFormat) & "," & Format(pPoint_MaxX.Y, sFormat)
            If Not lPntCoords.Contains(sPntCoord) Then
                lPoints.Add(pPoint_MaxX)
                lPntCoords.Add(sPntCoord)
            End If

            sPntCoord = Format(pPoint_MaxY.X, sFormat) & "," & Format(pPoint_MaxY.Y, sFormat)
            If Not lPntCoords.Contains(sPntCoord) Then
                lPoints.Add(pPoint_MaxY)
                lPntCoords.Add(sPntCoord)
            End If

            ' Starting at MinValue lets the first pair always win. With fewer than two distinct
            ' points no pair is built and Nothing is returned.
            Dim dMaxDistn As Double = Double.MinValue

            For i = 0 To lPoints.Count - 2
                pPnt1 = lPoints.Item(i)
                For j = i + 1 To lPoints.Count - 1
                    pPnt2 = lPoints.Item(j)
                    pPointPair = New ApFPatch.ApPointsPair
                    pPointPair.PointFrom = pPnt1
                    pPointPair.PointTo = pPnt2
                    ' A strict test keeps the earlier pair when distances tie.
                    If dMaxDistn < pPointPair.Distance Then
                        pMaxPointPair = pPointPair
                        dMaxDistn = pMaxPointPair.Distance
                    End If
                    lPointsPair.Add(pPointPair)
                Next
            Next
        Catch ex As Exception

        End Try

        Return pMaxPointPair
    End Function

    ''' <summary>
    ''' Only "Foot_US" is renamed. Every other value, Nothing included, comes back unchanged,
    ''' because the initial "Feet" is overwritten on both branches.
    ''' </summary>
    Public Shared Function GetUnitName(ByVal sUnit As String) As String
        Dim sTmpUnit As String = "Feet"
        If sUnit = "Foot_US" Then
            sTmpUnit = "Feet"
        Else
            sTmpUnit = sUnit
        End If
        Return sTmpUnit
    End Function

    ''' <summary>
    ''' Returns -1 with sMsg set when there is no projected coordinate system, no linear unit, or an
    ''' exception. pLinearUnit is set only once a projected system is found.
    ''' </summary>
    Public Shared Function GetMetersPerLinearUnit(ByVal pGeoData As ESRI.ArcGIS.Geodatabase.IGeoDataset, _
                                      ByRef pLinearUnit As ESRI.ArcGIS.Geometry.ILinearUnit, _
                                      ByRef sMsg As String) As Double
        Dim pSpatialRef As ESRI.ArcGIS.Geometry.ISpatialReference
        Dim pPrjCoord As ESRI.ArcGIS.Geometry.IProjectedCoordinateSystem
        Dim dMetersPerUnit As Double

        Try
            pSpatialRef = pGeoData.SpatialReference
            ' The non-short-circuit Or is harmless here, because TypeOf on Nothing is False. A
            ' geographic reference fails this test and is rejected.
            If pSpatialRef Is Nothing Or (Not TypeOf pSpatialRef Is ESRI.ArcGIS.Geometry.IProjectedCoordinateSystem) Then
                sMsg = System.String.Format("Please specify the spatial reference for the dataset!")
                Return -1
            End If

            pPrjCoord = pSpatialRef
            pLinearUnit = pPrjCoord.CoordinateUnit

            If pLinearUnit Is Nothing Then
                sMsg = String.Format("Spatial reference does not have linear unit.")
                Return -1
            End If

            dMetersPerUnit = pLinearUnit.MetersPerUnit
            Return dMetersPerUnit
        Catch ex As Exception
            ' The message and the stack trace are joined with a comma.
            sMsg = ex.Message & "," & ex.StackTrace
            Return -1
        End Try

    End Function


    ''' <summary>
    ''' Trims each matching feature to the polygon and returns False on any error. With
    ''' bDeleteNotIntersected set, features whose intersection is Nothing or empty are deleted.
    ''' </summary>
    Public Shared Function ClipFCByPolygon(ByVal pFC As ESRI.ArcGIS.Geodatabase.IFeatureClass, _
                                    ByVal pClipPoly As ESRI.ArcGIS.Geometry.IPolygon, _
                                    Optional ByVal pQF As ESRI.ArcGIS.Geodatabase.IQueryFilter = Nothing, _
                                    Optional ByVal bDeleteNotIntersected As Boolean = True) As Boolean
        Dim bSuccess As Boolean = False
        Dim pGPUtil As ESRI.ArcGIS.Geoprocessing.IGPUtilities2
        Dim pFCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim pFeature As ESRI.ArcGIS.Geodatabase.IFeature
        Dim pTopoOperator As ESRI.ArcGIS.Geometry.ITopologicalOperator
        Dim pPolyNeedCut As ESRI.ArcGIS.Geometry.IPolygon
        Dim pCutPoly As ESRI.ArcGIS.Geometry.IPolygon
        Dim sOIDs As String = ""

        Try
            pGPUtil = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass()
            ' Store and DeleteSearchedRows below must run inside this session. It is closed in the
            ' Finally block on both success and failure.
            pGPUtil.SetupEditSession(pFC)

            pTopoOperator = pClipPoly
            ' A zero-width buffer yields a new polygon, which serves as the operator for every
            ' intersection and leaves pClipPoly itself unmodified.
            pTopoOperator = pTopoOperator.Buffer(0)

            ' The non-recycling cursor returns a separate feature object each time, so each one
            ' can be edited and stored while the search continues.
            pFCursor = pFC.Search(pQF, False)

            pFeature = pFCursor.NextFeature

            Do Until pFeature Is Nothing
                ' ShapeCopy lets the intersection work on a copy, so the stored shape changes only
                ' through the explicit Store.
                pPolyNeedCut = pFeature.ShapeCopy
                pCutPoly = pTopoOperator.Intersect(pPolyNeedCut, ESRI.ArcGIS.Geometry.esriGeometryDimension.esriGeometry2Dimension)

                If Not pCutPoly Is Nothing AndAlso Not pCutPoly.IsEmpty Then
                    pFeature.Shape = pCutPoly
                    pFeature.Store()
                Else
                    ' OIDs are collected into a comma list, for example "3,7,12", and deleted only
                    ' after the cursor is exhausted. They are gathered even when deletion is off.
                    If sOIDs = "" Then
                        sOIDs = pFeature.OID
                    Else
                        sOIDs = sOIDs & "," & pFeature.OID
                    End If
                End If

                pFeature = pFCursor.NextFeature
            Loop

            If bDeleteNotIntersected Then
                If Not sOIDs = "" Then
                    Dim pTmpQF As New ESRI.ArcGIS.Geodatabase.QueryFilterClass()
                    pTmpQF.WhereClause = pFC.OIDFieldName & " in (" & sOIDs & ")"
                    ' pQF is passed ByVal, so reassigning it here leaves the caller's filter
                    ' untouched.
                    pQF = pTmpQF
                    CType(pFC, ESRI.ArcGIS.Geodatabase.ITable).DeleteSearchedRows(pQF)
                End If
            End If

            bSuccess = True

        Catch ex As Exception
            bSuccess = False
        Finally
            ' The cursor is released before the edit session is closed.
            If Not pFCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If
            If Not pGPUtil Is Nothing Then
                ' Not bSuccess is passed, so a run that failed closes the session differently from
                ' a successful one.
                pGPUtil.CleanupEditSession(Not bSuccess)
            End If
        End Try
        Return bSuccess
    End Function

End Class
