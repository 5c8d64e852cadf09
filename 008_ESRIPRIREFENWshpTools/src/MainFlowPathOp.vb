' Computes a watershed's main flow path length as a parameter value through the IWSHParamOp
' interface, with one route for local watersheds and one for global ones. Evaluate finds the local
' watershed's outlet point and walks the drainage-line network upstream along the largest drainage
' area to a head point. It then delineates the head's catchment on the flow-direction grid,
' derives the longest flow path from the rasters, trims it at the outlet, gives it Z values and
' optionally smooths it. GetGlobalParameter instead locates a precomputed 3D path through the
' CUEdge and CUMainFLowPath layers and trims it at the outlet. Both read inputs from the
' supporting-data collection and the field's layers, and set the field value to the path length
' times a unit factor. Both write their accumulated messages back under MSG in a Finally block.
Imports System.Runtime.InteropServices

''' <summary>
''' Registers the class for COM under a fixed GUID and ProgId with no generated class interface, so
''' callers reach it only through IWSHParamOp; the GUID repeats the ClassId constant at the end of
''' the class.
''' </summary>
<Guid("9419ead0-9300-46db-a918-3d2a9ea985d2"), _
 ClassInterface(ClassInterfaceType.None), _
 ProgId("ESRI.PRIREFEN.WSHPTools.MainFlowPathOp")> _
Public Class MainFlowPathOp
    Implements IWSHParamOp

    ''' <summary>
    ''' Program manager read from the PROGMGR entry of the supporting data at the start of each call
    ''' and overwritten by both methods; its utilities open workspaces, build raster environments
    ''' and name scratch feature classes.
    ''' </summary>
    Dim pApProgmgr As ESRI.PRIREFEN.ApFramework.ApProgworkMgr

    ''' <summary>
    ''' Returns 0 on success and on every early GoTo exit, and 1 only when an exception is caught.
    ''' Expects dSupportingData to hold MOID, OID, PROGMGR and LOCALFEATURE, plus MFEATURE when no
    ''' outlet point matches the local HydroID. pPolygon must be the watershed polygon, because its
    ''' envelope, area and spatial reference are used throughout. Every exit, including each GoTo
    ''' QuitMFP, passes through Finally, which writes the combined messages back to MSG.
    ''' </summary>
    Public Function Evaluate(ByRef pApField As ESRI.PRIREFEN.ApFramework.ApField, _
                               ByRef pRaster As ESRI.ArcGIS.Geodatabase.IRaster, _
                               Optional ByRef pZonalRaster As ESRI.ArcGIS.Geodatabase.IRaster = Nothing, _
                               Optional ByRef pPolygon As ESRI.ArcGIS.Geometry.IPolygon = Nothing, _
                               Optional ByRef dSupportingData As ESRI.PRIREFEN.ApFramework.dCollection = Nothing, _
                               Optional ByRef messages As ESRI.ArcGIS.Geodatabase.IGPMessages = Nothing) As Short Implements IWSHParamOp.Evaluate

        Dim pWAAPLayer As ApFramework.ApLayer
        Dim pWAFC As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim pMFPAPLayer As ApFramework.ApLayer
        Dim pDLFC As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim pCUFC As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim pFACValueRasterLayer As ESRI.ArcGIS.Carto.IRasterLayer
        Dim pFACValueRasterGeoDS As ESRI.ArcGIS.Geodatabase.IGeoDataset
        Dim pFdrRasterDS As ESRI.ArcGIS.Geodatabase.IGeoDataset
        Dim pFAGeoDS As ESRI.ArcGIS.Geodatabase.IGeoDataset
        Dim pPointFeatureCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim pPointFeature As ESRI.ArcGIS.Geodatabase.IFeature
        Dim pTheOutFC As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim pBLFC As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim oFromNode As Object
        Dim pPolygonRasterExtraEnviHelper As ESRI.ArcGIS.GeoAnalyst.IRasterAnalysisEnvironment
        Dim iFromNodeIndex As Integer
        Dim strFromNodeField As String
        Dim iToNodeIndex As Integer
        Dim strToNodeField As String
        Dim iMFPDAIndex As Integer
        Dim strNewTCFCName As String
        Dim pFileGDB As ESRI.ArcGIS.Geodatabase.IWorkspace
        Dim strScratchLocation As String
        Dim bOverWriteGDB As Boolean
        Dim pFMFFeatureCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim pMFPFeature1 As ESRI.ArcGIS.Geodatabase.IFeature
        Dim pWsHyIDField As String
        Dim iWSDrainIDIndex As Integer
        Dim iDrainIDIndex As Integer
        Dim strDrainID As String
        Dim pLFPHydroID As Object
        Dim oSelectedItem As Object
        Dim pDLFlowPath As ESRI.ArcGIS.Geometry.ICurve
        Dim pLayerGeoDS As ESRI.ArcGIS.Geodatabase.IGeoDataset
        Dim strCreateFCMsg As String
        Dim pLayerDescriptor As ESRI.ArcGIS.GeoAnalyst.IFeatureClassDescriptor
        Dim pQFilter As ESRI.ArcGIS.Geodatabase.IQueryFilter
        Dim dRasterCellSize As Double
        Dim pBasin_id As Object
        Dim pHydroOp As ESRI.ArcGIS.SpatialAnalyst.IHydrologyOp
        Dim dMaxDrainArea As Double
        Dim pBufferCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim pMainFlowPath As ESRI.ArcGIS.Geometry.ICurve
        Dim pSpatialFilterHy As ESRI.ArcGIS.Geodatabase.ISpatialFilter
        Dim pPointBuffer As ESRI.ArcGIS.Geometry.IGeometry
        Dim dPointBufferDistance As Double
        Dim pPointFromMSFeature As ESRI.ArcGIS.Geometry.IPoint
        Dim strRasterCellThreshold As String
        Dim bIsLocalWS As Boolean
        Dim pPointFromMSFeature1 As ESRI.ArcGIS.Geodatabase.IFeature
        Dim pPtInPolyCur As ESRI.ArcGIS.Geometry.ICurve
        Dim pPtInPoly As ESRI.ArcGIS.Geometry.IPoint
        Dim dLFPStartPtDist As Double
        Dim dLFPEndPtDist As Double
        Dim bRightSide As Boolean
        Dim pFdrRasterSpatialRef As ESRI.ArcGIS.Geometry.ISpatialReference
        Dim iWarnStatus As Short
        Dim strMsg As String
        Dim strWarningMsg As String
        Dim iStatus As Short
        Dim strLFPMsg As String
        Dim iMainFpIndex As Integer
        Dim pTempRasterWS As ESRI.ArcGIS.Geodatabase.IWorkspace
        Dim pApUtils As ApFramework.ApUtilsGen
        Dim strGTTDMsg As String
        Dim strSptRefLFP As String
        Dim iMFHyIDIndex As Short
        Dim oMFHyID As Object
        Dim pMFeature As ESRI.ArcGIS.Geodatabase.IFeature
        Dim pPtHeadFeatureCopy As ESRI.ArcGIS.Geometry.IPoint
        Dim pPtHeadFeatureCopy_proj As ESRI.ArcGIS.Geometry.IPoint
        Dim pLFPGeometry As ESRI.ArcGIS.Geometry.IGeometry
        Dim pSmoothingCur As ESRI.ArcGIS.Geometry.ICurve
        Dim dStreamLineLength As Double
        Dim dLFPFlowDistTo1085 As Double
        Dim dLFPSlpRatio As Double
        Dim dLFPSinu As Double
        Dim dLFP1085Slope As Double
        Dim dLFPTotSlope As Double
        Dim dLFPLength As Double
        Dim pYMinPt As ESRI.ArcGIS.Geometry.IPoint
        Dim pTotalSlopePt As ESRI.ArcGIS.Geometry.IPoint
        Dim extracted_2_extract_long_params As ExtractParams = New ExtractParams()
        Dim sUnits As String
        Dim dConvSourceUnits As Double
        Dim pMFP_chan3d_apLayer As ApFramework.ApLayer
        Dim pSlp1085MFPPointAPLayer As ApFramework.ApLayer
        Dim pIrDataset As ESRI.ArcGIS.DataSourcesRaster.IRasterProps
        Dim dDrainAreaThreshold As Double
        Dim pApLayers As ApFramework.ApLayers
        Dim pApParams_SMOOTH As ApFramework.dCollection
        Dim strTranFunctionArea As String
        Dim pCatchRaster As ESRI.ArcGIS.Geodatabase.IGeoDataset

        Try
            ' Only the watershed whose OID equals the MOID entry is processed; any other watershed
            ' gets -9999 as its value and leaves at once.
            Dim sOID As String = dSupportingData.GetValueString("MOID", "")

            Dim sOIDPField As String = dSupportingData.GetValueString("OID", "")
            If sOID <> sOIDPField Then ' Not Target Watershed
                pApField.Value = -9999
                GoTo QuitMFP
            End If
            ' iMainFpIndex is a progress marker, and the Catch block reports its latest value
            ' after "line=". The values are not in sequence (75 and 80 reappear after 260), so
            ' find a reported value by searching for it.
            iMainFpIndex = 0
            pApLayers = pApField.ApLayers

            iStatus = 0
            iWarnStatus = 0
            strWarningMsg = ""
            ' strMsg starts from whatever MSG already holds, so this call appends to earlier
            ' messages instead of replacing them.
            strMsg = dSupportingData.GetValueString("MSG", "")


            pApProgmgr = dSupportingData.GetValue("PROGMGR")
            pApUtils = pApProgmgr.pUtils

            Dim pLocalFeature As ESRI.ArcGIS.Geodatabase.IFeature = dSupportingData.GetValue("LOCALFEATURE")

            strTranFunctionArea = dSupportingData.GetValueString("GeoTransformationArea", "")


            iMainFpIndex = 10
            ' Falls back to GlobalWatershedPoint when WatershedPoint is not configured; if neither
            ' layer exists, the next line throws and the Catch reports marker 10.
            pWAAPLayer = pApLayers.GetApLayerByTagName("WatershedPoint")
            If pWAAPLayer Is Nothing Then
                pWAAPLayer = pApLayers.GetApLayerByTagName("GlobalWatershedPoint")
            End If
            pWAFC = CType(pWAAPLayer.pLayer, ESRI.ArcGIS.Carto.IFeatureLayer).FeatureClass
            ' Refreshes the layer's field indexes against the real feature class, so the .index
            ' values read later point at actual columns.
            pWAAPLayer.Fields.UpdateFieldsIndex(pWAFC)


            iMainFpIndex = 11
            pMFPAPLayer = pApLayers.GetApLayerByTagName("DrainageLine")
            pDLFC = CType(pMFPAPLayer.pLayer, ESRI.ArcGIS.Carto.IFeatureLayer).FeatureClass
            pMFPAPLayer.Fields.UpdateFieldsIndex(pDLFC)

            iMainFpIndex = 12
            ' FROMNODE and TONODE link drainage lines into a network: a line's upstream neighbours
            ' are the lines whose TONODE equals its FROMNODE, which the upstream walk below relies
            ' on.
            iFromNodeIndex = pMFPAPLayer.Fields.GetApFieldByTagName("FROMNODE").index
            strFromNodeField = pMFPAPLayer.Fields.GetApFieldByTagName("FROMNODE").Name
            iToNodeIndex = pMFPAPLayer.Fields.GetApFieldByTagName("TONODE").index
            strToNodeField = pMFPAPLayer.Fields.GetApFieldByTagName("TONODE").Name

            ' A negative index means the DRAINAREA column is missing; the upstream walk ranks
            ' lines by this value, so the method stops with a warning instead.
            iMFPDAIndex = pMFPAPLayer.Fields.GetApFieldByTagName("DRAINAREA").index
            If iMFPDAIndex < 0 Then
                iWarnStatus = 1
                strWarningMsg = "Field DrainArea must exist in " & pDLFC.AliasName & "."
                strWarningMsg = "Error when computing parameter " & pApField.TagName & " for the local watershed. " & vbCrLf & strWarningMsg
                GoTo QuitMFP

            End If

            iMainFpIndex = 13
            ' Catchment polygons are used later to narrow the raster extent to the catchment of
            ' the head drainage line.
            Dim pCUAPLayer_local As ApFramework.ApLayer = pApLayers.GetApLayerByTagName("Catchment")
            pCUFC = CType(pCUAPLayer_local.pLayer, ESRI.ArcGIS.Carto.IFeatureLayer).FeatureClass
            pCUAPLayer_local.Fields.UpdateFieldsIndex(pCUFC)


            iMainFpIndex = 15
            ' RawDEM supplies the elevation raster for the longest-flow-path computation, and its
            ' layer is the Z source for the 3D curve.
            pFACValueRasterLayer = pApLayers.GetApLayerByTagName("RawDEM").pLayer
            pFACValueRasterGeoDS = pFACValueRasterLayer.Raster

            iMainFpIndex = 16
            pFdrRasterDS = CType(pApLayers.GetApLayerByTagName("FlowDirGrid").pLayer, ESRI.ArcGIS.Carto.IRasterLayer).Raster

            iMainFpIndex = 17

            pFAGeoDS = CType(pApLayers.GetApLayerByTagName("FlowAccGrid").pLayer, ESRI.ArcGIS.Carto.IRasterLayer).Raster

            iMainFpIndex = 18
            ' The DRAINID field name of the point layer builds the outlet query, and the DRAINID
            ' index of the drainage lines gives each line's key during the upstream walk.
            iWSDrainIDIndex = pWAAPLayer.Fields.GetApFieldByTagName("DRAINID").index
            strDrainID = pWAAPLayer.Fields.GetApFieldByTagName("DRAINID").Name
            iDrainIDIndex = pMFPAPLayer.Fields.GetApFieldByTagName("DRAINID").index
            pWsHyIDField = pCUAPLayer_local.Fields.GetApFieldByTagName("HYDROID").Name

            ' Parses the field's extra parameters as key=value pairs separated by semicolons;
            ' CELLTHRESHOLD, SMOOTH and UNITS all come from this one collection.
            pApParams_SMOOTH = pApField.GetAdditionalParams("", ";", "=", False)

            strRasterCellThreshold = pApParams_SMOOTH.GetValueString("CELLTHRESHOLD", "")

            ' IsNumeric accepts values such as 12.5, which CInt later turns into 12 under banker's
            ' rounding, so only non-numeric text is rejected here.
            If Not IsNumeric(strRasterCellThreshold) Then
                iWarnStatus = 1
                strWarningMsg = "CELLTHRESHOLD needs to be a number."
                strWarningMsg = "Error when computing parameter " & pApField.TagName & " for the local watershed. " & vbCrLf & strWarningMsg

                GoTo QuitMFP
            End If

            iMainFpIndex = 30

            ' Builds a raster environment from the flow-direction raster over the polygon's
            ' envelope. Its extent may be narrowed once the head catchment is known, and Finally
            ' clears its mask and reapplies it as the default.
            pPolygonRasterExtraEnviHelper = pApProgmgr.pUtils.SetAnalysisEnvironment(pFdrRasterDS, pPolygon.Envelope)

            iMainFpIndex = 31
            pIrDataset = pFdrRasterDS

            iMainFpIndex = 32
            dRasterCellSize = pIrDataset.MeanCellSize.X

            iMainFpIndex = 33
            ' Area of one cell, e.g. 10 by 10 cells give 100; it is used to detect a watershed
            ' that covers a single cell.
            dDrainAreaThreshold = pIrDataset.MeanCellSize.X * pIrDataset.MeanCellSize.Y


            iMainFpIndex = 34
            Dim pPolyArea As ESRI.ArcGIS.Geometry.IArea = pPolygon

            iMainFpIndex = 35

            pFdrRasterSpatialRef = pFdrRasterDS.SpatialReference

            extracted_2_extract_long_params = New ExtractParams()
            ' Both areas are rounded to whole units before comparing, so a polygon of 100.3
            ' against a cell area of 100 counts as one cell. Such a watershed publishes Nothing as
            ' MAINFLOWPATH, and the field value is left unchanged.
            If Math.Round(pPolyArea.Area, 0) = Math.Round(dDrainAreaThreshold, 0) Then
                pMainFlowPath = Nothing
                dSupportingData.SetValue(pMainFlowPath, "MAINFLOWPATH")
            Else


                iMainFpIndex = 40
                ' A trailing backslash is added when missing, so workspace paths built from this
                ' folder stay well formed.
                strScratchLocation = dSupportingData.GetValueString("TempLocation", "")
                If (strScratchLocation <> "") Then
                    strScratchLocation = IIf(Right(strScratchLocation, 1) = "\", strScratchLocation, strScratchLocation & "\")
                    pTempRasterWS = pApUtils.OpenRasterWorkspace(strScratchLocation)
                End If

                ' When TempLocation is empty or cannot be opened, the configured temporary raster
                ' workspace is used, and the scratch geodatabase below is created in whichever
                ' folder was chosen.
                If pTempRasterWS Is Nothing Then
                    strScratchLocation = ApConfigWSHP.GetTempRasterWorkspace("")
                    pTempRasterWS = pApUtils.OpenRasterWorkspace(strScratchLocation)
                End If

                ' The host window handle is passed when an application object exists and 0
                ' otherwise, so the same call works with or without a UI.
                If Not pApProgmgr.pApp Is Nothing Then
                    pFileGDB = pApProgmgr.pUtils.Try2OpenOrCreateFileGDB(strScratchLocation, "AHNetTemp.gdb", pApProgmgr.pApp.hWnd, bOverWriteGDB, Nothing, True)

                Else
                    pFileGDB = pApProgmgr.pUtils.Try2OpenOrCreateFileGDB(strScratchLocation, "AHNetTemp.gdb", 0, bOverWriteGDB, Nothing, True)

                End If

                ' Unique names let repeated calls add new HeadPoint and BL classes to the same
                ' scratch geodatabase without collisions. The flow-direction raster's spatial
                ' reference keeps the head point aligned with the grid.
                strNewTCFCName = pApProgmgr.pUtils.GetUniqueFeatureClassName(pFileGDB, "HeadPoint")
                pTheOutFC = ApConfigWSHP.CreateFeatureClassGP(pFileGDB.PathName, strNewTCFCName, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, strCreateFCMsg, "", "", "", pFdrRasterSpatialRef, False)


                iMainFpIndex = 50

                strNewTCFCName = pApProgmgr.pUtils.GetUniqueFeatureClassName(pFileGDB, "BL")

                iMainFpIndex = 51
                pBLFC = ApConfigWSHP.CreateFeatureClassGP(pFileGDB.PathName, strNewTCFCName, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline, strCreateFCMsg, "", "", "", pFdrRasterSpatialRef, False)


                iMainFpIndex = 52

                ' bIsLocalWS stays True only when a drainage line is found at the outlet.
                ' pLFPHydroID keeps -999 when no line is found, and that value later selects the
                ' polygon envelope as the analysis extent.
                bIsLocalWS = True
                pLFPHydroID = -999
                iMainFpIndex = 53
                Dim iCuHydroID As Short = pLocalFeature.Class.FindField("HYDROID")
                iMainFpIndex = 54
                Dim oCUHyID As Object = pLocalFeature.Value(iCuHydroID)
                iMainFpIndex = 55
                ' Concatenating with an empty string turns DBNull or Nothing into empty text, so
                ' one test catches both missing and blank HydroID values.
                If "" & oCUHyID = "" Then
                    iWarnStatus = 1
                    strWarningMsg = "HydroID field is not populated for watershed with OID " & pLocalFeature.OID & "."
                    GoTo QuitMFP

                End If
                iMainFpIndex = 56

                pBasin_id = oCUHyID

                iMainFpIndex = 60
                '  #Get the corresponding point feature from the WatershedPoint feature class based on the value of 
                '  'the DrainID field from the local feature class. 

                iMainFpIndex = 70

                '2011.10.05: we need to always select the point feature that correspond to the watershed polygon. 
                pQFilter = New ESRI.ArcGIS.Geodatabase.QueryFilterClass
                ' The HydroID goes into the where clause unquoted, so DRAINID is treated as
                ' numeric; the first matching point is used.
                pQFilter.WhereClause = strDrainID & " = " & pBasin_id
                pPointFeatureCursor = pWAFC.Search(pQFilter, False)

                pPointFeature = pPointFeatureCursor.NextFeature

                ' When no point carries the local HydroID, MFEATURE supplies the key: its DRAINID
                ' value when that field exists and is populated, otherwise its HYDROID value.
                If pPointFeature Is Nothing Then
                    pMFeature = dSupportingData.GetValue("MFEATURE")
                    iMFHyIDIndex = pMFeature.Class.FindField("DRAINID")
                    If iMFHyIDIndex < 0 Then
                        iMFHyIDIndex = pMFeature.Class.FindField("HYDROID")
                    Else
                        oMFHyID = pMFeature.Value(iMFHyIDIndex)
                        If "" & oMFHyID = "" Then
                            iMFHyIDIndex = pMFeature.Class.FindField("HYDROID")
                        End If
                    End If
                    oMFHyID = pMFeature.Value(iMFHyIDIndex)
                    If "" & oMFHyID = "" Then
                        iWarnStatus = 1
                        strWarningMsg = "DrainID and HydroID fields are not populated for watershed with OID " & pMFeature.OID & "."
                        strWarningMsg = "Error when computing parameter " & pApField.TagName & " for the local watershed. " & vbCrLf & strWarningMsg

                        GoTo QuitMFP

                    End If

                    pQFilter = New ESRI.ArcGIS.Geodatabase.QueryFilterClass
                    pQFilter.WhereClause = strDrainID & " = " & oMFHyID
                    pPointFeatureCursor = pWAFC.Search(pQFilter, False)

                    pPointFeature = pPointFeatureCursor.NextFeature

                End If

                If Not pPointFeatureCursor Is Nothing Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pPointFeatureCursor)
                    pPointFeatureCursor = Nothing
                End If

                ' Reaching here means neither the local HydroID nor the MFEATURE key matched an
                ' outlet point.
                If pPointFeature Is Nothing Then
                    iWarnStatus = 1
                    strWarningMsg = "No corresponding " & pWAFC.AliasName & " point feature found for watershed " & oMFHyID & "."
                    strWarningMsg = "Error when computing parameter " & pApField.TagName & " for the local watershed. " & vbCrLf & strWarningMsg

                    GoTo QuitMFP

                End If

                ' ShapeCopy gives a separate geometry, so projecting and buffering it leave the
                ' stored point unchanged. The copy is projected into the polygon's spatial
                ' reference only when the reference names differ, and GeoTransformationArea guides
                ' the transformation.
                pPtHeadFeatureCopy = pPointFeature.ShapeCopy
                pPtHeadFeatureCopy_proj = pPtHeadFeatureCopy


                If Not pPtHeadFeatureCopy.SpatialReference Is Nothing AndAlso Not pPolygon.SpatialReference Is Nothing Then
                    If pPtHeadFeatureCopy.SpatialReference.Name <> pPolygon.SpatialReference.Name Then
                        Dim pGeo2PtHead As ESRI.ArcGIS.Geometry.IGeometry2 = pPtHeadFeatureCopy
                        pPtHeadFeatureCopy_proj = ESRI.PRIREFEN.ApHydro.GeometryHelper.projectGeo(pGeo2PtHead, pPolygon.SpatialReference, strTranFunctionArea, "")

                    End If
                End If

                ' Half a cell, e.g. 5 for 10-unit cells, so the search finds only drainage lines
                ' passing within half a cell of the outlet.
                dPointBufferDistance = 0.5 * dRasterCellSize


                pSpatialFilterHy = New ESRI.ArcGIS.Geodatabase.SpatialFilterClass
                pPointBuffer = CType(pPtHeadFeatureCopy_proj, ESRI.ArcGIS.Geometry.ITopologicalOperator).Buffer(dPointBufferDistance)
                ' The buffer is tagged with the polygon's reference, which the projected point was
                ' brought into.
                pPointBuffer.SpatialReference = pPolygon.SpatialReference
                pSpatialFilterHy.Geometry = pPointBuffer
                pSpatialFilterHy.GeometryField = pDLFC.ShapeFieldName
                ' Crosses picks lines that run partly inside and partly outside the buffer, not
                ' lines lying wholly within it.
                pSpatialFilterHy.SpatialRel = ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum.esriSpatialRelCrosses


                pBufferCursor = pDLFC.Search(pSpatialFilterHy, False)
                pMFPFeature1 = pBufferCursor.NextFeature


                iMainFpIndex = 80

                ' Holds an OID despite its name; -999 means no drainage line crosses the buffer.
                Dim iFoundHydroID As Integer = -999

                If pMFPFeature1 Is Nothing Then

                Else
                    ' The first feature seeds the maximum, and the loop reads it again, so the
                    ' crossing line with the largest DRAINAREA wins. Ties keep the earlier line
                    ' because the test is strictly greater, e.g. areas 3.2, 7.5, 7.5 select the
                    ' first 7.5.
                    iFoundHydroID = pMFPFeature1.OID

                    dMaxDrainArea = pMFPFeature1.Value(iMFPDAIndex)

                    Do While Not pMFPFeature1 Is Nothing
                        oSelectedItem = pMFPFeature1.Value(iMFPDAIndex)
                        If CDbl(oSelectedItem) > dMaxDrainArea Then
                            iFoundHydroID = pMFPFeature1.OID
                            dMaxDrainArea = CDbl(oSelectedItem)
                        End If
                        pMFPFeature1 = pBufferCursor.NextFeature

                    Loop

                End If

                If Not pBufferCursor Is Nothing Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pBufferCursor)
                    pBufferCursor = Nothing
                End If

                iMainFpIndex = 100
                ' With no line at the outlet, the head point is the outlet point itself and
                ' bIsLocalWS becomes False, which ComputeLFPUSGSMethod receives.
                If iFoundHydroID = -999 Then
                    bIsLocalWS = False
                    pPointFromMSFeature = New ESRI.ArcGIS.Geometry.PointClass
                    pPointFromMSFeature.PutCoords(pPtHeadFeatureCopy_proj.X, pPtHeadFeatureCopy_proj.Y)

                Else


                    iMainFpIndex = 120
                    ' Starts the upstream walk from the outlet line and records its FROMNODE,
                    ' DRAINID and shape as the current values, which the loop replaces level by
                    ' level.
                    pMFPFeature1 = pDLFC.GetFeature(iFoundHydroID)
                    oFromNode = pMFPFeature1.Value(iFromNodeIndex)
                    pLFPHydroID = pMFPFeature1.Value(iDrainIDIndex)
                    pDLFlowPath = pMFPFeature1.ShapeCopy
                    pQFilter = New ESRI.ArcGIS.Geodatabase.QueryFilterClass
                    ' FROMNODE values are placed unquoted, so node fields are treated as numeric.
                    pQFilter.WhereClause = strToNodeField & " = " & oFromNode
                    pFMFFeatureCursor = pDLFC.Search(pQFilter, False)

                    pMFPFeature1 = pFMFFeatureCursor.NextFeature
                    iMainFpIndex = 140
                    dMaxDrainArea = 0
                    Dim iCount As Short = 0


                    ' Each pass reads one upstream candidate. When the cursor runs out, a new
                    ' search from the winner's FROMNODE starts the next level, and iCount resets
                    ' so the first feature there seeds the maximum. Example: the outlet line has
                    ' FROMNODE 12, and the lines with TONODE 12 have areas 4 and 9. The 9 line's
                    ' FROMNODE, say 20, is searched next; if no line has TONODE 20, the walk stops
                    ' with the 9 line as pDLFlowPath. Without upstream lines the loop never runs
                    ' and the outlet line stays.
                    While Not pMFPFeature1 Is Nothing
                        iCount += 1

                        oSelectedItem = pMFPFeature1.Value(iMFPDAIndex)

                        ' A missing DRAINAREA or FROMNODE ends the method; Finally adds
                        ' strWarningMsg to MSG and the return value is 0.
                        If IsDBNull(oSelectedItem) Then
                            strWarningMsg = "DrainArea is not populated in the Drainage Line feature class!"
                            strWarningMsg = "Error when computing parameter " & pApField.TagName & " for the local watershed. " & vbCrLf & strWarningMsg

                            GoTo QuitMFP

                        End If

                        If IsDBNull(oFromNode) Then
                            strWarningMsg = "FromNode is not populated in the Drainage Line feature class!"
                            strWarningMsg = "Error when computing parameter " & pApField.TagName & " for the local watershed. " & vbCrLf & strWarningMsg

                            GoTo QuitMFP

                        End If


                        iMainFpIndex = 150

                        If iCount = 1 Then
                            dMaxDrainArea = oSelectedItem
                            pDLFlowPath = pMFPFeature1.ShapeCopy
                            pLFPHydroID = pMFPFeature1.Value(iDrainIDIndex)
                            oFromNode = pMFPFeature1.Value(iFromNodeIndex)
                        Else
                            If iCount > 1 Then
                                If CDbl(oSelectedItem) > dMaxDrainArea Then
                                    oFromNode = pMFPFeature1.Value(iFromNodeIndex)
                                    dMaxDrainArea = oSelectedItem
                                    pLFPHydroID = pMFPFeature1.Value(iDrainIDIndex)
                                    pDLFlowPath = pMFPFeature1.ShapeCopy
                                End If
                            End If


                            iMainFpIndex = 160

                        End If

                        pMFPFeature1 = pFMFFeatureCursor.NextFeature

                        iMainFpIndex = 170

                        ' Moving up one level: the old cursor is released before the new search
                        ' replaces it, and dMaxDrainArea is reset so areas from the previous level
                        ' do not compete.
                        If pMFPFeature1 Is Nothing Then
                            If Not pFMFFeatureCursor Is Nothing Then
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFMFFeatureCursor)
                                pFMFFeatureCursor = Nothing
                            End If

                            iCount = 0
                            dMaxDrainArea = 0
                            pQFilter = New ESRI.ArcGIS.Geodatabase.QueryFilterClass
                            pQFilter.WhereClause = strToNodeField & " = " & oFromNode
                            pFMFFeatureCursor = pDLFC.Search(pQFilter, False)

                            pMFPFeature1 = pFMFFeatureCursor.NextFeature

                        End If

                    End While

                    iMainFpIndex = 171

                    pPointFromMSFeature = New ESRI.ArcGIS.Geometry.PointClass

                    iMainFpIndex = 175

                    ' Places the head point a quarter cell along the most upstream line from its
                    ' start, e.g. 2.5 units in for 10-unit cells, so it lies on the line itself
                    ' rather than at its end node.
                    pDLFlowPath.QueryPoint(ESRI.ArcGIS.Geometry.esriSegmentExtension.esriNoExtension, 0.25 * dRasterCellSize, False, pPointFromMSFeature)
                    iMainFpIndex = 180

                End If

                iMainFpIndex = 200
                ' If no line was found, the extent becomes the polygon envelope. Otherwise it
                ' becomes the envelope of the catchment whose HYDROID equals the head line's
                ' DRAINID, a smaller area for the watershed operation. If no such catchment
                ' exists, the extent from SetAnalysisEnvironment stays.
                If pLFPHydroID = -999 Then

                    pPolygonRasterExtraEnviHelper.SetExtent(ESRI.ArcGIS.GeoAnalyst.esriRasterEnvSettingEnum.esriRasterEnvValue, pPolygon.Envelope, pFdrRasterDS)
                    pPolygonRasterExtraEnviHelper.SetAsNewDefaultEnvironment()

                Else

                    pQFilter = New ESRI.ArcGIS.Geodatabase.QueryFilterClass
                    pQFilter.WhereClause = pWsHyIDField & " = " & pLFPHydroID
                    pPointFeatureCursor = pCUFC.Search(pQFilter, False)
                    Dim ptinHydrIDCU As ESRI.ArcGIS.Geodatabase.IFeature = pPointFeatureCursor.NextFeature

                    If Not pPointFeatureCursor Is Nothing Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(pPointFeatureCursor)
                        pPointFeatureCursor = Nothing
                    End If

                    If Not ptinHydrIDCU Is Nothing Then
                        pPolygonRasterExtraEnviHelper.SetExtent(ESRI.ArcGIS.GeoAnalyst.esriRasterEnvSettingEnum.esriRasterEnvValue, ptinHydrIDCU.Extent.Envelope, pFdrRasterDS)
                        pPolygonRasterExtraEnviHelper.SetAsNewDefaultEnvironment()
                    End If

                End If


                iMainFpIndex = 220

                ' Writes the head point as the only new feature. The descriptor then selects it by
                ' OID, with the OID field as its value, so the watershed operation gets exactly
                ' one pour point.
                pPointFromMSFeature1 = pTheOutFC.CreateFeature
                pPointFromMSFeature1.Shape = pPointFromMSFeature
                pPointFromMSFeature1.Store()

                pQFilter = New ESRI.ArcGIS.Geodatabase.QueryFilterClass
                pQFilter.WhereClause = pTheOutFC.OIDFieldName & "=" & pPointFromMSFeature1.OID
                pLayerDescriptor = New ESRI.ArcGIS.GeoAnalyst.FeatureClassDescriptorClass
                pLayerDescriptor.Create(pTheOutFC, pQFilter, pTheOutFC.OIDFieldName)

                pLayerGeoDS = CType(pLayerDescriptor, ESRI.ArcGIS.Geodatabase.IGeoDataset)

                pHydroOp = New ESRI.ArcGIS.SpatialAnalyst.RasterHydrologyOpClass

                ' Treating the hydrology operator as a raster environment sends its output to the
                ' scratch workspace. After this assignment, Finally clears the mask on the
                ' operator's environment rather than on the one built earlier.
                If Not pTempRasterWS Is Nothing Then
                    pPolygonRasterExtraEnviHelper = pHydroOp
                    pPolygonRasterExtraEnviHelper.OutWorkspace = (pTempRasterWS)
                End If

                ' Delineates the area draining to the head point on the flow-direction grid; this
                ' catchment raster bounds the longest-flow-path search.
                pCatchRaster = pHydroOp.Watershed(pFdrRasterDS, pLayerGeoDS)

                If Not pLayerDescriptor Is Nothing Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pLayerDescriptor)
                    pLayerDescriptor = Nothing

                End If

                iMainFpIndex = 240
                iMainFpIndex = 241
                ' Derives the longest flow path from the catchment, DEM, flow-direction and
                ' flow-accumulation rasters, with CELLTHRESHOLD converted by CInt. Any text
                ' returned in strLFPMsg counts as failure and ends the method with that text
                ' appended to strMsg.
                pLFPGeometry = ApConfigWSHP.ComputeLFPUSGSMethod(pCatchRaster, pFACValueRasterGeoDS, pFdrRasterDS, pFAGeoDS, CInt(strRasterCellThreshold), pFileGDB, bIsLocalWS, strLFPMsg, pTempRasterWS, messages, True)
                iMainFpIndex = 242
                If strLFPMsg <> "" Then
                    iWarnStatus = 1
                    strMsg = strMsg & vbCrLf & strLFPMsg
                    GoTo QuitMFP
                End If

                iMainFpIndex = 260
                If Not pLFPGeometry Is Nothing Then
                    pMainFlowPath = pLFPGeometry
                    pPtInPoly = New ESRI.ArcGIS.Geometry.PointClass
                    ' With asRatio False, dLFPStartPtDist is the distance along the path to the
                    ' point nearest the outlet, and GetSubcurve keeps the stretch from the path
                    ' start to it. Example: a 1200-long path whose nearest point lies 1150 along
                    ' is cut to 1150, dropping the part past the outlet.
                    pMainFlowPath.QueryPointAndDistance(ESRI.ArcGIS.Geometry.esriSegmentExtension.esriNoExtension, pPtHeadFeatureCopy_proj, False, pPtInPoly, dLFPStartPtDist, dLFPEndPtDist, bRightSide)
                    pMainFlowPath.GetSubcurve(0, dLFPStartPtDist, False, pPtInPolyCur)
                    iMainFpIndex = 280


                    strSptRefLFP = ""
                    If Not pPtInPolyCur Is Nothing Then
                        pPtInPolyCur.SpatialReference = pPolygon.SpatialReference
                    End If

                    ' Create3DCurve gets the trimmed curve, the DEM layer and pMainFlowPath;
                    ' pMainFlowPath is then smoothed, measured and stored, and any
                    ' spatial-reference message lands in strSptRefLFP for Finally.
                    ApConfigWSHP.Create3DCurve(pPtInPolyCur, pFACValueRasterLayer, pMainFlowPath, strSptRefLFP, messages)
                    If Not pApParams_SMOOTH Is Nothing Then
                        ' Smoothing runs unless SMOOTH is exactly 0 after trimming, so a missing
                        ' SMOOTH key also smooths.
                        If Trim(CStr(pApParams_SMOOTH.GetValueString("SMOOTH", ""))) <> "0" Then

                            ApConfigWSHP.SmoothZCurve(pMainFlowPath, pSmoothingCur, "")
                            pMainFlowPath = pSmoothingCur


                        End If
                    End If


                    ' A reference missing after 3D conversion or smoothing is filled from the
                    ' polygon before the path is published.
                    If pMainFlowPath.SpatialReference Is Nothing Then
                        pMainFlowPath.SpatialReference = pPolygon.SpatialReference
                    End If
                    ' Publishes the path under MAINFLOWPATH so later operations sharing this
                    ' collection can reuse it.
                    dSupportingData.SetValue(pMainFlowPath, "MAINFLOWPATH")
                    iMainFpIndex = 75

                    If Not pMainFlowPath Is Nothing Then
                        ' Returns the 10-85 distance, slope ratio, sinuosity, 10-85 slope, total
                        ' slope, length and two points through its ByRef arguments; only the
                        ' length feeds the field value, and the rest go to the output layers
                        ' below.
                        ApConfigWSHP.ComputeFlowPathParameters(pMainFlowPath, dLFPFlowDistTo1085, dLFPSlpRatio, dLFPSinu, dLFP1085Slope, dLFPTotSlope, dLFPLength, pYMinPt, pTotalSlopePt, messages)

                        ' The factor stays 1 when UNITS is empty; otherwise GetUnitConv sets it
                        ' and may leave a message in strGTTDMsg. Example: a length of 1500 with a
                        ' factor of 0.001 gives 1.5.
                        dConvSourceUnits = 1
                        sUnits = pApParams_SMOOTH.GetValueString("UNITS", "")

                        If sUnits <> "" Then
                            extracted_2_extract_long_params.GetUnitConv(sUnits, dConvSourceUnits, strGTTDMsg)
                        End If

                        dStreamLineLength = dLFPLength * dConvSourceUnits

                        pApField.Value = dStreamLineLength

                    End If

                    '3 dimensional Main Flow Path
                    '-----------------------------------------
                    iMainFpIndex = 80
                    ' Both outputs are optional: the 3D path is stored only when MainFlowPath3D
                    ' has a layer, and the 10-85 points only when Slp1085MFPPoint does. Missing
                    ' spatial references are first taken from the polygon.
                    If Not pApLayers Is Nothing Then
                        pMFP_chan3d_apLayer = pApLayers.GetApLayerByTagName("MainFlowPath3D")
                        If Not pMFP_chan3d_apLayer Is Nothing Then
                            If Not pMFP_chan3d_apLayer.pLayer Is Nothing Then
                                If pMainFlowPath.SpatialReference Is Nothing Then
                                    pMainFlowPath.SpatialReference = pPolygon.SpatialReference
                                End If
                                iMainFpIndex = 81
                                ApConfigWSHP.StoreLongestFlowPath(pMainFlowPath, pMFP_chan3d_apLayer, pLocalFeature, dLFPFlowDistTo1085, dLFPSlpRatio, dLFPSinu, dLFP1085Slope, dLFPTotSlope, dLFPLength, pBasin_id, strMsg, strTranFunctionArea, messages)
                                iMainFpIndex = 82
                            End If
                        End If

                        pSlp1085MFPPointAPLayer = pApLayers.GetApLayerByTagName("Slp1085MFPPoint")
                        If Not pSlp1085MFPPointAPLayer Is Nothing Then
                            If Not pSlp1085MFPPointAPLayer.pLayer Is Nothing Then
                                If pYMinPt.SpatialReference Is Nothing Then
                                    pYMinPt.SpatialReference = pPolygon.SpatialReference
                                End If
                                If pTotalSlopePt.SpatialReference Is Nothing Then
                                    pTotalSlopePt.SpatialReference = pPolygon.SpatialReference
                                End If
                                ' pBasin_id, the local HydroID, keys both stored records to the
                                ' watershed.
                                ApConfigWSHP.Store1085Point(pSlp1085MFPPointAPLayer, pBasin_id, dLFPFlowDistTo1085, dLFPSlpRatio, pYMinPt, pTotalSlopePt, strMsg, strTranFunctionArea, messages)
                            End If
                        End If
                    End If

                End If


            End If
            ' Reached only when no exception occurs; GoTo exits skip it, but iStatus still holds
            ' its starting value of 0 there.
            iStatus = 0
        Catch ex As Exception
            ' With no warning pending, the exception message and marker form the text. With a
            ' warning pending, strWarningMsg is folded in here and then cleared, so Finally does
            ' not append it a second time.
            If iWarnStatus = 0 Then
                If strMsg = "" Then
                    strMsg = "Error when computing parameter " & pApField.TagName & " for the local watershed: " & ex.Message & " line= " & iMainFpIndex & "."
                Else
                    strMsg = strMsg & vbCrLf & "Error when computing parameter " & pApField.TagName & ": " & ex.Message & " line= " & iMainFpIndex & "."

                End If
            Else
                If strMsg = "" Then

                    strMsg = "Error when computing parameter " & pApField.TagName & " for the local watershed. " & vbCrLf & strWarningMsg & " line= " & iMainFpIndex & "."

                Else
                    strMsg = strMsg & vbCrLf & "Error when computing parameter " & pApField.TagName & " for the local watershed. " & vbCrLf & strWarningMsg & " line= " & iMainFpIndex & "."


                End If
                strWarningMsg = ""

            End If

            ' The full exception text, stack trace included, goes both to the geoprocessing
            ' messages when supplied and to strMsg.
            If Not messages Is Nothing Then
                messages.AddWarning("Error in MainFlowPath Evaluate: " & ex.ToString)
            End If

            strMsg = strMsg & vbCrLf & ex.ToString

            iStatus = 1
        Finally
            ' Runs on every exit, including GoTo QuitMFP: COM cursors and the descriptor are
            ' released explicitly, and the environment's mask is cleared and reapplied as the
            ' default so later raster work does not inherit it.
            If Not pPointFeatureCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pPointFeatureCursor)
                pPointFeatureCursor = Nothing
            End If
            If Not pPolygonRasterExtraEnviHelper Is Nothing Then
                pPolygonRasterExtraEnviHelper.Mask = Nothing
                pPolygonRasterExtraEnviHelper.SetAsNewDefaultEnvironment()
            End If
            If Not pLayerDescriptor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pLayerDescriptor)
                pLayerDescriptor = Nothing
            End If
            If Not pFMFFeatureCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFMFFeatureCursor)
                pFMFFeatureCursor = Nothing
            End If
            If Not pBufferCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pBufferCursor)
                pFMFFeatureCursor = Nothing
            End If

            ' Appends the pending warning, unit-conversion and spatial-reference messages in that
            ' order, each on its own line, without a leading break when strMsg is empty.
            If strWarningMsg <> "" Then
                If strMsg <> "" Then
                    strMsg = strMsg & vbCrLf & strWarningMsg
                Else
                    strMsg = strWarningMsg
                End If


            End If

            If strGTTDMsg <> "" Then
                If strMsg <> "" Then
                    strMsg = strMsg & vbCrLf & strGTTDMsg
                Else
                    strMsg = strGTTDMsg

                End If


            End If

            If strSptRefLFP <> "" Then
                If strMsg <> "" Then
                    strMsg = strMsg & vbCrLf & strSptRefLFP
                Else
                    strMsg = strSptRefLFP

                End If


            End If
            ' The caller reads outcome details from MSG, since the return value only separates
            ' caught exceptions from everything else.
            dSupportingData.SetValue(strMsg, "MSG")

        End Try
' Landing point for early exits; Finally has already run when control arrives here.
QuitMFP:
        Evaluate = iStatus

    End Function

    ''' <summary>
    ''' Computes the parameter for a global watershed from precomputed layers instead of rasters. It
    ''' finds the CUEdge at the watershed point, follows that edge's MFPID to a 3D path in
    ''' CUMainFLowPath, trims it at the outlet, optionally smooths it and measures it. Needs
    ''' MFEATURE and PROGMGR in dSupportingData. Returns 1 only on a caught exception; configuration
    ''' problems exit with 0 and a line in MSG.
    ''' </summary>
    Public Function GetGlobalParameter(ByRef pApField As ESRI.PRIREFEN.ApFramework.ApField, _
                                        Optional ByRef pRaster As ESRI.ArcGIS.Geodatabase.IRaster = Nothing, _
                                        Optional ByRef pZonalRaster As ESRI.ArcGIS.Geodatabase.IRaster = Nothing, _
                                        Optional ByRef pPolygon As ESRI.ArcGIS.Geometry.IPolygon = Nothing, _
                                        Optional ByRef dSupportingData As ESRI.PRIREFEN.ApFramework.dCollection = Nothing) As Short Implements IWSHParamOp.GetGlobalParameter


        Dim iStatus As Short
        Dim iWarnStatus As Short
        Dim strMsg As String
        Dim strWarningMsg As String
        Dim iMainFpIndex As Short
        Dim strWarningMsg2 As String
        Dim strGTTDMsg As String
        Dim dLFPLength As Double
        Dim dLFPFlowDistTo1085 As Double
        Dim dLFPSlpRatio As Double
        Dim dLFPSinu As Double
        Dim dLFP1085Slope As Double
        Dim dLFPTotSlope As Double
        Dim pNewPtMFP As ESRI.ArcGIS.Geometry.IPoint
        Dim pTotSlopePt As ESRI.ArcGIS.Geometry.IPoint
        Dim iROCount As Integer
        Dim pNROMFPCursor As ESRI.ArcGIS.Geodatabase.ICursor
        Dim pHLPFeatureCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim pMFPFCur As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim pExtractDLHeadCursorFC As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim pMFP3DFeature As ESRI.ArcGIS.Geometry.ICurve
        Dim pPtInPoly As ESRI.ArcGIS.Geometry.IPoint
        Dim dLFPStartPtDist As Double
        Dim dLFPEndPtDist As Double
        Dim bRightSide As Boolean
        Dim pSmoothingCur As ESRI.ArcGIS.Geometry.ICurve
        Dim pLFPHydroID As Object

        Dim pWAAPLayer As ApFramework.ApLayer
        Dim pWAFC As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim pApLayers As ApFramework.ApLayers
        Dim pCUMFPAPLayer As ApFramework.ApLayer
        Dim pCUMFP3DFC As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim pHLIDField As ApFramework.ApField
        Dim pMFPAPLayer As ApFramework.ApLayer
        Dim pMFPFLayer As ESRI.ArcGIS.Carto.IFeatureLayer
        Dim pMFPFC As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim pMFPIDField As ApFramework.ApField
        Dim iDLIDIndex As Integer
        Dim strDrainID As String
        Dim pDLWhereClause As String
        Dim pQFilter As ESRI.ArcGIS.Geodatabase.IQueryFilter
        Dim pPtHeadFeatureCopy As ESRI.ArcGIS.Geometry.IPoint
        Dim pPtHeadFeatureCopy_proj As ESRI.ArcGIS.Geometry.IPoint
        Dim pDLLocalFeature As ESRI.ArcGIS.Geodatabase.IFeature
        Dim pMainFlowPathTemp As ESRI.ArcGIS.Geometry.ICurve
        Dim pLPNodeStart As ESRI.ArcGIS.Geometry.IPoint
        Dim pLPNodeEnd As ESRI.ArcGIS.Geometry.IPoint
        Dim oMFPIDTemp As Object
        Dim pLFP_chan3d_apLayer As ApFramework.ApLayer
        Dim pSlp1085LFPPointAPLayer As ApFramework.ApLayer


        Try
            iMainFpIndex = 0
            iStatus = 0
            iWarnStatus = 0
            strWarningMsg = ""
            strMsg = dSupportingData.GetValueString("MSG", "")


            ' MFEATURE is the global watershed; its HYDROID value selects the outlet point below.
            Dim pFeature As ESRI.ArcGIS.Geodatabase.IFeature = dSupportingData.GetValue("MFEATURE")
            iMainFpIndex = 10

            pApProgmgr = dSupportingData.GetValue("PROGMGR")
            Dim strGeoTransArea As String = dSupportingData.GetValueString("GeoTransformationArea", "")

            pApLayers = pApField.ApLayers
            pWAAPLayer = pApLayers.GetApLayerByTagName("WatershedPoint")
            pWAFC = CType(pWAAPLayer.pLayer, ESRI.ArcGIS.Carto.IFeatureLayer).FeatureClass
            pWAAPLayer.Fields.UpdateFieldsIndex(pWAFC)

            ' Only the mean cell size is read from this raster, to size the search buffer.
            Dim pBasicConstRasterLayer As ESRI.ArcGIS.Carto.IRasterLayer = pApLayers.GetApLayerByTagName("RawDEM").pLayer
            Dim pFlowAccRasterDS As ESRI.ArcGIS.Geodatabase.IGeoDataset = pBasicConstRasterLayer.Raster

            pCUMFPAPLayer = pApLayers.GetApLayerByTagName("CUMainFLowPath")
            iMainFpIndex = 20

            ' Each missing layer or field ends the method with a line appended to strMsg; Finally
            ' then writes MSG.
            If pCUMFPAPLayer Is Nothing Then
                iWarnStatus = 1
                strMsg = strMsg & vbCrLf & "Slope 10-85 cannot be computed for global watersheds. Input CUMainFLowPath is not defined in the XML."

                GoTo QuitGlobalMFP

            End If
            pCUMFP3DFC = CType(pCUMFPAPLayer.pLayer, ESRI.ArcGIS.Carto.IFeatureLayer).FeatureClass
            pCUMFPAPLayer.Fields.UpdateFieldsIndex(pCUMFP3DFC)

            pHLIDField = pCUMFPAPLayer.Fields.GetApFieldByTagName("HYDROID")
            If pHLIDField Is Nothing Then
                iWarnStatus = 1
                strMsg = strMsg & vbCrLf & "Field HydroID not found in feature class " & pCUMFP3DFC.AliasName & "."

                GoTo QuitGlobalMFP

            End If

            iMainFpIndex = 30
            pMFPAPLayer = pApLayers.GetApLayerByTagName("CUEdge")
            If pMFPAPLayer Is Nothing Then
                iWarnStatus = 1
                strMsg = strMsg & vbCrLf & "Slope 10-85 cannot be computed for global watersheds. Input CUEdge is not defined in the XML."

                GoTo QuitGlobalMFP

            End If

            pMFPFLayer = pMFPAPLayer.pLayer
            pMFPFC = pMFPFLayer.FeatureClass
            pMFPAPLayer.Fields.UpdateFieldsIndex(pMFPFC)
            pMFPIDField = pMFPAPLayer.Fields.GetApFieldByTagName("MFPID")

            If pMFPIDField Is Nothing Then
                iWarnStatus = 1
                strMsg = strMsg & vbCrLf & "Field MFPID not found in feature class " & pMFPFC.AliasName & "."

                GoTo QuitGlobalMFP

            End If
            iMainFpIndex = 40
            Dim pMFPTable As ESRI.ArcGIS.Geodatabase.ITable = pMFPFLayer
            ' Fills a cursor and a row count for the CUEdge layer; a count of 0 means there are no
            ' edges to search, so the method stops.
            ApConfigWSHP.GetCursorSelNoSel(pMFPTable, pNROMFPCursor, iROCount, False)

            Dim pCRMFPLayer As ESRI.ArcGIS.Carto.ILayer = CType(pMFPTable, ESRI.ArcGIS.Carto.ILayer)

            If iROCount = 0 Then
                iWarnStatus = 1
                strMsg = strMsg & vbCrLf & "No features found in " & pMFPFLayer.Name & "."

                GoTo QuitGlobalMFP

            End If

            iMainFpIndex = 50
            Dim pRasterProps As ESRI.ArcGIS.DataSourcesRaster.IRasterProps = pFlowAccRasterDS

            iMainFpIndex = 51
            Dim dRasterCellSize_GF As Double = pRasterProps.MeanCellSize.X

            iMainFpIndex = 52


            iMainFpIndex = 60

            iDLIDIndex = pWAAPLayer.Fields.GetApFieldByTagName("DRAINID").index
            strDrainID = pWAAPLayer.Fields.GetApFieldByTagName("DRAINID").Name

            Dim iCuHydroID As Short = pFeature.Class.FindField("HYDROID")

            Dim oCUHyID As Object = pFeature.Value(iCuHydroID)

            ' Concatenation with an empty string catches both DBNull and blank HydroID values.
            If "" & oCUHyID = "" Then
                iWarnStatus = 1
                strWarningMsg = "HydroID field is not populated for watershed with OID " & pFeature.OID & "."

                GoTo QuitGlobalMFP

            End If
            pLFPHydroID = oCUHyID

            iMainFpIndex = 70

            '2011.10.05: we need to always select the point feature that correspond to the watershed polygon. 
            pQFilter = New ESRI.ArcGIS.Geodatabase.QueryFilterClass
            ' If no point has this DRAINID, pLPFeature is Nothing, the ShapeCopy below throws, and
            ' the Catch reports it with status 1.
            pQFilter.WhereClause = strDrainID & " = " & oCUHyID
            pHLPFeatureCursor = pWAFC.Search(pQFilter, False)

            Dim pLPFeature As ESRI.ArcGIS.Geodatabase.IFeature = pHLPFeatureCursor.NextFeature

            If Not pHLPFeatureCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pHLPFeatureCursor)
                pHLPFeatureCursor = Nothing
            End If

            iMainFpIndex = 80
            Dim pHeadPtGeodset As ESRI.ArcGIS.Geodatabase.IGeoDataset
            pHeadPtGeodset = pMFPFC
            pPtHeadFeatureCopy = pLPFeature.ShapeCopy
            pPtHeadFeatureCopy_proj = pPtHeadFeatureCopy
            ' The outlet is projected into the CUEdge layer's reference when the names differ, so
            ' the buffer and the spatial query share one reference.
            If Not pPtHeadFeatureCopy.SpatialReference Is Nothing AndAlso Not pHeadPtGeodset.SpatialReference Is Nothing Then
                If pPtHeadFeatureCopy.SpatialReference.Name <> pHeadPtGeodset.SpatialReference.Name Then
                    Dim pGeo2PtHead As ESRI.ArcGIS.Geometry.IGeometry2 = pPtHeadFeatureCopy
                    pPtHeadFeatureCopy_proj = ESRI.PRIREFEN.ApHydro.GeometryHelper.projectGeo(pGeo2PtHead, pHeadPtGeodset.SpatialReference, strGeoTransArea, "")

                End If
            End If
            iMainFpIndex = 81
            Dim pTopoPt As ESRI.ArcGIS.Geometry.ITopologicalOperator
            pTopoPt = pPtHeadFeatureCopy_proj
            iMainFpIndex = 82
            Dim pPointBufferDistance As Double
            ' Half a cell of the DEM, e.g. 5 for 10-unit cells.
            pPointBufferDistance = 0.5 * dRasterCellSize_GF
            iMainFpIndex = 83
            Dim pPointBuffer As ESRI.ArcGIS.Geometry.IGeometry
            pPointBuffer = pTopoPt.Buffer(pPointBufferDistance)
            iMainFpIndex = 84
            Dim pSpatialFilterHy As ESRI.ArcGIS.Geodatabase.ISpatialFilter
            pSpatialFilterHy = New ESRI.ArcGIS.Geodatabase.SpatialFilterClass
            iMainFpIndex = 85
            pSpatialFilterHy.Geometry = pPointBuffer
            pSpatialFilterHy.GeometryField = pMFPFC.ShapeFieldName

            ' Intersects, unlike the Crosses test in Evaluate, also returns edges that start or
            ' end inside the buffer, which the start-point test below depends on.
            pSpatialFilterHy.SpatialRel = ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum.esriSpatialRelIntersects
            iMainFpIndex = 86
            pMFPFCur = pMFPFC.Search(pSpatialFilterHy, False)
            iMainFpIndex = 87
            Dim pMFPFeatureTemp As ESRI.ArcGIS.Geodatabase.IFeature
            pMFPFeatureTemp = pMFPFCur.NextFeature

            If pMFPFeatureTemp Is Nothing Then
                iWarnStatus = 1
                strWarningMsg = "No " & pMFPFC.AliasName & " feature found under the watershed point associated to watershed with OID " & pFeature.OID & "."

                GoTo QuitGlobalMFP

            End If
            iMainFpIndex = 88

            ' The first edge found seeds both the selected MFPID and the candidate that the loop
            ' tests.
            Dim pMFPFeature2 As ESRI.ArcGIS.Geometry.ICurve = pMFPFeatureTemp.ShapeCopy
            oMFPIDTemp = pMFPFeatureTemp.Value(pMFPIDField.index)
            Dim oMFPIDTemp2 As Object = pMFPFeatureTemp.Value(pMFPIDField.index)

            pMFPFeatureTemp = pMFPFCur.NextFeature()
            Dim pRelationalOp As ESRI.ArcGIS.Geometry.IRelationalOperator
            pRelationalOp = pPointBuffer


            ' Picks the CUEdge whose start point lies inside the half-cell buffer, which is
            ' the edge that begins at the watershed point. The loop tests every edge but the
            ' last, which the line after the loop tests; that line also re-tests the edge the
            ' loop stopped on, with the same result. If no edge starts inside the buffer, the
            ' first edge's MFPID stays selected, so a single edge is selected either way.
            Do While Not pMFPFeatureTemp Is Nothing

                If pRelationalOp.Contains(pMFPFeature2.FromPoint) Then
                    oMFPIDTemp = oMFPIDTemp2
                    pMFPFeatureTemp = Nothing
                Else
                    pMFPFeature2 = pMFPFeatureTemp.ShapeCopy
                    oMFPIDTemp2 = pMFPFeatureTemp.Value(pMFPIDField.index)
                    pMFPFeatureTemp = pMFPFCur.NextFeature()
                End If


            Loop
            If pRelationalOp.Contains(pMFPFeature2.FromPoint) Then oMFPIDTemp = oMFPIDTemp2

            If Not pMFPFCur Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pMFPFCur)
                pMFPFCur = Nothing
            End If


            iMainFpIndex = 90
            Dim pHLDQFilter As ESRI.ArcGIS.Geodatabase.IQueryFilter
            iMainFpIndex = 100


            pHLDQFilter = New ESRI.ArcGIS.Geodatabase.QueryFilterClass
            ' The MFPID is placed unquoted against the HydroID field of CUMainFLowPath, so both
            ' are treated as numeric; only the first match is used.
            pHLDQFilter.WhereClause = pHLIDField.Name & " = " & oMFPIDTemp & ""
            iMainFpIndex = 109
            pExtractDLHeadCursorFC = pCUMFP3DFC.Search(pHLDQFilter, False)

            iMainFpIndex = 110
            pDLLocalFeature = pExtractDLHeadCursorFC.NextFeature
            iMainFpIndex = 111
            If Not pDLLocalFeature Is Nothing Then pMFP3DFeature = pDLLocalFeature.ShapeCopy

            If Not pExtractDLHeadCursorFC Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pExtractDLHeadCursorFC)
                pExtractDLHeadCursorFC = Nothing
            End If
            iMainFpIndex = 15

            ' No matching 3D path, or a matching path without a shape, ends the method here with a
            ' message.
            If pMFP3DFeature Is Nothing Then
                iWarnStatus = 1
                strMsg = strMsg & vbCrLf & "Main flow path associated to the global network could not be located!"

                GoTo QuitGlobalMFP

            End If

            Dim pMain3DFlowPath As ESRI.ArcGIS.Geometry.ICurve = pMFP3DFeature
            ' Start and end nodes are read from the untrimmed path.
            pLPNodeStart = pMFP3DFeature.FromPoint
            pLPNodeEnd = pMFP3DFeature.ToPoint

            iMainFpIndex = 301

            iMainFpIndex = 3001
            pPtInPoly = New ESRI.ArcGIS.Geometry.PointClass
            ' Here asRatio is True, so dLFPStartPtDist is a fraction of the path length, and
            ' GetSubcurve reads it the same way. Example: an outlet nearest the point 80 percent
            ' along keeps the first 80 percent of the path.
            pMain3DFlowPath.QueryPointAndDistance(ESRI.ArcGIS.Geometry.esriSegmentExtension.esriNoExtension, pPtHeadFeatureCopy_proj, True, pPtInPoly, dLFPStartPtDist, dLFPEndPtDist, bRightSide)
            iMainFpIndex = 3002
            pMain3DFlowPath.GetSubcurve(0, dLFPStartPtDist, True, pMainFlowPathTemp)
            iMainFpIndex = 3003
            pMain3DFlowPath = pMainFlowPathTemp
            iMainFpIndex = 302
            Dim pApParams_local As ApFramework.dCollection
            pApParams_local = pApField.GetAdditionalParams("", ";", "=", False)

            If Not pApParams_local Is Nothing Then

                ' As in Evaluate, anything but an exact 0 after trimming, including a missing key,
                ' turns smoothing on.
                If Trim(CStr(pApParams_local.GetValueString("SMOOTH", ""))) <> "0" Then
                    ApConfigWSHP.SmoothZCurve(pMain3DFlowPath, pSmoothingCur, "")
                    pMain3DFlowPath = pSmoothingCur
                End If
            End If

            iMainFpIndex = 304
            ' Nothing is passed for geoprocessing messages here and in the store calls below,
            ' since this method has no messages argument.
            ApConfigWSHP.ComputeFlowPathParameters(pMain3DFlowPath, dLFPFlowDistTo1085, dLFPSlpRatio, dLFPSinu, dLFP1085Slope, dLFPTotSlope, dLFPLength, pNewPtMFP, pTotSlopePt, Nothing)
            Dim dConvSourceUnits As Double = 1
            iMainFpIndex = 305
            Dim extracted_2_extract_long_params As ExtractParams
            extracted_2_extract_long_params = New ExtractParams()

            Dim sUnits As String = pApParams_local.GetValueString("UNITS", "")
            iMainFpIndex = 45
            Dim dStreamLineLength As Double
            If sUnits <> "" Then
                extracted_2_extract_long_params.GetUnitConv(sUnits, dConvSourceUnits, strGTTDMsg)
            End If

            ' Same unit rule as Evaluate: the factor stays 1 unless UNITS names a conversion.
            dStreamLineLength = dLFPLength * dConvSourceUnits

            pApField.Value = dStreamLineLength

            iMainFpIndex = 55

            pLFP_chan3d_apLayer = pApLayers.GetApLayerByTagName("MainFlowPath3D")
            iMainFpIndex = 60

            If Not pLFP_chan3d_apLayer Is Nothing Then
                If Not pLFP_chan3d_apLayer.pLayer Is Nothing Then
                    ' Missing references on the path and the 10-85 points come from the projected
                    ' outlet, which carries the CUEdge reference after projection or the point's
                    ' own reference otherwise.
                    If pMain3DFlowPath.SpatialReference Is Nothing Then
                        If Not pPtHeadFeatureCopy_proj Is Nothing Then pMain3DFlowPath.SpatialReference = pPtHeadFeatureCopy_proj.SpatialReference
                    End If
                    ' pLFPHydroID here is the global watershed's HydroID, so the stored records
                    ' are keyed to it.
                    ApConfigWSHP.StoreLongestFlowPath(pMain3DFlowPath, pLFP_chan3d_apLayer, pFeature, dLFPFlowDistTo1085, dLFPSlpRatio, dLFPSinu, dLFP1085Slope, dLFPTotSlope, dLFPLength, pLFPHydroID, strMsg, strGeoTransArea, Nothing)
                End If
            End If

            pSlp1085LFPPointAPLayer = pApLayers.GetApLayerByTagName("Slp1085MFPPoint")
            If Not pSlp1085LFPPointAPLayer Is Nothing Then
                If Not pSlp1085LFPPointAPLayer.pLayer Is Nothing Then
                    If pNewPtMFP.SpatialReference Is Nothing Then
                        If Not pPtHeadFeatureCopy_proj Is Nothing Then pNewPtMFP.SpatialReference = pPtHeadFeatureCopy_proj.SpatialReference
                    End If
                    If pTotSlopePt.SpatialReference Is Nothing Then
                        If Not pPtHeadFeatureCopy_proj Is Nothing Then pTotSlopePt.SpatialReference = pPtHeadFeatureCopy_proj.SpatialReference
                    End If

                    ApConfigWSHP.Store1085Point(pSlp1085LFPPointAPLayer, pLFPHydroID, dLFPFlowDistTo1085, dLFPSlpRatio, pNewPtMFP, pTotSlopePt, strMsg, strGeoTransArea, Nothing)

                End If
            End If

            iMainFpIndex = 80
            iStatus = 0

        Catch ex As Exception
            ' strWarningMsg2 is appended first. When a warning is already set, no exception text
            ' is added, and Finally appends strWarningMsg.
            strMsg = strMsg & strWarningMsg2

            If iWarnStatus = 0 Then

                If strMsg = "" Then
                    strMsg = "Error when computing parameter " & pApField.TagName & " for the global watershed: " & ex.Message & " line= " & iMainFpIndex & "."
                Else
                    strMsg = strMsg & vbCrLf & "Error when computing parameter " & pApField.TagName & " for the global watershed: " & ex.Message & " line= " & iMainFpIndex & "."
                End If

            End If
            iStatus = 1

        Finally

            ' Releases whichever cursors are still held, since an exception can leave any of them
            ' open.
            If Not pHLPFeatureCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pHLPFeatureCursor)
                pHLPFeatureCursor = Nothing
            End If
            If Not pMFPFCur Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pMFPFCur)
                pMFPFCur = Nothing
            End If

            If Not pExtractDLHeadCursorFC Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pExtractDLHeadCursorFC)
                pExtractDLHeadCursorFC = Nothing
            End If

            ' Unlike Evaluate, these lines always begin with a line break, even when strMsg is
            ' empty.
            If strWarningMsg <> "" Then
                strMsg = strMsg & vbCrLf & strWarningMsg
            End If

            If strGTTDMsg <> "" Then
                strMsg = strMsg & vbCrLf & strGTTDMsg
            End If

            dSupportingData.SetValue(strMsg, "MSG")

        End Try
QuitGlobalMFP:
        GetGlobalParameter = iStatus

    End Function

    ''' <summary>
    ''' Public parameterless constructor, which COM needs to create the class from its ProgId.
    ''' </summary>
    Public Sub New()

        MyBase.New()
    End Sub


    ''' <summary>
    ''' COM registration identifiers; ClassId matches the Guid attribute on the class.
    ''' </summary>
    Public Const ClassId As String = "9419ead0-9300-46db-a918-3d2a9ea985d2"
    Public Const InterfaceId As String = "d10ffc61-bf20-4769-aa8b-378fa17ebf70"
    Public Const EventsId As String = "d7928722-8470-4c60-b742-711d4feb23cd"


End Class
