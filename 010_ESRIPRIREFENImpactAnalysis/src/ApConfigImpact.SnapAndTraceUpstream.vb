' Helpers for the impact analysis that place an input point on the hydrography and collect what
' lies upstream of it. SnapToGrid turns the cells of a grid near the point into temporary point
' features and moves the point to the closest one. TraceUpstream finds the nearest network
' junction or edge, uses it as the solver origin and returns the element enumerations and their
' total count. GetNetFeatures maps such enumerations back to features of one class.
' CheckExcludeZone, polygonCleanUpWithThreshold and ComputeLatLonFromPoint handle exclusion zones,
' small polygon parts and NAD83/NAD27 coordinates, with logging gated by bits 1 and 2 of
' ApConfigBasic.WebDebug.
Option Strict Off
Option Explicit On

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApFramework.ApConfigWork
Imports ESRI.PRIREFEN.ApFramework.ApConfigBasic
Imports ESRI.PRIREFEN.ApFramework.RefValueUtilities
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApUniqueIDMgr.ApUniqueIdUtils
Imports ESRI.PRIREFEN.ApHydro.ApConfig
Imports ESRI.PRIREFEN.ApHydro.GeometryHelper
Imports ESRI.PRIREFEN.AHMapExporter
Imports ESRI.PRIREFEN.WshpTools
Imports ESRI.PRIREFEN.WshpTools.DBFTools
Imports ESRI.PRIREFEN.WshpTools.ESRIFunctions
Imports ESRI.PRIREFEN.WshpTools.FeatureLayers

Imports Microsoft.Office.Interop
Imports System.Math
Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.NetworkAnalysis
Imports ESRI.ArcGIS.Output
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.ArcMapUI


Partial Public Class ApConfigImpact
    Inherits ApHydro.ApConfig

    ''' <summary>
    ''' Enumerate net features /junctions/edges in a tree
    ''' </summary>
    Public Shared Function GetNetFeatures(ByVal pGeoNet As IGeometricNetwork, ByVal pEnumNetEID As IEnumNetEID, ByVal pFeatureClass As IFeatureClass, ByVal bIsJunction As Boolean) As System.Collections.Hashtable
        ' Walks the enumeration and resolves each element ID to its owning class and feature ID,
        ' keeping only elements that belong to pFeatureClass, keyed by feature ID.
        Dim pNet As INetwork
        Dim pElements As INetElements
        Dim icount As Long
        Dim iUserClassID As Long, iUserID As Long, iUserSubID As Long
        Dim lEID As Long
        Dim iFeatureClassID As Integer
        Dim pNetFeature As INetworkFeature
        Dim hs As System.Collections.Hashtable

        Try
            hs = New System.Collections.Hashtable
            pNet = pGeoNet.Network
            pElements = pNet
            icount = 0
            ' The enumerator is not reset, so reading starts at its current position. An element
            ' ID of 0 ends the loop.
            lEID = pEnumNetEID.Next
            iFeatureClassID = pFeatureClass.FeatureClassID

            Do While lEID <> 0
                icount = icount + 1
                ' The caller's flag must match what the enumeration holds, because QueryIDs is
                ' asked for junction or edge IDs according to bIsJunction.
                If bIsJunction Then
                    pElements.QueryIDs(lEID, esriElementType.esriETJunction, iUserClassID, iUserID, iUserSubID)
                Else
                    pElements.QueryIDs(lEID, esriElementType.esriETEdge, iUserClassID, iUserID, iUserSubID)
                End If

                ' Elements from other classes in the same network are skipped. For example, an
                ' edge enumeration over two edge classes yields only the features of the class
                ' passed in.
                If iUserClassID = iFeatureClassID Then
                    pNetFeature = pFeatureClass.GetFeature(iUserID)
                    ApConfigBasic.HashtableAddValue(hs, iUserID, pNetFeature, False)
                End If
                lEID = pEnumNetEID.Next
            Loop

        Catch ex As Exception
            ' On error the log gets the exception, and the method still returns the table with
            ' whatever features were added before the failure.
            ApHydro.ApConfig.Write2Log("GetNetFeatures:" & ex.ToString, True, -1, True, "", Nothing)
        Finally
            ApHydro.ApConfig.Write2Log("EndD of GetNetFeatures", True, -1, True, "", Nothing)

        End Try

        Return hs

    End Function

    ''' <summary>
    ''' Returns the closest converted grid point within dSnapDistance of pInputPoint, or pInputPoint
    ''' itself. iOnRiver is set to 1 when a grid point was found and 0 when the input point is
    ''' returned.
    ''' </summary>
    Public Shared Function SnapToGrid(ByVal pProgmgr As ApProgworkMgr, ByVal pInputPoint As IPoint, ByVal pGridGeo As IGeoDataset, ByVal dSnapDistance As Double, ByVal pWorkspace As IWorkspace, ByRef iOnRiver As Integer) As IPoint
        Dim pOutputDSName As String
        Dim ptimer As Long
        Dim pStrPoint As IPoint
        Dim pStrPointFC As IFeatureClass
        Dim pRas2PointOp As IConversionOp
        Dim pCursor As IFeatureCursor
        Dim pStrFeature As IFeature
        Dim pEnvMgr As IRasterAnalysisEnvironment
        Dim pPointGeo As IGeoDataset
        Dim pDataset As IDataset
        Dim pSpFilter As ISpatialFilter
        Dim pTopoOpt As ITopologicalOperator
        Dim pPolygon As IGeometry
        Dim pProximityOp As IProximityOperator
        Dim dDistTohydrosegment As Double
        Dim dDistannulus As Double
        Dim pTestStrPoint As IPoint
        Dim pFWS As IFeatureWorkspace

        Try
            ptimer = DateTime.Now.Ticks()
            pRas2PointOp = New RasterConversionOp
            pEnvMgr = CType(pRas2PointOp, IRasterAnalysisEnvironment)

            '12/16/2012 fixed the snap problem.  Sub return input point. 
            pPolygon = CType(pInputPoint, ITopologicalOperator).Buffer(2 * dSnapDistance)
            ' The analysis extent is the envelope of a buffer of twice the snap distance, so the
            ' conversion below only produces points for cells around the input point.
            apProgMgr.pUtils.SetAnalysisEnvironment(pGridGeo, pPolygon.Envelope)
            pEnvMgr.SetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, pPolygon.Envelope, pGridGeo)
            ' Made the default so the RasterConversionOp created next picks up this extent.
            ' Finally restores the previous default, so other raster operations keep their own
            ' environment.
            pEnvMgr.SetAsNewDefaultEnvironment()

            'Raster to point data
            pRas2PointOp = New RasterConversionOp
            ' A tick-based name keeps repeated calls from colliding.
            pOutputDSName = "StrPt" & Date.Now.Ticks()
            pFWS = pWorkspace
            pPointGeo = pProgmgr.pUtils.GetDatasetByName(0, pWorkspace.PathName, "*", pOutputDSName, esriDatasetType.esriDTFeatureClass, pFWS)
            ' If a dataset with that name already exists, it is deleted, its files are removed if
            ' the delete fails, or a unique name is taken when deletion is not allowed.
            If (pPointGeo Is Nothing) = False Then
                pDataset = pPointGeo
                If pDataset.CanDelete = True Then
                    Try
                        pDataset.Delete()
                    Catch ex As Exception
                        apProgMgr.pUtils.Try2RemoveTempFiles(pWorkspace.PathName, pOutputDSName)
                    End Try
                Else
                    pOutputDSName = pProgmgr.pUtils.GetUniqueFeatureClassName(pFWS, pOutputDSName)
                End If
            End If

            Try
                ' Each cell inside the restricted extent becomes a point feature in pWorkspace.
                ' This feature class is temporary and is deleted in Finally.
                pPointGeo = pRas2PointOp.RasterDataToPointFeatureData(pGridGeo, pWorkspace, pOutputDSName)

                Dim pClosePoint As IPoint
                pClosePoint = New ESRI.ArcGIS.Geometry.Point
                dDistannulus = dSnapDistance
                pProximityOp = pInputPoint
                pStrPointFC = pPointGeo
                pTopoOpt = pInputPoint
                pSpFilter = New SpatialFilter
                ' The search uses the plain snap distance, half the conversion buffer, so only
                ' points in that circle are candidates.
                pPolygon = pTopoOpt.Buffer(dSnapDistance)
                pSpFilter.Geometry = pPolygon
                pSpFilter.GeometryField = pStrPointFC.ShapeFieldName
                'This points do not necessarily have values; therefore, do not use Spatial Relationship
                'to attach table, because it only attach those when the point contains values.
                pSpFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                pCursor = pStrPointFC.Search(pSpFilter, False)
                pPointGeo = Nothing

                pStrFeature = pCursor.NextFeature
                pTestStrPoint = New ESRI.ArcGIS.Geometry.Point
                Do Until (pStrFeature Is Nothing)
                    If pStrFeature.Shape.IsEmpty = False Then
                        pClosePoint = pStrFeature.Shape
                        'Needs to project in 26915 to testing accurate distance; otherwise it will pick up the wrong point.
                        pTestStrPoint.X = pClosePoint.X
                        pTestStrPoint.Y = pClosePoint.Y
                        dDistTohydrosegment = pProximityOp.ReturnDistance(pTestStrPoint)
                        ' dDistannulus starts at the snap distance and shrinks to the best
                        ' distance found so far. The test is strict, so a point exactly at the
                        ' snap distance is never taken. With a snap distance of 100 and candidates
                        ' at 70 and 40, the point at 40 wins.
                        If dDistTohydrosegment < dDistannulus Then
                            dDistannulus = dDistTohydrosegment
                            pStrPoint = pStrFeature.Shape
                        End If
                    End If
                    pStrFeature = pCursor.NextFeature
                Loop
            Catch ex As Exception
                ApHydro.ApConfig.Write2Log("SnapToGrid " & ex.ToString, True, -1, True, "", Nothing)
            End Try

            'use input point
            If pStrPoint Is Nothing Then
                pStrPoint = pInputPoint
                iOnRiver = 0
            Else
                iOnRiver = 1
            End If

            Return pStrPoint

        Catch ex As Exception
            ApHydro.ApConfig.Write2Log("SnapToGrid " & ex.ToString, True, -1, True, "", Nothing)
            ' An error here happens before the search, so the returned point can be Nothing and
            ' iOnRiver is left as the caller passed it.
            Return pStrPoint
        Finally
            If Not pPolygon Is Nothing Then
                Marshal.ReleaseComObject(pPolygon)
                pPolygon = Nothing
            End If
            If Not pStrFeature Is Nothing Then
                Marshal.ReleaseComObject(pStrFeature)
                pStrFeature = Nothing
            End If
            If Not pCursor Is Nothing Then
                Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
            ' The temporary point feature class is removed here whether the search succeeded or
            ' not, and any leftover files are cleaned up next.
            If Not pStrPointFC Is Nothing Then
                pDataset = pStrPointFC
                If pDataset.CanDelete Then
                    pDataset.Delete()
                End If
            End If
            If Not pWorkspace Is Nothing Then
                apProgMgr.pUtils.Try2RemoveTempFiles(pWorkspace.PathName, pOutputDSName)
            End If
            If (ApConfigBasic.WebDebug And 1) = 1 Then
                ApHydro.ApConfig.Write2Log("SnapToGrid: ", False, ptimer, True, "", Nothing)
            End If
            ' This pairs with SetAsNewDefaultEnvironment above. It runs even when the method
            ' failed part way.
            If Not pEnvMgr Is Nothing Then
                pEnvMgr.RestoreToPreviousDefaultEnvironment()

            End If
        End Try

    End Function
    ''' <summary>
    ''' Sets one flag on the network element nearest pPoint and runs FindFlowElements with the given
    ''' method and element types, filling pJunctionEIDs and pEdgeEIDs. The return value is their
    ''' combined count, 0 when no element is within dSnapDist, and -1 on error.
    ''' </summary>
    Public Shared Function TraceUpstream(ByVal pGeoNet As IGeometricNetwork, ByVal pPoint As IPoint, _
                                            ByVal pMap As IMap, ByVal FlowMethod As esriFlowMethod, _
                                            ByVal FlowElements As esriFlowElements, ByVal dSnapDist As Double, _
                                            ByRef pJunctionEIDs As IEnumNetEID, ByRef pEdgeEIDs As IEnumNetEID, _
                                            Optional ByVal CheckJunction As Boolean = True) As Long
        Dim pNetwork As INetwork
        Dim pTraceFlowSolver As ITraceFlowSolver
        Dim pEdgeFlags(0 To 1) As IEdgeFlag
        Dim pJunctionFlags(0 To 1) As IJunctionFlag
        Dim pFlag As INetFlag
        Dim pNetElements As INetElements
        Dim lEID As Integer = 0
        Dim iUserClassID As Long
        Dim iUserID As Long
        Dim iUserSubID As Long
        Dim iCount As Integer
        Dim pPointEID As IPointToEID
        Dim pSearchPoint As IPoint
        Dim dDistance As Double
        Dim pSearchPolygon As IGeometry
        Dim pGeoData As IGeoDataset
        Dim ptimer As Long

        Try
            ptimer = DateTime.Now.Ticks

            pNetwork = pGeoNet.Network
            pTraceFlowSolver = New TraceFlowSolver
            CType(pTraceFlowSolver, INetSolver).SourceNetwork = pNetwork
            pNetElements = pNetwork
            pPointEID = New PointToEID
            pPointEID.GeometricNetwork = pGeoNet
            pPointEID.SourceMap = pMap
            pPointEID.SnapTolerance = dSnapDist

            If (ApConfigBasic.WebDebug And 2) = 2 Then
                ApHydro.ApConfig.Write2Log("Trace upstream: snap distance = " & dSnapDist, False, -1, True, "", Nothing)
            End If

            ' Only X and Y are copied, so the search point carries no spatial reference or other
            ' properties of pPoint.
            pSearchPoint = New ESRI.ArcGIS.Geometry.Point
            pSearchPoint.X = pPoint.X
            pSearchPoint.Y = pPoint.Y
            ApHydro.ApConfig.Write2Log("psearchpoint " & pSearchPoint.X & " " & pSearchPoint.Y, False, -1, True, "", Nothing)

            'Get junction EID first
            Dim pJunctionPoint As IPoint = New ESRI.ArcGIS.Geometry.Point
            ' A junction is preferred as the origin. When CheckJunction is False, lEID stays 0 and
            ' the edge search below always runs.
            If CheckJunction Then
                pPointEID.GetNearestJunction(pSearchPoint, lEID, pJunctionPoint)

                If (ApConfigBasic.WebDebug And 2) = 2 Then
                    ApHydro.ApConfig.Write2Log("Trace upstream: junction lEID = " & lEID, False, -1, True, "", Nothing)
                End If

                ' The flag is built from the class, feature and sub IDs of the element rather than
                ' the element ID itself.
                If lEID > 0 Then
                    pNetElements.QueryIDs(lEID, esriElementType.esriETJunction, iUserClassID, iUserID, iUserSubID)
                    pFlag = New JunctionFlag
                    pFlag.UserClassID = iUserClassID
                    pFlag.UserID = iUserID
                    pFlag.UserSubID = iUserSubID
                    pFlag.Label = "Junction"
                    pJunctionFlags(0) = pFlag
                    pTraceFlowSolver.PutJunctionOrigins(1, pJunctionFlags(0))
                End If
            End If

            ' Also reached when the junction search found nothing, so an edge origin is used only
            ' as a fallback.
            If lEID <= 0 Then
                pPointEID.GetNearestEdge(pSearchPoint, lEID, pSearchPolygon, dDistance)

                If (ApConfigBasic.WebDebug And 2) = 2 Then
                    ApHydro.ApConfig.Write2Log("Trace upstream: edge lEID = " & lEID, False, -1, True, "", Nothing)
                End If

                If lEID > 0 Then
                    pNetElements.QueryIDs(lEID, esriElementType.esriETEdge, iUserClassID, iUserID, iUserSubID)
                    pFlag = New EdgeFlag
                    pFlag.UserClassID = iUserClassID
                    pFlag.UserID = iUserID
                    pFlag.UserSubID = iUserSubID
                    pFlag.Label = "Edge"
                    pEdgeFlags(0) = pFlag
                    pTraceFlowSolver.PutEdgeOrigins(1, pEdgeFlags(0))
                    ApHydro.ApConfig.Write2Log("trace upstream first try leid " & lEID, False, -1, True, "", Nothing)
                Else
                    ApHydro.ApConfig.Write2Log("TraceUpstream:No nearby network element is found.", False, -1, True, "", Nothing)
                End If
            End If

            ' The solver only runs when one origin was set. The output enumerations are untouched
            ' otherwise.
            If lEID > 0 Then
                pTraceFlowSolver.FindFlowElements(FlowMethod, FlowElements, pJunctionEIDs, pEdgeEIDs)
                If pJunctionEIDs Is Nothing = False Then
                    ' The count adds junctions and edges. For example, 12 junctions and 11 edges
                    ' return 23.
                    iCount = pJunctionEIDs.Count
                End If
                If pEdgeEIDs Is Nothing = False Then
                    iCount += pEdgeEIDs.Count
                End If

            Else
                pGeoData = pGeoNet
                pSearchPoint = GeometryHelper.projectGeo(pPoint, pGeoData.SpatialReference, "", "")
            End If

            Return iCount

        Catch ex As Exception
            ApHydro.ApConfig.Write2Log("TraceUpstream: " & ex.ToString, False, -1, True, "", Nothing)
            Return -1

        Finally
            If (ApConfigBasic.WebDebug And 1) = 1 Then
                ApHydro.ApConfig.Write2Log("TraceUpstream: ", False, ptimer, True, "", Nothing)
            End If
        End Try

    End Function

    ''' <summary>
    ''' Collects every exclusion polygon that intersects pPoint and returns their reason values
    ''' joined by ";". bDelineate is False when any of them has code 1, and iExcludeCode receives
    ''' the code of the last matching polygon that had one.
    ''' </summary>
    Public Shared Function CheckExcludeZone(ByVal pPoint As IPoint, ByVal pExcludePolyFC As IFeatureClass, ByVal ExcludeReasonFieldIndex As Integer, _
                                            ByVal ExcludeCodeFieldIndex As Integer, ByRef bDelineate As Boolean, ByRef iExcludeCode As Integer) As String
        '4.0 check whether pnt is located inside of excluded zone and whether the zone requires delineation
        Dim pFeature As IFeature
        Dim pCursor As IFeatureCursor
        Dim pExcludeZoneName As String
        Dim pSFilter As ISpatialFilter
        Dim pZoneName As String
        Dim ptimer As Long
        Dim pZoneCode As String

        Try
            ptimer = DateTime.Now.Ticks()
            pZoneCode = ""
            pExcludeZoneName = ""

            pZoneName = ""
            ' Delineation is allowed by default and only turned off by a matching polygon with
            ' code 1.
            bDelineate = True

            pSFilter = New SpatialFilter
            pSFilter.Geometry = pPoint
            pSFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
            pSFilter.GeometryField = pExcludePolyFC.ShapeFieldName

            pCursor = pExcludePolyFC.Search(pSFilter, False)
            pFeature = pCursor.NextFeature

            Do Until pFeature Is Nothing
                ' The first non-null reason starts the list and later reasons are appended. For
                ' reasons "A" and "B" the result is "A;B".
                If pZoneName <> "" Then
                    pZoneName &= ";" & pFeature.Value(ExcludeReasonFieldIndex)
                Else
                    If Not IsDBNull(pFeature.Value(ExcludeReasonFieldIndex)) Then pZoneName = pFeature.Value(ExcludeReasonFieldIndex)
                End If

                ' Each non-null code overwrites the previous one, so with several zones the cursor
                ' order decides which code is reported.
                If (IsDBNull(pFeature.Value(ExcludeCodeFieldIndex))) = False Then
                    pZoneCode = pFeature.Value(ExcludeCodeFieldIndex)
                End If

                'Check whether to delineate the point
                If Not IsDBNull(pFeature.Value(ExcludeCodeFieldIndex)) AndAlso pFeature.Value(ExcludeCodeFieldIndex) = 1 Then
                    bDelineate = False
                End If

                pFeature = pCursor.NextFeature

            Loop
            pExcludeZoneName = pZoneName

            ' iExcludeCode is only assigned for a numeric code. With no matching zone it keeps the
            ' caller's value.
            If IsNumeric(pZoneCode) Then
                iExcludeCode = CType(pZoneCode, Integer)
            End If

            Return pExcludeZoneName
        Catch ex As Exception
            ' On error the caller gets an empty name and code 0. bDelineate keeps whatever the
            ' loop had set.
            pExcludeZoneName = ""
            iExcludeCode = 0

        Finally
            If Not pFeature Is Nothing Then
                Marshal.ReleaseComObject(pFeature)
                pFeature = Nothing
            End If
            If Not pCursor Is Nothing Then
                Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
            If (ApConfigBasic.WebDebug And 1) = 1 Then
                ApHydro.ApConfig.Write2Log("CheckExcludeZone: ", False, ptimer, True, "", Nothing)
            End If
        End Try

        Return pExcludeZoneName
    End Function
    ''' <summary>
    ''' Works in place on the parts of pGeom and returns the same geometry object.
    ''' </summary>
    Public Shared Function polygonCleanUpWithThreshold(ByVal pGeom As IGeometry, Optional ByVal dthresholdArea As Double = 0.0) As IGeometry
        'remove small island as well as remove small polygon attached to the major polygons, if dthresholdArea is not zero,
        'for example, 1 sq.mile, the function will eliminate small polygon with the area less than 1 sq.mile. 
        '5/25/2011, for watershed polygon, since tracing upstream follow narrow channel, 
        'sometimes, the watershed has noise bubbles attached from upstream;
        'this function should help to remove this kind of geometric noise.

        Dim pPolygon As IPolygon
        Dim pGeoColl As IGeometryCollection
        Dim icount As Integer
        Dim icountOfSmallPolygon As Long

        Try
            icountOfSmallPolygon = 0
            pPolygon = CType(pGeom, IPolygon)
            pGeoColl = CType(pPolygon, IGeometryCollection)

            ' A single-part polygon is returned unchanged.
            If pGeoColl.GeometryCount > 1 Then
                For icount = pGeoColl.GeometryCount - 1 To 0 Step -1
                    ' This count uses the signed area of each ring, while the removal below
                    ' compares the absolute area.
                    If CType(pGeoColl.Geometry(icount), IArea).Area < dthresholdArea Then
                        icountOfSmallPolygon += 1
                    End If
                Next
                ' Parts are removed only when at least one part is not counted as small, so a
                ' polygon made entirely of small parts is kept whole. With a threshold of 1 and
                ' parts of 5, 0.3 and 0.2, the last two go. With parts of 0.3 and 0.2, nothing is
                ' removed.
                If icountOfSmallPolygon < pGeoColl.GeometryCount Then
                    ' Iterating from the last index keeps the indices of parts not yet visited
                    ' valid after each removal.
                    For icount = pGeoColl.GeometryCount - 1 To 0 Step -1
                        ' With the default threshold of 0, no absolute area is below it, so
                        ' nothing is removed.
                        If Abs(CType(pGeoColl.Geometry(icount), IArea).Area) < dthresholdArea Then
                            pGeoColl.RemoveGeometries(icount, 1)
                        End If
                    Next
                End If
            End If

        Catch ex As Exception
            ' On error the input geometry is returned, possibly with some parts already removed.
            pPolygon = pGeom
            Write2Log("Error in cleanup: " & ex.Message, False, -1, True, "", Nothing)

        End Try

        Return pPolygon

    End Function

    ''' <summary>
    ''' Adds the point's coordinates in NAD83 and NAD27 geographic systems to htparams and returns
    ''' the same table.
    ''' </summary>
    Public Shared Function ComputeLatLonFromPoint(ByVal pMap As IMap, ByVal pPoint As IPoint, ByVal pPointFC As IFeatureClass, ByRef htparams As Hashtable) As Hashtable
        Dim pGCSShpSpatialRef As ISpatialReference2

        Dim pPointSpatialRef As ISpatialReference2 '4.0 Change to NAD83
        Dim pPointNAD27 As IPoint
        Dim pGCSShpSpatialRef1 As ISpatialReference2
        'Change to nad27
        Dim pSpatialRefFact2 As ISpatialReferenceFactory2
        Try

            'For CXL data, PRI = NAD27, NRI = NAD83, Lat/lon USE NAD27 system

            pPointNAD27 = pPoint
            ' The point is taken to be in the spatial reference of pPointFC, and both projections
            ' start from it.
            pPointSpatialRef = CType(pPointFC, IGeoDataset).SpatialReference

            pSpatialRefFact2 = New SpatialReferenceEnvironment
            ' NAD83 geographic coordinates go to the LAT and LON keys.
            pGCSShpSpatialRef = pSpatialRefFact2.CreateGeographicCoordinateSystem(esriSRGeoCSType.esriSRGeoCS_NAD1983)

            ' pPointNAD27 keeps the input reference taken before pPoint is reassigned here, and the
            ' NAD27 projection below starts from it.
            pPoint = ApHydro.ApConfig.doProjection(pPoint, pGCSShpSpatialRef, pPointSpatialRef, "", "")

            'LatLon
            pSpatialRefFact2 = New SpatialReferenceEnvironment
            ' NAD27 geographic coordinates go to the K_LATNAD27 and K_LONNAD27 keys.
            pGCSShpSpatialRef1 = pSpatialRefFact2.CreateGeographicCoordinateSystem(esriSRGeoCSType.esriSRGeoCS_NAD1927)
            pPointNAD27 = ApHydro.ApConfig.doProjection(pPointNAD27, pGCSShpSpatialRef1, pPointSpatialRef, "", "")

            ' Y is stored as latitude and X as longitude.
            ApConfigBasic.HashtableAddValue(htparams, "LAT", pPoint.Y, True)
            ApConfigBasic.HashtableAddValue(htparams, "LON", pPoint.X, True)

            ApConfigBasic.HashtableAddValue(htparams, K_LATNAD27, pPointNAD27.Y, True)
            ApConfigBasic.HashtableAddValue(htparams, K_LONNAD27, pPointNAD27.X, True)

        Catch ex As Exception
            ' On error the log gets the exception, and htparams is returned with only the keys
            ' written before the failure.
            Write2Log(ex.ToString & " in ComputeLatLon", False, -1, True, "", Nothing)
        End Try

        Return htparams

    End Function

End Class
