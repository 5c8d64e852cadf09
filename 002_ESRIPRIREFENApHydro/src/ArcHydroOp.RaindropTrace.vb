' Finds the stream line nearest an input point, traces the drainage network from that line, and
' returns every result inside the same parameter hashtable it was given. Control runs through a
' fixed sequence. First come the configuration lookups: network name, data paths and the layer set
' for the network. Next, a polygon index picks the per-unit workspace when a network polygon layer
' is configured. A buffer search then finds the nearest line feature. If a geometric network
' exists and a line lies within tolerance, the trace starts straight from that line; otherwise a
' flow-direction path from the point is built first and the same trace follows. Geometries move
' between the point's spatial reference and the line layer's whenever their names differ, and all
' resulting paths are merged into one Z-aware polyline. Exceptions are caught by the function's
' own outer handler and written into the hashtable, so the caller always gets htParams back.
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.DataSourcesRaster
Imports System.Runtime.InteropServices
Partial Public Class ArcHydroOp

    ''' <param name="pMapNet">for version 9.2 for NHD drainage network</param>
    ''' <returns>pathPolyline, lineFeatures</returns>
    Public Shared Function doRaindropTrace(ByVal pPoint As IPoint, _
        ByVal pMap As IMap, ByVal bNeedProjection As Boolean, _
        ByVal htParams As Hashtable, _
        Optional ByVal pMapNet As IMap = Nothing, _
        Optional ByRef messages As IGPMessages = Nothing, _
        Optional ByRef exMessage As String = "") As Hashtable

        ' The two edge enumerations are filled by the trace call as ByRef outputs; only
        ' pEnumNetEIDUp is read afterwards, to turn traced elements into line feature OIDs.
        Dim pEnumNetEIDDown As ESRI.ArcGIS.Geodatabase.IEnumNetEID = Nothing
        Dim pEnumNetEIDUp As ESRI.ArcGIS.Geodatabase.IEnumNetEID = Nothing
        Dim sMsg As String
        Dim pGeo As IGeometry
        Dim pNetwork As IGeometricNetwork
        Dim sNetDatapath As String
        Dim pativeView As IActiveView
        Dim pEnv As IEnvelope
        Dim pWS As IWorkspace
        Dim pDataset As ESRI.ArcGIS.Geodatabase.IDataset
        Dim pFeatureLayer As IFeatureLayer
        Dim pProgWorkMgr As ApProgworkMgr
        Dim nStreamDist As Double
        Dim pUtils As ApUtilsGen
        Dim pSearchGeoDataset As IGeoDataset
        Dim pFeature As IFeature = Nothing
        ' ApDebug is a bit mask: bit 1 enables the summary and timing log lines, bit 2 enables the
        ' verbose diagnostic lines.
        Dim ApDebug As Integer = 0
        Dim sConfigNodeName As String
        Dim sNetworkName As String
        Dim pNode As System.Xml.XmlNode
        Dim sXMLConfig As String
        Dim pSpRef As ISpatialReference2
        Dim exInput As String
        Dim sNetworkLayerName As String
        Dim sNetworkIndex As String
        Dim ipFWorkspace As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace
        Dim pPoint2 As IPoint
        Dim ipPoint2 As IPoint
        Dim sNetworkPath As String
        ' lMeasure is never reassigned, so -9999 acts as a fixed key for the path-to-network
        ' polyline in the result table.
        Dim lMeasure As Long = -9999
        Dim dIntersectMeasure As Double = 0
        Dim bNetworkLayerExist As Boolean = False
        Dim LinearRefCode As String = ""
        Dim bHasNetCode As Boolean
        Dim bReprojInput As Boolean = False
        Dim n As Integer
        Dim lLineOID As Integer
        ' Stays -1 until the nearest-line loop picks a feature OID; that OID is the start element
        ' passed to TraceUpstream1.
        Dim LinerefFeatureID As Integer = -1
        Dim pLinerefField As ApField
        Dim pDistFilter As ISpatialFilter
        Dim pTopoOper As ITopologicalOperator
        Dim pFeatCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim pLine2 As IPolyline
        Dim pIntersectedPoint As IPoint
        Dim dIntersectDist As Double
        Dim plineTemp As IPolyline
        ' dTemp receives the perpendicular distance from the point to a candidate line; dMinDist
        ' keeps the smallest seen so far.
        Dim dTemp, dMinDist As Double
        Dim bRightside As Boolean
        Dim linerefSearchDistGeo As Double
        Dim dSearchTol As Double
        Dim pLoids As List(Of Long) = Nothing
        Dim pPolylineCol, nPolyLine As IGeometryCollection
        Dim nPath As IPath
        Dim i As Integer
        Dim pDictPathes As Hashtable
        Dim nDictProjected As Hashtable
        Dim htConnectedFeatureClass As Hashtable
        Dim oEntry As DictionaryEntry
        Dim pPolyLine As IPolyline
        Dim pPolyLine2 As IPolyline
        Dim pPathColl As IPointCollection
        Dim pPointIntersect As IPoint
        Dim pFdrGrid As IRaster
        Dim pRasterWkSpace As IRasterWorkspace
        Dim pFlowDirDataset As IRasterDataset
        Dim pFlowDirLayer As ApLayer
        Dim pFlowDirPath As IGeometryCollection
        Dim sHucValue As String
        Dim pHucPointColl As IPointCollection
        Dim ipHucSpRef As ISpatialReference2
        Dim exRL As String
        Dim ipPointSpRef As ISpatialReference2
        Dim sGDBfromXML As String
        Dim pGeoDataset As IGeoDataset
        Dim pLayers As ApLayers
        Dim ipHUCPOlyfclass As IFeatureClass
        Dim hucField2 As ApField
        Dim pfcHUCPoly As IFeatureClass
        Dim pHUCPolySpRef2 As ISpatialReference2
        Dim CurWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace2
        Dim pDsnDist As String = ""
        Dim strTempDataset As String
        Dim ipLineFeatureClass As IFeatureClass
        Dim tmpWorkspace As IFeatureWorkspace
        Dim pHUCPolyField As ApField
        ' Tick count at entry, handed to the log calls that report the run's timing.
        Dim startTime As Long = DateTime.Now.Ticks

        Try
            'has to use the NHD function node for multi-networks
            nDictProjected = New Hashtable
            pProgWorkMgr = ApConfigWork.apProgMgr
            pUtils = pProgWorkMgr.pUtils
            ' Without a map there is no extent, so the width-based search-distance fallback below
            ' cannot apply.
            If pMap IsNot Nothing Then
                pativeView = CType(pMap, IActiveView)
                pEnv = pativeView.Extent
            End If

            sXMLConfig = ApFramework.ApConfigBasic.HashtableGetString(htParams, "XMLCONFIG", "")
            sConfigNodeName = ApConfig.ConfigNodeName("")
            ' Later layer lookups and both trace calls use pMapNet, so it falls back to the main
            ' map when no separate network map is given.
            If pMapNet Is Nothing Then pMapNet = pMap
            Try
                ' A missing or non-numeric ApDebug entry makes the conversion throw, and the
                ' global WebDebug mask is used instead.
                ApDebug = CType(ApFramework.ApConfigBasic.HashtableGetValue(htParams, "ApDebug", Nothing, True), Integer)
            Catch ex As Exception
                ApDebug = ApFramework.ApConfigBasic.WebDebug
            End Try


            If (ApDebug And 2) = 2 Then
                ' Records whether the input point and the map carry spatial references, which
                ' decides the projection steps further down.
                ApConfig.Write2Log("begin doRaindropTrace - pPoint.spatRef is nothing: " & (pPoint.SpatialReference Is Nothing), False, -1, True, "", Nothing)
                ApConfig.Write2Log("                      - pMap.spatRef is nothing: " & (pMap.SpatialReference Is Nothing), False, -1, True, "", Nothing)
            End If
            'Seems we want a number so this cannot be string
            Try
                ' Search tolerance, in the point's units: SearchTolScale when present. Otherwise
                ' it is one eightieth of the map extent width, e.g. an 8000-unit wide view gives
                ' 100. With no map and no parameter it keeps its default of zero.
                nStreamDist = CType(ApFramework.ApConfigBasic.HashtableGetValue(htParams, "SearchTolScale", Nothing, True), Double)
            Catch ex As Exception
                Try
                    If pEnv IsNot Nothing Then
                        nStreamDist = pEnv.Width / 80
                    End If
                Catch exp As Exception
                    ' Only reached when reading the extent width itself throws.
                    nStreamDist = 5
                End Try
            End Try

            'define default value for search layer name in GlobalDataPath
            sNetworkName = CStr(ApFramework.ApConfigBasic.HashtableGetValue(htParams, "NetworkName", "", True))
            ' The request parameter wins; the NHDTrace function node in the configuration is the
            ' fallback source of the network name.
            If sNetworkName = "" Then sNetworkName = ApConfigWork.apProgMgr.GetFunctionParam(sConfigNodeName, "NHDTrace", "NHDNetwork", "", "")
            ' Without a network name nothing can be located, so the message is stored and the
            ' function returns at once; the Finally block still runs.
            If sNetworkName = "" Then
                sMsg = "The name of the network to trace is not defined in the configuration XML."
                ApConfig.Write2Log(sMsg, True, startTime, True, "", Nothing)
                ApFramework.ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", sMsg, True)
                doRaindropTrace = htParams
                Exit Function
            Else
                If (ApDebug And 2) = 2 Then
                    ApConfig.Write2Log("        sNetworkName: " & sNetworkName, False, -1, True, "", Nothing)
                End If
            End If
            'Get other required parameters from the XML Config
            Dim strHucPath, strsdePath As String
            ' DataPath is normalised to end in a backslash because it is later joined directly to
            ' a unit value to form a raster workspace path.
            strHucPath = pProgWorkMgr.GetFunctionParam(sConfigNodeName, "GlobalPointDelineation", "DataPath", "", "")
            If Right(strHucPath, 1) <> "\" Then strHucPath = strHucPath & "\"
            strsdePath = strHucPath
            ' The normalised DataPath is also published in htParams for callers.
            ApFramework.ApConfigBasic.HashtableAddValue(htParams, "DataPath", strHucPath, False)
            'Try to open the required workspace in the affected path or global path
            strHucPath = pProgWorkMgr.GetFunctionParam(sConfigNodeName, "GlobalPointDelineation", "GlobalDataPath", "", "")
            ' The global workspace holds the polygon layers used to find the unit containing the
            ' point; if it cannot be opened the run ends via ExitSub.
            Dim m_pHUCWS = pProgWorkMgr.pUtils.OpenFeatureWorkspace(strHucPath)
            If m_pHUCWS Is Nothing Then
                ApFramework.ApConfigBasic.HashtableAddValue(htParams, "GlobalDataPath_ERR", "Cannot load global workspace from " & strHucPath, False)
                ApConfig.Write2Log("GlobalDataPath_ERR: Cannot load global Workspace from " & strHucPath, True, -1, True, "", Nothing)
                GoTo ExitSub
            Else
                ApFramework.ApConfigBasic.HashtableAddValue(htParams, "GlobalDataPath", m_pHUCWS, False)
            End If
            If (ApDebug And 2) = 2 Then
                ApConfig.Write2Log(strHucPath & " is nothing=" & CStr(m_pHUCWS Is Nothing), False, -1, True, "", Nothing)
            End If

            'Get the layer names
            pNode = pProgWorkMgr.GetFunctionParamNode(ApConfig.ConfigNodeName(""), "NHDTrace", ApConfigWork.K_LayersNode & "[@TagName='" & sNetworkName & "']", "", "")
            If pNode Is Nothing Then
                ApConfig.Write2Log("ApFunctionNode: (" & ApConfig.ConfigNodeName("") & ") NHDTrace with " & ApConfigWork.K_LayersNode & "[@TagName='" & sNetworkName & "']" & " is not found", False, -1, True, "", Nothing)
                ' A missing layer node is reported through both RETURNCODE and RETURNMSG before
                ' leaving.
                ApFramework.ApConfigBasic.HashtableAddValue(htParams, "RETURNCODE", ApHydroConfig.EnumReturns.ConfigNodeNotFound, False)
                ApFramework.ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "NetworkLayers node for network " & sNetworkName & " not found.", False)
                GoTo ExitSub
            End If
            ' LinearRefLayer is the tag for the network's line layer, the one searched for the
            ' nearest stream.
            Dim pLayers2 As ApLayers = ApConfigWork.apProgMgr.GetApLayers(pNode, "TagName")
            Dim pLinerefApLayer As ApLayer = pLayers2.GetApLayerByTagName("LinearRefLayer") 'linear reference layer

            ' The geotransformation area is handed to every projectGeo call so datum shifts use
            ' the same area throughout.
            exRL = ApFramework.ApConfigBasic.HashtableGetValue(htParams, "GeoTransformationArea", Nothing, True)
            ' The point's own spatial reference is preferred; the map's is the fallback for a
            ' point that carries none.
            If pPoint IsNot Nothing Then ipPointSpRef = CType(pPoint.SpatialReference, ESRI.ArcGIS.Geometry.ISpatialReference2)
            'If no spatial reference comes with the pPoint
            If ipPointSpRef Is Nothing Then
                If pMap IsNot Nothing Then
                    ipPointSpRef = CType(pMap.SpatialReference, ESRI.ArcGIS.Geometry.ISpatialReference2)
                End If
            End If

            ' When a network polygon layer is configured, the polygon containing the point names
            ' the workspace holding that part of the network.
            Dim pApLayer3 As ApLayer = pLayers2.GetApLayerByTagName("NetworkPoly") 'network polygon
            If pApLayer3 IsNot Nothing Then
                sNetworkLayerName = pApLayer3.Name
                If (ApDebug And 2) = 2 Then ApConfig.Write2Log("network catalog polygon layer= " & sNetworkLayerName, False, -1, True, "", Nothing)
                ' With a network map the polygon class comes from its layer; without one it is
                ' opened by name from GlobalDataPath.
                If pMapNet IsNot Nothing Then
                    pFeatureLayer = pUtils.GetpLayerByDatasetName(pMapNet, sNetworkLayerName, "")
                    If pFeatureLayer IsNot Nothing Then
                        ' A layer whose data source is broken reports Valid as False, and reading
                        ' its FeatureClass is also guarded.
                        If pFeatureLayer.Valid Then 'the layer maybe 'missing'
                            Try
                                ipHUCPOlyfclass = pFeatureLayer.FeatureClass
                            Catch ex As Exception
                                ipHUCPOlyfclass = Nothing
                            End Try
                        End If
                    End If
                Else
                    sGDBfromXML = ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), "GlobalPointDelineation", "GlobalDataPath", "", "")
                    m_pHUCWS = ApConfigWork.apProgMgr.pUtils.OpenFeatureWorkspace(sGDBfromXML)
                    Try
                        ipHUCPOlyfclass = ApConfigWork.apProgMgr.pUtils.OpenFeatureClass(m_pHUCWS, sNetworkLayerName)
                    Catch ex As Exception
                        ipHUCPOlyfclass = Nothing
                    End Try
                End If
                ' Without the polygon class the unit cannot be resolved, so the hashtable is
                ' returned as is; a warning is added only when a messages object was passed.
                If (ipHUCPOlyfclass Is Nothing) Then
                    If Not (messages Is Nothing) Then messages.AddWarning(pApLayer3.Name & " layer not found in globalDataPath " & sGDBfromXML & ".")
                    doRaindropTrace = htParams
                    Exit Function
                End If
                If Not ipHUCPOlyfclass Is Nothing Then
                    Try
                        If (ApDebug And 2) = 2 Then ApConfig.Write2Log("fcNetworkPolygon Is Nothing " & CStr(ipHUCPOlyfclass Is Nothing), False, -1, True, "", Nothing)
                        ' Field indexes must be resolved against the opened class before
                        ' GetApFieldByTagName returns a usable index.
                        pApLayer3.Fields.UpdateFieldsIndex(ipHUCPOlyfclass)
                        hucField2 = pApLayer3.Fields.GetApFieldByTagName("Name")
                        If hucField2 Is Nothing Then
                            ApConfig.Write2Log("Name field not found in " & ipHUCPOlyfclass.AliasName & ".", False, -1, True, "", Nothing)
                            ApFramework.ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "Name field not found in " & ipHUCPOlyfclass.AliasName & ".", False)
                            GoTo ExitSub
                        End If
                        If ipHUCPOlyfclass IsNot Nothing Then
                            pGeoDataset = CType(ipHUCPOlyfclass, ESRI.ArcGIS.Geodatabase.IGeoDataset)
                            If (ApDebug And 2) = 2 Then
                                ApConfig.Write2Log("ippPointSpRef " & CStr(ipPointSpRef Is Nothing), False, -1, True, "", Nothing)
                                ApConfig.Write2Log("pGeoDataset.SpatialReference " & CStr(pGeoDataset.SpatialReference Is Nothing), False, -1, True, "", Nothing)
                            End If
                            ' The point is projected into the polygon layer's reference only when
                            ' both references exist and their names differ; equal names are
                            ' treated as the same system.
                            If Not ipPointSpRef Is Nothing And Not pGeoDataset.SpatialReference Is Nothing Then
                                ipHucSpRef = CType(pGeoDataset.SpatialReference, ESRI.ArcGIS.Geometry.ISpatialReference2)
                                If (ApDebug And 2) = 2 Then
                                    ApConfig.Write2Log("ippPointSpRef " & ipPointSpRef.Name, False, -1, True, "", Nothing)
                                    ApConfig.Write2Log("ipNetworkPolyspref " & ipHucSpRef.Name, False, -1, True, "", Nothing)
                                End If
                                If Not ipPointSpRef.Name = ipHucSpRef.Name Then
                                    ipPoint2 = CType(GeometryHelper.projectGeo(CType(pPoint, IGeometry2), ipHucSpRef, exRL, exMessage), IPoint)
                                End If
                            End If
                            'For multiple network, the projection fail the networklink Point
                            If ipPoint2 Is Nothing Then ipPoint2 = pPoint
                            ' The returned index string names the per-unit workspace holding this
                            ' part of the network.
                            sNetworkIndex = getHucIndex(ipPoint2, ipHUCPOlyfclass, hucField2.index)
                            If (ApDebug And 2) = 2 Then ApConfig.Write2Log("doRaindropTrace NetworkIndex retrieved for multi networks = " & sNetworkIndex, False, -1, True, "", Nothing)
                        End If
                    Catch ex As Exception
                        ApConfig.Write2Log("doRaindropTrace: " & ex.ToString, False, -1, True, "", Nothing)
                    End Try

                End If
            End If
            If (ApDebug And 2) = 2 Then ApConfig.Write2Log("doRaindropTrace NetworkIndex= " & sNetworkIndex, False, -1, True, "", Nothing)
            ' Four workspace paths are tried in order. With DataPath C:\Net\ and index 0101 they
            ' are C:\Net\0101.gdb, C:\Net\0101.mdb, C:\Net\0101\0101.gdb and C:\Net\0101\0101.mdb.
            If sNetworkIndex <> "" Then
                sNetDatapath = ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), "NHDTrace", ApConfigWork.K_LayersNode & "[@TagName='" & sNetworkName & "']/DataPath", "", "")
                If Right(sNetDatapath, 1) <> "\" Then sNetDatapath = sNetDatapath & "\"
                'first check if the gdb file exists; if exists, open the workspace
                pDsnDist = sNetDatapath & sNetworkIndex & ".gdb"
                CurWorkspace = pProgWorkMgr.pUtils.Try2OpenFileGDB(pDsnDist, ApConstants.esriFileGDB.ALL)
                If CurWorkspace Is Nothing Then 'file geodatabase does not exist, check for personal gdb
                    pDsnDist = sNetDatapath & sNetworkIndex & ".mdb"
                    ipFWorkspace = pProgWorkMgr.pUtils.OpenAccessWorkSpace(pDsnDist, 0)
                Else
                    ipFWorkspace = CType(CurWorkspace, IFeatureWorkspace)
                End If
                If ipFWorkspace Is Nothing Then
                    'Check if they are in the network name folders
                    pDsnDist = sNetDatapath & sNetworkIndex & "\" & sNetworkIndex & ".gdb"
                    CurWorkspace = pProgWorkMgr.pUtils.Try2OpenFileGDB(pDsnDist, ApConstants.esriFileGDB.ALL)
                    If CurWorkspace Is Nothing Then 'file geodatabase does not exist, check for personal gdb
                        pDsnDist = sNetDatapath & sNetworkIndex & "\" & sNetworkIndex & ".mdb"
                        ipFWorkspace = pProgWorkMgr.pUtils.OpenAccessWorkSpace(pDsnDist, 0)
                    Else
                        ipFWorkspace = CType(CurWorkspace, IFeatureWorkspace)
                    End If
                End If
                If (ApDebug And 2) = 2 Then
                    If Not ipFWorkspace Is Nothing Then
                        ApConfig.Write2Log("doRaindropTace multi network workspace found: " & pDsnDist, False, -1, True, "", Nothing)
                    Else
                        ApConfig.Write2Log("doRaindropTace multi network workspace not found: " & pDsnDist, False, -1, True, "", Nothing)
                    End If
                End If
                ' A failure to open the line class is swallowed here; the empty result is logged
                ' just below.
                Try
                    ipLineFeatureClass = pProgWorkMgr.pUtils.OpenFeatureClass(ipFWorkspace, Trim(pLinerefApLayer.Name)) 'network line
                    If Not ipLineFeatureClass Is Nothing Then
                        ApFramework.ApConfigBasic.HashtableAddValue(htConnectedFeatureClass, pLinerefApLayer.Name, ipLineFeatureClass, False)
                    End If
                Catch ex As Exception

                End Try
            Else
                ' Without a unit index, the line layer comes from the map when there is one, or
                ' else from a single geodatabase named by NetworkGDBPath.
                If Not pMap Is Nothing Then
                    pFeatureLayer = pUtils.GetpLayerByDatasetName(pMap, pLinerefApLayer.Name, "")
                    If pFeatureLayer IsNot Nothing Then
                        If pFeatureLayer.Valid Then 'the layer maybe 'missing'
                            Try
                                ipLineFeatureClass = pFeatureLayer.FeatureClass
                            Catch ex As Exception
                                ipLineFeatureClass = Nothing
                            End Try
                        End If
                    End If
                Else
                    'when no network polygon layer, get all layers info in one geoDB like NHDPlus data
                    ' This code work for NHDPlus data
                    strTempDataset = "NHDTrace"
                    sNetDatapath = ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), strTempDataset, ApConfigWork.K_LayersNode & "[@TagName='" & sNetworkName & "']/NetworkGDBPath", "", "")
                    ' An empty NetworkGDBPath ends the run with a warning when a messages object
                    ' is available.
                    If sNetDatapath = "" Then
                        If messages IsNot Nothing Then
                            messages.AddWarning("NetworkGDBPath node not set under node ApFunction(" & strTempDataset & ")\" & ApConfigWork.K_LayersNode & "[@TagName='" & sNetworkName & "']")
                            GoTo ExitSub
                        End If
                    End If
                    tmpWorkspace = ApConfigWork.apProgMgr.pUtils.OpenFeatureWorkspace(sNetDatapath)
                    Try
                        ipLineFeatureClass = ApConfigWork.apProgMgr.pUtils.OpenFeatureClass(tmpWorkspace, pLinerefApLayer.Name) 'network line
                    Catch ex As Exception
                        ipLineFeatureClass = Nothing
                    End Try
                End If
            End If

            If ipLineFeatureClass Is Nothing Then
                ApConfig.Write2Log("doRaindrop Trace: No linear reference layer found.", False, -1, True, "", Nothing)
            End If
            ' Everything from here to the line search needs the line class; without it the network
            ' branch is skipped and only the log line below runs.
            If Not ipLineFeatureClass Is Nothing Then
                pDataset = CType(ipLineFeatureClass, ESRI.ArcGIS.Geodatabase.IDataset)
                pWS = pDataset.Workspace

                If (ApDebug And 2) = 2 Then
                    ApConfig.Write2Log("doRaindrop Trace: Linear reference layer workspace: " & pWS.PathName, False, -1, True, "", Nothing)
                End If
                ' The geometric network is looked up by the network name in the same workspace as
                ' the line class.
                pDataset = ApConfig.GetpDataset(pWS, sNetworkName, ESRI.ArcGIS.Geodatabase.esriDatasetType.esriDTAny)
                If Not pDataset Is Nothing Then
                    Try
                        pNetwork = CType(pDataset, IGeometricNetwork)
                        ' The line class ID is what the trace uses to identify which class the
                        ' start edge belongs to.
                        lLineOID = ipLineFeatureClass.ObjectClassID
                    Catch ex As Exception
                        ApConfig.Write2Log(ex.ToString & ", " & pWS.PathName, False, -1, True, "", Nothing)
                    End Try
                End If
                If (ApDebug And 2) = 2 Then
                    ApConfig.Write2Log(sNetworkName & " is nothing=" & CStr(pNetwork Is Nothing), False, -1, True, "", Nothing)
                End If
                'Check the spref
                pSearchGeoDataset = CType(ipLineFeatureClass, ESRI.ArcGIS.Geodatabase.IGeoDataset)
                pSpRef = CType(pSearchGeoDataset.SpatialReference, ESRI.ArcGIS.Geometry.ISpatialReference2)
                ' Reprojection is needed only when both references exist and their names differ;
                ' the same flag later governs projecting results back.
                If Not pSpRef Is Nothing And Not ipPointSpRef Is Nothing Then
                    If Not pSpRef.Name = ipPointSpRef.Name Then bReprojInput = True
                End If
                'If the pPoint has different spref from the network line features, projection is needed
                If bReprojInput Then
                    If Not ipPointSpRef.Name = pSpRef.Name Then
                        'GeoTransformation is considered in the projection
                        pPoint2 = CType(GeometryHelper.projectGeo(CType(pPoint, IGeometry2), pSpRef, exRL, exMessage), IPoint)
                    End If
                End If
                ' pPoint2 is the point in the line layer's coordinates, or the original point when
                ' no projection applied.
                If pPoint2 Is Nothing Then pPoint2 = pPoint
                ' The LinearRefCode field is optional. bNetworkLayerExist is true only when it
                ' resolves to a real index, and it controls whether a code is read from the
                ' nearest line.
                pLinerefApLayer.Fields.UpdateFieldsIndex(ipLineFeatureClass)
                pLinerefField = pLinerefApLayer.Fields.GetApFieldByTagName("LinearRefCode")
                If pLinerefField IsNot Nothing AndAlso pLinerefField.index >= 0 Then
                    bNetworkLayerExist = True 'for multiple network, layer concept not exist
                Else
                    bNetworkLayerExist = False
                End If
                ' The buffer is built around a fresh point holding only the X and Y of pPoint2.
                Dim pSearchPoint As IPoint = New ESRI.ArcGIS.Geometry.PointClass()
                pSearchPoint.X = pPoint2.X
                pSearchPoint.Y = pPoint2.Y
                ' pTopoOper keeps this first search point even though pSearchPoint is reassigned
                ' below, so the buffer stays centred on pPoint2.
                pTopoOper = CType(pSearchPoint, ITopologicalOperator)
                ' In a projected line layer the tolerance is used as it stands; a geographic layer
                ' replaces it below.
                Dim linerefSearchDist As Double = nStreamDist
                linerefSearchDistGeo = nStreamDist
                pSearchGeoDataset = CType(ipLineFeatureClass, ESRI.ArcGIS.Geodatabase.IGeoDataset)
                pSpRef = CType(pSearchGeoDataset.SpatialReference, ESRI.ArcGIS.Geometry.ISpatialReference2)
                ' In a geographic layer the tolerance is converted to degrees. A point offset east
                ' by nStreamDist is projected, and its distance from pPoint2 becomes the radius.
                ' With nStreamDist 100 the search point sits 100 units east of the input, and the
                ' projected gap becomes the buffer size.
                If TypeOf pSpRef Is ESRI.ArcGIS.Geometry.IGeographicCoordinateSystem Or TypeOf pSpRef Is ESRI.ArcGIS.Geometry.IGeographicCoordinateSystem2 Then
                    'convert the search distance into distance
                    pSearchPoint = New ESRI.ArcGIS.Geometry.PointClass()
                    pSearchPoint.PutCoords(pPoint.X + nStreamDist, pPoint.Y)
                    pSearchPoint.SpatialReference = ipPointSpRef
                    pSearchPoint = CType(GeometryHelper.projectGeo(CType(pSearchPoint, IGeometry2), pSpRef, exRL, exMessage), IPoint)

                    'create line to get the distance of destination pPoint2 and searchPoint
                    Dim pdisLine As IPolyline = CType(New PolylineClass(), IPolyline)
                    pdisLine.SpatialReference = pSpRef
                    pdisLine.FromPoint = pPoint2
                    pdisLine.ToPoint = pSearchPoint
                    If Not pdisLine Is Nothing Then
                        If Not pdisLine.IsEmpty Then
                            linerefSearchDist = pdisLine.Length
                        End If
                    End If
                    'use SearchTolScaleGeo instead of SearchTolScale for the distance search.
                    Try
                        ' The geographic search tolerance comes from SearchTolScaleGeo, defaulting
                        ' to 0.05 when the entry is missing or not numeric.
                        linerefSearchDistGeo = CType(ApFramework.ApConfigBasic.HashtableGetValue(htParams, "SearchTolScaleGeo", Nothing, True), Double)
                    Catch ex As Exception
                        linerefSearchDistGeo = 0.05
                    End Try
                End If
                ' Circle of radius linerefSearchDist around the point, in the line layer's units.
                pGeo = pTopoOper.Buffer(linerefSearchDist)

                pDistFilter = New SpatialFilter()
                pDistFilter.GeometryField = ipLineFeatureClass.ShapeFieldName
                ' Intersects matches any line touching the buffer, including a line lying wholly
                ' inside the circle.
                pDistFilter.SpatialRel = ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum.esriSpatialRelIntersects
                pDistFilter.Geometry = pGeo

                ' Counting first avoids opening a cursor when no line touches the buffer; zero
                ' matches mark the point as off the network.
                n = ipLineFeatureClass.FeatureCount(pDistFilter)
                ' Starting from the largest Double makes the first candidate always win. A later
                ' candidate replaces it only when strictly closer, so ties keep the earlier
                ' feature.
                dMinDist = Double.MaxValue
                If n > 0 Then
                    bHasNetCode = True
                    Try
                        'Step 3, Find the nearest linear reference
                        pFeatCursor = ipLineFeatureClass.Search(pDistFilter, False)
                        pFeature = pFeatCursor.NextFeature

                        Do Until pFeature Is Nothing
                            pLine2 = CType(pFeature.Shape(), IPolyline)
                            pIntersectedPoint = CType(New PointClass(), IPoint)
                            ' No extension keeps the nearest point on the actual line.
                            ' dIntersectDist receives the distance along the line, dTemp the
                            ' distance from it, and pIntersectedPoint the snapped location.
                            pLine2.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPoint2, False, pIntersectedPoint, dIntersectDist, dTemp, bRightside) 'dTemp is the distance of the points on the line

                            If dTemp < dMinDist Then
                                dMinDist = dTemp
                                'set the default point and measure to the closest point on the line
                                pPointIntersect = pIntersectedPoint
                                LinerefFeatureID = pFeature.OID
                                ' Concatenating with an empty string turns the field value into
                                ' text for the returned code.
                                If bNetworkLayerExist Then LinearRefCode = "" & pFeature.Value(pLinerefField.index)
                            End If
                            pFeature = pFeatCursor.NextFeature
                        Loop
                    Catch ex As Exception
                        ' An error during the scan marks the point as off the network, while any
                        ' nearest line already recorded is kept for later use.
                        bHasNetCode = False
                    End Try
                Else
                    bHasNetCode = False
                End If
            Else
                ApConfig.Write2Log(pLinerefApLayer.Name & " is not found in the map.", False, -1, True, "", Nothing)
            End If

            If (ApDebug And 1) = 1 Then ApConfig.Write2Log("IsOnNetwork=" & bHasNetCode & ", n=" & n, False, -1, True, "", Nothing)
            ' The trace tolerance is the smaller of the two distances. In a projected layer both
            ' hold nStreamDist, so it is used unchanged; in a geographic layer with nStreamDist
            ' 100 and a geo tolerance of 0.05, the result is 0.05.
            dSearchTol = CDbl(IIf(nStreamDist < linerefSearchDistGeo, nStreamDist, linerefSearchDistGeo))

            ' The direct trace runs only when a line was found within tolerance and the geometric
            ' network opened.
            If bHasNetCode AndAlso pNetwork IsNot Nothing Then
                ' The trace starts from the nearest line feature with the downstream flow method;
                ' n is reused for its return value.
                n = ApHydroConfig.TraceUpstream1(pNetwork, lLineOID, LinerefFeatureID, pMapNet, _
                    ESRI.ArcGIS.NetworkAnalysis.esriFlowMethod.esriFMDownstream, _
                    ESRI.ArcGIS.NetworkAnalysis.esriFlowElements.esriFEJunctionsAndEdges, _
                    dSearchTol, pEnumNetEIDDown, pEnumNetEIDUp, Nothing, Nothing, -1, False)
                ' Traced network elements are converted into OIDs of the line class; these are
                ' returned as LOIDS.
                pLoids = ApHydroConfig.GetNetFeaturesForTrace(pNetwork, pEnumNetEIDUp, ipLineFeatureClass, False)
                ' The traced features become a hashtable of polylines, starting at the snapped
                ' point on the nearest line.
                pDictPathes = ApHydroConfig.GetTracePolylines(pPointIntersect, ipLineFeatureClass, pLoids, False, True)
                ' Each traced polyline is tagged with the line layer's reference and projected in
                ' place back into the input point's reference, so callers get results in their own
                ' coordinates.
                If bReprojInput Then
                    For Each oEntry In pDictPathes
                        plineTemp = CType(oEntry.Value, ESRI.ArcGIS.Geometry.IPolyline)
                        If Not plineTemp Is Nothing Then
                            plineTemp.SpatialReference = pSpRef
                            plineTemp.Project(ipPointSpRef)
                        End If
                        ApFramework.ApConfigBasic.HashtableAddValue(nDictProjected, oEntry.Key, plineTemp, True)
                    Next
                Else
                    ' Without reprojection the trace table is used directly as the result table.
                    nDictProjected = pDictPathes
                End If
            Else 'run raindrop trace
                ' DataLayers lists the per-unit layers, including the FlowDirGrid used below.
                pNode = pProgWorkMgr.GetFunctionParamNode(sConfigNodeName, "GlobalPointDelineation", ApConfigWork.K_LayersNode & "[@TagName='DataLayers']", "", "")
                If pNode IsNot Nothing Then
                    'the layers node
                    pLayers = ApConfigWork.apProgMgr.GetApLayers(pNode, "TagName")
                Else
                    ApConfig.Write2Log("No entry found in " & sConfigNodeName & "/GlobalPointDelineation/" & ApConfigWork.K_LayersNode & "[@TagName='DataLayers']", False, -1, True, "", Nothing)
                End If

                ' GlobalLayers supplies the unit polygon layer, opened from the global workspace.
                pNode = pProgWorkMgr.GetFunctionParamNode(sConfigNodeName, "GlobalPointDelineation", ApConfigWork.K_LayersNode & "[@TagName='GlobalLayers']", "", "")
                If pNode IsNot Nothing Then
                    pApLayer3 = ApConfigWork.apProgMgr.GetApLayers(pNode, "TagName").GetApLayerByTagName("HUCPoly") 'huc polygon layer
                    pfcHUCPoly = pProgWorkMgr.pUtils.OpenFeatureClass(m_pHUCWS, Trim(pApLayer3.Name)) 'huc polygon
                    If pfcHUCPoly Is Nothing Then
                        ApFramework.ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "Cannot find " & pApLayer3.Name & " from " & strHucPath, False)
                        ApConfig.Write2Log("HUCPoly_ERR Cannot find " & pApLayer3.Name & " from " & strHucPath, True, -1, True, "", Nothing)
                        GoTo ExitSub
                    End If
                    pSearchGeoDataset = CType(pfcHUCPoly, ESRI.ArcGIS.Geodatabase.IGeoDataset)
                    pHUCPolySpRef2 = CType(pSearchGeoDataset.SpatialReference, ESRI.ArcGIS.Geometry.ISpatialReference2)
                    'Get the HUC unit field for the network polygon from the HUCPoly layer
                    pApLayer3.Fields.UpdateFieldsIndex(pfcHUCPoly)
                    pHUCPolyField = pApLayer3.Fields.GetApFieldByName("Name")
                    ApFramework.ApConfigBasic.HashtableAddValue(htParams, "HUCPoly", pfcHUCPoly, False)
                    ' When the caller requests it, the point is converted into the unit polygon
                    ' layer's reference using the supplied projection text.
                    If bNeedProjection Then
                        pPoint = doProjection1(pPoint, pHUCPolySpRef2, ipPointSpRef, CStr(htParams("FromProjectionText")), exInput)
                    End If
                    'gives back hucindex for geodatabase where the point falls into. Not the network unit.
                    sHucValue = getHucIndex(pPoint, pfcHUCPoly, pHUCPolyField.index)
                    If (ApDebug And 1) = 1 Then ApConfig.Write2Log("Point.x, Point.y=" & pPoint.X & ", " & pPoint.Y & " hucindex, " & sHucValue, False, -1, True, "", Nothing)
                    ' A blank unit value means the point lies outside every unit, reported with
                    ' the HucUnitNotFound code and its standard message.
                    If Trim(sHucValue) = "" Then
                        ApFramework.ApConfigBasic.HashtableAddValue(htParams, "RETURNCODE", ApHydroConfig.EnumReturns.HucUnitNotFound, False)
                        sMsg = ApFramework.ApConfigBasic.HashtableGetString(ApHydroConfig.htReturnMsg, ApHydroConfig.EnumReturns.HucUnitNotFound, "")
                        ApFramework.ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", sMsg, False)
                        GoTo ExitSub
                    Else
                        'GDB path
                        sNetworkPath = strsdePath & sHucValue
                        pRasterWkSpace = pProgWorkMgr.pUtils.OpenRasterWorkspace(sNetworkPath)
                        Try
                            pFlowDirLayer = pLayers.GetApLayerByTagName("FlowDirGrid") 'Flow Direction grid
                            pFlowDirDataset = pProgWorkMgr.pUtils.OpenRasterDataset(Trim(pFlowDirLayer.Name), pWS.PathName, pRasterWkSpace)
                            If (ApFramework.ApConfigBasic.WebDebug And 2) = 2 Then
                                ApConfig.Write2Log("oaplayer is nothing " & CStr(pFlowDirLayer Is Nothing), False, -1, True, "", Nothing)
                                If Not pFlowDirLayer Is Nothing Then
                                    ApConfig.Write2Log(pFlowDirLayer.Name & " " & pWS.PathName, False, -1, True, "", Nothing)
                                    ApConfig.Write2Log("pFdrDataset Is Nothing " & CStr(pFlowDirDataset Is Nothing), False, -1, True, "", Nothing)
                                End If
                            End If
                            If Not pFlowDirDataset Is Nothing Then
                                ' The default raster of the dataset is what the distance operator
                                ' reads.
                                pFdrGrid = pFlowDirDataset.CreateDefaultRaster
                                'do raindrop trace
                            Else
                                ' Thrown into the local handler below, which logs it and re-raises
                                ' it as a FlowDirGrid problem for the outer handler.
                                Throw New System.ApplicationException("Problem with flowdirection layer.")
                            End If

                            ' The single start point is wrapped in a multipoint because the
                            ' cost-path call takes a point collection as its destination.
                            pHucPointColl = New Multipoint()
                            pHucPointColl.AddPoint(pPoint, Type.Missing, Type.Missing)
                            Dim pDistOp As ESRI.ArcGIS.SpatialAnalyst.IDistanceOp = New ESRI.ArcGIS.SpatialAnalyst.RasterDistanceOp
                            ' Passing the flow-direction grid as both cost surface and backlink
                            ' makes the path follow flow directions downhill from the point.
                            pFlowDirPath = pDistOp.CostPathAsPolyline(pHucPointColl, CType(pFdrGrid, IGeoDataset), CType(pFdrGrid, IGeoDataset))
                            If Not pFlowDirPath Is Nothing Then
                                If pFlowDirPath.GeometryCount > 0 Then
                                    If (ApDebug And 2) = 2 Then ApConfig.Write2Log("bHasReachCode=" & bNetworkLayerExist & ", Field index= " & If(pLinerefField Is Nothing, -1, pLinerefField.index), False, -1, True, "", Nothing)
                                    If Not pPointIntersect Is Nothing Then ApConfig.Write2Log("pPointIntersect xy " & pPointIntersect.X & " " & pPointIntersect.Y, False, -1, True, "", Nothing)
                                    ' Only the first path of the result is used as the flow line.
                                    pPolyLine = CType(pFlowDirPath.Geometry(0), IPolyline)
                                    pSearchGeoDataset = CType(ipLineFeatureClass, ESRI.ArcGIS.Geodatabase.IGeoDataset)
                                    pSpRef = CType(pSearchGeoDataset.SpatialReference, ESRI.ArcGIS.Geometry.ISpatialReference2)
                                    pSearchGeoDataset = CType(pfcHUCPoly, ESRI.ArcGIS.Geodatabase.IGeoDataset)
                                    pHUCPolySpRef2 = CType(pSearchGeoDataset.SpatialReference, ESRI.ArcGIS.Geometry.ISpatialReference2)
                                    ' The flow line is moved into the line layer's reference when
                                    ' the two references differ by name, so it can be compared
                                    ' with the network lines.
                                    If bNeedProjection Then
                                        If Not pSpRef Is Nothing Then
                                            If Not pHUCPolySpRef2.Name = pSpRef.Name Then
                                                pPolyLine.SpatialReference = pHUCPolySpRef2
                                                pPolyLine.Project(pSpRef)
                                                pPolyLine2 = pPolyLine
                                            End If
                                        End If
                                    End If
                                    ' GetLine2River receives the nearest-line details found
                                    ' earlier. When the layer has no code field, -1 is passed as
                                    ' the field index.
                                    If bNetworkLayerExist Then
                                        pPolyLine = ApHydroConfig.GetLine2River(ipLineFeatureClass, pPolyLine, pPointIntersect, dMinDist, pLinerefField.index, LinearRefCode, pPathColl, LinerefFeatureID)
                                    Else
                                        ApConfig.Write2Log("doRaindropTrace: Reachcode field not found in linear reference layer.", False, -1, True, "", Nothing)
                                        pPolyLine = ApHydroConfig.GetLine2River(ipLineFeatureClass, pPolyLine, pPointIntersect, dMinDist, -1, LinearRefCode, pPathColl, LinerefFeatureID)
                                    End If
                                    If (ApDebug And 2) = 2 Then ApConfig.Write2Log("pPath2NetworkLine is nothing =" & CStr(pPolyLine Is Nothing), False, -1, True, "", Nothing)
                                    If pMapNet Is Nothing Then pMapNet = pMap
                                    ' Same trace as in the network branch, started from the
                                    ' nearest line feature found earlier.
                                    n = ApHydroConfig.TraceUpstream1(pNetwork, lLineOID, LinerefFeatureID, pMapNet, _
                                        ESRI.ArcGIS.NetworkAnalysis.esriFlowMethod.esriFMDownstream, _
                                        ESRI.ArcGIS.NetworkAnalysis.esriFlowElements.esriFEJunctionsAndEdges, _
                                        dSearchTol, pEnumNetEIDDown, pEnumNetEIDUp, Nothing, Nothing, -1, False)

                                    pLoids = ApHydroConfig.GetNetFeaturesForTrace(pNetwork, pEnumNetEIDUp, ipLineFeatureClass, False)
                                    pDictPathes = ApHydroConfig.GetTracePolylines(pPointIntersect, ipLineFeatureClass, pLoids, False, True)
                                    ' When projection was requested, differing line and point
                                    ' references also switch on projecting the results back.
                                    If bNeedProjection Then
                                        If Not pSpRef Is Nothing And Not ipPointSpRef Is Nothing Then
                                            If Not pSpRef.Name = ipPointSpRef.Name Then bReprojInput = True
                                        End If
                                    End If

                                    ' The path-to-network line is tagged with the line layer's
                                    ' reference before projectGeo converts it back to the point's
                                    ' reference.
                                    If bReprojInput Then
                                        If Not pPolyLine Is Nothing Then
                                            pPolyLine.SpatialReference = pSpRef
                                            pPolyLine = CType(GeometryHelper.projectGeo(CType(pPolyLine, IGeometry2), ipPointSpRef, exRL, exMessage), IPolyline)
                                        End If
                                    End If

                                    ' The flow path is stored under the fixed -9999 key, alongside
                                    ' the traced polylines keyed by the trace.
                                    ApFramework.ApConfigBasic.HashtableAddValue(nDictProjected, lMeasure, pPolyLine, True)

                                    ' Each traced polyline is projected back to the point's
                                    ' reference when needed and copied into the result table.
                                    For Each oEntry In pDictPathes
                                        plineTemp = CType(oEntry.Value, ESRI.ArcGIS.Geometry.IPolyline)
                                        If bReprojInput Then
                                            If Not plineTemp Is Nothing Then
                                                plineTemp.SpatialReference = pSpRef
                                                plineTemp = CType(GeometryHelper.projectGeo(CType(plineTemp, IGeometry2), ipPointSpRef, exRL, exMessage), IPolyline)
                                            End If
                                        End If
                                        ApFramework.ApConfigBasic.HashtableAddValue(nDictProjected, oEntry.Key, plineTemp, True)
                                    Next
                                End If
                            End If
                        Catch ex As Exception
                            ApConfig.Write2Log("doRaindropTrace: " & ex.ToString, False, -1, True, "", Nothing)
                            Throw New System.ApplicationException("Problem with:FlowDirGrid")
                        End Try
                    End If
                End If

            End If
            ' The M value of the snapped point is returned as the measure. When no nearest point
            ' exists, reading it throws and the measure becomes -9999.
            Try
                dIntersectMeasure = pPointIntersect.M
            Catch ex As Exception
                dIntersectMeasure = -9999
            End Try
            ' The snapped point is returned in the input point's reference whenever the line
            ' layer's reference differed.
            If bReprojInput Then
                pPointIntersect.SpatialReference = pSpRef
                pPointIntersect = CType(GeometryHelper.projectGeo(CType(pPointIntersect, IGeometry2), ipPointSpRef, exRL, exMessage), IPoint)
            End If
            ' All traced paths are merged into one polyline made Z-aware with every Z set to 0.
            ' Paths are appended in hashtable enumeration order, which is not guaranteed.
            pPolylineCol = New PolylineClass
            CType(pPolylineCol, IZAware).ZAware = True
            CType(pPolylineCol, IZ2).SetNonSimpleZs(0)

            For Each oEntry In nDictProjected
                plineTemp = CType(oEntry.Value, ESRI.ArcGIS.Geometry.IPolyline)
                nPolyLine = CType(plineTemp, IGeometryCollection)
                ' Every path of every polyline is added, so multipart trace results stay complete
                ' in the merged line.
                For i = 0 To nPolyLine.GeometryCount - 1
                    nPath = CType(nPolyLine.Geometry(i), ESRI.ArcGIS.Geometry.IPath)
                    pPolylineCol.AddGeometry(nPath, Type.Missing, Type.Missing)

                Next
            Next
            ' The merged line is published under MERGEDLINE; the separate pieces follow under
            ' NETFEATURES.
            ApFramework.ApConfigBasic.HashtableAddValue(htParams, "MERGEDLINE", pPolylineCol, True)

            ' The path to the network gets the same Z treatment as the merged line so both outputs
            ' carry Z values.
            If pPolyLine IsNot Nothing Then
                DirectCast(pPolyLine, IZAware).ZAware = True
                DirectCast(pPolyLine, IZ2).SetNonSimpleZs(0)
            End If
            ' Outputs are written with overwrite on. Keys whose step never ran keep their empty
            ' defaults: Nothing, an empty code or a -9999 measure.
            ApFramework.ApConfigBasic.HashtableAddValue(htParams, "PATHTONETWORK", pPolyLine, True)
            ApFramework.ApConfigBasic.HashtableAddValue(htParams, "NETFEATURES", nDictProjected, True)
            ApFramework.ApConfigBasic.HashtableAddValue(htParams, "INTERSECTPOINT", pPointIntersect, True)
            ApFramework.ApConfigBasic.HashtableAddValue(htParams, "REACHCODE", LinearRefCode, True)
            ApFramework.ApConfigBasic.HashtableAddValue(htParams, "INTERSECTMEASURE", dIntersectMeasure, True)
            ApFramework.ApConfigBasic.HashtableAddValue(htParams, "LOIDS", pLoids, True)
        Catch ex As System.Exception
            ' Errors are reported in four places: the geoprocessing messages, a class-name key in
            ' htParams, the log and RETURNMSG.
            If Not messages Is Nothing Then messages.AddWarning(ex.ToString)
            ApFramework.ApConfigBasic.HashtableAddValue(htParams, _ClassName, ex.Message & "," & ex.StackTrace, False)
            ApConfig.Write2Log("doRaindropTrace: " & ex.ToString, False, -1, True, "", Nothing)
            ApFramework.ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", ex.Message, False)
        Finally
            ' Finally runs on every exit path, including the early Exit Function and GoTo ExitSub
            ' jumps, and releases the COM cursor, workspace and network held here.
            If Not pFeatCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCursor)
                pFeatCursor = Nothing
            End If
            If Not ipFWorkspace Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(ipFWorkspace)
                ipFWorkspace = Nothing
            End If
            If (ApDebug And 1) = 1 Then
                ApConfig.Write2Log("ArcHydroOp doRaindropTrace", True, startTime, True, "", Nothing)
            End If
            If Not pNetwork Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pNetwork)
                pNetwork = Nothing
            End If
            ' A forced collection finalises the remaining COM wrappers created during the run.
            GC.Collect()
        End Try
' Jump target for configuration failures; normal completion also falls through here, so the
' function always returns htParams.
ExitSub:
        doRaindropTrace = htParams
    End Function
End Class
