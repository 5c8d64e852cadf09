' Computes a time of concentration for each group basin and writes a matching path feature for it.
' For each selected group basin, or every basin when none is selected, the member catchments are
' gathered by GroupID. From each catchment the preferential links are followed downstream to a
' terminal catchment, adding the pipe, channel and concentrated travel times of every link to the
' catchment's own TC. The headstream with the largest total wins: its TC is stored on the group
' basin, and the union of its links with that headstream's longest flow path becomes a new group
' longest-flow-path feature. Inserts run inside an edit session through a buffered cursor, and a
' geoprocessing tool assigns HydroIDs to the new features after the session is closed.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.PRIREFEN.ApFramework

Partial Public Class ArcHydroOp


    ''' <summary>
    ''' Returns a status string: the success text, the cancellation text (also placed in exMessage),
    ''' or the exception text (also placed in exMessage). All five tagged layers and their fields
    ''' are resolved inside the Try, so a missing layer or field comes back as exception text rather
    ''' than being thrown to the caller.
    ''' </summary>
    Public Shared Function ComputeTcForGroupBasin(apLayers As ApLayers, debug As Integer, ByRef trackcancel As ITrackCancel, ByRef messages As IGPMessages, ByRef exMessage As String) As String

        ' The cursors are declared outside the Try so that the Finally block can release whichever
        ' ones are still open after a return or an exception.
        Dim pGpUtil As IGPUtilities2
        Dim pFCatCursor As IFeatureCursor
        Dim pFCGpCur As IFeatureCursor
        Dim pFcstrCurLfp As IFeatureCursor
        Dim pFCurLfp As IFeatureCursor

        Try

            pGpUtil = New GPUtilities
            Dim apLayer As ApLayer
            apLayer = apLayers.GetApLayerByTagName(TagName.GroupBasin)
            Dim pFL As IFeatureLayer
            pFL = apLayer.pLayer
            Dim pFC As IFeatureClass
            pFC = pFL.FeatureClass
            apLayer.Fields.UpdateFieldsIndex(pFC)
            Dim apFldHydroIDgpBasin As ApField
            apFldHydroIDgpBasin = apLayer.Fields.GetApFieldByTagName(TagName.HYDROID)
            Dim apFldTC As ApField
            apFldTC = apLayer.Fields.GetApFieldByTagName(TagName.TC)

            Dim apLayer2 As ApLayer
            apLayer2 = apLayers.GetApLayerByTagName(TagName.Catchment)
            Dim pFC2 As IFeatureClass
            pFC2 = CType(apLayer2.pLayer, IFeatureLayer).FeatureClass
            apLayer2.Fields.UpdateFieldsIndex(pFC2)
            Dim apFldHydroIDcat As ApField
            apFldHydroIDcat = apLayer2.Fields.GetApFieldByTagName(TagName.HYDROID)
            Dim apFldGroupIDcat As ApField
            apFldGroupIDcat = apLayer2.Fields.GetApFieldByTagName(TagName.GROUPID)
            Dim apFldTCcat As ApField
            apFldTCcat = apLayer2.Fields.GetApFieldByTagName(TagName.TC)
            Dim apFldIST As ApField
            apFldIST = apLayer2.Fields.GetApFieldByTagName(TagName.ISTERMINAL)

            Dim apLayer3 As ApLayer
            apLayer3 = apLayers.GetApLayerByTagName(TagName.PreferentialLink)
            Dim pFC3 As IFeatureClass
            pFC3 = CType(apLayer3.pLayer, IFeatureLayer).FeatureClass
            apLayer3.Fields.UpdateFieldsIndex(pFC3)
            Dim apFldTTPipe As ApField
            apFldTTPipe = apLayer3.Fields.GetApFieldByTagName(TagName.TT_PIPE)
            Dim apFldTTChannel As ApField
            apFldTTChannel = apLayer3.Fields.GetApFieldByTagName(TagName.TT_CHANNEL)
            Dim apFldTTConc As ApField
            apFldTTConc = apLayer3.Fields.GetApFieldByTagName(TagName.TT_CONCENTRATED)

            ' In the walk below, FEATUREID1 is matched to the catchment a link leaves. FEATUREID2
            ' gives the next catchment to step to.
            Dim apFldFeatureID As ApField
            apFldFeatureID = apLayer3.Fields.GetApFieldByTagName(TagName.FEATUREID1)
            Dim apFldUpFeatureID As ApField
            apFldUpFeatureID = apLayer3.Fields.GetApFieldByTagName(TagName.FEATUREID2)

            Dim apLayer4 As ApLayer
            apLayer4 = apLayers.GetApLayerByTagName(TagName.LongestFlowPath)
            Dim pFC4 As IFeatureClass
            pFC4 = CType(apLayer4.pLayer, IFeatureLayer).FeatureClass
            apLayer4.Fields.UpdateFieldsIndex(pFC4)
            Dim apFldDrainID As ApField
            apFldDrainID = apLayer4.Fields.GetApFieldByTagName(TagName.DRAINID)


            Dim apLayer5 As ApLayer
            apLayer5 = apLayers.GetApLayerByTagName(TagName.GroupLongestFlowPath)
            Dim pFC5 As IFeatureClass
            pFC5 = CType(apLayer5.pLayer, IFeatureLayer).FeatureClass
            apLayer5.Fields.UpdateFieldsIndex(pFC5)
            Dim apFldDrainIDGP As ApField
            apFldDrainIDGP = apLayer5.Fields.GetApFieldByTagName(TagName.DRAINID)
            Dim apFldTCLfp As ApField
            apFldTCLfp = apLayer5.Fields.GetApFieldByTagName(TagName.TC)

            Dim pTableLFP As ITable, pTableLFPBuffer As IFeatureBuffer
            pTableLFP = pFC5
            Dim pValDrainID As Object
            Dim pFcatGp As IFeature
            Dim pFcat As IFeature
            Dim pFcat2 As IFeature
            Dim pQFilter As IQueryFilter
            Dim pValDrainArea As Object
            Dim pValDrainTCGp As Object
            Dim pValFTid As Object
            Dim lngTot As Long
            Dim pValIST As Object
            Dim pTopOp As ITopologicalOperator
            Dim pGeom As IGeometry
            Dim pStepProgessor As IStepProgressor
            Dim pValTCOutlet As Object
            ' pcatHt maps catchment HydroID to IsTerminal, and htlngp maps it to that catchment's
            ' TC. pGpHt maps each headstream HydroID to a Hashtable of the link OIDs visited on
            ' its walk.
            Dim pcatHt As Hashtable, pGpHt As Hashtable, pValGp As Object
            Dim bHasTerminal As Boolean
            Dim outletCount As Long, lngHeadstream As Long = 0, htlngp As Hashtable
            Dim pDonw As Boolean

            ' The cast fails when trackcancel does not implement IStepProgressor. The exception is
            ' swallowed, so progress display stays off while the cancel checks still run.
            Try
                If Not trackcancel Is Nothing Then
                    pStepProgessor = trackcancel
                End If
            Catch ex As Exception
            End Try

            Dim pSelFeatLayer As IFeatureSelection
            Dim pFselSet As ISelectionSet
            Dim lngFeatSe As Long
            pSelFeatLayer = pFL
            pFselSet = pSelFeatLayer.SelectionSet
            lngFeatSe = pFselSet.Count
            ' With no selection on the layer, an ID-set selection of the whole class is used, so
            ' every group basin is processed.
            If lngFeatSe = 0 Then
                pFselSet = pFC.Select(Nothing, esriSelectionType.esriSelectionTypeIDSet, esriSelectionOption.esriSelectionOptionNormal, Nothing)
            End If
            lngFeatSe = pFselSet.Count

            If Not pStepProgessor Is Nothing Then
                pStepProgessor.MinRange = 0
                pStepProgessor.MaxRange = lngFeatSe * 2
                pStepProgessor.StepValue = 1
                pStepProgessor.Message = "Computing travel time for group basins.."
                pStepProgessor.Position = 0
                pStepProgessor.Show()
            End If
            If Not messages Is Nothing Then
                messages.AddMessage("Computing travel time for group basins..")
            End If
            ' The edit session is opened before the insert cursor, so the deletes and inserts on
            ' the group longest-flow-path class all happen inside it.
            pGpUtil.SetupEditSession(pFC5)
            pFselSet.Search(Nothing, False, pFCGpCur)
            pFcatGp = pFCGpCur.NextFeature
            ' Buffered insert cursor. Rows are flushed in batches of 5000 below, and the rest before
            ' the edits are saved.
            pFCurLfp = pFC5.Insert(True)
            While Not pFcatGp Is Nothing
                If Not trackcancel Is Nothing Then
                    ' Cancellation is checked once per group basin. It aborts the edit session,
                    ' discarding unsaved inserts, and the Finally block still releases the
                    ' cursors.
                    If trackcancel.Continue = False Then
                        exMessage = "Operation cancelled by the user!"
                        pGpUtil.CleanupEditSession(True)
                        Return exMessage
                    End If
                End If
                ' Per-basin state is rebuilt here. pValTCOutlet starts empty so the first
                ' headstream total compared below replaces it.
                pcatHt = New Hashtable
                pGpHt = New Hashtable
                pValTCOutlet = Nothing
                pDonw = False
                bHasTerminal = False
                htlngp = New Hashtable
                pValGp = pFcatGp.Value(apFldHydroIDgpBasin.index)
                If Not IsDBNull(pValGp) Then
                    pQFilter = New QueryFilter
                    ' The GroupID value is concatenated unquoted, so the field and the basin
                    ' HydroID are expected to be numeric.
                    pQFilter.WhereClause = apFldGroupIDcat.Name & " = " & pValGp
                    pFCatCursor = pFC2.Search(pQFilter, False)
                    pFcat = pFCatCursor.NextFeature
                    While Not pFcat Is Nothing
                        pValDrainID = pFcat.Value(apFldHydroIDcat.index)

                        pValIST = pFcat.Value(apFldIST.index)
                        ' Catchments with a null HydroID are skipped entirely, a null IsTerminal
                        ' counts as 0, and a null TC counts as 0. A HydroID repeated within one
                        ' group makes Hashtable.Add throw, which ends the whole run through the
                        ' outer Catch.
                        If Not IsDBNull(pValDrainID) Then
                            If IsDBNull(pValIST) Then
                                pValIST = 0
                            Else
                                If pValIST = 1 Then
                                    bHasTerminal = True
                                End If
                            End If
                            pValDrainTCGp = pFcat.Value(apFldTCcat.index)
                            If IsDBNull(pValDrainTCGp) Then
                                pValDrainTCGp = 0
                            End If
                            pcatHt.Add(CType(pValDrainID, Long), pValIST)
                            htlngp.Add(CType(pValDrainID, Long), pValDrainTCGp)
                        End If
                        pFcat = pFCatCursor.NextFeature
                    End While
                    If Not pFCatCursor Is Nothing Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCatCursor)
                        pFCatCursor = Nothing
                    End If
                    ' A group with no terminal catchment gets no TC and no path feature, but the
                    ' per-basin cleanup below still runs.
                    If bHasTerminal Then
                        ' Every member catchment is tried as a headstream, and its downstream walk
                        ' is traced one link per pass of the Do loop.
                        For Each pValDrainID In pcatHt.Keys
                            lngHeadstream = pValDrainID
                            Dim htlpa As New Hashtable
                            ' The running total starts at the headstream catchment's own TC, read
                            ' from htlngp.
                            pValDrainTCGp = htlngp(pValDrainID)
                            Do Until pDonw
                                ' The walk ends on reaching a terminal catchment before any link
                                ' is queried. A headstream that is itself terminal therefore keeps
                                ' only its own TC and an empty link set.
                                If pcatHt(pValDrainID) = 1 Then
                                    pDonw = True
                                    Exit Do
                                End If
                                pQFilter = New QueryFilter
                                pQFilter.WhereClause = apFldFeatureID.Name & " = " & pValDrainID
                                ' Only the first link whose FEATUREID1 matches is followed; any
                                ' other matching links are ignored.
                                pFcstrCurLfp = pFC3.Search(pQFilter, False)
                                pFcat = pFcstrCurLfp.NextFeature
                                If Not pFcat Is Nothing Then
                                    ' Link OIDs are collected so that the winning path's geometry
                                    ' can be rebuilt later without re-walking.
                                    htlpa.Add(CType(pFcat.OID, Long), CType(pFcat.OID, Long))
                                    pValDrainArea = pFcat.Value(apFldTTPipe.index)
                                    If Not IsDBNull(pValDrainArea) Then
                                        ' Example: headstream A has TC 10, and link A→B has pipe
                                        ' time 2, channel time 3 and a null concentrated time,
                                        ' with B terminal. The total is 10 + 2 + 3 = 15.
                                        pValDrainTCGp += CType(pValDrainArea, Double)
                                    End If
                                    pValDrainArea = pFcat.Value(apFldTTChannel.index)
                                    If Not IsDBNull(pValDrainArea) Then
                                        pValDrainTCGp += CType(pValDrainArea, Double)
                                    End If
                                    pValDrainArea = pFcat.Value(apFldTTConc.index)
                                    If Not IsDBNull(pValDrainArea) Then
                                        pValDrainTCGp += CType(pValDrainArea, Double)
                                    End If
                                    pValFTid = pFcat.Value(apFldUpFeatureID.index)
                                    If Not IsDBNull(pValFTid) Then
                                        ' The walk also stops when the downstream catchment is
                                        ' null or outside this group, so that headstream's total
                                        ' ends there without reaching a terminal.
                                        If pcatHt.ContainsKey(CType(pValFTid, Long)) Then
                                            pValDrainID = CType(pValFTid, Long)
                                        Else
                                            pDonw = True
                                        End If
                                    Else
                                        pDonw = True
                                    End If
                                Else
                                    pDonw = True
                                End If
                                If Not pFcstrCurLfp Is Nothing Then
                                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pFcstrCurLfp)
                                    pFcstrCurLfp = Nothing
                                End If
                            Loop
                            pGpHt.Add(lngHeadstream, htlpa)
                            htlpa = Nothing
                            'GP comparison
                            If pValDrainTCGp > pValTCOutlet Then
                                pValTCOutlet = pValDrainTCGp
                                outletCount = lngHeadstream
                            End If
                            ' pDonw must be cleared here because the Do Until tests it before the
                            ' first pass; otherwise the next headstream would not be walked at
                            ' all.
                            pDonw = False
                        Next

                        Dim htlp2 As New Hashtable
                        Dim ctlp2 As Long = 0
                        ' If outletCount was never assigned for this basin it is still 0, the
                        ' lookup returns Nothing, and no link geometry is built.
                        htlp2 = pGpHt(outletCount)
                        If Not htlp2 Is Nothing Then
                            For Each pValDrainID In htlp2.Keys
                                pFcat = pFC3.GetFeature(CInt(pValDrainID))
                                If ctlp2 = 0 Then
                                    ' The first link shape seeds the topological operator, and
                                    ' each later shape is unioned into the running result.
                                    pTopOp = pFcat.ShapeCopy
                                    pGeom = pTopOp
                                Else
                                    pGeom = pTopOp.Union(pFcat.ShapeCopy)
                                    pTopOp = pGeom
                                End If
                                ctlp2 = ctlp2 + 1
                            Next
                        End If
                        'Find longest flow path
                        pQFilter = New QueryFilter
                        ' The longest flow path is looked up by DRAINID equal to the winning
                        ' headstream's HydroID. It is unioned with the link geometry, or used
                        ' alone when the path has no links.
                        pQFilter.WhereClause = apFldDrainID.Name & " = " & outletCount
                        pFcstrCurLfp = pFC4.Search(pQFilter, False)
                        pFcat2 = pFcstrCurLfp.NextFeature
                        If Not pFcat2 Is Nothing Then
                            If pTopOp Is Nothing Then
                                pGeom = pFcat2.ShapeCopy
                            Else
                                pGeom = pTopOp.Union(pFcat2.ShapeCopy)
                            End If
                        End If
                        If Not pFcstrCurLfp Is Nothing Then
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(pFcstrCurLfp)
                            pFcstrCurLfp = Nothing
                        End If
                        ' The basin TC and the new feature are written only when some geometry was
                        ' produced. Without a link union or a matching longest flow path, this
                        ' basin is left unchanged.
                        If Not pGeom Is Nothing Then
                            pFcatGp.Value(apFldTC.index) = pValTCOutlet
                            pFcatGp.Store()
                            pQFilter = New QueryFilter
                            pQFilter.WhereClause = apFldDrainIDGP.Name & " = " & pFcatGp.Value(apFldHydroIDgpBasin.index)
                            Try
                                ' Existing group paths for this basin are deleted first so that a
                                ' rerun replaces them instead of duplicating them. Any failure of
                                ' the delete is ignored.
                                pTableLFP.DeleteSearchedRows(pQFilter)
                            Catch ex As Exception
                            End Try
                            pFcat2 = Nothing
                            pTableLFPBuffer = pFC5.CreateFeatureBuffer
                            pTableLFPBuffer.Shape = pGeom
                            pTableLFPBuffer.Value(apFldDrainIDGP.index) = pFcatGp.Value(apFldHydroIDgpBasin.index)
                            pTableLFPBuffer.Value(apFldTCLfp.index) = pValTCOutlet
                            ' The shape, DrainID and TC are taken from the winning headstream. The
                            ' feature's HydroID is left for the geoprocessing tool run after the
                            ' loop.
                            pFCurLfp.InsertFeature(pTableLFPBuffer)
                            lngTot = lngTot + 1
                        End If

                    End If

                    ' lngTot counts inserts since the last flush and rises by at most one per
                    ' basin, so the equality test is reached exactly at each batch of 5000.
                    If lngTot = 5000 Then
                        pFCurLfp.Flush()
                        lngTot = 0
                    End If

                    If Not pStepProgessor Is Nothing Then
                        ' The progressor steps once per group basin whose HydroID is not null.
                        pStepProgessor.Step()
                    End If
                    ' Geometry objects are released and set to Nothing on every basin, because the
                    ' pTopOp Is Nothing test above relies on each basin starting without a
                    ' previous basin's union.
                    If Not pGeom Is Nothing Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(pGeom)
                        pGeom = Nothing
                    End If
                    If Not pTopOp Is Nothing Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(pTopOp)
                        pTopOp = Nothing
                    End If
                    pValDrainTCGp = 0
                    pValTCOutlet = 0
                    pcatHt = Nothing
                    pGpHt = Nothing
                    htlngp = Nothing
                    outletCount = 0
                    bHasTerminal = False
                End If
                pFcatGp = pFCGpCur.NextFeature
            End While
            ' This flush writes the final partial batch of fewer than 5000 rows before the edit
            ' session is closed.
            If Not pFCurLfp Is Nothing Then
                pFCurLfp.Flush()
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCurLfp)
                pFCurLfp = Nothing
            End If
            ' CleanupEditSession is called with False on normal completion, while the cancel and
            ' error paths pass True.
            pGpUtil.CleanupEditSession(False)

            If Not pFCGpCur Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCGpCur)
                pFCGpCur = Nothing
            End If
            If Not messages Is Nothing Then
                messages.AddMessage("Assigning HydroID for " & apLayer5.Name)
            End If
            ' AssignHydroID_archydro runs against the group longest-flow-path class with
            ' OVERWRITE_NO after the edit session is closed, which gives the newly inserted
            ' features their HydroIDs.
            Dim GP As New ESRI.ArcGIS.Geoprocessing.GeoProcessor
            Dim pvarRCN As IVariantArray
            pvarRCN = New VarArray
            pvarRCN.Add(apLayer5.FullDataPathFC)
            pvarRCN.Add("OVERWRITE_NO")
            GP.Execute("AssignHydroID_archydro", pvarRCN, trackcancel)
            Return "Computing time of concentration for group basins completed successfully!"
        Catch ex As Exception
            ' Any exception aborts the edit session through CleanupEditSession(True), so no
            ' inserts from this run are kept. The full exception text is returned.
            If Not pGpUtil Is Nothing Then
                pGpUtil.CleanupEditSession(True)

            End If
            exMessage = ex.ToString
            Return ex.ToString
        Finally
            ' The Finally block runs on success, cancellation and error. It pumps messages, forces
            ' collection and finalization of COM wrappers, then releases any cursor not already
            ' released and set to Nothing.
            System.Windows.Forms.Application.DoEvents()
            GC.Collect()
            GC.WaitForPendingFinalizers()
            If Not pFCGpCur Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCGpCur)
                pFCGpCur = Nothing
            End If
            If Not pFcstrCurLfp Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFcstrCurLfp)
                pFcstrCurLfp = Nothing
            End If
            If Not pFCatCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCatCursor)
                pFCatCursor = Nothing
            End If
            If Not pFCurLfp Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCurLfp)
                pFCurLfp = Nothing
            End If
        End Try
    End Function
End Class
