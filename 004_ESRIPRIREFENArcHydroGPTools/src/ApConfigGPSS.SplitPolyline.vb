Imports System.Runtime.InteropServices
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports System.Math
Imports System.reflection
Imports System.IO
Imports ESRI.ArcGIS.Geoprocessor
Imports ESRI.ArcGIS.esriSystem.UID
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI


Partial Public Class ApConfigGPSS
    Inherits ApConfigGP


    ''' <summary>
    ''' Function: splits a polyline into two pieces.<br></br>
    ''' Create date: 10-16-2019
    ''' </summary>
    ''' <param name="pPolyLine">input: polyline to be splitted.</param>
    ''' <param name="pPoint">input: the split point.</param>
    ''' <param name="pLine2">input/output: the second piece. If pLine2 is nothing then SplitPolyline function creates one</param>
    ''' <returns>PolyLine: the first piece of the polyline</returns>
    ''' <remarks></remarks>
    Public Shared Function SplitPolyline(ByVal pPolyLine As IPolyline, ByVal pPoint As IPoint, ByRef pLine2 As IPolyline) As IPolyline
        Dim pSplitpoint As IPoint
        pSplitpoint = New PointClass
        Dim pLine1 As IPolyline
        pLine1 = New PolylineClass
        Dim dSplitDistance As Double
        Dim dFromCurve As Double
        Dim bRightSide As Boolean
        ' The True argument makes distances ratios of the total length, so a point 25 m along a
        ' 100 m line gives 0.25.
        pPolyLine.QueryPointAndDistance( _
        esriSegmentExtension.esriNoExtension, _
        pPoint, True, pSplitpoint, dSplitDistance, dFromCurve, bRightSide)
        ' The caller's point is replaced by its snapped position, so the break vertex lies exactly
        ' on the polyline.
        pPoint = pSplitpoint
        Dim dSDistance As Double
        Dim pCurSegment As IPointCollection
        pCurSegment = pPolyLine
        'Create a new line for the second piece if one is not specified 
        If pLine2 Is Nothing Then
            ' A caller-supplied line keeps its existing points, and the new points are appended
            ' after them.
            pLine2 = New PolylineClass
        End If
        'Reference the new linestring to the IPointCollection interface 
        Dim pLine2_pointCollection As IPointCollection
        pLine2_pointCollection = pLine2
        Dim pLine1_pointCollection As IPointCollection
        pLine1_pointCollection = pLine1
        'Set some working variables 
        Dim iNumberOfPoints As Integer = pCurSegment.PointCount
        Dim i As Integer
        Dim bSplit As Boolean = False
        Dim pTestPoint As IPoint
        Dim pQueryPoint As IPoint = New PointClass


        'Loop Through Points And Add Them To The Current Linestring Until Split Is Found
        For i = 0 To iNumberOfPoints - 1
            ' A failure on one vertex is logged and that vertex is skipped; the loop goes on with
            ' the rest.
            Try
                pTestPoint = pCurSegment.Point(i)
                If bSplit = False Then
                    'Check the distance to see if the anchor is at vertex i or greater than i 
                    pPolyLine.QueryPointAndDistance( _
                    esriSegmentExtension.esriNoExtension, _
                    pTestPoint, True, pQueryPoint, dSDistance, dFromCurve, bRightSide)

                    ' A vertex at or before the split ratio stays in the first piece. If the point
                    ' sits at or past the last vertex, every vertex goes to the first piece and
                    ' the second piece gets no points.
                    If dSDistance <= dSplitDistance Then
                        'Route The Point Into The Current Linestring 
                        Call pLine1_pointCollection.AddPoint(pTestPoint)
                    Else
                        'BREAK LINE Add the pPoint to both the lines, and then start putting the points in the second linestring 
                        Call pLine1_pointCollection.AddPoint(pPoint)
                        ' Both pieces receive the split point, so the end of the first meets the
                        ' start of the second.
                        Call pLine2_pointCollection.AddPoint(pPoint)
                        Call pLine2_pointCollection.AddPoint(pTestPoint)
                        'Indicate we've located the split point 
                        bSplit = True
                    End If
                Else
                    'Add Remaining Points To Second Line 
                    Call pLine2_pointCollection.AddPoint(pTestPoint)
                End If
            Catch ex As Exception
                ApConfig.Write2Log("SplitPolyline: " & ex.ToString)
            End Try
        Next i
        Return pLine1
    End Function


    Public Shared Function GetParentPath(ByVal path As String) As String
        Dim parentPath As String
        Try
            Dim di As DirectoryInfo = Directory.GetParent(path)
            If di IsNot Nothing Then parentPath = di.FullName Else parentPath = ""
        Catch e As ArgumentNullException
            parentPath = ""
        Catch iae As ArgumentException
            parentPath = ""
        End Try
        Return parentPath
    End Function

    ''' <summary>
    ''' Create date: 10-18-2019
    ''' Function to check if a polygon disjoints with a polyline.
    ''' Possible cause of failures: poorly defined polygon, for example <br></br>
    ''' 1. no fill inside of the polygon.<br></br>
    ''' 2. no Z values for as the star point of an outer ring.<br></br>
    ''' solutions: project polygon or simplify the polygon may work
    ''' </summary>
    ''' <param name="pPolygon"></param>
    ''' <param name="pPolyline"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CheckDisadjoint(ByVal pPolygon As IPolygon, ByVal pPolyline As IPolyline) As Boolean
        CheckDisadjoint = False

        Try
            Dim pTopo As ITopologicalOperator4
            pTopo = pPolygon
            ' This simplifies the caller's polygon in place, not a copy.
            pTopo.IsKnownSimple = False
            pTopo.Simplify()

            CheckDisadjoint = CType(pPolygon, IRelationalOperator2).Disjoint(pPolyline)
        Catch ex As Exception
            Try
                ' The fallback projects a clone into the polyline's spatial reference, so the
                ' caller's polygon keeps its own.
                Dim pPolygonP As IPolygon = CType(pPolygon, IClone).Clone
                pPolygonP.Project(pPolyline.SpatialReference)

                CheckDisadjoint = CType(pPolygonP, IRelationalOperator).Disjoint(pPolyline)

            Catch ex1 As Exception
                Try
                    ' As a last resort, no point intersections between the polygon and the line is
                    ' treated as disjoint.
                    Dim pIntersection As IGeometry = CType(pPolygon, ITopologicalOperator).Intersect(pPolyline, esriGeometryDimension.esriGeometry0Dimension)
                    If (pIntersection Is Nothing OrElse pIntersection.IsEmpty) Then
                        CheckDisadjoint = True
                    Else
                        CheckDisadjoint = False
                    End If

                Catch exTop As Exception
                    ' If every test fails, the result is "not disjoint".
                    CheckDisadjoint = False
                End Try
            End Try
        End Try

    End Function

    ''' <summary>
    ''' Function xlinethinning, thinning 3D crossing lines.<br></br>
    ''' </summary>
    ''' <param name="cApLayers">input: ApLayers</param>
    ''' <param name="thinningType">tolerance method type.</param>
    ''' <param name="dValue">tolerance value, could be precision depend on the Spatial Reference of input line features.</param>
    ''' <returns>the selected number of feature actually is split.</returns>
    ''' <remarks></remarks>
    Public Shared Function XLineThinning(ByVal cApLayers As ApFramework.ApLayers, ByVal thinningType As ApConfig.LineThinningType, ByVal dValue As Double, ByRef trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByRef messages As IGPMessages, ByRef exMessage As String, Optional ByVal DebugLevel As Integer = 0, Optional ByVal nChkPoints As Integer = 4, Optional ByVal HPeaksChecking As Integer = 1) As Integer
        XLineThinning = 0
        Try
            ' A tag missing from cApLayers raises here and is reported by the handler below.
            Dim pXLineLayer As ESRI.ArcGIS.Carto.IFeatureLayer = cApLayers.GetApLayerByTagName(ApConfigGPSS.LN_XLine3D).pLayer
            Dim pXLineTable As ESRI.ArcGIS.Geodatabase.ITable = cApLayers.GetApLayerByTagName(ApConfigGPSS.LN_XLineTBL).pTable
            Dim pXLineSimplified As IFeatureLayer = cApLayers.GetApLayerByTagName(ApConfigGPSS.LN_XLine3DSimplified).pLayer

            ' This calls the overload that works on the resolved layers and table.
            XLineThinning = XLineThinning(pXLineLayer, pXLineTable, pXLineSimplified, thinningType, dValue, trackcancel, messages, exMessage, DebugLevel, nChkPoints, HPeaksChecking)

        Catch ex As Exception
            ' The error goes out as tool message -417; the return value stays 0 and exMessage is
            ' not set here.
            messages.AddError(-417, ex.ToString())
        End Try

    End Function

End Class
