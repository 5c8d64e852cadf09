' Finds where a point meets a linear reference network and assembles the network lines that a
' trace returns from there. Every result and error message is written into the parameter
' hashtable, which is then returned. The point is first snapped to the nearest network line inside
' a search buffer. When no line lies in the buffer, a path is followed down a flow direction
' raster from the point and handed to GetLine2River to choose the line it joins. TraceUpstream1
' and GetNetFeaturesForNHDTrace then give an ordered array of line OIDs, from which the function
' builds a pipe-delimited attribute table, one combined trace polyline in map coordinates and a
' sorted trace path cursor. Workspaces and layers come from XML configuration and from htParams,
' and the Finally block releases cursors, the workspace and the network.
Imports System.Xml
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.NetworkAnalysis
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro


Partial Public Class ApConfigImpact
    Inherits ApConfig
    ''' <summary>
    ''' htParams is both input and output: the same table is returned on every path, with RETURNMSG
    ''' holding the reason when a step stops early. bNeedProjection decides whether the raster path
    ''' is reprojected into the network coordinate system, and it can also switch on reprojection of
    ''' the intersect point at the end.
    ''' </summary>
    Public Shared Function doRaindropTrace(ByVal pPoint As IPoint, ByVal pMap As IMap, ByVal bNeedProjection As Boolean, ByVal htParams As Hashtable) As Hashtable
        Dim pNHDNetwork As ESRI.ArcGIS.Geodatabase.IGeometricNetwork
        Dim pFLayer As IFeatureLayer
        Dim pNHDFC As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim pStartEids As IEnumNetEID
        Dim pEndEids As IEnumNetEID
        Dim pWeightEIDs As IEnumNetEID
        Dim pHeapEids As IEnumNetEID
        Dim dSearchRadiusGeo As Double
        Dim pNewHtable As Hashtable
        Dim pMapProjection As ISpatialReference2 = Nothing
        Dim pNHDProjection As ISpatialReference2
        Dim sDatapath As String
        Dim sLogMsg As String
        Dim pNHDFCursor As IFeatureCursor
        Dim bFound As Boolean
        Dim dDistanceAlongLine As Double
        Dim dIntersect2LineDistance As Double
        Dim bOnLine As Boolean
        Dim pMapIntersectPoint As IPoint
        Dim dIntersectDistance As Double
        Dim pIntersectPoints As ESRI.ArcGIS.Geometry.IPointCollection
        Dim ipReachCode As ApField
        Dim intersectPoint As ESRI.ArcGIS.Geometry.IPoint
        Dim lFCID As Integer
        Dim pProjectedPoint As IPoint
        Dim sHucCode As String
        Dim pArchsDB As IFeatureWorkspace
        Dim pFCursor As IFeatureCursor
        Dim lRiverEIDArray() As Integer
        Dim pMultiPoint As IPointCollection
        Dim pHydroCursor As IFeatureCursor
        Dim cufeature As IFeature
        Dim sRowarr As System.Text.StringBuilder
        Dim pForwardNetLine As IPolyline
        Dim dIntersectMeasure As Double = 0
        Dim bReachCodeExisits As Boolean = False
        Dim sReach As String = ""
        Dim bProjected As Boolean = False
        ' -1 means no network line has been matched yet. The raster branch checks this value
        ' before it looks up a junction, and ends the function when it is still -1.
        Dim lNetLineCEID As Integer = -1
        Try
            Dim strMsg As String
            Dim strLogMsg As String
            Dim pNHDNetworkDS As IDataset
            Dim pNHDDS As IDataset
            Dim pNHDWorkspace As IWorkspace
            Dim pNHDGeoDS As IGeoDataset
            Dim pGeoDS As IGeoDataset
            Dim pReturnHtable As Hashtable
            Dim dSearchTolScale As Double
            Dim dSearchRadius As Double
            Dim pMapProjection2 As ISpatialReference2 = Nothing
            Dim pHucProjection As ISpatialReference2
            Dim pPMProjection As ISpatialReference2
            Dim pIntersect2Line As IPoint
            Dim pNHDFeature As IFeature
            Dim hucNameField As ApField
            Dim sProjectedCoordSytem As String
            Dim lCurrentEID As Integer
            Dim sValue As String
            Dim pcuLayer As ApLayer
            Dim pCUFClass As IFeatureClass
            Dim sCurrentAttributes As String
            Dim sLayerPath As String
            Dim pRasterWS As IRasterWorkspace
            Dim pFlowDirRasterDS As IRasterDataset
            Dim pFlowDirRaster As IRaster
            Dim pStartPointToPoly As IPointCollection
            Dim pConPolyLine As IGeometryCollection
            Dim pConIntersectLine As IPolyline
            Dim pPointCollection As IPointCollection
            Dim myPoint As IPoint
            Dim myPoint2 As IPoint
            Dim jPoint As IPoint
            Dim iTraceResult As Integer
            Dim cutracepathcursor As ICursor
            Dim pRasterLine As ESRI.ArcGIS.Geometry.IPolyline
            Dim pTraceLine As ESRI.ArcGIS.Geometry.IPolyline
            Dim myPointCollection As IPointCollection
            Dim pForwardNetPolyline As IPolyline
            Dim vi As Integer

            pReturnHtable = New Hashtable
            Dim apProgWorkMgr As ApProgworkMgr = ApConfigWork.apProgMgr
            Dim pUtils As ApUtilsGen = apProgWorkMgr.pUtils

            Dim pMapExtent As IEnvelope = CType(pMap, IActiveView).Extent

            ' The GetFunctionParam lookups below that pass sConfigNodeName read this node. The
            ' NHDTrace layer lookups always read the ArcHydroTools.xml node instead.
            Dim sConfigNodeName As String = ApConfig.ConfigNodeName(ApConfigBasic.HashtableGetString(htParams, "XMLCONFIG", ""))

            ' The tolerance comes first from SearchTolScale, then from one eightieth of the map
            ' extent width, then from the fixed 5. For example, an extent 4000 units wide gives
            ' 50.
            Try
                dSearchTolScale = CDbl(ApConfigBasic.HashtableGetValue(htParams, "SearchTolScale", "", True))
            Catch ex As Exception
                Try
                    dSearchTolScale = pMapExtent.Width / 80
                Catch ex2 As Exception
                    dSearchTolScale = 5
                End Try
            End Try

            'Get name of the networkset
            Dim sNetworkName As String

            sNetworkName = ApConfigBasic.HashtableGetValue(htParams, "NetworkName", "", True)
            If sNetworkName = "" Then
                sNetworkName = apProgWorkMgr.GetFunctionParam(sConfigNodeName, "NHDTrace", K_NHDNETWORK, "", "")
            End If
            If sNetworkName = "" Then
                strLogMsg = "The name of the network to trace is not defined in the configuration XML."
                ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", strLogMsg, True)
                doRaindropTrace = htParams
                Exit Function
            End If

            Dim customFunctionNode As String
            Dim pcFunctionNode As XmlNode

            ' When a custom function node is given, DataPath and the network layers node are read
            ' by XPath under that node instead of through the configuration helpers.
            customFunctionNode = Trim(ApConfigBasic.HashtableGetString(htParams, K_CUSTOMFUNCTIONNODE, ""))
            If customFunctionNode <> "" Then
                pcFunctionNode = apProgWorkMgr.XMLMgr.GetNodeByName(customFunctionNode & "/ApFunction[@TagName='GlobalPointDelineation']/DataPath", Nothing)
                If pcFunctionNode IsNot Nothing Then
                    sDatapath = pcFunctionNode.InnerText
                End If
            Else
                sDatapath = apProgWorkMgr.GetFunctionParam(sConfigNodeName, "GlobalPointDelineation", "DataPath", "", "")
            End If

            ' The path is forced to end in a backslash, so "Data" becomes "Data\". The copy in
            ' sProjectedCoordSytem is later the base folder for the raster workspace path.
            sDatapath = IIf(Right(sDatapath, 1) = "\", sDatapath, sDatapath & "\")
            sProjectedCoordSytem = sDatapath
            ApConfigBasic.HashtableAddValue(htParams, "DataPath", sDatapath, False)

            ' sDatapath is reused here for the global data path. Later error messages report
            ' whichever value it holds at that moment.
            sDatapath = apProgWorkMgr.GetFunctionParam(sConfigNodeName, "GlobalPointDelineation", "GlobalDataPath", "", "")
            Dim pGlobalFWS As IFeatureWorkspace
            pGlobalFWS = apProgWorkMgr.pUtils.OpenFeatureWorkspace(sDatapath)
            If pGlobalFWS Is Nothing Then
                strMsg = "Cannot load global workspace from datapath: " & sDatapath
                ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", strMsg, False)
                ' GoTo ErrorHandler jumps to the label at the end of the Try body. This skips
                ' every output key, but Finally still runs and htParams is still returned.
                GoTo ErrorHandler
            Else
                ApConfigBasic.HashtableAddValue(htParams, "GlobalDataPath", pGlobalFWS, False)
            End If
            Dim pLayersNode As XmlNode
            Dim pApLayers As ApLayers
            If customFunctionNode <> "" Then
                ' The XPath picks the layers node whose TagName equals the network name, so each
                ' network has its own layer list.
                pLayersNode = apProgWorkMgr.XMLMgr.GetNodeByName(customFunctionNode & "/ApFunction[@TagName='NHDTrace']/" & K_LayersNode & "[@TagName='" & sNetworkName & "']", Nothing)
            Else
                pLayersNode = apProgWorkMgr.GetFunctionParamNode(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "NHDTrace", K_LayersNode & "[@TagName='" & sNetworkName & "']", "", "")
            End If
            If pLayersNode Is Nothing Then
                strMsg = "NetworkLayers node for network " & sNetworkName & " not found."
                ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", strMsg, False)
                GoTo ErrorHandler
            Else
                pApLayers = apProgWorkMgr.GetApLayers(pLayersNode, "TagName")
            End If
            Dim pApNetLayer As ApLayer
            ' The LinearRefLayer entry names the line feature class that is searched, traced and
            ' tabulated. Its field list also defines the output columns.
            pApNetLayer = pApLayers.GetApLayerByTagName("LinearRefLayer")

            Dim pGlobalLayers As ApLayers
            Dim pHucPoly As ApLayer

            ' A NetworkPoly layer in GLOBALLAYERS takes precedence, and the network's own layer
            ' list is the fallback.
            pGlobalLayers = ApConfigBasic.HashtableGetValue(htParams, "GLOBALLAYERS", Nothing, True)
            If Not pGlobalLayers Is Nothing Then
                pHucPoly = pGlobalLayers.GetApLayerByTagName("NetworkPoly")
            End If
            If pHucPoly Is Nothing Then
                pHucPoly = pApLayers.GetApLayerByTagName("NetworkPoly")
            End If
            If Not pHucPoly Is Nothing Then
                Dim pFC As IFeatureClass
                Dim sLayerName As String

                sLayerName = pHucPoly.Name
                pFLayer = pUtils.GetpLayerByDatasetName(pMap, sLayerName, "")
                If Not pFLayer Is Nothing Then
                    If pFLayer.Valid Then
                        Try
                            pFC = pFLayer.FeatureClass
                            pHucPoly.Fields.UpdateFieldsIndex(pFC)
                            hucNameField = pHucPoly.Fields.GetApFieldByTagName("Name")
                            If hucNameField Is Nothing Then
                                Write2Log("Name field not found in " & pFC.AliasName & ".", False, -1, True, "", Nothing)
                            End If

                            If Not pFC Is Nothing Then
                                pGeoDS = pFC
                                ' A point without a spatial reference is given the map's
                                ' reference. This changes the caller's point object.
                                If pPoint.SpatialReference Is Nothing Then
                                    pPoint.SpatialReference = pMap.SpatialReference
                                End If
                                If Not pPoint.SpatialReference Is Nothing And Not pGeoDS.SpatialReference Is Nothing Then
                                    pMapProjection2 = pPoint.SpatialReference
                                    pHucProjection = pGeoDS.SpatialReference
                                    ' Coordinate systems are compared by name only. Projection
                                    ' works on a new point, so the caller's point keeps its
                                    ' coordinates.
                                    If pMapProjection2.Name <> pHucProjection.Name Then
                                        pProjectedPoint = New Point
                                        pProjectedPoint.PutCoords(pPoint.X, pPoint.Y)
                                        pProjectedPoint.SpatialReference = pMapProjection2
                                        GeometryHelper.projectGeo(CType(pProjectedPoint, IGeometry2), pHucProjection, "", "")
                                    End If
                                End If
                                If pProjectedPoint Is Nothing Then
                                    pProjectedPoint = pPoint
                                End If
                                ' getHucIndex returns the Name value of the polygon holding the
                                ' point. When non-empty, it becomes both the folder and the
                                ' geodatabase name for the network data.
                                sHucCode = getHucIndex(pProjectedPoint, pFC, hucNameField.index)
                            End If

                        Catch ex As Exception
                            Write2Log("doRaindropTrace: " & ex.ToString, False, -1, True, "", Nothing)
                        End Try
                    End If
                End If
            End If

            ' With a code, the line feature class is opened from a workspace specific to that
            ' code. Without one, it is taken from the layer of the same name in the map.
            If sHucCode <> "" Then
                If customFunctionNode <> "" Then
                    pcFunctionNode = apProgWorkMgr.XMLMgr.GetNodeByName(customFunctionNode & "/ApFunction[@TagName='NHDTrace']/" & K_LayersNode & "[@TagName='" & sNetworkName & "']/DataPath", Nothing)
                    sDatapath = pcFunctionNode.InnerText
                Else
                    sDatapath = apProgWorkMgr.GetFunctionParam(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "NHDTrace", K_LayersNode & "[@TagName='" & sNetworkName & "']/DataPath", "", "")
                End If
                sDatapath = IIf(Right(sDatapath, 1) = "\", sDatapath, sDatapath & "\")
                Dim sFgdb As String
                ' For a code of 0101 this gives DataPath plus "0101\0101.gdb". A personal
                ' geodatabase of the same name with an .mdb extension is tried when the file
                ' geodatabase does not open.
                sFgdb = sDatapath & sHucCode & "\" & sHucCode & ".gdb"
                Dim pFWS As IWorkspace2
                pFWS = apProgWorkMgr.pUtils.Try2OpenFileGDB(sFgdb, 0)
                If pFWS Is Nothing Then
                    sFgdb = sDatapath & sHucCode & "\" & sHucCode & ".mdb"
                    pArchsDB = apProgWorkMgr.pUtils.OpenAccessWorkSpace(sFgdb, 0)
                Else
                    pArchsDB = pFWS
                End If
                If pArchsDB Is Nothing Then
                    strMsg = "Network workspace " & sFgdb & " is not valid."
                    ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", strMsg, False)
                    doRaindropTrace = htParams
                    Exit Function
                Else
                    ' An exception here is swallowed, leaving pNHDFC as Nothing so that the check
                    ' below reports the missing layer.
                    Try
                        pNHDFC = apProgWorkMgr.pUtils.OpenFeatureClass(pArchsDB, Trim(pApNetLayer.Name))
                        If Not pNHDFC Is Nothing Then
                            ApConfigBasic.HashtableAddValue(pNewHtable, pApNetLayer.Name, pNHDFC, False)
                        Else
                            strMsg = "Linear reference layer " & pApNetLayer.Name & " not found in workspace " & sFgdb & "."
                            ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", strMsg, False)
                            doRaindropTrace = htParams
                            Exit Function
                        End If
                    Catch ex As Exception
                    End Try
                End If
            Else
                If Not pApNetLayer Is Nothing Then
                    pFLayer = pUtils.GetpLayerByDatasetName(pMap, pApNetLayer.Name, "")
                End If
                If Not pFLayer Is Nothing Then
                    If pFLayer.Valid Then
                        pNHDFC = pFLayer.FeatureClass
                    End If
                End If
            End If
            If pNHDFC Is Nothing Then
                strMsg = "Linear reference layer " & pApNetLayer.Name & " not found."
                ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", strMsg, False)
                doRaindropTrace = htParams
                Exit Function
            End If

            'Open the network dataset
            If Not pNHDFC Is Nothing Then
                pNHDDS = pNHDFC
                pNHDWorkspace = pNHDDS.Workspace
                ' The geometric network is looked up by the network name in the same workspace as
                ' the line feature class. lFCID is the class ID that TraceUpstream1 receives with
                ' the starting OID.
                pNHDNetworkDS = ApConfig.GetpDataset(pNHDWorkspace, sNetworkName, ESRI.ArcGIS.Geodatabase.esriDatasetType.esriDTAny)
                If Not pNHDNetworkDS Is Nothing Then
                    Try
                        pNHDNetwork = pNHDNetworkDS
                        lFCID = pNHDFC.ObjectClassID
                    Catch ex As Exception
                        Write2Log(ex.ToString & ", " & pNHDWorkspace.PathName, False, -1, True, "", Nothing)
                    End Try
                End If

                pNHDGeoDS = pNHDFC
                pNHDProjection = pNHDGeoDS.SpatialReference
                If Not pMap Is Nothing Then
                    'Get the map projection
                    pMapProjection = pMap.SpatialReference
                End If

                ' The point's own spatial reference is preferred, and the map's reference is the
                ' fallback.
                pMapProjection2 = pPoint.SpatialReference
                If pMapProjection2 Is Nothing Then pMapProjection2 = pMapProjection

                If Not pNHDProjection Is Nothing And Not pMapProjection2.Name Is Nothing Then
                    If pNHDProjection.Name <> pMapProjection2.Name Then
                        bProjected = True
                    End If
                End If
                ' intersectPoint is the point in network coordinates. When the names match, it is
                ' the caller's point object itself rather than a copy.
                If bProjected Then
                    If pMapProjection2.Name <> pNHDProjection.Name Then
                        intersectPoint = New Point
                        intersectPoint.PutCoords(pPoint.X, pPoint.Y)
                        intersectPoint.SpatialReference = pMapProjection2
                        GeometryHelper.projectGeo(CType(intersectPoint, IGeometry2), pNHDProjection, "", "")
                    End If
                End If
                If intersectPoint Is Nothing Then
                    intersectPoint = pPoint
                End If
                ' Reach codes are read only when the LinearRefCode tag maps to a column that
                ' exists in the opened feature class.
                pApNetLayer.Fields.UpdateFieldsIndex(pNHDFC)
                ipReachCode = pApNetLayer.Fields.GetApFieldByTagName("LinearRefCode")
                If Not ipReachCode Is Nothing AndAlso ipReachCode.index >= 0 Then
                    bReachCodeExisits = True
                Else
                    bReachCodeExisits = False
                End If

                ' The buffer centre is a new point carrying only X and Y from intersectPoint.
                pIntersect2Line = New Point

                pIntersect2Line.X = intersectPoint.X
                pIntersect2Line.Y = intersectPoint.Y
                Dim pNetLineTopoLogicalOperator As ITopologicalOperator
                pNetLineTopoLogicalOperator = CType(pIntersect2Line, ITopologicalOperator)

                dSearchRadius = dSearchTolScale
                dSearchRadiusGeo = dSearchTolScale

                pNHDGeoDS = pNHDFC
                pNHDProjection = pNHDGeoDS.SpatialReference
                ' SearchTolScaleGeo defaults to 0.05 and competes with SearchTolScale for the
                ' trace tolerance further down.
                Try
                    dSearchRadiusGeo = CDbl(ApConfigBasic.HashtableGetValue(htParams, "SearchTolScaleGeo", "", True))
                Catch ex As Exception
                    dSearchRadiusGeo = 0.05
                End Try
                ' When the network is geographic but the point is not, the tolerance in point
                ' units is turned into degrees. A copy of the point is shifted east by the
                ' tolerance and projected, and the line from intersectPoint to it is measured.
                ' When the point is also geographic, both radii become a fixed 0.00005. For a
                ' projected network, the radius stays at dSearchTolScale.
                If TypeOf pNHDProjection Is IGeographicCoordinateSystem Or TypeOf pNHDProjection Is IGeographicCoordinateSystem2 Then
                    If Not TypeOf pPoint.SpatialReference Is IGeographicCoordinateSystem And Not TypeOf pMapProjection2 Is IGeographicCoordinateSystem2 Then
                        Dim prGeoPoint As IPoint
                        prGeoPoint = New Point
                        prGeoPoint.PutCoords(pPoint.X + dSearchTolScale, pPoint.Y)
                        prGeoPoint.SpatialReference = pMapProjection2
                        GeometryHelper.projectGeo(CType(prGeoPoint, IGeometry2), pNHDProjection, "", "")

                        Dim prGeoLine As IPolyline
                        prGeoLine = New Polyline()
                        prGeoLine.SpatialReference = pNHDProjection
                        prGeoLine.FromPoint = intersectPoint
                        prGeoLine.ToPoint = prGeoPoint

                        If Not prGeoLine Is Nothing Then
                            If Not prGeoLine.IsEmpty Then
                                dSearchRadius = prGeoLine.Length
                            End If
                        End If

                        Try
                            dSearchRadiusGeo = CDbl(ApConfigBasic.HashtableGetValue(htParams, "SearchTolScaleGeo", "", True))
                        Catch ex As Exception
                            dSearchRadiusGeo = 0.05
                        End Try

                    Else
                        dSearchRadiusGeo = 0.00005
                        dSearchRadius = 0.00005
                    End If
                End If

                Dim pBuffer As IGeometry
                pBuffer = pNetLineTopoLogicalOperator.Buffer(dSearchRadius)

                Dim pSpatialFilter As ISpatialFilter
                pSpatialFilter = New SpatialFilter
                pSpatialFilter.GeometryField = pNHDFC.ShapeFieldName
                ' Intersects selects any line touching the buffer, including a line lying wholly
                ' inside it.
                pSpatialFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                pSpatialFilter.Geometry = pBuffer

                Dim lFCount As Integer
                ' A zero count sends the function down the flow direction raster branch instead of
                ' the nearest-line search.
                lFCount = pNHDFC.FeatureCount(pSpatialFilter)
                dIntersectDistance = Double.MaxValue
                If lFCount > 0 Then
                    bFound = True
                    Dim pNHDLine As ESRI.ArcGIS.Geometry.IPolyline
                    Try
                        pNHDFCursor = pNHDFC.Search(pSpatialFilter, False)
                        pNHDFeature = pNHDFCursor.NextFeature
                        While Not pNHDFeature Is Nothing
                            pNHDLine = CType(pNHDFeature.Shape, ESRI.ArcGIS.Geometry.IPolyline)
                            pIntersect2Line = New Point
                            ' With asRatio False, dDistanceAlongLine is in map units.
                            ' pIntersect2Line receives the nearest point on the line, and
                            ' dIntersect2LineDistance receives its distance from intersectPoint.
                            pNHDLine.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, intersectPoint, False, pIntersect2Line, dDistanceAlongLine, dIntersect2LineDistance, bOnLine)
                            If dIntersect2LineDistance < dIntersectDistance Then
                                dIntersectDistance = dIntersect2LineDistance
                                ' Only X, Y and M are copied. The copy has no spatial reference
                                ' until one is assigned just before it is projected at the end.
                                Dim pPoint0 As IPoint
                                pPoint0 = New Point
                                pPoint0.X = pIntersect2Line.X
                                pPoint0.Y = pIntersect2Line.Y
                                pPoint0.M = pIntersect2Line.M
                                pMapIntersectPoint = pPoint0
                                ' This OID is the starting edge for the trace, and it is the
                                ' slot-zero line whose geometry is cut at the snapped point.
                                lNetLineCEID = pNHDFeature.OID
                                If bReachCodeExisits Then
                                    sReach = "" & pNHDFeature.Value(ipReachCode.index)
                                End If
                            End If
                            pNHDFeature = pNHDFCursor.NextFeature
                        End While
                    Catch ex As Exception
                        ' A failure while reading lines clears bFound, so the raster branch runs
                        ' instead.
                        bFound = False
                    End Try
                Else
                    bFound = False
                End If
            Else
                Write2Log(pApNetLayer.Name & " is not found in the map.", False, -1, True, "", Nothing)
            End If

            Dim blnIsUpstreamNetTrace As Boolean = False
            ' bBypassTrace is fixed at True, so the junction lookups guarded by it always run.
            Dim bBypassTrace As Boolean = True
            Dim ipJunction As Integer = -1
            If bFound Then
                If bBypassTrace Then
                    jPoint = New Point

                    ' The trace starts from the network junction at the ToPoint of the matched
                    ' line. JunctionElement returns the element found at that location.
                    jPoint = CType(pNHDFC.GetFeature(lNetLineCEID).ShapeCopy, ESRI.ArcGIS.Geometry.IPolyline).ToPoint
                    ipJunction = pNHDNetwork.JunctionElement(jPoint)
                End If
            End If

            Dim searchtoUnit As Double
            ' The smaller of the two tolerances is passed to the trace. For example, 50 and 0.05
            ' give 0.05.
            searchtoUnit = IIf(dSearchTolScale < dSearchRadiusGeo, dSearchTolScale, dSearchRadiusGeo)

            If Not bFound Then
                If Not pGlobalLayers Is Nothing Then
                    pcuLayer = pGlobalLayers.GetApLayerByTagName("CUPolygon")
                    ' With global layers present, the CU polygon class comes from its map layer.
                    ' Otherwise, the GlobalLayers node is read from configuration and the class is
                    ' opened in the global workspace.
                    pCUFClass = CType(pcuLayer.pLayer, IFeatureLayer).FeatureClass
                Else
                    pLayersNode = apProgWorkMgr.GetFunctionParamNode(sConfigNodeName, "GlobalPointDelineation", K_LayersNode & "[@TagName='GlobalLayers']", "", "")
                    If pLayersNode IsNot Nothing Then
                        pGlobalLayers = apProgWorkMgr.GetApLayers(pLayersNode, "TagName")
                    End If
                    pcuLayer = pGlobalLayers.GetApLayerByTagName("CUPolygon")
                    pCUFClass = apProgWorkMgr.pUtils.OpenFeatureClass(pGlobalFWS, Trim(pcuLayer.Name))
                End If
                If pCUFClass Is Nothing Then
                    ApConfigBasic.HashtableAddValue(htParams, "CUPolygon_ERR", "Cannot find " & pcuLayer.Name & " from " & sDatapath, False)
                    ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "Cannot find " & pcuLayer.Name & " from " & sDatapath, False)
                    Write2Log("CUPolygon_ERR Cannot find " & pcuLayer.Name & " from " & sDatapath, True, -1, True, "", Nothing)
                    GoTo ErrorHandler
                End If
                pGeoDS = pCUFClass
                pPMProjection = pGeoDS.SpatialReference
                pcuLayer.Fields.UpdateFieldsIndex(pCUFClass)
                hucNameField = pcuLayer.Fields.GetApFieldByName("Name")
                ApConfigBasic.HashtableAddValue(htParams, "CUPolygon", pCUFClass, False)

                pMapProjection2 = pPoint.SpatialReference
                If Not pMapProjection2 Is Nothing And Not pPMProjection Is Nothing Then
                    If pMapProjection2.Name <> pPMProjection.Name Then
                        ' From here on, pPoint is in the CU polygon coordinate system. This is the
                        ' point that seeds the raster path.
                        pPoint = doProjection(pPoint, pPMProjection, pMapProjection2, htParams("FromProjectionText"), sLogMsg)
                    End If
                End If
                ' The Name value of the polygon under the point names a subfolder under DataPath.
                ' For example, DataPath "Data\" and value "R12" give the raster workspace
                ' "Data\R12".
                sCurrentAttributes = getHucIndex(pPoint, pCUFClass, hucNameField.index)

                If Trim(sCurrentAttributes) = "" Then
                    ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "HUC Polygon not found.", False)
                    GoTo ErrorHandler
                Else
                    sLayerPath = sProjectedCoordSytem & sCurrentAttributes
                End If

                pRasterWS = apProgWorkMgr.pUtils.OpenRasterWorkspace(sLayerPath)
                If pRasterWS Is Nothing Then
                    ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "Raster workspace " & sLayerPath & " not found.", True)
                    GoTo ErrorHandler
                End If
                Dim ipRasterDS2 As IWorkspace
                ipRasterDS2 = CType(pRasterWS, IWorkspace)
                pFlowDirRasterDS = apProgWorkMgr.pUtils.OpenRasterDataset("Fdr", ipRasterDS2.PathName, pRasterWS)
                If pFlowDirRasterDS Is Nothing Then
                    ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "Fdr not found in " & ipRasterDS2.PathName & ".", True)
                    GoTo ErrorHandler
                End If

                If Not pFlowDirRasterDS Is Nothing Then
                    pFlowDirRaster = pFlowDirRasterDS.CreateDefaultRaster
                Else
                    Throw New ApplicationException("Problem with flowdirection layer.")
                End If

                pStartPointToPoly = New Multipoint
                pStartPointToPoly.AddPoint(pPoint)

                ' The same Fdr raster serves as both the cost distance and the backlink input. As
                ' a result, the path follows the cell-to-cell directions stored in Fdr away from
                ' the start point.
                pConPolyLine = CType(New RasterDistanceOp, IDistanceOp).CostPathAsPolyline(pStartPointToPoly, pFlowDirRaster, pFlowDirRaster)

                If Not pConPolyLine Is Nothing AndAlso pConPolyLine.GeometryCount > 0 Then
                    ' Only the first geometry of the returned collection is used.
                    pConIntersectLine = pConPolyLine.Geometry(0)
                    Dim pNetPath As IPolyline

                    pGeoDS = pNHDFC
                    pNHDProjection = pGeoDS.SpatialReference
                    pGeoDS = pCUFClass
                    pPMProjection = pGeoDS.SpatialReference
                    ' Projection into network coordinates happens only when requested and when the
                    ' names differ. The projectGeo result is kept in pNetPath.
                    If bNeedProjection Then
                        If Not pNHDProjection Is Nothing Then
                            If pPMProjection.Name <> pNHDProjection.Name Then
                                pConIntersectLine.SpatialReference = pPMProjection
                                pNetPath = GeometryHelper.projectGeo(CType(pConIntersectLine, IGeometry2), pNHDProjection, "", "")
                            End If
                        End If
                    End If
                    ' GetLine2River receives the reach code column index only when that column
                    ' exists, and -1 otherwise. It also receives the intersect point, distance,
                    ' reach code and line OID variables.
                    If bReachCodeExisits Then
                        pConIntersectLine = GetLine2River(pNHDFC, pConIntersectLine, pMapIntersectPoint, dIntersectDistance, ipReachCode.index, sReach, pIntersectPoints, lNetLineCEID)
                    Else
                        pConIntersectLine = GetLine2River(pNHDFC, pConIntersectLine, pMapIntersectPoint, dIntersectDistance, -1, sReach, pIntersectPoints, lNetLineCEID)
                    End If
                    If Not pConIntersectLine Is Nothing Then
                        ' The path vertices are rebuilt into a Z-aware polyline with Z set to 0.
                        ' Only X and Y are carried over from each source vertex.
                        pMultiPoint = New Polyline
                        CType(pMultiPoint, IZAware).ZAware = True
                        pPointCollection = pConIntersectLine
                        For i = 0 To pPointCollection.PointCount - 1

                            myPoint2 = pPointCollection.Point(i)
                            myPoint = New Point()
                            myPoint.X = myPoint2.X
                            myPoint.Y = myPoint2.Y

                            myPoint.Z = 0
                            pMultiPoint.AddPoint(myPoint)

                        Next
                    End If
                    If bBypassTrace Then
                        jPoint = New Point
                        ' After the raster branch, lNetLineCEID must name a network line for the
                        ' junction lookup. If it is still -1, the function returns with a message.
                        If lNetLineCEID <> -1 Then
                            jPoint = CType(pNHDFC.GetFeature(lNetLineCEID).ShapeCopy, ESRI.ArcGIS.Geometry.IPolyline).ToPoint
                            ipJunction = pNHDNetwork.JunctionElement(jPoint)
                        Else
                            ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "No network line feature class has been found for this trace.", True)
                            doRaindropTrace = htParams
                            Exit Function
                        End If
                    End If
                End If
            End If

            ' After this call, pEndEids and blnIsUpstreamNetTrace are what
            ' GetNetFeaturesForNHDTrace reads. The flag also decides how lRiverEIDArray is laid
            ' out below.
            iTraceResult = TraceUpstream1(pNHDNetwork, lFCID, lNetLineCEID, pMap, ESRI.ArcGIS.NetworkAnalysis.esriFlowMethod.esriFMUpstream, ESRI.ArcGIS.NetworkAnalysis.esriFlowElements.esriFEJunctionsAndEdges, searchtoUnit, pStartEids, pEndEids, pWeightEIDs, pHeapEids, ipJunction, blnIsUpstreamNetTrace)
            Dim netReturnLineArrayList As System.Collections.Hashtable
            netReturnLineArrayList = GetNetFeaturesForNHDTrace(pNHDNetwork, pEndEids, pNHDFC, False, blnIsUpstreamNetTrace)

            If Not netReturnLineArrayList Is Nothing Then
                If netReturnLineArrayList.Values.Count > 0 Then
                    If blnIsUpstreamNetTrace = True Then
                        ' ReDim takes an upper bound, so with the flag set there are Count+1
                        ' slots, and slot 0 is preset to the starting line. Without the flag there
                        ' are exactly Count slots. Either way, each entry's string key is parsed
                        ' as its slot index.
                        ReDim lRiverEIDArray(netReturnLineArrayList.Values.Count)
                        lRiverEIDArray(0) = lNetLineCEID
                    Else
                        ReDim lRiverEIDArray(netReturnLineArrayList.Values.Count - 1)
                    End If
                    For Each sValue In netReturnLineArrayList.Keys
                        lCurrentEID = CInt(netReturnLineArrayList.Item(sValue))
                        lRiverEIDArray(Int(sValue)) = lCurrentEID
                    Next
                End If
            End If
            ' The array is still Nothing when the trace returned no table or an empty one.
            If lRiverEIDArray Is Nothing Then
                'may be a geometric network does not work 
                ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "Trace does not return any feature.", False)
                doRaindropTrace = htParams
                Exit Function
            End If
            Dim lastLineID As Integer
            ' The line in the last slot supplies the COMID used to find the matching feature in
            ' the CU impact trace layer.
            lastLineID = lRiverEIDArray(lRiverEIDArray.Length - 1)
            Dim lineFeature As IFeature
            lineFeature = pNHDFC.GetFeature(lastLineID)
            Dim comID As String
            comID = lineFeature.Value(lineFeature.Fields.FindField("COMID"))

            Dim tablelayerName As String
            Dim pTableLayer As ApLayer
            tablelayerName = LN_CUIMPACTTRACE
            pTableLayer = pGlobalLayers.GetApLayerByTagName(tablelayerName)

            Dim pFClass As IFeatureClass
            Dim pField1 As ApField
            Dim hydroIDField As ApField
            Dim queryFilter As IQueryFilter

            pFLayer = pTableLayer.pLayer
            If Not pFLayer Is Nothing Then

                pFClass = pFLayer.FeatureClass
                pTableLayer.Fields.UpdateFieldsIndex(pFClass)
                pField1 = pTableLayer.Fields.GetApFieldByTagName("COMID")
                hydroIDField = pTableLayer.Fields.GetApFieldByTagName("HYDROID")
                queryFilter = New QueryFilter
                ' Values are concatenated without quotes, so this clause and the FEATUREID clause
                ' below compare numeric fields.
                queryFilter.WhereClause = pField1.Name & "=" & comID
                pHydroCursor = pFClass.Search(queryFilter, False)
                ' Only the first matching feature is used. Its HYDROID value selects rows in the
                ' trace path table, and its shape is appended to the trace line later.
                cufeature = pHydroCursor.NextFeature

                Dim streamOrderTable As ITable
                Dim tablelayerNameStreamOrder As String
                Dim pTableLayerStreamOrder As ApLayer

                If Not cufeature Is Nothing Then
                    Dim hportionvalue As String
                    hportionvalue = cufeature.Value(cufeature.Fields.FindField(hydroIDField.Name))

                    tablelayerNameStreamOrder = LN_CUTRACEPATHTABLE
                    pTableLayerStreamOrder = pGlobalLayers.GetApLayerByTagName(tablelayerNameStreamOrder)
                    streamOrderTable = pTableLayerStreamOrder.pTable

                    If Not streamOrderTable Is Nothing Then
                        Dim sequenceIDField As ApField
                        Dim featureIDField As ApField
                        Dim sortString As String

                        sequenceIDField = pTableLayerStreamOrder.Fields.GetApFieldByTagName(FN_SEQUENCEID)
                        featureIDField = pTableLayerStreamOrder.Fields.GetApFieldByTagName("FEATUREID")

                        ' Rows for the feature are sorted ascending by sequence ID. The cursor is
                        ' stored in htParams rather than released, so whoever reads
                        ' K_CUTRACEPATHCURSOR reads its rows.
                        sortString = sequenceIDField.Name
                        Dim tableNetTraceSort As ITableSort
                        tableNetTraceSort = New TableSort
                        queryFilter = New QueryFilter
                        queryFilter.WhereClause = featureIDField.Name & "=" & hportionvalue

                        tableNetTraceSort.Fields = sortString
                        tableNetTraceSort.Ascending(sortString) = True

                        tableNetTraceSort.QueryFilter = queryFilter
                        tableNetTraceSort.Table = streamOrderTable
                        tableNetTraceSort.Sort(Nothing)
                        cutracepathcursor = tableNetTraceSort.Rows
                        ApConfigBasic.HashtableAddValue(htParams, K_CUTRACEPATHCURSOR, cutracepathcursor, True)
                    End If
                End If
                If Not pHydroCursor Is Nothing Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pHydroCursor)
                    pHydroCursor = Nothing
                End If
            End If

            ' Rows are placed by their position in lRiverEIDArray, found with IndexOf below, not
            ' by the order the cursor returns them in.
            pFCursor = pNHDFC.GetFeatures(lRiverEIDArray, False)
            pNHDFeature = pFCursor.NextFeature()
            Dim strFieldNamse As String = ""

            'next make sure there is a consistent field list for the attribute table
            Dim cufields As ApFields
            ' The column list keeps only configured fields that exist in the first returned
            ' feature. htIndexfieldlist maps "0", "1" and so on to column indexes. For configured
            ' fields A, B and C with B absent, it maps "0" to A's index and "1" to C's index, and
            ' the header becomes "A|C|DISTANCE".
            cufields = pApNetLayer.Fields
            Dim fieldtag As String
            Dim htIndexfieldlist As Hashtable
            htIndexfieldlist = New Hashtable
            vi = 0
            For Each field As ApField In cufields.Values
                fieldtag = field.Name
                If pNHDFeature.Fields.FindField(fieldtag) > -1 Then
                    htIndexfieldlist.Add(CStr(vi), CStr(pNHDFeature.Fields.FindField(fieldtag)))
                    If strFieldNamse = "" Then
                        strFieldNamse = fieldtag
                    Else
                        strFieldNamse = strFieldNamse & "|" & fieldtag
                    End If
                    vi = vi + 1
                End If
            Next
            strFieldNamse = strFieldNamse & "|DISTANCE"

            Dim sFields() As String
            ' With an upper bound of Length there are Length+1 entries: the header sits at 0, and
            ' the row for array slot p sits at p+1.
            ReDim sFields(lRiverEIDArray.Length)
            sFields(0) = strFieldNamse
            myPointCollection = New Polyline
            CType(myPointCollection, IZAware).ZAware = True
            Dim pForwardNetLineArray As Hashtable
            pForwardNetLineArray = New Hashtable
            ' A distance of 0 stands for the snapped case. Only the raster branch overwrites it,
            ' with the map-unit length of its path.
            ApConfigBasic.HashtableAddValue(htParams, K_DISTTONETWORK, 0, True)

            ' The raster path goes first into the combined trace line. Its length is measured
            ' after projection into the map coordinate system.
            If Not pMultiPoint Is Nothing Then
                Dim pPolyline2 As IPolyline
                pPolyline2 = pMultiPoint
                pPolyline2.SpatialReference = pNHDProjection
                pPolyline2 = GeometryHelper.projectGeo(CType(pPolyline2, IGeometry2), pMapProjection, "", "")
                myPointCollection.AddPointCollection(pMultiPoint)
                ApConfigBasic.HashtableAddValue(htParams, K_DISTTONETWORK, pPolyline2.Length, True)
            End If

            While Not pNHDFeature Is Nothing
                For vi = 0 To htIndexfieldlist.Count - 1
                    ' The StringBuilder is created for each feature's first value and set to
                    ' Nothing after each row, so values are pipe-separated within one row only.
                    If sRowarr Is Nothing Then
                        sRowarr = New System.Text.StringBuilder

                        sRowarr.Append(pNHDFeature.Value(CInt(ApConfigBasic.HashtableGetString(htIndexfieldlist, CStr(vi), ""))))
                    Else
                        sRowarr.Append("|")
                        sRowarr.Append(pNHDFeature.Value(CInt(ApConfigBasic.HashtableGetString(htIndexfieldlist, CStr(vi), ""))))
                    End If
                Next
                pRasterLine = pNHDFeature.ShapeCopy
                ' IndexOf returns the first slot holding this OID. That slot decides both the row
                ' index and the order of the line in the combined trace.
                sValue = CStr(Array.IndexOf(lRiverEIDArray, pNHDFeature.OID))
                pForwardNetPolyline = New Polyline
                ' For slot 0, the starting line, asRatio True makes dDistanceAlongLine a fraction
                ' from 0 to 1. GetSubcurve then keeps the part from the snapped point to the
                ' line's end; a snap at 0.4 keeps the last 60 percent. Lines in other slots are
                ' kept whole.
                If CInt(sValue) = 0 Then
                    Dim pNetCurrentPoint As IPoint
                    pNetCurrentPoint = New Point
                    pRasterLine.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pMapIntersectPoint, True, pNetCurrentPoint, dDistanceAlongLine, dIntersect2LineDistance, bOnLine)
                    pRasterLine.GetSubcurve(dDistanceAlongLine, 1, True, pForwardNetLine)
                    pForwardNetPolyline = pForwardNetLine
                Else
                    pForwardNetPolyline = pRasterLine
                End If

                ' The network spatial reference is set before projection into map coordinates, so
                ' DISTANCE is reported in map units.
                pForwardNetPolyline.SpatialReference = pNHDProjection
                pForwardNetPolyline = GeometryHelper.projectGeo(CType(pForwardNetPolyline, IGeometry2), pMapProjection, "", "")

                ' The key is slot+1, matching the sFields row index, so the next loop can rebuild
                ' the lines in array order.
                ApConfigBasic.HashtableAddValue(pForwardNetLineArray, CStr(Int(sValue) + 1), pForwardNetPolyline, True)
                sRowarr.Append("|")
                sRowarr.Append(pForwardNetPolyline.Length)
                sFields(Int(sValue) + 1) = sRowarr.ToString
                sRowarr = Nothing
                pNHDFeature = pFCursor.NextFeature()
            End While
            If Not pFCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If
            Dim lForwardPathCount As Integer = pForwardNetLineArray.Count
            ' Lines are appended in key order from 1 to Count, whatever order the cursor returned
            ' them in. A missing key raises a message box showing the count and the key.
            For i = 1 To lForwardPathCount
                pRasterLine = ApConfigBasic.HashtableGetValue(pForwardNetLineArray, CStr(i), Nothing, True)
                If Not pRasterLine Is Nothing Then
                    myPointCollection.AddPointCollection(CType(pRasterLine, IPointCollection))
                Else
                    MsgBox("pointcount " & pForwardNetLineArray.Count & " i " & i & " " & (pRasterLine Is Nothing))
                End If
            Next

            ' When a CU impact feature was found, its shape is appended last in map coordinates.
            If Not cufeature Is Nothing Then
                pRasterLine = cufeature.ShapeCopy()
                pForwardNetPolyline = New Polyline
                pForwardNetPolyline = pRasterLine
                pForwardNetPolyline.SpatialReference = cufeature.ShapeCopy.SpatialReference
                pForwardNetPolyline = GeometryHelper.projectGeo(CType(pForwardNetPolyline, IGeometry2), pMapProjection, "", "")
                If Not pForwardNetPolyline Is Nothing Then
                    myPointCollection.AddPointCollection(CType(pForwardNetPolyline, IPointCollection))
                End If
            End If

            ' The combined polyline holds, in order, the raster path, the network lines and the CU
            ' impact shape.
            pTraceLine = myPointCollection
            ApConfigBasic.HashtableAddValue(htParams, K_FIELDLIST, sFields, True)
            ApConfigBasic.HashtableAddValue(htParams, K_TRACEPATH, pTraceLine, True)

            ' bProjected may already be True from the earlier comparison with the point's
            ' reference. Here it is also set when projection is requested and the network and map
            ' references differ by name.
            If bNeedProjection Then
                If Not pNHDProjection Is Nothing And Not pMapProjection Is Nothing Then
                    If pNHDProjection.Name <> pMapProjection.Name Then
                        bProjected = True
                    End If
                End If
            End If
            Try
                ' -9999 marks a measure that could not be read, including the case where no
                ' intersect point was ever set.
                dIntersectMeasure = pMapIntersectPoint.M
            Catch ex As Exception
                dIntersectMeasure = -9999
            End Try
            If bProjected Then
                ' The intersect point is in network coordinates and carries no spatial reference
                ' until this assignment, so the assignment must come before projection.
                pMapIntersectPoint.SpatialReference = pNHDProjection
                pMapIntersectPoint = GeometryHelper.projectGeo(CType(pMapIntersectPoint, IGeometry2), pMapProjection, "", "")
            End If

            ApConfigBasic.HashtableAddValue(htParams, K_NETFEATURES, pReturnHtable, True)
            ApConfigBasic.HashtableAddValue(htParams, K_INTERSECTPOINT, pMapIntersectPoint, True)
            ApConfigBasic.HashtableAddValue(htParams, "REACHCODE", sReach, True)
            ApConfigBasic.HashtableAddValue(htParams, K_INTERSECTMEASURE, dIntersectMeasure, True)
            ApConfigBasic.HashtableAddValue(htParams, K_LOIDS, lRiverEIDArray, True)
' Every GoTo ErrorHandler lands here, after all the output keys, so a failed step leaves only the
' RETURNMSG set before the jump.
ErrorHandler:
        Catch ex As Exception
            ' The full exception text and stack trace are stored under the function's own name, in
            ' addition to RETURNMSG.
            ApConfigBasic.HashtableAddValue(htParams, "doRaindropTrace", ex.ToString() & "," & ex.StackTrace, False)
            ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", ex.ToString, False)
        Finally

            ' Finally also runs on each Exit Function inside the Try, so these COM objects are
            ' released on every return path.
            If Not pNHDFCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pNHDFCursor)
                pNHDFCursor = Nothing
            End If

            If Not pArchsDB Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pArchsDB)
                pArchsDB = Nothing
            End If

            If Not pFCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If

            If Not pHydroCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pHydroCursor)
                pHydroCursor = Nothing
            End If

            If Not pNHDNetwork Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pNHDNetwork)
                pNHDNetwork = Nothing
            End If

            ' A forced collection follows the explicit releases to reclaim the COM wrappers that
            ' were not released by name.
            System.GC.Collect()
        End Try
        ' The caller receives the same htParams instance it passed in, now holding the outputs or
        ' the error message.
        doRaindropTrace = htParams
    End Function
End Class
