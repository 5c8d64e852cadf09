Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro.ApConfig
Imports ESRI.PRIREFEN.ApFramework.ApConfigBasic
Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI

Imports ESRI.ArcGIS.EditorExt
Imports ESRI.ArcGIS.Display

Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.DataSourcesRaster

Imports ESRI.ArcGIS.NetworkAnalysis

' ApConfig class defined global variabls, subs, and functions that can 
' be call by other class.
'<summary>
'ApConfig class provides static variables and function that can be accessible 
'by all classes for Arcpolis water Tool. All AP water procedures need to 
'have errHandler for catching error, and add Current_Module and Current_Sub
'for guiding user to the specific source code. 
'Acceptable abbreviation for the decelaration:
'
'* ObjectName ->  p
'* Array -> a
'* Collection -> l
'* Double -> d
'* Integer -> i
'* Integer for looping-> j
'* String -> s or str
'</summary>
<CLSCompliant(False)>
Public Class ApHydroConfig
    Inherits ApConfig

#Region "Public functions for ApHydro"

    ''' <summary>
    ''' ArcPolis Water replacement of DelineateFromPointAndAggWsh
    ''' </summary>
    ''' <param name="sWshIDFld">Waterhshed ID field of pWshFC</param>
    ''' <param name="sAggWshIDFld">Aggregated Waterhshed ID field of pAggWshFC</param>
    ''' <param name="dSnapDist">Snap Distance </param>
    ''' <param name="iOnRiver">establish whether snap to river feature (1) or to flow direction grid (0)</param>
    ''' <param name="strMsg">error message</param>
    Public Shared Function WshDelineateFromPointAndAggWsh(ByVal pProgmgr As ApFramework.ApProgworkMgr, ByVal pWS As IWorkspace, ByVal sDataset As String, _
                                                      ByVal pGeoFlowDir As IGeoDataset, ByVal pGeoStreamGrid As IGeoDataset, ByVal pPoint As IPoint, _
                                                      ByVal m_App As IMxApplication, ByVal pWshFC As IFeatureClass, ByVal pAggWshFC As IFeatureClass, _
                                                      ByVal sWshIDFld As String, ByVal sAggWshIDFld As String, ByVal dSnapDist As Double, _
                                                      ByVal iOnRiver As Integer, ByRef strMsg As String, ByVal dAreaCleanupThreshold As Double, Optional ByVal pWKSTmp As IWorkspace = Nothing) As dCollection

        ' Delineates the watershed draining to pPoint. The point is snapped and extracted as a
        ' pour-point cell, then run through Watershed and converted to polygons, which are
        ' unioned. With iOnRiver = 1 the result is merged with pWshFC/pAggWshFC, then
        ' optionally cleaned. The collection holds the polygon under K_POURWSh and the pour
        ' point under K_POURPNT. A failure before the collection is created logs and returns
        ' Nothing.
        Dim pSnapPnt As IPoint
        Dim pWSName As String
        Dim pPourpntGeoDs As IGeoDataset = Nothing
        Dim pError As System.ApplicationException
        Dim pArea As ESRI.ArcGIS.Geometry.IArea
        Dim pConversionOp As IConversionOp
        Dim pGeoDs As IDataset
        Dim pEnv As IRasterAnalysisEnvironment
        Dim pRasExOp As IExtractionOp
        Dim pFeature As IFeature
        Dim pTmpWshFeature As IFeature = Nothing
        Dim pWKSF As IFeatureWorkspace
        Dim pTempWKSP As String
        Dim pMultipoint As IPointCollection
        Dim pGeominWshGeometry As IGeometry
        Dim pPourPntGeometry As IGeometry
        Dim pNewGeometry As IGeometry
        Dim pNewPolyFC As IFeatureClass
        Dim pPourWshPolyFC As IFeatureClass
        Dim pPourPntFC As IFeatureClass
        Dim pHydOp As IHydrologyOp
        Dim pGeoDs2 As IGeoDataset
        Dim pPourPntFildName As String
        Dim pPourWshPoly As IFeature
        Dim pGeoDs3 As IGeoDataset
        'coordinate system for the spatial ref
        Dim iXoffset As Double, iYoffset As Double, iPrecision As Double
        Dim iThresholdDist As Double
        Dim rasterWS As IRasterWorkspace
        Dim pCurOnRelation As IRelationalOperator
        Dim pSpatialReference As ISpatialReference
        Dim pToPo As ITopologicalOperator2
        Dim pToPo1 As ITopologicalOperator
        Dim pToPo2 As ITopologicalOperator2
        Dim m_TicksStart As Long = System.DateTime.Now.Ticks
        Dim bWshCleanup As Boolean
        Dim iGridCodeFld As Integer
        Dim lGridCodeV As Long, lGridCodeNext As Long
        Dim pPourPntCursor As IFeatureCursor, pPourPntFeature As IFeature
        Dim pPourWshPolys As IFeatureCursor, pPourWshPoly1 As IFeature
        Dim pQueryFilterI As IQueryFilter
        Dim pSnapPolyShape As IGeometry, pSnapPolyShapeNext As IGeometry
        Dim pPourWshPolygon As IPolygon

        Try

            pRasExOp = New RasterExtractionOpClass
            pHydOp = New RasterHydrologyOpClass
            pConversionOp = New RasterConversionOpClass

            If pWKSTmp Is Nothing Then
                pTempWKSP = apProgMgr.pUtils.pUtilsSup.ReturnTempPath()
                ' The temp path must end in a backslash before the workspace is opened.
                pTempWKSP = IIf(Microsoft.VisualBasic.Right(pTempWKSP, 1) = "\", pTempWKSP, pTempWKSP + "\")
                pWKSTmp = pProgmgr.pUtils.OpenVectorWorkSpace(pTempWKSP, 0)
            End If

            pWKSF = pWKSTmp

            If pWKSTmp Is Nothing Then
                pError = New System.ApplicationException("Cannot create temp workspace: " & pTempWKSP)
                Throw pError
            End If

            ' A snap distance of 0 uses the point as given; otherwise SnapToGrid moves it,
            ' with iOnRiver choosing the target.
            If dSnapDist = 0 Then
                pSnapPnt = pPoint
            Else
                pSnapPnt = SnapToGrid(pProgmgr, pPoint, pGeoStreamGrid, dSnapDist, pWKSTmp, iOnRiver)
            End If

            ' Snap to snap to grid for gridding
            pMultipoint = New Multipoint
            pMultipoint.AddPoint(pSnapPnt)

            Try
                ' The extraction op also implements IRasterAnalysisEnvironment. Setting
                ' OutWorkspace keeps its output raster in the temp workspace.
                pEnv = pRasExOp ' Setting output workspace for raster analysis
                pEnv.OutWorkspace = pWKSTmp
                ' True keeps the cells under the points and sets all others to NoData, so the
                ' raster holds the flow-direction value at the snapped cell only. A failure is
                ' only logged, which leaves pPourpntGeoDs Nothing for the Watershed call.
                pPourpntGeoDs = pRasExOp.Points(pGeoFlowDir, pMultipoint, True)
            Catch ex As Exception
                Write2Log(ex.ToString)
            End Try

            pEnv = pHydOp ' Setting output workspace for hydrology analysis
            pEnv.OutWorkspace = pWKSTmp
            pGeoDs3 = pHydOp.Watershed(pGeoFlowDir, pPourpntGeoDs)

            ' Conversion to polygon
            pWSName = "TMPPLY" & System.DateTime.Now.Ticks
            pNewPolyFC = pProgmgr.pUtils.GetDatasetByName(0, pWKSTmp.PathName, "*", pWSName, esriDatasetType.esriDTFeatureClass, pWKSF)
            If Not pNewPolyFC Is Nothing Then
                pGeoDs = pNewPolyFC
                If pGeoDs.CanDelete Then
                    Try
                        pGeoDs.Delete()
                    Catch ex As Exception
                    End Try
                Else
                    pWSName = pProgmgr.pUtils.GetUniqueFeatureClassName(pWKSF, pWSName)
                End If
            End If
            ' Leftover files under this name are cleared so the conversion does not collide
            ' with them.
            apProgMgr.pUtils.Try2RemoveTempFiles(pWKSTmp.PathName, pWSName)
            Try
                ' False requests no boundary simplification, so edges follow cell edges. There
                ' is one retry after clearing leftover files; a second failure goes to the
                ' outer handler.
                pNewPolyFC = pConversionOp.RasterDataToPolygonFeatureData(pGeoDs3, pWKSTmp, pWSName, False)
            Catch ex As Exception
                Write2Log("Error converting to polygon: " & ex.Message)
                If pNewPolyFC Is Nothing Then
                    apProgMgr.pUtils.Try2RemoveTempFiles(pWKSTmp.PathName, pWSName)
                    pNewPolyFC = pConversionOp.RasterDataToPolygonFeatureData(pGeoDs3, pWKSTmp, pWSName, False)
                End If
            End Try
            pPourWshPolyFC = pNewPolyFC

            pPourPntFildName = "TmpPnt" & System.DateTime.Now.Ticks
            pGeoDs2 = pProgmgr.pUtils.GetDatasetByName(0, pWKSTmp.PathName, "*", pPourPntFildName, esriDatasetType.esriDTFeatureClass, pWKSF)

            If Not pGeoDs2 Is Nothing Then
                pGeoDs = pGeoDs2
                If pGeoDs.CanDelete Then
                    Try
                        pGeoDs.Delete()
                    Catch ex As Exception
                    End Try
                Else
                    pPourPntFildName = pProgmgr.pUtils.GetUniqueFeatureClassName(pWKSF, pPourPntFildName)
                End If
            End If

            apProgMgr.pUtils.Try2RemoveTempFiles(pWKSTmp.PathName, pPourPntFildName)
            Try
                pGeoDs2 = pConversionOp.RasterDataToPointFeatureData(pPourpntGeoDs, pWKSTmp, pPourPntFildName)
            Catch ex As Exception
                Write2Log("Error converting to point: " & ex.Message)
                If pGeoDs2 Is Nothing Then
                    apProgMgr.pUtils.Try2RemoveTempFiles(pWKSTmp.PathName, pPourPntFildName)
                    pGeoDs2 = pConversionOp.RasterDataToPointFeatureData(pPourpntGeoDs, pWKSTmp, pPourPntFildName)

                End If
            End Try

            pPourPntFC = pGeoDs2
            WshDelineateFromPointAndAggWsh = New dCollection
            iGridCodeFld = pPourWshPolyFC.FindField("GRIDCODE")
            '
            bWshCleanup = True
            ' Cleanup runs only when the conversion produced more than one polygon. It is then
            ' turned off if the polygon holding the snap point is below the threshold, so
            ' cleanup cannot drop the outlet's own area. With a threshold of zero or less and
            ' several polygons, cleanup stays on.
            If pPourWshPolyFC.FeatureCount(Nothing) > 1 Then ' only cleanup when multiple are found.
                If dAreaCleanupThreshold > 0 Then
                    Dim pSpatialFilter As ISpatialFilter
                    Dim pPourWshPolyCursor As IFeatureCursor
                    pSpatialFilter = New SpatialFilter
                    pSpatialFilter.GeometryField = pPourWshPolyFC.ShapeFieldName
                    pSpatialFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                    pSpatialFilter.Geometry = pSnapPnt

                    pPourWshPolyCursor = pPourWshPolyFC.Search(pSpatialFilter, False)
                    ' If no polygon intersects the snap point this is Nothing, and ShapeCopy
                    ' then throws to the outer handler.
                    pPourWshPoly1 = pPourWshPolyCursor.NextFeature
                    'just get the first polygon that contains the point.
                    'test to see if this less than area threshold or not.
                    'Area need to be LCS.
                    pArea = pPourWshPoly1.ShapeCopy
                    ' Area is in squared units of the polygon class's spatial reference. Abs
                    ' stops a negative ring area from always passing the test.
                    If Math.Abs(pArea.Area) < dAreaCleanupThreshold Then
                        'don't simplify this one.
                        Write2Log("do not cleanup " & pArea.Area & " threshold " & dAreaCleanupThreshold)
                        bWshCleanup = False
                    End If
                    If Not pPourWshPolyCursor Is Nothing Then
                        Marshal.ReleaseComObject(pPourWshPolyCursor) : pPourWshPolyCursor = Nothing
                    End If
                    If Not pSpatialFilter Is Nothing Then
                        Marshal.ReleaseComObject(pSpatialFilter) : pSpatialFilter = Nothing
                    End If

                End If
            Else
                bWshCleanup = False
            End If

            pPourWshPolys = pPourWshPolyFC.Search(Nothing, False)
            pPourWshPoly = pPourWshPolys.NextFeature
            ' lGridCodeNext only tells the first polygon from the rest; its value is not a
            ' grid code.
            lGridCodeNext = 1
            While Not pPourWshPoly Is Nothing
                If Not pPourWshPoly Is Nothing Then
                    pToPo = pPourWshPoly.Shape
                    pSnapPolyShape = pPourWshPoly.ShapeCopy
                    If lGridCodeNext = 1 Then
                        pSnapPolyShapeNext = pSnapPolyShape
                        pNewGeometry = pSnapPolyShapeNext
                    Else
                        pToPo1 = pSnapPolyShapeNext
                        pNewGeometry = pToPo1.Union(pSnapPolyShape)
                        pSnapPolyShapeNext = pNewGeometry
                    End If
                End If
                lGridCodeNext += 1
                ' The running union is written to each feature's Shape without Store, so only
                ' the in-memory feature changes. After the loop, pTmpWshFeature (the last
                ' feature read) holds the union of every polygon. For polygons A, B, C, C ends
                ' up carrying A∪B∪C.
                pPourWshPoly.Shape = pNewGeometry
                pTmpWshFeature = pPourWshPoly
                pPourWshPoly = pPourWshPolys.NextFeature
            End While
            If Not pPourWshPolys Is Nothing Then
                Marshal.ReleaseComObject(pPourWshPolys)
                pPourWshPolys = Nothing
            End If
            pQueryFilterI = New QueryFilter
            ' If no polygon was read, pTmpWshFeature is still Nothing here and this line
            ' throws to the outer handler.
            lGridCodeV = pTmpWshFeature.Value(iGridCodeFld)
            'first find this WSHP by Pnts.
            pQueryFilterI.WhereClause = "GRID_CODE = " & lGridCodeV & ""
            pPourPntCursor = pPourPntFC.Search(pQueryFilterI, False)
            pPourPntFeature = pPourPntCursor.NextFeature
            If Not pPourPntFeature Is Nothing Then
                If iOnRiver = 1 Then
                    'if in the way, snapped to the river reach, we might need to merge with the WSH that contains the upstream segment
                    'create merge WSHP with Poly from PourPntFC
                    pCurOnRelation = pTmpWshFeature.ShapeCopy
                    pGeominWshGeometry = MergePolyShape(pWshFC, pAggWshFC, pTmpWshFeature, pPourPntFeature, sWshIDFld, sAggWshIDFld, strMsg)
                    'What we did GeometryMerge is that try to simplify, and Union Pour -> but may not work all the time.
                    'but if WSH1 is simple: the Part of WSH2 will be removed
                    'Also: need to check that simplification has not resulted in losing WSHP1's boundary extent;
                    If Not pCurOnRelation.Equals(pGeominWshGeometry) Then
                        pSpatialReference = pGeominWshGeometry.SpatialReference
                        pSpatialReference.GetFalseOriginAndUnits(iXoffset, iYoffset, iPrecision)
                        'setting up simplificaiton threshold
                        iThresholdDist = iPrecision / 250
                        If iThresholdDist < 1 Then iThresholdDist = 1
                        pSpatialReference.SetFalseOriginAndUnits(iXoffset, iYoffset, iThresholdDist)
                        ' IsKnownSimple = False makes Simplify do the work instead of trusting
                        ' a cached simple flag.
                        pToPo2 = pGeominWshGeometry : pArea = pToPo2 : pToPo2.IsKnownSimple = False
                        pToPo2.Simplify()
                        'Space back with desired precision
                        pSpatialReference.SetFalseOriginAndUnits(iXoffset, iYoffset, iPrecision)
                    Else
                        pToPo2 = pGeominWshGeometry
                    End If
                Else
                    'use current WSHP
                    pGeominWshGeometry = pTmpWshFeature.Shape
                    pToPo2 = pGeominWshGeometry
                End If
                pArea = pToPo2
                pPourWshPolygon = pToPo2
                If bWshCleanup Then pPourWshPolygon = polygonCleanUpWithThreshold(pPourWshPolygon, dAreaCleanupThreshold)
                pToPo2 = pPourWshPolygon
                If Not pGeominWshGeometry Is Nothing Then
                    WshDelineateFromPointAndAggWsh.SetValue(pToPo2, K_POURWSh)
                End If
            End If

            If Not pPourWshPolys Is Nothing Then
                Marshal.ReleaseComObject(pPourWshPolys)
                pPourWshPolys = Nothing
            End If
            pPourWshPolys = pPourPntFC.Search(Nothing, False)
            pPourWshPoly = pPourWshPolys.NextFeature
            While Not pPourWshPoly Is Nothing
                pPourPntGeometry = pPourWshPoly.Shape
                WshDelineateFromPointAndAggWsh.SetValue(pPourPntGeometry, K_POURPNT)
                pPourWshPoly = pPourWshPolys.NextFeature
                ' Only the first pour point is stored under K_POURPNT.
                Exit While
            End While


        Catch ex As Exception
            Write2Log("WshDelineateFromPointAndAggWsh:" & ex.ToString)
        Finally
            If Not pPourPntCursor Is Nothing Then
                Marshal.ReleaseComObject(pPourPntCursor) : pPourPntCursor = Nothing
            End If
            If Not pPourWshPolys Is Nothing Then
                Marshal.ReleaseComObject(pPourWshPolys) : pPourWshPolys = Nothing
            End If
            pPourWshPoly = Nothing
            pPourPntGeometry = Nothing
            pGeominWshGeometry = Nothing
            'If we created a dataset, delete it here
            If Not pPourWshPolyFC Is Nothing Then
                pGeoDs = pPourWshPolyFC
                Try
                    If pGeoDs.CanDelete Then pGeoDs.Delete()
                Catch ex As Exception
                    Write2Log("WshDelineateFromPointAndAggWsh: " & ex.ToString)
                End Try
            End If
            If Not pPourPntFC Is Nothing Then
                pGeoDs = pPourPntFC
                Try
                    If pGeoDs.CanDelete Then pGeoDs.Delete()
                Catch ex As Exception
                    Write2Log("WshDelineateFromPointAndAggWsh: " & ex.ToString)
                End Try
            End If
            pGeoDs2 = Nothing

            ' Files left behind under either temp name are removed here.
            If Not pWKSTmp Is Nothing Then
                apProgMgr.pUtils.Try2RemoveTempFiles(pWKSTmp.PathName, pWSName)
                apProgMgr.pUtils.Try2RemoveTempFiles(pWKSTmp.PathName, pPourPntFildName)
            End If

            ' Bit 1 of WebDebug turns on this timing line, which gets the start ticks.
            If (WebDebug And 1) = 1 Then Write2Log("WshDelineationFromPointAndAggWsh: ", , m_TicksStart)
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Only networks inside feature datasets are searched. Names compare case-insensitively and
    ''' the first match wins. The result is Nothing when nothing matches or an error is logged.
    ''' </summary>
    Public Function GetNetworkInWorkspace(ByVal pWorkspace As IWorkspace, ByVal sName As String) As IGeometricNetwork
        'use this function to get the apppropriate network given a netowrk name
        Dim pDataset As IDataset, pEnumDS As IEnumDataset, pFDS As IFeatureDataset
        Dim i As Integer, pNC As INetworkCollection, pGeoNet As IGeometricNetwork
        Dim pNetDataset As IDataset = Nothing
        Dim m_TicksStart As Long = System.DateTime.Now.Ticks

        Try


            pEnumDS = pWorkspace.Datasets(esriDatasetType.esriDTFeatureDataset)
            pDataset = pEnumDS.Next
            'search all datasets to get the network with the give name.
            While Not pDataset Is Nothing
                pFDS = pDataset
                pNC = pFDS
                If pNC.GeometricNetworkCount > 0 Then
                    For i = 0 To pNC.GeometricNetworkCount - 1
                        pGeoNet = pNC.GeometricNetwork(i)
                        pDataset = pGeoNet
                        If UCase(pDataset.Name) = UCase(sName) Then
                            pNetDataset = pDataset
                            ' Exit While leaves both loops at the first match, before
                            ' pEnumDS.Next can overwrite pDataset.
                            Exit While
                        End If
                    Next
                End If
                pDataset = pEnumDS.Next

            End While
        Catch ex As Exception
            Write2Log("GetNetworkInWorkspace: " & ex.ToString, True)
        Finally
            If (ProgDebugLevel And 1) = 1 Then Write2Log("GetNetworkInWorkspace", , m_TicksStart)
        End Try
        'did we get the appropriate network
        GetNetworkInWorkspace = pNetDataset

    End Function

    ''' <summary>
    ''' Traces from the network element at pPoint with the given flow method and element types,
    ''' then selects the result through the utility network analysis extension.
    ''' </summary>
    Public Function FindFlowElements(ByVal pGeoNet As IGeometricNetwork, ByVal pPoint As ESRI.ArcGIS.Geometry.IPoint, _
                                     ByVal esriFlowMethod As Integer, ByVal esriFlowElements As Integer) As Long

        Dim pUID As New ESRI.ArcGIS.esriSystem.UID, pEIDEnumEdge As IEnumNetEID, pEIDEnumJunc As IEnumNetEID
        Dim pEdgeFlag As INetFlag, uClassID As Long, uID As Long, uSubID As Long
        Dim pEdgeFlags(1) As IEdgeFlag, pJuncFlag As INetFlag, pJuncFlags(1) As IJunctionFlag
        Dim pNetwork As INetwork

        Dim pNetElements As INetElements

        'uses NetwrokAnalysisExtension1 or UtilityNetworkAnalysisExtension1 objects
        'to create a shape to display the results -- for display purposes and for action later.
        Dim pNetSolver As INetSolver, pNetworkAnalysisExtResults As ESRI.ArcGIS.EditorExt.INetworkAnalysisExtResults
        Dim pNetAnalysisExtBarrier As ESRI.ArcGIS.EditorExt.INetworkAnalysisExt
        Dim pTraceFlowSolver As ITraceFlowSolver
        Dim pGeoNetOld As IGeometricNetwork
        '
        Try
            pUID.Value = "esriEditorExt.UtilityNetworkAnalysisExt"
            pNetAnalysisExtBarrier = CreateObject("esriEditorExt.UtilityNetworkAnalysisExt")
            If pNetAnalysisExtBarrier Is Nothing Then
            End If
            pNetworkAnalysisExtResults = pNetAnalysisExtBarrier
            pGeoNetOld = pNetAnalysisExtBarrier.CurrentNetwork
            ' Trace results are selected through this extension, so its current network is
            ' switched to pGeoNet for the run.
            pNetAnalysisExtBarrier.CurrentNetwork = pGeoNet
            pNetwork = pGeoNet.Network
            pTraceFlowSolver = New TraceFlowSolver
            pNetSolver = pTraceFlowSolver
            pNetSolver.SourceNetwork = pNetwork
            pNetElements = pNetwork

            Dim l As Long '
            ' An EID of 0 means no element at the point. A junction takes precedence over an
            ' edge at the same spot. If neither is found, no origin is set before the trace.
            l = pGeoNet.JunctionElement(pPoint)
            If l > 0 Then
                'we have a valid junction element, so let's put the origin
                pNetElements.QueryIDs(CInt(l), esriElementType.esriETJunction, uClassID, uID, uSubID)
                pJuncFlag = New JunctionFlag
                pJuncFlag.UserClassID = uClassID
                pJuncFlag.UserID = uID
                pJuncFlag.UserSubID = uSubID
                pJuncFlag.Label = "Junction"
                pJuncFlags(0) = pJuncFlag
                ' A count of 1 passes only the first array slot.
                pTraceFlowSolver.PutJunctionOrigins(1, pJuncFlags(0))
            Else
                l = pGeoNet.EdgeElement(pPoint)
                If l > 0 Then
                    'we have a valid Edge element, so let's put the origin
                    pNetElements.QueryIDs(CInt(l), esriElementType.esriETEdge, uClassID, uID, uSubID)
                    pEdgeFlag = New EdgeFlag
                    pEdgeFlag.UserClassID = uClassID
                    pEdgeFlag.UserID = uID
                    pEdgeFlag.UserSubID = uSubID
                    pEdgeFlag.Label = "Edge"
                    pEdgeFlags(0) = pEdgeFlag
                    pTraceFlowSolver.PutEdgeOrigins(1, pEdgeFlags(0))
                End If
            End If


            pTraceFlowSolver.FindFlowElements(esriFlowMethod _
                                              , esriFlowElements, pEIDEnumJunc, pEIDEnumEdge)

            pNetworkAnalysisExtResults.CreateSelection(pEIDEnumJunc, pEIDEnumEdge)
            FindFlowElements = Err.Number
            ' Puts back the extension's previous current network after the selection is made.
            pNetAnalysisExtBarrier.CurrentNetwork = pGeoNetOld

        Catch ex As Exception
            ' On an exception the function returns its Err number.
            FindFlowElements = Err.Number
            Write2Log("FindFlowElements: " & ex.ToString, True)
            If Not pGeoNetOld Is Nothing Then pNetAnalysisExtBarrier.CurrentNetwork = pGeoNetOld
        Finally
        End Try

    End Function
    ''' <summary>
    ''' given a network, and start: edge or junction times (stream reach time of maybe confluence point time)
    ''' give a list of  points that downstream on the network
    ''' </summary>
    ''' <param name="pGeoNet">The geometirc network - maybe that from hydronet it self</param>
    ''' <param name="pPoint">Input point thats locates the trance start point</param>
    ''' <param name="pMap">Current Map Document - that we need to create the graphics.</param>
    ''' <param name="FlowMethod">Input flow method for the network trace.</param>
    ''' <param name="dSnapDist">If the start point is not on hte first reach, it may need to be snapped to a nearby point in the 
    ''' stream - or flow direction layer</param>
    ''' <returns>List of points that represent terminus points for enabling a baseline scenario for hydrologic routing.</returns>
    ''' <remarks>If a return value is zero length (null) then no points are returned.</remarks>
    Public Shared Function GetTracePoints(ByVal pGeoNet As IGeometricNetwork,
       ByVal pPoint As IPoint, ByVal pMap As ESRI.ArcGIS.Carto.IMap, ByVal FlowMethod As esriFlowMethod, ByVal dSnapDist As Double) As List(Of IPoint)

        Dim lFlowElement As esriFlowElements
        Dim lstResultPoints As New List(Of IPoint)
        Dim pEIDEnumEdge As IEnumNetEID, pEIDEnumJunc As IEnumNetEID
        Return lstResultPoints
    End Function
End Class
