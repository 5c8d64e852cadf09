' Finds where a cost line first meets a river feature class, and builds point elevation profiles
' along a polyline. GetLine2River keeps the river features that cross the cost line and whose end
' points lie earliest along it. It then picks the earliest actual crossing and returns the cost
' line clipped at that crossing, along with the reach code and edge ID. doZProfile samples a
' polyline into PointElev records with stations and keeps existing Z values. When there are none,
' it reads per-HUC FDR rasters to fill elevations, moving between map and data-source spatial
' references as needed. Both methods log through Write2Log and release cursors and workspaces;
' doZProfile writes its results and error messages into the hashtable it is given.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Output
Imports System.Xml
Imports System.Math
Imports System.Runtime.InteropServices

Partial Public Class ApConfigImpact
    Inherits ApHydro.ApConfig

    '#### Specifically towards Point Delineation ####
    ''' <summary>
    ''' Retrieve the reach line (lines in river layer) based on the specified type, and its intersection point
    ''' </summary>
    ''' <param name="pFCRiver">river feature class</param>
    ''' <param name="pLineCost">Cost line</param>
    ''' <param name="pPointIntersect">output: closest point on river layer of same type</param>
    ''' <param name="dMinDist">out: distance between the dam and the cost line</param>
    ''' <param name="iReachCodeFld">Reach code field index</param>
    ''' <param name="sReachCode">Reach code value (ref)</param>
    ''' <param name="pPointsIntersect">intersect points</param>
    ''' <param name="lEdgeID">(option) current Line ID (river)</param>
    ''' <returns>the closest line on the cost line</returns>
    Public Shared Function GetLine2River(pFCRiver As ESRI.ArcGIS.Geodatabase.IFeatureClass, pLineCost As IPolyline, ByRef pPointIntersect As IPoint, ByRef dMinDist As Double, iReachCodeFld As Integer, ByRef sReachCode As String, ByRef pPointsIntersect As IPointCollection, Optional ByRef lEdgeID As Integer = -1) As IPolyline
        Dim pIntPoint As IPoint
        Dim pGeoTop As ITopologicalOperator
        Dim pFeature As IFeature
        Dim pFeatureCursor As IFeatureCursor
        Dim cnt As Integer
        Dim i As Integer, iCount As Integer
        ' dDist holds the start time in ticks and is only used by the timing log in the Finally
        ' block when debug bit 1 is set.
        Dim dDist As Double = Date.Now.Ticks
        Try
            ' The cost line also serves as the topological operator for the Intersect calls in the
            ' second pass.
            pGeoTop = pLineCost
            Dim dLength, dPos As Double, bRightSide As Boolean
            pIntPoint = New PointClass
            dMinDist = System.Double.MaxValue
            Dim pt As IPoint = New PointClass
            pLineCost.QueryFromPoint(pt)

            pt = CType(ApHydro.GeometryHelper.projectGeo(CType(pt, IGeometry2), CType(pFCRiver, IGeoDataset).SpatialReference, "", ""), IPoint)
            ' The cursor returns only river features that touch the cost line somewhere; the two
            ' passes below choose among them.
            Dim pSpatialFilter As ISpatialFilter = New SpatialFilterClass
            pSpatialFilter.Geometry = pLineCost
            pSpatialFilter.GeometryField = pFCRiver.ShapeFieldName
            pSpatialFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects

            ' A non-recycling cursor (False) gives a distinct feature object per row, which
            ' matters because the features are kept in hashLines and read after the cursor is
            ' released.
            pFeatureCursor = pFCRiver.Search(pSpatialFilter, False)
            pFeature = pFeatureCursor.NextFeature
            Dim pPointJoin As IPoint = New PointClass
            Dim hashLines As New Hashtable
            ' cnt is the next hashtable key for ties; key 1 always holds the first feature found
            ' at the current minimum.
            cnt = 2
            Do While Not pFeature Is Nothing
                Dim pPolyline As IPolyline
                Try
                    pPolyline = pFeature.Shape
                    pPolyline.QueryToPoint(pPointJoin)
                    ' With asRatio True, dPos is the fraction (0 to 1) of the cost line's length
                    ' at which the feature's end point projects onto it, e.g. 0.25 for a point a
                    ' quarter of the way along.
                    pLineCost.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPointJoin, True, pIntPoint, dPos, dLength, bRightSide)
                    ' Features whose end point projects onto the very start of the cost line
                    ' (ratio 0) are skipped. A lower ratio discards all earlier candidates, and an
                    ' equal ratio is added beside them.
                    If dPos > 0 Then
                        If dPos < dMinDist Then
                            dMinDist = dPos
                            hashLines = New Hashtable
                            cnt = 2
                            ApConfigBasic.HashtableAddValue(hashLines, 1, pFeature, True)
                        ElseIf dPos = dMinDist Then
                            ApConfigBasic.HashtableAddValue(hashLines, cnt, pFeature, True)
                            cnt = cnt + 1
                        End If
                    End If
                Catch ex As Exception
                    ' A failure on one feature is logged and the scan goes on with the next
                    ' feature.
                    Write2Log("GetLine2River:" & ex.ToString(), False, -1, True, "", Nothing)
                End Try
                pFeature = pFeatureCursor.NextFeature
            Loop
            ' The cursor is released before the second pass; Finally checks for Nothing, so it is
            ' not released twice.
            If Not pFeatureCursor Is Nothing Then
                Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
            ' The minimum is reset so the second pass compares ratios of actual crossing points
            ' rather than the end-point ratios from the first pass.
            dMinDist = System.Double.MaxValue
            Dim pPointClosest As IPoint = New PointClass
            For Each pFeature In hashLines.Values
                Try
                    Dim pPolyline As IPolyline
                    pPolyline = pFeature.Shape
                    Dim pPtColl1 As IPointCollection
                    ' A 0-dimension Intersect yields the points where the cost line and this
                    ' candidate river line cross.
                    pPtColl1 = CType(pGeoTop.Intersect(pPolyline, esriGeometryDimension.esriGeometry0Dimension), IPointCollection)
                    iCount = pPtColl1.PointCount
                    If iCount > 0 Then
                        For i = 0 To iCount - 1
                            pIntPoint = pPtColl1.Point(i)
                            ' Each crossing is measured again as a ratio along the cost line; the
                            ' lowest ratio over all candidates wins, so the result is the crossing
                            ' nearest the cost line's start.
                            pLineCost.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pIntPoint, True, pPointJoin, dPos, dLength, bRightSide)
                            If dPos < dMinDist Then
                                dMinDist = dPos
                                pPointIntersect = pPointJoin
                                lEdgeID = pFeature.OID
                                ' The crossing is also snapped onto the river polyline itself, and
                                ' pPointClosest later replaces the cost-line point as the returned
                                ' intersection.
                                pPolyline.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pIntPoint, True, pPointClosest, dPos, dLength, bRightSide)
                                pPointsIntersect = pPtColl1
                            End If
                        Next
                    End If
                    ' lEdgeID holds the best feature so far, so the reach code is read only when
                    ' this feature is the current winner; a later winner overwrites it.
                    ' Concatenating with "" turns the field value into a string.
                    If iReachCodeFld >= 0 AndAlso pFeature.OID = lEdgeID Then
                        sReachCode = "" & pFeature.Value(iReachCodeFld)
                    End If
                Catch ex As Exception
                    Write2Log("GetLine2River: 1 " & ex.ToString(), False, -1, True, "", Nothing)
                End Try
            Next

            Dim pLine1 As IPolyline
            ' dMinDist is a ratio here, so GetSubcurve with asRatio True keeps the cost line from
            ' its start up to the winning crossing; e.g. 0.4 keeps the first 40% of its length.
            ' The caller also receives dMinDist as that ratio.
            If Not pPointIntersect Is Nothing Then
                pLine1 = New PolylineClass
                pLineCost.GetSubcurve(0, dMinDist, True, pLine1)
            End If
            ' pPointClosest stays empty unless a crossing was recorded; otherwise pPointIntersect
            ' keeps its earlier value.
            If Not pPointClosest Is Nothing AndAlso Not pPointClosest.IsEmpty Then
                pPointIntersect = pPointClosest
            End If
            ' Nothing is returned when no crossing was recorded and the caller passed
            ' pPointIntersect as Nothing.
            Return pLine1
        Catch ex As Exception
            ' On an unexpected error the function logs it and returns Nothing, the default for its
            ' return type.
            Write2Log("GetLine2River: 3" & ex.ToString(), False, -1, True, "", Nothing)
        Finally
            If Not pFeatureCursor Is Nothing Then
                Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
            ' Bit 1 of ProgDebugLevel enables a timing entry measured from the start ticks kept in
            ' dDist.
            If (ApConfigBasic.ProgDebugLevel And 1) = 1 Then
                Write2Log("doRaindropTrace: ", True, CLng(dDist), True, "", Nothing)
            End If
        End Try
    End Function
    ''' <summary>
    ''' Get the elevation over ground surface profile at intervals
    ''' </summary>
    ''' <param name="pPolyline">(In) polyline</param>
    ''' <param name="pMap">(In) map projection </param>
    ''' <param name="htParams">(Out) the message include z dimension values, if null, need to add z dimension using esriSurface</param>
    ''' <param name="bNeedProjection">need projection for the global layers (eg Fdr raster)</param>
    ''' <returns>hashtable of message - lPointElev for points and elevation</returns>
    Public Overloads Shared Function doZProfile(ByVal pPolyline As IPolyline, ByVal pMap As ESRI.ArcGIS.Carto.IMap, ByVal bNeedProjection As Boolean, htParams As Hashtable, Optional hucindex As String = "") As Hashtable
        Dim sErrMsg As String
        Dim sLayerPath As String
        Dim protectedIndex As String
        Dim pWorkspace As IWorkspace
        Dim pOrgMapSR, pPrjMapSR, pDataSourcesSR As ISpatialReference2
        Dim pLayer As ApLayer
        Dim pFeatureCursor As IFeatureCursor
        Dim pRasterWorkspace As IRasterWorkspace
        Dim pIDW As IRaster
        Dim lDebugLevel As Integer

        Dim lngDateTime As Long
        lngDateTime = Date.Now.Ticks
        ' This is the default spacing count passed to InsertPoints when densifying; it is
        ' overridden from htParams below.
        Dim iIntervals As Integer = 5

        Try
            Dim progmgr As ApProgworkMgr = ApConfigWork.apProgMgr
            Dim utilmgr = progmgr.pUtils
            Dim dEnv As IEnvelope = CType(pMap, IActiveView).Extent
            Dim sFuncName As String
            ' The config node name comes from the XMLCONFIG entry of htParams and selects the
            ' function section from which DataPath, GlobalDataPath and the layer nodes are read.
            sFuncName = ApHydro.ApConfig.ConfigNodeName(ApConfigBasic.HashtableGetString(htParams, "XMLCONFIG", ""))
            Dim i, j As Integer
            Try
                iIntervals = ApConfigBasic.HashtableGetInteger(htParams, "nIntervals", 5)
                ' Values outside 1 to 200, and values that cannot be read, fall back to 5.
                If iIntervals <= 0 Or iIntervals > 200 Then iIntervals = 5
            Catch ex As Exception
                iIntervals = 5
            End Try

            If pMap IsNot Nothing Then
                pOrgMapSR = CType(pMap.SpatialReference, ISpatialReference2)
            End If

            Dim pProjectedCoorSys As IProjectedCoordinateSystem
            Dim pUnit As ILinearUnit
            Dim dProj As Double, dMapUnits As Double = 1, dZconv As Double = 1
            Dim sMapUnits As String
            ' For a projected map, dMapUnits becomes its meters per coordinate unit; otherwise it
            ' stays 1 and sMapUnits stays Nothing. Both are later passed to GetPointElevations.
            If (TypeOf pOrgMapSR Is IProjectedCoordinateSystem) Or
                 (TypeOf pOrgMapSR Is IProjectedCoordinateSystem2) Or
                 (TypeOf pOrgMapSR Is IProjectedCoordinateSystem3) Then
                pProjectedCoorSys = CType(pOrgMapSR, IProjectedCoordinateSystem)
                pUnit = pProjectedCoorSys.CoordinateUnit
                If pUnit IsNot Nothing Then
                    dMapUnits = pUnit.MetersPerUnit : sMapUnits = pProjectedCoorSys.CoordinateUnit.Name
                End If
            End If

            ' The profile uses the polyline's own spatial reference; when the polyline has none,
            ' the map's reference is used, which also makes bReprojMap False.
            pPrjMapSR = CType(pPolyline.SpatialReference, ISpatialReference2)
            If pPrjMapSR Is Nothing And pOrgMapSR IsNot Nothing Then pPrjMapSR = pOrgMapSR

            Dim bReprojMap As Boolean = True
            ' Spatial references are compared only by name; a different name triggers the
            ' doProjection2 call below.
            If pPrjMapSR.Name <> pOrgMapSR.Name Then
                bReprojMap = True
            Else
                bReprojMap = False
            End If
            If Not bNeedProjection And (pDataSourcesSR IsNot Nothing) And (pPrjMapSR IsNot Nothing) AndAlso (pDataSourcesSR.Name <> pOrgMapSR.Name) Then
                bNeedProjection = True
            End If

            Dim bZAware = CType(pPolyline, ESRI.ArcGIS.Geometry.IZAware).ZAware
            'Dealing with Z values (i.e. elevation unit)
            If (TypeOf pPrjMapSR Is IProjectedCoordinateSystem) Or
                 (TypeOf pPrjMapSR Is IProjectedCoordinateSystem2) Or
                 (TypeOf pPrjMapSR Is IProjectedCoordinateSystem3) Then
                ' dZconv becomes the polyline reference's meters per unit divided by the map's, so
                ' a polyline in feet (0.3048) on a meter map gives 0.3048 and scales Z into map
                ' units. The ConversionFactor value is overwritten by this division, and dZconv
                ' stays 1 for unprojected references.
                pUnit = CType(pPrjMapSR, IProjectedCoordinateSystem).CoordinateUnit
                If pUnit IsNot Nothing Then
                    dProj = pUnit.MetersPerUnit : dZconv = pUnit.ConversionFactor
                End If
                dZconv = dProj / dMapUnits
            End If

            If bReprojMap Then
                pPolyline = CType(doProjection2(pPolyline, pOrgMapSR, pPrjMapSR, "", ""), IPolyline)
            End If

            Dim lPoint As New List(Of PointElev)
            Dim pPtC = CType(pPolyline, IPointCollection)
            Dim pntCount As Integer = pPtC.PointCount
            Dim pntP As IPoint = New PointClass
            Dim pntDrop As IPoint = New PointClass
            Dim bHasZ As Boolean = False

            pPtC = CType(pPolyline, IPointCollection)
            Dim dS, dDist As Double, bRight As Boolean, iInt As Integer

            Dim iStepInt As Integer = 1  'int value
            ' Sampling is capped near 500 points. iStepInt is an Integer, so the quotient is
            ' rounded: 1200 vertices give 2.4, stored as 2.
            If pntCount > 500 Then
                iStepInt = pntCount / 500
            End If
            ' lPtCount is the index of the last sample; for 1200 vertices with step 2 it is
            ' Int(1199/2) = 599, so samples 0 to 599 are taken.
            Dim lPtCount As Integer = Int((pntCount - 1) / iStepInt)
            For i = 0 To lPtCount
                iInt = i * iStepInt
                ' The first sample is the start point at station 0. The sample whose index equals
                ' the last step multiple (1198 in the example) is replaced by the true last vertex
                ' (1199) at full length, so the profile always reaches the end.
                If i = 0 Then
                    pPolyline.QueryFromPoint(pntP) : dS = 0
                ElseIf iInt = Int((pntCount - 1) / iStepInt) * iStepInt Then
                    pPolyline.QueryToPoint(pntP)
                    dS = pPolyline.Length
                    iInt = pntCount - 1
                Else
                    pntP = pPtC.Point(iInt)
                    ' Intermediate stations are the distance along the polyline (asRatio False) to
                    ' the vertex's projection onto it.
                    pPolyline.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pntP, False, pntDrop, dS, dDist, bRight)
                End If

                ' The vertex at iInt overrides the point queried above; for the first and last
                ' samples this is vertex 0 and the last vertex.
                pntP = pPtC.Point(iInt)
                Dim pPointElev As New PointElev
                pPointElev.IsUserPoint = True
                pPointElev.X = pntP.X : pPointElev.Y = pntP.Y
                ' A NaN Z leaves Z at its default. A Z of exactly zero is stored but does not
                ' count as elevation, so a polyline whose Z values are all zero goes to the raster
                ' lookup.
                If Not Double.IsNaN(pntP.Z) Then
                    pPointElev.Z = pntP.Z * dZconv
                    If pntP.Z <> 0 Then bHasZ = True
                End If
                pPointElev.S = dS
                lPoint.Add(pPointElev)
            Next

            'No z coordinate is given, get it from surface
            If Not bHasZ Then
                ' Elevations are read from rasters only when no sample has a non-zero Z; a
                ' dCellSize of 0 means no raster cell size has been read yet.
                Dim dCellSize As Double = 0

                sLayerPath = progmgr.GetFunctionParam(sFuncName, "GlobalPointDelineation", "DataPath", "", "")
                ' A trailing backslash is appended so HUC folder names can be concatenated
                ' directly onto the path later.
                sLayerPath = IIf(Right(sLayerPath, 1) = "\", sLayerPath, sLayerPath & "\")
                Dim sDEMDefault As String = sLayerPath
                ApConfigBasic.HashtableAddValue(htParams, "DataPath", sLayerPath, False)

                ' The global workspace holds the CUPolygon feature class. If it cannot be opened,
                ' an error entry goes into htParams and the method returns without setting
                ' lPointElev.
                sLayerPath = progmgr.GetFunctionParam(sFuncName, "GlobalPointDelineation", "GlobalDataPath", "", "")
                Dim pNLCDFeatureWorkspace As IFeatureWorkspace
                pNLCDFeatureWorkspace = progmgr.pUtils.OpenFeatureWorkspace(sLayerPath)
                If pNLCDFeatureWorkspace Is Nothing Then
                    ApConfigBasic.HashtableAddValue(htParams, "GlobalDataPath_ERR", "Cannot load global workspace from " & sLayerPath, False)
                    Write2Log("GlobalDataPath_ERR: Cannot load global Workspace from " & sLayerPath, True, -1, True, "", Nothing)
                    Return htParams
                End If
                ApConfigBasic.HashtableAddValue(htParams, "GlobalDataPath", pNLCDFeatureWorkspace, False)
                If (ApConfigBasic.WebDebug And 2) = 2 Then Write2Log(sLayerPath & " is nothing=" & CStr(pNLCDFeatureWorkspace Is Nothing), False, -1, True, "", Nothing)

                ' The DataLayers node is loaded through the program manager, and the return value
                ' is not kept.
                Dim pLayerNode As XmlNode = progmgr.GetFunctionParamNode(sFuncName, "GlobalPointDelineation", ApConfigWork.K_LayersNode & "[@TagName='DataLayers']", "", "")
                If pLayerNode IsNot Nothing Then
                    ApConfigWork.apProgMgr.GetApLayers(pLayerNode, "TagName")
                Else
                    Write2Log("No entry found in " & sFuncName & "/GlobalPointDelineation/" & ApConfigWork.K_LayersNode & "[@TagName='DataLayers']", False, -1, True, "", Nothing)
                End If
                pLayerNode = progmgr.GetFunctionParamNode(sFuncName, "GlobalPointDelineation", ApConfigWork.K_LayersNode & "[@TagName='GlobalLayers']", "", "")
                Dim pNLCDfclass As IFeatureClass
                Dim pApFieldName As ApField
                Dim pPointCurrent As IPoint
                Dim dDataSourceUnits As Double
                If pLayerNode IsNot Nothing Then
                    ' The CUPolygon feature class's spatial reference becomes the data-source
                    ' reference for all later projections, and its Name field index drives the HUC
                    ' lookup. Without a GlobalLayers node, pNLCDfclass and pApFieldName stay
                    ' Nothing.
                    pLayer = ApConfigWork.apProgMgr.GetApLayers(pLayerNode, "TagName").GetApLayerByTagName("CUPolygon")
                    pNLCDfclass = progmgr.pUtils.OpenFeatureClass(pNLCDFeatureWorkspace, Trim(pLayer.Name))
                    If pNLCDfclass Is Nothing Then
                        ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "Cannot find " & pLayer.Name & " from " & sLayerPath, False)
                        Return htParams
                    End If
                    pDataSourcesSR = CType(pNLCDfclass, IGeoDataset).SpatialReference()
                    pLayer.Fields.UpdateFieldsIndex(pNLCDfclass)
                    pApFieldName = pLayer.Fields.GetApFieldByName("Name")
                    ApConfigBasic.HashtableAddValue(htParams, "CUPolygon", pNLCDfclass, False)
                End If
                ' When the data-source and map references have different names, the polyline is
                ' projected into the data-source reference before it is sampled.
                If Not bNeedProjection And (pDataSourcesSR IsNot Nothing) And (pOrgMapSR IsNot Nothing) AndAlso (pDataSourcesSR.Name <> pOrgMapSR.Name) Then
                    bNeedProjection = True
                    If TypeOf CObj(pDataSourcesSR.Name) Is IProjectedCoordinateSystem Or
                            (TypeOf CObj(pDataSourcesSR.Name) Is IProjectedCoordinateSystem2) Or
                            (TypeOf CObj(pDataSourcesSR.Name) Is IProjectedCoordinateSystem3) Then
                        pProjectedCoorSys = CType(pOrgMapSR, IProjectedCoordinateSystem)
                        pUnit = pProjectedCoorSys.CoordinateUnit
                        If pUnit IsNot Nothing Then
                            dDataSourceUnits = pUnit.MetersPerUnit
                        End If
                    End If
                End If
                If bNeedProjection Then
                    ' After projection, the sample list is rebuilt with the same step rules, so
                    ' its stations and X/Y are in data-source units.
                    pPolyline = CType(doProjection2(pPolyline, pDataSourcesSR, pOrgMapSR, CStr(htParams("FromProjectionText")), protectedIndex), IPolyline)

                    lPoint = New List(Of PointElev)
                    pPtC = CType(pPolyline, IPointCollection)
                    pntCount = pPtC.PointCount

                    pPtC = CType(pPolyline, IPointCollection)

                    iStepInt = 1  'int value
                    If pntCount > 500 Then
                        iStepInt = pntCount / 500
                    End If
                    lPtCount = Int((pntCount - 1) / iStepInt)
                    For i = 0 To lPtCount
                        iInt = i * iStepInt
                        If i = 0 Then
                            pPolyline.QueryFromPoint(pntP) : dS = 0
                        ElseIf iInt = Int((pntCount - 1) / iStepInt) * iStepInt Then
                            pPolyline.QueryToPoint(pntP)
                            dS = pPolyline.Length
                            iInt = pntCount - 1
                        Else
                            pntP = pPtC.Point(iInt)
                            pPolyline.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pntP, False, pntDrop, dS, dDist, bRight)
                        End If

                        pntP = pPtC.Point(iInt)
                        Dim pPointElev As New PointElev
                        pPointElev.IsUserPoint = True
                        pPointElev.X = pntP.X : pPointElev.Y = pntP.Y
                        If Not Double.IsNaN(pntP.Z) Then
                            pPointElev.Z = pntP.Z * dZconv
                            If pntP.Z <> 0 Then bHasZ = True
                        End If
                        pPointElev.S = dS
                        lPoint.Add(pPointElev)
                    Next
                End If
                Dim sIntersectedPoly As String, lPoints As List(Of ESRI.ArcGIS.Geometry.IPointCollection)
                ' A caller-supplied hucindex skips the polygon lookup; lPoints then stays Nothing,
                ' so LSTPOINTS is stored as Nothing.
                If hucindex = "" Then
                    sIntersectedPoly = GetHUCControlPoints(pPolyline, pNLCDfclass, pApFieldName.index, lPoints, True)
                Else
                    sIntersectedPoly = hucindex
                End If
                ApConfigBasic.HashtableAddValue(htParams, "HUCINDEXES", sIntersectedPoly, True)
                ' HUC identifiers are comma-separated, and each one names a subfolder under
                ' DataPath.
                Dim arrHucs() As String = sIntersectedPoly.Split(","c)
                If (lDebugLevel And 8) = 8 Then
                    Write2Log("Intersected huc polygons: " & sIntersectedPoly, False, -1, True, "", Nothing)
                End If
                Dim pNewpointcollection As IPointCollection, lNewPoints As List(Of ESRI.ArcGIS.Geometry.IPointCollection)
                If bNeedProjection Then
                    ' Control points are projected and updated in place in their own collections,
                    ' so lNewPoints holds the same collection objects as lPoints.
                    If Not lPoints Is Nothing Then
                        lNewPoints = New List(Of ESRI.ArcGIS.Geometry.IPointCollection)
                        For j = 0 To lPoints.Count - 1
                            pNewpointcollection = lPoints.Item(j)
                            For i = 0 To pNewpointcollection.PointCount - 1
                                pPointCurrent = pNewpointcollection.Point(i)
                                pPointCurrent = doProjection2(pPointCurrent, pOrgMapSR, pDataSourcesSR, "", "")
                                pNewpointcollection.UpdatePoint(i, pPointCurrent)
                            Next
                            lNewPoints.Add(pNewpointcollection)
                        Next
                    End If
                End If
                If lNewPoints IsNot Nothing Then
                    ApConfigBasic.HashtableAddValue(htParams, "LSTPOINTS", lNewPoints, True)
                Else
                    ApConfigBasic.HashtableAddValue(htParams, "LSTPOINTS", lPoints, True)
                End If
                ' bBreach limits densification to one pass, using the first raster's cell size;
                ' bStartpoint records whether any raster was found.
                Dim bBreach As Boolean = False, bStartpoint As Boolean = False
                Dim sHuclistFileMissing As String = ""
                For j = 0 To arrHucs.Length - 1
                    sIntersectedPoly = arrHucs(j)
                    If (lDebugLevel And 8) = 8 Then
                        Write2Log("Processing huc " & arrHucs(j), True, lngDateTime, True, "", Nothing)
                    End If
                    ' Each HUC's FDR raster is read from DataPath plus the HUC name. Missing
                    ' workspaces or datasets are collected into sHuclistFileMissing for the
                    ' message below.
                    sLayerPath = sDEMDefault & sIntersectedPoly
                    pRasterWorkspace = progmgr.pUtils.OpenRasterWorkspace(sLayerPath)
                    pWorkspace = CType(pRasterWorkspace, IWorkspace)
                    If pRasterWorkspace Is Nothing Then
                        If sHuclistFileMissing = "" Then sHuclistFileMissing = sIntersectedPoly Else sHuclistFileMissing = sHuclistFileMissing & ", " & sIntersectedPoly
                        If (ApConfigBasic.WebDebug And 2) = 2 Then
                            Write2Log("pRasterWorkspace Is Nothing " & CStr(pRasterWorkspace Is Nothing), False, -1, True, "", Nothing)
                        End If
                    Else
                        Dim pDEMDataset As IRasterDataset
                        pDEMDataset = progmgr.pUtils.OpenRasterDataset(Trim("FDR"), pWorkspace.PathName, pRasterWorkspace)
                        If (ApConfigBasic.WebDebug And 2) = 2 Then
                            Write2Log("oaplayer is nothing " & CStr(pLayer Is Nothing), False, -1, True, "", Nothing)
                            If pLayer IsNot Nothing Then
                                Write2Log(pLayer.Name & " " & pWorkspace.PathName, False, lngDateTime, True, "", Nothing)
                                Write2Log("pDEMDataset Is Nothing " & CStr(pDEMDataset Is Nothing), False, -1, True, "", Nothing)
                            End If

                        End If

                        If pDEMDataset Is Nothing Then
                            If sHuclistFileMissing = "" Then sHuclistFileMissing = sIntersectedPoly Else sHuclistFileMissing = sHuclistFileMissing & ", " & sIntersectedPoly
                        Else
                            bStartpoint = True
                            pIDW = pDEMDataset.CreateDefaultRaster
                            'createfeaturelayer
                            Dim pRasterLayer As IRasterLayer
                            pRasterLayer = New RasterLayerClass
                            pRasterLayer.CreateFromDataset(pDEMDataset)
                            ' The cell size comes from the first raster found; 10 is used if
                            ' MeanCellSize cannot be read.
                            If dCellSize = 0 Then
                                Dim pIdentify As IIdentify = pRasterLayer
                                Dim pRasterProps As IRasterProps = CType(pIDW, IGeoDataset)
                                Try
                                    dCellSize = pRasterProps.MeanCellSize.X
                                Catch ex As Exception
                                    dCellSize = 10
                                End Try
                            End If
                            If (lDebugLevel And 8) = 8 Then
                                Write2Log("before insert point " & lPoint.Count, True, lngDateTime, True, "", Nothing)
                            End If

                            If dCellSize > 0 AndAlso Not bBreach Then
                                ' InsertPoints adds points between samples based on iIntervals and
                                ' the cell size, once only; later HUCs use the densified list.
                                lPoint = InsertPoints(pPolyline, lPoint, iIntervals, dCellSize)
                                bBreach = True
                            End If
                            ' The range 0 to Count-1 sends the whole point list to each HUC raster
                            ' in turn, not only the points inside that HUC.
                            GetPointElevations(lPoint, pRasterLayer, 0, lPoint.Count - 1, sMapUnits, dMapUnits)
                            ' Each HUC's raster objects are released before the next iteration
                            ' opens another workspace.
                            Marshal.ReleaseComObject(pRasterLayer) : pRasterLayer = Nothing
                            Marshal.ReleaseComObject(pIDW) : pIDW = Nothing
                            Marshal.ReleaseComObject(pDEMDataset) : pDEMDataset = Nothing
                        End If
                    End If
                    If pRasterWorkspace IsNot Nothing Then
                        Marshal.ReleaseComObject(pRasterWorkspace) : pRasterWorkspace = Nothing : pWorkspace = Nothing
                    End If
                Next
                ' When no HUC yielded an FDR raster, the message lists the missing HUCs and
                ' lPointElev is cleared, so callers get no profile.
                If Not bStartpoint Then
                    ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "Supporting data not available for HUC(s) " & sHuclistFileMissing & ".", True)
                    ApConfigBasic.HashtableAddValue(htParams, "lPointElev", Nothing, True)
                    Return htParams
                End If

                ' Sampled X/Y were in the data-source reference and are moved back to the map
                ' reference. A point whose projection fails keeps its data-source coordinates, and
                ' stations S are not recomputed.
                If bNeedProjection Then
                    For i = 0 To lPoint.Count - 1
                        Try
                            Dim pPointElev As PointElev = lPoint(i)
                            Dim pPointStart As IPoint
                            pPointStart = New PointClass
                            pPointStart.X = pPointElev.X : pPointStart.Y = pPointElev.Y
                            pPointStart.SpatialReference = pDataSourcesSR
                            pPointStart = CType(ApHydro.GeometryHelper.projectGeo(CType(pPointStart, IGeometry2), pOrgMapSR, "", ""), IPoint)
                            pPointElev.X = pPointStart.X : pPointElev.Y = pPointStart.Y
                        Catch
                        End Try
                    Next
                End If
            End If

            ' An empty list is stored as Nothing, so callers test lPointElev for Nothing rather
            ' than for a count of zero.
            pntCount = lPoint.Count
            If pntCount = 0 Then
                lPoint = Nothing
            End If
            ApConfigBasic.HashtableAddValue(htParams, "lPointElev", lPoint, True)

            Return htParams
        Catch ex As Exception
            ' The error is logged and its message stored under RETURNMSG; htParams is then
            ' returned with whatever entries were added before the failure.
            Write2Log("doZProfile: " & ex.ToString(), False, -1, True, "", Nothing)
            sErrMsg = ex.Message
            ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", sErrMsg, True)
        Finally
            If Not pFeatureCursor Is Nothing Then
                Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
            If Not (pRasterWorkspace Is Nothing) Then
                Marshal.ReleaseComObject(pRasterWorkspace) : pRasterWorkspace = Nothing
            End If
            ' A full garbage collection follows the COM releases to free the remaining raster and
            ' cursor wrappers.
            System.GC.Collect()
        End Try
        Return htParams
    End Function
End Class
