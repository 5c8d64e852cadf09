' Computes watershed parameters for each selected feature of the GlobalWatershed layer, or for
' every feature when nothing is selected, and writes the results back to the features and into
' htParams. For each feature it finds the linked local or global partner when the related-OIDs
' field pairs them. It then locates the cataloging unit polygon under the local watershed's
' centroid. Next it calls ComputeLocalParameters, ExtParametersByFeatureG and, for linked pairs,
' ComputeGlobalParametersInternal in that order, with the pIOArData collection carrying state
' between them. Values are stored inside an edit session, formatted into htParams and added to
' per-feature result XML. Problems for each feature are gathered into one report that is returned
' through sMessage.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports System.IO
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.DataSourcesRaster
Imports System.Runtime.InteropServices
Imports ESRI.PRIREFEN.ApHydro

Partial Public Class ExtractParams

    ''' <summary>
    ''' Returns 20003 when m_sPath does not open as a raster workspace. Returns 20000 when the user
    ''' cancels, either at the no-selection prompt or through trackcancel, and 0 when the loop
    ''' finishes. htParams is both read (WeightParams, SAVEWSHGR, GeoTransformationArea,
    ''' SessionTimeStamp) and written. It is also replaced by the tables returned from ComputeLatLon
    ''' and BuildParamsResultXMLForMultipleFeatures.
    ''' </summary>
    Public Shared Function ComputeGlobalParameters(ByVal ApLayers As ApFramework.ApLayers, ByVal m_sPath As String, ByVal m_ConfigNodeName As String, _
                                               ByVal sTitle As String, ByVal bMap As Boolean, ByRef sMessage As String, ByRef exMessage As String, _
                                               Optional ByVal cApFieldsSorted As ApFramework.ApFields = Nothing, Optional ByVal dataPath As String = "", _
                                               Optional ByVal pMap As IMap = Nothing, Optional ByVal sCustomFunctionNode As String = "", Optional ByVal bSilent As Boolean = False, _
                                               Optional ByRef htParams As Hashtable = Nothing, Optional ByRef messages As IGPMessages = Nothing, Optional ByRef trackcancel As ITrackCancel = Nothing) As Long
        Dim pApUtilsResultData As ApFramework.ApUtilsGen
        Dim pExtGPUtilities As IGPUtilities2
        Dim pSelectedIDs As dCollection
        Dim iSelectedOID As Integer
        ' Set to True when the GlobalWatershed layer and the cataloging unit polygon layer report
        ' different spatial reference names. Each local watershed shape is then projected before
        ' its centroid is tested against the unit polygons.
        Dim isLSepSPFoundInGrid As Boolean
        ' Bag of shared values handed to the helper calls. This method puts LOCALPROJECTION,
        ' GeoTransformationArea, PROGMGR, HUCPOLYLAYER and TempLocation into it, and after each
        ' feature it reads back and clears MSG.
        Dim pIOArData As ApFramework.dCollection
        Dim apParams As ApFramework.dCollection
        ' Running report of per-feature messages. The Finally block appends it to sMessage
        ' whichever way the method exits.
        Dim sFilteredPars As String
        Dim sMSG As String
        Dim pApLayerHUCPoly As ApFramework.ApLayer
        Dim pFtrclsHUCPoly As IFeatureClass
        Dim spRef As ISpatialReference2
        Dim pApLayerHydroPoly As ApFramework.ApLayer
        Dim ipFtrlyrGlobalWatershed As IFeatureLayer
        Dim ipFtrclsGlobalWatershed As IFeatureClass
        Dim globalSPRef As ISpatialReference2
        Dim pApLayerResultFC As ApFramework.ApLayer
        Dim ipPtFeatureRC As IFeatureClass
        Dim pWatershedDrainIDField As ApFramework.ApField
        Dim iPptTableDrainIDFieldIndex As Integer
        Dim iPptTableRchcodeFieldIndex As Integer
        Dim iPptTableMeasureFieldIndex As Integer
        Dim fieldCatNameIndex As Integer
        Dim iHydroIDIndex As Integer
        Dim iDrainIDFieldIndex As Integer
        Dim iGBIndex As Integer
        Dim iRelatedOidsIndex As Integer
        Dim sAllFields As String
        Dim ipFeatureSelection As IFeatureSelection
        Dim ipGBSelectionSet As ISelectionSet
        Dim ipGBEnumIDs As IEnumIDs
        Dim lSelCount As Long
        Dim lTotalFeatureCount As Long
        Dim iCounter As Long
        Dim pTempRasterWorkspace As String
        Dim pGBSearchFtrs As IFeatureCursor
        Dim pGBSearchFtr As IFeature
        Dim pStepProgtor As IStepProgressor
        Dim iTotalStep As Integer
        Dim iTotal As Integer
        Dim pWeightParams As ApFields
        Dim sProcessingMode As String
        Dim bSaveWshGrids As Boolean = False
        Dim sGlobalWtrshdLayerName As String
        Dim sTempGeoFolder As String
        ' Makes sure the Z-unit warning from the helpers is reported only once per run, not once
        ' per feature.
        Dim bZUnitWarningSent As Boolean = False
        Dim strProgressorMessage As String
        ' True when the current feature belongs to a linked local/global pair. The global feature
        ' then gets its own computation instead of a copy of the local values.
        Dim bMixedFieldset As Boolean
        Dim sFeatureMessage As String
        Dim sParamMessage As String
        Dim sLWHydroids As String
        Dim pLocationVar As String
        Dim pTmpFeature As IFeature
        Dim pQueryfil As IQueryFilter
        Dim pFCursorError As IFeatureCursor
        Dim pGBFCursor As IFeatureCursor
        Dim pSpatFilter As ISpatialFilter
        Dim ipFResultFC As IFeatureCursor
        Dim ipFeaturefcGBNodePt As IFeature
        Dim pNStrDic As dCollection
        Dim pKey As Object
        Dim sCUName As String
        Dim bOnLine As Boolean
        Dim dDistFromStart As Double
        Dim dDistFromEnd As Double
        Dim bRightside As Boolean
        Dim pLayerRaster As ApFramework.ApLayer
        Dim pGeoDataset As IGeoDataset
        Dim pRasterProp As IRasterProps
        Dim oWFParam As WshParam
        Dim pApField As ApFramework.ApField
        Dim sPrjFieldName As String
        Dim oDrainID As Object
        Dim sMessageLSEP As String
        Dim sMsgGlobalParams As String
        Dim bHasError As Boolean

        Try

            pApUtilsResultData = New ApFramework.ApUtilsGen
            pExtGPUtilities = New GPUtilities
            pSelectedIDs = New dCollection
            isLSepSPFoundInGrid = False
            pIOArData = New dCollection
            sFilteredPars = ""
            sMSG = ""
            ' This check runs before the edit session starts, so the early return needs no
            ' CleanupEditSession.
            If CType(pApUtilsResultData.OpenRasterWorkspace(m_sPath), IWorkspace) Is Nothing Then
                exMessage = "Invalid datapath " & m_sPath & "."
                Return 20003
            End If

            'Check if GlobalWatershed is projected, if yes, check whether or not it has the same projection with CU polygon layer.  If yes, project it to LSEP
            pApLayerHUCPoly = ApLayers.GetApLayerByTagName("CUPolygon")
            ' Falls back to a layer tagged HUCPoly. If neither tag resolves, the next line raises
            ' and the outer Catch reports it.
            If pApLayerHUCPoly Is Nothing Then
                pApLayerHUCPoly = ApLayers.GetApLayerByTagName("HUCPoly")
            End If
            pFtrclsHUCPoly = CType(pApLayerHUCPoly.pLayer, IFeatureLayer).FeatureClass
            spRef = CType(pFtrclsHUCPoly, IGeoDataset).SpatialReference
            ' The GlobalWatershed layer is required: its feature class is both the source of the
            ' features to process and the target of the written parameter values.
            pApLayerHydroPoly = ApLayers.GetApLayerByTagName("GlobalWatershed")
            ipFtrlyrGlobalWatershed = CType(pApLayerHydroPoly.pLayer, IFeatureLayer)
            ipFtrclsGlobalWatershed = ipFtrlyrGlobalWatershed.FeatureClass

            ' Any failure while reading either spatial reference is ignored. That leaves
            ' isLSepSPFoundInGrid False, so no projection happens later.
            Try
                globalSPRef = CType(ipFtrclsGlobalWatershed, IGeoDataset).SpatialReference
                If Not globalSPRef Is Nothing And Not spRef Is Nothing Then
                    ' The comparison uses only the names of the two references. On a difference,
                    ' the cataloging unit reference is stored under LOCALPROJECTION so the helpers
                    ' can use it.
                    If globalSPRef.Name <> spRef.Name Then
                        isLSepSPFoundInGrid = True
                        pIOArData = New dCollection
                        pIOArData.Add(spRef, "LOCALPROJECTION")
                    End If
                End If
            Catch ex As Exception

            End Try

            ' The watershed point layer is optional. Its field indexes are used only later, to
            ' look up PNTOID, REACHCODE and Measure by drain ID.
            pApLayerResultFC = ApLayers.GetApLayerByTagName("GlobalWatershedPoint")
            If Not pApLayerResultFC Is Nothing Then
                ipPtFeatureRC = CType(pApLayerResultFC.pLayer, IFeatureLayer).FeatureClass
                ApConfigBasic.HashtableAddValue(htParams, "GlobalWatershedPoint", pApLayerResultFC.Name, True)
                pWatershedDrainIDField = pApLayerResultFC.Fields.GetApFieldByTagName("DRAINID")
                Dim pReachcodeField As ApFramework.ApField = pApLayerResultFC.Fields.GetApFieldByTagName("REACHCODE")
                Dim pMeasureField As ApFramework.ApField = pApLayerResultFC.Fields.GetApFieldByTagName("Measure")
                iPptTableDrainIDFieldIndex = ipPtFeatureRC.FindField(pWatershedDrainIDField.Name)
                iPptTableRchcodeFieldIndex = ipPtFeatureRC.FindField(pReachcodeField.Name)
                iPptTableMeasureFieldIndex = ipPtFeatureRC.FindField(pMeasureField.Name)
            End If


            ' The layer collection travels through htParams to ComputeLocalParameters and the
            ' other calls that receive htParams.
            ApConfigBasic.HashtableAddValue(htParams, "TARGETLAYERS", ApLayers, True)
            Dim pAPField1 As ApFramework.ApField
            ' Index of the cataloging unit name. That name becomes sCUName and selects the
            ' per-unit data subfolder under m_sPath.
            pAPField1 = pApLayerHUCPoly.Fields.GetApFieldByTagName("NAME")
            fieldCatNameIndex = pFtrclsHUCPoly.FindField(pAPField1.Name)


            Dim pAPHydroIDField As ApFramework.ApField
            ' Field names are resolved from configured tags, so a missing tag leaves Nothing and
            ' the .Name access raises. FindField returns -1 for an absent name. The later checks
            ' on iRelatedOidsIndex and iDrainIDFieldIndex treat -1 as meaning no linking is
            ' possible.
            pAPHydroIDField = pApLayerHydroPoly.Fields.GetApFieldByTagName("HYDROID")
            Dim pAPDrainIDField As ApFramework.ApField
            pAPDrainIDField = pApLayerHydroPoly.Fields.GetApFieldByTagName("DRAINID")
            Dim pAPGlbWshd As ApFramework.ApField
            pAPGlbWshd = pApLayerHydroPoly.Fields.GetApFieldByTagName("GLOBALWSHD")
            Dim pAPRltOiId As ApFramework.ApField
            pAPRltOiId = pApLayerHydroPoly.Fields.GetApFieldByTagName(WSHRELATEDOIDS)
            iHydroIDIndex = ipFtrclsGlobalWatershed.FindField(pAPHydroIDField.Name)
            iDrainIDFieldIndex = ipFtrclsGlobalWatershed.FindField(pAPDrainIDField.Name)
            iGBIndex = ipFtrclsGlobalWatershed.FindField(pAPGlbWshd.Name)
            iRelatedOidsIndex = ipFtrclsGlobalWatershed.FindField(pAPRltOiId.Name)

            ' An empty collection keeps the loops below safe when no fields are requested. Its
            ' Count of 0 then skips the parameter computation, but the drain ID, point and XML
            ' steps still run.
            If cApFieldsSorted Is Nothing Then
                cApFieldsSorted = New ApFields
            End If
            If Not cApFieldsSorted Is Nothing Then
                ' Builds a comma list of field names. For example, URBNLCD01 followed by IMPNLCD01
                ' gives "URBNLCD01,IMPNLCD01", which is the exact string tested when results are
                ' written to htParams; the list is also passed to the XML builder.
                For Each pARFields As ApFramework.ApField In cApFieldsSorted.Values
                    If sAllFields = "" Then
                        sAllFields = pARFields.Name
                    Else
                        sAllFields = sAllFields & "," & pARFields.Name
                    End If
                Next
            End If

            '********
            pExtGPUtilities.SetupEditSession(ipFtrclsGlobalWatershed)
            ipFeatureSelection = CType(ipFtrlyrGlobalWatershed, IFeatureSelection)
            ipGBSelectionSet = ipFeatureSelection.SelectionSet
            lSelCount = ipGBSelectionSet.Count
            pTempRasterWorkspace = RasterHelper.GetTempRasterWorkspace("")
            ' With no selection the whole feature class is processed. In map mode the user may
            ' cancel at the prompt instead, which returns 20000.
            If lSelCount = 0 Then
                If bMap Then
                    If MsgBox("No feature is selected in layer " & _
                               ipFtrclsGlobalWatershed.AliasName & _
                               vbCrLf & "The selected parameter(s) will be calculated for each feature.", MsgBoxStyle.OkCancel) = MsgBoxResult.Cancel Then
                        pExtGPUtilities.CleanupEditSession(True)
                        Return 20000
                    Else
                        pGBSearchFtrs = ipFtrclsGlobalWatershed.Search(Nothing, False)

                    End If
                Else
                    pGBSearchFtrs = ipFtrclsGlobalWatershed.Search(Nothing, False)

                End If
                lTotalFeatureCount = ipFtrclsGlobalWatershed.FeatureCount(Nothing)
            Else
                ' With a selection, the cursor covers only the selected rows. Their OIDs are kept
                ' in pSelectedIDs so that a partner global watershed is used only if it is also
                ' selected.
                lTotalFeatureCount = lSelCount
                ipGBSelectionSet.Refresh()
                ipGBSelectionSet.Search(Nothing, False, pGBSearchFtrs)
                ipGBEnumIDs = ipGBSelectionSet.IDs
                ipGBEnumIDs.Reset()
                For iCounter = 1 To ipGBSelectionSet.Count
                    iSelectedOID = ipGBEnumIDs.Next()
                    pSelectedIDs.Add(iSelectedOID, iSelectedOID)
                Next
            End If
            ''
            If Not trackcancel Is Nothing Then
                Try
                    pStepProgtor = CType(trackcancel, IStepProgressor)
                Catch

                End Try
            End If
            ' Progress advances once every iTotalStep features over a range of iTotal positions.
            ' For 2500 features the step is 25 over a range of 100; for 250 it is 25 over 10; for
            ' 40 it is 1 over 40. Without a progressor the step stays 1, so cancellation is
            ' checked on every feature.
            iTotalStep = 1
            iTotal = 100
            If Not pStepProgtor Is Nothing Then
                If lTotalFeatureCount > 1000 Then
                    iTotalStep = lTotalFeatureCount / 100
                    iTotal = 100
                ElseIf lTotalFeatureCount > 100 Then
                    iTotalStep = lTotalFeatureCount / 10
                    iTotal = 10
                Else
                    iTotalStep = 1
                    iTotal = lTotalFeatureCount
                End If
                pStepProgtor.MinRange = 0
                pStepProgtor.MaxRange = iTotal
                pStepProgtor.StepValue = 1
                pStepProgtor.Message = "Computing global parameters..."
                pStepProgtor.Position = 0
                pStepProgtor.Show()
            End If
            ' Optional weight parameters are merged into the argument list, but only for linked
            ' pairs.
            pWeightParams = ApConfigBasic.HashtableGetValue(htParams, "WeightParams", Nothing, True)
            sProcessingMode = ApConfigBasic.HashtableGetString(htParams, "SAVEWSHGR", "")
            ' Only the exact string "1" enables the use of saved watershed grids.
            If sProcessingMode = "1" Then
                bSaveWshGrids = True
            Else
                bSaveWshGrids = False
            End If
            If bSaveWshGrids Then
                ' The grid folder sits beside the watershed workspace and is named Temp plus the
                ' workspace name without its extension; for a workspace hydro.gdb it is Temphydro
                ' in the same directory. If that folder does not exist the name is cleared and no
                ' saved grids are used.
                sGlobalWtrshdLayerName = CType(ipFtrclsGlobalWatershed, IDataset).Workspace.PathName
                sTempGeoFolder = "Temp" & System.IO.Path.GetFileNameWithoutExtension(sGlobalWtrshdLayerName)
                sGlobalWtrshdLayerName = System.IO.Path.GetDirectoryName(sGlobalWtrshdLayerName) & "\" & sTempGeoFolder
                If Not Directory.Exists(sGlobalWtrshdLayerName) Then
                    sGlobalWtrshdLayerName = ""
                End If
            End If

            ' iCounter now counts processed cursor rows for progress reporting.
            ' pLCalculatedGlobalWatersheds records the OIDs already handled, so a pair member
            ' computed together with its partner is skipped when the cursor later reaches it.
            iCounter = 0
            Dim pLCalculatedGlobalWatersheds As dCollection = New dCollection
            pGBSearchFtr = pGBSearchFtrs.NextFeature
            Do While Not pGBSearchFtr Is Nothing
                iCounter = iCounter + 1
                If Not trackcancel Is Nothing Then
                    ' Cancellation is polled only on progress boundaries.
                    If iCounter Mod iTotalStep = 0 Then
                        If trackcancel.Continue = False Then
                            exMessage = "Operation cancelled by the user!"
                            pExtGPUtilities.CleanupEditSession(True)
                            Return 20000
                        End If
                        If Not pStepProgtor Is Nothing Then
                            strProgressorMessage = "Processing feature " & iCounter & " of " & lTotalFeatureCount & "..."
                            pStepProgtor.Message = strProgressorMessage
                            pStepProgtor.Step()
                        End If
                    End If
                End If
                ' Both feature references start as the cursor feature. They differ only when a
                ' linked partner is found below.
                bMixedFieldset = False
                sFeatureMessage = ""
                Dim pGBFeature As IFeature = pGBSearchFtr
                Dim pLWFeature As IFeature = pGBSearchFtr
                pLocationVar = ""
                ' An OID that was already handled skips the whole computation and goes straight to
                ' WriteErrorMessage, which only flushes messages.
                If pLCalculatedGlobalWatersheds.GetValueString(pGBSearchFtr.OID, "") = "" Then
                    pLCalculatedGlobalWatersheds.Add(pGBSearchFtr.OID, pGBSearchFtr.OID)
                    ' A non-empty related-OIDs value marks a linked feature. GLOBALWSHD = 1 means
                    ' the cursor feature is the global one, and its local partner is fetched by
                    ' OID. Otherwise the cursor feature is local, and its global partner is
                    ' fetched through DRAINID.
                    If iRelatedOidsIndex > -1 Then
                        If "" & pGBSearchFtr.Value(iRelatedOidsIndex) <> "" Then
                            If pGBSearchFtr.Value(iGBIndex) = 1 Then
                                bMixedFieldset = True
                                pGBFeature = pGBSearchFtr
                                pQueryfil = New QueryFilter
                                ' The related-OIDs value is concatenated as it stands, so a value
                                ' of 42 gives the clause "<OID field> = 42".
                                pQueryfil.WhereClause = ipFtrclsGlobalWatershed.OIDFieldName & " = " & pGBSearchFtr.Value(iRelatedOidsIndex) & ""
                                pFCursorError = ipFtrclsGlobalWatershed.Search(pQueryfil, False)
                                pLWFeature = pFCursorError.NextFeature
                                ' A missing partner is recorded as a feature message. The code
                                ' then jumps to the message flush, skipping all computation for
                                ' this feature.
                                If pLWFeature Is Nothing Then
                                    sFeatureMessage = "There is no local watershed with OID=" & pGBSearchFtr.Value(iRelatedOidsIndex) & " for GlobalWatershed OID=" & pGBSearchFtr.OID & "."
                                    GoTo WriteErrorMessage
                                End If
                                ''clean
                                If Not pFCursorError Is Nothing Then
                                    Marshal.ReleaseComObject(pFCursorError)
                                    pFCursorError = Nothing
                                End If
                                ' The partner is marked as handled so it is not computed a second
                                ' time. sLWHydroids is read from the local feature and later
                                ' passed to ComputeGlobalParametersInternal.
                                pLCalculatedGlobalWatersheds.Add(pLWFeature.OID, pLWFeature.OID)
                                sLWHydroids = pLWFeature.Value(iRelatedOidsIndex)

                            Else
                                If "" & pGBSearchFtr.Value(iDrainIDFieldIndex) <> "" Then
                                    pQueryfil = New QueryFilter
                                    ' Looks up the global feature whose HYDROID equals this local
                                    ' feature's DRAINID. For example, DRAINID 17 gives "<HYDROID
                                    ' field> = 17 and <GLOBALWSHD field> = 1 ".
                                    pQueryfil.WhereClause = pAPHydroIDField.Name & " = " & pGBSearchFtr.Value(iDrainIDFieldIndex) & " and " & pAPGlbWshd.Name & " = 1 "
                                    pGBFCursor = ipFtrclsGlobalWatershed.Search(pQueryfil, False)
                                    pTmpFeature = pGBFCursor.NextFeature
                                    If Not pTmpFeature Is Nothing Then
                                        ' Under a selection, a global partner outside the
                                        ' selection is discarded. The local feature is then
                                        ' processed on its own, with bMixedFieldset left False.
                                        If lSelCount <> 0 Then
                                            If "" & pSelectedIDs.GetValueString(pTmpFeature.OID, "") = "" Then
                                                pTmpFeature = Nothing
                                            End If
                                        End If
                                    End If
                                    If Not pTmpFeature Is Nothing Then
                                        bMixedFieldset = True
                                        pGBFeature = pTmpFeature
                                        ' Here pLWFeature is still the cursor feature, so
                                        ' sLWHydroids comes from the local watershed itself.
                                        sLWHydroids = pLWFeature.Value(iRelatedOidsIndex)
                                        pLCalculatedGlobalWatersheds.Add(pGBFeature.OID, pGBFeature.OID)
                                    End If
                                    ''Clean
                                    If Not pGBFCursor Is Nothing Then
                                        Marshal.ReleaseComObject(pGBFCursor)
                                        pGBFCursor = Nothing
                                    End If
                                    If Not pQueryfil Is Nothing Then
                                        Marshal.ReleaseComObject(pQueryfil)
                                        pQueryfil = Nothing
                                    End If
                                End If
                            End If
                        End If
                    End If
                    pSpatFilter = New SpatialFilter
                    Dim pGeoX As IGeometry
                    ' The location is always taken from the local watershed's shape copy, so
                    ' projecting it does not alter the stored feature.
                    pGeoX = pLWFeature.ShapeCopy
                    '''project feature if needed
                    Dim sOutSR As String = ApConfigBasic.HashtableGetString(htParams, "GeoTransformationArea", "")
                    pIOArData.SetValue(sOutSR, "GeoTransformationArea")

                    ' Projects into the cataloging unit polygons' spatial reference so the
                    ' centroid can be tested against those polygons.
                    If isLSepSPFoundInGrid Then
                        Dim sError As String = ""
                        pGeoX = ApHydro.GeometryHelper.projectGeo(pGeoX, spRef, sOutSR, sError)
                    End If

                    Dim pArea As IArea
                    Dim pIGeo As IPoint
                    Dim dCentroidPoint As IPoint
                    Dim pMovedPoint As IPoint
                    Dim oneToOneWS As Boolean
                    ' The shape is used as both IArea and ICurve, so it has to be a polygon.
                    pArea = pGeoX
                    pIGeo = pArea.Centroid
                    dCentroidPoint = pArea.Centroid
                    pNStrDic = New dCollection
                    oneToOneWS = True
                    ' A centroid can fall outside a concave or multipart polygon. In that case it
                    ' is replaced by the nearest point on the polygon's boundary, and oneToOneWS
                    ' records that the point was moved.
                    If CType(pGeoX, IRelationalOperator).Disjoint(CType(pIGeo, IGeometry)) Then
                        oneToOneWS = False
                        pMovedPoint = New Point
                        CType(pGeoX, ICurve).QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pIGeo, bOnLine, pMovedPoint, dDistFromStart, dDistFromEnd, bRightside)
                        pIGeo = pMovedPoint
                    End If
                    ' Collects the names of all cataloging unit polygons that intersect the point.
                    pSpatFilter.Geometry = CType(pIGeo, IGeometry)
                    pSpatFilter.GeometryField = "SHAPE"
                    pSpatFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                    ipFResultFC = pFtrclsHUCPoly.Search(pSpatFilter, False)
                    ipFeaturefcGBNodePt = ipFResultFC.NextFeature
                    ' If no unit intersects the point, or a unit has a null name, this feature
                    ' stops with a parameter message.
                    If ipFeaturefcGBNodePt Is Nothing Then
                        sParamMessage = "Could not find the corresponding Cataloging Unit Polygon!"
                        GoTo WriteErrorMessage
                    Else
                        Do While Not ipFeaturefcGBNodePt Is Nothing
                            If IsDBNull(ipFeaturefcGBNodePt.Value(fieldCatNameIndex)) Then
                                sParamMessage = "Name field is null for HUCPoly " & ipFeaturefcGBNodePt.OID() & "."
                                GoTo WriteErrorMessage
                            Else
                                pNStrDic.Add(ipFeaturefcGBNodePt.Value(fieldCatNameIndex), ipFeaturefcGBNodePt.Value(fieldCatNameIndex))
                                ipFeaturefcGBNodePt = ipFResultFC.NextFeature
                            End If
                        Loop
                    End If
                    ''clean
                    If Not ipFResultFC Is Nothing Then
                        Marshal.ReleaseComObject(ipFResultFC)
                        ipFResultFC = Nothing
                    End If
                    If Not pSpatFilter Is Nothing Then
                        Marshal.ReleaseComObject(pSpatFilter)
                        pSpatFilter = Nothing
                    End If
                    ' A moved point on a shared boundary can touch several units. The unit
                    ' containing the original centroid, which lies outside the watershed, is
                    ' removed, leaving the other unit or units.
                    If pNStrDic.Count > 1 And oneToOneWS = False Then
                        pSpatFilter = New SpatialFilter
                        pSpatFilter.Geometry = CType(dCentroidPoint, IGeometry)
                        pSpatFilter.GeometryField = "SHAPE"
                        pSpatFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                        ipFResultFC = pFtrclsHUCPoly.Search(pSpatFilter, False)
                        ipFeaturefcGBNodePt = ipFResultFC.NextFeature
                        If ipFeaturefcGBNodePt Is Nothing Then
                            sParamMessage = "Could not find the corresponding Cataloging Unit Polygon!"
                            GoTo WriteErrorMessage
                        Else
                            pNStrDic.RemoveByKey(ipFeaturefcGBNodePt.Value(fieldCatNameIndex))
                        End If
                        ''clean
                        If Not ipFResultFC Is Nothing Then
                            Marshal.ReleaseComObject(ipFResultFC)
                            ipFResultFC = Nothing
                        End If

                        If Not pSpatFilter Is Nothing Then
                            Marshal.ReleaseComObject(pSpatFilter)
                            pSpatFilter = Nothing
                        End If
                    End If
                    ' The last key that remains becomes sCUName. If several units are still left,
                    ' the last one returned by ReturnKeys is used.
                    For Each pKey In pNStrDic.ReturnKeys
                        sCUName = pKey
                    Next
                    ' A blank unit name skips both the computation and the output steps, so only
                    ' this message is reported for the feature.
                    If sCUName = "" Then
                        sParamMessage = "Null value found for " & pAPField1.Name & " in " & pApLayerHUCPoly.Name
                    Else
                        If cApFieldsSorted.Count > 0 Then
                            If m_sPath <> "" Then
                                ' Ensures a trailing backslash so that m_sPath & sCUName forms the
                                ' per-unit folder. For example, a path ending in data becomes
                                ' data\ and the unit folder becomes data\<unit name>.
                                m_sPath = IIf(Right(m_sPath, 1) = "\", m_sPath, m_sPath & "\")
                            End If

                            Dim aArgCollection As ApFields
                            aArgCollection = New ApFields
                            ' For linked pairs with weight parameters, the arguments are a new
                            ' collection holding the requested fields plus the weight fields,
                            ' keyed by TagName. Otherwise aArgCollection is cApFieldsSorted
                            ' itself. In both cases it holds the same ApField objects, so the
                            ' write-back loop over cApFieldsSorted sees any values set by the
                            ' helpers.
                            If bMixedFieldset And ((Not pWeightParams Is Nothing) AndAlso (pWeightParams.Count > 0)) Then
                                For Each pRAPField As ApFramework.ApField In cApFieldsSorted.Values
                                    aArgCollection.Add(pRAPField, pRAPField.TagName)
                                Next
                                For Each pRAPField As ApFramework.ApField In pWeightParams.Values
                                    aArgCollection.Add(pRAPField, pRAPField.TagName)
                                Next
                            Else
                                aArgCollection = cApFieldsSorted
                            End If

                            ' Prepares the local computation for this unit. apParams, which is
                            ' iterated right after, is assigned only through this call.
                            ' sParamMessage may come back carrying problems.
                            ComputeLocalParameters(aArgCollection, m_ConfigNodeName, pMap, pGBFeature, pLWFeature, pApLayerHydroPoly, _
                                                  pApLayerHUCPoly, sParamMessage, pIOArData, apParams, m_sPath, sCUName, messages, htParams, ApLayers)
                            ' The program manager and the unit polygon layer are placed in
                            ' pIOArData for the extraction calls.
                            pIOArData.SetValue(ApConfigWork.apProgMgr, "PROGMGR")
                            pIOArData.SetValue(pApLayerHUCPoly, "HUCPOLYLAYER")
                            Dim sTempLocation As String
                            ' The temp folder is the configured TempLocation plus a
                            ' SessionTimeStamp subfolder taken from htParams. If it is unset or
                            ' cannot be created, the temporary raster workspace is used instead.
                            sTempLocation = ApConfigWork.apProgMgr.GetProgramParam(m_ConfigNodeName, "TempLocation", "")
                            If sTempLocation <> "" Then
                                sTempLocation = IIf(Right(sTempLocation, 1) = "\", sTempLocation, sTempLocation & "\")
                                sTempLocation = sTempLocation & ApConfigBasic.HashtableGetString(htParams, "SessionTimeStamp", "")
                            End If

                            If sTempLocation <> "" Then
                                If Not Directory.Exists(sTempLocation) Then
                                    Try
                                        Directory.CreateDirectory(sTempLocation)
                                    Catch ex As Exception
                                        sTempLocation = ""
                                    End Try
                                End If
                            End If
                            If sTempLocation = "" Then
                                sTempLocation = RasterHelper.GetTempRasterWorkspace("")
                            End If
                            pIOArData.SetValue(sTempLocation, "TempLocation")

                            Dim dRasterCellResolution As Double
                            dRasterCellResolution = 0
                            Dim pDefaultRaster As IRaster
                            Dim pDefaultRasterDataset As IRasterDataset
                            Try
                                ' The zonalraster layer is optional. A failed lookup is ignored,
                                ' and the choice of default raster is then left to the parameter
                                ' rasters.
                                pLayerRaster = ApLayers.Item("zonalraster")
                            Catch ex As Exception

                            End Try
                            If Not pLayerRaster Is Nothing Then

                                ''region and polygon
                                pDefaultRasterDataset = pApUtilsResultData.OpenRasterDataset(pLayerRaster.Name, m_sPath & sCUName, Nothing)
                                If pDefaultRasterDataset Is Nothing Then
                                    pDefaultRasterDataset = pApUtilsResultData.OpenRasterDataset(pLayerRaster.Name, m_sPath, Nothing)
                                End If
                                If Not pDefaultRasterDataset Is Nothing Then
                                    pGeoDataset = CType(pDefaultRasterDataset.CreateDefaultRaster, IGeoDataset)
                                    pRasterProp = CType(pGeoDataset, IRasterProps)
                                    dRasterCellResolution = pRasterProp.MeanCellSize.X
                                    pDefaultRaster = CType(pGeoDataset, IRaster)
                                End If
                            End If
                            ' Each parameter raster is checked against the unit polygons' spatial
                            ' reference by name. On a mismatch the parameter is reported and
                            ' marked not required, which keeps it out of the write-back loop. The
                            ' finest raster then becomes the default: with a zonal raster of 30
                            ' and parameter rasters of 10 and 90, the resolution ends at 10 and
                            ' pDefaultRaster is the 10 raster.
                            For Each pKey In apParams.ReturnKeys
                                oWFParam = apParams.GetValue(pKey)
                                If Not oWFParam.pRaster Is Nothing Then
                                    pGeoDataset = CType(oWFParam.pRaster, ESRI.ArcGIS.Geodatabase.IGeoDataset)
                                    pRasterProp = CType(pGeoDataset, ESRI.ArcGIS.DataSourcesRaster.IRasterProps)
                                    If Not pRasterProp Is Nothing Then
                                        If Not pRasterProp.SpatialReference Is Nothing Then
                                            If Not spRef Is Nothing Then
                                                If spRef.Name <> pRasterProp.SpatialReference.Name Then
                                                    If sParamMessage <> "" Then
                                                        sParamMessage = sParamMessage & vbCrLf & "Input raster set for parameter " & pKey & _
                                                            " does not not match the projection of " & pFtrclsHUCPoly.AliasName & ". This parameter cannot be computed."
                                                    Else
                                                        sParamMessage = "Input raster set for parameter " & pKey & _
                                                            " does not not match the projection of " & pFtrclsHUCPoly.AliasName & ". This parameter cannot be computed."

                                                    End If
                                                    pApField = cApFieldsSorted.GetApFieldByName(pKey)
                                                    pApField.Required = False
                                                End If
                                            End If
                                        End If
                                    End If
                                    If dRasterCellResolution = 0 Then
                                        dRasterCellResolution = pRasterProp.MeanCellSize.X
                                        pDefaultRaster = CType(pGeoDataset, IRaster)
                                    ElseIf (dRasterCellResolution > pRasterProp.MeanCellSize.X) Then
                                        dRasterCellResolution = pRasterProp.MeanCellSize.X
                                        pDefaultRaster = CType(pGeoDataset, IRaster)
                                    End If
                                End If
                            Next
                            ' A saved grid folder for this watershed, named WshGeo followed by its
                            ' numeric HYDROID, is passed on only if it exists. Otherwise
                            ' pLocationVar stays empty.
                            If sGlobalWtrshdLayerName <> "" Then
                                If ipFtrclsGlobalWatershed.FindField("HYDROID") > -1 Then
                                    sPrjFieldName = "" & pLWFeature.Value(ipFtrclsGlobalWatershed.FindField("HYDROID"))
                                    If IsNumeric(sPrjFieldName) Then
                                        pLocationVar = sGlobalWtrshdLayerName & "\WshGeo" & sPrjFieldName
                                        If Not Directory.Exists(pLocationVar) Then
                                            pLocationVar = ""
                                        End If
                                    End If
                                End If
                            End If
                            Dim VLWshdParamsOp As New ExtractParams
                            ' Extracts the parameter values for the local watershed, using the
                            ' finest raster as the default. The values are read below from the
                            ' same field objects.
                            VLWshdParamsOp.ExtParametersByFeatureG(pLWFeature, pDefaultRaster, aArgCollection, sMSG, apParams, pIOArData, _
                                                                            messages, Nothing, pLocationVar)
                            Dim apUnitsParam As ApFramework.ApField
                            Dim pDerivedFields As ApFramework.ApFields
                            Dim fieldIndex As Integer
                            Dim bIsTagFound As Boolean
                            ' Writes each required field to the feature field with the same name
                            ' or alias. A field that has a DerivedParams layer writes its derived
                            ' fields instead. The field itself is written only when none of its
                            ' derived fields exists on the feature. Blank values are stored as
                            ' DBNull.
                            For Each pApField In cApFieldsSorted.Values
                                bIsTagFound = False
                                If pApField.Required = True Then
                                    If Not pApField.ApLayers Is Nothing Then
                                        If Not pApField.ApLayers.GetApLayerByTagName("DerivedParams") Is Nothing Then
                                            pDerivedFields = pApField.ApLayers.GetApLayerByTagName("DerivedParams").Fields
                                            If Not pDerivedFields Is Nothing Then
                                                For Each apUnitsParam In pDerivedFields.Values
                                                    fieldIndex = pLWFeature.Fields.FindField(apUnitsParam.Name)
                                                    If fieldIndex < 0 Then
                                                        fieldIndex = pLWFeature.Fields.FindField(apUnitsParam.AliasName)
                                                    End If
                                                    If fieldIndex >= 0 Then
                                                        bIsTagFound = True
                                                        If Trim(apUnitsParam.Value) & "" = "" Then
                                                            apUnitsParam.Required = False
                                                            pLWFeature.Value(fieldIndex) = System.DBNull.Value
                                                        Else
                                                            pLWFeature.Value(fieldIndex) = apUnitsParam.Value
                                                        End If
                                                        pLWFeature.Store()
                                                        ' For an unlinked feature, pGBFeature and pLWFeature
                                                        ' are the same cursor feature. For a linked pair,
                                                        ' the global feature is left to
                                                        ' ComputeGlobalParametersInternal.
                                                        If bMixedFieldset = False Then
                                                            If Trim(apUnitsParam.Value) & "" = "" Then
                                                                pGBFeature.Value(fieldIndex) = System.DBNull.Value
                                                            Else
                                                                pGBFeature.Value(fieldIndex) = apUnitsParam.Value
                                                            End If
                                                            pGBFeature.Store()
                                                        End If

                                                    End If
                                                Next
                                            End If
                                        End If
                                    End If
                                    If bIsTagFound = False Then
                                        fieldIndex = pLWFeature.Fields.FindField(pApField.Name)
                                        If fieldIndex < 0 Then
                                            fieldIndex = pLWFeature.Fields.FindField(pApField.AliasName)
                                        End If
                                        If fieldIndex >= 0 Then
                                            If Trim(pApField.Value) & "" = "" Then
                                                pApField.Required = False
                                                pLWFeature.Value(fieldIndex) = System.DBNull.Value
                                            Else
                                                pLWFeature.Value(fieldIndex) = pApField.Value
                                            End If
                                            pLWFeature.Store()
                                            If bMixedFieldset = False Then
                                                If Trim(pApField.Value) & "" = "" Then
                                                    pGBFeature.Value(fieldIndex) = System.DBNull.Value
                                                Else
                                                    pGBFeature.Value(fieldIndex) = pApField.Value
                                                End If
                                                pGBFeature.Store()
                                            End If
                                            pApField.Required = True
                                        End If
                                    End If
                                End If
                            Next pApField
                            ' Both features are stored before ComputeGlobalParametersInternal
                            ' runs, so the local values are persisted before the global
                            ' computation.
                            pLWFeature.Store()
                            pGBFeature.Store()
                            If bMixedFieldset Then

                                If Not pGBFeature Is Nothing Then
                                    bHasError = ComputeGlobalParametersInternal(ApConfigWork.apProgMgr, cApFieldsSorted, m_ConfigNodeName, pGBFeature, pLWFeature, sLWHydroids, pFtrclsHUCPoly, _
                                    pApLayerHydroPoly, pApLayerHUCPoly, sParamMessage, pIOArData)
                                End If
                            End If
                        End If

                        ' A field is output when it is required, or when the requested set is
                        ' exactly URBNLCD01 and IMPNLCD01 and the field is one of them; this works
                        ' because VB's And binds tighter than Or. Numeric values are formatted
                        ' with the field's FORMAT parameter, and anything else is output as an
                        ' empty string.
                        For Each pOutField As ApFramework.ApField In cApFieldsSorted.Values
                            If pOutField.Required = True Or sAllFields = "URBNLCD01,IMPNLCD01" And (UCase(Trim(pOutField.TagName)) = "URBNLCD01" Or UCase(Trim(pOutField.TagName)) = "IMPNLCD01") Then
                                Dim ValNew As String = ""
                                Dim FormatLCD As String
                                Dim pParamCol As dCollection
                                If Not pOutField Is Nothing Then
                                    pParamCol = pOutField.GetAdditionalParams
                                    If Not pParamCol Is Nothing Then FormatLCD = pParamCol.GetValueString("FORMAT", "")
                                End If
                                If IsNumeric(pOutField.Value) Then
                                    ValNew = ApHydroConfig.FormatParamValue(CDbl(pOutField.Value), FormatLCD)
                                End If
                                ApConfigBasic.HashtableAddValue(htParams, pOutField.TagName, ValNew, True)

                            End If
                        Next
                        ' The drain ID comes from DRAINID and falls back to HYDROID when DRAINID
                        ' is null. If both are null a feature message is recorded, but the null
                        ' still goes into htParams. Both OIDs start as the local feature's, and
                        ' the global one is swapped in only for linked pairs.
                        If Not htParams Is Nothing Then
                            Dim iTmpOid As Integer
                            Dim iTmpOidGB As Integer
                            iTmpOid = pLWFeature.OID
                            iTmpOidGB = pLWFeature.OID
                            If iDrainIDFieldIndex > -1 Then
                                oDrainID = pLWFeature.Value(iDrainIDFieldIndex)
                            End If
                            If IsDBNull(oDrainID) Then
                                oDrainID = pLWFeature.Value(iHydroIDIndex)
                            End If
                            If IsDBNull(oDrainID) Then
                                sFeatureMessage = "DrainID field not populated for watershed with OID=" & iTmpOid & "."
                            End If
                            ApConfigBasic.HashtableAddValue(htParams, "DRAINID", oDrainID, True)

                            If Not pApLayerResultFC Is Nothing Then
                                Dim sPNTOID As Object = ""
                                Dim strRchcode As String = ""
                                Dim sMeasure As String = ""

                                ' LAT, LON and PNTOID are cleared first so that a failed point lookup
                                ' cannot leave the previous feature's point values in htParams.
                                ApConfigBasic.HashtableAddValue(htParams, "PNTOID", "", True)
                                ApConfigBasic.HashtableAddValue(htParams, "LAT", "", True)
                                ApConfigBasic.HashtableAddValue(htParams, "LON", "", True)

                                Dim pPntQueryfil As IQueryFilter
                                Dim pPntCursor As IFeatureCursor
                                Dim pFeatureTmp As IFeature
                                Try
                                    pPntQueryfil = New QueryFilter
                                    ' The drain ID is concatenated unquoted, for example "<DRAINID
                                    ' field>=17". When no point matches, reading the OID of the
                                    ' missing feature raises and the empty Catch absorbs it.
                                    ' PNTOID, LAT and LON then stay cleared, and REACHCODE and
                                    ' REACHMEASURE are written empty.
                                    pPntQueryfil.WhereClause = pWatershedDrainIDField.Name & "=" & oDrainID
                                    pPntCursor = ipPtFeatureRC.Search(pPntQueryfil, False)
                                    If Not pPntCursor Is Nothing Then
                                        pFeatureTmp = pPntCursor.NextFeature
                                        sPNTOID = pFeatureTmp.OID
                                        ApConfigBasic.HashtableAddValue(htParams, "PNTOID", sPNTOID, True)
                                        ' ComputeLatLon receives htParams with the new PNTOID, and
                                        ' its return value replaces htParams.
                                        htParams = ArcHydroOp.ComputeLatLon(pMap, htParams, sMessageLSEP)

                                        If iPptTableRchcodeFieldIndex > -1 Then
                                            strRchcode = "" & pFeatureTmp.Value(iPptTableRchcodeFieldIndex)
                                        End If
                                        If iPptTableMeasureFieldIndex > -1 Then
                                            sMeasure = "" & pFeatureTmp.Value(iPptTableMeasureFieldIndex)
                                        End If

                                    End If

                                Catch ex As Exception

                                Finally
                                    If Not pPntQueryfil Is Nothing Then
                                        Marshal.ReleaseComObject(pPntQueryfil)
                                        pPntQueryfil = Nothing
                                    End If
                                    If Not pPntCursor Is Nothing Then
                                        Marshal.ReleaseComObject(pPntCursor)
                                        pPntCursor = Nothing
                                    End If
                                End Try

                                ApConfigBasic.HashtableAddValue(htParams, "REACHCODE", strRchcode, True)
                                ApConfigBasic.HashtableAddValue(htParams, "REACHMEASURE", sMeasure, True)

                            End If

                            If bMixedFieldset AndAlso Not pGBFeature Is Nothing Then
                                iTmpOidGB = pGBFeature.OID
                            End If
                            ' Adds this feature's results to the multi-feature XML, keyed by the
                            ' local and global OIDs. For unlinked features both are the same OID.
                            htParams = BuildParamsResultXMLForMultipleFeatures(htParams, sAllFields, iTmpOid, iTmpOidGB)
                        End If
                    End If
                End If
' Reached after every feature, whether it completed, was already handled or jumped here on a
' problem. It releases this feature's cursors and filter and adds its messages to the running
' report.
WriteErrorMessage:
                If Not pFCursorError Is Nothing Then
                    Marshal.ReleaseComObject(pFCursorError)
                    pFCursorError = Nothing
                End If
                If Not ipFResultFC Is Nothing Then
                    Marshal.ReleaseComObject(ipFResultFC)
                    ipFResultFC = Nothing
                End If
                If Not pSpatFilter Is Nothing Then
                    Marshal.ReleaseComObject(pSpatFilter)
                    pSpatFilter = Nothing
                End If
                ' The helpers leave their message in pIOArData under MSG. The Z-unit warning is
                ' reported once, without an OID header, and is then cleared so it does not repeat
                ' for every feature.
                sMsgGlobalParams = pIOArData.GetValueString("MSG", "")
                If sMsgGlobalParams = "Z-unit is not set: XY coordinate is used as Z-unit" Then
                    If Not bZUnitWarningSent Then
                        bZUnitWarningSent = True
                        If sFilteredPars = "" Then
                            sFilteredPars = sMsgGlobalParams
                        Else
                            sFilteredPars = sFilteredPars & vbCrLf & sMsgGlobalParams
                        End If
                    End If
                    sMsgGlobalParams = ""
                    pIOArData.SetValue("", "MSG")
                End If
                ' Other helper messages get an "OID: n" header line. A feature or parameter
                ' message that follows reuses that header; on its own, it gets a header of its
                ' own. For example, a parameter message for OID 5 with no helper message yields
                ' "OID: 5" followed by the message.
                If sMsgGlobalParams <> "" Then
                    If sFilteredPars = "" Then
                        sFilteredPars = "OID: " & pGBSearchFtr.OID & vbCrLf & sMsgGlobalParams
                    Else
                        sFilteredPars = sFilteredPars & vbCrLf & "OID: " & pGBSearchFtr.OID & vbCrLf & sMsgGlobalParams
                    End If
                    pIOArData.SetValue("", "MSG")
                End If
                If sFeatureMessage <> "" Then
                    If sMsgGlobalParams = "" Then
                        If sFilteredPars = "" Then
                            sFilteredPars = "OID: " & pGBSearchFtr.OID & vbCrLf & sFeatureMessage
                        Else
                            sFilteredPars = sFilteredPars & vbCrLf & "OID: " & pGBSearchFtr.OID & vbCrLf & sFeatureMessage
                        End If
                    Else
                        If sFilteredPars = "" Then
                            sFilteredPars = sFeatureMessage
                        Else
                            sFilteredPars = sFilteredPars & vbCrLf & sFeatureMessage
                        End If
                    End If
                End If
                If sParamMessage <> "" Then
                    If sMsgGlobalParams = "" Then
                        If sFilteredPars = "" Then
                            sFilteredPars = "OID: " & pGBSearchFtr.OID & vbCrLf & sParamMessage
                        Else
                            sFilteredPars = sFilteredPars & vbCrLf & "OID: " & pGBSearchFtr.OID & vbCrLf & sParamMessage
                        End If
                    Else
                        If sFilteredPars = "" Then
                            sFilteredPars = sParamMessage
                        Else
                            sFilteredPars = sFilteredPars & vbCrLf & sParamMessage
                        End If
                    End If
                End If


                ' sFeatureMessage is reset at the top of the loop, so only these two values need
                ' clearing here.
                sParamMessage = ""
                sMsgGlobalParams = ""
                pGBSearchFtr = pGBSearchFtrs.NextFeature
            Loop


            pExtGPUtilities.CleanupEditSession(False)
            If pGBSearchFtrs Is Nothing Then
                Marshal.ReleaseComObject(pGBSearchFtrs)
                pGBSearchFtrs = Nothing
            End If
            Return 0
        Catch ex As Exception
            ' The exception is reported as a warning and the session is closed with True. No
            ' Return follows, so the function yields the Long default of 0.
            exMessage = ex.ToString
            If Not messages Is Nothing Then
                messages.AddWarning(exMessage)
            End If
            pExtGPUtilities.CleanupEditSession(True)
        Finally
            ' This also runs after each Return inside the Try, releasing whatever cursors and
            ' filters are still held.
            If Not ipFResultFC Is Nothing Then
                Marshal.ReleaseComObject(ipFResultFC)
                ipFResultFC = Nothing
            End If

            If Not pGBSearchFtrs Is Nothing Then
                Marshal.ReleaseComObject(pGBSearchFtrs)
                pGBSearchFtrs = Nothing
            End If
            ''''Marshal release com object
            If Not pFCursorError Is Nothing Then
                Marshal.ReleaseComObject(pFCursorError)
                pFCursorError = Nothing
            End If
            If Not pGBFCursor Is Nothing Then
                Marshal.ReleaseComObject(pGBFCursor)
                pGBFCursor = Nothing
            End If
            If Not pSpatFilter Is Nothing Then
                Marshal.ReleaseComObject(pSpatFilter)
                pSpatFilter = Nothing
            End If
            If Not pQueryfil Is Nothing Then
                Marshal.ReleaseComObject(pQueryfil)
                pQueryfil = Nothing
            End If
            ' The collected report is appended to any incoming sMessage on every exit, including
            ' the early 20003 and 20000 returns.
            If sMessage = "" Then
                sMessage = sFilteredPars
            Else
                sMessage = sMessage & vbCrLf & sFilteredPars
            End If
            ' Hides the progress bar that was shown before the loop.
            If Not pStepProgtor Is Nothing Then
                pStepProgtor.Hide()
            End If
            apParams = Nothing
            pIOArData = Nothing
        End Try
    End Function
End Class
