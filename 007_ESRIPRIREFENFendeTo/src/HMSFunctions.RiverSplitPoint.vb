' Splits a subbasin and its river reach at a point that the user clicks or that a batch caller
' supplies. doRiverSplitPoint snaps the point onto the river line and into a flow-direction cell.
' It then delineates the area upstream of that cell from the flow-direction grid clipped to the
' subbasin, and turns that raster into a polygon through a temporary file geodatabase. The
' original subbasin keeps the rest of its area under a new HydroID, and the upstream area becomes
' a new subbasin feature. The river feature is cut into an upper and a lower piece whose node,
' DrainID and NextDownID values are rewired, and a project point is stored at the split. All
' inputs arrive through htParams, and the status message goes back through it.
Imports System.Runtime.InteropServices

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro

Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst

Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Display
Imports ESRI.PRIREFEN.ApUniqueIDMgr

Partial Public Class HMSFunctions
    Inherits ApFunctions

#Region "Heper functions"

#Region "River Network"

    ''' <summary>
    ''' Returns True only when the run reaches the end of the outer Try. Every exit runs the Finally
    ''' block, including the early returns from the naming dialog. That block writes strMsg back
    ''' into htParams under C_MSG, releases the COM features and deletes the clipped flow-direction
    ''' dataset and the "AH" temp folders. Unless the dialog was cancelled, it also removes the CPnt
    ''' and UpWsh graphics. htParams must hold the program manager, layers, application, map,
    ''' message, name, description, watershed and river features, ISBATCH, USERPNT and SEARCHDIST.
    ''' </summary>
    Public Overloads Shared Function doRiverSplitPoint(ByRef htParams As Hashtable) As Boolean
        Dim pProgMgr As ApProgworkMgr
        Dim pApp As IApplication
        Dim pDoc As IMxDocument
        Dim pUtils As ApUtilsGen

        Dim strMsg As String

        Dim pMap As IMap
        Dim pActiveView As IActiveView
        Dim bQuit As Boolean = False
        Dim bOK As Boolean
        Dim bIsBatch3 As Boolean
        Dim pFGdbWorkspace As IWorkspace
        Dim pFWS As IFeatureWorkspace
        Dim pFDirLengthGrid As IRasterAnalysisEnvironment
        Dim pRasterExtractionOp As IExtractionOp
        Dim pAllLayers As ApLayers
        Dim pLyrSubbasin As ApLayer
        Dim pLyrRiver As ApLayer
        Dim pLyrPP As ApLayer
        Dim pLyrFlowDir As ApLayer
        Dim pSubbasinFClass As IFeatureClass
        Dim pRiverFClass As IFeatureClass
        Dim pPointFClass As IFeatureClass
        Dim pWatershedFeat As IFeature
        Dim pRiverFeat As IFeature
        Dim pPointFeat As IFeature
        Dim pSubbasinEditor As IFeatureEdit
        Dim pFeaturesToSkip As List(Of IFeature)
        Dim pWatershedPolygon As IPolygon
        Dim pRiverPolyline As IPolyline
        Dim pWatershedPolyUpstream As IPolygon
        Dim pUserPoint As IPoint
        Dim pFlowDir As IRaster
        Dim pStreamLinkGrid As IRaster
        Dim pFlowDirCut As IRaster
        Dim pGraphicElement As IElement
        Dim iTempID As Integer
        ' Held as Object, so the GetUniqueID call further down is resolved by late binding at run
        ' time.
        Dim ptbxUID As Object
        ptbxUID = New ApUniqueIDMgr.ApUIDGen

        Try
            Dim pLayers As ApLayers
            pProgMgr = htParams.Item(HMSConfig.C_APPROGMGR)
            pUtils = pProgMgr.pUtils
            pLayers = htParams.Item(pProgMgr.GetResString(ApConfigWork.ApKeyConstants.PROG_LAYERS))
            pApp = htParams.Item(HMSConfig.C_APPLICATION)
            pMap = htParams.Item(HMSConfig.C_MAP)
            pActiveView = pMap
            pDoc = pApp.Document
            strMsg = htParams.Item(HMSConfig.C_MSG)

            Dim strPointName, strPointDescription As String

            strPointName = htParams.Item(HMSConfig.C_NAME)
            strPointDescription = htParams.Item(HMSConfig.C_DESC)
            pWatershedFeat = htParams.Item(HMSConfig.C_WATERSHED)
            pRiverFeat = htParams.Item(HMSConfig.C_RIVERLINE)
            pWatershedPolygon = pWatershedFeat.Shape
            pRiverPolyline = pRiverFeat.Shape

            pAllLayers = htParams.Item(pProgMgr.GetResString(ApConfigWork.ApKeyConstants.PROG_LAYERS))
            ' ISBATCH decides whether the naming dialog runs, how errors are merged into strMsg,
            ' and which TYPE and ISINTERACTIVE values the new project point receives.
            bIsBatch3 = htParams.Item("ISBATCH")

            Dim pSearchDist As Double
            pUserPoint = htParams.Item("USERPNT")
            pSearchDist = htParams.Item("SEARCHDIST")

            pLyrSubbasin = pAllLayers.GetApLayerByTagname("Subbasin")
            ' River is looked up first; a project that only has a Line2Profile layer uses that
            ' layer as the river layer.
            pLyrRiver = pAllLayers.GetApLayerByTagname("River")
            If pLyrRiver Is Nothing Then
                pLyrRiver = pAllLayers.GetApLayerByTagname("Line2Profile")
            End If
            pLyrPP = pAllLayers.GetApLayerByTagname("ProjectPoint")

            Dim pArrayProcess As ArrayList
            Dim pArrayDrainID As ArrayList

            pSubbasinFClass = CType((pLyrSubbasin.pLayer), IFeatureLayer).FeatureClass
            pRiverFClass = CType((pLyrRiver.pLayer), IFeatureLayer).FeatureClass
            pPointFClass = CType((pLyrPP.pLayer), IFeatureLayer).FeatureClass

            ' Refreshes each ApField's index against its feature class, so the .index values used
            ' below match the class's current field order.
            pLyrSubbasin.Fields.UpdateFieldsIndex(pSubbasinFClass)
            pLyrRiver.Fields.UpdateFieldsIndex(pRiverFClass)
            pLyrPP.Fields.UpdateFieldsIndex(pPointFClass)

            Dim pField As ApField
            Dim pSubbasinHydroID As Integer
            Dim pCurHydroID As Integer
            Dim pCurDrainID As Integer
            Dim pCurFromeNodeID As Integer
            Dim pCurToNodeID As Integer
            Dim pCurNextDownID As Integer

            ' Each attribute is read in its own Try, so a missing field or a null value leaves
            ' -9999 in that variable instead of ending the split. -9999 is later tested as "no
            ' value", for example before the HydroID is copied onto the lower river piece.
            Try
                pField = pLyrSubbasin.Fields.GetApFieldByTagName("HYDROID")
                pSubbasinHydroID = pWatershedFeat.Value(pField.index)
            Catch ex As Exception
                pSubbasinHydroID = -9999
            End Try
            Try
            Catch ex As Exception
            End Try
            Try
                pField = pLyrRiver.Fields.GetApFieldByTagName("HYDROID")
                pCurHydroID = pRiverFeat.Value(pField.index)
            Catch ex As Exception
                pCurHydroID = -9999
            End Try
            Try
                pField = pLyrRiver.Fields.GetApFieldByTagName("DRAINID")
                pCurDrainID = pRiverFeat.Value(pField.index)
            Catch ex As Exception
                pCurDrainID = -9999
            End Try
            Try
                ' FROM_NODE and TO_NODE are looked up by tag first and, when no field carries that
                ' tag, by the literal field name.
                pField = pLyrRiver.Fields.GetApFieldByTagName("FROM_NODE")
                If pField Is Nothing Then
                    pField = pLyrRiver.Fields.GetApFieldByName("FROM_NODE")
                End If
                pCurFromeNodeID = pRiverFeat.Value(pField.index)
            Catch ex As Exception
                pCurFromeNodeID = -9999
            End Try
            Try
                pField = pLyrRiver.Fields.GetApFieldByTagName("TO_NODE")
                If pField Is Nothing Then
                    pField = pLyrRiver.Fields.GetApFieldByName("TO_NODE")
                End If
                pCurToNodeID = pRiverFeat.Value(pField.index)
            Catch ex As Exception
                pCurToNodeID = -9999
            End Try
            Try
                pField = pLyrRiver.Fields.GetApFieldByTagName("NEXTDOWNID")
                pCurNextDownID = pRiverFeat.Value(pField.index)
            Catch ex As Exception
                pCurNextDownID = -9999
            End Try

            Dim pDownHydroID As Integer
            ' The river reach's HydroID before the split; updateNextDownID receives it once the
            ' pieces are rewired.
            pDownHydroID = pCurHydroID

            Dim pSourceDrainID As Integer
            pSourceDrainID = pSubbasinHydroID

            pArrayProcess = New ArrayList
            pArrayDrainID = New ArrayList

            Dim sFilDirTemp As String

            Dim pRasterLayer As IRasterLayer
            pLyrFlowDir = pAllLayers.GetApLayerByTagname("FlowDirGrid")

            ' The flow-direction raster drives the later steps: it sets the analysis environment,
            ' is clipped to the subbasin and is sampled at the split point. sFilDirTemp joins the
            ' layer's target location and dataset name and is passed to the clipping call.
            sFilDirTemp = pLyrFlowDir.TargetLocation & pLyrFlowDir.TargetDataset
            pRasterLayer = pLyrFlowDir.pLayer
            pFlowDir = pRasterLayer.Raster

            Dim pTempLayer As ApLayer
            pTempLayer = pAllLayers.GetApLayerByTagname("StreamLink")
            pRasterLayer = pTempLayer.pLayer
            pStreamLinkGrid = pRasterLayer.Raster

            '' If we start with a user clicked point, then need to snap it onto a stream line
            Dim pHitTest As IHitTest
            ' The river polyline is queried through IHitTest to find the point on it nearest the
            ' click.
            pHitTest = pRiverPolyline
            Dim pResultPnt As IPoint = New PointClass
            Dim dHitDist As Double
            Dim dPartIndex As Long
            Dim dSegmentIndex As Long
            Dim bHitRightSide As Boolean
            ' esriGeometryPartBoundary hits the nearest point along the river line within
            ' pSearchDist. With no part of the line in range, the raw click is used.
            Dim bHitOK As Boolean = pHitTest.HitTest(pUserPoint, pSearchDist, esriGeometryHitPartType.esriGeometryPartBoundary, pResultPnt, dHitDist, dPartIndex, dSegmentIndex, bHitRightSide)
            If bHitOK = False Then
                pResultPnt = pUserPoint
            End If
            Dim sCommonMask As String = ""

            ' Limits raster analysis to the subbasin's envelope, aligned to the flow-direction
            ' raster's cells, so extraction and watershed only process cells around this subbasin.
            pFDirLengthGrid = RasterHelper.SetNewDefaultEnvironment(CType(pFlowDir, IGeoDataset), sCommonMask, Nothing)
            pFDirLengthGrid. _
                SetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, pWatershedPolygon.Envelope, pFlowDir)

            Dim ptTempEnv As IEnvelope

            ' At debug levels above zero the effective extent is drawn as an ExtentRect graphic.
            If (ApConfigBasic.ProgDebugLevel > 0) Then
                pFDirLengthGrid. _
                    GetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, ptTempEnv)
                pProgMgr.pUtils.DrawExtent(ptTempEnv, pMap, True, "ExtentRect", True)
            End If

            pProgMgr.pUtils.Zoom2Geometry(pWatershedPolygon, pMap, 0.1, 0, True, 0.0F)

            ''  Extract FlowDirectionGrid and SnapPointGrid Grid
            Dim pGPMultiPoint As IPointCollection = New MultipointClass
            ' RasterExtractionOp.Points takes a point collection, so the single snapped point is
            ' wrapped in a multipoint.
            pGPMultiPoint.AddPoint(pResultPnt)

            ' Clips the flow-direction grid to the subbasin polygon; the watershed below is
            ' computed on this clipped grid rather than on the full one.
            pFlowDirCut = ExtractByPolygonConOp(pFlowDir, pWatershedPolygon, sFilDirTemp, sCommonMask)

            If sCommonMask <> "" Then
                bOK = False
            End If
            ' The environment is rebuilt after the clip, and again before the watershed, with the
            ' same mask string and subbasin envelope, so each raster operation runs with that
            ' extent.
            pFDirLengthGrid = RasterHelper.SetNewDefaultEnvironment(CType(pFlowDir, IGeoDataset), sCommonMask, Nothing)
            pFDirLengthGrid. _
                SetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, pWatershedPolygon.Envelope, pFlowDir)
            If (ApConfigBasic.ProgDebugLevel > 0) Then
                pFDirLengthGrid. _
                    GetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, ptTempEnv)
                pProgMgr.pUtils.DrawExtent(ptTempEnv, pMap, True, "ExtentRect", True)
            End If

            Dim pSnapPointGrid As IRaster
            pRasterExtractionOp = New RasterExtractionOpClass
            ' Builds a raster from the flow-direction grid's cells at the point, which Watershed
            ' then uses as its pour point. If the snapped point throws, the raw user point is
            ' tried once, and a second failure goes to the outer Catch.
            Try
                pSnapPointGrid = pRasterExtractionOp.Points(pFlowDir, pGPMultiPoint, True)
            Catch eX As Exception
                pResultPnt = pUserPoint
                pGPMultiPoint = New MultipointClass
                pGPMultiPoint.AddPoint(pResultPnt)
                pSnapPointGrid = pRasterExtractionOp.Points(pFlowDir, pGPMultiPoint, True)
            End Try

            ' A failed extraction is reported with a message box in both interactive and batch
            ' runs, and the method carries on.
            If pFlowDirCut Is Nothing Or pSnapPointGrid Is Nothing Then
                MsgBox("Failed to extract FlowDirection/SourcePoint Grid.")
            End If

            ' Moves the point to the centre of the flow-direction cell it lies in. With 30 m cells
            ' starting at x=0, a point at x=47 sits in the 30–60 cell and becomes x=45. This
            ' centred point is the one drawn, used to split the river and stored as the project
            ' point.
            pResultPnt = pProgMgr.pUtils.SnapToCellCenter(pResultPnt, pFlowDir)  ''Always snap to a cell center
            If ApConfigBasic.ProgDebugLevel > 0 Then
                pUtils.AddRasterLayer(pProgMgr.pApp, pFlowDirCut, "FDIRCUT", True, True)
                pUtils.AddRasterLayer(pProgMgr.pApp, pSnapPointGrid, "SRC", True, True)
                pActiveView.Refresh()
            End If

            ''  Draw point marker
            Dim pPntColor As IColor = pUtils.GetRGBColor(0, 0, 255)
            ' Blue marker named CPnt, which the Finally block removes by that name unless the
            ' dialog was cancelled.
            pUtils.AddGraphicPoint(pResultPnt, pMap, 6, pPntColor, 0, "CPnt", True, 0, False)

            ''  Do Watershed
            pFDirLengthGrid = RasterHelper.SetNewDefaultEnvironment(CType(pFlowDir, IGeoDataset), sCommonMask, Nothing)
            pFDirLengthGrid. _
                SetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, pWatershedPolygon.Envelope, pFlowDir)

            Dim pHydroOp As IHydrologyOp
            pHydroOp = New RasterHydrologyOp
            Dim pNewWatershedRaster As IRaster
            ' Marks every cell of the clipped grid that drains to the pour-point cell, giving the
            ' area upstream of the split point.
            pNewWatershedRaster = pHydroOp.Watershed(pFlowDirCut, pSnapPointGrid)
            If ApConfigBasic.ProgDebugLevel <> 0 Then pUtils.AddRasterLayer(pApp, pNewWatershedRaster, "", True, True)

            '' We now have the Upstream Watershed Polygons

            Dim pDataSet As IDataset

            pDataSet = pSubbasinFClass
            ' The subbasin class's workspace is kept in pFWS; the Finally block uses it to remove
            ' "xxply" feature classes.
            pFWS = pDataSet.Workspace
            Dim iCount As Integer
            Dim pFileGeodatabaseWorkspace As IWorkspace
            Dim sTempAHFilePath As String
            Dim bfileOpen As Boolean
            If pFWS Is Nothing Then
                bOK = False
                Exit Try
            End If
            If pFWS Is Nothing Then
                If bIsBatch3 = False Then
                    MsgBox(pFGdbWorkspace.PathName & " is not a featureworkspace.")
                Else
                    strMsg = strMsg + " " + pFGdbWorkspace.PathName & " is not a featureworkspace."
                End If
                bOK = False
                Exit Try
            End If
            sTempAHFilePath = RasterHelper.GetTempRasterWorkspace("")
            ' The watershed raster is turned into a polygon through an "xxply" feature class in
            ' AHTemp.gdb, which is opened or created under the temporary raster workspace. A
            ' Nothing result ends the run with an error appended to strMsg.
            pFileGeodatabaseWorkspace = pProgMgr.pUtils.Try2OpenOrCreateFileGDB(sTempAHFilePath, "AHTemp.gdb", pProgMgr.pApp.hWnd, bfileOpen, Nothing, True)

            pWatershedPolyUpstream = RasterToPolyShape(pNewWatershedRaster, pFileGeodatabaseWorkspace, "xxply", False, iCount)

            If pWatershedPolyUpstream Is Nothing Then
                strMsg = strMsg & " Error occured while converting the watershed grid" &
                                  " into polygon!"
                bOK = False
                Exit Try
            End If

            pPntColor = pUtils.GetRGBColor(255, 0, 0)
            ' Red cross-hatched preview of the upstream area, named UpWsh so the Finally block can
            ' remove it; it is on the map while the naming dialog is open.
            pUtils.AddGraphicPolygon(pWatershedPolyUpstream, pMap, esriSimpleLineStyle.esriSLSSolid, 2, pPntColor, esriSimpleFillStyle.esriSFSDiagonalCross, pPntColor, "UpWsh", True, 0, False)
            pActiveView.Refresh()

            ' The default point name is "UserPoint" followed by the value SortValue returns for
            ' the point class's object ID field, plus one.
            iTempID = SortValue(pPointFClass, pPointFClass.OIDFieldName, False, Nothing)
            iTempID = iTempID + 1

            ' Interactive runs replace any open project-points form with a new modal one.
            ' Cancelling sets bQuit, which leaves the preview graphics on the map. A name that is
            ' empty after trimming ends the run before any edit. Batch runs keep the name and
            ' description from htParams.
            If bIsBatch3 = False Then
                If HMSProjectPointsForms.projectPointsForm IsNot Nothing Then
                    HMSProjectPointsForms.projectPointsForm.Close()
                End If
                Dim projectPointsForm As New frmProjectPoints
                HMSProjectPointsForms.projectPointsForm = projectPointsForm
                HMSProjectPointsForms.projectPointsForm.setNameDesc("UserPoint" & iTempID, "UserPoint" & iTempID)

                HMSProjectPointsForms.projectPointsForm.ShowDialog()

                If (HMSProjectPointsForms.projectPointsForm Is Nothing) Then
                    bOK = False
                    Return bOK
                End If
                If HMSProjectPointsForms.projectPointsForm.bOk = False Then
                    bQuit = True
                    Return bOK
                End If

                strPointName = Trim(HMSProjectPointsForms.projectPointsForm.txtPointName.Text)
                strPointDescription = Trim(HMSProjectPointsForms.projectPointsForm.txtDescription.Text)
                HMSProjectPointsForms.projectPointsForm.Close()
                If strPointName = "" Then
                    bOK = False
                    Return bOK
                End If
            End If

            ' The remainder of the original subbasin is its polygon minus the upstream polygon,
            ' each simplified so the topological Difference works on valid geometry. For example,
            ' a 10 km² subbasin with a 4 km² upstream area keeps 6 km².
            pWatershedPolygon = SimplifyGeometry(pWatershedPolygon)
            Dim ptName As ITopologicalOperator
            ptName = pWatershedPolygon
            Dim pWatershedPolyInterive As IPolygon
            pWatershedPolyInterive = SimplifyGeometry(pWatershedPolyUpstream)
            pWatershedPolyInterive = ptName.Difference(pWatershedPolyUpstream)
            pWatershedPolyInterive = SimplifyGeometry(pWatershedPolyInterive)

            pDataSet = pSubbasinFClass
            pFWS = pDataSet.Workspace

            ' All feature edits happen only when ApConfigWork.Editor is set; without it the method
            ' still returns True after the preview steps but changes no data.
            If Not ApConfigWork.Editor Is Nothing Then
                ' Collects the subbasin features edited here; the list goes to
                ' HMSConfig.UpdateDrainIDField at the end.
                pFeaturesToSkip = New List(Of IFeature)()

                If Not (ptbxUID Is Nothing) Then
                    ' The original subbasin gets a fresh HydroID from the unique-ID generator. The
                    ' upstream feature's HydroID is read back after its first Store instead of
                    ' being assigned here.
                    pSubbasinHydroID = ptbxUID.GetUniqueID(pSubbasinFClass.AliasName, pSubbasinFClass)
                End If

                Dim pDownHydroField As ApField
                ' The original subbasin feature now holds only the remainder, with DRAINID equal
                ' to its new HYDROID; iTempDownHydroID keeps that value for the lower river piece.
                pWatershedFeat.Shape = pWatershedPolyInterive
                pDownHydroField = pLyrSubbasin.Fields.GetApFieldByTagName("DRAINID")
                Dim pHydroIDField As ApField
                pHydroIDField = pLyrSubbasin.Fields.GetApFieldByTagName("HYDROID")
                pWatershedFeat.Value(pHydroIDField.index) = pSubbasinHydroID
                Dim iTempDownHydroID As Integer
                iTempDownHydroID = pSubbasinHydroID

                pWatershedFeat.Value(pDownHydroField.index) = iTempDownHydroID

                pWatershedFeat.Store()
                pFeaturesToSkip.Add(pWatershedFeat)

                '' Create a feature and insert into the subbasin layer
                Dim pUpstreamWatershedFeat As IFeature
                ' The new upstream subbasin is stored once so its HYDROID can be read, then stored
                ' again with DRAINID equal to that HYDROID; iTempInt keeps it for the upper river
                ' piece.
                pUpstreamWatershedFeat = pSubbasinFClass.CreateFeature
                pWatershedPolyUpstream = SimplifyGeometry(pWatershedPolyUpstream)
                pUpstreamWatershedFeat.Shape = pWatershedPolyUpstream

                pUpstreamWatershedFeat.Store()

                pFeaturesToSkip.Add(pUpstreamWatershedFeat)

                Dim iTempInt As Integer
                iTempInt = pUpstreamWatershedFeat.Value(pHydroIDField.index)
                pUpstreamWatershedFeat.Value(pDownHydroField.index) = iTempInt

                pUpstreamWatershedFeat.Store()

                ' pArrayDrainID records the two subbasin HydroIDs, upstream first; a failure here
                ' is ignored.
                Try
                    pArrayDrainID.Add(getFieldValueInt(pUpstreamWatershedFeat, "HYDROID", 0))
                    pArrayDrainID.Add(pSubbasinHydroID)
                Catch ex As Exception

                End Try

                Dim nSubbasinPieceFeat As IFeature
                ' IFeatureEdit.Split cuts the river feature at the centred point and returns the
                ' resulting features as a set; these pieces are classified and rewired below.
                pSubbasinEditor = CType(pRiverFeat, IFeatureEdit)

                Dim pSplitFeatColl As ISet
                Dim nFeatureIndex As Integer

                pSplitFeatColl = pSubbasinEditor.Split(pResultPnt)
                nSubbasinPieceFeat = pSplitFeatColl.Next
                nFeatureIndex = 0
                Dim pCurSearchField As ApField
                pCurSearchField = pLyrRiver.Fields.GetApFieldByTagName("DRAINID")
                Dim pNewSearchField As ApField
                pNewSearchField = pLyrRiver.Fields.GetApFieldByTagName("FROM_NODE")
                Dim pLinktoField As ApField
                pLinktoField = pLyrRiver.Fields.GetApFieldByTagName("TO_NODE")
                Dim pNextDownField As ApField
                pNextDownField = pLyrRiver.Fields.GetApFieldByTagName("NEXTDOWNID")

                Dim pHydroIDNewCatchmentField As ApField
                pHydroIDNewCatchmentField = pLyrRiver.Fields.GetApFieldByTagName("HYDROID")

                If pNewSearchField Is Nothing Then
                    pNewSearchField = pLyrRiver.Fields.GetApFieldByName("FROM_NODE")
                End If
                If pLinktoField Is Nothing Then
                    pLinktoField = pLyrRiver.Fields.GetApFieldByName("TO_NODE")
                End If

                Dim pTempValue As Integer
                ' A new node number for the split point from GetNextNodeID over the FROM_NODE and
                ' TO_NODE fields. It becomes the upper piece's TO_NODE and the lower piece's
                ' FROM_NODE.
                pTempValue = GetNextNodeID(pRiverFClass, pNewSearchField.Name, pLinktoField.Name, -9999)

                Dim pHitBuffer As IGeometry
                Dim pTo As ITopologicalOperator
                pTo = pResultPnt

                Dim rightNode As Integer
                Dim leftNode As Integer

                ' The buffer, sized by the document's search tolerance, tests which piece starts
                ' at the split point.
                pHitBuffer = pTo.Buffer(pDoc.SearchTolerance)

                Dim pPriorityList As Hashtable
                ' Key 0 holds the upper piece and key 1 the lower one. A piece whose from-point
                ' lies in the buffer starts at the split, so it is taken as the lower piece and
                ' given the original HydroID when one was read. rightNode and leftNode keep the
                ' lower and upper HydroIDs. Hashtable.Add throws on a key already present, so each
                ' Catch files the piece under the other key if that key is free. If both pieces
                ' start within tolerance, the first gets key 1 and the second, failing on key 1,
                ' gets key 0.
                pPriorityList = New Hashtable
                Dim pPolylineIntersection As IPolyline
                Dim pIntersectionPoint As IPoint
                Dim bHasIntersection As Boolean
                Dim pRelationshipOp As IRelationalOperator
                pRelationshipOp = pHitBuffer

                While Not nSubbasinPieceFeat Is Nothing

                    pPolylineIntersection = nSubbasinPieceFeat.Shape
                    pIntersectionPoint = New PointClass
                    pPolylineIntersection.QueryFromPoint(pIntersectionPoint)
                    bHasIntersection = pRelationshipOp.Contains(pIntersectionPoint)

                    If bHasIntersection = True Then
                        Try
                            pPriorityList.Add(1, nSubbasinPieceFeat)

                            If pCurHydroID <> -9999 Then
                                nSubbasinPieceFeat.Value(pHydroIDNewCatchmentField.index) = pCurHydroID
                                nSubbasinPieceFeat.Store()
                            End If

                            rightNode = nSubbasinPieceFeat.Value(pHydroIDNewCatchmentField.index)
                        Catch ex As Exception
                            If pPriorityList.ContainsKey(0) = False Then
                                pPriorityList.Add(0, nSubbasinPieceFeat)
                                leftNode = nSubbasinPieceFeat.Value(pHydroIDNewCatchmentField.index)
                            End If
                        End Try
                    Else

                        Try
                            pPriorityList.Add(0, nSubbasinPieceFeat)
                            leftNode = nSubbasinPieceFeat.Value(pHydroIDNewCatchmentField.index)
                        Catch ex As Exception
                            If pPriorityList.ContainsKey(1) = False Then
                                pPriorityList.Add(1, nSubbasinPieceFeat)

                                If pCurHydroID <> -9999 Then
                                    nSubbasinPieceFeat.Value(pHydroIDNewCatchmentField.index) = pCurHydroID
                                    nSubbasinPieceFeat.Store()
                                End If

                                rightNode = nSubbasinPieceFeat.Value(pHydroIDNewCatchmentField.index)
                            End If
                        End Try
                    End If

                    nSubbasinPieceFeat = pSplitFeatColl.Next
                End While
                ' Upper piece: drains to the new upstream subbasin and runs from the original
                ' from-node to the new node. Its NEXTDOWNID stays -9999 through the
                ' updateNextDownID call below, and its HydroID is added to pArrayProcess.
                nSubbasinPieceFeat = pPriorityList(0) '' upper portion of the divided river
                nSubbasinPieceFeat.Value(pCurSearchField.index) = iTempInt
                nSubbasinPieceFeat.Value(pNextDownField.index) = -9999
                nSubbasinPieceFeat.Value(pNewSearchField.index) = pCurFromeNodeID
                nSubbasinPieceFeat.Value(pLinktoField.index) = pTempValue '' the new node
                pArrayProcess.Add(nSubbasinPieceFeat.Value(pHydroIDNewCatchmentField.index))
                nSubbasinPieceFeat.Store()

                ' Lower piece: drains to the remainder subbasin, starts at the new node and keeps
                ' the original to-node and NEXTDOWNID.
                nSubbasinPieceFeat = pPriorityList(1) '' lower division of the divided river
                nSubbasinPieceFeat.Value(pCurSearchField.index) = iTempDownHydroID
                nSubbasinPieceFeat.Value(pLinktoField.index) = pCurToNodeID  '' The same node
                nSubbasinPieceFeat.Value(pNewSearchField.index) = pTempValue  '' The new node
                nSubbasinPieceFeat.Value(pNextDownField.index) = pCurNextDownID

                pArrayProcess.Add(nSubbasinPieceFeat.Value(pHydroIDNewCatchmentField.index))

                nSubbasinPieceFeat.Store()

                ' Called with the original river HydroID and the upper piece's HydroID after both
                ' pieces are stored, and before the upper piece is linked to the lower one.
                Call updateNextDownID(pRiverFClass, pDownHydroID, leftNode, "NEXTDOWNID")

                '' update NextdownID
                nSubbasinPieceFeat = pPriorityList(0) '' upper portion of the divided river
                ' The upper piece now points to the lower piece's HydroID, so flow runs upper,
                ' then lower, then the original NEXTDOWNID.
                nSubbasinPieceFeat.Value(pNextDownField.index) = rightNode
                nSubbasinPieceFeat.Store()

                Marshal.ReleaseComObject(pSplitFeatColl)
                pSplitFeatColl = Nothing

                ''  classify this point
                Dim pPPHTypeValue As String
                ' Looks up the coded-value domain code for the junction entry on the HYELEMTYPE
                ' field. An index of 0 fails the > 0 test. Without a field or domain,
                ' pPPHTypeValue stays Nothing, which VB string comparison treats as equal to "",
                ' so the write further down is skipped.
                Dim fldIdx As Integer
                pField = pLyrPP.Fields.GetApFieldByTagName("HYELEMTYPE")
                Try
                    fldIdx = pPointFClass.FindField(pField.Name)
                    If fldIdx > 0 Then
                        Dim vdom As ICodedValueDomain = pPointFClass.Fields.Field(fldIdx).Domain
                        If vdom IsNot Nothing Then pPPHTypeValue = ReturnCodedValueDomainCode2(vdom, HMSConfig.C_JUNCTION)
                    End If
                Catch ex As Exception
                End Try
                Dim pFieldName As ApField
                Dim pFieldIsDone As ApField
                Dim pFieldIsInteractive As ApField
                Dim pFieldDescription As ApField
                pPointFeat = pPointFClass.CreateFeature
                pField = pLyrPP.Fields.GetApFieldByTagName("TYPE")
                pFieldName = pLyrPP.Fields.GetApFieldByTagName("NAME")
                pFieldIsDone = pLyrPP.Fields.GetApFieldByTagName("ISDONE")
                pFieldIsInteractive = pLyrPP.Fields.GetApFieldByTagName("ISINTERACTIVE")
                pFieldDescription = pLyrPP.Fields.GetApFieldByTagName("DESCRIPTION")

                ' Interactive runs store a MidPoint with ISINTERACTIVE 1, and batch runs a
                ' BatchPoint with ISINTERACTIVE 0; ISDONE is 1 in both. IIf evaluates both
                ' branches, which here are constants.
                pPointFeat.Value(pField.index) = IIf(bIsBatch3 = False, HMSConfig.HMSPointType.MidPoint, HMSConfig.HMSPointType.BatchPoint)
                pPointFeat.Value(pFieldName.index) = strPointName
                pPointFeat.Value(pFieldIsDone.index) = 1
                pPointFeat.Value(pFieldIsInteractive.index) = IIf(bIsBatch3 = True, 0, 1)

                ' DESCRIPTION is optional: it is written only when the layer has a field with that
                ' tag and a non-negative index.
                If Not pFieldDescription Is Nothing Then
                    If pFieldDescription.index >= 0 Then
                        pPointFeat.Value(pFieldDescription.index) = strPointDescription
                    End If
                End If
                If Not pPPHTypeValue = "" Then
                    pPointFeat.Value(fldIdx) = pPPHTypeValue
                End If

                ' The point is stored at the cell-centred split location, and UpdateDrainIDField
                ' then runs over the river class with the two edited subbasins passed as features
                ' to skip.
                pPointFeat.Shape = pResultPnt
                pPointFeat.Store()
                HMSConfig.UpdateDrainIDField(pRiverFClass, pFeaturesToSkip)
            End If
            bOK = True

            pHydroOp = Nothing
        Catch ex As Exception
            ' Batch runs append the error to any message gathered so far; interactive runs replace
            ' the message with the error text.
            bOK = False
            If bIsBatch3 = False Then
                strMsg = "doRiverSplitPoint, " & ex.ToString
            Else
                If strMsg = "" Then
                    strMsg = "doRiverSplitPoint, " & ex.ToString
                Else
                    strMsg = strMsg & ", doRiverSplitPoint, " & ex.ToString
                End If
            End If
        Finally
            ' Clears the mask and resets the environment object so the extent and settings made
            ' here are not left on it.
            If pFDirLengthGrid IsNot Nothing Then
                pFDirLengthGrid.Mask = Nothing
                pFDirLengthGrid.Reset()
            End If
            ' Written on every exit, so the caller reads C_MSG whether or not the split succeeded.
            ApConfigBasic.HashtableAddValue(htParams, HMSConfig.C_MSG, strMsg, True)

            If Not pPointFeat Is Nothing Then
                Marshal.ReleaseComObject(pPointFeat)
            End If
            If Not pRiverFeat Is Nothing Then
                Marshal.ReleaseComObject(pRiverFeat)
            End If
            If Not pWatershedFeat Is Nothing Then
                Marshal.ReleaseComObject(pWatershedFeat)
            End If
            If pSubbasinEditor IsNot Nothing Then
                Marshal.ReleaseComObject(pSubbasinEditor)
            End If

            If pFeaturesToSkip IsNot Nothing Then
                pFeaturesToSkip.Clear()
                pFeaturesToSkip = Nothing
            End If
            pSubbasinEditor = Nothing
            pLyrSubbasin = Nothing
            pLyrRiver = Nothing
            pLyrPP = Nothing
            pLyrFlowDir = Nothing
            pAllLayers = Nothing
            pSubbasinFClass = Nothing
            pRiverFClass = Nothing
            pPointFClass = Nothing

            pFlowDir = Nothing
            pStreamLinkGrid = Nothing

            pUserPoint = Nothing
            pWatershedPolygon = Nothing
            pRiverPolyline = Nothing
            pWatershedFeat = Nothing
            pRiverFeat = Nothing
            pWatershedPolyUpstream = Nothing
            pGraphicElement = Nothing

            If pFWS IsNot Nothing Then
                ' Removes feature classes matching "xxply" from pFWS, which holds the subbasin
                ' class's workspace; the returned value overwrites iTempID, which is no longer
                ' used.
                iTempID = pProgMgr.pUtils.Try2RemoveTempFeatureClasses(pFWS, "xxply", "")
            End If

            If Not pRasterExtractionOp Is Nothing Then
                Marshal.ReleaseComObject(pRasterExtractionOp)
                pRasterExtractionOp = Nothing
            End If

            Try
                ' The clipped flow-direction grid is deleted through its first band's raster
                ' dataset when that dataset allows deletion; any failure here is ignored.
                If pFlowDirCut IsNot Nothing Then
                    Dim pRasterBands As IRasterBandCollection
                    pRasterBands = pFlowDirCut
                    Dim pRBand As IRasterBand
                    pRBand = pRasterBands.Item(0)
                    Dim pCurDSet As IDataset
                    pCurDSet = pRBand.RasterDataset
                    If pCurDSet.CanDelete() Then pCurDSet.Delete()
                    pRBand = Nothing
                    pRasterBands = Nothing
                End If
            Catch ex As Exception
            End Try
            pFWS = Nothing
            pFGdbWorkspace = Nothing
            ' A cancelled dialog is closed and cleared here; a confirmed one was closed after its
            ' fields were read.
            If Not HMSProjectPointsForms.projectPointsForm Is Nothing Then
                If (HMSProjectPointsForms.projectPointsForm.bOk = False) Then
                    HMSProjectPointsForms.projectPointsForm.Close()
                    HMSProjectPointsForms.projectPointsForm = Nothing
                End If
            End If
            ' Preview graphics are removed on every exit except a cancelled dialog, which leaves
            ' them for the user to see.
            If bQuit = False Then
                pProgMgr.pUtils.RemoveElementsByName(pMap, "UpWsh")
                pProgMgr.pUtils.RemoveElementsByName(pMap, "CPnt")
            End If

            ' Deletes the subfolders of the program's temp folder whose names start with "AH".
            ApConfigBasic.DeleteSubFolders(ApConfigBasic.GetTempFolder(), "AH", ApConfigBasic.FolderSearchType.StartWith)
            pActiveView.Refresh()
        End Try
        Return bOK
    End Function

#End Region

#End Region

End Class
