' Traces the flow network between two user points and turns the merged flowline into sampled
' profile points with distance-along and optional Z. The network polygon layer gives an index for
' each point, and both points must share it. That index names the geodatabase that holds the
' linear reference flowlines and the geometric network. Each point is then snapped to its nearest
' flowline, the network is traced between the two snapped lines, and the traced pieces are merged
' into one line. The merged line is projected back to the user's reference and sampled. All status
' and results go through the htParams hashtable.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geodatabase
Imports System.Xml
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.PRIREFEN.ApFramework
Imports System.Data.OleDb
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.NetworkAnalysis

Partial Public Class ArcHydroOp
    ''' <summary>
    ''' Returns the same htParams instance it receives. Failures are reported under RETURNMSG, and
    ''' in one case RETURNCODE. On success the merged line is stored under MERGEDLINE. exMessage
    ''' collects projection and layer-lookup messages. pMapNet, when given, is the map searched for
    ''' the network polygon layer.
    ''' </summary>
    Public Shared Function doZProfilePoints(pPointFrom As IPoint, pPointTo As IPoint, m_ConfigNodeName As String, pMap As IMap, ByVal bNeedProjection As Boolean, ByVal htParams As Hashtable, Optional ByVal pMapNet As IMap = Nothing, Optional debug As Integer = 0, Optional ByRef trackcancel As ITrackCancel = Nothing, Optional ByRef messages As IGPMessages = Nothing, Optional ByRef exMessage As String = "") As Hashtable
        ' Start time in ticks for the debug timing in Finally. The 10000000 divisor there turns
        ' 100-ns ticks into seconds.
        Dim tStart As Long = Date.Now.Ticks
        Dim nDebug As Integer
        Dim i As Integer
        Dim strNHDWS As String
        Dim strLayerName As String
        Dim pUserfds As IDataset
        Dim Net As IGeometricNetwork
        Dim pFL As IFeatureLayer
        Dim pFClass As IFeatureClass 'Network features
        Dim pProgMgr As ApProgworkMgr
        Dim pUtils As ApUtilsGen
        Dim pWS As IWorkspace
        Dim enumEID As IEnumNetEID
        Dim enumEdgeEID As IEnumNetEID
        Dim pGeoDataset As IGeoDataset
        Dim dSearchTolScale As Double
        Dim pFCDic As System.Collections.Hashtable = Nothing
        Dim pFeat As IFeature
        Dim strConfigNodeName As String
        Dim pNode1 As XmlNode
        Dim pLayerNetwork As ApLayer
        Dim pSpRef1 As ISpatialReference2, pSpRef2 As ISpatialReference2
        Dim featureWorkspace As IFeatureWorkspace
        Dim pTopoOperator As ITopologicalOperator
        Dim pFeatCursor As IFeatureCursor
        Dim pSpaFilter As ISpatialFilter
        Dim pNHDPointCollection As IPointCollection
        Dim pBufferedPoint As IGeometry
        Dim nCount As Integer
        Dim dAlongDistance As Double, dFromDistance As Double
        Dim bIsRightSide As Boolean
        Dim pRasterWS As IRasterWorkspace
        Dim pFoundPt As IPoint
        Dim FC2TraceIDList As List(Of Long)
        Dim nFindOID As Integer = -1
        Dim nFindOID2 As Integer = -1
        Dim dfMinDist As Double
        Dim pPoint0 As IPoint = New PointClass
        Dim nVertice As Integer
        Dim dHitEdge3 As Double
        Dim dHitEdge2 As Double
        Dim bPtIsRightsideR As Boolean
        Dim profilePoints As List(Of PointElev)
        Dim profilePoint As PointElev
        Dim nInterval As Integer = 5
        Dim tracepolylines1 As Hashtable
        Dim dSearchTolScale2GeoProjUnit As Double
        Dim dSearchTolScaleGeo As Double
        Dim dSearchTolScale2ProjUnit As Double
        Dim pPointFromGeo As IPoint
        Dim pPointToGeo As IPoint
        Dim pPointUser1 As ESRI.ArcGIS.Geometry.IPoint
        Dim pPointUser2 As ESRI.ArcGIS.Geometry.IPoint

        'points projected to the spatial reference of the network polygons
        Dim pPointFrom1 As IPoint
        Dim pPointTo1 As IPoint
        Dim pSpRefNet As ISpatialReference2
        Dim strTagname As String
        Dim hucIndex1 As String
        Dim hucIndex2 As String
        Dim pWorkspace As IWorkspace
        Dim pWorkspaceFrom As IWorkspace2
        Dim linearRefWorkspacePath As String
        Dim linearRefWorkspacePath1 As String
        Dim exFieldName As ApField
        Dim strWorkspaceNet As String
        Dim GeoTransformationArea As String
        Dim pFClass2 As IFeatureClass
        Dim nCount1 As Integer
        Dim nNFCCount As Integer
        Dim profilePointsDic As Hashtable
        Dim nPointStep As Integer

        ' Exit Try '1 leaves this block early, still runs Finally, and then falls through to the
        ' final Return htParams.
        Try '1
            Dim LinearRefLayer As ApLayer
            Dim pPointTo3 As IPoint
            Dim nFCid As Integer
            Try
                ' ApDebug is a bit mask: 1 logs elapsed time, 2 logs whether the network was
                ' found, and 8 writes elapsed seconds into htParams.
                nDebug = ApConfigBasic.HashtableGetInteger(htParams, "ApDebug", 0)
            Catch ex As Exception
                nDebug = 0
            End Try
            pProgMgr = ApConfigWork.apProgMgr
            pUtils = pProgMgr.pUtils
            strConfigNodeName = m_ConfigNodeName
            ' Without a separate network map, the network polygon layer is searched for in the
            ' user's map.
            If pMapNet Is Nothing Then
                pMapNet = pMap
            End If
            Try
                ' SearchTolScale is the base search radius in the user's coordinate units. A
                ' missing, unparsable or zero value becomes 80.
                dSearchTolScale = CDbl(ApConfigBasic.HashtableGetValue(htParams, "SearchTolScale", Nothing, True))
            Catch ex As Exception
                dSearchTolScale = 80
            End Try
            If dSearchTolScale = 0 Then dSearchTolScale = 80
            Try
                nInterval = ApConfigBasic.HashtableGetInteger(htParams, "nIntervals", 5)
                If nInterval <= 0 And nInterval > 200 Then
                    nInterval = 5
                End If
            Catch ex As Exception
                nInterval = 5
            End Try

            ' The network name is the TagName key used in every XPath below and also the dataset
            ' name of the geometric network.
            strNHDWS = ApConfigBasic.HashtableGetValue(htParams, "NetworkName", "", True)
            If strNHDWS = "" Then
                strNHDWS = ApConfigWork.apProgMgr.GetFunctionParam(strConfigNodeName, "NHDTrace", "NHDNetwork", "", "")
            End If
            pNode1 = pProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName(""), "NHDTrace", ApConfigWork.K_LayersNode & "[@TagName='" & strNHDWS & "']", "", "")
            ' Without a layers node for this network nothing can be located. RETURNCODE and
            ' RETURNMSG are set, and control leaves the outer Try.
            If pNode1 Is Nothing Then
                ApConfig.Write2Log("ApFunctionNode: (" & ApConfig.ConfigNodeName("") & ") NHDTrace with " & ApConfigWork.K_LayersNode & "[@TagName='" & strNHDWS.ToLower & "'] is not found", False, -1L, True, "", Nothing)
                ApConfigBasic.HashtableAddValue(htParams, "RETURNCODE", ApHydroConfig.EnumReturns.ConfigNodeNotFound, False)
                ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "NetworkLayers node for network " & strNHDWS & " not found.", False)
                Exit Try '1
            End If

            ' The layers under the network node supply the LinearRefLayer (flowlines) and
            ' NetworkPoly (partition polygons) definitions by tag name.
            Dim pLayers1 As ApLayers = ApConfigWork.apProgMgr.GetApLayers(pNode1, "TagName")
            LinearRefLayer = pLayers1.GetApLayerByTagName("LinearRefLayer")
            GeoTransformationArea = ApConfigBasic.HashtableGetValue(htParams, "GeoTransformationArea", Nothing, True)

            ''get the NetworkPoly name
            pLayerNetwork = pLayers1.GetApLayerByTagName("NetworkPoly")
            ' NetworkPoly decides which partition each point lies in. Without it, strTagname stays
            ' empty and the linear reference layer is looked up directly in the ElseIf branch
            ' further down.
            If Not pLayerNetwork Is Nothing Then
                strLayerName = pLayerNetwork.Name
                If Not pMapNet Is Nothing Then
                    ' With a map, the polygon class comes from the map layer of that dataset name.
                    ' With no map, it is opened by name from the GlobalPointDelineation
                    ' GlobalDataPath workspace.
                    pFL = pUtils.GetpLayerByDatasetName(pMapNet, strLayerName, "")
                    If Not pFL Is Nothing Then
                        If pFL.Valid Then
                            Try
                                pFClass2 = pFL.FeatureClass
                            Catch ex As Exception
                                pFClass2 = Nothing
                            End Try
                        End If
                    End If
                Else
                    strWorkspaceNet = ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), "GlobalPointDelineation",
                                "GlobalDataPath", "", "")
                    featureWorkspace = ApConfigWork.apProgMgr.pUtils.OpenFeatureWorkspace(strWorkspaceNet)
                    Try
                        pFClass2 = ApConfigWork.apProgMgr.pUtils.OpenFeatureClass(featureWorkspace, strLayerName)
                    Catch ex As Exception
                        pFClass2 = Nothing
                    End Try
                End If
                ' If the polygon class cannot be opened, the call ends at once with exMessage set
                ' and a geoprocessing warning, if a messages object was given.
                If pFClass2 Is Nothing Then
                    exMessage = pLayerNetwork.Name & " layer not found in globalDataPath " & strWorkspaceNet & "."
                    If messages IsNot Nothing Then messages.AddWarning(pLayerNetwork.Name & " layer not found in globalDataPath " & strWorkspaceNet & ".")
                    Return htParams
                End If
                If Not pFClass2 Is Nothing Then
                    Try
                        ' Field indexes are rebound to this actual class before the Name field's
                        ' index is read, so getHucIndex reads the right column.
                        pLayerNetwork.Fields.UpdateFieldsIndex(pFClass2)
                        exFieldName = pLayerNetwork.Fields.GetApFieldByTagName("Name")
                        If exFieldName Is Nothing Then
                            ApConfig.Write2Log("Name field not found in " & pFClass2.AliasName & ".", False, -1L, True, "", Nothing)
                            ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "Name field not found in " & pFClass2.AliasName & ".", False)
                            Return htParams
                        End If
                        If Not pFClass2 Is Nothing Then
                            pGeoDataset = pFClass2

                            ' The start point's own reference is used, falling back to the map's.
                            ' References are compared by name only. The point is projected into
                            ' the polygon reference only when the names differ, and the
                            ' unprojected point is used otherwise or when projection returns
                            ' Nothing.
                            pSpRef1 = pPointFrom.SpatialReference
                            If pSpRef1 Is Nothing AndAlso Not pMap Is Nothing Then pSpRef1 = pMap.SpatialReference
                            If pSpRef1 IsNot Nothing And pGeoDataset.SpatialReference IsNot Nothing Then
                                pSpRefNet = pGeoDataset.SpatialReference
                                If Not pSpRef1.Name = pSpRefNet.Name Then
                                    pPointFrom1 = GeometryHelper.projectGeo(pPointFrom, pSpRefNet, GeoTransformationArea, exMessage) ''geo transformation here
                                End If
                            End If
                            If pPointFrom1 Is Nothing Then
                                pPointFrom1 = pPointFrom
                            End If
                            ' The partition key for the start point comes from the polygon class
                            ' through the Name field index. The end point gets the same treatment
                            ' just below.
                            hucIndex1 = getHucIndex(pPointFrom1, pFClass2, exFieldName.index)

                            If pSpRef1 IsNot Nothing And pSpRefNet IsNot Nothing Then
                                If Not pSpRef1.Name = pSpRefNet.Name Then
                                    pPointTo1 = GeometryHelper.projectGeo(pPointTo, pSpRefNet, GeoTransformationArea, exMessage) ''geo transformation here
                                End If
                            End If
                            If pPointTo1 Is Nothing Then
                                pPointTo1 = pPointTo
                            End If

                            hucIndex2 = getHucIndex(pPointTo1, pFClass2, exFieldName.index)
                        End If

                        ' Both keys must match, for example "A" and "A". With "A" and "B",
                        ' RETURNMSG is set and the call returns. Exceptions in this block are only
                        ' logged, which leaves strTagname empty.
                        If Not hucIndex2 = hucIndex1 Then
                            ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "Points must be in the same network.", False)
                            Return htParams
                        Else
                            strTagname = hucIndex1
                        End If

                    Catch ex As Exception
                        ApConfig.Write2Log("doRaindropTrace: " & ex.ToString, False, -1L, True, "", Nothing)
                    End Try
                End If
            End If

            'Get WorkSpace for base flowline 
            If strTagname <> "" Then
                ' The flowline workspace is searched for in four places, in this order:
                ' DataPath\tag.gdb, DataPath\tag.mdb, DataPath\tag\tag.gdb and
                ' DataPath\tag\tag.mdb. With tag "X", the first candidate is DataPath\X.gdb. The
                ' last path tried is kept for messages.
                linearRefWorkspacePath = ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), _
                    "NHDTrace", ApConfigWork.K_LayersNode & "[@TagName='" & strNHDWS & "']/DataPath", "", "")
                ' Guarantees one trailing backslash so the tag name can be appended directly.
                linearRefWorkspacePath = IIf(Right(linearRefWorkspacePath, 1) = "\", linearRefWorkspacePath, linearRefWorkspacePath & "\")
                linearRefWorkspacePath1 = linearRefWorkspacePath & strTagname & ".gdb"
                pWorkspaceFrom = pProgMgr.pUtils.Try2OpenFileGDB(linearRefWorkspacePath1, 0)
                If pWorkspaceFrom Is Nothing Then
                    linearRefWorkspacePath1 = linearRefWorkspacePath & strTagname & ".mdb"
                    pWorkspace = pProgMgr.pUtils.OpenAccessWorkSpace(linearRefWorkspacePath1, 0)
                Else
                    pWorkspace = pWorkspaceFrom
                End If
                If pWorkspace Is Nothing Then
                    linearRefWorkspacePath1 = linearRefWorkspacePath & strTagname & "\" & strTagname & ".gdb"
                    pWorkspaceFrom = pProgMgr.pUtils.Try2OpenFileGDB(linearRefWorkspacePath1, 0)
                    If pWorkspaceFrom Is Nothing Then
                        linearRefWorkspacePath1 = linearRefWorkspacePath & strTagname & "\" & strTagname & ".mdb"
                        pWorkspace = pProgMgr.pUtils.OpenAccessWorkSpace(linearRefWorkspacePath1, 0)
                    Else
                        pWorkspace = pWorkspaceFrom
                    End If
                End If

                Try
                    ' The configured layer name is trimmed before opening. A failure is logged
                    ' with the last workspace path tried.
                    pFClass = pProgMgr.pUtils.OpenFeatureClass(pWorkspace, Trim(LinearRefLayer.Name))
                    If Not pFClass Is Nothing Then
                        ApConfigBasic.HashtableAddValue(pFCDic, LinearRefLayer.Name, pFClass, False)
                    End If
                Catch ex As Exception
                    ApConfig.Write2Log("doZProfilePoints: " & ex.ToString & ", " & linearRefWorkspacePath1, False, -1L, True, "", Nothing)
                End Try
                ' Without the flowline class neither snapping nor tracing can run, so the call
                ' returns with RETURNMSG naming the workspace.
                If pFClass Is Nothing Then
                    ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "Linear reference layer not found in workspace " & linearRefWorkspacePath1 & ".", False)
                    Return htParams
                End If
            ElseIf Not LinearRefLayer Is Nothing Then
                ' With no partition key, the flowline class comes from the user's map, or from the
                ' NetworkGDBPath configured for this network when there is no map.
                If Not pMap Is Nothing Then
                    pFL = pUtils.GetpLayerByDatasetName(pMap, LinearRefLayer.Name, "")
                    If Not pFL Is Nothing Then
                        If pFL.Valid Then
                            Try
                                pFClass = pFL.FeatureClass
                            Catch ex As Exception
                                pFClass = Nothing
                            End Try
                        End If
                    End If
                Else
                    Dim strFuncName As String = "NHDTrace"
                    strWorkspaceNet = ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), strFuncName, ApConfigWork.K_LayersNode & "[@TagName='" & strNHDWS & "']/NetworkGDBPath", "", "")
                    ' An empty NetworkGDBPath, when a messages object exists, adds a warning and
                    ' jumps straight to BreakPoint. That skips Finally's logging and releases.
                    If strWorkspaceNet = "" Then
                        If Not messages Is Nothing Then
                            messages.AddWarning("NetworkGDBPath node not set under node ApFunction(" & strFuncName & ")\" & ApConfigWork.K_LayersNode & "[@TagName='" & strNHDWS & "']")
                            GoTo BreakPoint
                        End If
                    End If
                    featureWorkspace = ApConfigWork.apProgMgr.pUtils.OpenFeatureWorkspace(strWorkspaceNet)
                    Try
                        pFClass = ApConfigWork.apProgMgr.pUtils.OpenFeatureClass(featureWorkspace, LinearRefLayer.Name)
                    Catch ex As Exception
                        pFClass = Nothing
                    End Try
                End If
            Else
                ' Only logged here; pFClass stays Nothing.
                ApConfig.Write2Log("ApLayer LinearRefLayer is not found.", False, -1L, True, "", Nothing)
            End If


            If Not pFClass Is Nothing Then
                ' The geometric network is looked up as a dataset named after the network in the
                ' flowline class's own workspace. A failed cast is recorded in RETURNMSG, but
                ' execution continues.
                pUserfds = pFClass
                pWS = pUserfds.Workspace
                pUserfds = ApConfig.GetpDataset(pWS, strNHDWS, esriDatasetType.esriDTAny)
                Dim pGeo As ESRI.ArcGIS.Geometry.Point
                If Not pUserfds Is Nothing Then
                    Try
                        Net = pUserfds
                    Catch ex As Exception
                        ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", ex.Message, False)
                        ApConfig.Write2Log(ex.ToString & ", " & pWS.PathName, False, -1L, True, "", Nothing)
                    End Try
                End If

                If (nDebug And 2) = 2 Then
                    ApConfig.Write2Log(strNHDWS & " is nothing=" & CStr(Net Is Nothing), False, -1L, True, "", Nothing)
                End If

                pGeoDataset = pFClass
                pSpRef2 = pGeoDataset.SpatialReference
                pSpRef1 = pPointFrom.SpatialReference
                If pSpRef1 Is Nothing AndAlso Not pMap Is Nothing Then pSpRef1 = pMap.SpatialReference

                ' Both tolerances start at the raw SearchTolScale. The conversion below replaces
                ' the first only when reference names differ.
                dSearchTolScale2GeoProjUnit = dSearchTolScale
                dSearchTolScaleGeo = dSearchTolScale


                If Not pSpRef2 Is Nothing AndAlso Not pSpRef1 Is Nothing AndAlso Not pSpRef1.Name = pSpRef2.Name Then
                    pPointFromGeo = GeometryHelper.projectGeo(pPointFrom, pSpRef2, GeoTransformationArea, exMessage) ''geo transformation here
                    pPointToGeo = GeometryHelper.projectGeo(pPointTo, pSpRef2, GeoTransformationArea, exMessage) ''geo transformation here
                End If
                If pPointFromGeo Is Nothing Then pPointFromGeo = pPointFrom
                If pPointToGeo Is Nothing Then pPointToGeo = pPointTo
                ' Converts the tolerance into network units. A point offset by the tolerance along
                ' X in the user reference is projected, and the length of the line from the
                ' projected start point to it becomes the new radius. In a projected-to-projected
                ' case with equal units, 80 stays about 80.
                If Not pSpRef2 Is Nothing AndAlso Not pSpRef1 Is Nothing AndAlso Not pSpRef2.Name = pSpRef1.Name Then
                    pGeo = New PointClass
                    pGeo.PutCoords(pPointFrom.X + dSearchTolScale, pPointFrom.Y)
                    pGeo.SpatialReference = pSpRef1
                    pGeo = GeometryHelper.projectGeo(pGeo, pSpRef2, GeoTransformationArea, exMessage) ''geo transformation here
                    Dim A2APLine As ESRI.ArcGIS.Geometry.IPolyline = New ESRI.ArcGIS.Geometry.PolylineClass
                    A2APLine.SpatialReference = pSpRef2
                    A2APLine.FromPoint = pPointFromGeo
                    A2APLine.ToPoint = pGeo
                    If Not A2APLine Is Nothing Then
                        If Not A2APLine.IsEmpty Then
                            dSearchTolScale2GeoProjUnit = A2APLine.Length
                        End If
                    End If
                End If

                Try
                    ' SearchTolScaleGeo defaults to 0.05 when absent. This value is overwritten
                    ' before use after the endpoint searches.
                    dSearchTolScaleGeo = CDbl(ApConfigBasic.HashtableGetValue(htParams, "SearchTolScaleGeo", Nothing, True))
                Catch ex As Exception
                    dSearchTolScaleGeo = 0.05
                End Try
            End If

            ' Fresh X/Y-only copies of the projected points are used for buffering, so the inputs
            ' are not touched by the topological operator.
            Dim pPProj As IPoint = New PointClass
            pPProj.PutCoords(pPointFromGeo.X, pPointFromGeo.Y)

            pPointUser1 = New PointClass
            pPointUser2 = New PointClass
            pPointTo3 = New PointClass
            pPointTo3.PutCoords(pPointToGeo.X, pPointToGeo.Y)

            'Find the nearest network line to the start point
            i = 1
            nCount = 0
            pTopoOperator = pPProj
            ' The search radius grows as 1, 2, … 9 times the tolerance until some line meets
            ' the buffer. With a tolerance of 80, that is 80, 160, up to 720. The loop exits
            ' with i = 10 after nine tries, and the filter from the last try is reused by the
            ' search below.
            Do Until i = 10 Or nCount > 0
                pBufferedPoint = pTopoOperator.Buffer(i * dSearchTolScale2GeoProjUnit)
                pSpaFilter = New SpatialFilterClass
                pSpaFilter.GeometryField = pFClass.ShapeFieldName
                pSpaFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                pSpaFilter.Geometry = pBufferedPoint
                nCount = pFClass.FeatureCount(pSpaFilter)
                i = i + 1
            Loop
            dfMinDist = Double.MaxValue
            ' Among the lines that meet the buffer, the one whose nearest point is closest to
            ' the start point is kept. Its snapped point becomes the profile start and its OID
            ' the trace start. If no line is found within nine radii, nFindOID stays -1.
            If nCount > 0 Then
                Try
                    pFeatCursor = pFClass.Search(pSpaFilter, False)
                    pFeat = pFeatCursor.NextFeature
                    Do While Not pFeat Is Nothing
                        Dim pPolyline As IPolyline = pFeat.Shape
                        pFoundPt = New PointClass
                        pPolyline.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPointFromGeo, False, pFoundPt, dAlongDistance, dFromDistance, bIsRightSide)
                        If dFromDistance < dfMinDist Then
                            dfMinDist = dFromDistance
                            pPointUser1 = pFoundPt
                            nFindOID = pFeat.OID
                        End If
                        pFeat = pFeatCursor.NextFeature
                    Loop
                Catch
                Finally
                    If Not pSpaFilter Is Nothing Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(pSpaFilter)
                        pSpaFilter = Nothing
                    End If
                    If Not pFeatCursor Is Nothing Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCursor)
                        pFeatCursor = Nothing
                    End If
                End Try
            End If

            'Find the nearest network line to the end point
            pTopoOperator = pPointTo3
            ' Mirrors the start-point search for the end point, giving pPointUser2 and nFindOID2.
            ' That OID stays -1 when nothing is found within nine radii.
            i = 1
            nCount = 0
            Do Until i = 10 Or nCount > 0
                pBufferedPoint = pTopoOperator.Buffer(i * dSearchTolScale2GeoProjUnit)
                pSpaFilter = New SpatialFilterClass
                pSpaFilter.GeometryField = pFClass.ShapeFieldName
                pSpaFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                pSpaFilter.Geometry = pBufferedPoint
                nCount = pFClass.FeatureCount(pSpaFilter)
                i = i + 1
            Loop
            dfMinDist = Double.MaxValue
            If nCount > 0 Then
                Try
                    pFeatCursor = pFClass.Search(pSpaFilter, False)
                    pFeat = pFeatCursor.NextFeature
                    Do While Not pFeat Is Nothing
                        Dim pPolyline As IPolyline = pFeat.Shape
                        pFoundPt = New PointClass
                        pPolyline.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPointToGeo, False, pFoundPt, dAlongDistance, dFromDistance, bIsRightSide)
                        If dFromDistance < dfMinDist Then
                            dfMinDist = dFromDistance
                            pPointUser2 = pFoundPt
                            nFindOID2 = pFeat.OID
                        End If
                        pFeat = pFeatCursor.NextFeature
                    Loop
                Catch
                Finally
                    If Not pSpaFilter Is Nothing Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(pSpaFilter)
                        pSpaFilter = Nothing
                    End If
                    If Not pFeatCursor Is Nothing Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCursor)
                        pFeatCursor = Nothing
                    End If
                End Try
            End If

            ' The trace tolerance is SearchTolScale, except when the flowline reference is
            ' geographic. Then SearchTolScaleGeo is read, with a default of 0.05.
            dSearchTolScaleGeo = dSearchTolScale
            Try
                If Not pSpRef2 Is Nothing AndAlso (TypeOf pSpRef2 Is IGeographicCoordinateSystem Or TypeOf pSpRef2 Is IGeographicCoordinateSystem2) Then
                    Try
                        dSearchTolScaleGeo = CDbl(ApConfigBasic.HashtableGetValue(htParams, "SearchTolScaleGeo", Nothing, True))
                    Catch ex As Exception
                        dSearchTolScaleGeo = 0.05
                    End Try
                End If
            Catch ex As Exception
            End Try
            ' The smaller of the two values wins. For example, 80 with a geographic reference
            ' gives min(80, 0.05) = 0.05. A projected reference gives min(80, 80) = 80.
            dSearchTolScale2ProjUnit = IIf(dSearchTolScale < dSearchTolScaleGeo, dSearchTolScale, dSearchTolScaleGeo)

            '**************************************************************************************************
            'Start to do actual NHD tracing
            '**************************************************************************************************
            nFCid = pFClass.ObjectClassID
            ' Traces upstream over junctions and edges between the start and end flowline OIDs
            ' within this tolerance, filling the edge EID enumeration. A negative count is a
            ' failure, and strLayerName's value is then reported as RETURNMSG.
            nCount = ApHydroConfig.TraceConnected1(Net, nFCid, nFindOID, nFindOID2, pMapNet, esriFlowMethod.esriFMUpstream, esriFlowElements.esriFEJunctionsAndEdges, dSearchTolScale2ProjUnit, enumEID, enumEdgeEID, nCount1, nNFCCount, strLayerName)

            If nCount < 0 Then
                ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", strLayerName, False)
            Else
                ' The traced edge EIDs become a list of flowline OIDs. Their shapes are fetched
                ' starting from the snapped start point. SortLineVertices then merges them into
                ' one line from pPointUser1 to pPointUser2 and fills profilePointsDic, isFlowOK
                ' and sourceVertexIndex.
                FC2TraceIDList = ApHydroConfig.GetNetFeaturesForTrace(Net, enumEdgeEID, pFClass, False)

                tracepolylines1 = ApHydroConfig.GetTracePolylines(pPointUser1, pFClass, FC2TraceIDList, False, False)

                Dim aZAware As IZAware
                Dim aNewLine As IPolyline = New PolylineClass
                Dim isFlowOK As Boolean = False
                Dim sourceVertexIndex As Integer = -1
                aNewLine = ApHydroConfig.SortLineVertices(FC2TraceIDList, tracepolylines1, pPointUser1, pPointUser2, profilePointsDic, isFlowOK, sourceVertexIndex)
                aZAware = aNewLine
                Dim pHitPoint As IPoint = New PointClass
                profilePoints = New List(Of PointElev)
                ' The point collection and vertex count are taken from the merged line before any
                ' reprojection below. pNHDPointCollection keeps pointing at that unprojected line
                ' after aNewLine is replaced.
                pNHDPointCollection = aNewLine
                nVertice = pNHDPointCollection.PointCount
                ' When reference names differ, the merged line and both snapped points are tagged
                ' with the flowline reference first, so projection knows its source. They are then
                ' projected back to the user's reference.
                If Not pSpRef2 Is Nothing And Not pSpRef1 Is Nothing Then
                    If Not pSpRef1.Name = pSpRef2.Name Then
                        aNewLine.SpatialReference = pSpRef2
                        aNewLine = GeometryHelper.projectGeo(aNewLine, pSpRef1, GeoTransformationArea, exMessage)
                        pPointUser1.SpatialReference = pSpRef2
                        pPointUser1 = GeometryHelper.projectGeo(pPointUser1, pSpRef1, GeoTransformationArea, exMessage)
                        pPointUser2.SpatialReference = pSpRef2
                        pPointUser2 = GeometryHelper.projectGeo(pPointUser2, pSpRef1, GeoTransformationArea, exMessage)

                    End If
                End If


                ' Caps the samples near 500. The division is assigned to an Integer, so it rounds.
                ' 1200 vertices give 2.4, so a step of 2 and 600 samples. 1300 vertices give 2.6,
                ' so a step of 3 and 434 samples.
                Dim nStepPoint As Integer = 1
                If nVertice > 500 Then
                    nStepPoint = nVertice / 500
                End If

                ' The first sample is the line's From point at S = 0. The sample whose index
                ' equals the last multiple of the step is the line's To point at S = Length, even
                ' when that index is short of the final vertex. With 1200 vertices and step 2,
                ' index 1198 yields the true end. Every other sample is a vertex projected onto
                ' the line to get its distance along.
                For i = 0 To Int((nVertice - 1) / nStepPoint)
                    Try
                        nPointStep = i * nStepPoint
                        If i = 0 Then
                            aNewLine.QueryFromPoint(pPoint0)
                            dHitEdge3 = 0
                        ElseIf nPointStep = Int((nVertice - 1) / nStepPoint) * nStepPoint Then
                            aNewLine.QueryToPoint(pPoint0)
                            dHitEdge3 = aNewLine.Length
                        Else
                            pPoint0 = pNHDPointCollection.Point(nPointStep)
                            aNewLine.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPoint0, False, pHitPoint, dHitEdge3, dHitEdge2, bPtIsRightsideR)
                        End If
                        profilePoint = New PointElev
                        profilePoint.S = dHitEdge3
                        profilePoint.X = pPoint0.X
                        profilePoint.Y = pPoint0.Y
                        ' Only the two end samples are flagged as user points. They stand for the
                        ' snapped start and end.
                        If i = 0 Or nPointStep = Int((nVertice - 1) / nStepPoint) * nStepPoint Then
                            profilePoint.IsUserPoint = True
                        End If
                        ' Z is copied only from a Z-aware line and only when it is not NaN.
                        ' Otherwise PointElev keeps its default Z.
                        If aZAware.ZAware Then
                            If Not Double.IsNaN(pPoint0.Z) Then
                                profilePoint.Z = pPoint0.Z
                            End If
                        End If
                        profilePoints.Add(profilePoint)
                    Catch ex As Exception
                        ' A failing sample is logged with its loop and vertex index and then
                        ' skipped, so the list can have gaps but the loop continues.
                        ApConfig.Write2Log("doZProfilePoints:" & ex.ToString, False, -1L, True, "", Nothing)
                        ApConfig.Write2Log("i " & i & " j " & nPointStep, False, -1L, True, "", Nothing)
                    End Try
                Next

                ' The merged, possibly reprojected line is stored under MERGEDLINE. The True
                ' argument lets it replace an earlier entry.
                ApConfigBasic.HashtableAddValue(htParams, "MERGEDLINE", aNewLine, True)
            End If

        Catch ex As Exception
            ' Any unexpected error is logged and passed on as a warning. htParams is still
            ' returned with whatever keys were set before the failure.
            ApConfig.Write2Log("doZProfile: " & ex.ToString, False, -1L, True, "", Nothing)
            If Not messages Is Nothing Then
                messages.AddWarning(ex.ToString)
            End If
        Finally

            ' COM objects are released explicitly so cursors and workspaces do not hold
            ' geodatabase locks after the call returns.
            If Not pFeatCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCursor)
                pFeatCursor = Nothing
            End If


            ' Bit 1 logs elapsed time since tStart, and bit 8 stores it in seconds with two
            ' decimals in htParams.
            If (nDebug And 1) = 1 Then
                ApConfig.Write2Log("ArcHydroOpdoZProfilePoints: ", True, tStart, True, "", Nothing)
            End If

            If (nDebug And 8) = 8 Then
                ApConfigBasic.HashtableAddValue(htParams, "ArcHydroOp_ds:", ApConfigBasic.GetDSMsg(tStart, -1L, 10000000L, "0.00", "s"), False)
            End If

            If Not pRasterWS Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pRasterWS)
                pRasterWS = Nothing
            End If

            ' Releasing the network and workspace here, with GC.Collect below, frees COM wrappers
            ' that remain referenced only by finished locals.
            If Not Net Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(Net)
                Net = Nothing
            End If

            If Not pFeatCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCursor)
                pFeatCursor = Nothing
            End If

            If Not pWorkspace Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pWorkspace)
                pWorkspace = Nothing
            End If

            GC.Collect()
        End Try
' Reached by normal flow, by Exit Try and by the GoTo for a missing NetworkGDBPath. It returns the
' caller's hashtable.
BreakPoint:
        Return htParams
    End Function

End Class
