' Traces a geometric network from the edge nearest a given point and reports, for each configured
' layer, the feature IDs the trace reaches. doNHDTrace reads the network name and layer roles from
' htParams and the configuration XML. It uses an area polygon layer to choose which per-area
' database holds the network, then opens the listed feature classes there or from the map. It
' snaps the point to the closest edge within a tolerance and hands that edge to
' ApHydroConfig.TraceUpstream1. Results, the workspace path, the name-to-class table and status
' codes all go back through htParams, which is both input and return value;
' GetExtentOfSelectedFeatures runs last on it, before the Finally block releases the COM objects.
Imports System.Xml
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.NetworkAnalysis
Imports ESRI.PRIREFEN.ApFramework

Partial Public Class ArcHydroOp
#Region "TraceUpStream"

    ''' <summary>
    ''' Traces the geometric network from the edge nearest to the point and stores
    ''' the IDs of the reached features of each layer in htParams.
    ''' </summary>
    ''' <param name="pPoint"></param>
    ''' <param name="pMap"></param>
    ''' <param name="intDir">intDir - 1 is passed as the flow method of the trace</param>
    ''' <param name="htParams"></param>
    ''' <returns></returns>
    Public Shared Function doNHDTrace(ByVal pPoint As IPoint, ByVal pMap As IMap, ByVal sLayers As String, ByVal intDir As Integer, ByVal htParams As Hashtable, Optional ByVal functionParam As String = "NHDTrace",
                   Optional ByVal pMapNet As IMap = Nothing, Optional ByRef exMessage As String = "", Optional ByRef messages As IGPMessages = Nothing) As Hashtable

        ' Start ticks feed the debug timing logs and the duration entry written in the Finally
        ' block; every exit path, each GoTo included, returns the same htParams object the caller
        ' passed in.
        Dim dStartTicks As Long = System.DateTime.Now.Ticks

        Dim pNet As IGeometricNetwork
        Dim pFeatCls As IFeatureClass
        Dim pSpRef As ISpatialReference
        Dim pEnv As IEnvelope
        Dim ID_Point As Integer
        Dim resultPoint As IPoint
        Dim pPointProj As IPoint
        Dim dEdgeID As Integer
        Dim pWS As IWorkspace
        Dim sGlobalDataPath As String
        Dim pWSNet As IWorkspace
        Dim pFeatClsPoly As IFeatureClass
        Dim pSpRefGeo, pSpRef2 As ISpatialReference
        Dim sMsg As String
        Dim pApFLayer As IFeatureLayer
        Dim pApWS As IWorkspace2
        ' iDebug is a bit mask: bit value 1 enables timing and extent logging, bit value 8 enables
        ' step-by-step logging and the duration entry added to htParams.
        Dim iDebug As Integer = 0
        Dim sName As String
        Dim arrayNHD As String()
        Dim hashNHD As Hashtable
        Dim sNetworkGDB As String
        Dim arrID() As Integer
        Dim dSearchTol As Double
        Dim dSearchTolGeo As Double
        Dim pApplication As ApProgworkMgr
        Dim pApLayer As ApLayer
        Dim pNodeApFunction As XmlNode
        Dim sNetworkName, sConfigXML As String
        Dim sHuc8 As String
        Dim pDataset As IDataset
        Dim sWorkingPath As String
        Dim pProjection As ApField
        Dim pSpRefOri As ISpatialReference
        Dim dAlongDistance As Double
        Dim bIsFromPoint As Boolean
        Dim classIDBarrier As Integer
        Dim pSearchCursor As IFeatureCursor
        Dim pSearchFeature As IFeature
        Dim dDistance As Double
        Dim dQueryDistance As Double
        Dim sGeotransformation As String
        Dim pGeoDataset As IGeoDataset
        Dim hashDistances As Hashtable

        Dim pUpDown As Boolean = False

        Try
            pApplication = ApConfigWork.apProgMgr

            Dim pApUtils As ApUtilsGen

            pApUtils = pApplication.pUtils

            sHuc8 = "" 'reset the huc8 code
            ' The extent is read only when a map is given; with no map pEnv stays Nothing, which
            ' drives the tolerance fallback below.
            If (Not pMap Is Nothing) Then
                pEnv = CType(pMap, IActiveView).Extent
            End If
            sConfigXML = ApConfig.HashtableGetString(htParams, "XMLCONFIG", "")
            sWorkingPath = ""
            sNetworkName = ""

            Try
                ' If the stored ApDebug value cannot convert to Integer, for example an empty
                ' string, the Catch falls back to 8, the detailed-logging bit.
                iDebug = ApConfig.HashtableGetString(htParams, "ApDebug", "")
            Catch ex As Exception
                iDebug = 8
            End Try

            Try
                ' SearchTolScale defaults to 80. Only if the value fails to convert does the
                ' tolerance come from the extent: a 4000-unit-wide view gives 4000 / 80 = 50, and
                ' with no map pEnv.Width throws, so the tolerance becomes 5.
                dSearchTol = ApConfig.HashtableGetString(htParams, "SearchTolScale", 80)
            Catch ex As Exception

                Try
                    dSearchTol = pEnv.Width() / 80 'semi arbitrary
                Catch oEx As Exception
                    dSearchTol = 5
                End Try

            End Try
            If Not pEnv Is Nothing AndAlso (iDebug And 1) = 1 Then
                ApConfig.Write2Log("W/H=" & pEnv.Width & "/" & pEnv.Height & ", dtol=" & dSearchTol & ", iDebug=" & iDebug, True)
            End If

            ' pMapNet is where the area polygon layer is looked up. It falls back to the main map
            ' and stays Nothing only when both are Nothing, which switches that lookup to the
            ' GlobalDataPath workspace.
            If (pMapNet Is Nothing) Then
                pMapNet = pMap
            End If
            sNetworkName = ApConfig.HashtableGetString(htParams, "NetworkName", "")
            If (iDebug And 8) = 8 Then

                ApConfig.Write2Log("sNetworkName " & sNetworkName, bAddTime:=-1)
            End If

            ' A NetworkName in htParams wins; otherwise the NHDNetwork parameter of the
            ' functionParam node names the network. With neither, RETURNCODE ConfigNodeNotFound
            ' and a RETURNMSG are stored and the method returns.
            If sNetworkName = "" Then
                sNetworkName = ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName, functionParam, "NHDNetwork")
            End If
            If sNetworkName = "" Then
                sMsg = "The name of the network to trace is not defined in the configuration XML."
                ApConfig.HashtableAddValue(htParams, "RETURNCODE", ApHydroConfig.EnumReturns.ConfigNodeNotFound, False)
                ApConfig.HashtableAddValue(htParams, "RETURNMSG", sMsg, True)
                ApConfig.Write2Log(sMsg)
                GoTo lb_Exit
            End If

            If (iDebug And 8) = 8 Then

                ApConfig.Write2Log("slayers " & sLayers, bAddTime:=-1)
            End If

            'for later use in this sub
            pNodeApFunction = ApConfigWork.apProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName, functionParam, ApConfigWork.K_LayersNode & "[@TagName='" & sNetworkName & "']")

            ' The layers node is chosen by XPath on a TagName attribute equal to the network name;
            ' the same path prefix is reused later to read DataPath and NetworkGDBPath.
            If (pNodeApFunction Is Nothing) Then
                sMsg = "NetworkLayers node defining the configuration for the network " & sNetworkName & " is not found in the XML."
                ApConfig.HashtableAddValue(htParams, "RETURNCODE", ApHydroConfig.EnumReturns.ConfigNodeNotFound, False)
                ApConfig.HashtableAddValue(htParams, "RETURNMSG", sMsg, True)
                ApConfig.Write2Log(sMsg)
                GoTo lb_Exit
            End If
            ' All layer roles for this network come from that node by TagName: LinearRefLayer
            ' supplies the default layer list and trace options, and NetworkPoly supplies the area
            ' polygons.
            Dim pApLayersTemp As ApLayers = ApConfigWork.apProgMgr.GetApLayers(pNodeApFunction, "TagName")
            Dim pApLayerTemp As ApLayer = pApLayersTemp.GetApLayerByTagName("LinearRefLayer")
            ' With no layer list, the LinearRefLayer object itself is stored in htParams and its
            ' name becomes the single layer to trace. An explicit list is used as given, and only
            ' in that case is the MAINDOWNSTREAMPATH option read.
            If sLayers = "" Then
                ApConfig.HashtableAddValue(htParams, "LinearRefLayer", pApLayerTemp, False)
                If Not pApLayerTemp Is Nothing Then
                    sLayers = pApLayerTemp.Name
                End If
            Else
                ' intDir - 1 is the flow method, so this tests intDir = 2. MAINDOWNSTREAMPATH=1 in
                ' the layer's additional parameters (pairs split on ';' and '=') sets pUpDown,
                ' which later also passes the junction at the snapped edge's ToPoint to the trace.
                If intDir - 1 = 1 AndAlso Not pApLayerTemp Is Nothing Then
                    Dim pDCollection As dCollection = pApLayerTemp.GetAdditionalParams("", ";", "=", False)
                    If Not pDCollection Is Nothing Then
                        sMsg = pDCollection.GetValueString("MAINDOWNSTREAMPATH", "")
                        If IsNumeric(sMsg) AndAlso CInt(sMsg) = 1 Then
                            pUpDown = True
                        End If
                    End If
                End If
            End If
            pApLayer = pApLayersTemp.GetApLayerByTagName("NetworkPoly")

            ' The area polygons come from a map layer when pMapNet exists, otherwise from the
            ' GlobalDataPath workspace of the GlobalPointDelineation function. With no NetworkPoly
            ' layer configured, sHuc8 stays empty and layers are taken from the map or
            ' NetworkGDBPath instead.
            If Not pApLayer Is Nothing Then
                sName = pApLayer.Name
                If Not pMapNet Is Nothing Then

                    pApFLayer = pApUtils.GetpLayerByDatasetName(pMapNet, sName)
                    If Not pApFLayer Is Nothing AndAlso pApFLayer.Valid Then
                        Try
                            pFeatClsPoly = pApFLayer.FeatureClass
                        Catch ex As Exception
                            pFeatClsPoly = Nothing
                        End Try
                    End If
                Else
                    sGlobalDataPath = ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName, "GlobalPointDelineation", "GlobalDataPath")
                    pWS = ApConfigWork.apProgMgr.pUtils.OpenFeatureWorkspace(sGlobalDataPath)

                    Try
                        pFeatClsPoly = ApConfigWork.apProgMgr.pUtils.OpenFeatureClass(pWS, sName)
                    Catch ex As Exception
                        pFeatClsPoly = Nothing
                    End Try

                End If

                ' A configured polygon class that cannot be opened ends the method: the message
                ' goes to exMessage and, when supplied, to messages, and htParams is returned
                ' without a trace.
                If pFeatClsPoly Is Nothing Then
                    exMessage = pApLayer.Name & " layer not found in globalDataPath " & sGlobalDataPath & "."
                    If Not messages Is Nothing Then
                        messages.AddWarning(pApLayer.Name & " layer not found in globalDataPath " & sGlobalDataPath & ".")
                    End If
                    doNHDTrace = htParams
                    GoTo lb_Exit2

                Else

                    'find the index of the polygon that contains the point
                    If Not pFeatClsPoly Is Nothing Then

                        Try

                            ' Field indexes are refreshed against this class before the Name
                            ' field's Index is used for the area lookup; a missing Name field
                            ' stores a RETURNMSG and returns.
                            pApLayer.Fields.UpdateFieldsIndex(pFeatClsPoly)

                            pProjection = pApLayer.Fields.GetApFieldByTagName("Name")
                            If pProjection Is Nothing Then
                                ApConfig.Write2Log("Name field not found in " & pFeatClsPoly.AliasName & ".")
                                ApConfig.HashtableAddValue(htParams, "RETURNMSG", "Name field not found in " & pFeatClsPoly.AliasName & ".", False)
                                GoTo lb_Exit
                            End If

                            If Not pFeatClsPoly Is Nothing Then
                                pGeoDataset = pFeatClsPoly

                                pSpRef = pPoint.SpatialReference
                                If (pSpRef Is Nothing) AndAlso Not pMap Is Nothing Then
                                    pSpRef = pMap.SpatialReference
                                End If

                                ' When the point's spatial reference (or the map's, if the point
                                ' has none) and the polygon class's reference have different
                                ' names, the point is projected using GeoTransformationArea.
                                ' Otherwise, or if projection returns Nothing, the original point
                                ' is used.
                                If Not pSpRef Is Nothing And Not pGeoDataset.SpatialReference Is Nothing Then
                                    pSpRef2 = pGeoDataset.SpatialReference
                                    If pSpRef.Name <> pSpRef2.Name Then
                                        sGeotransformation = CStr(ApConfig.HashtableGetValue(htParams, "GeoTransformationArea", Nothing, True))
                                        pPointProj = GeometryHelper.projectGeo(pPoint, pSpRef2, sGeotransformation, exMessage)
                                    End If
                                End If
                                If pPointProj Is Nothing Then
                                    pPointProj = pPoint
                                End If
                                ' The Name value of the polygon containing the point names the
                                ' per-area network database.
                                sHuc8 = getHucIndex(pPointProj, pFeatClsPoly, pProjection.Index)

                            End If

                        Catch ex As Exception
                            ApConfig.Write2Log("doNHDTrace: " & ex.ToString, bAddTime:=-1)
                        End Try
                    End If
                End If
            End If
            ' The list is split on commas without trimming, so each name must match a dataset name
            ' exactly, spaces included.
            arrayNHD = sLayers.Split(",")
            hashNHD = New Hashtable

            If (iDebug And 8) = 8 Then

                ApConfig.Write2Log("sNetworkIndex " & sHuc8, bAddTime:=-1)
            End If

            ' A found area name N selects a per-area database under the layers node's DataPath,
            ' with a trailing backslash added if missing. Four locations are tried in order:
            ' DataPath\N.gdb, DataPath\N.mdb, DataPath\N\N.gdb, DataPath\N\N.mdb.
            If sHuc8 <> "" Then

                sNetworkGDB = ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName, functionParam, ApConfigWork.K_LayersNode & "[@TagName='" & sNetworkName & "']/" & "DataPath")

                sNetworkGDB = IIf(Right(sNetworkGDB, 1) = "\", sNetworkGDB, sNetworkGDB & "\")
                sWorkingPath = sNetworkGDB & sHuc8 & ".gdb"
                pApWS = pApplication.pUtils.Try2OpenFileGDB(sWorkingPath, 0)
                If pApWS Is Nothing Then
                    sWorkingPath = sNetworkGDB & sHuc8 & ".mdb"
                    pWSNet = pApplication.pUtils.OpenAccessWorkSpace(sWorkingPath, 0)
                Else
                    pWSNet = pApWS
                End If

                If pWSNet Is Nothing Then
                    sWorkingPath = sNetworkGDB & sHuc8 & "\" & sHuc8 & ".gdb"
                    pApWS = pApplication.pUtils.Try2OpenFileGDB(sWorkingPath, 0)
                    If pApWS Is Nothing Then
                        sWorkingPath = sNetworkGDB & sHuc8 & "\" & sHuc8 & ".mdb"
                        pWSNet = pApplication.pUtils.OpenAccessWorkSpace(sWorkingPath, 0)
                    Else
                        pWSNet = pApWS
                    End If
                End If
                ' If none of the four opens, the method warns and returns without a trace.
                If pWSNet Is Nothing Then
                    exMessage = "Network workspace not found under directory " & sNetworkGDB & "."
                    If Not messages Is Nothing Then
                        messages.AddWarning(exMessage)
                    End If
                    doNHDTrace = htParams
                    GoTo lb_Exit2
                End If

                ' Each listed name is opened in the area workspace; names that fail to open are
                ' left out of hashNHD, so later steps only see classes that exist.
                For Each idx As String In arrayNHD
                    sName = idx

                    Try
                        pFeatCls = pApplication.pUtils.OpenFeatureClass(pWSNet, sName)
                        If Not pFeatCls Is Nothing Then
                            ApConfig.HashtableAddValue(hashNHD, sName, pFeatCls, False)
                        End If
                    Catch ex As Exception
                    End Try
                Next
            Else
                ' Without an area name, layers come from the map by dataset name, or, with no map,
                ' from the workspace at NetworkGDBPath. The early exits for a missing or invalid
                ' path are taken only when messages is supplied.
                If pMap Is Nothing Then
                    sNetworkGDB = ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName, functionParam, ApConfigWork.K_LayersNode & "[@TagName='" & sNetworkName & "']" & "/" & "NetworkGDBPath")
                    If sNetworkGDB = "" AndAlso Not messages Is Nothing Then
                        messages.AddWarning("NetworkGDBPath node not set under node ApFunction(" & functionParam & ")\" & ApConfigWork.K_LayersNode & "[@TagName='" & sNetworkName & "']")
                        GoTo lb_Exit
                    End If
                    pWS = ApConfigWork.apProgMgr.pUtils.OpenFeatureWorkspace(sNetworkGDB)
                    If pWS Is Nothing AndAlso Not messages Is Nothing Then
                        messages.AddWarning("Invalid path " & sNetworkGDB & " set for NetworkGDBPath node not set under node ApFunction(" & functionParam & ")\" & ApConfigWork.K_LayersNode & "[@TagName='" & sNetworkName & "']")
                        GoTo lb_Exit
                    End If
                End If

                For Each idx As String In arrayNHD
                    sName = idx
                    pFeatCls = Nothing
                    If Not pMap Is Nothing Then
                        pApFLayer = pApUtils.GetpLayerByDatasetName(pMap, sName)

                        If Not pApFLayer Is Nothing AndAlso pApFLayer.Valid Then
                            Try
                                pFeatCls = pApFLayer.FeatureClass
                            Catch ex As Exception
                                pFeatCls = Nothing
                            End Try
                        End If
                    Else
                        Try
                            pFeatCls = ApConfigWork.apProgMgr.pUtils.OpenFeatureClass(pWS, sName)
                        Catch ex As Exception
                            pFeatCls = Nothing
                        End Try
                    End If

                    If Not pFeatCls Is Nothing Then
                        ApConfig.HashtableAddValue(hashNHD, sName, pFeatCls, False)

                    End If

                Next

            End If

            If (iDebug And 8) = 8 Then

                ApConfig.Write2Log("NETWORKWORKSPACE " & sWorkingPath, bAddTime:=-1)
            End If
            ' NETWORKWORKSPACE holds the path of the area database that opened, or an empty string
            ' when layers came from the map or NetworkGDBPath.
            ApConfig.HashtableAddValue(htParams, "NETWORKWORKSPACE", sWorkingPath, True)

            ' When no layer opened, nothing below runs; htParams then gets only the name table and
            ' the extent results.
            If hashNHD.Count > 0 Then

                ' The first class whose workspace holds a dataset named like the network supplies
                ' the geometric network. The loop stops there, so pFeatCls and pSpRef keep that
                ' class and its spatial reference, and that class is the one searched for the
                ' nearest edge. Hashtable order decides which class is tried first.
                For Each pFeatCls In hashNHD.Values
                    pGeoDataset = pFeatCls
                    pSpRef = pGeoDataset.SpatialReference
                    pDataset = pFeatCls
                    pWS = pDataset.Workspace

                    pDataset = ApConfig.GetpDataset(pWS, sNetworkName, esriDatasetType.esriDTAny)

                    If Not pDataset Is Nothing Then
                        Try
                            ' The cast fails when the dataset is not a geometric network; the
                            ' error is logged and the next class is tried.
                            pNet = pDataset
                        Catch ex As Exception
                            ApConfig.Write2Log(ex.ToString & ", " & pWS.PathName)
                        End Try
                    End If
                    If Not pNet Is Nothing Then
                        Exit For

                    End If
                Next

                ' The point is brought into the edge class's spatial reference for snapping.
                ' pSpRefGeo keeps the point's own reference, which is later used to express the
                ' tolerance offset before projecting it.
                pSpRef2 = pPoint.SpatialReference
                If (pSpRef2 Is Nothing) AndAlso Not pMap Is Nothing Then
                    pSpRef2 = pMap.SpatialReference
                End If
                pSpRefOri = pSpRef
                If Not (pSpRefOri Is Nothing) AndAlso Not pSpRef2 Is Nothing Then
                    If pSpRef2.Name <> pSpRefOri.Name Then
                        pSpRefGeo = pSpRef2
                        sGeotransformation = CStr(ApConfig.HashtableGetValue(htParams, "GeoTransformationArea", Nothing, True))
                        resultPoint = GeometryHelper.projectGeo(pPoint, pSpRefOri, sGeotransformation, exMessage)

                    End If
                End If
                If resultPoint Is Nothing Then
                    resultPoint = pPoint
                End If

                If Not pNet Is Nothing Then

                    ' From here on, intDir holds the flow method passed to the trace, one less
                    ' than the value supplied.
                    intDir -= 1

                    Dim pTopologicalOperator As ITopologicalOperator
                    Dim tmpResult As Double

                    dSearchTolGeo = dSearchTol

                    Dim pFilterGeo As ISpatialFilter

                    Try
                        pGeoDataset = pNet
                        pSpRef = pGeoDataset.SpatialReference
                        ' For a network in geographic coordinates, the trace tolerance uses
                        ' SearchTolScaleGeo (default 0.05) instead of the planar tolerance.
                        If (Not pSpRef Is Nothing) AndAlso (TypeOf pSpRef Is IGeographicCoordinateSystem Or TypeOf pSpRef Is IGeographicCoordinateSystem2) Then

                            Try
                                dSearchTolGeo = ApConfig.HashtableGetString(htParams, "SearchTolScaleGeo", 0.05)
                            Catch ex As Exception
                                dSearchTolGeo = 0.05
                            End Try
                        End If
                    Catch ex As Exception
                    End Try

                    ' The smaller tolerance goes to the trace: with SearchTolScale 80 and a
                    ' geographic network at 0.05, tmpResult is 0.05; for a projected network both
                    ' values equal dSearchTol.
                    tmpResult = IIf(dSearchTol < dSearchTolGeo, dSearchTol, dSearchTolGeo)

                    Dim pPointTemp As IPoint

                    ' The buffer is built from a new point that carries only the snapped X and Y,
                    ' without the input point's spatial reference.
                    Dim pPointOrigin As IPoint = New Point
                    pPointOrigin.X = resultPoint.X
                    pPointOrigin.Y = resultPoint.Y
                    pTopologicalOperator = pPointOrigin
                    dQueryDistance = dSearchTol

                    dSearchTolGeo = dSearchTol
                    pGeoDataset = pFeatCls
                    pSpRef = pGeoDataset.SpatialReference

                    ' For a geographic edge class, the planar tolerance is turned into angular
                    ' units. A point offset by dSearchTol along X in the input point's reference
                    ' is projected into the class's reference, and the length of the line from the
                    ' projected input point to it becomes the query distance.
                    If Not pSpRef Is Nothing Then
                        If TypeOf pSpRef Is IGeographicCoordinateSystem OrElse TypeOf pSpRef Is IGeographicCoordinateSystem2 Then
                            Dim pPoint2 As Point = New Point
                            pPoint2.PutCoords(pPoint.X + dSearchTol, pPoint.Y)

                            pPoint2.SpatialReference = pSpRefGeo
                            pPoint2.Project(pSpRef)
                            Dim pLine As IPolyline = New Polyline
                            pLine.SpatialReference = pSpRef

                            pLine.FromPoint = resultPoint
                            pLine.ToPoint = pPoint2

                            If Not pLine Is Nothing Then
                                If Not (pLine.IsEmpty) Then
                                    dQueryDistance = pLine.Length
                                End If
                            End If
                            Try
                                dSearchTolGeo = ApConfig.HashtableGetString(htParams, "SearchTolScaleGeo", "")
                            Catch ex As Exception
                                dSearchTolGeo = 0.05
                            End Try
                        End If
                    End If

                    pPointTemp = New Point

                    Dim pBuffer As IGeometry
                    ' The buffer of radius dQueryDistance limits the candidate edges; the count is
                    ' taken first, so the cursor is opened only when something matches.
                    pBuffer = pTopologicalOperator.Buffer(dQueryDistance)
                    pFilterGeo = New SpatialFilter
                    Dim pPolyLine As IPolyline
                    pFilterGeo.GeometryField = pFeatCls.ShapeFieldName
                    ' Intersects matches any line touching the buffer, including a line lying
                    ' wholly inside the circle.
                    pFilterGeo.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                    pFilterGeo.Geometry = pBuffer
                    Dim iFeatureCount As Integer = pFeatCls.FeatureCount(pFilterGeo)
                    Dim dDistanceC As Double = System.Double.MaxValue

                    ' dDistanceC starts at the largest Double, so the first candidate always
                    ' becomes the nearest. QueryPointAndDistance without segment extension gives
                    ' each line's shortest distance to the point; the smallest wins, a tie keeps
                    ' the earlier feature, and with no candidate dEdgeID stays 0.
                    If iFeatureCount > 0 Then

                        Try

                            pSearchCursor = pFeatCls.Search(pFilterGeo, False)
                            pSearchFeature = pSearchCursor.NextFeature()

                            ' An error inside the loop ends the search, keeping the best edge
                            ' found so far.
                            Do Until pSearchFeature Is Nothing
                                pPolyLine = pSearchFeature.Shape

                                pPointTemp = New Point

                                pPolyLine.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, resultPoint, False, pPointTemp, dAlongDistance, dDistance, bIsFromPoint)
                                If dDistance < dDistanceC Then
                                    dDistanceC = dDistance
                                    dEdgeID = pSearchFeature.OID

                                End If

                                pSearchFeature = pSearchCursor.NextFeature()

                            Loop
                        Catch ex As Exception
                        End Try

                    End If

                    ' return a array of elements ie junctions, edges
                    Dim pEnumNetEIDEdgebiased As IEnumNetEID
                    Dim pEnumNetEIDJunctionbiased As IEnumNetEID
                    Dim pEnumNetELJunctionsbiased As IEnumNetEID
                    Dim pEnumNetEIDEdgeFromJuncbiased As IEnumNetEID

                    Dim junctionID As Integer
                    Dim pFeatureEdge As IFeature

                    ' A junctionID of -1 means no start junction. With pUpDown set, the network
                    ' junction at the ToPoint of the snapped edge is looked up and passed as well.
                    junctionID = -1
                    If pUpDown Then
                        Dim pPolyLineTemp As IPolyline
                        pFeatureEdge = pFeatCls.GetFeature(dEdgeID)
                        pPolyLineTemp = pFeatureEdge.ShapeCopy
                        Dim pPointTempt As IPoint = New Point()
                        pPointTempt = pPolyLineTemp.ToPoint
                        junctionID = pNet.JunctionElement(pPointTempt)
                    End If
                    ' The edge class's ObjectClassID and the snapped edge OID identify the start
                    ' edge. TraceUpstream1 fills the four element enumerations, and stoEx is then
                    ' used to decide how the ID arrays are built.
                    classIDBarrier = pFeatCls.ObjectClassID
                    Dim stoEx As Boolean = False
                    ApHydroConfig.TraceUpstream1(pNet, classIDBarrier, dEdgeID, pMapNet, intDir, esriFlowElements.esriFEJunctionsAndEdges, tmpResult, pEnumNetEIDEdgebiased, pEnumNetEIDEdgeFromJuncbiased, pEnumNetELJunctionsbiased, pEnumNetEIDJunctionbiased, junctionID, stoEx)

                    ' Only classes that take part in the network get results. Line and polygon
                    ' classes read the edge-from-junction enumeration together with stoEx; point
                    ' and multipoint classes read the edge-biased enumeration.
                    For Each idx As String In hashNHD.Keys

                        sName = idx
                        pFeatCls = hashNHD(sName)

                        If Not pFeatCls Is Nothing Then
                            Dim iClsIDDrain As Integer = pFeatCls.FeatureClassID
                            If ApHydroConfig.IsInNetwork(pNet, iClsIDDrain) Then

                                If Not pFeatCls.ShapeType = esriGeometryType.esriGeometryPoint And Not pFeatCls.ShapeType = esriGeometryType.esriGeometryMultipoint Then
                                    If Not pEnumNetEIDEdgeFromJuncbiased Is Nothing Then
                                        hashDistances = ApHydroConfig.GetNetFeaturesForNHDTrace(pNet, pEnumNetEIDEdgeFromJuncbiased, pFeatCls, False, stoEx)
                                    End If
                                Else
                                    If Not pEnumNetEIDEdgebiased Is Nothing Then
                                        hashDistances = ApHydroConfig.GetNetFeaturesForNHDTrace(pNet, pEnumNetEIDEdgebiased, pFeatCls, True, False)
                                    End If
                                End If

                                ' hashDistances maps an index, held as a string key, to a feature
                                ' ID. With stoEx the array gets an extra slot 0 holding the start
                                ' edge, so 3 entries give ReDim arrID(3), slots 0 to 3; without
                                ' it, 3 entries give slots 0 to 2. A non-numeric or out-of-range
                                ' key is logged and that entry is skipped.
                                If Not hashDistances Is Nothing AndAlso hashDistances.Values.Count > 0 Then
                                    If stoEx Then

                                        ReDim arrID(hashDistances.Values.Count)
                                        arrID(Int(0)) = dEdgeID
                                    Else
                                        ReDim arrID(hashDistances.Values.Count - 1)
                                    End If

                                    For Each idx2 As String In hashDistances.Keys
                                        Try
                                            ID_Point = hashDistances(idx2)
                                            arrID(Int(idx2)) = ID_Point

                                        Catch ex As Exception
                                            ApConfig.Write2Log(ex.Message & "," & ex.StackTrace, bAddTime:=-1)
                                        End Try
                                    Next
                                    ' The ID array is stored in htParams under the layer's own
                                    ' name, which is where the per-layer trace result is read
                                    ' from.
                                    ApConfig.HashtableAddValue(htParams, sName, arrID, True)

                                End If
                            End If

                        End If

                    Next
                Else
                    ' A missing geometric network is only reported as a warning; the name table
                    ' and extent step still run.
                    If messages Is Nothing = False Then
                        messages.AddWarning("Geometric network " & sNetworkName & " not found.")
                    End If

                End If
            End If
            ' htLayerName2FC passes the opened classes on, keyed by layer name.
            ApConfig.HashtableAddValue(htParams, "htLayerName2FC", hashNHD, True)

            If (iDebug And 1) = 1 Then

                ApConfig.Write2Log("before GetExtentofSelectedFeatures", bAddTime:=True, nTime:=dStartTicks)
            End If
            ' The extent step runs before the Finally block releases pWSNet, so it can still use
            ' the network workspace.
            GetExtentOfSelectedFeatures(pMap, arrayNHD, htParams, pWSNet)
            If (iDebug And 1) = 1 Then
                ApConfig.Write2Log("after GetExtentofSelectedFeatures", bAddTime:=True, nTime:=dStartTicks)
            End If

        Catch ex As Exception
            ' Any unexpected error is stored under the class name key in htParams and logged.
            ' Control then reaches lb_Exit, so the caller still gets htParams back.
            If messages Is Nothing = False Then
                messages.AddWarning(ex.ToString)
            End If
            ApConfig.HashtableAddValue(htParams, _ClassName, ex.Message & "," & ex.StackTrace, False)
            ApConfig.Write2Log("doNHDTrace: " & ex.ToString, bAddTime:=-1)

        Finally
            If (iDebug And 1) = 1 Then
                ApConfig.Write2Log("ArcHydroOp doNHDTrace", bAddTime:=True, nTime:=dStartTicks)
            End If
            If (iDebug And 8) = 8 Then
                ApConfig.HashtableAddValue(htParams, "ArcHydroOp_ds:", ApConfig.GetDSMsg(dStartTicks, sUnit:="s"), False)
            End If
            ' COM references to the search cursor, network and workspace are released here rather
            ' than left to finalization. The Finally also runs on every GoTo out of the Try.
            If Not pSearchCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pSearchCursor)
                pSearchCursor = Nothing
            End If
            If Not pNet Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pNet)
                pNet = Nothing
            End If
            If Not pWSNet Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pWSNet)
                pWSNet = Nothing
            End If
            ' After the explicit releases, a full garbage collection runs, which also finalizes
            ' any other unreferenced COM wrappers.
            GC.Collect()

        End Try
' lb_Exit sets the return value for paths that jump here without it; lb_Exit2 is the target for
' paths that have already set doNHDTrace.
lb_Exit:
        doNHDTrace = htParams
lb_Exit2:
    End Function

#End Region

End Class
