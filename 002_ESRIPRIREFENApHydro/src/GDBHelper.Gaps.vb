Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing

''' <summary>
''' Members of GDBHelper that its callers use but that no piece declared.
''' </summary>
Partial Public Class GDBHelper
    ''' <summary>Logs a message with its code and the routine it comes from.</summary>
    Public Shared Sub WriteMsg(ByVal sMsg As String, ByVal sCode As String, ByVal sSource As String)
        ApConfig.Write2Log(sSource & " (" & sCode & "): " & sMsg)
    End Sub

    ''' <summary>
    ''' Links the catchments that meet at the lowest boundary junctions found by
    ''' IdentifyLowestJunctionOnBoundary (tempDBPath\bndNodeLowestSingle, whose JIDDRAINID values in
    ''' bndNodeAllCat_spj name each junction's own catchment as junction_catchment). For each such
    ''' junction the edges touching it are merged into one link from its own (upstream) catchment to
    ''' the other catchment there (or -1): the edge part in the upstream catchment is reversed and
    ''' gets flow direction 2, the part in the downstream one 1 (in group mode the edges' DRAINIDs
    ''' become CATCHMENTID1/CATCHMENTID2 and GROUPLINK is set). The link gets FNID = the junction's
    ''' HydroID, ISFLIPPED 0, FEATUREID1/FEATUREID2 = the two catchments, unless an equal link between
    ''' the same catchments exists. Returns False with exMessage set on error or cancel.
    ''' </summary>
    Public Shared Function MergeEdgesConnectedAtLowestJunction(ByVal bForGroup As Boolean,
        ByRef hydroEdgeFC As IFeatureClass, ByRef prefLinkFC As IFeatureClass, ByRef hydroEdgeApLayer As ApLayer,
        ByRef hydroJunctionApLayer As ApLayer, ByRef prefNodeApLayer As ApLayer, ByRef prefLinkApLayer As ApLayer,
        ByVal catchmentapLayer As ApLayer, ByRef sinkPointApLayer As ApLayer, ByRef catchmentforGroupApLayer As ApLayer,
        ByVal tempDBPath As String, ByVal messages As IGPMessages, ByRef exMessage As String,
        Optional ByRef TrackCancel As ITrackCancel = Nothing) As Boolean
        ' Same snap tolerance (map units) as the point and linear structure merges.
        Const bufferDist As Double = 0.005
        Dim geoUtil As IGPUtilities2 = Nothing
        Dim nLinks As Integer = 0
        Try
            geoUtil = New GPUtilitiesClass
            Dim sTemp As String = If(tempDBPath.EndsWith("\"), tempDBPath, tempDBPath & "\")
            Dim lowFC As IFeatureClass = geoUtil.OpenFeatureClassFromString(sTemp & "bndNodeLowestSingle")
            Dim spjTable As ITable = geoUtil.OpenTableFromString(sTemp & "bndNodeAllCat_spj")
            Dim iLowJID As Integer = lowFC.FindField("bndNodeAllCat_spj_HydroID")
            Dim iJidDrain As Integer = spjTable.FindField("JIDDRAINID")

            hydroEdgeFC = CType(hydroEdgeApLayer.pLayer, IFeatureLayer).FeatureClass
            hydroEdgeApLayer.Fields.UpdateFieldsIndex(hydroEdgeFC)
            Dim fEdgeLink, fEdgeFDR, fEdgeDrainID As ApField
            If bForGroup Then
                fEdgeLink = hydroEdgeApLayer.Fields.GetApFieldByTagName("GROUPLINK")
                fEdgeFDR = hydroEdgeApLayer.Fields.GetApFieldByTagName("GROUPFDR")
                fEdgeDrainID = hydroEdgeApLayer.Fields.GetApFieldByTagName("DRAINID")
            Else
                fEdgeLink = hydroEdgeApLayer.Fields.GetApFieldByTagName("ISPREFERRED")
                fEdgeFDR = hydroEdgeApLayer.Fields.GetApFieldByTagName("FLOWDIR")
                fEdgeDrainID = Nothing
            End If
            Dim catchmentFC As IFeatureClass = CType(catchmentapLayer.pLayer, IFeatureLayer).FeatureClass
            catchmentapLayer.Fields.UpdateFieldsIndex(catchmentFC)
            Dim fCatHydroID As ApField = catchmentapLayer.Fields.GetApFieldByTagName("HYDROID")
            prefLinkFC = CType(prefLinkApLayer.pLayer, IFeatureLayer).FeatureClass
            prefLinkApLayer.Fields.UpdateFieldsIndex(prefLinkFC)
            Dim fFNID As ApField = prefLinkApLayer.Fields.GetApFieldByTagName("FNID")
            Dim fFlipped As ApField = prefLinkApLayer.Fields.GetApFieldByTagName("ISFLIPPED")
            Dim fID1 As ApField = prefLinkApLayer.Fields.GetApFieldByTagName("FEATUREID1")
            Dim fID2 As ApField = prefLinkApLayer.Fields.GetApFieldByTagName("FEATUREID2")
            Dim fCat1 As ApField = Nothing, fCat2 As ApField = Nothing
            If bForGroup Then
                fCat1 = prefLinkApLayer.Fields.GetApFieldByTagName("CATCHMENTID1")
                fCat2 = prefLinkApLayer.Fields.GetApFieldByTagName("CATCHMENTID2")
            End If

            geoUtil.SetupEditSession(prefLinkFC)
            Dim lowCursor As IFeatureCursor = lowFC.Search(Nothing, False)
            Dim lowFeature As IFeature = lowCursor.NextFeature
            Do While lowFeature IsNot Nothing
                If TrackCancel IsNot Nothing AndAlso Not TrackCancel.Continue Then
                    exMessage = "Cancelled."
                    geoUtil.CleanupEditSession(True)
                    Return False
                End If
                Dim lJunctionID As Long = CLng(lowFeature.Value(iLowJID))
                Dim pArea As IGeometry = CType(lowFeature.ShapeCopy, ITopologicalOperator).Buffer(bufferDist)

                ' The junction's own catchment, from JIDDRAINID = junction_catchment.
                Dim lUID As Long = -1, lDID As Long = -1
                Dim pQF As IQueryFilter = New QueryFilterClass
                pQF.WhereClause = spjTable.Fields.Field(iJidDrain).Name & " LIKE '" & lJunctionID & "[_]%'"
                Dim spjCursor As ICursor = spjTable.Search(pQF, False)
                Dim spjRow As IRow = spjCursor.NextRow
                If spjRow IsNot Nothing Then lUID = CLng(Split(CStr(spjRow.Value(iJidDrain)), "_")(1))

                ' The other catchment at the junction is the downstream one.
                Dim pSF As ISpatialFilter = New SpatialFilterClass
                pSF.Geometry = pArea
                pSF.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                Dim pUCatchment As IGeometry = Nothing, pDCatchment As IGeometry = Nothing
                Dim catCursor As IFeatureCursor = catchmentFC.Search(pSF, False)
                Dim catFeature As IFeature = catCursor.NextFeature
                Do While catFeature IsNot Nothing
                    Dim lCat As Long = CLng(catFeature.Value(fCatHydroID.Index))
                    If lCat = lUID Then
                        pUCatchment = catFeature.ShapeCopy
                    ElseIf lDID = -1 Then
                        lDID = lCat
                        pDCatchment = catFeature.ShapeCopy
                    End If
                    catFeature = catCursor.NextFeature
                Loop

                ' The edges at the junction, oriented from the upstream to the downstream catchment.
                Dim pLink As IGeometry = Nothing
                Dim lCatID1 As Long = -1, lCatID2 As Long = -1
                Dim edgeCursor As IFeatureCursor = hydroEdgeFC.Update(pSF, False)
                Dim edgeFeature As IFeature = edgeCursor.NextFeature
                Do While edgeFeature IsNot Nothing
                    Dim pCurve As ICurve = CType(edgeFeature.ShapeCopy, ICurve)
                    ' The end away from the junction tells the catchment the edge runs into.
                    Dim pFar As IPoint = If(CType(pArea, IRelationalOperator).Contains(pCurve.FromPoint), pCurve.ToPoint, pCurve.FromPoint)
                    If pUCatchment IsNot Nothing AndAlso CType(pUCatchment, IRelationalOperator).Contains(pFar) Then
                        If CType(pArea, IRelationalOperator).Contains(pCurve.FromPoint) Then pCurve.ReverseOrientation()
                        edgeFeature.Value(fEdgeFDR.Index) = 2
                        If bForGroup Then
                            lCatID1 = CLng(edgeFeature.Value(fEdgeDrainID.Index))
                            edgeFeature.Value(fEdgeLink.Index) = 1
                        End If
                        edgeCursor.UpdateFeature(edgeFeature)
                    ElseIf pDCatchment IsNot Nothing AndAlso CType(pDCatchment, IRelationalOperator).Contains(pFar) Then
                        If CType(pArea, IRelationalOperator).Contains(pCurve.ToPoint) Then pCurve.ReverseOrientation()
                        edgeFeature.Value(fEdgeFDR.Index) = 1
                        If bForGroup Then
                            lCatID2 = CLng(edgeFeature.Value(fEdgeDrainID.Index))
                            edgeFeature.Value(fEdgeLink.Index) = 1
                        End If
                        edgeCursor.UpdateFeature(edgeFeature)
                    End If
                    If pLink Is Nothing Then
                        pLink = pCurve
                    Else
                        pLink = CType(pLink, ITopologicalOperator).Union(pCurve)
                    End If
                    edgeFeature = edgeCursor.NextFeature
                Loop

                If pLink IsNot Nothing Then
                    ' A link between the same catchments with an equal shape is not added twice.
                    pQF = New QueryFilterClass
                    pQF.WhereClause = "(" & fID1.Name & " = " & lUID & " AND " & fID2.Name & " = " & lDID & ") OR (" &
                                      fID1.Name & " = " & lDID & " AND " & fID2.Name & " = " & lUID & ")"
                    Dim bDupLink As Boolean = False
                    Dim linkCursor As IFeatureCursor = prefLinkFC.Search(pQF, False)
                    Dim linkFeature As IFeature = linkCursor.NextFeature
                    Do While linkFeature IsNot Nothing AndAlso Not bDupLink
                        bDupLink = CType(pLink, IRelationalOperator).Equals(linkFeature.ShapeCopy)
                        linkFeature = linkCursor.NextFeature
                    Loop
                    If Not bDupLink Then
                        Dim linkInsert As IFeatureCursor = prefLinkFC.Insert(True)
                        Dim linkBuffer As IFeatureBuffer = prefLinkFC.CreateFeatureBuffer()
                        linkBuffer.Shape = pLink
                        linkBuffer.Value(fFNID.Index) = lJunctionID
                        linkBuffer.Value(fFlipped.Index) = 0
                        linkBuffer.Value(fID1.Index) = lUID
                        linkBuffer.Value(fID2.Index) = lDID
                        If bForGroup Then
                            linkBuffer.Value(fCat1.Index) = If(lUID = -1, -1, lCatID1)
                            linkBuffer.Value(fCat2.Index) = If(lDID = -1, -1, lCatID2)
                        End If
                        linkInsert.InsertFeature(linkBuffer)
                        linkInsert.Flush()
                        nLinks += 1
                    End If
                End If
                lowFeature = lowCursor.NextFeature
            Loop
            geoUtil.CleanupEditSession(False)
            If messages IsNot Nothing Then messages.AddMessage(nLinks & " link(s) added at lowest junctions.")
            Return True
        Catch ex As Exception
            If geoUtil IsNot Nothing Then
                Try
                    geoUtil.CleanupEditSession(True)
                Catch
                End Try
            End If
            exMessage = ex.ToString
            Return False
        End Try
    End Function
End Class
