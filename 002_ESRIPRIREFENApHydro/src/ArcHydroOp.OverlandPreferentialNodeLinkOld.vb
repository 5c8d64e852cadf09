' Builds an overland preferential node-link network between catchments. For each catchment it
' places a preferential node at the catchment's sink point and finds the lowest hydrojunction on
' its boundary by the Z of the nearby drainage boundary lines. It flags the hydroedges that meet
' there as preferred, then writes a preferential link to each adjacent catchment whose drain line
' touches that junction, or an outlet link when none does. A spatial join of sink points to
' catchments supplies the sink for each catchment HydroID. Every link is recorded by its
' FEATUREID1/FEATUREID2 query, so that after HydroIDs are assigned a second pass can fill FNID and
' TNID from the nodes.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApUniqueIDMgr

Partial Public Class ArcHydroOp

#Region "AH Node"


    ''' <summary>
    ''' Runs the whole build in one call and reads the tagged layers from apLayers. trackcancel is
    ''' used for cancelling and, when it is also a step progressor, for progress; progress text goes
    ''' to messages when it is given. Returns the success text, the cancel text or the exception
    ''' text. exMessage receives the cancel or exception text and is also passed by reference to the
    ''' helper calls. Preferential nodes and links are inserted, deleted and updated in place,
    ''' inside edit sessions opened through the geoprocessing utilities.
    ''' </summary>
    Public Shared Function DefineOverlandPreferentialNodeLinkOld(ByVal apLayers As ApLayers, _
                                                              ByVal debug As Integer, _
                                                              ByRef trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, _
                                                              ByRef messages As IGPMessages, _
                                                              ByRef exMessage As String) As String
        Dim gpUtilities3 As IGPUtilities2
        Dim pFeatureCursor2 As IFeatureCursor
        Dim pCollectionFCursor As IFeatureCursor
        Dim pSpatialCursor2 As IFeatureCursor
        Dim rs As IFeatureCursor
        Dim pSpatialCursor As IFeatureCursor
        Dim pPrefNodeInsert As IFeatureCursor
        Dim pPrefLinkInsert As IFeatureCursor
        Dim pSFeature As IFeature
        Dim pDrainEdge As IFeature
        Dim pAdjEdge As IFeature
        Dim pAdjCatchment As IFeature
        Dim lCounter As Long
        Dim lCount As Long
        Dim pStepPro As IStepProgressor
        Dim pTopoOp2 As ITopologicalOperator2
        Dim pPolyline As IPolyline
        ' Merge keys of the catchment pairs linked while handling the current catchment. The table
        ' is recreated or cleared at the top of each catchment and folded into pColMergedSum at
        ' its end.
        Dim pColMerged As Hashtable

        'curve test variables
        Dim dMeasure As Double
        ' dMeasure, dDistanceAlong and bBeforeEnd receive the outputs of every
        ' QueryPointAndDistance call. dMeasure is a 0..1 ratio where the call passes True for
        ' asRatio, and a length along the curve where it passes False.
        Dim dDistanceAlong As Double
        Dim bBeforeEnd As Boolean

        Dim pCFeature2 As IFeature
        Dim pLine As IGeometry
        Dim pCurve As ICurve
        Dim pCurve2 As ICurve
        Dim gp As ESRI.ArcGIS.Geoprocessing.IGeoProcessor
        Dim boolOption As Boolean
        Dim boolAddOutput As Boolean

        Dim pFeature As IFeature
        Dim pCFeature3 As IFeature
        Dim pRFeature2 As IFeature
        Dim pRFeature As IFeature
        ' Hydroedge OIDs of adjacent catchments' drain lines found at the current lowest junction,
        ' with geometric duplicates left out. Each key becomes one candidate link.
        Dim pSameHydroID As Hashtable
        Dim oHydroID As Object
        ' Catchment OID to HydroID for every catchment to be processed; its keys drive the main
        ' loop.
        Dim pHydroIDList As New Hashtable
        ' HydroID to catchment OID, filled for the processed catchments and for adjacent
        ' catchments met along the way. The FNID/TNID pass uses it to get from a link's feature
        ' IDs back to catchment polygons.
        Dim pHydroIDTable As New Hashtable
        Dim oHyrdoIDValue As Object
        Dim oAdjHydroID As Object
        Dim lFromID As Long
        Dim lToID As Long
        Dim lFeatcount As Long
        Dim pSinkNodeBuffer As IFeatureBuffer
        Dim pPrefLinkBuffer As IFeatureBuffer
        Dim oDrainID As Object
        Dim pTempCKey As Long
        Dim pQFilter As IQueryFilter
        Dim pPrefNodeTable As ITable
        Dim pPrefLinkTable As ITable
        Dim pLinkFeature As IFeature
        Dim pSFeature2 As IFeature
        ' Maps a running counter to a WHERE clause that selects a written link by FEATUREID1 and
        ' FEATUREID2. The second pass re-reads the links through these clauses once their HydroIDs
        ' exist.
        Dim pColRelatedPreferentialLink As New Hashtable
        Dim lCopyCounter As Long = 0
        Dim dSearchBuff As Double
        ' Every catchment pair that has received a link so far, keyed as 'lowHydroID-highHydroID'.
        ' A pair found here is not linked again from the other side.
        Dim pColMergedSum As Hashtable
        Dim sMergeKey As String
        Dim pPointBuffer As IGeometry
        Dim pTopoOp As ITopologicalOperator
        Dim pSpatialCursor3 As IFeatureCursor
        Dim pFromPoint3 As IPoint
        ' Cache, keyed by catchment HydroID, of its lowest-junction table (junction OID to
        ' boundary Z). It is filled only from a catchment's own boundary search.
        Dim pColSinkTable As New Hashtable
        ' Cache, keyed by catchment HydroID, of its minimum boundary-junction Z. It is filled both
        ' for processed catchments and for adjacent ones evaluated during linking; the value is
        ' Double.MaxValue when no junction produced a Z.
        Dim pColDrainDBTable As New Hashtable
        Dim pFromPoint1 As IPoint
        Dim lDistanceOut As Double
        Dim pColTableSink As Hashtable
        Dim pColTableDrain As Hashtable
        ' Minimum boundary Z of the current catchment. Double.MaxValue means no junction on its
        ' boundary produced a Z.
        Dim lDistanceOutDrDB As Double = Double.MaxValue
        Dim dTempMeasurement As Double
        Dim bLowerAdj As Boolean
        Dim bEqualAdj As Boolean
        Dim pAdjArea As IArea
        ' OIDs of the current catchment's own hydroedges near the lowest junction. It is filled
        ' only when the spatial query returns more than one edge.
        Dim pColTableEdge As Hashtable
        Dim lDOID As Object
        Dim lDrainOID As Object
        ' OID of the own edge whose position is nearest the junction's start, or -999 when the
        ' multi-edge ranking did not run. Its sign decides how own edges are flagged.
        Dim lDistance As Integer
        Dim lKey As Object
        ' Maps an adjacent drain edge's OID to the OID of the catchment that edge drains.
        Dim pDeletedList As Hashtable
        ' Own edges whose from point lies exactly at the lowest junction (ratio 0).
        Dim pColSinkEdge As Hashtable
        Dim lTotalCount As Integer
        Dim pEdgeFeature As IFeature
        Dim bExistPrefNode As Boolean
        Dim pSameFeature As IFeature
        Dim pCurveS As ICurve
        Dim lSameOID As Object
        Dim pFromPoint2 As IPoint
        Dim pToPoint As IPoint
        Dim oNodeHydroID As Object
        Dim lCatchCounter As Integer
        Dim pColTableSink2 As Hashtable
        ' Minimum boundary Z of the adjacent catchment being compared. It is reset to
        ' Double.MaxValue for each candidate pair.
        Dim dAdjMinZ As Double = Double.MaxValue

        Try
            gpUtilities3 = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass()
            Dim bFirstVertex As Boolean
            Dim parameters As ESRI.ArcGIS.esriSystem.IVariantArray
            Dim lFeatLinkID As Long
            Dim pLinkCurve As ICurve
            Dim pFilter As ESRI.ArcGIS.Geodatabase.IQueryFilter

            'Get catchment feature layer from apLayers
            Dim apUtils As New ApUtilsGen

            ' Each tag lookup below must resolve to a layer or field. A failure surfaces as an
            ' exception, which the outer Catch turns into the returned message.
            Dim apSinkPointLayer As ApLayer = apLayers.GetApLayerByTagName("SinkPoint")
            Dim apCatchmentLayer As ApLayer = apLayers.GetApLayerByTagName("Catchment")
            Dim apCatchmentFeatLayer As IFeatureLayer = CType(apCatchmentLayer.pLayer, IFeatureLayer)
            Dim pCatchmentFC As IFeatureClass = apCatchmentFeatLayer.FeatureClass
            ' UpdateFieldsIndex resolves each tagged field's index against this feature class, so
            ' the .index values read later refer to its columns.
            apCatchmentLayer.Fields.UpdateFieldsIndex(pCatchmentFC)
            Dim pCatchmentAPField As ApField = apCatchmentLayer.Fields.GetApFieldByTagName("HYDROID")

            Dim apDBLayer As ApLayer = apLayers.GetApLayerByTagName("DrainageBoundary")
            Dim pDBFeatLayer As IFeatureLayer = CType(apDBLayer.pLayer, IFeatureLayer)
            Dim pDBFC As IFeatureClass = pDBFeatLayer.FeatureClass
            apDBLayer.Fields.UpdateFieldsIndex(pDBFC)

            Dim apHydroJunctionLayer As ApLayer = apLayers.GetApLayerByTagName("HydroJunction")
            Dim pHJFeatLayer As IFeatureLayer = CType(apHydroJunctionLayer.pLayer, IFeatureLayer)
            Dim pHJFC As IFeatureClass = pHJFeatLayer.FeatureClass
            apHydroJunctionLayer.Fields.UpdateFieldsIndex(pHJFC)

            Dim apHydroEdgeLayer As ApLayer = apLayers.GetApLayerByTagName("HydroEdge")
            Dim pHEFeatLayer As IFeatureLayer = CType(apHydroEdgeLayer.pLayer, IFeatureLayer)
            Dim pHEFC As IFeatureClass = pHEFeatLayer.FeatureClass
            apHydroEdgeLayer.Fields.UpdateFieldsIndex(pHEFC)

            Dim pHEDRAINIDAPField As ApField = apHydroEdgeLayer.Fields.GetApFieldByTagName("DRAINID")

            Dim pHEISPREFAPField As ApField = apHydroEdgeLayer.Fields.GetApFieldByTagName("ISPREFERRED")

            Dim apPreferentialNodeLayer As ApLayer = apLayers.GetApLayerByTagName("PreferentialNode")
            Dim pPrefNodeFC As IFeatureClass = CType(apPreferentialNodeLayer.pLayer, IFeatureLayer).FeatureClass
            apPreferentialNodeLayer.Fields.UpdateFieldsIndex(pPrefNodeFC)

            Dim pPNSINKIDAPField As ApField = apPreferentialNodeLayer.Fields.GetApFieldByTagName("SINKID")
            Dim pPNDRAINIDAPField As ApField = apPreferentialNodeLayer.Fields.GetApFieldByTagName("DRAINID")
            Dim pPNHYDIDAPField As ApField = apPreferentialNodeLayer.Fields.GetApFieldByTagName("HYDROID")

            Dim apPreferentialLinkLayer As ApLayer = apLayers.GetApLayerByTagName("PreferentialLink")
            Dim pPrefLinkFC As IFeatureClass = CType(apPreferentialLinkLayer.pLayer, IFeatureLayer).FeatureClass
            apPreferentialLinkLayer.Fields.UpdateFieldsIndex(pPrefLinkFC)

            Dim pLinkFNIDField As ApField = apPreferentialLinkLayer.Fields.GetApFieldByTagName("FNID")
            Dim pLinkTNIDField As ApField = apPreferentialLinkLayer.Fields.GetApFieldByTagName("TNID")
            Dim pLinkFlowDirField As ApField = apPreferentialLinkLayer.Fields.GetApFieldByTagName("FLOWDIR")
            Dim pLinkFEATIDField1 As ApField = apPreferentialLinkLayer.Fields.GetApFieldByTagName("FEATUREID1")
            Dim pLinkFEATIDField2 As ApField = apPreferentialLinkLayer.Fields.GetApFieldByTagName("FEATUREID2")
            ' The search tolerance is one hundredth of the DEM's mean cell size; for example, a 10
            ' m DEM gives a 0.1 m buffer. This value is used around boundaries, junctions and
            ' points in every proximity query below.
            dSearchBuff = RasterHelper.GetMeanCellSize(CType(apLayers.GetApLayerByTagName("DEM").pLayer, IRasterLayer).Raster, exMessage) / 100

            'Put features into a collection to attempt to limit freq. of accessing workspace
            Dim pHydroSelFilterSet As ISelectionSet
            ' The catchment selection limits the run. With nothing selected, an ID-set selection
            ' of all catchments is built instead.
            pHydroSelFilterSet = CType(apCatchmentFeatLayer, IFeatureSelection).SelectionSet
            If pHydroSelFilterSet.Count = 0 Then
                pHydroSelFilterSet = pCatchmentFC.Select(Nothing, ESRI.ArcGIS.Geodatabase.esriSelectionType.esriSelectionTypeIDSet, ESRI.ArcGIS.Geodatabase.esriSelectionOption.esriSelectionOptionNormal, Nothing)
            End If
            pHydroSelFilterSet.Search(Nothing, False, pFeatureCursor2)

            pFeature = pFeatureCursor2.NextFeature
            pColMergedSum = New Hashtable
            ' Caches OID and HydroID both ways before any editing; catchments with a null HydroID
            ' are left out and never processed. Hashtable.Add throws on a duplicate key, so two
            ' catchments sharing a HydroID end the run through the outer Catch.
            Do Until pFeature Is Nothing
                oHydroID = pFeature.Value(pCatchmentAPField.index)
                If Not IsDBNull(oHydroID) Then
                    pHydroIDList.Add(CLng(pFeature.OID), oHydroID)
                    pHydroIDTable.Add(CLng(oHydroID), pFeature.OID)
                End If
                pFeature = pFeatureCursor2.NextFeature
            Loop

            If Not pFeatureCursor2 Is Nothing Then
                Marshal.ReleaseComObject(pFeatureCursor2)
                pFeatureCursor2 = Nothing
            End If

            If messages IsNot Nothing Then messages.AddMessage("Performing spatial join between sinkpoint and catchments...")
            'Peform spatial join on sinkpoint and catchments to get link from catchment hydroid to sink hydroid
            gp = New ESRI.ArcGIS.Geoprocessing.GeoProcessorClass

            ' Saves the geoprocessor's overwrite and add-to-map settings, which the Finally block
            ' restores. Overwrite is switched on so that a join output of the same fixed name left
            ' from a previous run is replaced.
            boolOption = gp.OverwriteOutput
            boolAddOutput = gp.AddOutputsToMap
            gp.OverwriteOutput = True
            gp.AddOutputsToMap = False

            parameters = New ESRI.ArcGIS.esriSystem.VarArrayClass()
            parameters.Add(apSinkPointLayer.FullDataPathFC)
            parameters.Add(apCatchmentLayer.FullDataPathFC)
            ' The join output is written to the geoprocessing workspace as '<sink layer
            ' name>_spatialjoin'. It carries the sink attributes plus the joined catchment's
            ' attributes, with the catchment HydroID appearing under the _1 suffix that the
            ' queries below use.
            parameters.Add(gpUtilities3.Workspace & "\" & apSinkPointLayer.Name & "_spatialjoin")
            gp.Execute("SpatialJoin_analysis", parameters, trackcancel)

            'Get pointer to resulting spatial join layer
            Dim pSJFC As IFeatureClass = gpUtilities3.OpenFeatureClassFromString(gpUtilities3.Workspace & "\" & apSinkPointLayer.Name & "_spatialjoin")
            ' Refreshing the sink layer's field indexes against the join output makes
            ' pSJSinkHydroIDAPField.index point at the sink HydroID column in the join. That value
            ' becomes the SINKID of each preferential node.
            apSinkPointLayer.Fields.UpdateFieldsIndex(pSJFC)
            Dim pSJSinkHydroIDAPField As ApField = apSinkPointLayer.Fields.GetApFieldByTagName("HYDROID")

            'Add indexes to join table to speed the queries
            parameters = New ESRI.ArcGIS.esriSystem.VarArrayClass()
            parameters.Add(gpUtilities3.Workspace & "\" & apSinkPointLayer.Name & "_spatialjoin")
            parameters.Add(pSJSinkHydroIDAPField.Name)
            parameters.Add(pSJSinkHydroIDAPField.Name & "_Index")
            parameters.Add("NON_UNIQUE")
            parameters.Add("ASCENDING")
            gp.Execute("AddIndex_management", parameters, trackcancel)

            parameters = New ESRI.ArcGIS.esriSystem.VarArrayClass()
            parameters.Add(gpUtilities3.Workspace & "\" & apSinkPointLayer.Name & "_spatialjoin")
            ' A second index, on the joined catchment HydroID, which is the field every 'HydroID_1
            ' = ' query filters on.
            parameters.Add(pSJSinkHydroIDAPField.Name & "_1")
            parameters.Add(pSJSinkHydroIDAPField.Name & "_1_Index")
            parameters.Add("NON_UNIQUE")
            parameters.Add("ASCENDING")
            gp.Execute("AddIndex_management", parameters, trackcancel)


            ' The catchment count sets the progressor range and the progress message.
            lFeatcount = pHydroIDList.Count

            'Set the progressor
            Try
                ' The cancel tracker doubles as the step progressor. If the conversion fails, the
                ' exception is swallowed and pStepPro stays Nothing, so no progress is shown.
                If Not (trackcancel Is Nothing) Then
                    pStepPro = trackcancel
                End If
            Catch ex As Exception
            End Try
            If Not pStepPro Is Nothing Then
                pStepPro.MinRange = 0
                pStepPro.MaxRange = lFeatcount * 2
                pStepPro.StepValue = 1
                pStepPro.Message = "Defining overland preferential node link schema..."
                pStepPro.Position = 0
                pStepPro.Show()
            End If

            If Not messages Is Nothing Then messages.AddMessage("Defining overland preferential node link schema. Processing " & CStr(lFeatcount) & " catchments " & Now.ToString)

            'Start an edit session
            gpUtilities3.SetupEditSession(pHEFC)

            ' Both insert cursors use buffering, so rows reach the tables at Flush; the loop
            ' flushes every 100 catchments and once more after it ends. The inserts rely on the
            ' edit session started just above.
            pPrefNodeInsert = pPrefNodeFC.Insert(True)
            pPrefLinkInsert = pPrefLinkFC.Insert(True)
            ' ITable views are needed for DeleteSearchedRows, which removes stale nodes and links
            ' by attribute.
            pPrefNodeTable = CType(pPrefNodeFC, ITable)
            pPrefLinkTable = CType(pPrefLinkFC, ITable)

            lCopyCounter = 0
            lCatchCounter = 0

            ' Main pass, one iteration per cached catchment OID: refresh its sink node, find its
            ' lowest boundary junction or junctions, flag the preferred edges there and write
            ' links.
            For Each pTempCKey In pHydroIDList.Keys
                If Not trackcancel Is Nothing Then
                    ' Cancelling ends the edit session with True, as the error path does, and
                    ' returns the cancel text, which is also placed in exMessage.
                    If Not trackcancel.Continue Then
                        exMessage = "Operation cancelled by the user!"
                        gpUtilities3.CleanupEditSession(True)
                        Return exMessage
                    End If
                End If

                If Not pColMerged Is Nothing Then
                    If pColMerged.Count > 0 Then
                        pColMerged.Clear()
                    End If
                Else
                    pColMerged = New Hashtable
                End If
                ' The feature is fetched again by OID rather than kept from the caching cursor,
                ' and it is released at the end of this iteration.
                pFeature = pCatchmentFC.GetFeature(CInt(pTempCKey))
                oHydroID = pFeature.Value(pCatchmentAPField.index)
                oHyrdoIDValue = oHydroID

                'Check if link exists for this hydroid
                pFilter = New ESRI.ArcGIS.Geodatabase.QueryFilterClass
                ' Only the first sink joined to this catchment is used. A catchment with no joined
                ' sink gets no sink node.
                pFilter.WhereClause = "HydroID_1 = " & oHydroID
                pSpatialCursor = pSJFC.Search(pFilter, False)
                pRFeature = pSpatialCursor.NextFeature

                If Not pRFeature Is Nothing Then
                    'Delete drainarea's from join that are stale
                    pQFilter = New ESRI.ArcGIS.Geodatabase.QueryFilterClass
                    ' Existing preferential nodes whose DRAINID is this catchment are deleted
                    ' before the new one is inserted, so repeated runs do not stack nodes. A
                    ' failed delete is ignored.
                    pQFilter.WhereClause = pPNDRAINIDAPField.Name & " = " & oHydroID
                    Try
                        pPrefNodeTable.DeleteSearchedRows(pQFilter)
                    Catch ex As Exception
                        'If Feature already deleted when trying to delete, continue

                    End Try
                    ' The node takes the sink's geometry, the sink HydroID as SINKID and the
                    ' catchment HydroID as DRAINID. Its own HydroID is assigned after the loop.
                    pSinkNodeBuffer = pPrefNodeFC.CreateFeatureBuffer
                    pSinkNodeBuffer.Shape = pRFeature.ShapeCopy
                    pSinkNodeBuffer.Value(pPNSINKIDAPField.index) = pRFeature.Value(pSJSinkHydroIDAPField.index)
                    pSinkNodeBuffer.Value(pPNDRAINIDAPField.index) = oHydroID
                    'Insert node into preferntial node layer
                    pPrefNodeInsert.InsertFeature(pSinkNodeBuffer)
                End If

                If Not pSpatialCursor Is Nothing Then
                    Marshal.ReleaseComObject(pSpatialCursor)
                    pSpatialCursor = Nothing
                End If
                If Not pFilter Is Nothing Then
                    Marshal.ReleaseComObject(pFilter)
                    pFilter = Nothing
                End If
                'End Check for existing feature

                pColTableDrain = New Hashtable
                ' Fresh per-catchment table: pColTableSink collects junction OID to boundary Z for
                ' each junction that was at or below the running minimum when it was visited.
                pColTableSink = New Hashtable
                lDistanceOutDrDB = Double.MaxValue

                'Find the lowest hydrojunctions located on the boundary of this catchment
                Dim apPolygon As IPolygon
                ' A catchment whose lowest-junction table is already cached skips the geometric
                ' search. The cache is keyed by the boxed HydroID value.
                If Not pColSinkTable.ContainsKey(oHyrdoIDValue) Then
                    apPolygon = CType(pFeature.ShapeCopy, IPolygon)
                    ' Buffering the polygon outline by the search tolerance catches junctions
                    ' lying on the boundary or just off it.
                    pPolyline = CType(GDBHelper.PolygonToPolyline(apPolygon, exMessage), IPolyline)
                    pTopoOp = CType(pPolyline, ITopologicalOperator)
                    pPointBuffer = pTopoOp.Buffer(dSearchBuff)
                    pSpatialCursor2 = GDBHelper.SpatialQueryWithoutFeatureCount(pHJFC, pPointBuffer, esriSpatialRelEnum.esriSpatialRelIntersects, exMessage)
                    If Not pTopoOp Is Nothing Then
                        Marshal.ReleaseComObject(pTopoOp)
                        pTopoOp = Nothing
                    End If
                    If Not pPointBuffer Is Nothing Then
                        Marshal.ReleaseComObject(pPointBuffer)
                        pPointBuffer = Nothing
                    End If
                    If Not pSpatialCursor2 Is Nothing Then
                        pSFeature = pSpatialCursor2.NextFeature
                        ' For each boundary junction, the first drainage boundary line within
                        ' tolerance is taken and the junction is projected onto it. The Z of that
                        ' nearest point ranks the junction. A junction with no boundary line
                        ' nearby never enters the table.
                        Do While Not pSFeature Is Nothing
                            'get drainage boundaries that are close to the hydrojunction
                            pTopoOp = CType(pSFeature.ShapeCopy, ITopologicalOperator)
                            pPointBuffer = pTopoOp.Buffer(dSearchBuff)
                            pSpatialCursor3 = GDBHelper.SpatialQueryWithoutFeatureCount(pDBFC, pPointBuffer, esriSpatialRelEnum.esriSpatialRelIntersects, exMessage)
                            If Not pTopoOp Is Nothing Then
                                Marshal.ReleaseComObject(pTopoOp)
                                pTopoOp = Nothing
                            End If
                            If Not pPointBuffer Is Nothing Then
                                Marshal.ReleaseComObject(pPointBuffer)
                                pPointBuffer = Nothing
                            End If
                            pCFeature3 = pSpatialCursor3.NextFeature
                            If Not pCFeature3 Is Nothing Then
                                Dim pCurve3 As ICurve = CType(pCFeature3.ShapeCopy, ICurve)
                                pFromPoint3 = New ESRI.ArcGIS.Geometry.PointClass
                                pCurve3.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, CType(pSFeature.ShapeCopy, IPoint), False, pFromPoint3, dMeasure, dDistanceAlong, bBeforeEnd)
                                If Not pFromPoint3 Is Nothing AndAlso Not pFromPoint3.IsEmpty AndAlso IsNumeric(pFromPoint3.Z) Then
                                    dTempMeasurement = pFromPoint3.Z
                                    ' Only junctions at or below the running minimum are added, so
                                    ' earlier, higher ones can stay in the table. Z values 12, 10,
                                    ' 10, 11 in visiting order give entries 12, 10, 10 and a
                                    ' minimum of 10; the later test against the final minimum
                                    ' keeps only the two at 10.
                                    If dTempMeasurement <= lDistanceOutDrDB Then
                                        lDistanceOutDrDB = dTempMeasurement
                                        pCFeature2 = pSFeature
                                        pColTableSink.Add(pSFeature.OID, dTempMeasurement)
                                    End If
                                End If
                            End If
                            If Not pSpatialCursor3 Is Nothing Then
                                Marshal.ReleaseComObject(pSpatialCursor3)
                                pSpatialCursor3 = Nothing
                            End If
                            pColTableDrain.Add(CLng(pSFeature.OID), pSFeature.OID)
                            pSFeature = pSpatialCursor2.NextFeature
                        Loop
                    End If

                    If Not pSpatialCursor2 Is Nothing Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(pSpatialCursor2)
                        pSpatialCursor2 = Nothing
                    End If
                    If Not pCollectionFCursor Is Nothing Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(pCollectionFCursor)
                        pCollectionFCursor = Nothing
                    End If

                    'update larger lookup table from smaller
                    If Not pColSinkTable.ContainsKey(oHyrdoIDValue) Then
                        ' Both results are stored so later visits skip the search. The ContainsKey
                        ' guard on the Z cache matters because linking may already have cached
                        ' this catchment as an adjacent one.
                        pColSinkTable.Add(oHyrdoIDValue, pColTableSink)
                    End If

                    If Not pColDrainDBTable.ContainsKey(oHyrdoIDValue) Then
                        pColDrainDBTable.Add(oHyrdoIDValue, lDistanceOutDrDB)
                    End If
                Else
                    pColTableSink = CType(pColSinkTable(oHyrdoIDValue), Hashtable)
                    lDistanceOutDrDB = CDbl(pColDrainDBTable(oHyrdoIDValue))
                End If

                If Not pDrainEdge Is Nothing Then
                    Marshal.ReleaseComObject(pDrainEdge)
                    pDrainEdge = Nothing
                End If

                lTotalCount = 0

                'Check if link to sink is defined for this catchment
                'by presence of a drainage line located at the lowest hydrojunction
                If pColTableSink.Count > 0 Then

                    ' Each table entry is a candidate, but only those whose Z equals the catchment
                    ' minimum are processed. Ties therefore yield several lowest junctions and
                    ' several link attempts for one catchment.
                    For Each lDrainOID In pColTableSink.Keys
                        ' Per-junction tables start empty, so edges and adjacent catchments found
                        ' at one junction do not carry over into the next.
                        pColTableEdge = New Hashtable
                        pColSinkEdge = New Hashtable
                        pSameHydroID = New Hashtable
                        pDeletedList = New Hashtable
                        lDistance = -999
                        ' Entries above the final minimum were added before a lower junction was
                        ' met, and they are skipped here.
                        If pColTableSink(lDrainOID) = lDistanceOutDrDB Then
                            ' The junction is fetched again by OID and buffered to find the
                            ' hydroedges touching it, with their count returned in lCount.
                            pCFeature2 = pHJFC.GetFeature(CInt(CLng(lDrainOID)))
                            lTotalCount = lTotalCount + 1
                            pTopoOp = CType(pCFeature2.ShapeCopy, ITopologicalOperator)
                            pPointBuffer = pTopoOp.Buffer(dSearchBuff)
                            rs = GDBHelper.SpatialQuery(pHEFC, pPointBuffer, esriSpatialRelEnum.esriSpatialRelIntersects, lCount, exMessage)
                            If Not pTopoOp Is Nothing Then
                                Marshal.ReleaseComObject(pTopoOp)
                                pTopoOp = Nothing
                            End If
                            If Not pPointBuffer Is Nothing Then
                                Marshal.ReleaseComObject(pPointBuffer)
                                pPointBuffer = Nothing
                            End If
                            ' A null cursor, or no edges near the junction, leaves pDrainEdge as
                            ' Nothing, so no link or outlet is written for this junction.
                            If (rs Is Nothing = False) AndAlso (lCount > 0) Then
                                ' The ranking below runs only when more than one edge is near and
                                ' at least two of them drain this catchment. Otherwise lDistance
                                ' stays -999 and the update pass flags every own edge found at the
                                ' junction.
                                If lCount > 1 Then
                                    pRFeature2 = rs.NextFeature
                                    Do While Not pRFeature2 Is Nothing
                                        oDrainID = pRFeature2.Value(pHEDRAINIDAPField.index)
                                        ' An edge drains this catchment when its DRAINID equals
                                        ' the catchment HydroID; the comparison is made on the
                                        ' boxed values.
                                        If (Not IsDBNull(oDrainID)) AndAlso (oHydroID = oDrainID) Then
                                            pColTableEdge.Add(pRFeature2.OID, pRFeature2.OID)
                                        End If
                                        pRFeature2 = rs.NextFeature
                                    Loop
                                End If

                                If Not rs Is Nothing Then
                                    Marshal.ReleaseComObject(rs)
                                    rs = Nothing
                                End If

                                'Find the hydroedges of this catchment that start at the lowest hydrojunction
                                If pColTableEdge.Count > 1 Then
                                    ' The start value lies above any ratio in 0..1, so the first
                                    ' edge always qualifies.
                                    lDistanceOut = 100

                                    For Each lDOID In pColTableEdge.Keys
                                        pRFeature2 = pHEFC.GetFeature(CInt(lDOID))
                                        If Not pRFeature2 Is Nothing Then
                                            pCurve = CType(pRFeature2.ShapeCopy, ICurve)
                                            pFromPoint1 = New ESRI.ArcGIS.Geometry.PointClass
                                            ' With asRatio True, dMeasure is the junction's
                                            ' position along the edge as a fraction: 0 at the
                                            ' edge's from point and 1 at its to point.
                                            pCurve.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, CType(pCFeature2.ShapeCopy, IPoint), True, pFromPoint1, dMeasure, dDistanceAlong, bBeforeEnd)
                                            'Test minimum distance from the first point
                                            If dMeasure <= lDistanceOut Then
                                                lDistance = pRFeature2.OID
                                                lDistanceOut = dMeasure
                                                If dMeasure = 0 Then
                                                    pColSinkEdge.Add(lDistance, lDistance)
                                                End If
                                            End If

                                            ' A ratio that rounds to 1 puts the junction at the
                                            ' edge's end rather than its start. This is reported
                                            ' as a warning and does not stop processing.
                                            If Math.Round(dMeasure, 6) = 1 Then
                                                If messages IsNot Nothing Then messages.AddWarning("Curve reversed " & pRFeature2.OID & " when checking for location of lowest hydrojunction at from point.")
                                            End If
                                        End If
                                    Next lDOID
                                End If

                                pTopoOp = CType(pCFeature2.ShapeCopy, ITopologicalOperator)
                                pPointBuffer = pTopoOp.Buffer(dSearchBuff)
                                ' A second query over the same buffer, this time through an update
                                ' cursor, so that ISPREFERRED can be written with UpdateFeature.
                                rs = GDBHelper.SpatialQueryforUpdateWithoutFeatureCount(pHEFC, pPointBuffer, esriSpatialRelEnum.esriSpatialRelIntersects, exMessage)
                                If Not pTopoOp Is Nothing Then
                                    Marshal.ReleaseComObject(pTopoOp)
                                    pTopoOp = Nothing
                                End If
                                If Not pPointBuffer Is Nothing Then
                                    Marshal.ReleaseComObject(pPointBuffer)
                                    pPointBuffer = Nothing
                                End If
                                ' The update cursor is read to its end here and is released only
                                ' after this junction is done.
                                pEdgeFeature = rs.NextFeature

                                'Fill a new hydroid cross reference table
                                pSameHydroID = New Hashtable
                                ' Edges with a null DRAINID are ignored. Own edges become the
                                ' drain edge, and edges of other catchments that touch the
                                ' junction at one of their ends become adjacent drain lines.
                                Do While Not pEdgeFeature Is Nothing
                                    oDrainID = pEdgeFeature.Value(pHEDRAINIDAPField.index)
                                    If (Not IsDBNull(oDrainID)) Then
                                        If oHydroID = oDrainID Then
                                            ' Without a ranking, every own edge near the junction
                                            ' is flagged and the last one read becomes pDrainEdge.
                                            ' With a ranking, only own edges starting exactly at
                                            ' the junction are flagged.
                                            If lDistance < 0 Then
                                                pEdgeFeature.Value(pHEISPREFAPField.index) = 1
                                                rs.UpdateFeature(pEdgeFeature)
                                                pDrainEdge = pEdgeFeature
                                            Else
                                                If Not pColSinkEdge Is Nothing Then
                                                    If (pColSinkEdge.Count > 0) AndAlso (pColSinkEdge.ContainsKey(pEdgeFeature.OID)) Then
                                                        pEdgeFeature.Value(pHEISPREFAPField.index) = 1
                                                        rs.UpdateFeature(pEdgeFeature)
                                                        pDrainEdge = pEdgeFeature
                                                    End If
                                                End If
                                            End If
                                        Else
                                            ' An edge of another catchment qualifies only if the
                                            ' junction lies at its from point (ratio 0) or, after
                                            ' rounding to six places, at its to point (ratio 1). A
                                            ' line passing the junction mid-way is left alone.
                                            pCurve2 = CType(pEdgeFeature.ShapeCopy, ICurve)
                                            pFromPoint1 = New ESRI.ArcGIS.Geometry.PointClass
                                            pCurve2.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, CType(pCFeature2.ShapeCopy, IPoint), True, pFromPoint1, dMeasure, dDistanceAlong, bBeforeEnd)
                                            'Test whether the hydrojunction is at an end of the line
                                            bFirstVertex = False
                                            If dMeasure = 0 Then
                                                bFirstVertex = True
                                            ElseIf Math.Round(dMeasure, 6) = 1 Then
                                                bFirstVertex = True
                                            End If

                                            If bFirstVertex Then
                                                ' Qualifying adjacent edges are flagged as preferred
                                                ' too.
                                                pEdgeFeature.Value(pHEISPREFAPField.index) = 1
                                                rs.UpdateFeature(pEdgeFeature)
                                                'This is the case where the drain line of an adjacent catchment
                                                'is connected to the lowest hydrojunction of this catchment
                                                pQFilter = New ESRI.ArcGIS.Geodatabase.QueryFilterClass
                                                ' Finds the catchment this edge drains by matching
                                                ' its DRAINID against catchment HydroIDs. Only the
                                                ' first match is used, and it may be Nothing.
                                                pQFilter.WhereClause = pCatchmentAPField.Name & " = " & oDrainID & ""
                                                pFeatureCursor2 = pCatchmentFC.Search(pQFilter, False)
                                                pAdjCatchment = pFeatureCursor2.NextFeature
                                                If Not pFeatureCursor2 Is Nothing Then
                                                    Marshal.ReleaseComObject(pFeatureCursor2)
                                                    pFeatureCursor2 = Nothing
                                                End If
                                                bExistPrefNode = False
                                                ' Duplicate test: an edge counts as already listed
                                                ' when a listed edge has the same length to six
                                                ' decimals and this edge's from and to points fall
                                                ' at the listed edge's start and end, in either
                                                ' orientation.
                                                If pSameHydroID.Count > 0 Then
                                                    For Each lSameOID In pSameHydroID.Keys
                                                        pSameFeature = pHEFC.GetFeature(CInt(CLng(lSameOID)))

                                                        If Not pSameFeature Is Nothing Then
                                                            pCurveS = CType(pSameFeature.ShapeCopy, ICurve)
                                                            If Math.Round(pCurveS.Length, 6) = Math.Round(pCurve2.Length, 6) Then
                                                                pFromPoint2 = New ESRI.ArcGIS.Geometry.PointClass
                                                                ' With asRatio False, dMeasure is a length along the
                                                                ' listed edge. A value of 0 means the from point
                                                                ' projects onto its start; a value equal to its
                                                                ' length means it projects onto its end.
                                                                pCurveS.QueryPointAndDistance(esriSegmentExtension.esriNoExtension,
                                                                                              pCurve2.FromPoint, False, pFromPoint2, dMeasure, dDistanceAlong, bBeforeEnd)
                                                                If dMeasure = 0 Then
                                                                    pFromPoint2 = New ESRI.ArcGIS.Geometry.PointClass
                                                                    pCurveS.QueryPointAndDistance(esriSegmentExtension.esriNoExtension,
                                                                                                  pCurve2.ToPoint, False, pFromPoint2, dMeasure, dDistanceAlong, bBeforeEnd)
                                                                    ' Same orientation means the from point is at 0 and
                                                                    ' the to point is at the full length, e.g. 0 and
                                                                    ' 25.000000 on a 25-unit edge. Any other position
                                                                    ' for the to point moves on to the next listed edge.
                                                                    If Math.Round(dMeasure, 6) <> Math.Round(pCurveS.Length, 6) Then
                                                                        Continue For
                                                                    Else
                                                                        bExistPrefNode = True
                                                                        Exit For
                                                                    End If
                                                                ElseIf Math.Round(dMeasure, 6) = Math.Round(pCurveS.Length, 6) Then
                                                                    ' Reversed orientation: the from point sits at the
                                                                    ' listed edge's end, so the to point must sit at its
                                                                    ' start.
                                                                    pFromPoint2 = New ESRI.ArcGIS.Geometry.PointClass
                                                                    pCurveS.QueryPointAndDistance(esriSegmentExtension.esriNoExtension,
                                                                                                  pCurve2.ToPoint, False, pFromPoint2, dMeasure, dDistanceAlong, bBeforeEnd)
                                                                    If dMeasure = 0 Then
                                                                        bExistPrefNode = True
                                                                        Exit For
                                                                    End If
                                                                End If
                                                            End If
                                                        End If
                                                    Next lSameOID
                                                End If

                                                ' pAdjEdge keeps the last qualifying adjacent edge
                                                ' even when that edge is a duplicate. Afterwards it
                                                ' only serves as a non-Nothing signal before the
                                                ' link loop re-reads edges from pSameHydroID.
                                                pAdjEdge = pEdgeFeature

                                                If Not bExistPrefNode Then pSameHydroID.Add(pAdjEdge.OID, pAdjEdge.OID)

                                                If Not pAdjCatchment Is Nothing Then
                                                    ' The edge-to-catchment mapping is stored even for
                                                    ' duplicates, and only when the drained catchment
                                                    ' was found.
                                                    pDeletedList.Add(pEdgeFeature.OID, pAdjCatchment.OID)
                                                    oAdjHydroID = pAdjCatchment.Value(pCatchmentAPField.index)
                                                    pFilter = New ESRI.ArcGIS.Geodatabase.QueryFilterClass
                                                    pFilter.WhereClause = "HydroID_1 =" & oAdjHydroID
                                                    pSpatialCursor = pSJFC.Search(pFilter, False)
                                                    If Not pSpatialCursor Is Nothing Then
                                                        ' The adjacent catchment's HydroID-to-OID mapping is
                                                        ' added here so the FNID/TNID pass can find that
                                                        ' catchment even if it was not in the processed set.
                                                        If Not pHydroIDTable.ContainsKey(CLng(oAdjHydroID)) Then pHydroIDTable.Add(CLng(oAdjHydroID), pAdjCatchment.OID)

                                                        pRFeature = pSpatialCursor.NextFeature

                                                        ' The adjacent catchment's sink node is refreshed
                                                        ' the same way as the current catchment's: its stale
                                                        ' nodes are deleted by DRAINID first.
                                                        If Not pRFeature Is Nothing Then
                                                            'Delete drainarea's from join that are stale
                                                            pQFilter = New ESRI.ArcGIS.Geodatabase.QueryFilterClass
                                                            pQFilter.WhereClause = pPNDRAINIDAPField.Name & " = " & oAdjHydroID
                                                            Try
                                                                pPrefNodeTable.DeleteSearchedRows(pQFilter)
                                                            Catch ex As Exception
                                                                'Continue if feature already deleted

                                                            End Try
                                                            pSinkNodeBuffer = pPrefNodeFC.CreateFeatureBuffer
                                                            pSinkNodeBuffer.Shape = pRFeature.ShapeCopy
                                                            pSinkNodeBuffer.Value(pPNSINKIDAPField.index) = pRFeature.Value(pSJSinkHydroIDAPField.index)
                                                            pSinkNodeBuffer.Value(pPNDRAINIDAPField.index) = oAdjHydroID
                                                            'Insert node into preferntial node layer
                                                            pPrefNodeInsert.InsertFeature(pSinkNodeBuffer)
                                                        End If

                                                        If Not pSpatialCursor Is Nothing Then
                                                            Marshal.ReleaseComObject(pSpatialCursor)
                                                            pSpatialCursor = Nothing
                                                        End If
                                                        If Not pFilter Is Nothing Then
                                                            Marshal.ReleaseComObject(pFilter)
                                                            pFilter = Nothing
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If

                                    End If
                                    pEdgeFeature = rs.NextFeature

                                Loop

                            End If
                            If Not rs Is Nothing Then
                                Marshal.ReleaseComObject(rs)
                                rs = Nothing
                            End If

                            'Create links between this catchment and the adjacent catchments
                            If Not pDrainEdge Is Nothing And Not pAdjEdge Is Nothing Then
                                If Not pSameHydroID Is Nothing AndAlso pSameHydroID.Count > 0 Then
                                    ' One candidate link per distinct adjacent edge; the edge's
                                    ' catchment comes from pDeletedList.
                                    For Each lKey In pSameHydroID.Keys
                                        pAdjEdge = pHEFC.GetFeature(CInt(CLng(lKey)))
                                        pAdjCatchment = pCatchmentFC.GetFeature(CInt(CLng(pDeletedList(lKey))))
                                        If Not pAdjCatchment Is Nothing Then
                                            oAdjHydroID = pAdjCatchment.Value(pCatchmentAPField.index)
                                            ' The pair key puts the smaller HydroID first, so
                                            ' HydroIDs 57 and 12 give '12-57' from either side.
                                            ' pColMergedSum then skips a pair already linked from
                                            ' an earlier catchment.
                                            If oHyrdoIDValue < oAdjHydroID Then
                                                sMergeKey = CStr(oHyrdoIDValue) & "-" & CStr(oAdjHydroID)
                                            Else
                                                sMergeKey = CStr(oAdjHydroID) & "-" & CStr(oHyrdoIDValue)
                                            End If
                                            If Not pColMergedSum.ContainsKey(sMergeKey) Then
                                                bLowerAdj = False
                                                bEqualAdj = False
                                                oAdjHydroID = pAdjCatchment.Value(pCatchmentAPField.index)
                                                dAdjMinZ = Double.MaxValue
                                                pColTableSink2 = New Hashtable
                                                ' The adjacent catchment's minimum boundary Z is
                                                ' computed the same way as for this catchment unless
                                                ' it is already cached. While computing, each of its
                                                ' junctions is also compared with this catchment's
                                                ' minimum.
                                                If Not pColDrainDBTable.ContainsKey(oAdjHydroID) Then
                                                    apPolygon = CType(pAdjCatchment.ShapeCopy, IPolygon)
                                                    pPolyline = CType(GDBHelper.PolygonToPolyline(apPolygon, exMessage), IPolyline)
                                                    pTopoOp = CType(pPolyline, ITopologicalOperator)
                                                    pPointBuffer = pTopoOp.Buffer(dSearchBuff)
                                                    pSpatialCursor2 = GDBHelper.SpatialQueryWithoutFeatureCount(pHJFC, pPointBuffer, esriSpatialRelEnum.esriSpatialRelIntersects, exMessage)
                                                    If Not pTopoOp Is Nothing Then
                                                        Marshal.ReleaseComObject(pTopoOp)
                                                        pTopoOp = Nothing
                                                    End If
                                                    If Not pPointBuffer Is Nothing Then
                                                        Marshal.ReleaseComObject(pPointBuffer)
                                                        pPointBuffer = Nothing
                                                    End If
                                                    If Not pSpatialCursor2 Is Nothing Then
                                                        pSFeature = pSpatialCursor2.NextFeature
                                                        Do While Not pSFeature Is Nothing
                                                            pTopoOp = CType(pSFeature.ShapeCopy, ITopologicalOperator)
                                                            pPointBuffer = pTopoOp.Buffer(dSearchBuff)
                                                            pSpatialCursor3 = GDBHelper.SpatialQueryWithoutFeatureCount(pDBFC, pPointBuffer, esriSpatialRelEnum.esriSpatialRelIntersects, exMessage)
                                                            If Not pTopoOp Is Nothing Then
                                                                Marshal.ReleaseComObject(pTopoOp)
                                                                pTopoOp = Nothing
                                                            End If
                                                            pCFeature3 = pSpatialCursor3.NextFeature
                                                            If Not pCFeature3 Is Nothing Then
                                                                Dim pCurve4 As ICurve = CType(pCFeature3.ShapeCopy, ICurve)
                                                                pFromPoint3 = New ESRI.ArcGIS.Geometry.PointClass
                                                                pCurve4.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, CType(pSFeature.ShapeCopy, IPoint), False, pFromPoint3, dMeasure, dDistanceAlong, bBeforeEnd)
                                                                If Not pFromPoint3 Is Nothing AndAlso Not pFromPoint3.IsEmpty AndAlso IsNumeric(pFromPoint3.Z) Then
                                                                    dTempMeasurement = pFromPoint3.Z
                                                                    If dTempMeasurement <= dAdjMinZ Then
                                                                        dAdjMinZ = dTempMeasurement
                                                                        pColTableSink2.Add(pSFeature.OID, dAdjMinZ)
                                                                    End If
                                                                    ' Any adjacent junction below this catchment's
                                                                    ' minimum marks the adjacent catchment as lower. A
                                                                    ' junction equal to that minimum marks a tie; the
                                                                    ' lower check is tested first when choosing the
                                                                    ' direction.
                                                                    If dTempMeasurement < lDistanceOutDrDB Then
                                                                        bLowerAdj = True
                                                                    ElseIf dTempMeasurement = lDistanceOutDrDB Then
                                                                        bEqualAdj = True
                                                                    End If
                                                                End If
                                                            End If
                                                            If Not pSpatialCursor3 Is Nothing Then
                                                                Marshal.ReleaseComObject(pSpatialCursor3)
                                                                pSpatialCursor3 = Nothing
                                                            End If
                                                            pSFeature = pSpatialCursor2.NextFeature
                                                        Loop
                                                    End If
                                                    If Not pSpatialCursor2 Is Nothing Then
                                                        Marshal.ReleaseComObject(pSpatialCursor2)
                                                        pSpatialCursor2 = Nothing
                                                    End If
                                                    ' The result is cached, as Double.MaxValue when no
                                                    ' junction gave a Z. In that case neither flag is
                                                    ' set, and the final branch below treats the
                                                    ' adjacent catchment as higher.
                                                    pColDrainDBTable.Add(oAdjHydroID, dAdjMinZ)
                                                Else
                                                    ' From the cache only the minimum is compared. With
                                                    ' this minimum at 10.0, an adjacent 9.5 gives lower,
                                                    ' 10.0 gives a tie and 10.5 gives neither.
                                                    dAdjMinZ = CDbl(pColDrainDBTable(oAdjHydroID))
                                                    If dAdjMinZ < lDistanceOutDrDB Then
                                                        bLowerAdj = True
                                                    ElseIf dAdjMinZ = lDistanceOutDrDB Then
                                                        bEqualAdj = True
                                                    End If
                                                End If

                                                'Link flows from the higher catchment to the lower one
                                                If bLowerAdj Then
                                                    ' Adjacent catchment lower: flow goes from this
                                                    ' catchment to the adjacent one. This drain edge is
                                                    ' reversed and unioned with the adjacent edge into a
                                                    ' single polyline.
                                                    pCurve = CType(pDrainEdge.ShapeCopy, ICurve)
                                                    pCurve.ReverseOrientation()
                                                    pTopoOp2 = CType(pCurve, ITopologicalOperator2)
                                                    pLine = pTopoOp2.Union(pAdjEdge.ShapeCopy)
                                                    lFromID = CLng(oHyrdoIDValue)
                                                    lToID = CLng(oAdjHydroID)
                                                ElseIf bEqualAdj Then
                                                    ' Tie on elevation, so the areas decide. If this
                                                    ' catchment is larger, the link runs from the
                                                    ' adjacent one into it; otherwise, equal areas
                                                    ' included, it runs from this one to the adjacent.
                                                    ' Areas of 500 and 300 give a link from the 300
                                                    ' catchment to the 500 one.
                                                    Dim pCatchArea As IArea = CType(pFeature.ShapeCopy, IArea)
                                                    pAdjArea = CType(pAdjCatchment.ShapeCopy, IArea)
                                                    If pCatchArea.Area > pAdjArea.Area Then
                                                        pCurve2 = CType(pAdjEdge.ShapeCopy, ICurve)
                                                        pCurve2.ReverseOrientation()
                                                        pTopoOp2 = CType(pCurve2, ITopologicalOperator2)
                                                        pLine = pTopoOp2.Union(pDrainEdge.ShapeCopy)
                                                        lFromID = CLng(oAdjHydroID)
                                                        lToID = CLng(oHyrdoIDValue)
                                                    Else
                                                        pCurve = CType(pDrainEdge.ShapeCopy, ICurve)
                                                        pCurve.ReverseOrientation()
                                                        pTopoOp2 = CType(pCurve, ITopologicalOperator2)
                                                        pLine = pTopoOp2.Union(pAdjEdge.ShapeCopy)
                                                        lFromID = CLng(oHyrdoIDValue)
                                                        lToID = CLng(oAdjHydroID)
                                                    End If
                                                Else
                                                    ' Adjacent catchment higher or without a Z: the link
                                                    ' runs from it to this catchment, built from the
                                                    ' reversed adjacent edge and this drain edge.
                                                    pCurve2 = CType(pAdjEdge.ShapeCopy, ICurve)
                                                    pCurve2.ReverseOrientation()
                                                    pTopoOp2 = CType(pCurve2, ITopologicalOperator2)
                                                    pLine = pTopoOp2.Union(pDrainEdge.ShapeCopy)
                                                    lFromID = CLng(oAdjHydroID)
                                                    lToID = CLng(oHyrdoIDValue)
                                                End If

                                                If Not pTopoOp Is Nothing Then
                                                    Marshal.ReleaseComObject(pTopoOp)
                                                    pTopoOp = Nothing
                                                End If

                                                pQFilter = New ESRI.ArcGIS.Geodatabase.QueryFilterClass
                                                ' This WHERE clause on FEATUREID1/FEATUREID2 is not
                                                ' used for deletion here. It is stored so the second
                                                ' pass can find this link again after HydroIDs are
                                                ' assigned.
                                                pQFilter.WhereClause = pLinkFEATIDField1.Name & " = " & lFromID & " AND " & pLinkFEATIDField2.Name & " = " & lToID
                                                pPrefLinkBuffer = pPrefLinkFC.CreateFeatureBuffer
                                                pPrefLinkBuffer.Shape = pLine
                                                ' FLOWDIR is always written as 1, and the from/to
                                                ' catchment HydroIDs go into FEATUREID1 and
                                                ' FEATUREID2. FNID and TNID stay empty until the
                                                ' second pass.
                                                pPrefLinkBuffer.Value(pLinkFlowDirField.index) = 1
                                                pPrefLinkBuffer.Value(pLinkFEATIDField1.index) = lFromID
                                                pPrefLinkBuffer.Value(pLinkFEATIDField2.index) = lToID
                                                'Insert link into preferential link layer
                                                pPrefLinkInsert.InsertFeature(pPrefLinkBuffer)

                                                pColRelatedPreferentialLink.Add(lCopyCounter, pQFilter.WhereClause)
                                                lCopyCounter = lCopyCounter + 1
                                                ' Recording the pair in pColMerged takes effect only
                                                ' for later catchments, because it joins
                                                ' pColMergedSum after this catchment's junctions are
                                                ' all done.
                                                If Not pColMerged.ContainsKey(sMergeKey) Then pColMerged.Add(sMergeKey, sMergeKey)
                                            End If
                                        End If
                                    Next lKey
                                End If
                            ElseIf Not pDrainEdge Is Nothing AndAlso pAdjEdge Is Nothing Then
                                ' Outlet case: a drain edge with no adjacent drain line at the
                                ' junction. The link runs from this catchment to ID -1 along the
                                ' reversed drain edge.
                                lFromID = CLng(oHyrdoIDValue)
                                lToID = -1
                                pCurve = CType(pDrainEdge.ShapeCopy, ICurve)
                                pCurve.ReverseOrientation()
                                pQFilter = New ESRI.ArcGIS.Geodatabase.QueryFilterClass
                                pQFilter.WhereClause = pLinkFEATIDField1.Name & " = " & lFromID & " AND " & pLinkFEATIDField2.Name & " = " & lToID
                                Try
                                    ' Earlier outlet links for this catchment are deleted first; a
                                    ' failed delete is ignored.
                                    pPrefLinkTable.DeleteSearchedRows(pQFilter)
                                Catch ex As Exception

                                End Try
                                ' The reversed curve's end is the drain edge's original from
                                ' point. An outlet node with SINKID and DRAINID both -1 is placed
                                ' there, and the TNID pass finds it by that -1 DRAINID.
                                pToPoint = pCurve.ToPoint
                                pPrefLinkBuffer = pPrefLinkFC.CreateFeatureBuffer
                                pPrefLinkBuffer.Shape = pCurve
                                pPrefLinkBuffer.Value(pLinkFlowDirField.index) = 1
                                pPrefLinkBuffer.Value(pLinkFEATIDField1.index) = lFromID
                                pPrefLinkBuffer.Value(pLinkFEATIDField2.index) = lToID
                                pPrefLinkInsert.InsertFeature(pPrefLinkBuffer)
                                pColRelatedPreferentialLink.Add(lCopyCounter, pQFilter.WhereClause)
                                lCopyCounter = lCopyCounter + 1
                                pSinkNodeBuffer = pPrefNodeFC.CreateFeatureBuffer
                                pSinkNodeBuffer.Shape = pToPoint
                                pSinkNodeBuffer.Value(pPNSINKIDAPField.index) = -1
                                pSinkNodeBuffer.Value(pPNDRAINIDAPField.index) = -1
                                pPrefNodeInsert.InsertFeature(pSinkNodeBuffer)
                            End If
                        End If

                        ' Per-junction COM references are released and set to Nothing. The tests
                        ' on pDrainEdge and pAdjEdge at the next junction rely on these being
                        ' Nothing.
                        If Not pCurve Is Nothing Then
                            Marshal.ReleaseComObject(pCurve)
                            pCurve = Nothing
                        End If
                        If Not pDrainEdge Is Nothing Then
                            Marshal.ReleaseComObject(pDrainEdge)
                            pDrainEdge = Nothing
                        End If
                        If Not pCurve2 Is Nothing Then
                            Marshal.ReleaseComObject(pCurve2)
                            pCurve2 = Nothing
                        End If
                        If Not pAdjEdge Is Nothing Then
                            Marshal.ReleaseComObject(pAdjEdge)
                            pAdjEdge = Nothing
                        End If
                        If Not pLine Is Nothing Then
                            Marshal.ReleaseComObject(pLine)
                            pLine = Nothing
                        End If
                        If Not pTopoOp2 Is Nothing Then
                            Marshal.ReleaseComObject(pTopoOp2)
                            pTopoOp2 = Nothing
                        End If
                        If Not pSFeature Is Nothing Then
                            Marshal.ReleaseComObject(pSFeature)
                            pSFeature = Nothing
                        End If
                        If Not pCFeature2 Is Nothing Then
                            Marshal.ReleaseComObject(pCFeature2)
                            pCFeature2 = Nothing
                        End If
                        If Not pAdjCatchment Is Nothing Then
                            Marshal.ReleaseComObject(pAdjCatchment)
                            pAdjCatchment = Nothing
                        End If
                        If Not pPolyline Is Nothing Then
                            Marshal.ReleaseComObject(pPolyline)
                            pPolyline = Nothing
                        End If
                    Next lDrainOID
                End If

                ' Every 100 catchments the buffered insert cursors are flushed and progress is
                ' reported.
                lCounter = lCounter + 1
                lCatchCounter = lCatchCounter + 1
                If lCounter = 100 Then
                    pPrefNodeInsert.Flush()
                    pPrefLinkInsert.Flush()
                    If Not messages Is Nothing Then messages.AddMessage(CStr(lCatchCounter) & " catchments processed " & Now.ToString)
                    lCounter = 0
                End If

                If Not pStepPro Is Nothing Then pStepPro.Step()

                ' Pairs linked while processing this catchment are merged into the run-wide set,
                ' then the per-catchment table is discarded. It is recreated at the top of the
                ' next iteration.
                For Each sMergeKey In pColMerged.Keys
                    If Not pColMergedSum.ContainsKey(sMergeKey) Then pColMergedSum.Add(sMergeKey, sMergeKey)
                Next
                'Clear assigned pColMerged table
                If Not pColMerged Is Nothing Then pColMerged.Clear()
                pColMerged = Nothing

                If Not pFeature Is Nothing Then
                    Marshal.ReleaseComObject(pFeature)
                    pFeature = Nothing
                End If

            Next pTempCKey

            'Flush edit sesssion
            pPrefLinkInsert.Flush()
            ' The flush comes before closing the edit session so that buffered nodes and links are
            ' written. This close passes False, whereas the cancel and error paths pass True.
            pPrefNodeInsert.Flush()
            gpUtilities3.CleanupEditSession(False)

            'Release the insert cursor
            If Not pPrefNodeInsert Is Nothing Then
                Marshal.ReleaseComObject(pPrefNodeInsert)
                pPrefNodeInsert = Nothing
            End If
            If Not pPrefLinkInsert Is Nothing Then
                Marshal.ReleaseComObject(pPrefLinkInsert)
                pPrefLinkInsert = Nothing
            End If

            If Not pStepPro Is Nothing Then pStepPro.Hide()

            'Create node ids
            If Not messages Is Nothing Then messages.AddMessage("Assigning HydroIDs...")
            ' HydroIDs for the new nodes and links come from the AssignHydroID tool with
            ' OVERWRITE_NO. This must happen before the second pass, which copies node HydroIDs
            ' into FNID and TNID.
            parameters = New ESRI.ArcGIS.esriSystem.VarArrayClass
            parameters.Add(apPreferentialNodeLayer.FullDataPathFC)
            parameters.Add("OVERWRITE_NO")
            gp.Execute("AssignHydroID_archydro", parameters, trackcancel)

            'links
            parameters = New ESRI.ArcGIS.esriSystem.VarArrayClass
            parameters.Add(apPreferentialLinkLayer.FullDataPathFC)
            parameters.Add("OVERWRITE_NO")
            gp.Execute("AssignHydroID_archydro", parameters, trackcancel)

            If Not messages Is Nothing Then messages.AddMessage("Building index on FeatureID1 and FeatureID2 in Preferential Link feature class...")
            Try
                ' An attribute index on each feature ID field is added only if none exists under
                ' the field name or under '<field>_Index'. Any failure while checking or building
                ' the index is swallowed, and the run continues.
                If apUtils.FieldIndexExists(pPrefLinkTable, pLinkFEATIDField1.Name) = False And _
                apUtils.FieldIndexExists(pPrefLinkTable, pLinkFEATIDField1.Name & "_Index") = False Then
                    parameters = New ESRI.ArcGIS.esriSystem.VarArrayClass
                    parameters.Add(pPrefLinkFC)
                    parameters.Add(pLinkFEATIDField1.Name)
                    parameters.Add(pLinkFEATIDField1.Name & "_Index")
                    parameters.Add("NON_UNIQUE")
                    parameters.Add("ASCENDING")
                    gp.Execute("AddIndex_management", parameters, trackcancel)
                End If
            Catch ex As Exception

            End Try

            Try
                If apUtils.FieldIndexExists(pPrefLinkTable, pLinkFEATIDField2.Name) = False And _
                apUtils.FieldIndexExists(pPrefLinkTable, pLinkFEATIDField2.Name & "_Index") = False Then
                    parameters = New ESRI.ArcGIS.esriSystem.VarArrayClass
                    parameters.Add(pPrefLinkFC)
                    parameters.Add(pLinkFEATIDField2.Name)
                    parameters.Add(pLinkFEATIDField2.Name & "_Index")
                    parameters.Add("NON_UNIQUE")
                    parameters.Add("ASCENDING")
                    gp.Execute("AddIndex_management", parameters, trackcancel)
                End If
            Catch ex As Exception

            End Try

            'Update FNID, TNID for all links in link class
            If Not pStepPro Is Nothing Then
                pStepPro.MinRange = 0
                pStepPro.MaxRange = pColRelatedPreferentialLink.Count * 2
                pStepPro.StepValue = 1
                pStepPro.Message = "Populating FNID and TNID..."
                pStepPro.Position = 0
                pStepPro.Show()
            End If

            If Not messages Is Nothing Then messages.AddMessage("Populating FNID and TNID. Processing " & CStr(pColRelatedPreferentialLink.Count) & " links " & Now.ToString)
            ' A new edit session is opened for the attribute updates. It is committed and reopened
            ' every 5000 links.
            gpUtilities3.SetupEditSession(pHEFC)
            lCounter = 0

            ' Second pass: each stored WHERE clause re-selects every link written with that
            ' from/to pair. The insert-cursor variables are reused here to hold search cursors.
            For Each lFeatLinkID In pColRelatedPreferentialLink.Keys
                pQFilter = New ESRI.ArcGIS.Geodatabase.QueryFilterClass
                pQFilter.WhereClause = CStr(pColRelatedPreferentialLink(lFeatLinkID))

                pPrefLinkInsert = pPrefLinkFC.Search(pQFilter, False)
                pLinkFeature = pPrefLinkInsert.NextFeature
                Do While Not pLinkFeature Is Nothing
                    pLinkCurve = CType(pLinkFeature.ShapeCopy, ICurve)
                    If Not pLinkCurve Is Nothing Then
                        ' FEATUREID1 and FEATUREID2 hold catchment HydroIDs, and pHydroIDTable
                        ' turns them back into catchment OIDs.
                        lFromID = CLng(pLinkFeature.Value(pLinkFEATIDField1.index))
                        lToID = CLng(pLinkFeature.Value(pLinkFEATIDField2.index))
                        If Not pFeature Is Nothing Then
                            Marshal.ReleaseComObject(pFeature)
                            pFeature = Nothing
                        End If
                        ' A failed lookup or fetch is swallowed and leaves pFeature as Nothing, in
                        ' which case FNID is left unset.
                        Try
                            pFeature = pCatchmentFC.GetFeature(CInt(pHydroIDTable(lFromID)))
                        Catch ex As Exception

                        End Try

                        If Not pFeature Is Nothing Then
                            ' Nodes inside the from catchment are scanned, and the first one whose
                            ' DRAINID equals the from ID supplies FNID; that is the sink node
                            ' written for that catchment.
                            pPrefNodeInsert = GDBHelper.SpatialQueryWithoutFeatureCount(pPrefNodeFC, pFeature.ShapeCopy, esriSpatialRelEnum.esriSpatialRelContains, exMessage)
                            If Not pPrefNodeInsert Is Nothing Then
                                pSFeature2 = pPrefNodeInsert.NextFeature
                                Do While Not pSFeature2 Is Nothing
                                    If pSFeature2.Value(pPNDRAINIDAPField.index) = lFromID Then
                                        oNodeHydroID = pSFeature2.Value(pPNHYDIDAPField.index)
                                        pLinkFeature.Value(pLinkFNIDField.index) = oNodeHydroID
                                        pLinkFeature.Store()
                                        Exit Do
                                    End If
                                    pSFeature2 = pPrefNodeInsert.NextFeature
                                Loop
                            End If
                            If Not pPrefNodeInsert Is Nothing Then
                                Marshal.ReleaseComObject(pPrefNodeInsert)
                                pPrefNodeInsert = Nothing
                            End If
                        End If

                        If Not pFeature Is Nothing Then
                            Marshal.ReleaseComObject(pFeature)
                            pFeature = Nothing
                        End If
                        Try
                            pFeature = pCatchmentFC.GetFeature(CInt(pHydroIDTable(lToID)))
                        Catch ex As Exception

                        End Try

                        ' If the to catchment is found, the nodes it contains are scanned the same
                        ' way. Otherwise the scan covers nodes touching the link's end point,
                        ' which is where an outlet node lies.
                        If Not pFeature Is Nothing Then
                            pPrefNodeInsert = GDBHelper.SpatialQueryWithoutFeatureCount(pPrefNodeFC, pFeature.ShapeCopy, esriSpatialRelEnum.esriSpatialRelContains, exMessage)
                        Else
                            pPrefNodeInsert = GDBHelper.SpatialQueryWithoutFeatureCount(pPrefNodeFC, pLinkCurve.ToPoint, esriSpatialRelEnum.esriSpatialRelIntersects, exMessage)
                        End If

                        If Not pPrefNodeInsert Is Nothing Then
                            pSFeature2 = pPrefNodeInsert.NextFeature
                            Do While Not pSFeature2 Is Nothing
                                ' A node whose DRAINID equals the to ID supplies TNID. Outlet
                                ' links, whose to ID is -1, match the outlet node, whose DRAINID
                                ' is also -1.
                                If pSFeature2.Value(pPNDRAINIDAPField.index) = lToID Then
                                    oNodeHydroID = pSFeature2.Value(pPNHYDIDAPField.index)
                                    pLinkFeature.Value(pLinkTNIDField.index) = oNodeHydroID
                                    pLinkFeature.Store()
                                    Exit Do
                                End If
                                pSFeature2 = pPrefNodeInsert.NextFeature
                            Loop
                        End If

                        If Not pPrefNodeInsert Is Nothing Then
                            Marshal.ReleaseComObject(pPrefNodeInsert)
                            pPrefNodeInsert = Nothing
                        End If

                        lCounter = lCounter + 1
                        ' Every 5000 links the edit session is closed and reopened, so the stored
                        ' FNID/TNID updates are committed in batches.
                        If lCounter = 5000 Then
                            gpUtilities3.CleanupEditSession(False)
                            gpUtilities3.SetupEditSession(pHEFC)
                            lCounter = 0
                        End If
                    End If

                    pLinkFeature = pPrefLinkInsert.NextFeature
                Loop
                If Not pPrefLinkInsert Is Nothing Then
                    Marshal.ReleaseComObject(pPrefLinkInsert)
                    pPrefLinkInsert = Nothing
                End If

                If Not pStepPro Is Nothing Then pStepPro.Step()
            Next lFeatLinkID

            If Not pStepPro Is Nothing Then pStepPro.Hide()

            gpUtilities3.CleanupEditSession(False)

            ' The success path returns a fixed message. exMessage may still carry text written by
            ' the helper calls it was passed to.
            DefineOverlandPreferentialNodeLinkOld = "Defining overland preferential node link schema completed successfully!"
        Catch ex As Exception
            ' Any exception ends the edit session with True and returns the full exception text,
            ' which is also copied into exMessage.
            gpUtilities3.CleanupEditSession(True)
            exMessage = ex.ToString

            DefineOverlandPreferentialNodeLinkOld = ex.ToString
        Finally
            If Not gp Is Nothing Then
                ' Restoring the geoprocessor settings runs on every path, including cancel.
                gp.OverwriteOutput = boolOption
                gp.AddOutputsToMap = boolAddOutput
            End If
            ' Pumping pending UI messages and forcing a collection with finalizers releases
            ' leftover COM references before the explicit releases below.
            System.Windows.Forms.Application.DoEvents()
            GC.Collect()
            GC.WaitForPendingFinalizers()
            'setting AddOutputsToMap to false and re-generating the HydroPoints or BasinPoints layers can prevent ArcMap.Process.dll terminating with an unregistered runtime error.

            If Not pPrefNodeInsert Is Nothing Then
                ' Releases any cursor references still set after an early return or exception,
                ' including the search cursors held in the insert-cursor variables during the
                ' second pass.
                Marshal.ReleaseComObject(pPrefNodeInsert)
                pPrefNodeInsert = Nothing
            End If

            If Not pPrefLinkInsert Is Nothing Then
                Marshal.ReleaseComObject(pPrefLinkInsert)
                pPrefLinkInsert = Nothing
            End If

            If Not pFeatureCursor2 Is Nothing Then
                Marshal.ReleaseComObject(pFeatureCursor2)
                pFeatureCursor2 = Nothing
            End If

            If Not pCollectionFCursor Is Nothing Then
                Marshal.ReleaseComObject(pCollectionFCursor)
                pCollectionFCursor = Nothing
            End If

            If Not rs Is Nothing Then
                Marshal.ReleaseComObject(rs)
                rs = Nothing
            End If

            If Not pSpatialCursor2 Is Nothing Then
                Marshal.ReleaseComObject(pSpatialCursor2)
                pSpatialCursor2 = Nothing
            End If

            If Not pPrefNodeInsert Is Nothing Then
                Marshal.ReleaseComObject(pPrefNodeInsert)
                pPrefNodeInsert = Nothing
            End If

            If Not pPrefLinkInsert Is Nothing Then
                Marshal.ReleaseComObject(pPrefLinkInsert)
                pPrefLinkInsert = Nothing
            End If

            If Not pSpatialCursor Is Nothing Then
                Marshal.ReleaseComObject(pSpatialCursor)
                pSpatialCursor = Nothing
            End If
        End Try
    End Function

#End Region

End Class
