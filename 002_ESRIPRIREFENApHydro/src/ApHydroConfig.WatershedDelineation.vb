' Turns a point into hydrologic results and traces stream networks. The shared delineation routine
' uses a flow-direction raster and a point, snapped or used as given, to build a watershed polygon
' and a pour point. It works through temporary raster, polygon and point datasets in a scratch
' workspace and deletes the vector ones when done. The network routines work separately: one finds
' a geometric network by name among a workspace's feature datasets, and the tracing routine places
' a junction or edge flag on such a network, runs a flow trace and leaves the result as the
' selection of the utility network analysis extension. The tracing routine puts back that
' extension's previous current network afterwards. Every routine with a Try block logs failures
' through Write2Log instead of throwing, so callers see a failure as a Nothing result, a missing
' key or a nonzero returned error number.
Imports System.Data.OleDb

Imports System.Collections.Generic
Imports System.Linq

Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.EditorExt
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Geoprocessor
Imports ESRI.ArcGIS.NetworkAnalysis
Imports ESRI.ArcGIS.Carto
Imports ESRI.PRIREFEN.ApUniqueID
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Controls
Imports ESRI.PRIREFEN.RasterAnalysisManager
Imports ESRI.PRIREFEN.ApFramework.ApTableDefns
Imports ESRI.ArcGIS.ADF

Partial Public Class ApHydroConfig
    Inherits ApConfig

#Region "Watershed Delineation"

    ''' <summary>
    ''' Delineates the watershed draining to one point and returns a dCollection holding the
    ''' watershed polygon under K_POURWSh and the pour point under K_POURPNT. Errors are logged, not
    ''' thrown. The result is Nothing if the failure comes before the collection is created, and
    ''' either key may be absent otherwise.
    ''' </summary>
    Public Shared Function WshDelineateFromPointAndAggWsh( _
                    ByVal pProgmgr As ApProgworkMgr, _
                    ByVal pWS As IWorkspace, _
                    ByVal sDataset As String, _
                    ByVal pGeoFlowDir As IGeoDataset, _
                    ByVal pGeoStreamGrid As IGeoDataset, _
                    ByVal pPoint As IPoint, _
                    ByVal m_App As ESRI.ArcGIS.ArcMapUI.IMxApplication, _
                    ByVal pWshFC As IFeatureClass, _
                    ByVal pAggWshFC As IFeatureClass, _
                    ByVal sWshIDFld As String, _
                    ByVal sAggWshIDFld As String, _
                    ByVal dSnapDist As Double, _
                    ByVal iOnRiver As Integer, _
                    ByRef strMsg As String, _
                    ByVal dAreaCleanupThreshold As Double, _
                    Optional ByVal pWKSTmp As IWorkspace = Nothing _
                    ) As dCollection

        Dim pMaskGrid As IGeoDataset = Nothing
        Dim pPourGeoGrid As IGeoDataset = Nothing

        Dim sGridFile As String
        Dim sVectorWatershed As String
        Dim sPointFC As String
        Dim pPourPntFC As IFeatureClass
        Dim pPourPoint As IFeatureClass
        Dim pTmpFC As IGeoDataset

        Dim pCursor As IFeatureCursor
        Dim pWCursor As IFeatureCursor

        Dim pAggPly As IPolygon
        Dim pTopoOp As ITopologicalOperator2
        Dim pArea As IArea

        Dim retColl As dCollection = Nothing
        Dim pWshFC1 As IFeatureClass

        Dim pPyGeoFeature As ESRI.ArcGIS.Geodatabase.IFeature
        Dim pGeoPy As IGeometry

        Dim i As Long

        Dim pPygeom As IGeometry
        Dim pUnionGeom As IGeometry

        Dim pWshFeat As IFeature

        ' Start tick for the timing entry written in Finally when WebDebug bit 1 is set.
        Dim dE0 As Long = System.DateTime.Now.Ticks

        Try

            Dim pRasExtOp As IExtractionOp = New RasterExtractionOpClass
            Dim pHydroOp As IHydrologyOp = New RasterHydrologyOpClass
            Dim pConvOp As IConversionOp = New RasterConversionOpClass
            Dim pWSpace As IFeatureWorkspace

            ' change the temp workspace location.
            If pWKSTmp Is Nothing Then
                ' With no temp workspace supplied, one is opened in the program's temp directory.
                ' The trailing backslash is added so the path names a folder.
                sGridFile = apProgMgr.pUtils.pUtilsSup.ReturnTempPath
                sGridFile = IIf(Strings.Right(sGridFile, 1) = "\", sGridFile, sGridFile & "\")
                pWKSTmp = pProgmgr.pUtils.OpenVectorWorkSpace(sGridFile, 0)
            End If
            pWSpace = pWKSTmp

            ' Catches both a supplied Nothing and a failed open. The thrown exception is logged by
            ' the outer Catch, so the caller gets Nothing.
            If pWKSTmp Is Nothing Then
                Throw New System.ApplicationException("Cannot create temp workspace: " & sGridFile)
            End If

            Dim pTmpPnt As IPoint


            ' A zero snap distance keeps the point as given. Otherwise SnapToGrid moves it against
            ' the stream grid, with iOnRiver passed through. The resulting point is used both for
            ' the pour grid and for the cleanup area test further down.
            If dSnapDist = 0 Then
                pTmpPnt = pPoint
            Else
                pTmpPnt = SnapToGrid(pProgmgr, pPoint, pGeoStreamGrid, dSnapDist, pWKSTmp, iOnRiver)
            End If

            'create the pourpoint grid using the POINT geometry
            Dim pPntsColl As IPointCollection = New Multipoint()

            ' Passing Type.Missing for before and after appends the point to the otherwise empty
            ' multipoint.
            pPntsColl.AddPoint(pTmpPnt, Type.Missing, Type.Missing)
            ' Extracting the flow-direction raster at the single point gives the pour-point raster
            ' that Watershed needs. A failure here is only logged and leaves pPourGeoGrid Nothing
            ' for the Watershed call.
            Try
                CType(pRasExtOp, IRasterAnalysisEnvironment).OutWorkspace = pWKSTmp
                pPourGeoGrid = pRasExtOp.Points(pGeoFlowDir, pPntsColl, True)
            Catch ex As Exception
                Write2Log(ex.ToString)
            End Try

            ' Watershed writes its mask raster to the temp workspace, marking the cells that drain
            ' to the pour cell.
            CType(pHydroOp, IRasterAnalysisEnvironment).OutWorkspace = pWKSTmp
            'Delineate
            pMaskGrid = pHydroOp.Watershed(pGeoFlowDir, pPourGeoGrid)
            ' The tick suffix keeps names from repeating across calls. If a class of that name
            ' already exists, it is deleted, or given a unique name when it cannot be deleted,
            ' before the conversion writes to it.
            sVectorWatershed = "TMPPLY" & System.DateTime.Now.Ticks
            pWshFC1 = CType(pProgmgr.pUtils.GetDatasetByName(0, pWKSTmp.PathName, "*", sVectorWatershed, esriDatasetType.esriDTFeatureClass, pWSpace), IFeatureClass)

            If Not pWshFC1 Is Nothing Then
                Dim pDTfC As IDataset = pWshFC1
                If pDTfC.CanDelete Then
                    Try
                        pDTfC.Delete()
                    Catch ex As Exception

                    End Try
                Else
                    sVectorWatershed = pProgmgr.pUtils.GetUniqueFeatureClassName(pWSpace, sVectorWatershed)
                End If
            End If

            ' Leftover files under the name are cleared before the raster is written as polygons.
            apProgMgr.pUtils.Try2RemoveTempFiles(pWKSTmp.PathName, sVectorWatershed)
            ' On failure the conversion is retried once, after clearing files again, but only if
            ' no feature class was produced. A second failure reaches the outer Catch.
            Try
                pWshFC1 = pConvOp.RasterDataToPolygonFeatureData(pMaskGrid, pWKSTmp, sVectorWatershed, False)
            Catch ex As Exception
                Write2Log("Error converting to polygon: " & ex.Message)
                If pWshFC1 Is Nothing Then
                    apProgMgr.pUtils.Try2RemoveTempFiles(pWKSTmp.PathName, sVectorWatershed)
                    pWshFC1 = pConvOp.RasterDataToPolygonFeatureData(pMaskGrid, pWKSTmp, sVectorWatershed, False)
                End If
            End Try

            'Return the gather watershed from the point
            pPourPntFC = pWshFC1

            ' Same naming and pre-delete pattern as the polygon class, applied to the point form
            ' of the pour grid.
            sPointFC = "TmpPnt" & System.DateTime.Now.Ticks

            Dim pDTfC1 As IDataset = Nothing
            pTmpFC = CType(pProgmgr.pUtils.GetDatasetByName(0, pWKSTmp.PathName, "*", sPointFC, esriDatasetType.esriDTFeatureClass, pWSpace), IGeoDataset)
            If Not pTmpFC Is Nothing Then

                pDTfC1 = pTmpFC
                If pDTfC1.CanDelete Then
                    Try
                        pDTfC1.Delete()
                    Catch ex As Exception

                    End Try
                Else
                    sPointFC = pProgmgr.pUtils.GetUniqueFeatureClassName(pWSpace, sPointFC)
                End If
            End If

            apProgMgr.pUtils.Try2RemoveTempFiles(pWKSTmp.PathName, sPointFC)
            Try
                pTmpFC = pConvOp.RasterDataToPointFeatureData(pPourGeoGrid, pWKSTmp, sPointFC)
            Catch ex As Exception
                Write2Log("Error converting to point: " & ex.Message)
                If pTmpFC Is Nothing Then
                    apProgMgr.pUtils.Try2RemoveTempFiles(pWKSTmp.PathName, sPointFC)
                    pTmpFC = pConvOp.RasterDataToPointFeatureData(pPourGeoGrid, pWKSTmp, sPointFC)
                End If
            End Try

            ' The vectorized pour cell; its GRID_CODE is matched against the polygon code read
            ' below.
            pPourPoint = pTmpFC


            retColl = New dCollection

            Dim pFeat As IFeature

            'THERE IS ONLY ONE POINT to be use to delineation
            Dim pGcId As Long

            ' Field index used later on the last polygon left by the union loop.
            Dim iGridCodefld As Integer = pPourPntFC.FindField("GRIDCODE")

            ' if more than one watershed delineated. clean up using new snap on river 
            Dim bCleanup As Boolean = True
            ' Cleanup rule: with one polygon or none, nothing is cleaned. With several polygons
            ' and a positive threshold, cleanup is skipped when the polygon under the pour point
            ' is smaller than the threshold. With several polygons and a threshold of zero or
            ' less, cleanup stays on.
            If pPourPntFC.FeatureCount(Nothing) > 1 Then
                If dAreaCleanupThreshold > 0 Then
                    Dim qf As ISpatialFilter = New SpatialFilter
                    qf.GeometryField = pPourPntFC.ShapeFieldName
                    qf.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                    qf.Geometry = pTmpPnt
                    Dim fcursor As IFeatureCursor = pPourPntFC.Search(qf, False)

                    'do this when the selected polygon is smaller than cleanup threshold
                    'when equals to threshold, do normal cleanup. 

                    pArea = CType(fcursor.NextFeature.ShapeCopy, IArea)
                    ' The first polygon that intersects the pour point decides, and Math.Abs
                    ' guards against a negative area. Example: with three polygons and threshold
                    ' 500, an area of 120 turns cleanup off, while an area of exactly 500 keeps it
                    ' on.
                    If Math.Abs(pArea.Area) < dAreaCleanupThreshold Then
                        Write2Log("do not cleanup " & pArea.Area & " threshold " & dAreaCleanupThreshold)
                        bCleanup = False

                    End If
                    ' COM cursor and filter are released explicitly so they do not linger until
                    ' garbage collection.
                    If Not fcursor Is Nothing Then
                        Marshal.ReleaseComObject(fcursor)
                        fcursor = Nothing
                    End If


                    If Not qf Is Nothing Then
                        Marshal.ReleaseComObject(qf)
                        qf = Nothing

                    End If

                End If
            Else
                ' when there is no more than one polygon. set to false.
                bCleanup = False
            End If

            ' The first polygon seeds the running geometry and each later one is unioned into it,
            ' so A, B, C give A, then A∪B, then A∪B∪C. ShapeCopy keeps the features' own geometry
            ' out of the union. Each feature's Shape is set in memory to the running union and
            ' never stored, so pWshFeat ends as the last feature carrying the full union.
            pCursor = pPourPntFC.Search(Nothing, False)
            pPyGeoFeature = pCursor.NextFeature
            Dim pTPy As ITopologicalOperator2
            Dim pGPy As ESRI.ArcGIS.Geometry.IGeometry

            i = 1
            While Not pPyGeoFeature Is Nothing
                If Not pPyGeoFeature Is Nothing Then
                    pTPy = pPyGeoFeature.Shape
                    pGPy = pPyGeoFeature.ShapeCopy


                    If i = 1 Then

                        pPygeom = pGPy
                        pUnionGeom = pPygeom

                    Else
                        pUnionGeom = CType(pPygeom, ITopologicalOperator).Union(pGPy)
                        pPygeom = pUnionGeom

                    End If
                End If

                i = i + 1
                pPyGeoFeature.Shape = pUnionGeom
                pWshFeat = pPyGeoFeature

                pPyGeoFeature = pCursor.NextFeature


            End While

            If Not pCursor Is Nothing Then
                Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If


            Dim pQFilter As IQueryFilter = New QueryFilterClass


            ' The last polygon's code selects the point feature with the same GRID_CODE. If no
            ' point matches, no watershed is stored and only the pour point is returned.
            pGcId = pWshFeat.Value(iGridCodefld)
            pQFilter.WhereClause = "GRID_CODE = " & pGcId & ""


            pWCursor = pPourPoint.Search(pQFilter, False)
            pFeat = pWCursor.NextFeature
            If Not pFeat Is Nothing Then
                'If not adding to river based on raster distance. don't do spatial query
                ' use the raster boundary.

                If iOnRiver = 1 Then
                    ' Changed 20090129, changed the spatial join that uses distance to get upstream polygon. changed to use new join to add river. 
                    Dim pshapecompare As IRelationalOperator
                    ' With iOnRiver = 1, the raster-derived union is handed to MergePolyShape
                    ' along with the watershed and aggregate watershed classes and their ID
                    ' fields, and strMsg is passed through ByRef. A copy of the union is kept to
                    ' tell whether the merge changed the shape.
                    pshapecompare = pWshFeat.ShapeCopy
                    pPygeom = MergePolyShape(pWshFC, pAggWshFC, pWshFeat, pFeat, sWshIDFld, sAggWshIDFld, strMsg)
                    If Not pshapecompare.Equals(pPygeom) Then
                        ' has to clean up. 
                        Dim pSRef As ISpatialReference = pPygeom.SpatialReference
                        Dim xOri, yOri, mup, xyMax As Double
                        pSRef.GetFalseOriginAndUnits(xOri, yOri, mup)

                        ' While the merged shape is simplified, the xy units are divided by 250
                        ' with a floor of 1: units of 10000 give 40, and units of 100 give 0.4,
                        ' raised to 1. The original units are set back right after Simplify, so
                        ' later users of this spatial reference see them unchanged.
                        xyMax = mup / 250
                        If xyMax < 1 Then
                            xyMax = 1
                        End If

                        pSRef.SetFalseOriginAndUnits(xOri, yOri, xyMax)

                        pTopoOp = CType(pPygeom, ITopologicalOperator2)
                        pArea = CType(pTopoOp, IArea)
                        pTopoOp.IsKnownSimple = False
                        pTopoOp.Simplify()
                        pSRef.SetFalseOriginAndUnits(xOri, yOri, mup)
                    Else
                        ' A merge result equal to the raster union needs no simplification.
                        pTopoOp = CType(pPygeom, ITopologicalOperator2)
                    End If

                Else
                    ' just use raster boundary get no pour poitn.
                    pPygeom = pWshFeat.Shape
                    ' Any iOnRiver other than 1 uses the union of the raster polygons directly.
                    pTopoOp = CType(pPygeom, ITopologicalOperator2)

                End If

                pArea = CType(pTopoOp, IArea)

                ' 2010.11.09 this has to make based on the upstream or downstream in sync. dont' don't clean up in hydro analysis.
                pAggPly = CType(pTopoOp, IPolygon)
                ' Cleanup runs only when the rule above left bCleanup True, and
                ' polygonCleanUpWithThreshold gets the same area threshold.
                If bCleanup Then
                    pAggPly = CType(polygonCleanUpWithThreshold(pAggPly, dAreaCleanupThreshold), IPolygon)
                End If
                pTopoOp = CType(pAggPly, ITopologicalOperator2)

                If Not pPygeom Is Nothing Then
                    ' The cleaned or uncleaned polygon goes into the collection under K_POURWSh.
                    retColl.SetValue(pTopoOp, K_POURWSh)
                End If
            End If
            If Not pCursor Is Nothing Then
                Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If

            ' Only the first point feature is stored under K_POURPNT, because Exit While ends the
            ' loop after it.
            pCursor = pPourPoint.Search(Nothing, False)
            pPyGeoFeature = pCursor.NextFeature
            While Not pPyGeoFeature Is Nothing
                pGeoPy = pPyGeoFeature.Shape
                retColl.SetValue(pGeoPy, K_POURPNT)

                pPyGeoFeature = pCursor.NextFeature

                Exit While
            End While

        Catch ex As Exception

            Write2Log("WshDelineateFromPointAndAggWsh:" & ex.ToString)
        Finally
            ' Runs on success and failure alike. It releases cursors, deletes both temp feature
            ' classes when deletable (logging failures), and removes leftover files under both
            ' names.
            If Not pWCursor Is Nothing Then
                Marshal.ReleaseComObject(pWCursor)
                pWCursor = Nothing
            End If

            If Not pCursor Is Nothing Then
                Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If

            pPyGeoFeature = Nothing
            pGeoPy = Nothing
            pPygeom = Nothing

            If Not pPourPntFC Is Nothing Then

                Dim pDT As IDataset
                pDT = pPourPntFC
                If pDT.CanDelete = True Then
                    Try
                        pDT.Delete()
                    Catch ex As Exception
                        Write2Log("WshDelineateFromPointAndAggWsh: " & ex.ToString)
                    End Try
                End If
            End If

            If Not pPourPoint Is Nothing Then
                Dim pDT As IDataset
                pDT = pPourPoint
                If pDT.CanDelete = True Then
                    Try
                        pDT.Delete()
                    Catch ex As Exception
                        Write2Log("WshDelineateFromPointAndAggWsh: " & ex.ToString)
                    End Try
                End If
            End If

            pTmpFC = Nothing

            If Not pWKSTmp Is Nothing Then
                apProgMgr.pUtils.Try2RemoveTempFiles(pWKSTmp.PathName, sVectorWatershed)
                apProgMgr.pUtils.Try2RemoveTempFiles(pWKSTmp.PathName, sPointFC)
            End If

            ' WebDebug bit 1 turns on the elapsed-time entry measured from dE0.
            If (ApConfigBasic.WebDebug And 1) = 1 Then
                Write2Log("WshDelineationFromPointAndAggWsh: ", False, dE0)

            End If
        End Try

        Return retColl
    End Function

#End Region


#Region "Geometric Network"

    ''' <summary>
    ''' Find the geometric network with the given name in the feature datasets of the workspace.
    ''' </summary>
    Public Function GetNetworkInWorkspace(ByVal pWorkspace As IWorkspace, ByVal sName As String) As IGeometricNetwork

        ' Stays Nothing when no name matches or an error occurs, and that is what the caller
        ' receives.
        Dim pGeoNetDS As IDataset = Nothing
        Dim dE0 As Long = System.DateTime.Now.Ticks
        Dim pDS As IDataset
        Dim pNetColl As INetworkCollection
        Dim pEnumDS As IEnumDataset
        Dim i As Integer

        Try
            ' Only geometric networks inside feature datasets are searched. Names compare
            ' case-insensitively through UCase, and Exit While stops at the first match, so among
            ' networks sharing a name the first in enumeration order wins.
            pEnumDS = pWorkspace.Datasets(esriDatasetType.esriDTFeatureDataset)
            pDS = pEnumDS.Next
            While Not pDS Is Nothing
                pNetColl = CType(CType(pDS, IFeatureDataset), INetworkCollection)
                If pNetColl.GeometricNetworkCount > 0 Then
                    For i = 0 To pNetColl.GeometricNetworkCount - 1
                        ' pDS is reused for the network dataset, but the outer loop takes its next
                        ' value from the enumerator, so iteration is not disturbed.
                        pDS = pNetColl.GeometricNetwork(i)
                        If UCase(pDS.Name) = UCase(sName) Then
                            pGeoNetDS = pDS
                            Exit While
                        End If
                    Next
                End If
                pDS = pEnumDS.Next
            End While

        Catch ex As Exception
            Write2Log("GetNetworkInWorkspace: " & ex.ToString, True)
        Finally
            ' ProgDebugLevel bit 1 turns on the timing entry.
            If (ApConfigBasic.ProgDebugLevel And 1) = 1 Then
                Write2Log("GetNetworkInWorkspace", False, dE0)
            End If
        End Try

        Return pGeoNetDS
    End Function

#End Region


#Region "Find Upstream Junction and Edges"

    ''' <summary>
    ''' Trace Stream Network from the input point wieh tracetask. 
    ''' </summary>
    ''' <param name="pGeoNet">Geometric Network that is be to used to do the analysis</param>
    ''' <param name="pPoint">original point trace from this point</param>
    ''' <param name="esriFlowMethod">upstream or donwstream (ignore dirty part)</param>
    ''' <param name="esriFlowElements">esriFEJunctionsAndEdges</param>
    ''' <returns>return value</returns>
    Public Function FindFlowElements(ByVal pGeoNet As IGeometricNetwork, ByVal pPoint As IPoint, ByVal esriFlowMethod As Integer, ByVal esriFlowElements As Integer) As Long

        Dim pUID As UID = New ESRI.ArcGIS.esriSystem.UIDClass
        Dim pNetExt As INetworkAnalysisExt = Nothing
        Dim pCurGeoNetwork As IGeometricNetwork = Nothing
        Dim bNetSet As Boolean = False


        Try

            pUID.Value = "esriEditorExt.UtilityNetworkAnalysisExt"
            ' The utility network analysis extension is created by ProgID, and its current network
            ' is saved and swapped for pGeoNet. bNetSet records the swap so the Catch restores the
            ' network only if the swap happened.
            pNetExt = CType(CreateObject("esriEditorExt.UtilityNetworkAnalysisExt"), INetworkAnalysisExt)
            Dim pNetExtRes As INetworkAnalysisExtResults = pNetExt

            pCurGeoNetwork = pNetExt.CurrentNetwork
            pNetExt.CurrentNetwork = pGeoNet
            bNetSet = True
            Dim pNetwork As INetwork = pGeoNet.Network

            ' The solver is bound to the logical network behind the geometric network.
            Dim pTraceFlowSolver As ITraceFlowSolver = New TraceFlowSolverClass
            CType(pTraceFlowSolver, INetSolver).SourceNetwork = pNetwork

            Dim pFlag(1) As IEdgeFlag
            Dim pJFlag(1) As IJunctionFlag
            Dim pNFlag1 As INetFlag
            Dim pNFlag2 As INetFlag

            Dim pJEIDs As IEnumNetEID
            Dim pEEIDs As IEnumNetEID

            Dim eUserId As Long, eUserSubId As Long, eUserCId As Long

            Dim pNetElem As INetElements
            pNetElem = pNetwork

            Dim JEID As Long
            ' A junction at the point is preferred, and only a non-positive junction EID leads to
            ' the edge lookup. If neither lookup gives a positive EID, the trace runs with no
            ' origin set.
            JEID = pGeoNet.JunctionElement(pPoint)
            If JEID > 0 Then

                ' QueryIDs turns the network element ID into the class, feature and sub IDs that
                ' the flag needs.
                pNetElem.QueryIDs(JEID, esriElementType.esriETJunction, eUserCId, eUserId, eUserSubId)
                pNFlag2 = New JunctionFlagClass
                pNFlag2.UserClassID = eUserCId
                pNFlag2.UserID = eUserId
                pNFlag2.UserSubID = eUserSubId
                pNFlag2.Label = "Junction"
                pJFlag(0) = pNFlag2

                pTraceFlowSolver.PutJunctionOrigins(1, pJFlag(0))

            Else
                Dim EEID As Long
                EEID = pGeoNet.EdgeElement(pPoint)

                If EEID > 0 Then

                    pNetElem.QueryIDs(EEID, esriElementType.esriETEdge, eUserCId, eUserId, eUserSubId)
                    pNFlag1 = New EdgeFlagClass
                    pNFlag1.UserClassID = eUserCId
                    pNFlag1.UserID = eUserId
                    pNFlag1.UserSubID = eUserSubId
                    pNFlag1.Label = "Edge"
                    pFlag(0) = pNFlag1
                    pTraceFlowSolver.PutEdgeOrigins(1, pFlag(0))

                End If
            End If

            ' Flow method and element type go to the solver unchanged. The junction and edge EIDs
            ' it returns become the extension's selection.
            pTraceFlowSolver.FindFlowElements(esriFlowMethod, esriFlowElements, pJEIDs, pEEIDs)

            pNetExtRes.CreateSelection(pJEIDs, pEEIDs)

            ' Returns the Visual Basic Err number. If an exception is caught, its Err number
            ' is returned.
            FindFlowElements = Err.Number

            ' On success the previously current network is put back before returning.
            pNetExt.CurrentNetwork = pCurGeoNetwork

        Catch ex As Exception
            FindFlowElements = Err.Number

            Write2Log("FindFlowElements: " & ex.ToString, True)
            If bNetSet Then
                ' Restoring the network is itself guarded, so a second failure is logged rather
                ' than rethrown.
                Try
                    pNetExt.CurrentNetwork = pCurGeoNetwork
                Catch ex2 As Exception
                    Write2Log("FindFlowElements: " & ex2.ToString, True)
                End Try
            End If

        End Try

    End Function

#End Region


#Region "Network Trace"

    ''' <summary>
    ''' Get the Trace from the input 
    ''' </summary>
    Public Shared Function GetTracePoints(ByVal pGeoNet As IGeometricNetwork, ByVal pPoint As IPoint, ByVal pMap As IMap, ByVal FlowMethod As ESRI.ArcGIS.NetworkAnalysis.esriFlowMethod, ByVal dSnapDist As Double) As List(Of IPoint)

        ' A new list is returned on each call without reading the network, point, map, flow method
        ' or snap distance, so callers get an empty list and never Nothing.
        Dim outTrace As New List(Of IPoint)

        Return outTrace

    End Function


#End Region


End Class ' end of class
