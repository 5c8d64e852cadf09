' Adds shared and instance helpers to the partial configuration class for sampling and positioning
' points and for collecting features from traces. One routine reads DEM cell values at listed
' points and writes them, scaled to a target linear unit, into each point's Z. Two routines
' reproject a geometry or point, taking the source spatial reference from an object, PRJ text or a
' PRJ file, in that order. Others query a polygon feature class with a point or polyline and read
' a field value; still others map a geometric network element enumeration to feature IDs, or
' gather polylines by OID and split those the start point touches. Most failures are caught and
' then logged or reported, and cursors are released in Finally blocks.
Imports System.Collections.Generic
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports ESRI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Catalog.DatabaseUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geoprocessor
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.GeoDatabaseExtensions
Imports ESRI.ArcGIS.DataSourcesRaster
Imports System.Collections
Imports System.IO
Imports ESRI.ArcGIS.Framework
Imports ESRI.PRIREFEN.GISTools
Imports ESRI.PRIREFEN.ArcGISTools
Imports System.Math
Imports System.Data.OleDb
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApFramework


Partial Public Class ApConfigGPSS
    Inherits ApConfigGP

    ''' <summary>
    ''' Writes Z in place into each PointElev between iStart and iEnd. A point keeps its old Z when
    ''' its cell is NoData or its identify call fails, and gets -100 when the map tip text is not a
    ''' number. The result is False only when the setup outside the per-point loop throws.
    ''' </summary>
    Public Shared Function GetPointElevations(ByVal lPoints As List(Of PointElev), ByVal pDEMLayer As IRasterLayer, _
                                              ByVal iStart As Integer, ByVal iEnd As Integer, _
                                              Optional ByVal outUnit As String = "Meter", _
                                              Optional ByRef message As IGPMessages = Nothing) As Boolean
        Dim pDEMIdentify As IIdentify
        Dim p As PointElev
        Dim pPoint As IPoint
        Dim pIDArray As IArray
        Dim pROIdentify, pIdentify As IRasterIdentifyObj
        Dim pValue As Double
        Dim i As Integer
        Dim ok As Boolean = True
        Try
            ' The raster layer doubles as an IIdentify, so each point can be looked up directly
            ' against the DEM without a separate raster query.
            pDEMIdentify = pDEMLayer

            'get vert fact-------------------------trying this way
            Dim vertFactInTargetUnit As Double = 1
            Dim fromUnit As Double
            Dim dsUnit As ApConfigBasic.OtherUnit
            ' The trimmed unit text chooses the target unit for the conversion factor; any text
            ' that matches neither case is handled as meters.
            Select Case Trim(outUnit)
                Case "METER"
                    dsUnit = ApConfigBasic.OtherUnit.Meter
                Case "FOOT"
                    dsUnit = ApConfigBasic.OtherUnit.Foot
                Case Else
                    dsUnit = ApConfigBasic.OtherUnit.Meter 'must be in meter
            End Select
            '
            Dim pDataset1 As IGeoDataset = pDEMLayer
            Dim unitName As String = ""
            Dim unitAbbr As String = ""
            ' The factor this call leaves in vertFactInTargetUnit multiplies every raw cell value
            ' below; for example, a factor of 0.5 turns a cell value of 100 into a Z of 50.
            ApConfig.getDatasetLinearUnitConv(pDataset1, dsUnit, fromUnit, vertFactInTargetUnit, unitName, unitAbbr)
            '
            pDEMLayer = pDataset1
            '------------------------------------------------------------------
            If vertFactInTargetUnit = 0 Then
                vertFactInTargetUnit = 1
                If message IsNot Nothing Then
                    message.AddMessage("GetPointElevations: zFactor is reset to 1")
                End If
            End If

            ' Clamps the range before looping: iStart -3 becomes 0, iStart 7 with iEnd 5 becomes
            ' 0, and iEnd 50 with 10 points becomes 9. With an empty list iEnd becomes -1 and the
            ' loop does not run.
            If iStart < 0 Or iStart > iEnd Then
                iStart = 0
            End If
            If iEnd < 0 Or iEnd > lPoints.Count - 1 Then
                iEnd = lPoints.Count - 1
            End If

            For i = iStart To iEnd
                Try
                    p = lPoints(i)
                    ' A fresh point holding only X and Y, with no spatial reference set, so the
                    ' coordinates are passed to Identify as given.
                    pPoint = New ESRI.ArcGIS.Geometry.PointClass()
                    pPoint.X = p.X
                    pPoint.Y = p.Y

                    ' Identify returns Nothing when nothing is found at the location, which is
                    ' handled by the Else branch that follows.
                    pIDArray = pDEMIdentify.Identify(pPoint)

                    If pIDArray IsNot Nothing Then
                        ' Only the first identify result is read; it holds the cell value as map
                        ' tip text.
                        pROIdentify = pIDArray.Element(0)


                        ' The literal NoData tip is reported and leaves the point's Z unchanged.
                        If pROIdentify.MapTip = "NoData" Then
                            If message IsNot Nothing Then
                                message.AddMessage("Point: x,y" & p.X & "," & p.Y & ", " & pROIdentify.MapTip)
                            End If
                        ElseIf Double.TryParse(pROIdentify.MapTip, pValue) Then
                            p.Z = pValue * vertFactInTargetUnit
                        Else
                            p.Z = -100
                        End If
                    Else
                        If message IsNot Nothing Then
                            message.AddMessage("(pIDArray is Nothing)=" & (pIDArray Is Nothing) & "Point: x,y" & p.X & "," & p.Y)
                        End If
                    End If
                Catch ex As Exception
                    ' A failure on one point is reported and the loop moves on to the next index.
                    If message IsNot Nothing Then
                        message.AddMessage("GetPointElevation: -1105" & ex.ToString)
                    End If
                End Try
            Next i
        Catch ex As Exception
            If message IsNot Nothing Then
                message.AddMessage("GetPointElevation -1110, " & ex.ToString)
            End If
            ok = False
        Finally
            ' Bit 0 of the debug level enables the count message; because it sits in Finally, the
            ' count is reported even after a failure, and it uses the clamped range.
            If ApConfigBasic.ProgDebugLevel And 1 Then
                If message IsNot Nothing Then
                    message.AddMessage("GetPointElevation: id " & CStr(iEnd - iStart + 1) & " points")
                End If
            End If
        End Try

        Return ok
    End Function

    ''' <summary>
    ''' Loops over the whole list, whatever the range is, and logs each point's current Z without
    ''' changing it. The clamped range is used only in the final count message.
    ''' </summary>
    Private Function GetPointElevationsFrom3DLine(ByVal lPoints As List(Of PointElev), ByVal iStart As Integer, ByVal iEnd As Integer) As Boolean
        ' Start time passed to the last log call so the logger can time the run.
        Dim ticks As Long = DateTime.Now.Ticks

        Dim p As PointElev
        Dim pPoint As IPoint
        Dim i As Integer
        Dim ok As Boolean = True
        Try

            If iStart < 0 Or iStart > iEnd Then
                iStart = 0
            End If
            If iEnd < 0 Or iEnd > lPoints.Count Then
                iEnd = lPoints.Count - 1
            End If

            For i = 0 To lPoints.Count - 1
                Try
                    p = lPoints(i)
                    pPoint = New ESRI.ArcGIS.Geometry.PointClass()
                    pPoint.X = p.X
                    pPoint.Y = p.Y

                    ApConfig.Write2Log("z= " & CStr(p.Z), False, -1)
                Catch ex As Exception
                    ApConfig.Write2Log(Me.GetType.ToString & ", " & ex.ToString, False, -1)
                End Try
            Next i
        Catch ex As Exception
            ApConfig.Write2Log(Me.GetType.ToString & ", " & ex.ToString, False, -1)
            ok = False
        Finally
            ' Bit 0 of the debug level enables the timed count message.
            If ApConfigBasic.ProgDebugLevel And 1 Then
                ApConfig.Write2Log(Me.GetType.ToString & "GetPointElev: id " & CStr(iEnd - iStart + 1) & " points", False, ticks)
            End If
        End Try

        Return ok
    End Function

    ''' <summary>
    ''' get the point in the ipToSpRef 
    ''' </summary>
    Public Shared Function doProjection2(ByVal pGeom As IGeometry, ByVal ipToSpRef As ISpatialReference, _
                                         Optional ByVal ipFromSpRef As ISpatialReference2 = Nothing,
                                         Optional ByVal FromProjText As String = "",
                                         Optional ByVal FromProjFileName As String = "") As IGeometry
        ' The source spatial reference is resolved in this order: the given object, then PRJ text,
        ' then the PRJ file path as given, then that path prefixed with the application path. Any
        ' failure, including an unresolved source, is logged, and Nothing is returned.
        Dim pReturnPoint As IGeometry = Nothing
        Dim iFac As ISpatialReferenceFactory
        Try
            If ipFromSpRef Is Nothing Then
                iFac = New SpatialReferenceEnvironmentClass()
                If FromProjText <> "" Then
                    ipFromSpRef = iFac.CreateESRISpatialReferenceFromPRJ(FromProjText)
                End If
                If ipFromSpRef Is Nothing Then
                    Dim bFileExist As Boolean = False
                    If ApConfigBasic.fileExist(FromProjFileName) = True Then
                        bFileExist = True
                    Else
                        ' Example: a name x.prj that is not found as given is retried as AppPath
                        ' followed by x.prj.
                        FromProjFileName = ApConfig.AppPath & FromProjFileName
                        If ApConfigBasic.fileExist(FromProjFileName) = True Then
                            bFileExist = True
                        Else
                            bFileExist = False
                        End If
                    End If
                    If bFileExist = True Then
                        ipFromSpRef = iFac.CreateESRISpatialReferenceFromPRJFile(FromProjFileName)
                    End If
                End If
            End If
            If ipFromSpRef Is Nothing Then
                ' This throw is caught below, so callers get Nothing back rather than an
                ' exception.
                Throw New ApplicationException("FromProjection is not defined.")
            End If

            ' Do the  projection
            pReturnPoint = CType(CType(pGeom, IClone).Clone, IGeometry)
            ' Assigning the reference only labels the coordinates as being in the source system;
            ' the transformation itself happens in projectGeo.
            pReturnPoint.SpatialReference = ipFromSpRef
            pReturnPoint = ApHydro.GeometryHelper.projectGeo(CType(pReturnPoint, IGeometry2), ipToSpRef)
        Catch ex As Exception
            ApConfig.Write2Log("doProjection:" & ex.ToString)
        End Try
        Return pReturnPoint
    End Function

    ''' <summary>
    ''' get the point in the ipToSpRef 
    ''' </summary>
    Public Function doProjection1(ByVal ppoint As IPoint, ByVal ipToSpRef As ISpatialReference, _
                                  Optional ByVal ipFromSpRef As ISpatialReference2 = Nothing, _
                                  Optional ByVal FromProjText As String = "", Optional ByVal FromProjFileName As String = "") As IPoint
        ' Resolves the source spatial reference in the same order as doProjection2, but builds a
        ' new point from X and Y only, so any Z or M of the input is not carried over.
        Dim pReturnPoint As IGeometry = Nothing
        Dim iFac As ISpatialReferenceFactory
        Try
            If ipFromSpRef Is Nothing Then
                iFac = New SpatialReferenceEnvironmentClass()
                If FromProjText <> "" Then
                    ipFromSpRef = iFac.CreateESRISpatialReferenceFromPRJ(FromProjText)
                End If
                If ipFromSpRef Is Nothing Then
                    Dim bFileExist As Boolean = False
                    If ApConfigBasic.fileExist(FromProjFileName) = True Then
                        bFileExist = True
                    Else
                        FromProjFileName = ApConfig.AppPath & FromProjFileName
                        If ApConfigBasic.fileExist(FromProjFileName) = True Then
                            bFileExist = True
                        Else
                            bFileExist = False
                        End If
                    End If
                    If bFileExist = True Then
                        ipFromSpRef = iFac.CreateESRISpatialReferenceFromPRJFile(FromProjFileName)
                    End If
                End If
            End If
            If ipFromSpRef Is Nothing Then
                Throw New ApplicationException("FromProjection is not defined.")
            End If

            ' Do the  projection
            Dim inputpoint As New ESRI.ArcGIS.Geometry.PointClass()
            ' PutCoords sets both coordinates on a point that has no spatial reference until the
            ' next lines assign one.
            inputpoint.PutCoords(ppoint.X, ppoint.Y)
            pReturnPoint = inputpoint
            pReturnPoint.SpatialReference = ipFromSpRef
            pReturnPoint = ApHydro.GeometryHelper.projectGeo(CType(pReturnPoint, IGeometry2), ipToSpRef)
        Catch ex As Exception
            ApConfig.Write2Log("doProjection:" & ex.ToString)
        End Try
        ' When the Try failed, pReturnPoint is still Nothing, and converting it gives Nothing to
        ' the caller.
        Return CType(pReturnPoint, IPoint)
    End Function

    'return the concatenated string of hucindex separated by ","
    Private Shared Function GetHCUControlPoints(ByVal pPolyline As ESRI.ArcGIS.Geometry.Polyline, _
                                                ByVal fcHucPoly As IFeatureClass, ByVal intFieldIndex As Integer, _
                                                ByRef lstOfPoints As List(Of IPointCollection), _
                                                Optional ByVal bGetIntersectPoints As Boolean = True) As String
        ' Returns the field values of every polygon crossing the polyline, joined with commas in
        ' cursor order; for example, polygons with values 12 and 15 give "12,15". When
        ' bGetIntersectPoints is set, each polygon's crossing points are appended to lstOfPoints,
        ' one collection per polygon.
        Dim ticks As Long = DateTime.Now.Ticks
        Dim pHucPolyCur As IFeatureCursor = Nothing
        Dim pHucPolyFeat As IFeature
        Dim spatialfilter As ISpatialFilter
        Dim sIdxVal As String = ""
        Dim sIdxConcat As String = ""
        Dim pPolylinePoints As IPointCollection
        Dim pPrjPoint As IPoint
        Try
            ' The list is created only when points are wanted and none was passed; ByRef makes the
            ' new list visible to the caller, and a list the caller passes in is added to, not
            ' cleared.
            If bGetIntersectPoints AndAlso lstOfPoints Is Nothing Then
                lstOfPoints = New List(Of IPointCollection)
            End If
            '----------------------
            pPolylinePoints = New ESRI.ArcGIS.Geometry.PolylineClass()
            Dim points As IPointCollection
            points = pPolyline
            For i As Integer = 0 To points.PointCount - 1
                Dim ptline As ESRI.ArcGIS.Geometry.IPoint = New ESRI.ArcGIS.Geometry.PointClass
                pPrjPoint = points.Point(i)
                ptline.X = pPrjPoint.X
                ptline.Y = pPrjPoint.Y
            Next
            '-------------------------------
            spatialfilter = New SpatialFilter
            spatialfilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects

            spatialfilter.GeometryField = fcHucPoly.ShapeFieldName
            spatialfilter.Geometry = pPolyline

            ' A non-recycling cursor returns a separate feature object per row, so each shape can
            ' be intersected on its own.
            pHucPolyCur = fcHucPoly.Search(spatialfilter, False)
            pHucPolyFeat = pHucPolyCur.NextFeature

            While Not pHucPolyFeat Is Nothing
                Try
                    ' A row whose value or intersection fails is logged and skipped, so the string
                    ' and the point list can skip that polygon.
                    sIdxVal = "" & pHucPolyFeat.Value(intFieldIndex)

                    If sIdxConcat = "" Then
                        sIdxConcat = sIdxVal
                    Else
                        sIdxConcat = sIdxConcat & "," & sIdxVal
                    End If
                    If bGetIntersectPoints Then
                        '----------------------------
                        pPolylinePoints = CType(CType(pHucPolyFeat.Shape, ITopologicalOperator2).Intersect(pPolyline, ESRI.ArcGIS.Geometry.esriGeometryDimension.esriGeometry0Dimension), IPointCollection)
                        lstOfPoints.Add(pPolylinePoints)
                    End If
                Catch ex As Exception
                    ApConfig.Write2Log("GetHucControPoints:" & ex.ToString, False, -1)
                End Try
                pHucPolyFeat = pHucPolyCur.NextFeature
            End While
        Catch ex As Exception
            sIdxVal = ""
            ' On an outer failure the values already joined are still returned.
            ApConfig.Write2Log("getHucIndex: " & ex.ToString, True, ticks)
        Finally
            'always release com object, otherwise, it will lock down the polygon file
            If Not pHucPolyCur Is Nothing Then
                ' Releasing the cursor in Finally runs whether or not the search failed, so the
                ' polygon source is freed on every path.
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pHucPolyCur)
                pHucPolyCur = Nothing
            End If
            ' Bit 0 of the web debug setting enables the timing log.
            If ApConfigBasic.WebDebug And 1 Then
                ApConfig.Write2Log("getHucControlPoints: ", False, ticks)
            End If
        End Try
        Return sIdxConcat
    End Function


    'return the hucindex
    Public Function getHucIndex(ByVal pPoint As IPoint, ByVal fcHucPoly As IFeatureClass, ByVal intFieldIndex As Integer) As String
        ' Returns the chosen field of the first polygon that intersects the point, or an empty
        ' string when none does or the lookup fails. When polygons overlap, the cursor order
        ' decides which one wins.
        Dim ticks As Long = DateTime.Now.Ticks
        Dim pHucPolyCur As IFeatureCursor = Nothing
        Dim pHucPolyFeat As IFeature
        Dim pHucPoint As IPoint
        Dim spatialfilter As ISpatialFilter
        Dim sIdxVal As String
        Try
            ' The query point copies only X and Y, so it has no spatial reference of its own.
            pHucPoint = New ESRI.ArcGIS.Geometry.PointClass()
            pHucPoint.X = pPoint.X
            pHucPoint.Y = pPoint.Y
            '-------------------------------
            spatialfilter = New SpatialFilter
            spatialfilter.Geometry = pHucPoint
            spatialfilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects

            spatialfilter.GeometryField = fcHucPoly.ShapeFieldName

            pHucPolyCur = fcHucPoly.Search(spatialfilter, False)
            pHucPolyFeat = pHucPolyCur.NextFeature

            If pHucPolyFeat Is Nothing Then
                sIdxVal = ""
            Else
                ' CStr of a null field value throws, and the Catch below turns that into an empty
                ' string.
                sIdxVal = CStr(pHucPolyFeat.Value(intFieldIndex))

            End If

        Catch ex As Exception
            sIdxVal = ""
            ApConfig.Write2Log("getHucIndex: " & ex.ToString, True, ticks)
        Finally
            'always release com object, otherwise, it will lock down the polygon file
            If Not pHucPolyCur Is Nothing Then
                ' The cursor is released in Finally for the same reason as in GetHCUControlPoints.
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pHucPolyCur)
                pHucPolyCur = Nothing
            End If
            If ApConfigBasic.WebDebug And 1 Then
                ApConfig.Write2Log("getHucIndex: ", False, ticks)
            End If
        End Try
        Return sIdxVal
    End Function

    ''' <summary>
    ''' return all junctions or all edges of a particular featureClass in a geometric network
    ''' </summary>
    ''' <param name="bIsJunction">bIsJunction=true, find all junctions; else, find all edges</param>
    Public Shared Function GetNetFeatures(ByVal pGeoNet As IGeometricNetwork, _
                                             ByVal pEnumNetEID As IEnumNetEID, _
                                             ByVal pFeatureClass As IFeatureClass, _
                                             ByVal bIsJunction As Boolean) As Hashtable
        ' Reads element IDs from the enumeration at its current position until Next returns 0, and
        ' asks the network for each element's owning class and feature ID. Only elements of the
        ' given feature class are kept, as features in a hashtable keyed by feature ID.
        Dim pNetElement As INetElements
        Dim pEID As Long
        Dim pNetFeature As INetworkFeature
        Dim lngUserClassID, lngUserID, lngUserSubID As Long
        Dim lFeatID As Long
        Dim pHash As New Hashtable
        Dim iFCid As Integer

        Try
            pNetElement = pGeoNet.Network
            lFeatID = 0
            pEID = pEnumNetEID.Next
            iFCid = pFeatureClass.FeatureClassID
            ' An EID of 0 marks the end of the enumeration.
            While pEID <> 0
                lFeatID = lFeatID + 1

                ' The element type must match the kind of EIDs in the enumeration, so the caller
                ' picks junctions or edges with bIsJunction.
                If bIsJunction Then
                    pNetElement.QueryIDs(pEID, esriElementType.esriETJunction, lngUserClassID, lngUserID, lngUserSubID)
                Else
                    pNetElement.QueryIDs(pEID, esriElementType.esriETEdge, lngUserClassID, lngUserID, lngUserSubID)
                End If
                ' Elements owned by other feature classes in the network are skipped.
                If lngUserClassID = iFCid Then
                    ' Each match costs one GetFeature query on the feature class.
                    pNetFeature = pFeatureClass.GetFeature(lngUserID)
                    ApConfig.HashtableAddValue(pHash, lngUserID, pNetFeature, False)
                End If
                pEID = pEnumNetEID.Next
            End While

        Catch ex As Exception
            ' On failure, the features gathered so far are still returned.
            ApConfig.Write2Log("GetNetFeatures:" & ex.ToString, True)
        Finally
            ApConfig.Write2Log("EndD of GetNetFeatures")
        End Try
        Return pHash
    End Function

    ''' <summary>
    ''' Returns a hashtable mapping each OID in lOIDs to a polyline copy of its feature. When
    ''' SplitFirstLine is set, a line that the test geometry touches is stored as the polyline that
    ''' SplitPolyline fills through its third argument, and other lines are stored unchanged. OIDs
    ''' with no feature, an empty shape or an error are left out.
    ''' </summary>
    Public Shared Function GetTracePolylines(ByVal pPoint As IPoint, ByVal pFC As IFeatureClass, _
                                             lOIDs As List(Of Long),
                                             Optional ByVal ApplyBuffer As Boolean = False, _
                                             Optional ByVal SplitFirstLine As Boolean = True) As Hashtable
        Dim x As Long
        Dim pPolyline As IPolyline
        Dim dBuffer As Double = 0.0
        Dim pFeature As IFeature
        Dim pGeo As IGeometry
        Dim pRelOper As IRelationalOperator
        Dim ptHashDisjointLines As New Hashtable
        Dim pTempPoly As IPolyline
        ' The buffer distance is one eightieth of the first non-empty feature's length; for
        ' example, a 400-unit line gives a buffer of 5. This widens the touch test to lines that
        ' pass near the point.
        If ApplyBuffer Then
            Try
                For Each x In lOIDs
                    Try
                        pFeature = pFC.GetFeature(x)

                        If Not (pFeature Is Nothing) Then
                            If Not pFeature.Shape.IsEmpty Then
                                pPolyline = pFeature.Shape
                                dBuffer = pPolyline.Length / 80.0

                            End If

                        End If
                        ' Stops at the first OID that yields a positive distance; if none does,
                        ' the distance stays 0.
                        If dBuffer > 0 Then Exit For
                    Catch exIGnore As Exception

                    End Try
                Next
            Catch
                dBuffer = 0

            End Try
            pGeo = CType(pPoint, ITopologicalOperator).Buffer(dBuffer)
        Else
            pGeo = pPoint
        End If
        ' The touch test runs against the buffer when ApplyBuffer is set, and against the bare
        ' point otherwise.
        pRelOper = pGeo
        'split line
        pTempPoly = New PolylineClass()

        For Each x In lOIDs
            Try
                pFeature = pFC.GetFeature(x)
                If Not (pFeature Is Nothing) Then
                    If Not pFeature.Shape.IsEmpty Then
                        ' ShapeCopy gives a copy, so splitting does not change the stored feature
                        ' geometry.
                        pPolyline = pFeature.ShapeCopy
                        ' With SplitFirstLine off, the touch test is skipped and every line is
                        ' stored as its copy.
                        If Not SplitFirstLine Then
                            ApConfig.HashtableAddValue(ptHashDisjointLines, x, pPolyline, True)
                        ElseIf Not pRelOper.Disjoint(pPolyline) Then
                            If SplitFirstLine Then
                                pTempPoly = New PolylineClass()
                                ' The value stored for this OID is pTempPoly, the polyline passed
                                ' into SplitPolyline, not what the call returns.
                                pPolyline = SplitPolyline(pPolyline, pPoint, pTempPoly)
                            Else
                                pTempPoly = pPolyline
                            End If
                            ApConfig.HashtableAddValue(ptHashDisjointLines, x, pTempPoly, True)
                        Else
                            ' Lines that do not touch the test geometry are stored unsplit.
                            ApConfig.HashtableAddValue(ptHashDisjointLines, x, pPolyline, True)
                        End If
                    End If
                End If
            Catch ex As Exception
                ' A failing OID is logged and left out of the result.
                ApConfig.Write2Log("GetTracePolyline: " & ex.ToString, False, -1)
            End Try
        Next

        Return ptHashDisjointLines

    End Function

    ''' <summary>
    ''' return all junctions or all edges of a particular featureClass in a geometric network
    ''' </summary>
    ''' <param name="bIsJunction">bIsJunction=true, find all junctions; else, find all edges</param>
    Public Shared Function GetNetFeaturesForTrace(ByVal pGeoNet As IGeometricNetwork, _
                                             ByVal pEnumNetEID As IEnumNetEID, _
                                             ByVal pFeatureClass As IFeatureClass, _
                                             ByVal bIsJunction As Boolean) As List(Of Long)
        ' Walks the enumeration the same way as GetNetFeatures but returns only feature IDs, with
        ' no GetFeature call per match. A List does not remove duplicates, so a feature ID
        ' reported for several elements appears once per element.
        Dim ticks As Long = DateTime.Now.Ticks

        Dim pNetElement As INetElements
        Dim pEID As Long
        Dim lngUserClassID, lngUserID, lngUserSubID As Long
        Dim lFeatID As Long
        Dim iFCid As Integer
        Dim pHash As New Hashtable
        Dim lstConnNetID As New List(Of Long)

        Try
            pNetElement = pGeoNet.Network
            lFeatID = 0
            pEID = pEnumNetEID.Next
            iFCid = pFeatureClass.FeatureClassID
            While pEID <> 0
                lFeatID = lFeatID + 1

                If bIsJunction Then
                    pNetElement.QueryIDs(pEID, esriElementType.esriETJunction, lngUserClassID, lngUserID, lngUserSubID)
                Else
                    pNetElement.QueryIDs(pEID, esriElementType.esriETEdge, lngUserClassID, lngUserID, lngUserSubID)
                End If
                If lngUserClassID = iFCid Then
                    lstConnNetID.Add(lngUserID)
                End If
                pEID = pEnumNetEID.Next
            End While

        Catch ex As Exception
            ' On failure, the IDs gathered so far are returned.
            ApConfig.Write2Log("GetNetFeaturesForTrace:" & ex.ToString, True)
        Finally
            ' Bit 0 of the debug level enables the timed log entry.
            If ApConfigBasic.ProgDebugLevel And 1 Then
                ApConfig.Write2Log("GetNetFeatureForTrace", False, ticks)
            End If
        End Try

        Return lstConnNetID
    End Function

End Class
