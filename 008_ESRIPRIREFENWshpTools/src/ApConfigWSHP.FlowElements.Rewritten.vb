' Shared helpers for watershed editing with ArcObjects. They merge the watershed polygon under a
' point with its matching aggregated polygon, and snap a point to the nearest cell of a stream
' raster. They pick upstream link indices out of an array of link records and set the default
' raster analysis environment from a grid. They find tables, relationship classes and geometric
' networks by name in a workspace, and run a trace-flow solve from a point on a geometric network.
' The functions share no state and take all inputs as parameters. The two trace functions switch
' the network analysis extension's current network to the given one and restore the previous
' network before returning.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.GeoAnalyst

Partial Public Class ApConfigWSHP
    Inherits ApConfig

    ''' <summary>
    ''' Finds the polygon in pWshFC that contains pFeaturePnt and reads its ID. It then looks up the
    ''' aggregated polygon in pAggWshFC that carries that ID and returns the union of that polygon
    ''' with pFeature's geometry. It returns Nothing when no polygon lies under the point or an
    ''' error occurs, showing a message box for errors. It returns a copy of pFeature's shape when
    ''' no aggregated polygon matches the ID.
    ''' </summary>
    Public Shared Function MergePolyFeature(ByRef pWshFC As ESRI.ArcGIS.Geodatabase.IFeatureClass, _
                                            ByRef pAggWshFC As ESRI.ArcGIS.Geodatabase.IFeatureClass, _
                                            ByRef pFeature As ESRI.ArcGIS.Geodatabase.IFeature, _
                                            ByRef pFeaturePnt As ESRI.ArcGIS.Geodatabase.IFeature, _
                                            ByRef sWshIDFld As String, _
                                            ByRef sAggWshIDFld As String) As ESRI.ArcGIS.Geometry.IGeometry


        Dim lAggWshID As Integer
        Dim lWshIDIndex As Short, lAggWshIDIndex As Short


        On Error GoTo myerror

        Dim pFeatureCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim pSpaFilter As ESRI.ArcGIS.Geodatabase.ISpatialFilter
        Dim pQFilter As ESRI.ArcGIS.Geodatabase.IQueryFilter
        Dim pGeoDataset As ESRI.ArcGIS.Geodatabase.IGeoDataset
        Dim pSpaRef As ESRI.ArcGIS.Geometry.ISpatialReference
        Dim pUTopoOp As ESRI.ArcGIS.Geometry.ITopologicalOperator2

        Dim pUnionGeom, pUpGeom, pFeatGeom As ESRI.ArcGIS.Geometry.IGeometry
        Dim pWshFeat, pNextFeature As ESRI.ArcGIS.Geodatabase.IFeature
        Dim pOutWshPoint As ESRI.ArcGIS.Geometry.IPoint
        Dim pTempGeoD As ESRI.ArcGIS.Geodatabase.IFeatureDataset

        ' The point is the query geometry and the relation is Within, so a watershed polygon
        ' matches when the point lies inside it. Only the first polygon from the cursor is used.
        pSpaFilter = New ESRI.ArcGIS.Geodatabase.SpatialFilter
        pOutWshPoint = pFeaturePnt.ShapeCopy
        With pSpaFilter
            .Geometry = pFeaturePnt.ShapeCopy
            .GeometryField = "SHAPE"
            .SpatialRel = ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum.esriSpatialRelWithin
        End With
        pFeatureCursor = pWshFC.Search(pSpaFilter, False)
        pWshFeat = pFeatureCursor.NextFeature
        Debug.Print(pWshFeat Is Nothing)
        If pWshFeat Is Nothing Then
            MergePolyFeature = Nothing
            Exit Function
        End If
        ' The ID fields are chosen by the schema. If the aggregated class has a DrainID field,
        ' DrainID is matched against the watershed's HydroID, and sAggWshIDFld is overwritten with
        ' "DrainID", which the caller sees because it is ByRef. Otherwise the caller-supplied
        ' field names are used on both classes.
        lAggWshIDIndex = pAggWshFC.FindField("DrainID")
        If lAggWshIDIndex < 0 Then
            lAggWshIDIndex = pAggWshFC.FindField(sAggWshIDFld)
            lWshIDIndex = pWshFC.FindField(sWshIDFld)
        Else
            sAggWshIDFld = "DrainID"
            lWshIDIndex = pWshFC.FindField("HydroID")
        End If
        ' When the watershed ID is null, lAggWshID keeps its default of 0, so the query below
        ' searches for an aggregated ID of 0.
        If Not IsDBNull(pWshFeat.Value(lWshIDIndex)) Then
            lAggWshID = CInt(pWshFeat.Value(lWshIDIndex))
        Else
            'Sometime there are polygons without attributes. they have been deleted before getHydroid calc. New polygon without attributes
            'can not intersect with those deleted polygons. So, if this new polygon intersects with othe polygons, one of these
            'polygons will have hydroid = null
        End If

        pQFilter = New ESRI.ArcGIS.Geodatabase.QueryFilter

        ' The ID is concatenated unquoted as a numeric comparison, for example an ID of 42 with
        ' DrainID gives the clause "DrainID = 42".
        pQFilter.WhereClause = sAggWshIDFld & " = " & CStr(lAggWshID) & ""
        pFeatureCursor = pAggWshFC.Search(pQFilter, False)

        pNextFeature = pFeatureCursor.NextFeature

        If Not pNextFeature Is Nothing Then
            ' The spatial reference comes from the feature dataset when the aggregated class lives
            ' in one, otherwise from the class itself read as a geodataset.
            pTempGeoD = pAggWshFC.FeatureDataset
            If pTempGeoD Is Nothing Then
                pGeoDataset = pAggWshFC
            Else
                pGeoDataset = pTempGeoD
            End If
            pSpaRef = pGeoDataset.SpatialReference
            'now there is one downstream polygon found
            pUpGeom = pNextFeature.ShapeCopy
            ' Both geometries are copies, so simplifying and snapping them does not alter the
            ' stored features.
            pFeatGeom = pFeature.ShapeCopy
            'remove small artifact and associated distance
            pUTopoOp = pFeatGeom

            ' IsKnownSimple_2 is set to False so Simplify re-examines the geometry instead of
            ' trusting a cached simple flag. Failures in simplification are ignored so the merge
            ' can still be attempted.
            On Error Resume Next
            pUTopoOp.IsKnownSimple_2 = False
            pUTopoOp.Simplify()
            On Error GoTo myerror
            ' Both operands are given the aggregated class's spatial reference and snapped to its
            ' grid so the union works on coordinates of the same precision.
            pFeatGeom.SpatialReference = pSpaRef
            pFeatGeom.SnapToSpatialReference()

            'remove small artifact and associated distance from the downstream polygon
            pUTopoOp = pUpGeom
            On Error Resume Next
            pUTopoOp.IsKnownSimple_2 = False
            pUTopoOp.Simplify()
            On Error GoTo myerror
            pUpGeom.SpatialReference = pSpaRef
            pUpGeom.SnapToSpatialReference()

            ' pUTopoOp now refers to the aggregated polygon, so this is that polygon unioned with
            ' the incoming feature's geometry.
            pUnionGeom = pUTopoOp.Union(pFeatGeom)
            MergePolyFeature = pUnionGeom
        Else
            MergePolyFeature = pFeature.ShapeCopy
        End If
        Exit Function
myerror:
        MsgBox("error" & Err.Description)
        MergePolyFeature = Nothing
    End Function
    ''' <summary>
    ''' Converts the raster pGridGeo into a temporary point class named StrPt in pWS. It scans every
    ''' point and returns a copy of the closest one whose distance to pInputPoint is strictly below
    ''' dSnapDistance; if none qualifies, it returns the input point. iOnRiver is set through ByRef
    ''' to 1 when a grid point was chosen, otherwise 0. The temporary class is deleted on both the
    ''' normal and the error path.
    ''' </summary>
    Public Shared Function SnapToGrid(ByRef pInputPoint As ESRI.ArcGIS.Geometry.IPoint, ByRef pGridGeo As ESRI.ArcGIS.Geodatabase.IGeoDataset, ByRef dSnapDistance As Double, ByRef pWS As ESRI.ArcGIS.Geodatabase.IWorkspace, ByRef sDataset As String, ByRef pApp As ESRI.ArcGIS.Framework.IApplication, ByRef iOnRiver As Short) As ESRI.ArcGIS.Geometry.IPoint
        On Error GoTo errHandle
        Dim pNewIPoint As ESRI.ArcGIS.Geometry.IPoint

        Dim pStrPtFeature As ESRI.ArcGIS.Geodatabase.IFeature
        Dim pStrPtCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim pStrPtFC As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim pIGeoDataset As ESRI.ArcGIS.Geodatabase.IGeoDataset
        Dim pNewIPoint2 As ESRI.ArcGIS.Geometry.IPoint
        Dim pNewPoint As ESRI.ArcGIS.Geometry.IPoint
        Dim pTempPoint As ESRI.ArcGIS.Geometry.IPoint
        Dim pSnappedPoint As ESRI.ArcGIS.Geometry.IPoint
        Dim pProx As ESRI.ArcGIS.Geometry.IProximityOperator
        Dim pDataset As ESRI.ArcGIS.Geodatabase.IDataset
        Dim pRasReso As ESRI.ArcGIS.GeoAnalyst.IRasterAnalysisEnvironment

        Dim pConversion As ESRI.ArcGIS.GeoAnalyst.IConversionOp = New ESRI.ArcGIS.GeoAnalyst.RasterConversionOp
        pRasReso = pConversion
        ' Each raster cell becomes a point feature, so the search below visits one point per
        ' converted cell.
        pIGeoDataset = pConversion.RasterDataToPointFeatureData(pGridGeo, pWS, "StrPt")

        pNewPoint = New ESRI.ArcGIS.Geometry.Point
        Dim dResDis As Double, dDistance As Double
        ' dResDis tracks the best distance so far and starts at the snap distance. For example,
        ' with a distance of 50 and points at 30, 20 and 60, the point at 20 wins and 60 is never
        ' taken. A point at exactly 50 is also excluded.
        dResDis = dSnapDistance
        pProx = pInputPoint
        pStrPtFC = pIGeoDataset

        pStrPtCursor = pStrPtFC.Search(Nothing, False)
        pIGeoDataset = Nothing
        pStrPtFeature = pStrPtCursor.NextFeature

        pTempPoint = New ESRI.ArcGIS.Geometry.Point

        While (Not pStrPtFeature Is Nothing)
            If Not pStrPtFeature.Shape.IsEmpty Then
                pNewIPoint = pStrPtFeature.ShapeCopy
                ' Only the X and Y of each grid point are copied into the reused pTempPoint before
                ' measuring the distance from the input point.
                pTempPoint.X = pNewIPoint.X
                pTempPoint.Y = pNewIPoint.Y
                dDistance = pProx.ReturnDistance(pTempPoint)
                If dDistance < dSnapDistance Then
                    If dDistance < dResDis Then
                        dResDis = dDistance
                        pNewIPoint2 = pStrPtFeature.ShapeCopy

                    End If
                End If

            End If
            pStrPtFeature = pStrPtCursor.NextFeature
        End While

        ' No grid point fell inside the snap distance, so the input point itself is returned and
        ' flagged as not on the river.
        If pNewIPoint2 Is Nothing Then
            pNewIPoint2 = pInputPoint
            iOnRiver = 0
        Else
            iOnRiver = 1

        End If
        pSnappedPoint = pNewIPoint2

        pStrPtFeature = Nothing
        pNewIPoint2 = Nothing
        ' The cursor over the temporary class is released before that class is deleted below.
        System.Runtime.InteropServices.Marshal.ReleaseComObject(pStrPtCursor)
        pStrPtCursor = Nothing
        pIGeoDataset = Nothing
        pDataset = pStrPtFC

        If pDataset.CanDelete Then pDataset.Delete()
        pStrPtCursor = Nothing
        pStrPtFC = Nothing
        Return pSnappedPoint
errHandle:
        ' Removes the temporary class if the conversion got that far. It then returns
        ' pSnappedPoint, which is Nothing when the failure came before a point was chosen.
        If Not pStrPtFC Is Nothing Then
            pDataset = pStrPtFC
            If pDataset.CanDelete Then pDataset.Delete()
        End If
        MsgBox(Err.Number & ", " & Err.Description)
        Return pSnappedPoint
    End Function

    ''' <summary>
    ''' Returns, in ascending order, every index i from lRivmin to lRivmax whose array slot is set
    ''' and whose element 0 equals vId. For example, with vId 7 and slots 3 and 5 holding 7 at
    ''' element 0, the result is {3, 5}. Empty slots are skipped. Any error, such as a range outside
    ''' the array bounds, returns Nothing instead of a partial collection.
    ''' </summary>
    Public Shared Function GetNextUp(ByRef vArrayNextDownNextUPIsDone As Object(), ByRef vId As Object, ByRef lRivmin As Integer, ByRef lRivmax As Integer) As Collection
        Dim i As Integer
        Dim pCollection As Collection

        On Error GoTo errHandle

        pCollection = New Collection
        For i = lRivmin To lRivmax
            If Not IsNothing(vArrayNextDownNextUPIsDone(i)) Then
                If vArrayNextDownNextUPIsDone(i)(0) = vId Then
                    pCollection.Add(i)
                End If
            End If
        Next i
        Return pCollection
errHandle:
        GetNextUp = Nothing
    End Function

    ''' <summary>
    ''' Builds a raster analysis environment matching pGeoGrid and installs it with
    ''' SetAsNewDefaultEnvironment, so raster operations created afterwards inherit those settings.
    ''' Input that is not a raster returns Nothing without changing anything, and so does any error.
    ''' </summary>
    Public Shared Function SetNewDefaultEnvironment(ByRef pGeoGrid As ESRI.ArcGIS.Geodatabase.IGeoDataset) As ESRI.ArcGIS.GeoAnalyst.IRasterAnalysisEnvironment
        Dim pRasDsProp As ESRI.ArcGIS.DataSourcesRaster.IRasterProps
        Dim pRasAnaEnv As ESRI.ArcGIS.GeoAnalyst.IRasterAnalysisEnvironment
        Dim varCellSize As Object
        Dim pWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace
        Dim pDataSet As ESRI.ArcGIS.Geodatabase.IDataset
        Dim pRasBand As ESRI.ArcGIS.DataSourcesRaster.IRasterBand
        Dim pRasBandCol As ESRI.ArcGIS.DataSourcesRaster.IRasterBandCollection


        On Error GoTo errHandle

        If Not TypeOf pGeoGrid Is IRaster Then
            Exit Function
        End If

        pRasAnaEnv = New RasterAnalysis
        pRasDsProp = CType(pGeoGrid, ESRI.ArcGIS.DataSourcesRaster.IRasterProps)
        ' The mean X cell size is used, and a zero size leaves the environment's cell size unset.
        varCellSize = pRasDsProp.MeanCellSize.X
        If varCellSize <> 0 Then
            pRasAnaEnv.SetCellSize(esriRasterEnvSettingEnum.esriRasterEnvValue, varCellSize)
        End If

        pRasBandCol = CType(pRasDsProp, ESRI.ArcGIS.DataSourcesRaster.IRasterBandCollection)
        ' The output workspace is taken from the dataset of the raster's first band.
        pRasBand = pRasBandCol.Item(0)

        pDataSet = CType(pRasBand, ESRI.ArcGIS.Geodatabase.IDataset)

        pWorkspace = pDataSet.Workspace

        If Not pWorkspace Is Nothing Then
            pRasAnaEnv.OutWorkspace = pWorkspace
        End If
        If Not pRasDsProp.Extent Is Nothing Then
            pRasAnaEnv.SetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, pRasDsProp.Extent)
        End If

        If Not pRasDsProp.SpatialReference Is Nothing Then
            pRasAnaEnv.OutSpatialReference = pRasDsProp.SpatialReference
        End If
        pRasAnaEnv.SetAsNewDefaultEnvironment()
        SetNewDefaultEnvironment = pRasAnaEnv
        Exit Function
errHandle:
        SetNewDefaultEnvironment = Nothing
    End Function


    Public Shared Function CallPopulateHydroIDGridID(ByRef pApp As ESRI.ArcGIS.Framework.IApplication, ByRef pEditor As ESRI.ArcGIS.Editor.IEditor, ByRef oApLayer As PRIREFEN.ApFramework.ApLayer, ByRef pFeatureClassTo As ESRI.ArcGIS.Geodatabase.IFeatureClass, ByRef sGridCode As String) As Integer
    End Function
    Public Shared Function CallPopulateHydroIDGridIDDrainID(ByRef pApp As ESRI.ArcGIS.Framework.IApplication, ByRef pEditor As ESRI.ArcGIS.Editor.IEditor, ByRef oApLayer As PRIREFEN.ApFramework.ApLayer, ByRef pFeatureClassTo As ESRI.ArcGIS.Geodatabase.IFeatureClass, ByRef sGridCode As String) As Integer
    End Function
    ''' <summary>
    ''' Scans the workspace's table datasets and returns the first whose name matches sName ignoring
    ''' case, cast to ITable. It returns Nothing when nothing matches or an error occurs.
    ''' </summary>
    Public Shared Function CheckTableInWorkspace(ByRef pWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace, ByRef sName As String) As ESRI.ArcGIS.Geodatabase.ITable
        Dim pDataset As ESRI.ArcGIS.Geodatabase.IDataset
        Dim pEnumDataset As ESRI.ArcGIS.Geodatabase.IEnumDataset
        Dim pTable As ESRI.ArcGIS.Geodatabase.ITable
        On Error GoTo errHandle
        CheckTableInWorkspace = Nothing
        'filter for tables

        pEnumDataset = pWorkspace.Datasets(ESRI.ArcGIS.Geodatabase.esriDatasetType.esriDTTable)
        pTable = Nothing
        pDataset = pEnumDataset.Next
        While Not pDataset Is Nothing
            If UCase(pDataset.Name) = UCase(sName) Then
                Return CType(pDataset, ESRI.ArcGIS.Geodatabase.ITable)
            End If
            pDataset = pEnumDataset.Next
        End While
        Return pTable
errHandle:
        Return Nothing
    End Function

    ''' <summary>
    ''' Same scan as the table lookup, but over relationship class datasets. The first
    ''' case-insensitive name match is returned, and Nothing is returned when none matches or on
    ''' error.
    ''' </summary>
    Public Shared Function CheckRelationshipInWorkspace(ByRef pWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace, ByRef sName As String) As ESRI.ArcGIS.Geodatabase.IRelationshipClass
        Dim pDataset As ESRI.ArcGIS.Geodatabase.IDataset
        Dim pEnumDataset As ESRI.ArcGIS.Geodatabase.IEnumDataset
        Dim pRelationshipClass As ESRI.ArcGIS.Geodatabase.IRelationshipClass
        On Error GoTo errHandle
        CheckRelationshipInWorkspace = Nothing

        pEnumDataset = pWorkspace.Datasets(ESRI.ArcGIS.Geodatabase.esriDatasetType.esriDTRelationshipClass)
        pRelationshipClass = Nothing
        pDataset = pEnumDataset.Next
        While Not pDataset Is Nothing
            If UCase(pDataset.Name) = UCase(sName) Then
                Return CType(pDataset, ESRI.ArcGIS.Geodatabase.IRelationshipClass)
            End If
            pDataset = pEnumDataset.Next
        End While
        Return pRelationshipClass
errHandle:
        Return Nothing
    End Function
    ''' <summary>
    ''' Walks every feature dataset in the workspace and every geometric network inside each one,
    ''' returning the first network whose name matches sName ignoring case. It returns Nothing when
    ''' none matches or on error.
    ''' </summary>
    Public Shared Function CheckNetworkInWorkspace(ByRef pWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace, ByRef sName As String) As ESRI.ArcGIS.Geodatabase.IGeometricNetwork
        Dim pFeatureDataset As ESRI.ArcGIS.Geodatabase.IFeatureDataset
        Dim pGeometricNetwork As ESRI.ArcGIS.Geodatabase.IGeometricNetwork
        Dim pGeoDataset As ESRI.ArcGIS.Geodatabase.IDataset
        Dim pEnumDataset As ESRI.ArcGIS.Geodatabase.IEnumDataset
        Dim pNetworkCollection As ESRI.ArcGIS.Geodatabase.INetworkCollection
        Dim i As Short
        On Error GoTo errHandle
        CheckNetworkInWorkspace = Nothing

        pEnumDataset = pWorkspace.Datasets(esriDatasetType.esriDTFeatureDataset)

        pGeoDataset = pEnumDataset.Next
        While Not pGeoDataset Is Nothing
            pFeatureDataset = CType(pGeoDataset, ESRI.ArcGIS.Geodatabase.IFeatureDataset)
            pNetworkCollection = CType(pFeatureDataset, ESRI.ArcGIS.Geodatabase.INetworkCollection)
            If pNetworkCollection.GeometricNetworkCount > 0 Then
                For i = 0 To pNetworkCollection.GeometricNetworkCount - 1

                    pGeometricNetwork = pNetworkCollection.GeometricNetwork(i)
                    ' pGeoDataset is reused to hold the network's dataset here. This does not
                    ' disturb the outer loop, because the enumerator reassigns it after the inner
                    ' loop ends.
                    pGeoDataset = CType(pGeometricNetwork, ESRI.ArcGIS.Geodatabase.IDataset)

                    If UCase(pGeoDataset.Name) = UCase(sName) Then
                        Return CType(pGeoDataset, ESRI.ArcGIS.Geodatabase.IGeometricNetwork)
                    End If
                Next
            End If
            pGeoDataset = pEnumDataset.Next
        End While
        Return Nothing

errHandle:
        Return Nothing
    End Function

    ''' <summary>
    ''' Runs a trace from the element lying exactly at pPoint and puts the found junctions and edges
    ''' into the extension's selection. It returns 20003 when the Utility Network Analysis extension
    ''' is absent, otherwise Err.Number, which is 0 on success. The extension's current network is
    ''' swapped to pGeoNet for the trace and restored on both the success and error paths.
    ''' </summary>
    Public Shared Function FindFlowElements(ByRef pApp As ESRI.ArcGIS.Framework.IApplication, ByRef pGeoNet As ESRI.ArcGIS.Geodatabase.IGeometricNetwork, ByRef pPoint As ESRI.ArcGIS.Geometry.IPoint, ByRef esriFlowMethod As Short, ByRef esriFlowElements As Short) As Integer

        Dim pNetworkAnalysisExt As ESRI.ArcGIS.EditorExt.INetworkAnalysisExt
        Dim pNetElems As ESRI.ArcGIS.Geodatabase.INetElements

        Dim pNetSolver As ESRI.ArcGIS.NetworkAnalysis.INetSolver

        Dim pNetworkAnalysisExtResults As ESRI.ArcGIS.EditorExt.INetworkAnalysisExtResults
        Dim pSavedGeoNetwork As ESRI.ArcGIS.Geodatabase.IGeometricNetwork
        Dim pNetwork As ESRI.ArcGIS.Geodatabase.INetwork
        Dim pTraceFlowSolver As ESRI.ArcGIS.NetworkAnalysis.ITraceFlowSolver

        Dim i, j, k, aEID As Integer
        Dim pEnumNetEID As ESRI.ArcGIS.Geodatabase.IEnumNetEID
        Dim pEnumNetEID_Junction As ESRI.ArcGIS.Geodatabase.IEnumNetEID
        Dim pNetFlag As ESRI.ArcGIS.NetworkAnalysis.INetFlag
        Dim pNetFlag_Junction As ESRI.ArcGIS.NetworkAnalysis.INetFlag

        Dim pEdgeFlagArray() As ESRI.ArcGIS.NetworkAnalysis.IEdgeFlag
        Dim pJuncFlagArray() As ESRI.ArcGIS.NetworkAnalysis.IJunctionFlag
        On Error GoTo Err_Handler
        Dim pUID As New UID
        ' The extension is looked up by its ProgID through the application's extension list.
        pUID.Value = "esriEditorExt.UtilityNetworkAnalysisExt"
        pNetworkAnalysisExt = CType(pApp.FindExtensionByCLSID(pUID), ESRI.ArcGIS.EditorExt.INetworkAnalysisExt)

        If pNetworkAnalysisExt Is Nothing Then
            MsgBox("Could not find UtilityNetworkAnalysisExt!")
            FindFlowElements = 20003
            Exit Function
        End If

        pNetworkAnalysisExtResults = pNetworkAnalysisExt

        ' The current network is saved so it can be put back once the trace is done.
        pSavedGeoNetwork = pNetworkAnalysisExt.CurrentNetwork

        pNetworkAnalysisExt.CurrentNetwork = pGeoNet

        pNetwork = pGeoNet.Network

        ' The solver works on the logical network of pGeoNet.
        pTraceFlowSolver = New ESRI.ArcGIS.NetworkAnalysis.TraceFlowSolver
        pNetSolver = CType(pTraceFlowSolver, ESRI.ArcGIS.NetworkAnalysis.INetSolver)
        pNetSolver.SourceNetwork = pNetwork

        ReDim pEdgeFlagArray(1)
        ReDim pJuncFlagArray(1)

        'add parameters here
        pNetElems = pNetwork

        ' A junction at the point takes precedence. The edge lookup runs only when no junction has
        ' a positive element ID there.
        aEID = pGeoNet.JunctionElement(pPoint)

        If aEID > 0 Then
            ' QueryIDs turns the element ID into the feature class ID, feature ID and sub ID, in
            ' that order in j, k and i. The flag needs these to identify its origin.
            pNetElems.QueryIDs(aEID, ESRI.ArcGIS.Geodatabase.esriElementType.esriETJunction, j, k, i)
            pNetFlag_Junction = New ESRI.ArcGIS.NetworkAnalysis.JunctionFlag
            pNetFlag_Junction.UserClassID = j
            pNetFlag_Junction.UserID = k
            pNetFlag_Junction.UserSubID = i
            pNetFlag_Junction.Label = "Junction"
            pJuncFlagArray(0) = CType(pNetFlag_Junction, ESRI.ArcGIS.NetworkAnalysis.IJunctionFlag)

            'Place this junction flag onto the flow solver
            pTraceFlowSolver.PutJunctionOrigins(1, pJuncFlagArray(0))

        Else
            ' Used only when no junction is found. The point must fall on an edge, because no snap
            ' tolerance is applied here.
            aEID = pGeoNet.EdgeElement(pPoint)

            If aEID > 0 Then
                pNetElems.QueryIDs(aEID, ESRI.ArcGIS.Geodatabase.esriElementType.esriETEdge, j, k, i)
                pNetFlag = New ESRI.ArcGIS.NetworkAnalysis.EdgeFlag
                pNetFlag.UserClassID = j
                pNetFlag.UserID = k
                pNetFlag.UserSubID = i
                pNetFlag.Label = "Edge"
                pEdgeFlagArray(0) = CType(pNetFlag, ESRI.ArcGIS.NetworkAnalysis.IEdgeFlag)

                'Place this edge flag onto the flow solver
                pTraceFlowSolver.PutEdgeOrigins(1, pEdgeFlagArray(0))

            End If

        End If

        ' esriFlowMethod and esriFlowElements are passed straight through as the trace direction
        ' and element-type codes. Results come back as separate junction and edge enumerations.
        pTraceFlowSolver.FindFlowElements(esriFlowMethod, esriFlowElements, pEnumNetEID_Junction, pEnumNetEID)

        pNetworkAnalysisExtResults.CreateSelection(pEnumNetEID_Junction, pEnumNetEID)

        FindFlowElements = Err.Number
        pNetworkAnalysisExt.CurrentNetwork = pSavedGeoNetwork
        Exit Function
Err_Handler:
        FindFlowElements = Err.Number
        pNetworkAnalysisExt.CurrentNetwork = pSavedGeoNetwork

    End Function

    ''' <summary>
    ''' Works like FindFlowElements, but snaps pPoint to the network within dSnapDist in the focus
    ''' map before placing the origin flag. The nearest junction is preferred, and the nearest edge
    ''' is used when no junction is within tolerance. The result enumerations come back to the
    ''' caller through the optional ByRef junction and edge parameters.
    ''' </summary>
    Public Shared Function FindFlowElementsBySnapping(ByRef pApp As ESRI.ArcGIS.Framework.IApplication, ByRef pGeoNet As ESRI.ArcGIS.Geodatabase.IGeometricNetwork, ByRef pPoint As ESRI.ArcGIS.Geometry.IPoint, ByRef esriFlowMethod As Short, ByRef esriFlowElements As Short, ByRef dSnapDist As Double, Optional ByRef pJunctionEIDs As ESRI.ArcGIS.Geodatabase.IEnumNetEID = Nothing, Optional ByRef pEdgeEIDs As ESRI.ArcGIS.Geodatabase.IEnumNetEID = Nothing) As Integer
        ' Set up variables to work with the utility network analysis extension.
        Dim pNetworkAnalysisExt As ESRI.ArcGIS.EditorExt.INetworkAnalysisExt
        Dim pNetElems As ESRI.ArcGIS.Geodatabase.INetElements
        Dim pNetSolver As ESRI.ArcGIS.NetworkAnalysis.INetSolver
        Dim pNetworkAnalysisExtResults As ESRI.ArcGIS.EditorExt.INetworkAnalysisExtResults
        Dim pSavedGeoNetwork As ESRI.ArcGIS.Geodatabase.IGeometricNetwork
        Dim pNetwork As ESRI.ArcGIS.Geodatabase.INetwork
        Dim pTraceFlowSolver As ESRI.ArcGIS.NetworkAnalysis.ITraceFlowSolver
        Dim pPointToEID As ESRI.ArcGIS.NetworkAnalysis.IPointToEID
        Dim pUID As New UID
        ' Other variables.
        Dim pSnapPoint As ESRI.ArcGIS.Geometry.IGeometry
        Dim pEdgeFlag As ESRI.ArcGIS.NetworkAnalysis.INetFlag
        Dim pJunctionFlag As ESRI.ArcGIS.NetworkAnalysis.INetFlag
        Dim pEdgeFlagArray() As ESRI.ArcGIS.NetworkAnalysis.IEdgeFlag
        Dim pJuncFlagArray() As ESRI.ArcGIS.NetworkAnalysis.IJunctionFlag
        Dim pDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument
        Dim pMap As ESRI.ArcGIS.Carto.IMap
        Dim i, j, k, aEID As Integer
        Dim fraction As Double

        Try
            pUID.Value = "esriEditorExt.UtilityNetworkAnalysisExt"
            pNetworkAnalysisExt = CType(pApp.FindExtensionByCLSID(pUID), ESRI.ArcGIS.EditorExt.INetworkAnalysisExt)

            If pNetworkAnalysisExt Is Nothing Then
                MsgBox("Could not find UtilityNetworkAnalysisExt!")
                FindFlowElementsBySnapping = 20003
                Exit Function
            End If

            pNetworkAnalysisExtResults = pNetworkAnalysisExt

            pSavedGeoNetwork = pNetworkAnalysisExt.CurrentNetwork

            pNetworkAnalysisExt.CurrentNetwork = pGeoNet

            pNetwork = pGeoNet.Network

            pTraceFlowSolver = New ESRI.ArcGIS.NetworkAnalysis.TraceFlowSolver
            pNetSolver = CType(pTraceFlowSolver, ESRI.ArcGIS.NetworkAnalysis.INetSolver)
            pNetSolver.SourceNetwork = pNetwork

            ReDim pEdgeFlagArray(1)
            ReDim pJuncFlagArray(1)
            pNetElems = pNetwork

            ' The focus map of the current document is the map PointToEID searches when snapping.
            pDoc = pApp.Document
            pMap = pDoc.FocusMap

            pPointToEID = New ESRI.ArcGIS.NetworkAnalysis.PointToEID
            With pPointToEID
                .GeometricNetwork = pGeoNet
                .SourceMap = pMap
                .SnapTolerance = dSnapDist
            End With
            'Find JunctionEID, EID and fraction (based on snapping tolerance and nearest junction)
            ' Takes the X,Y location and converts to a EID
            pPointToEID.GetNearestJunction(pPoint, aEID, pSnapPoint)
            ' Find the nearest junction EID feature
            If aEID > 0 Then
                pNetElems.QueryIDs(aEID, esriElementType.esriETJunction, j, k, i)
                pJunctionFlag = New ESRI.ArcGIS.NetworkAnalysis.JunctionFlag
                pJunctionFlag.UserClassID = j
                pJunctionFlag.UserID = k
                pJunctionFlag.UserSubID = i
                pJunctionFlag.Label = "Junction"
                pJuncFlagArray(0) = CType(pJunctionFlag, ESRI.ArcGIS.NetworkAnalysis.IJunctionFlag)
                pTraceFlowSolver.PutJunctionOrigins(1, pJuncFlagArray(0))
            Else
                ' Find EID, EID and fraction (based on the percentage along snapping tolerance and nearest edge)
                pPointToEID.GetNearestEdge(pPoint, aEID, pSnapPoint, fraction)
                'if found the nearest edge to the point
                If aEID > 0 Then
                    'convert PointToEID query results to flags
                    pNetElems.QueryIDs(aEID, esriElementType.esriETEdge, j, k, i)
                    pEdgeFlag = New ESRI.ArcGIS.NetworkAnalysis.EdgeFlag
                    pEdgeFlag.UserClassID = j
                    pEdgeFlag.UserID = k
                    pEdgeFlag.UserSubID = i
                    pEdgeFlag.Label = "Edge"
                    pEdgeFlagArray(0) = CType(pEdgeFlag, ESRI.ArcGIS.NetworkAnalysis.IEdgeFlag)
                    ' Place edge flag onto the flow solver
                    pTraceFlowSolver.PutEdgeOrigins(1, pEdgeFlagArray(0))
                Else

                End If
            End If

            ' The junction and edge enumerations are filled here, and because they are ByRef the
            ' caller can read them after the call.
            pTraceFlowSolver.FindFlowElements(esriFlowMethod, esriFlowElements, pJunctionEIDs, pEdgeEIDs)
            ' Create network selection results
            pNetworkAnalysisExtResults.CreateSelection(pJunctionEIDs, pEdgeEIDs)
            'Return the error number
            FindFlowElementsBySnapping = Err.Number
            'reset current network to saved network
            pNetworkAnalysisExt.CurrentNetwork = pSavedGeoNetwork
        Catch ex As Exception
            ' In a VB Catch block Err reflects the caught exception, so its number is returned,
            ' and the saved network is put back as on the normal path.
            FindFlowElementsBySnapping = Err.Number
            'reset current network to saved network
            pNetworkAnalysisExt.CurrentNetwork = pSavedGeoNetwork
        End Try
    End Function

End Class
