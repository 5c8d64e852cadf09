' Turns selected preferred HydroJunctions into PreferentialLink lines that join the catchments on
' either side of a hydraulic structure. A first pass writes FLOWDIR on up to two HydroEdges at
' each junction, inserts PreferentialNode rows at sink points, and inserts the union of those
' edges as a link tagged with upstream and downstream catchment HydroIDs. The
' AssignHydroID_archydro tool then runs on the node and link feature classes. A second pass
' reopens each new link by its catchment-pair where clause and copies node HYDROIDs into FNID and
' TNID. Hashtables carry catchment and link keys from the first pass to the second.
Imports System.IO
Imports System.Runtime.InteropServices

Imports System.Data.OleDb

Imports ESRI.ArcGIS.Catalog

Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geoprocessing

Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster

Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.PRIREFEN.ApFramework

Partial Public Class ArcHydroOp

#Region "Multi-dimensional Framework"
    ''' <summary>
    ''' Add the structure point to the preferential link
    ''' </summary>
    ''' <param name="apLayers">PRIREFEN layer container</param>
    ''' <param name="debug">A flag identifies the debug mode</param>
    ''' <param name="trackcancel">Track cancel to monitor the progress</param>
    ''' <param name="messages">Holder for the messages</param>
    ''' <param name="exMessage">Exception message</param>
    ''' <returns>A String message of the outcome of operation</returns>
    ''' <remarks>Assumes/Requires the following layers loaded:
    ''' 1. HydroJunction
    ''' 2. HydroEdge
    ''' 3. HydraulicElementPoint
    ''' 4. SinkPoint
    ''' 5. Catchment
    ''' 6. PreferentialNode
    ''' 7. PreferentialLink
    ''' </remarks>
    Public Shared Function AddPointStructureToPreferentialLink(ByVal apLayers As ApLayers, ByVal junctionTypeHash As Hashtable, ByVal debug As Integer, _
        ByRef trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, _
        ByRef messages As IGPMessages, ByRef exMessage As String) As String

        ' Created as the first step inside the Try. The Catch tests it for Nothing, so
        ' CleanupEditSession(True) is only called once it exists. Its SetupEditSession and
        ' CleanupEditSession calls bracket each of the two passes that write data.
        Dim pGPUtil As IGPUtilities2 = Nothing

        ' Catchment HydroIDs (Long keys) that got a new PreferentialNode during this run. It backs
        ' up the DRAINID row count, so a second edge ending in the same catchment does not insert
        ' another node for it.
        Dim hashExist As New Hashtable

        Dim pHydroJunctionCursor As IFeatureCursor = Nothing
        Dim pIntersectingEdgeCursor As IFeatureCursor = Nothing
        Dim pPfLink_NodeFtrCur As IFeatureCursor = Nothing
        Dim pPfLink_LineFtrCur As IFeatureCursor = Nothing
        Dim pHydraulicElementPtCursor As IFeatureCursor = Nothing
        Dim pPfLinkNodeCursor_Sink As IFeatureCursor = Nothing
        Dim pIntersectingCatchmentCursor As IFeatureCursor = Nothing
        Dim pIntersectingSinkPointFeatureClass As IFeatureCursor = Nothing
        Dim pPfLinkNodeCursor_Junction As IFeatureCursor = Nothing
        Dim pCursor As ICursor = Nothing
        Dim pPFLineCursor As IFeatureCursor = Nothing
        Dim pRelationalOperator As IRelationalOperator = Nothing

        Dim pJunctionFeature As IFeature = Nothing
        Dim pHydroJunctionFeature As IFeature = Nothing
        Dim pIntersectingEdgeFeature As IFeature = Nothing
        Dim pStructFeature As IFeature = Nothing
        Dim pSinkPointFeature As IFeature = Nothing
        Dim pStream As IFeature = Nothing
        Dim pPFLine_CurUpdateFeature As IFeature = Nothing
        Dim pCatchment As IFeature = Nothing

        Dim pPfLineFeatureBuf As IFeatureBuffer = Nothing
        Dim pPfNodeFeatureBuf As IFeatureBuffer = Nothing
        Dim pNodeFromPoint As IGeometry = Nothing
        Dim pQueryFilter As IQueryFilter = Nothing

        Dim pGeometry As IGeometry = Nothing
        Dim pTopoOp As ITopologicalOperator = Nothing
        Dim pISpatialFilter As ISpatialFilter = Nothing
        Dim pPolyline As ICurve = Nothing
        Dim pLine As ICurve = Nothing
        Dim varTemp1 As Object
        ' Passed to the GDBHelper spatial queries and read afterwards as the number of HydroEdges
        ' found near the current junction. The edge rules below compare it with the count of
        ' preferred edges among them.
        Dim lNOIntersectingEdge As Long = 0
        Dim lNumberIFType As Long
        Dim sIFType As String
        ' Catchment HydroIDs on each side of the current junction. The value -1 means no catchment
        ' on that side, and the CULV path starts from -999 until a UIC or DIC structure point
        ' supplies a value. They are written to FEATUREID1 and FEATUREID2 of the link and go into
        ' the duplicate where clause.
        Dim lUpstreamCatchment As Long
        Dim lDownstreamCatchment As Long
        Dim lSinkCatchment As Long
        Dim lNOIntersectingCatchment As Long = 0
        Dim lNumPFNodes As Integer
        Dim lNumPFLines As Long
        Dim lProgressCounter As Long
        ' Buffer distance, in the coordinate units of the data, used for every proximity test in
        ' this method: junction to edge, junction to catchment, catchment to boundary node, edge
        ' end to sink point and link end to node. Features closer than this count as touching.
        Dim dEdgeBufferRatio As Double = 0.005
        Dim pUnionPoly As IGeometry = Nothing
        Dim pPfLink_TopoGeomOperator As ITopologicalOperator = Nothing
        Dim pArea_BorderWaterbodyOne As IArea = Nothing
        Dim dAveElevation As Double

        Dim strOutputTypeStr As String

        ' Cache keyed by catchment OID. It holds that catchment's water level: the lowest numeric
        ' ELEV among Boundary Node junctions inside the buffered catchment, or Double.MaxValue
        ' when there is none. A catchment that borders several junctions is measured only once.
        Dim hashBN_WaterBorder As New Hashtable
        Dim hashBN_WaterArea As New Hashtable
        Dim dBorderWaterLevel As Double

        Try

            pGPUtil = New GPUtilities

            'Gather the layers
            Dim pFtCls_HydroJunction As IFeatureClass = Nothing
            Dim pFeatureLayer_HydroJunction As IFeatureLayer = Nothing
            ' Each layer is looked up by tag. UpdateFieldsIndex runs against its feature class
            ' before any of its ApField index values are used to read or write feature values.
            ' Every lookup except the structure layer is used without a Nothing check, so these
            ' layers must be present.
            Dim pApLayer_HydroJunction As ApLayer = apLayers.GetApLayerByTagName("HydroJunction")
            pFeatureLayer_HydroJunction = pApLayer_HydroJunction.pLayer
            pFtCls_HydroJunction = pFeatureLayer_HydroJunction.FeatureClass
            pApLayer_HydroJunction.Fields.UpdateFieldsIndex(pFtCls_HydroJunction)
            Dim pApField_Junc_HydroID As ApField = pApLayer_HydroJunction.Fields.GetApFieldByTagName("HYDROID")
            Dim pApField_Junc_IsPreferred As ApField = pApLayer_HydroJunction.Fields.GetApFieldByTagName("ISPREFERRED")
            Dim pApField_Junc_HYDRAULIC_TYPE_DESC As ApField = pApLayer_HydroJunction.Fields.GetApFieldByTagName("HYDRAULIC_TYPE_DESC")
            Dim pApField_Junc_FType As ApField = pApLayer_HydroJunction.Fields.GetApFieldByTagName("FTYPE")
            Dim pApField_Junc_Elevation As ApField = pApLayer_HydroJunction.Fields.GetApFieldByTagName("ELEV")

            Dim pFtCls_HydroEdge As IFeatureClass = Nothing
            Dim pFeatureLayer_HydroEdge As IFeatureLayer = Nothing
            Dim pApLayer_HydroEdge As ApLayer = apLayers.GetApLayerByTagName("HydroEdge")
            pFeatureLayer_HydroEdge = pApLayer_HydroEdge.pLayer
            pFtCls_HydroEdge = pFeatureLayer_HydroEdge.FeatureClass
            pApLayer_HydroEdge.Fields.UpdateFieldsIndex(pFtCls_HydroEdge)

            Dim pApField_HydroEdge_Ftype As ApField = pApLayer_HydroEdge.Fields.GetApFieldByTagName("FTYPE")
            Dim pApField_HydroEdge_IsPreferred As ApField = pApLayer_HydroEdge.Fields.GetApFieldByTagName("ISPREFERRED")
            Dim pApField_HydroEdge_FlowDir As ApField = pApLayer_HydroEdge.Fields.GetApFieldByTagName("FLOWDIR")

            Dim pHydraulicElementPtFldr As IFeatureClass = Nothing
            Dim pApField_Struct_PointType As ApField = Nothing
            Dim pApField_Struct_JunctionID As ApField = Nothing
            Dim pFeatureLayer_Structure As IFeatureLayer = Nothing
            ' Only this layer may be absent. When it is missing, CULV junctions take the same
            ' elevation-based catchment path as every other hydraulic type.
            Dim pApLayer_Structure As ApLayer = apLayers.GetApLayerByTagName("HYDRAULIC_ELEMENT_POINT")
            If Not pApLayer_Structure Is Nothing Then
                pFeatureLayer_Structure = pApLayer_Structure.pLayer
                pHydraulicElementPtFldr = pFeatureLayer_Structure.FeatureClass
                pApLayer_Structure.Fields.UpdateFieldsIndex(pHydraulicElementPtFldr)
                pApField_Struct_PointType = pApLayer_Structure.Fields.GetApFieldByTagName("POINT_TYPE_DESC")
                pApField_Struct_JunctionID = pApLayer_Structure.Fields.GetApFieldByTagName("JUNCTIONID")
            End If

            Dim pFtCls_Catchment As IFeatureClass = Nothing
            Dim pFeatureLayer_Catchment As IFeatureLayer = Nothing
            Dim pApLayer_Catchment As ApLayer = apLayers.GetApLayerByTagName("Catchment")
            pFeatureLayer_Catchment = pApLayer_Catchment.pLayer
            pFtCls_Catchment = pFeatureLayer_Catchment.FeatureClass
            pApLayer_Catchment.Fields.UpdateFieldsIndex(pFtCls_Catchment)
            Dim pApField_Catchment_HydroID As ApField = pApLayer_Catchment.Fields.GetApFieldByTagName("HYDROID")

            Dim pSinkPointLyr As IFeatureLayer = Nothing
            Dim pSinkPointFtCls As IFeatureClass = Nothing
            Dim pApLayer_SinkPoint As ApLayer = apLayers.GetApLayerByTagName("SinkPoint")
            pSinkPointLyr = pApLayer_SinkPoint.pLayer
            pSinkPointFtCls = pSinkPointLyr.FeatureClass
            pApLayer_SinkPoint.Fields.UpdateFieldsIndex(pSinkPointFtCls)
            Dim pApField_SinkPoint_HydroID As ApField = pApLayer_SinkPoint.Fields.GetApFieldByTagName("HYDROID")

            Dim pFtCls_PfLink_Node As IFeatureClass = Nothing
            Dim pFeatureLayer_PfLink_Node As IFeatureLayer = Nothing
            Dim pApLayer_PfLink_Node As ApLayer = apLayers.GetApLayerByTagName("PreferentialNode")
            pFeatureLayer_PfLink_Node = pApLayer_PfLink_Node.pLayer
            pFtCls_PfLink_Node = pFeatureLayer_PfLink_Node.FeatureClass
            pApLayer_PfLink_Node.Fields.UpdateFieldsIndex(pFtCls_PfLink_Node)
            Dim pApField_PfLink_Node_Sink_HydroID As ApField = pApLayer_PfLink_Node.Fields.GetApFieldByTagName("SINKID")
            Dim pApField_PfLink_Node_Drain_HydroID As ApField = pApLayer_PfLink_Node.Fields.GetApFieldByTagName("DRAINID")
            Dim pApField_PfLink_Node_HydroID As ApField = pApLayer_PfLink_Node.Fields.GetApFieldByTagName("HYDROID")

            Dim pFtCls_PFLine As IFeatureClass = Nothing
            Dim pFeatureLayer_PfLink_PFLine As IFeatureLayer = Nothing
            Dim pApLayer_PfLink_Line As ApLayer = apLayers.GetApLayerByTagName("PreferentialLink")
            pFeatureLayer_PfLink_PFLine = pApLayer_PfLink_Line.pLayer
            pFtCls_PFLine = pFeatureLayer_PfLink_PFLine.FeatureClass
            pApLayer_PfLink_Line.Fields.UpdateFieldsIndex(pFtCls_PFLine)
            Dim pApField_PfLink_PfLine_From_HydroID As ApField = pApLayer_PfLink_Line.Fields.GetApFieldByTagName("FNID")
            Dim pApField_PfLink_PfLine_To_HydroID As ApField = pApLayer_PfLink_Line.Fields.GetApFieldByTagName("TNID")
            Dim pApField_PfLink_PfLine_IsFlipped As ApField = pApLayer_PfLink_Line.Fields.GetApFieldByTagName("ISFLIPPED")
            Dim pApField_PfLink_PfLine_FeatureId1 As ApField = pApLayer_PfLink_Line.Fields.GetApFieldByTagName("FEATUREID1")
            Dim pApField_PfLink_PfLine_FeatureId2 As ApField = pApLayer_PfLink_Line.Fields.GetApFieldByTagName("FEATUREID2")

            ' Despite its name, this holds the HydroJunction selection that decides which
            ' junctions are processed.
            Dim pHydraulicElementPtSelSet As ISelectionSet

            'Select only HydroJunctions that are Preferred, with selected HYDRAULIC_TYPE_DESC
            Dim sHydraulicTypes As String = ""
            ' Builds a parenthesised SQL IN list from the hashtable keys, quoting each key and
            ' doubling any single quote inside it. For example, keys WEIR and CULV give
            ' ('WEIR','CULV') or ('CULV','WEIR'), because hashtable key order is not fixed. The
            ' values of the hashtable are not used.
            For Each objJununctionType As Object In junctionTypeHash.Keys
                'be strict about hydraulic type matching
                If sHydraulicTypes = "" Then
                    sHydraulicTypes = "('" & Replace(CType(objJununctionType, String), "'", "''") & "'"
                Else
                    sHydraulicTypes += ",'" & Replace(CType(objJununctionType, String), "'", "''") & "'"
                End If
            Next
            ' The closing parenthesis is added only when at least one key was written, so an empty
            ' hashtable leaves the string empty for the test below.
            If sHydraulicTypes <> "" Then
                sHydraulicTypes += ")"
            End If
            pHydraulicElementPtSelSet = CType(pFeatureLayer_HydroJunction, IFeatureSelection).SelectionSet 'get an empty selset
            pQueryFilter = New QueryFilter
            pQueryFilter.WhereClause = pApField_Junc_HYDRAULIC_TYPE_DESC.Name & " IN " + sHydraulicTypes + _
                                            " AND " & pApField_Junc_IsPreferred.Name & " = 1"
            ' With no types given, the clause becomes a contradiction (IS NULL AND IS NOT NULL).
            ' It matches no rows, so the loop below does nothing and no malformed "IN " clause is
            ' ever sent.
            If sHydraulicTypes = "" Then pQueryFilter.WhereClause = pApField_Junc_HYDRAULIC_TYPE_DESC.Name & " IS NULL AND " & pApField_Junc_HYDRAULIC_TYPE_DESC.Name & " IS NOT NULL"
            ' An existing selection on the junction layer limits the work to those features,
            ' refined by the type and ISPREFERRED = 1 filter. Without a selection, the whole
            ' feature class is filtered.
            If pHydraulicElementPtSelSet.Count = 0 Then
                'no selection
                pHydraulicElementPtSelSet = pFtCls_HydroJunction.Select(pQueryFilter, esriSelectionType.esriSelectionTypeIDSet, esriSelectionOption.esriSelectionOptionNormal, Nothing)
            Else
                'has current selection - make selection from current selection
                pHydraulicElementPtSelSet = pHydraulicElementPtSelSet.Select(pQueryFilter, esriSelectionType.esriSelectionTypeIDSet, esriSelectionOption.esriSelectionOptionNormal, Nothing)
            End If

            ' This count sets the message and the progressor range. The loop below steps the
            ' progressor once for each junction that has a non-null HydroID.
            Dim lNumberOfBName As Long = pHydraulicElementPtSelSet.Count
            If Not messages Is Nothing Then
                messages.AddMessage("Processing " & CStr(lNumberOfBName) & " " & pApLayer_HydroJunction.Name & " feature(s)...")
            End If

            ' The cast sits in its own Try. If trackcancel does not also support IStepProgressor,
            ' the error is swallowed and the method runs without a progress bar.
            Dim pStepProgressor As IStepProgressor = Nothing
            Try
                If Not trackcancel Is Nothing Then
                    pStepProgressor = CType(trackcancel, IStepProgressor)
                End If
            Catch ex As Exception
            End Try
            If Not pStepProgressor Is Nothing Then
                pStepProgressor.MinRange = 0
                pStepProgressor.MaxRange = CInt(lNumberOfBName * 2)
                pStepProgressor.StepValue = 1
                pStepProgressor.Message = "Adding point structure to preferential link..."
                pStepProgressor.Position = 0
                pStepProgressor.Show()
            End If

            ' All selected junctions are read into a hashtable keyed by OID, and the cursor is
            ' released before the insert cursors and edit sessions open. Junctions are then
            ' handled in hashtable key order, not in OID order.
            pHydraulicElementPtSelSet.Search(Nothing, False, pHydroJunctionCursor)
            pJunctionFeature = pHydroJunctionCursor.NextFeature
            Dim hashHydroJunctionFeature As New Hashtable
            While Not pJunctionFeature Is Nothing
                hashHydroJunctionFeature.Add(CLng(pJunctionFeature.OID), pJunctionFeature)
                pJunctionFeature = pHydroJunctionCursor.NextFeature()
            End While
            If Not pHydroJunctionCursor Is Nothing Then
                Marshal.ReleaseComObject(pHydroJunctionCursor)
                pHydroJunctionCursor = Nothing
            End If

            ' Both insert cursors stay open for the whole first pass. They are flushed every 500
            ' handled junctions and at the end, then released before the geoprocessing step.
            pPfLink_NodeFtrCur = pFtCls_PfLink_Node.Insert(False)
            pPfLink_LineFtrCur = pFtCls_PFLine.Insert(False)
            Dim pTbl_PfLink_Node As ITable = pFtCls_PfLink_Node
            Dim pTbl_PfLink_Line As ITable = pFtCls_PFLine
            ' HydroEdge is put in the session as well because its FLOWDIR values are updated
            ' below. CleanupEditSession is called with True on cancel and in the Catch, and with
            ' False after each pass that completes.
            pGPUtil.SetupEditSession(pFtCls_PFLine)
            pGPUtil.SetupEditSession(pFtCls_HydroEdge)

            ' Counter key mapped to the catchment-pair where clause of each link inserted in this
            ' run. The second pass replays these clauses to find the links again after the HydroID
            ' tool has run.
            Dim hashBN_PreferentialLink As New Hashtable

            ' Catchment HydroID mapped to the catchment OID; the first OID seen for a HydroID is
            ' kept. The second pass uses it to fetch the catchment polygon by OID and search for
            ' nodes inside it.
            Dim hashSinkDrainInfo As New Hashtable
            Dim lLinkCnt As Long = 0
            For Each lngObjectID As Long In hashHydroJunctionFeature.Keys

                ' Cancellation is checked once per junction. Both exMessage and the return value
                ' get the cancel text, and rows already written in this pass are left to
                ' CleanupEditSession(True).
                If Not trackcancel Is Nothing Then
                    If Not trackcancel.Continue Then
                        exMessage = "Operation cancelled by the user!"
                        pGPUtil.CleanupEditSession(True)
                        Return exMessage
                    End If
                End If

                pHydroJunctionFeature = CType(hashHydroJunctionFeature.Item(lngObjectID), IFeature)
                Dim lNOIntersectingEdgePreferred As Long = 0

                ' Junctions with a null HydroID are skipped entirely and do not step the
                ' progressor. The HydroID (lIndex) is the value matched against JUNCTIONID on
                ' structure points in the CULV branch.
                If Not IsDBNull(pHydroJunctionFeature.Value(pApField_Junc_HydroID.index)) Then
                    Dim lIndex As Integer = pHydroJunctionFeature.Value(pApField_Junc_HydroID.index)

                    ' The type cannot be null here because the where clause required it to be in
                    ' the IN list. Only the exact upper-cased value CULV gets the structure-point
                    ' treatment.
                    sIFType = Trim(UCase(pHydroJunctionFeature.Value(pApField_Junc_HYDRAULIC_TYPE_DESC.index)))
                    Dim bCreatePFLine As Boolean = False
                    ' This first edge query only counts edges with IsPreferred = 1. A second query
                    ' further down reopens the same edges through an update cursor, so the ones it
                    ' keeps can be changed.
                    pTopoOp = CType(pHydroJunctionFeature.ShapeCopy, ITopologicalOperator)
                    pGeometry = pTopoOp.Buffer(dEdgeBufferRatio)
                    pIntersectingEdgeCursor = GDBHelper.SpatialQuery(pFtCls_HydroEdge, pGeometry, esriSpatialRelEnum.esriSpatialRelIntersects, lNOIntersectingEdge, exMessage)

                    If Not pTopoOp Is Nothing Then
                        Marshal.ReleaseComObject(pTopoOp)
                        pTopoOp = Nothing
                    End If
                    If lNOIntersectingEdge > 0 Then
                        'By default if only one flag for IsPreferred, that is the way it will pick up
                        'Search for two HydroEdge; make sure IsPreferred=1
                        pIntersectingEdgeFeature = pIntersectingEdgeCursor.NextFeature
                        While Not pIntersectingEdgeFeature Is Nothing
                            ' Null or non-numeric IsPreferred values do not count as preferred;
                            ' only a numeric value equal to 1 does.
                            varTemp1 = pIntersectingEdgeFeature.Value(pApField_HydroEdge_IsPreferred.index)
                            'Just take the edge whose Preferred=1
                            If IsNumeric(varTemp1) Then
                                If varTemp1 = 1 Then
                                    lNOIntersectingEdgePreferred += 1
                                End If
                            End If
                            pIntersectingEdgeFeature = pIntersectingEdgeCursor.NextFeature()
                        End While
                        ' Link rules by preferred count P and total edge count N. P = 0, P > 2, or
                        ' P = 1 with N > 2 only log a warning. P = 1 with N of 1 or 2 creates a
                        ' link and sets bMustNotFlip, so every nearby edge is taken later. P = 2
                        ' creates a link from the preferred edges only.
                        Dim bMustNotFlip As Boolean = False
                        bCreatePFLine = False
                        If lNOIntersectingEdgePreferred = 0 Then
                            If Not messages Is Nothing Then
                                messages.AddWarning("There is no HydroEdge having IsPreferred=1 associated to HydroJunction with OID= " & _
                                                    CStr(pHydroJunctionFeature.OID) & ".")
                            End If
                        ElseIf lNOIntersectingEdgePreferred > 2 Then
                            If Not messages Is Nothing Then
                                messages.AddWarning("There are more than 2 HydroEdge features having IsPreferred=1 associated to HydroJunction with OID= " & _
                                                    CStr(pHydroJunctionFeature.OID) & ".")
                            End If
                        ElseIf lNOIntersectingEdgePreferred = 1 And lNOIntersectingEdge > 2 Then
                            If Not messages Is Nothing Then
                                messages.AddWarning("There is one HydroEdge feature having IsPreferred=1 and more than one having IsPreferred<>1 associated to HydroJunction with OID= " & _
                                                    CStr(pHydroJunctionFeature.OID) & ".")
                            End If
                        ElseIf lNOIntersectingEdgePreferred = 1 And lNOIntersectingEdge = 2 Then
                            'Make the Preferred edge upstream
                            bMustNotFlip = True
                            bCreatePFLine = True
                        ElseIf lNOIntersectingEdgePreferred = 1 And lNOIntersectingEdge = 1 Then
                            'Make the Preferred edge upstream
                            bMustNotFlip = True
                            bCreatePFLine = True
                        ElseIf lNOIntersectingEdgePreferred = 2 Then
                            'Maybe one Not Preferred?
                            bMustNotFlip = False
                            bCreatePFLine = True
                        End If

                        If Not pIntersectingEdgeCursor Is Nothing Then
                            Marshal.ReleaseComObject(pIntersectingEdgeCursor)
                            pIntersectingEdgeCursor = Nothing
                        End If

                        ' For CULV junctions with a structure layer, the catchments come from
                        ' structure points whose JUNCTIONID equals the junction HydroID. All other
                        ' junctions rank the catchments under the junction by boundary water
                        ' level.
                        If bCreatePFLine = True Then
                            'Get detention area OID
                            If Not pApLayer_Structure Is Nothing And sIFType = "CULV" Then
                                'Find those associated junction points and get what's associated who
                                'Get the UIC and DIC junctionpts of the detention
                                Dim pJunctionPoint_QueryFilter As IQueryFilter = New QueryFilter
                                pJunctionPoint_QueryFilter.WhereClause = pApField_Struct_JunctionID.Name & "=" & CStr(lIndex)
                                pHydraulicElementPtCursor = pHydraulicElementPtFldr.Search(pJunctionPoint_QueryFilter, False)
                                pStructFeature = pHydraulicElementPtCursor.NextFeature
                                ' These stay -999 when no UIC or DIC point is found, and -999 then
                                ' goes into the link attributes and the duplicate query.
                                lUpstreamCatchment = -999
                                lDownstreamCatchment = -999
                                While Not pStructFeature Is Nothing
                                    Dim strDanglePointType As String = ""
                                    If sIFType = "CULV" Then
                                        If Not IsDBNull(pStructFeature.Value(pApField_Struct_PointType.index)) Then
                                            strDanglePointType = Trim(UCase(pStructFeature.Value(pApField_Struct_PointType.index)))
                                        End If
                                    End If

                                    If strDanglePointType <> "" Then
                                        If Not pIntersectingCatchmentCursor Is Nothing Then
                                            Marshal.ReleaseComObject(pIntersectingCatchmentCursor)
                                            pIntersectingCatchmentCursor = Nothing
                                        End If
                                        pIntersectingCatchmentCursor = GDBHelper.SpatialQuery(pFtCls_Catchment, pStructFeature.ShapeCopy, esriSpatialRelEnum.esriSpatialRelIntersects, lNOIntersectingCatchment, exMessage)
                                        ' When a structure point falls in several catchments, only
                                        ' the first catchment the cursor returns is used.
                                        If lNOIntersectingCatchment > 1 Then
                                            If Not messages Is Nothing Then
                                                messages.AddMessage("More than one intersecting catchment found. First one us used.")
                                            End If
                                        End If
                                        ' Reset for each structure point, so a point outside every
                                        ' catchment, or in one with a null HydroID, gives -1. If
                                        ' several points share a type, the last one read wins.
                                        lSinkCatchment = -1
                                        pCatchment = pIntersectingCatchmentCursor.NextFeature
                                        If Not pCatchment Is Nothing Then
                                            If Not IsDBNull(pCatchment.Value(pApField_Catchment_HydroID.index)) Then
                                                lSinkCatchment = pCatchment.Value(pApField_Catchment_HydroID.index)
                                            End If
                                        End If
                                        ' For example, a UIC point in catchment 7 and a DIC point
                                        ' in catchment 9 give upstream 7 and downstream 9.
                                        If strDanglePointType = "UIC" Then
                                            lUpstreamCatchment = lSinkCatchment
                                        ElseIf strDanglePointType = "DIC" Then
                                            lDownstreamCatchment = lSinkCatchment
                                        End If
                                    End If
                                    pStructFeature = pHydraulicElementPtCursor.NextFeature
                                End While
                                If Not pHydraulicElementPtCursor Is Nothing Then
                                    Marshal.ReleaseComObject(pHydraulicElementPtCursor)
                                    pHydraulicElementPtCursor = Nothing
                                End If
                            Else
                                'Determine the upstream and downstream catchments
                                pNodeFromPoint = CType(pHydroJunctionFeature.ShapeCopy, ITopologicalOperator).Buffer(dEdgeBufferRatio)
                                ' Any catchment cursor from an earlier junction or step is
                                ' released before it is replaced. The same pattern is used each
                                ' time this variable is reassigned.
                                If Not pIntersectingCatchmentCursor Is Nothing Then
                                    Marshal.ReleaseComObject(pIntersectingCatchmentCursor)
                                    pIntersectingCatchmentCursor = Nothing
                                End If
                                ' Catchments touching the buffered junction are the candidates.
                                ' More than two only raises a warning, and all of them still take
                                ' part in the ranking below.
                                pIntersectingCatchmentCursor = GDBHelper.SpatialQuery(pFtCls_Catchment, pNodeFromPoint, esriSpatialRelEnum.esriSpatialRelIntersects, lNOIntersectingCatchment, exMessage)
                                pCatchment = pIntersectingCatchmentCursor.NextFeature
                                If lNOIntersectingCatchment > 2 Then
                                    If Not messages Is Nothing Then
                                        messages.AddWarning("More than 2 catchments (" & lNOIntersectingCatchment & ") found under HydroJunction with OID= " & _
                                                            CStr(pHydroJunctionFeature.OID) & ".")
                                    End If
                                End If

                                ' Both sides start at -1. The while loop ranks every candidate
                                ' catchment by its cached or computed water level.
                                Dim lCatchmentCount As Long = 0
                                lUpstreamCatchment = -1
                                lDownstreamCatchment = -1
                                While Not pCatchment Is Nothing
                                    ' A catchment seen at an earlier junction reuses its cached
                                    ' level instead of searching for boundary nodes again.
                                    If hashBN_WaterBorder(pCatchment.OID) Is Nothing Then
                                        pTopoOp = CType(pCatchment.ShapeCopy, ITopologicalOperator)
                                        pGeometry = pTopoOp.Buffer(dEdgeBufferRatio)
                                        Dim hashTemp As New Hashtable
                                        ' Despite its name, this cursor runs over HydroJunction
                                        ' features inside the buffered catchment. Only those whose
                                        ' FTYPE equals "Boundary Node" (case-insensitive) and
                                        ' whose ELEV is numeric affect the level.
                                        pIntersectingSinkPointFeatureClass = GDBHelper.SpatialQuery(pFtCls_HydroJunction, pGeometry, esriSpatialRelEnum.esriSpatialRelIntersects, lNumberIFType, exMessage)
                                        If Not pTopoOp Is Nothing Then
                                            Marshal.ReleaseComObject(pTopoOp)
                                            pTopoOp = Nothing
                                        End If
                                        ' Double.MaxValue is the level of a catchment with no
                                        ' usable boundary node. Such a catchment therefore ranks
                                        ' above any measured one and cannot displace it as
                                        ' downstream. If the query returns no cursor at all, this
                                        ' value is used and nothing is cached.
                                        dAveElevation = Double.MaxValue
                                        If Not pIntersectingSinkPointFeatureClass Is Nothing Then
                                            If lNumberIFType > 0 Then
                                                'get the waterLevel
                                                pJunctionFeature = pIntersectingSinkPointFeatureClass.NextFeature
                                                While Not pJunctionFeature Is Nothing
                                                    Dim varForType As Object = pJunctionFeature.Value(pApField_Junc_FType.index)
                                                    If Not IsDBNull(varForType) Then
                                                        If String.Compare(CStr(varForType), "Boundary Node", True) = 0 Then
                                                            Dim varTemp As Object = pJunctionFeature.Value(pApField_Junc_Elevation.index)
                                                            If IsNumeric(varTemp) Then
                                                                If CDbl(varTemp) <= dAveElevation Then
                                                                    dAveElevation = varTemp
                                                                End If
                                                            End If
                                                        End If
                                                    End If

                                                    pJunctionFeature = pIntersectingSinkPointFeatureClass.NextFeature
                                                End While
                                                If Not pIntersectingSinkPointFeatureClass Is Nothing Then
                                                    Marshal.ReleaseComObject(pIntersectingSinkPointFeatureClass)
                                                    pIntersectingSinkPointFeatureClass = Nothing
                                                End If
                                                hashBN_WaterBorder.Add(pCatchment.OID, dAveElevation)
                                            Else
                                                'retrieve elevation
                                                dAveElevation = CDbl(ApConfigBasic.HashtableGetValue(hashBN_WaterBorder, pCatchment.OID, Nothing, True))
                                            End If
                                        End If
                                    Else
                                        'retrieve elevation
                                        dAveElevation = CDbl(ApConfigBasic.HashtableGetValue(hashBN_WaterBorder, pCatchment.OID, Nothing, True))
                                    End If

                                    ' The first catchment becomes both sides and sets the
                                    ' reference level and area. A later catchment with a lower
                                    ' level becomes downstream and lowers the reference. A higher
                                    ' one becomes upstream. For example, A at 12 and then B at 10
                                    ' give upstream A and downstream B.
                                    If lCatchmentCount = 0 Then
                                        'put the first into link
                                        lDownstreamCatchment = CLng(pCatchment.Value(pApField_Catchment_HydroID.index))
                                        lUpstreamCatchment = CLng(pCatchment.Value(pApField_Catchment_HydroID.index))
                                        dBorderWaterLevel = dAveElevation
                                        pArea_BorderWaterbodyOne = CType(pCatchment.ShapeCopy, IArea)
                                    Else
                                        ' The reference level is lowered only in this branch. The
                                        ' higher-level branch replaces upstream but leaves the
                                        ' level alone, so each later catchment is compared with
                                        ' the lowest level seen so far.
                                        If dAveElevation < dBorderWaterLevel Then
                                            dBorderWaterLevel = dAveElevation
                                            lDownstreamCatchment = CLng(pCatchment.Value(pApField_Catchment_HydroID.index))
                                        ElseIf dAveElevation > dBorderWaterLevel Then
                                            lUpstreamCatchment = CLng(pCatchment.Value(pApField_Catchment_HydroID.index))
                                        Else
                                            'get the polygon with large area as the base
                                            Dim pArea As IArea = CType(pCatchment.ShapeCopy, IArea)
                                            ' On equal levels, area decides against the first
                                            ' catchment only. For example, with first A of area
                                            ' 500 and B of 300 at the same level, B becomes
                                            ' upstream and A stays downstream. If B were larger, B
                                            ' would become downstream.
                                            If pArea_BorderWaterbodyOne.Area > pArea.Area Then
                                                lUpstreamCatchment = CLng(pCatchment.Value(pApField_Catchment_HydroID.index))
                                            Else
                                                lDownstreamCatchment = CLng(pCatchment.Value(pApField_Catchment_HydroID.index))
                                            End If
                                        End If
                                    End If
                                    lCatchmentCount += 1

                                    pCatchment = pIntersectingCatchmentCursor.NextFeature
                                End While
                                ' With a single catchment, upstream goes back to -1, so the link
                                ' records only a downstream catchment. The second pass then finds
                                ' the from-node at the link's start point instead.
                                If lCatchmentCount = 1 Then
                                    lUpstreamCatchment = -1
                                End If
                            End If

                            'Create a buffer to find the intersecting edge(s) for node creation
                            pTopoOp = CType(pHydroJunctionFeature.ShapeCopy, ITopologicalOperator)
                            pGeometry = pTopoOp.Buffer(dEdgeBufferRatio)
                            ' The edges are reopened through an update cursor so their FLOWDIR can
                            ' be written. The same buffered-junction test as the first query gives
                            ' the same candidate edges.
                            pIntersectingEdgeCursor = GDBHelper.SpatialQueryforUpdate(pFtCls_HydroEdge, pGeometry, esriSpatialRelEnum.esriSpatialRelIntersects, lNOIntersectingEdge, exMessage)

                            If Not pTopoOp Is Nothing Then
                                Marshal.ReleaseComObject(pTopoOp)
                                pTopoOp = Nothing
                            End If

                            Dim lEdgeCount As Long = 0
                            pIntersectingEdgeFeature = pIntersectingEdgeCursor.NextFeature
                            While Not pIntersectingEdgeFeature Is Nothing
                                ' -1 stands in for a null IsPreferred value. When bMustNotFlip is
                                ' set, the field is not read at all and every edge is accepted.
                                varTemp1 = -1
                                If Not bMustNotFlip Then
                                    If Not IsDBNull(pIntersectingEdgeFeature.Value(pApField_HydroEdge_IsPreferred.index)) Then
                                        varTemp1 = pIntersectingEdgeFeature.Value(pApField_HydroEdge_IsPreferred.index)
                                    End If
                                End If

                                If bMustNotFlip Or (Not bMustNotFlip And varTemp1 = 1) Then
                                    pPolyline = CType(pIntersectingEdgeFeature.ShapeCopy, ICurve)
                                    ' Despite the variable name, this is the edge's end point
                                    ' (ToPoint). The catchment containing it decides the node to
                                    ' create and the FLOWDIR value to write.
                                    Dim pFromPoint As IPoint = pPolyline.ToPoint

                                    'Find the node sitting at the location
                                    If Not pIntersectingCatchmentCursor Is Nothing Then
                                        Marshal.ReleaseComObject(pIntersectingCatchmentCursor)
                                        pIntersectingCatchmentCursor = Nothing
                                    End If
                                    pIntersectingCatchmentCursor = GDBHelper.SpatialQuery(pFtCls_Catchment, pFromPoint, esriSpatialRelEnum.esriSpatialRelIntersects, lNOIntersectingCatchment, exMessage)
                                    pCatchment = pIntersectingCatchmentCursor.NextFeature
                                    ' The catchment found is matched against DRAINID to see
                                    ' whether a PreferentialNode already exists for it. A new node
                                    ' is created only when none exists in the table and none was
                                    ' added earlier in this run.
                                    If Not pCatchment Is Nothing AndAlso Not IsDBNull(pCatchment.Value(pApField_Catchment_HydroID.index)) Then
                                        lSinkCatchment = CLng(pCatchment.Value(pApField_Catchment_HydroID.index))
                                        pQueryFilter = New QueryFilter
                                        pQueryFilter.WhereClause = pApField_PfLink_Node_Drain_HydroID.Name & " = " & CStr(lSinkCatchment)

                                        ' A RowCount failure is swallowed, as the comment says for
                                        ' shapefiles. In that case hashExist is the only guard
                                        ' against a duplicate node.
                                        Try
                                            lNumPFNodes = pTbl_PfLink_Node.RowCount(pQueryFilter)
                                        Catch ex As Exception
                                            'otherwise this shape file will throw exception
                                        End Try

                                        If lNumPFNodes = 0 AndAlso Not hashExist.ContainsKey(lSinkCatchment) Then
                                            pNodeFromPoint = CType(pFromPoint, ITopologicalOperator).Buffer(dEdgeBufferRatio)
                                            pISpatialFilter = New SpatialFilter
                                            pISpatialFilter.Geometry = pNodeFromPoint
                                            pISpatialFilter.GeometryField = pSinkPointFtCls.ShapeFieldName
                                            pISpatialFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                                            pPfLinkNodeCursor_Sink = pSinkPointFtCls.Search(pISpatialFilter, False)
                                            ' The first sink point within the buffer of the edge
                                            ' end is used. The node takes its shape, SINKID from
                                            ' the sink HydroID and DRAINID from the catchment
                                            ' HydroID. If there is no sink point, no node is made
                                            ' and the catchment is not marked, so a later edge can
                                            ' try again.
                                            pSinkPointFeature = pPfLinkNodeCursor_Sink.NextFeature
                                            If Not pPfLinkNodeCursor_Sink Is Nothing Then
                                                Marshal.ReleaseComObject(pPfLinkNodeCursor_Sink)
                                                pPfLinkNodeCursor_Sink = Nothing
                                            End If
                                            'Create a feature buffer
                                            If Not pSinkPointFeature Is Nothing Then
                                                pPfNodeFeatureBuf = pFtCls_PfLink_Node.CreateFeatureBuffer
                                                pPfNodeFeatureBuf.Shape = pSinkPointFeature.ShapeCopy
                                                pPfNodeFeatureBuf.Value(pApField_PfLink_Node_Sink_HydroID.index) = pSinkPointFeature.Value(pApField_SinkPoint_HydroID.index)
                                                pPfNodeFeatureBuf.Value(pApField_PfLink_Node_Drain_HydroID.index) = lSinkCatchment
                                                pPfLink_NodeFtrCur.InsertFeature(pPfNodeFeatureBuf)
                                                hashExist(lSinkCatchment) = True
                                            End If
                                        End If
                                    End If

                                    ' The first OID recorded for each catchment HydroID is the one
                                    ' the second pass uses to find nodes for that catchment.
                                    If Not pCatchment Is Nothing AndAlso Not hashSinkDrainInfo.ContainsKey(lSinkCatchment) Then
                                        hashSinkDrainInfo.Add(lSinkCatchment, pCatchment.OID)
                                    End If

                                    ' The upstream test comes first, so if both sides hold the
                                    ' same HydroID, the edge gets FLOWDIR 2. Reversing pPolyline
                                    ' changes only the shape copy that becomes part of the link;
                                    ' the edge itself gets only its FLOWDIR attribute written.
                                    If Not pCatchment Is Nothing AndAlso lSinkCatchment = lUpstreamCatchment Then
                                        pPolyline.ReverseOrientation()
                                        pIntersectingEdgeFeature.Value(pApField_HydroEdge_FlowDir.index) = 2
                                        pIntersectingEdgeCursor.UpdateFeature(pIntersectingEdgeFeature)
                                    ElseIf Not pCatchment Is Nothing AndAlso lSinkCatchment = lDownstreamCatchment Then
                                        pIntersectingEdgeFeature.Value(pApField_HydroEdge_FlowDir.index) = 1
                                        pIntersectingEdgeCursor.UpdateFeature(pIntersectingEdgeFeature)
                                    End If

                                    ' The link shape is the first accepted edge on its own, or the
                                    ' union of the first two. Each union result replaces the
                                    ' operator used for the next one.
                                    If lEdgeCount = 0 Then
                                        pPfLink_TopoGeomOperator = CType(pPolyline, ITopologicalOperator)
                                        pUnionPoly = pPolyline
                                    Else
                                        pUnionPoly = pPfLink_TopoGeomOperator.Union(pPolyline)
                                        pPfLink_TopoGeomOperator = CType(pUnionPoly, ITopologicalOperator)
                                    End If

                                    lEdgeCount += 1
                                End If
                                ' At most two edges are taken. Once two are accepted, the
                                ' remaining edges from the cursor are not read or updated.
                                If lEdgeCount = 2 Then
                                    Exit While
                                End If
                                pIntersectingEdgeFeature = pIntersectingEdgeCursor.NextFeature
                            End While

                            ' Flush writes the FLOWDIR updates before the cursor is released.
                            If Not pIntersectingEdgeCursor Is Nothing Then
                                pIntersectingEdgeCursor.Flush()
                                Marshal.ReleaseComObject(pIntersectingEdgeCursor)
                                pIntersectingEdgeCursor = Nothing
                            End If

                            'must have two edges
                            If lEdgeCount = 1 Then
                                ' A link built from a single edge gets a node at the junction
                                ' itself, with SINKID and DRAINID set to -1. This is skipped when
                                ' a PreferentialNode already lies within the buffer of the
                                ' junction.
                                pNodeFromPoint = CType(pHydroJunctionFeature.ShapeCopy, ITopologicalOperator).Buffer(dEdgeBufferRatio)
                                pISpatialFilter = New SpatialFilter
                                pISpatialFilter.Geometry = pNodeFromPoint
                                pISpatialFilter.GeometryField = pFtCls_PfLink_Node.ShapeFieldName
                                pISpatialFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                                pPfLinkNodeCursor_Junction = pFtCls_PfLink_Node.Search(pISpatialFilter, False)
                                If pPfLinkNodeCursor_Junction.NextFeature Is Nothing Then
                                    'Create a feature buffer
                                    pPfNodeFeatureBuf = pFtCls_PfLink_Node.CreateFeatureBuffer
                                    pPfNodeFeatureBuf.Shape = pHydroJunctionFeature.ShapeCopy
                                    pPfNodeFeatureBuf.Value(pApField_PfLink_Node_Sink_HydroID.index) = -1
                                    pPfNodeFeatureBuf.Value(pApField_PfLink_Node_Drain_HydroID.index) = -1
                                    pPfLink_NodeFtrCur.InsertFeature(pPfNodeFeatureBuf)
                                End If

                                If Not pPfLinkNodeCursor_Junction Is Nothing Then
                                    Marshal.ReleaseComObject(pPfLinkNodeCursor_Junction)
                                    pPfLinkNodeCursor_Junction = Nothing
                                End If
                            End If

                            'Insert to preferential link table
                            '1. Duplication link checking
                            Dim strWhereClause As String = "(" & pApField_PfLink_PfLine_FeatureId1.Name & " = " & CStr(lUpstreamCatchment) & _
                                " AND " & pApField_PfLink_PfLine_FeatureId2.Name & " = " & CStr(lDownstreamCatchment) & ")"

                            ' The clause matches the catchment pair in either order. For example,
                            ' upstream 7 and downstream 9 give (FEATUREID1 = 7 AND FEATUREID2 = 9)
                            ' OR (FEATUREID1 = 9 AND FEATUREID2 = 7). The same text is stored to
                            ' find the link again in the second pass.
                            strWhereClause = strWhereClause & " OR (" & pApField_PfLink_PfLine_FeatureId1.Name & " = " & CStr(lDownstreamCatchment) & _
                                " AND " & pApField_PfLink_PfLine_FeatureId2.Name & " = " & CStr(lUpstreamCatchment) & ")"

                            pQueryFilter = New QueryFilter
                            pQueryFilter.WhereClause = strWhereClause

                            ' A RowCount failure is ignored here too, and the geometry comparison
                            ' below only runs when the count is positive.
                            Try
                                lNumPFLines = pTbl_PfLink_Line.RowCount(pQueryFilter)
                            Catch ex As Exception
                            End Try

                            'Create the line
                            pLine = CType(pUnionPoly, ICurve)
                            ' An existing link with the same catchment pair counts as the same
                            ' link only if its geometry matches. Links that share a pair but
                            ' differ in shape are both kept.
                            Dim bIsForm As Boolean = False
                            If lNumPFLines > 0 Then
                                pPFLineCursor = pFtCls_PFLine.Search(pQueryFilter, False)
                                pStream = pPFLineCursor.NextFeature
                                While Not pStream Is Nothing
                                    Dim pCurve As ICurve = CType(pStream.ShapeCopy, ICurve)
                                    ' Lengths are compared after rounding to 6 decimals as a quick
                                    ' filter before the spatial equality test. For example,
                                    ' 12.3456789 and 12.3456791 both round to 12.345679 and go on
                                    ' to Equals.
                                    If Math.Round(pCurve.Length, 6) = Math.Round(pLine.Length, 6) Then
                                        pRelationalOperator = CType(pLine, IRelationalOperator)
                                        If pRelationalOperator.Equals(pCurve) Then
                                            bIsForm = True
                                            Exit While
                                        End If
                                    End If
                                    pStream = pPFLineCursor.NextFeature
                                End While

                                If Not pRelationalOperator Is Nothing Then
                                    Marshal.ReleaseComObject(pRelationalOperator)
                                    pRelationalOperator = Nothing
                                End If
                                If Not pPFLineCursor Is Nothing Then
                                    Marshal.ReleaseComObject(pPFLineCursor)
                                    pPFLineCursor = Nothing
                                End If
                            End If

                            ' New links get ISFLIPPED 0 and the catchment pair. FNID and TNID are
                            ' left empty because the nodes have no HydroIDs until the
                            ' geoprocessing tool runs.
                            If Not bIsForm Then
                                'Create a feature buffer
                                pPfLineFeatureBuf = pFtCls_PFLine.CreateFeatureBuffer
                                pPfLineFeatureBuf.Shape = pUnionPoly
                                pPfLineFeatureBuf.Value(pApField_PfLink_PfLine_IsFlipped.index) = 0
                                pPfLineFeatureBuf.Value(pApField_PfLink_PfLine_FeatureId1.index) = lUpstreamCatchment
                                pPfLineFeatureBuf.Value(pApField_PfLink_PfLine_FeatureId2.index) = lDownstreamCatchment
                                pPfLink_LineFtrCur.InsertFeature(pPfLineFeatureBuf)

                                ' Only inserted links are recorded. lLinkCnt is both the key and
                                ' the count reported at the end.
                                hashBN_PreferentialLink.Add(lLinkCnt, strWhereClause)
                                lLinkCnt += 1
                            End If

                            'Release the objects
                            If Not pUnionPoly Is Nothing Then
                                ' The union geometry and its operator are released after each
                                ' junction, after the insert above has used the geometry.
                                Marshal.ReleaseComObject(pUnionPoly)
                                pUnionPoly = Nothing
                            End If

                            If Not pPfLink_TopoGeomOperator Is Nothing Then
                                Marshal.ReleaseComObject(pPfLink_TopoGeomOperator)
                                pPfLink_TopoGeomOperator = Nothing
                            End If

                            ' Only junctions that reached link creation are counted toward the
                            ' flush interval.
                            lProgressCounter = lProgressCounter + 1

                            ' Both insert cursors are flushed every 500 handled junctions. They
                            ' are opened unbuffered (Insert(False)), so each row is written as it
                            ' is inserted and the RowCount and Search checks above already see it.
                            If lProgressCounter = 500 Then
                                pPfLink_LineFtrCur.Flush()
                                pPfLink_NodeFtrCur.Flush()
                                lProgressCounter = 0
                            End If

                        End If
                    End If
                    ' The progressor steps once per junction with a HydroID, whether or not a link
                    ' was created.
                    If Not pStepProgressor Is Nothing Then
                        pStepProgressor.Step()
                    End If
                End If
            Next

            ' The rows are flushed and the edit session closed before the geoprocessing tool below
            ' opens the node and link feature classes by path.
            If Not pPfLink_LineFtrCur Is Nothing Then
                pPfLink_LineFtrCur.Flush()
            End If

            If Not pPfLink_NodeFtrCur Is Nothing Then
                pPfLink_NodeFtrCur.Flush()
            End If

            If Not pIntersectingEdgeCursor Is Nothing Then
                pIntersectingEdgeCursor.Flush()
            End If

            pGPUtil.CleanupEditSession(False)

            If Not pIntersectingEdgeCursor Is Nothing Then
                Marshal.ReleaseComObject(pIntersectingEdgeCursor)
                pIntersectingEdgeCursor = Nothing
            End If
            If Not pPfLink_LineFtrCur Is Nothing Then
                Marshal.ReleaseComObject(pPfLink_LineFtrCur)
                pPfLink_LineFtrCur = Nothing
            End If
            If Not pPfLink_NodeFtrCur Is Nothing Then
                Marshal.ReleaseComObject(pPfLink_NodeFtrCur)
                pPfLink_NodeFtrCur = Nothing
            End If

            If Not pStepProgressor Is Nothing Then
                pStepProgressor.Hide()
            End If

            ' AssignHydroID_archydro runs first on the node feature class and then on the link
            ' feature class, each by full data path with "OVERWRITE_NO". The node HYDROID values
            ' it writes are what the second pass copies into FNID and TNID.
            Dim pGP As IGeoProcessor = New GeoProcessorClass
            Dim pArgArray As IVariantArray = New VarArrayClass
            pArgArray.Add(pApLayer_PfLink_Node.FullDataPathFC)
            pArgArray.Add("OVERWRITE_NO")
            pGP.Execute("AssignHydroID_archydro", pArgArray, trackcancel)

            pArgArray = New VarArrayClass
            pArgArray.Add(pApLayer_PfLink_Line.FullDataPathFC)
            pArgArray.Add("OVERWRITE_NO")
            pGP.Execute("AssignHydroID_archydro", pArgArray, trackcancel)

            ' The second session covers only PreferentialLink, because only FNID and TNID are
            ' written from here on.
            pGPUtil.SetupEditSession(pFtCls_PFLine)

            'Update the preferential link's from-node and to-node IDs
            lProgressCounter = 0
            ' Each stored where clause reopens every link with that catchment pair. Older links
            ' sharing the pair get their FNID and TNID written as well.
            For Each lngUpdateCursor As Long In hashBN_PreferentialLink.Keys

                pQueryFilter = New QueryFilter()
                pQueryFilter.WhereClause = CStr(hashBN_PreferentialLink.Item(lngUpdateCursor))

                If Not pPfLink_LineFtrCur Is Nothing Then
                    Marshal.ReleaseComObject(pPfLink_LineFtrCur)
                    pPfLink_LineFtrCur = Nothing
                End If
                ' The variable that held the insert cursor is reused for an update cursor on each
                ' stored clause. pPfLink_NodeFtrCur likewise becomes a search cursor in this loop.
                pPfLink_LineFtrCur = pFtCls_PFLine.Update(pQueryFilter, False)

                pPFLine_CurUpdateFeature = pPfLink_LineFtrCur.NextFeature

                While Not pPFLine_CurUpdateFeature Is Nothing

                    pLine = CType(pPFLine_CurUpdateFeature.ShapeCopy, ICurve)
                    pCatchment = Nothing

                    ' FEATUREID1 and FEATUREID2 are read back as the upstream and downstream
                    ' catchment HydroIDs written in the first pass.
                    If Not pLine Is Nothing Then
                        'Add from-node and to-node information

                        lUpstreamCatchment = CLng(pPFLine_CurUpdateFeature.Value(pApField_PfLink_PfLine_FeatureId1.index))
                        lDownstreamCatchment = CLng(pPFLine_CurUpdateFeature.Value(pApField_PfLink_PfLine_FeatureId2.index))

                        ' Find the port number for the from-node
                        Try
                            ' Any failure in the hashtable lookup or GetFeature is swallowed and
                            ' leaves pCatchment as Nothing. A catchment missing from
                            ' hashSinkDrainInfo therefore gets no containment search.
                            pCatchment = pFtCls_Catchment.GetFeature(CInt(hashSinkDrainInfo.Item(lUpstreamCatchment)))
                        Catch ex As Exception
                        End Try

                        ' The first PreferentialNode inside the upstream catchment polygon
                        ' supplies FNID. pCatchment is cleared so the to-node lookup cannot reuse
                        ' it.
                        If Not pCatchment Is Nothing Then
                            pPfLink_NodeFtrCur = GDBHelper.SpatialQuery(pFtCls_PfLink_Node, pCatchment.ShapeCopy, esriSpatialRelEnum.esriSpatialRelContains, lNumberIFType, exMessage)
                            pCatchment = Nothing
                        ElseIf lUpstreamCatchment = -1 Then
                            ' With no upstream catchment (-1), the from-node is looked for within
                            ' the buffer of the link's start point, such as the junction node made
                            ' for single-edge links. For any other unmatched value the cursor
                            ' stays Nothing and FNID is left unchanged.
                            pNodeFromPoint = CType(pLine.FromPoint, ITopologicalOperator).Buffer(dEdgeBufferRatio)
                            pISpatialFilter = New SpatialFilter
                            pISpatialFilter.Geometry = pNodeFromPoint
                            pISpatialFilter.GeometryField = pFtCls_PfLink_Node.ShapeFieldName
                            pISpatialFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                            pPfLink_NodeFtrCur = pFtCls_PfLink_Node.Search(pISpatialFilter, False)
                        End If

                        ' Only the first node returned is used. The row is written straight away
                        ' through the update cursor.
                        If Not pPfLink_NodeFtrCur Is Nothing Then
                            Dim pNodeFeature As IFeature = pPfLink_NodeFtrCur.NextFeature
                            If Not pNodeFeature Is Nothing Then
                                Dim varId As Object = pNodeFeature.Value(pApField_PfLink_Node_HydroID.index)
                                pPFLine_CurUpdateFeature.Value(pApField_PfLink_PfLine_From_HydroID.index) = varId
                                pPfLink_LineFtrCur.UpdateFeature(pPFLine_CurUpdateFeature)
                            End If
                        End If

                        If Not pPfLink_NodeFtrCur Is Nothing Then
                            Marshal.ReleaseComObject(pPfLink_NodeFtrCur)
                            pPfLink_NodeFtrCur = Nothing
                        End If

                        ' Find the port number for the to-node
                        Try
                            ' The to-node follows the same rule as the from-node, using the
                            ' downstream catchment and, for -1, the link's end point.
                            pCatchment = pFtCls_Catchment.GetFeature(CInt(hashSinkDrainInfo.Item(lDownstreamCatchment)))
                        Catch ex As Exception
                        End Try

                        If Not pCatchment Is Nothing Then
                            pPfLink_NodeFtrCur = GDBHelper.SpatialQuery(pFtCls_PfLink_Node, pCatchment.ShapeCopy, esriSpatialRelEnum.esriSpatialRelContains, lNumberIFType, exMessage)
                            pCatchment = Nothing
                        ElseIf lDownstreamCatchment = -1 Then
                            pNodeFromPoint = CType(pLine.ToPoint, ITopologicalOperator).Buffer(dEdgeBufferRatio)
                            pISpatialFilter = New SpatialFilter
                            pISpatialFilter.Geometry = pNodeFromPoint
                            pISpatialFilter.GeometryField = pFtCls_PfLink_Node.ShapeFieldName
                            pISpatialFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                            pPfLink_NodeFtrCur = pFtCls_PfLink_Node.Search(pISpatialFilter, False)
                        End If

                        If Not pPfLink_NodeFtrCur Is Nothing Then
                            Dim pNodeFeature As IFeature = pPfLink_NodeFtrCur.NextFeature
                            If Not pNodeFeature Is Nothing Then
                                Dim varId As Object = pNodeFeature.Value(pApField_PfLink_Node_HydroID.index)
                                pPFLine_CurUpdateFeature.Value(pApField_PfLink_PfLine_To_HydroID.index) = varId
                                pPfLink_LineFtrCur.UpdateFeature(pPFLine_CurUpdateFeature)
                            End If
                        End If

                        If Not pPfLink_NodeFtrCur Is Nothing Then
                            Marshal.ReleaseComObject(pPfLink_NodeFtrCur)
                            pPfLink_NodeFtrCur = Nothing
                        End If

                    End If
                    ' The next link matching the same where clause is read; a clause can match
                    ' several links.
                    pPFLine_CurUpdateFeature = pPfLink_LineFtrCur.NextFeature
                End While

            Next

            ' Flush writes the FNID and TNID updates before the session is closed with False.
            If Not pPfLink_LineFtrCur Is Nothing Then
                pPfLink_LineFtrCur.Flush()
            End If

            pGPUtil.CleanupEditSession(False)

            ' The count reports only links inserted in this run, not older links whose node IDs
            ' were rewritten.
            If Not messages Is Nothing Then
                messages.AddMessage(CStr(lLinkCnt) & " new preferential link(s) generated.")
            End If
            strOutputTypeStr = "Adding point structure to preferential link completed successfully. " & lLinkCnt & " link(s) generated."

            Return strOutputTypeStr
        Catch Ex As Exception
            ' On any error the session is cleaned up with True. The full exception text is
            ' returned and also placed in exMessage, so callers see the same string both ways.
            If Not pGPUtil Is Nothing Then
                pGPUtil.CleanupEditSession(True)
            End If
            exMessage = Ex.ToString
            Return Ex.ToString
        Finally
            ' This part will execute whether or not an error occurs.
            System.Windows.Forms.Application.DoEvents()
            ' Pending messages are pumped and a full collection with finalizers runs. Then any COM
            ' cursor still held, such as one left open when an exception stopped a loop, is
            ' released.
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()

            If Not pHydroJunctionCursor Is Nothing Then
                Marshal.ReleaseComObject(pHydroJunctionCursor)
                pHydroJunctionCursor = Nothing
            End If

            If Not pIntersectingEdgeCursor Is Nothing Then
                Marshal.ReleaseComObject(pIntersectingEdgeCursor)
                pIntersectingEdgeCursor = Nothing
            End If

            If Not pHydraulicElementPtCursor Is Nothing Then
                Marshal.ReleaseComObject(pHydraulicElementPtCursor)
                pHydraulicElementPtCursor = Nothing
            End If

            If Not pIntersectingCatchmentCursor Is Nothing Then
                Marshal.ReleaseComObject(pIntersectingCatchmentCursor)
                pIntersectingCatchmentCursor = Nothing
            End If

            If Not pPfLinkNodeCursor_Sink Is Nothing Then
                Marshal.ReleaseComObject(pPfLinkNodeCursor_Sink)
                pPfLinkNodeCursor_Sink = Nothing
            End If

            If Not pPfLink_NodeFtrCur Is Nothing Then
                Marshal.ReleaseComObject(pPfLink_NodeFtrCur)
                pPfLink_NodeFtrCur = Nothing
            End If

            If Not pPfLink_LineFtrCur Is Nothing Then
                Marshal.ReleaseComObject(pPfLink_LineFtrCur)
                pPfLink_LineFtrCur = Nothing
            End If

            If Not pIntersectingSinkPointFeatureClass Is Nothing Then
                Marshal.ReleaseComObject(pIntersectingSinkPointFeatureClass)
                pIntersectingSinkPointFeatureClass = Nothing
            End If

            If Not pPfLinkNodeCursor_Junction Is Nothing Then
                Marshal.ReleaseComObject(pPfLinkNodeCursor_Junction)
                pPfLinkNodeCursor_Junction = Nothing
            End If

            If Not pCursor Is Nothing Then
                Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If

            If Not pPFLineCursor Is Nothing Then
                Marshal.ReleaseComObject(pPFLineCursor)
                pPFLineCursor = Nothing
            End If

        End Try

    End Function

#End Region


End Class
