' Computes a watershed's longest flow path, stores it as a 3D line with its 10% and 85% points,
' and writes its length, scaled by an optional unit factor, into the parameter field. Evaluate
' handles a local watershed polygon. It builds one candidate path from the drainage line and any
' adjoint catchment path, and a second from a raster trace that starts at the boundary inlet cell
' with the greatest downstream flow length. It keeps the longer of the two. It then saves the
' result under LONGESTFLOWPATH in the supporting collection. GetGlobalParameter reads that stored
' curve back and compares it with a path built from the upstream catchment flow path with the
' largest LENGTHDOWN, extended downstream along the edge network. Both methods report problems
' through the MSG entry and return 1 only when an exception is caught.
Imports System.IO
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Display

''' <summary>
''' Registered for COM with a fixed GUID and ProgId and no generated class interface, so callers
''' reach it through IWSHParamOp.
''' </summary>
<Guid("f6b71b90-30ad-4ea2-9fe6-afa56150cffd"), _
ClassInterface(ClassInterfaceType.None), _
ProgId("ESRI.PRIREFEN.WSHPTools.LFPathPreproOp")> _
Public Class LFPathPreproOp
    Implements IWSHParamOp

    ''' <summary>
    ''' Program manager read from the PROGMGR entry at the start of each call; both methods
    ''' overwrite it. It supplies the utility object and the application used for debug layers and
    ''' network tracing.
    ''' </summary>
    Private pApProgmgr As ApProgworkMgr

#Region "COM GUIDs"
    ''' <summary>
    ''' ClassId repeats the Guid attribute on the class; InterfaceId and EventsId are the companion
    ''' COM identifiers.
    ''' </summary>
    Public Const ClassId As String = "f6b71b90-30ad-4ea2-9fe6-afa56150cffd"
    Public Const InterfaceId As String = "54d1bbcd-a83c-4c04-8422-264d99ba6f0b"
    Public Const EventsId As String = "6e79e28e-cb99-4d88-a0ae-0a1e5b32e2cd"
#End Region

    Public Sub New()
        MyBase.New()
    End Sub

#Region "Interface implementation"
    ''' <summary>
    ''' Reads its inputs from dSupportingData (PROGMGR, MFEATURE, LOCALFEATURE,
    ''' GeoTransformationArea, TempLocation, MSG) and from pPolygon, which must be set because its
    ''' envelope, area and spatial reference are used. Validation failures set nError and leave
    ''' through Exit Try, so they still return 0 with a message; only a caught exception returns 1.
    ''' </summary>
    Public Function Evaluate(ByRef pApField As ApFramework.ApField, _
                             ByRef pRaster As ESRI.ArcGIS.Geodatabase.IRaster, _
                             Optional ByRef pZonalRaster As ESRI.ArcGIS.Geodatabase.IRaster = Nothing, _
                             Optional ByRef pPolygon As ESRI.ArcGIS.Geometry.IPolygon = Nothing, _
                             Optional ByRef dSupportingData As ApFramework.dCollection = Nothing, _
                             Optional ByRef messages As ESRI.ArcGIS.Geodatabase.IGPMessages = Nothing) As Short Implements IWSHParamOp.Evaluate
        Dim sMsg As String
        Dim pApUtils As ApFramework.ApUtilsGen
        Dim pCursor As IFeatureCursor
        Dim nError As Short
        Dim sErrorMsg As String
        Dim nErrLineNumber As Short
        Dim nRetVal As Short
        ' Holds the DRAINID value of the watershed feature, or its HYDROID value when DRAINID is
        ' absent or empty; used in the point query and as the key when storing results.
        Dim pdrainageLineDRAINID As Object
        Dim pCatchCursor As IFeatureCursor
        Dim pIAdjcFCursor As IFeatureCursor
        Dim pWSPointCursor As IFeatureCursor
        Dim pIAdjLfcCF As IFeatureCursor
        Dim pLFPDrainFC As IFeatureCursor
        Dim pReturnLFPolyline As ICurve
        Dim sErrorMsgLF As String
        Dim oAddParams As dCollection
        Dim pExtractParams As ExtractParams = New ExtractParams
        Dim sWarnMsg As String
        Dim pGp As ESRI.ArcGIS.Geoprocessing.IGeoProcessor
        Dim bAddToMap As Boolean
        Dim bOverwrite As Boolean
        Dim pFlowDirRaster As IGeoDataset
        Dim pHydLFOp As IHydrologyOp
        Dim pFlP1 As IGeoDataset
        Dim pZonalOp As IZonalOp
        Dim pFlPMax As IGeoDataset
        Dim pFlSAtMaxF As IGeoDataset
        Dim pCondOp As IConditionalOp
        Dim pLOp As ILogicalOp
        Dim pNotEqual As IGeoDataset
        Dim pFlSDistOP As IDistanceOp
        Dim pHydBoundary As IGeoDataset
        Dim pFeatureLF As IFeature
        Dim pFeatureClass As IFeatureClass
        Dim pMPSppF As IPointCollection
        Dim pRasterProps As IRasterProps
        Dim pAEnv As IRasterAnalysisEnvironment
        Dim pStat As IRasterStatistics
        Dim pDemLayer As IRasterLayer
        Try
            Dim pGp2 As IGPUtilities2
            pGp2 = New GPUtilities
            pGp = New ESRI.ArcGIS.Geoprocessing.GeoProcessor
            ' The caller's AddOutputsToMap and OverwriteOutput settings are saved here and
            ' restored in Finally. Overwrite is switched on because the Con and SetNull outputs
            ' reuse the fixed names geozone, geobnd and geoinpt in the temp folder.
            bAddToMap = pGp.AddOutputsToMap
            bOverwrite = pGp.OverwriteOutput
            pGp.AddOutputsToMap = False
            pGp.OverwriteOutput = True

            Dim pApLayers As ApLayers
            pApLayers = pApField.ApLayers
            ' nErrLineNumber is a step marker copied into error messages to show how far the
            ' method got; its values are labels, not a sequence (443 is followed by 44).
            nErrLineNumber = 0
            nRetVal = 0
            nError = 0
            sErrorMsg = ""
            Dim sDATAPATH As String
            sDATAPATH = dSupportingData.GetValueString("DATAPATH", "")
            sMsg = dSupportingData.GetValueString("MSG", "")
            Dim strGeoTransMethod As String
            strGeoTransMethod = dSupportingData.GetValueString("GeoTransformationArea", "")
            ' pApUtils from this manager is also used in Finally to remove temp files.
            pApProgmgr = dSupportingData.GetValue("PROGMGR")
            pApUtils = pApProgmgr.pUtils

            Dim pFeatureM As IFeature
            Dim pFeatureL As IFeature

            Dim sMOID As String
            Dim sOID As String
            ' MFEATURE is the watershed feature whose DRAINID/HYDROID identifies it; LOCALFEATURE
            ' is the feature handed to StoreLongestFlowPath at the end.
            pFeatureM = dSupportingData.GetValue("MFEATURE")
            pFeatureL = dSupportingData.GetValue("LOCALFEATURE")
            sMOID = dSupportingData.GetValueString("MOID", "")
            sOID = dSupportingData.GetValueString("OID", "")

            nErrLineNumber = 1
            ' The flow direction grid drives everything raster-based below: analysis environment,
            ' cell size, boundary extraction, flow length and the cost path trace.
            pFlowDirRaster = CType(pApLayers.GetApLayerByTagName("FlowDirGrid").pLayer, IRasterLayer).Raster
            nErrLineNumber = 2
            ' Environment starts at the flow direction raster and the polygon envelope; it is
            ' narrowed to the catchment intersection before the raster operators are created.
            pAEnv = pApProgmgr.pUtils.SetAnalysisEnvironment(pFlowDirRaster, pPolygon.Envelope)
            nErrLineNumber = 3
            Dim pExtractOp As IExtractionOp
            pRasterProps = pFlowDirRaster
            nErrLineNumber = 4
            Dim cellsize As Double
            cellsize = pRasterProps.MeanCellSize.X

            Dim pSqCellMeter As Double
            ' Area of one cell in squared map units, e.g. 10 x 10 = 100 for 10-unit cells.
            pSqCellMeter = pRasterProps.MeanCellSize.X * pRasterProps.MeanCellSize.Y
            Dim pPolyArea As IArea
            pPolyArea = pPolygon
            nErrLineNumber = 5
            Dim pLongestFlowPath As ICurve
            ' A watershed of exactly one cell has no flow path. With 10-unit cells, a polygon area
            ' of 100.4 rounds to 100 and matches, so LONGESTFLOWPATH is stored as Nothing and the
            ' length block below is skipped, leaving pApField.Value unchanged.
            If Math.Round(pPolyArea.Area, 0) = Math.Round(pSqCellMeter, 0) Then
                pLongestFlowPath = Nothing
                dSupportingData.SetValue(pLongestFlowPath, "LONGESTFLOWPATH")
                nErrLineNumber = 6
            Else
                ' The raw DEM layer is kept for Create3DCurve, which takes Z values from it.
                pDemLayer = pApLayers.GetApLayerByTagName("RawDEM").pLayer
                Dim pDemRaster As IGeoDataset
                pDemRaster = pDemLayer.Raster
                nErrLineNumber = 10
                Dim pCatchmentFClass As IFeatureClass
                Dim pApCatchmentLayer As ApLayer
                pApCatchmentLayer = pApLayers.GetApLayerByTagName("Catchment")
                pCatchmentFClass = CType(pApCatchmentLayer.pLayer, IFeatureLayer).FeatureClass
                ' UpdateFieldsIndex aligns each ApField.index with the actual feature class. The
                ' Value(...index) reads below depend on it being called before they run.
                pApCatchmentLayer.Fields.UpdateFieldsIndex(pCatchmentFClass)
                Dim pAdjCatchmentFClass As IFeatureClass
                Dim pApAdjCatchLayer As ApLayer
                pApAdjCatchLayer = pApLayers.GetApLayerByTagName("AdjointCatchment")
                nErrLineNumber = 15
                pAdjCatchmentFClass = CType(pApAdjCatchLayer.pLayer, IFeatureLayer).FeatureClass
                pApAdjCatchLayer.Fields.UpdateFieldsIndex(pAdjCatchmentFClass)
                Dim pApDrainFLayer As ApLayer
                Dim pDrainFClass As IFeatureClass
                pApDrainFLayer = pApLayers.GetApLayerByTagName("DrainageLine")
                pDrainFClass = CType(pApDrainFLayer.pLayer, IFeatureLayer).FeatureClass
                pApDrainFLayer.Fields.UpdateFieldsIndex(pDrainFClass)
                nErrLineNumber = 20
                Dim pApWatershedPoint As ApLayer
                Dim pWatershedPointFC As IFeatureClass
                ' WatershedPoint is preferred; GlobalWatershedPoint is used when that tag is not
                ' configured.
                pApWatershedPoint = pApLayers.GetApLayerByTagName("WatershedPoint")
                If pApWatershedPoint Is Nothing = True Then
                    pApWatershedPoint = pApLayers.GetApLayerByTagName("GlobalWatershedPoint")
                End If
                pWatershedPointFC = CType(pApWatershedPoint.pLayer, IFeatureLayer).FeatureClass
                pApWatershedPoint.Fields.UpdateFieldsIndex(pWatershedPointFC)

                Dim pDataset As IDataset
                pDataset = pWatershedPointFC
                nErrLineNumber = 24
                Dim pApLfpAdjC As ApLayer
                Dim pLfpAdjCFC As ESRI.ArcGIS.Geodatabase.IFeatureClass
                pApLfpAdjC = pApLayers.GetApLayerByTagName("LongestFlowPathAdjCat")
                pLfpAdjCFC = CType(pApLfpAdjC.pLayer, IFeatureLayer).FeatureClass
                pApLfpAdjC.Fields.UpdateFieldsIndex(pLfpAdjCFC)
                nErrLineNumber = 25
                Dim pApF_HYDROID_Catchment As ApField
                Dim pApF_HYDROID_ADJCatchment As ApField
                Dim pApF_DRAINID_ADJCatchment As ApField
                ' Catchment HYDROID is matched against drainage line DRAINID. The adjoint
                ' catchment DRAINID is matched against a catchment value, and GRIDID is used on
                ' both sides when the adjoint DRAINID tag is missing or its field is absent from
                ' the class.
                pApF_HYDROID_Catchment = pApCatchmentLayer.Fields.GetApFieldByTagName("HYDROID")
                ' The value compared with the adjoint catchment key is read from the catchment
                ' feature, so this field is taken from the catchment layer.
                pApF_HYDROID_ADJCatchment = pApCatchmentLayer.Fields.GetApFieldByTagName("HYDROID")
                pApF_DRAINID_ADJCatchment = pApAdjCatchLayer.Fields.GetApFieldByTagName("DRAINID")
                If pApF_DRAINID_ADJCatchment Is Nothing = True Then
                    pApF_DRAINID_ADJCatchment = pApAdjCatchLayer.Fields.GetApFieldByTagName("GRIDID")
                    pApF_HYDROID_ADJCatchment = pApCatchmentLayer.Fields.GetApFieldByTagName("GRIDID")
                ElseIf pAdjCatchmentFClass.FindField(pApF_DRAINID_ADJCatchment.Name) < 0 Then
                    pApF_DRAINID_ADJCatchment = pApAdjCatchLayer.Fields.GetApFieldByTagName("GRIDID")
                    pApF_HYDROID_ADJCatchment = pApCatchmentLayer.Fields.GetApFieldByTagName("GRIDID")
                End If
                Dim pApF_HYDROID_ADJCatchment2 As ApField
                Dim pApF_DRAINID_LFPath As ApField
                Dim pApF_DRAINID_WP As ApField
                ' An adjoint catchment's HYDROID links it to the DRAINID of its stored flow path
                ' in LongestFlowPathAdjCat.
                pApF_HYDROID_ADJCatchment2 = pApAdjCatchLayer.Fields.GetApFieldByTagName("HYDROID")
                pApF_DRAINID_LFPath = pApLfpAdjC.Fields.GetApFieldByTagName("DRAINID")
                pApF_DRAINID_WP = pApWatershedPoint.Fields.GetApFieldByTagName("DRAINID")
                Dim pApF_DRAINID_DL As ApField
                pApF_DRAINID_DL = pApDrainFLayer.Fields.GetApFieldByTagName("DRAINID")
                Dim pDrainageLineOID As Short
                ' DRAINID of the watershed feature is preferred. If that field is missing, or
                ' holds Null or an empty value (for example DBNull turns into "" after "" &),
                ' HYDROID is read instead.
                pDrainageLineOID = CShort(pFeatureM.Class.FindField("DRAINID"))
                If pDrainageLineOID < 0 Then
                    pDrainageLineOID = CShort(pFeatureM.Class.FindField("HYDROID"))
                Else
                    pdrainageLineDRAINID = pFeatureM.Value(pDrainageLineOID)
                    ' Prefixing "" turns Nothing and DBNull into an empty string, so both count as
                    ' not populated.
                    If "" & pdrainageLineDRAINID = "" Then
                        pDrainageLineOID = CShort(pFeatureM.Class.FindField("HYDROID"))
                    End If
                End If
                pdrainageLineDRAINID = pFeatureM.Value(pDrainageLineOID)
                ' watershed point
                If "" & pdrainageLineDRAINID = "" Then
                    nError = 1
                    sErrorMsg = "DrainID and HydroID fieldS are not populated for watershed with OID " & pFeatureM.OID & "."
                    Exit Try
                End If
                nErrLineNumber = 26
                nErrLineNumber = 27
                Dim pQueryF As IQueryFilter
                pQueryF = New QueryFilter
                ' The value is concatenated without quotes, so it must be numeric for the where
                ' clause to parse, e.g. DrainID = 42.
                pQueryF.WhereClause = "DrainID = " & pdrainageLineDRAINID & ""
                pWSPointCursor = pWatershedPointFC.Search(pQueryF, False)
                Dim pFeature As IFeature
                pFeature = pWSPointCursor.NextFeature
                ' Only the first matching watershed point is used.
                If pFeature Is Nothing Then
                    nError = 1
                    sErrorMsg = "No corresponding watershed point found for watershed " & pdrainageLineDRAINID & " in feature class " & pWatershedPointFC.AliasName & _
                    "  and workspace " & pDataset.Workspace.PathName & "."
                    Exit Try
                End If
                ' The cursor is released as soon as the point is read. Setting it to Nothing stops
                ' the Finally block from releasing it a second time.
                If Not pWSPointCursor Is Nothing Then
                    Marshal.ReleaseComObject(pWSPointCursor)
                    pWSPointCursor = Nothing
                End If
                nErrLineNumber = 30
                Dim pPointGeom As IPoint
                pPointGeom = New Point
                ' ShapeCopy gives a geometry that can be projected without touching the stored
                ' feature; the Point created on the line above is replaced.
                pPointGeom = CType(pFeature.ShapeCopy, IPoint)
                Dim pProjPM As IPoint
                pProjPM = pPointGeom
                ' Projection happens only when both spatial references exist and their names
                ' differ, so the point lines up with the polygon for the spatial query and
                ' distance calculations.
                If Not pPointGeom.SpatialReference Is Nothing AndAlso Not pPolygon.SpatialReference Is Nothing AndAlso pPointGeom.SpatialReference.Name <> pPolygon.SpatialReference.Name Then
                    pProjPM = GeometryHelper.projectGeo(CType(pPointGeom, IGeometry2), pPolygon.SpatialReference, strGeoTransMethod, "")
                End If
                Dim pSpatialfilter As ISpatialFilter
                pSpatialfilter = New SpatialFilter

                ' Finds the catchment in which the watershed point lies; only the first result is
                ' used.
                pSpatialfilter.Geometry = pProjPM
                pSpatialfilter.GeometryField = pCatchmentFClass.ShapeFieldName
                pSpatialfilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelWithin
                pCatchCursor = pCatchmentFClass.Search(pSpatialfilter, False)

                Dim pCPFeat As IFeature
                pCPFeat = pCatchCursor.NextFeature
                If Not pCatchCursor Is Nothing Then
                    Marshal.ReleaseComObject(pCatchCursor)
                    pCatchCursor = Nothing
                End If

                Dim pinterGeom As IGeometry
                Dim pFAdjacFeat As IFeature
                ' Without a containing catchment, the whole polygon is the work area and there is
                ' no drainage line candidate. Otherwise the work area is the catchment clipped to
                ' the polygon, and the drainage line with DRAINID equal to the catchment's HYDROID
                ' is looked up.
                If pCPFeat Is Nothing Then
                    pinterGeom = pPolygon
                    pFAdjacFeat = Nothing
                Else
                    Dim pTopo As ITopologicalOperator2
                    pTopo = pCPFeat.ShapeCopy
                    pinterGeom = pTopo.Intersect(pPolygon, esriGeometryDimension.esriGeometry2Dimension)
                    pinterGeom = ApConfigWSHP.SimplifyGeometry(pinterGeom)
                    nErrLineNumber = 35
                    pQueryF = New QueryFilter
                    pQueryF.WhereClause = pApF_DRAINID_DL.Name & " = " & pCPFeat.Value(pApF_HYDROID_Catchment.index) & ""
                    pIAdjcFCursor = pDrainFClass.Search(pQueryF, False)
                    pFAdjacFeat = pIAdjcFCursor.NextFeature()
                End If
                If Not pIAdjcFCursor Is Nothing Then
                    Marshal.ReleaseComObject(pIAdjcFCursor)
                    pIAdjcFCursor = Nothing
                End If

                Dim pInterGeom2 As IGeometry
                ' The 1D intersection only tests whether the drainage line crosses the work area;
                ' its geometry is replaced below.
                If pFAdjacFeat Is Nothing Then
                    pInterGeom2 = Nothing
                Else
                    nErrLineNumber = 40
                    Dim pTop2 As ITopologicalOperator2
                    pTop2 = pFAdjacFeat.ShapeCopy
                    pInterGeom2 = pTop2.Intersect(pinterGeom, esriGeometryDimension.esriGeometry1Dimension)
                End If

                Dim pReturnGeom2 As ICurve
                Dim pNewPoint As IPoint = New Point
                Dim toolNearPnt As Double
                Dim toolNearDist As Double
                Dim toolIsRHS As Boolean
                Dim pRelOp As IRelationalOperator
                ' The drainage line is cut from its start to the point nearest the watershed
                ' point. With asRatio True, toolNearPnt is a fraction, so a nearest point at 0.6
                ' on a 1000-unit line keeps its first 600 units.
                If Not pInterGeom2 Is Nothing AndAlso Not pInterGeom2.IsEmpty Then
                    pReturnLFPolyline = pFAdjacFeat.ShapeCopy

                    pRelOp = pReturnLFPolyline.FromPoint
                    pReturnLFPolyline.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pProjPM, True, pNewPoint, toolNearPnt, toolNearDist, toolIsRHS)
                    Dim pLFSubCurve As ICurve
                    pReturnLFPolyline.GetSubcurve(0, toolNearPnt, True, pLFSubCurve)
                    pInterGeom2 = pLFSubCurve

                    pQueryF = New QueryFilter
                    Dim pLFPAdjCFeat As IFeature

                    nErrLineNumber = 443
                    ' Looks up the adjoint catchment keyed by the containing catchment's value. If
                    ' found, its stored flow path becomes the candidate; if not, the cut drainage
                    ' line alone is the candidate.
                    pQueryF.WhereClause = pApF_DRAINID_ADJCatchment.Name & " = " & pCPFeat.Value(pApF_HYDROID_ADJCatchment.index) & ""
                    nErrLineNumber = 44
                    pIAdjLfcCF = pAdjCatchmentFClass.Search(pQueryF, False)

                    nErrLineNumber = 45
                    pLFPAdjCFeat = pIAdjLfcCF.NextFeature()
                    nErrLineNumber = 45
                    If Not pLFPAdjCFeat Is Nothing Then
                        pQueryF = New QueryFilter
                        pQueryF.WhereClause = pApF_DRAINID_LFPath.Name & " = " & pLFPAdjCFeat.Value(pApF_HYDROID_ADJCatchment2.index) & ""
                        pLFPDrainFC = pLfpAdjCFC.Search(pQueryF, False)
                        Dim pLFpDrainFeat As IFeature
                        pLFpDrainFeat = pLFPDrainFC.NextFeature
                        ' An adjoint catchment exists but has no stored flow path, which ends the
                        ' computation with an error.
                        If pLFpDrainFeat Is Nothing Then
                            nError = 1
                            sErrorMsg = "No corresponding adjoint flow path found for watershed!"
                            Exit Try
                        End If
                        If Not pLFPDrainFC Is Nothing Then
                            Marshal.ReleaseComObject(pLFPDrainFC)
                            pLFPDrainFC = Nothing
                        End If
                        pReturnLFPolyline = pLFpDrainFeat.ShapeCopy
                        ' The drainage line vertices are appended after the adjoint path's last
                        ' vertex, so the candidate runs along the adjoint path and then along the
                        ' cut drainage segment.
                        CType(pReturnLFPolyline, IPointCollection).AddPointCollection(pLFSubCurve)
                        pReturnGeom2 = pReturnLFPolyline
                        ' end of adjoint
                    Else
                        pReturnGeom2 = pInterGeom2
                    End If
                End If

                nErrLineNumber = 50

                ' The extent is narrowed to the work area and made the default before the
                ' operators below are created, so they pick up this extent.
                pAEnv.SetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, pinterGeom.Envelope, System.Reflection.Missing.Value)
                pAEnv.SetAsNewDefaultEnvironment()

                pHydLFOp = New RasterHydrologyOp

                pZonalOp = New RasterZonalOp

                pCondOp = New RasterConditionalOp

                pLOp = New RasterMathOps

                pFlSDistOP = New RasterDistanceOp

                pExtractOp = New RasterExtractionOp
                Dim pConversionOp As IConversionOp
                pConversionOp = New RasterConversionOp

                Dim sTempLocation As String
                Dim pWSpName As IWorkspace

                ' Names are appended straight onto this folder, so a trailing backslash is
                ' ensured, e.g. "temp" becomes "temp\".
                sTempLocation = dSupportingData.GetValueString("TempLocation", "")
                If sTempLocation <> "" Then
                    sTempLocation = IIf(Right(sTempLocation, 1) = "\", sTempLocation, sTempLocation & "\")
                    pWSpName = pApUtils.OpenRasterWorkspace(sTempLocation)
                    If Not pWSpName Is Nothing Then
                        pAEnv.OutWorkspace = pWSpName
                    End If
                End If

                ' Flow direction clipped to the work area; this raster is the mask for the
                ' boundary rasters and the direction input for FlowLength and the cost path trace.
                pHydBoundary = ApConfigWSHP.extractByPolygon(pFlowDirRaster, pinterGeom, 6, 0, pWSpName)

                Dim pMakerOp As IRasterMakerOp
                pMakerOp = New RasterMakerOp
                Dim pRasterPathDist As IGeoDataset
                ' OutWorkspace is set separately on each operator by casting it to
                ' IRasterAnalysisEnvironment. pAEnv is reused as that cast handle, so from here on
                ' it refers to whichever operator was cast last.
                If Not pWSpName Is Nothing Then
                    pAEnv = pMakerOp
                    pAEnv.OutWorkspace = pWSpName
                End If
                ' Con_sa with the clipped flow direction as condition turns every non-zero cell
                ' into 1 and every other cell into NoData, giving a zone raster of the work area
                ' saved as geozone.
                pRasterPathDist = pMakerOp.MakeConstant(1, True)

                If Not pWSpName Is Nothing Then
                    pAEnv = pCondOp
                    pAEnv.OutWorkspace = pWSpName
                End If
                Dim tempConGp As String
                ' Geoprocessing outputs go to TempLocation when its workspace opened, otherwise to
                ' the temp raster workspace.
                If Not pWSpName Is Nothing Then
                    tempConGp = sTempLocation
                Else
                    tempConGp = ApConfigWSHP.GetTempRasterWorkspace("")
                End If

                pGp.AddOutputsToMap = False
                pGp.OverwriteOutput = True
                Dim v1 As IVariantArray
                v1 = New VarArray
                v1.Add(pHydBoundary)
                v1.Add(pRasterPathDist)
                v1.Add(tempConGp & "geozone")
                pGp.Execute("Con_sa", v1, Nothing)
                ' The tool writes to a path, so the result is reopened from disk as a raster
                ' before further use.
                pRasterPathDist = pGp2.OpenRasterDatasetFromString(tempConGp & "geozone").CreateDefaultRaster

                ' Zone list for Shrink: only cells of value 1 are shrunk.
                Dim pParams(0) As Short
                pParams(0) = 1
                Dim pParam As Object
                pParam = pParams

                Dim pGeneralizeOp As IGeneralizeOp
                pGeneralizeOp = New RasterGeneralizeOp

                If Not pWSpName Is Nothing Then
                    pAEnv = pGeneralizeOp
                    pAEnv.OutWorkspace = pWSpName
                End If
                Dim pHydBoundrayExp As IGeoDataset
                ' Shrinking the zone by one cell removes its outer cells. IsNull of the shrunk
                ' raster ANDed with the zone is then true only in a one-cell ring along the edge,
                ' and Con keeps 1 there as geobnd.
                pHydBoundrayExp = pGeneralizeOp.Shrink(pRasterPathDist, 1, pParam)

                Dim pMathOps As IBitwiseOp
                pMathOps = New RasterMathOps

                If Not pWSpName Is Nothing Then
                    pAEnv = pMathOps
                    pAEnv.OutWorkspace = pWSpName
                    pAEnv = pLOp
                    pAEnv.OutWorkspace = pWSpName
                End If

                v1 = New VarArray
                v1.Add(pMathOps.And(pLOp.IsNull(pHydBoundrayExp), pRasterPathDist))
                v1.Add(pRasterPathDist)
                v1.Add(tempConGp & "geobnd")
                pGp.Execute("Con_sa", v1, Nothing)
                Dim pRastDist As IGeoDataset
                pRastDist = pGp2.OpenRasterDatasetFromString(tempConGp & "geobnd").CreateDefaultRaster

                If Not pWSpName Is Nothing Then
                    pAEnv = pHydLFOp
                    pAEnv.OutWorkspace = pWSpName
                End If
                ' Downstream flow length for each cell of the clipped flow direction, i.e. the
                ' distance along flow to where the flow leaves the area.
                pFlP1 = pHydLFOp.FlowLength(pHydBoundary, True)
                ' Bit 4 of the debug level adds intermediate rasters to the map for inspection.
                If (ApConfigBasic.ProgDebugLevel And 4) = 4 Then pApUtils.AddRasterLayer(pApProgmgr.pApp, pFlP1, "FlowLength", True, True)
                If Not pWSpName Is Nothing Then
                    pAEnv = pZonalOp
                    pAEnv.OutWorkspace = pWSpName
                End If
                ' The maximum flow length over the boundary ring, written only on ring cells. E.g.
                ' ring values 1200, 1850 and 1850 give 1850 on every ring cell.
                pFlPMax = pZonalOp.ZonalStatistics(pRastDist, pFlP1, esriGeoAnalysisStatisticsEnum.esriGeoAnalysisStatsMaximum, True)
                If (ApConfigBasic.ProgDebugLevel And 4) = 4 Then pApUtils.AddRasterLayer(pApProgmgr.pApp, pFlPMax, "MaxFlowLength", True, True)
                If Not pWSpName Is Nothing Then
                    pAEnv = pLOp
                    pAEnv.OutWorkspace = pWSpName
                End If
                ' NotEqual is 0 where a cell's flow length equals the ring maximum. SetNull then
                ' keeps the maximum only on those cells, so the two 1850 cells above remain as the
                ' inlet.
                pNotEqual = pLOp.NotEqual(pFlP1, pFlPMax)
                If Not pWSpName Is Nothing Then
                    pAEnv = pCondOp
                    pAEnv.OutWorkspace = pWSpName
                End If

                v1 = New VarArray
                v1.Add(pNotEqual)
                v1.Add(pFlPMax)
                v1.Add(tempConGp & "geoinpt")
                pGp.Execute("SetNull_sa", v1, Nothing)
                pFlSAtMaxF = pGp2.OpenRasterDatasetFromString(tempConGp & "geoinpt").CreateDefaultRaster

                nErrLineNumber = 55
                Dim pRaBandCol As IRasterBandCollection
                pRaBandCol = CType(pFlSAtMaxF, IRasterBandCollection)
                nErrLineNumber = 550
                Dim pRast As IRasterBand
                pRast = pRaBandCol.Item(0)
                nErrLineNumber = 551
                pStat = pRast.Statistics
                nErrLineNumber = 552
                ' Invalid statistics are recalculated once, and any failure of that call is
                ' swallowed. If they are still invalid, the inlet raster holds nothing usable and
                ' the method stops with a message.
                If pStat.IsValid = False Then
                    Try
                        pStat.Recalculate()
                    Catch ex1 As Exception
                    End Try
                    If pStat.IsValid = False Then
                        nError = 1
                        sMsg = sMsg & vbNewLine & _
                        "The polygon is too small: slope 10-85 cannot be computed."
                        Exit Try
                    End If
                End If
                nErrLineNumber = 553
                If (ApConfigBasic.ProgDebugLevel And 4) = 4 Then pApUtils.AddRasterLayer(pApProgmgr.pApp, pFlSAtMaxF, "Inlet", True, True)

                'Using a new function to create output shapefile from raster
                nErrLineNumber = 554
                Dim sOutShpNm As String
                nErrLineNumber = 556
                Dim pNWS As IWorkspace
                ' The inlet points go into a shapefile with a unique InPntTemp-based name in the
                ' temp folder; Finally removes InPntTemp files.
                pNWS = pApUtils.OpenShapeFileWorkSpace(tempConGp, 0)
                nErrLineNumber = 557
                sOutShpNm = pApUtils.GetUniqueFeatureClassName(pNWS, "InPntTemp")

                nErrLineNumber = 60
                Dim tmpRasterName As String
                Dim sRasterName As String
                tmpRasterName = ESRI.PRIREFEN.ApHydro.RasterHelper.GetTempBaseName()
                ' The inlet raster is saved under a temp base name because
                ' RasterToPoint_conversion takes a dataset path.
                ApConfigWSHP.MakePermanentGrid(pFlSAtMaxF, tempConGp, tmpRasterName, True, sRasterName)
                Try
                    Dim v3 As IVariantArray
                    v3 = New VarArray
                    v3.Add(tempConGp & tmpRasterName)
                    v3.Add(pNWS.PathName & "\" & sOutShpNm)
                    pGp.Execute("RasterToPoint_conversion", v3, Nothing)
                    pFeatureClass = pGp2.OpenFeatureClassFromString(pNWS.PathName & "\" & sOutShpNm)

                Catch ex2 As Exception
                    Throw
                End Try

                ' When the conversion failed, its exception is passed on and the outer Catch
                ' reports it.
                pCursor = pFeatureClass.Search(Nothing, False)
                ' Only the first point is used, so with several inlet cells of equal flow length
                ' the first converted one starts the trace.
                pFeatureLF = pCursor.NextFeature()
                pMPSppF = New Multipoint
                pMPSppF.AddPoint(CType(pFeatureLF.Shape, IPoint))
                ' Traces from the inlet point using the clipped flow direction raster as both cost
                ' distance and backlink input; the first polyline is the raster candidate.
                pInterGeom2 = pFlSDistOP.CostPathAsPolyline(pMPSppF, pHydBoundary, pHydBoundary).Geometry(0)
                Dim pReturnGeomP As ICurve
                pReturnGeomP = pInterGeom2
                ' The longer candidate wins. E.g. a drainage/adjoint path of 2400 beats a raster
                ' path of 2150; on equal length, or with no vector candidate, the raster path is
                ' kept.
                If pReturnGeom2 Is Nothing Then
                    pReturnLFPolyline = pReturnGeomP
                Else
                    If pReturnGeom2.Length > pReturnGeomP.Length Then
                        pReturnLFPolyline = pReturnGeom2
                    Else
                        pReturnLFPolyline = pReturnGeomP
                    End If
                End If
                ' The chosen curve takes the polygon's spatial reference before Z values are
                ' added.
                If Not pReturnLFPolyline Is Nothing Then pReturnLFPolyline.SpatialReference = pPolygon.SpatialReference
                sErrorMsgLF = ""
                ' Create3DCurve writes the DEM-draped curve into pLongestFlowPath; any message it
                ' returns is appended to MSG in Finally.
                ApConfigWSHP.Create3DCurve(pReturnLFPolyline, pDemLayer, pLongestFlowPath, sErrorMsgLF, Nothing)
                ' Field options are parsed from key=value pairs separated by ';'. Smoothing runs
                ' unless SMOOTH is exactly "0" after trimming, so a missing SMOOTH key also
                ' smooths.
                oAddParams = pApField.GetAdditionalParams("", ";", "=", False)
                If oAddParams Is Nothing = False Then
                    If Trim(oAddParams.GetValueString("SMOOTH", "")) <> "0" Then
                        Dim pOutCurve2 As ICurve
                        ApConfigWSHP.SmoothZCurve(pLongestFlowPath, pOutCurve2, "")
                        pLongestFlowPath = pOutCurve2
                    End If
                End If
                ' Keeps a spatial reference on the result when the 3D or smoothed curve came back
                ' without one.
                If pLongestFlowPath.SpatialReference Is Nothing Then
                    pLongestFlowPath.SpatialReference = pReturnLFPolyline.SpatialReference
                End If
                dSupportingData.SetValue(pLongestFlowPath, "LONGESTFLOWPATH")
            End If
            nErrLineNumber = 65

            nErrLineNumber = 70
            Dim pDistMin As Double
            Dim pDistMax As Double
            Dim pDistMean As Double
            Dim pDistMed As Double
            Dim pDistWeightedMean As Double
            Dim pDistLength As Double
            Dim pFP85Pt As IPoint
            Dim pFP10Pt As IPoint

            nErrLineNumber = 75
            ' The length comes from ComputeFlowPathParameters, which also returns the 10% and 85%
            ' points. It is multiplied by the UNITS factor, which stays 1.0 without UNITS; a
            ' factor of 0.001 would turn 1500 into 1.5.
            If Not pLongestFlowPath Is Nothing Then
                ApConfigWSHP.ComputeFlowPathParameters(pLongestFlowPath, pDistMin, pDistMax, pDistMean, pDistMed, pDistWeightedMean, pDistLength, pFP10Pt, pFP85Pt, Nothing)

                Dim sFactoryUnit As String
                Dim unitConvFF2 As Double = 1.0
                If Not oAddParams Is Nothing Then sFactoryUnit = oAddParams.GetValueString("UNITS", "")
                If sFactoryUnit <> "" Then
                    pExtractParams.GetUnitConv(sFactoryUnit, unitConvFF2, sWarnMsg)
                End If

                Dim peDist2 As Double
                peDist2 = pDistLength * unitConvFF2

                pApField.Value = peDist2

            End If

            nErrLineNumber = 80
            ' Both output layers are optional. In the single-cell case the path is Nothing and the
            ' distances stay 0 when they are passed on.
            If Not pApLayers Is Nothing Then
                Dim pApLayer As ApLayer
                pApLayer = pApLayers.GetApLayerByTagName("LongestFlowPath3D")
                If Not pApLayer Is Nothing AndAlso Not pApLayer.pLayer Is Nothing Then
                    nErrLineNumber = 81
                    ' The path is stored against LOCALFEATURE with the drain identifier found
                    ' earlier.
                    ApConfigWSHP.StoreLongestFlowPath(pLongestFlowPath, pApLayer, pFeatureL, pDistMin, pDistMax, pDistMean, pDistMed, pDistWeightedMean, pDistLength, pdrainageLineDRAINID, sMsg, strGeoTransMethod, Nothing)
                    nErrLineNumber = 82
                End If
                Dim pApLayer2 As ApLayer
                pApLayer2 = pApLayers.GetApLayerByTagName("Slp1085Point")
                If Not pApLayer2 Is Nothing AndAlso Not pApLayer2.pLayer Is Nothing Then
                    ApConfigWSHP.Store1085Point(pApLayer2, pdrainageLineDRAINID, pDistMin, pDistMax, pFP10Pt, pFP85Pt, sMsg, strGeoTransMethod, Nothing)
                End If
            End If
            nErrLineNumber = 83
        Catch ex As Exception
            ' The message includes the step marker and the full exception text, and it is prefixed
            ' with a header only when MSG was empty.
            nRetVal = 1
            If sMsg = "" Then
                sMsg = "Error when computing parameter " & pApField.TagName & " for the local watershed: " & ex.Message & " line= " & nErrLineNumber & "."
            Else
                sMsg = sMsg & vbNewLine & "Error when computing parameter " & pApField.TagName & ": " & ex.Message & " line= " & nErrLineNumber & "."
            End If
            sMsg = sMsg & vbNewLine & ex.ToString()
        Finally
            ' Validation failures are reported here with sErrorMsg. The small-polygon case writes
            ' its own text into sMsg, and this header is still appended after it.
            If nError = 1 Then
                If sMsg = "" Then
                    sMsg = "Error when computing parameter " & pApField.TagName & " for the local watershed. " & vbNewLine & sErrorMsg & " line= " & nErrLineNumber & "."
                Else
                    sMsg = sMsg & vbNewLine & "Error when computing parameter " & pApField.TagName & " for the local watershed. " & vbNewLine & sErrorMsg & " line= " & nErrLineNumber & "."
                End If
            End If
            ' On a single-line If, both colon-separated statements run only when pGp exists,
            ' restoring the caller's geoprocessor settings.
            If Not pGp Is Nothing Then pGp.AddOutputsToMap = bAddToMap : pGp.OverwriteOutput = bOverwrite
            If nError = 0 AndAlso sErrorMsg <> "" Then sMsg = sMsg & vbNewLine & sErrorMsg
            If sWarnMsg <> "" Then sMsg = sMsg & vbNewLine & sWarnMsg
            If sErrorMsgLF <> "" Then sMsg = sMsg & vbNewLine & sErrorMsgLF
            If Not pCursor Is Nothing Then
                Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
            If Not pIAdjLfcCF Is Nothing Then
                Marshal.ReleaseComObject(pIAdjLfcCF)
                pIAdjLfcCF = Nothing
            End If
            If Not pLFPDrainFC Is Nothing Then
                Marshal.ReleaseComObject(pLFPDrainFC)
                pLFPDrainFC = Nothing
            End If
            If Not pWSPointCursor Is Nothing Then
                Marshal.ReleaseComObject(pWSPointCursor)
                pWSPointCursor = Nothing
            End If
            If Not pIAdjcFCursor Is Nothing Then
                Marshal.ReleaseComObject(pIAdjcFCursor)
                pIAdjcFCursor = Nothing
            End If
            If Not pCatchCursor Is Nothing Then
                Marshal.ReleaseComObject(pCatchCursor)
                pCatchCursor = Nothing
            End If
            ' MSG is written back on every path so the caller sees errors, warnings and
            ' Create3DCurve messages.
            dSupportingData.SetValue(sMsg, "MSG")
            ' Temp files named with mx and InPntTemp from this run are removed.
            pApUtils.Try2RemoveTempFiles("", "mx")
            pApUtils.Try2RemoveTempFiles("", "InPntTemp")
            pFlowDirRaster = Nothing
            pHydLFOp = Nothing
            pFlP1 = Nothing
            pZonalOp = Nothing
            pFlPMax = Nothing
            pFlSAtMaxF = Nothing
            pCondOp = Nothing
            pLOp = Nothing
            pNotEqual = Nothing
            pFlSDistOP = Nothing
            pHydBoundary = Nothing
            pFeatureLF = Nothing
            pFeatureClass = Nothing
            pMPSppF = Nothing
            pRasterProps = Nothing
            pAEnv = Nothing
            pStat = Nothing
            pDemLayer = Nothing
            pReturnLFPolyline = Nothing
            pExtractParams = Nothing
            oAddParams = Nothing
            ' References are cleared and a collection is forced so the dropped COM raster and
            ' feature objects are finalized before returning.
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()
        End Try

        Evaluate = nRetVal
    End Function

    ''' <summary>
    ''' Works on a global watershed. It takes the local path stored under LONGESTFLOWPATH and the
    ''' upstream catchments in RELATEDHUCSDCOL, extends the upstream path with the largest
    ''' LENGTHDOWN downstream along the CUEdge network, and keeps the longer of the result and the
    ''' local path. Reading LONGESTFLOWPATH means a curve must be stored there first, as Evaluate
    ''' does.
    ''' </summary>
    Public Function GetGlobalParameter(ByRef pApField As ApFramework.ApField, _
                                       Optional ByRef pRaster As ESRI.ArcGIS.Geodatabase.IRaster = Nothing, _
                                       Optional ByRef pZonalRaster As ESRI.ArcGIS.Geodatabase.IRaster = Nothing, _
                                       Optional ByRef pPolygon As ESRI.ArcGIS.Geometry.IPolygon = Nothing, _
                                       Optional ByRef dSupportingData As ApFramework.dCollection = Nothing) As Short Implements IWSHParamOp.GetGlobalParameter
        Dim sMsg As String
        Dim nError As Short
        Dim nRetVal As Short
        Dim nErrLineNumber As Short
        Dim sError As String
        Dim sError1 As String
        Dim sWarnMsg As String

        Dim strGeoTransMethod As String
        Dim pFeatureM As IFeature
        Dim pGlobalLongestFlowPath As ICurve
        Dim dSpatialRef As Object

        Dim pHYDRODNetWork As IGeometricNetwork
        Dim pMapF As IMap
        Dim pCurRow As ICursor
        Dim pCUHsFCursor As IFeatureCursor
        Dim oRelatedHUCsDCol As dCollection

        Try
            nErrLineNumber = 0
            nRetVal = 0
            nError = 0
            sError1 = ""
            ' Existing messages are carried forward and every failure below appends to them.
            sMsg = dSupportingData.GetValueString("MSG", "")
            pFeatureM = dSupportingData.GetValue("MFEATURE")
            pGlobalLongestFlowPath = dSupportingData.GetValue("LONGESTFLOWPATH")
            strGeoTransMethod = dSupportingData.GetValueString("GeoTransformationArea", "")
            oRelatedHUCsDCol = dSupportingData.GetValue("RELATEDHUCSDCOL")

            nErrLineNumber = 1
            pApProgmgr = dSupportingData.GetValue("PROGMGR")
            Dim pApLayers As ApLayers
            pApLayers = pApField.ApLayers
            Dim pFlowDirRaster As IGeoDataset
            pFlowDirRaster = CType(pApLayers.GetApLayerByTagName("RawDEM").pLayer, IRasterLayer).Raster
            Dim pCuLongestFLowPath As ApLayer
            Dim pCuLongestFLowPathFC As IFeatureClass
            ' CULongestFLowPath holds the upstream flow paths with their LENGTHDOWN values;
            ' without it the method stops with a message and returns 0.
            pCuLongestFLowPath = pApLayers.GetApLayerByTagName("CULongestFLowPath")
            If pCuLongestFLowPath Is Nothing = True Then
                nError = 1
                sMsg = sMsg & vbNewLine & "Slope 10-85 cannot be computed for global watersheds." & _
                       " Input CULongestFLowPath is not defined in the XML."
                Exit Try
            End If
            pCuLongestFLowPathFC = CType(pCuLongestFLowPath.pLayer, IFeatureLayer).FeatureClass
            pCuLongestFLowPath.Fields.UpdateFieldsIndex(pCuLongestFLowPathFC)
            Dim pEDGEApLayer As ApLayer
            pEDGEApLayer = pApLayers.GetApLayerByTagName("CUEdge")
            If pEDGEApLayer Is Nothing = True Then
                nError = 1
                sMsg = sMsg & vbNewLine & "Slope 10-85 cannot be computed for global watersheds." & _
                " Input CUEdge is not defined in the XML."
                Exit Try
            End If
            Dim pEDGEFLayerV As IFeatureLayer
            Dim EDGEFC As IFeatureClass
            pEDGEFLayerV = CType(pEDGEApLayer.pLayer, IFeatureLayer)
            EDGEFC = pEDGEFLayerV.FeatureClass
            pEDGEFLayerV = CType(pEDGEApLayer.pLayer, IFeatureLayer)
            ' The geometric network is taken from an edge feature, so the CUEdge class must be a
            ' simple or complex edge type.
            If (pEDGEFLayerV.FeatureClass.FeatureType <> esriFeatureType.esriFTComplexEdge And pEDGEFLayerV.FeatureClass.FeatureType <> esriFeatureType.esriFTSimpleEdge) Then
                nError = 1
                sMsg = sMsg & vbNewLine & _
                pEDGEFLayerV.Name & " is not an edge feature class."
                Exit Try
            End If
            Dim nRowCount As Integer

            Dim pTableEL As ITable
            pTableEL = pEDGEFLayerV
            ' Provides a cursor and row count for the edge layer; the first row, cast to
            ' INetworkFeature, gives the geometric network used for tracing.
            Call ApConfigWSHP.GetCursorSelNoSel(pTableEL, pCurRow, nRowCount, False)
            Dim pLayerHF As ILayer
            pLayerHF = pTableEL
            If nRowCount = 0 Then
                nError = 1
                sMsg = sMsg & vbNewLine & _
                "No features found in " & pEDGEFLayerV.Name & "."
                Exit Try
            End If
            Dim pNetWorkFeature As INetworkFeature
            pNetWorkFeature = pCurRow.NextRow
            pHYDRODNetWork = pNetWorkFeature.GeometricNetwork
            nErrLineNumber = 5
            Dim nHUCZonalFieldIdx As Integer
            Dim sDrainIDFieldNameC As String
            Dim pLENGTHDOWNFld As ApField
            Dim pHUCPolygonApLayer As ApLayer
            ' The HYDROID, DRAINID and LENGTHDOWN field checks run only when HUCPOLYLAYER is
            ' supplied.
            pHUCPolygonApLayer = dSupportingData.GetValue("HUCPOLYLAYER")

            If Not pHUCPolygonApLayer Is Nothing Then
                ' get HydroID field and check
                Dim pHUCFC As IFeatureClass
                Dim pHUCZonalFld As ApField

                pHUCFC = CType(pHUCPolygonApLayer.pLayer, IFeatureLayer).FeatureClass
                pHUCPolygonApLayer.Fields.UpdateFieldsIndex(pHUCFC)
                pHUCZonalFld = pHUCPolygonApLayer.Fields.GetApFieldByTagName("HYDROID")

                ' The configured HYDROID tag is preferred; the literal HYDROID field is the
                ' fallback.
                If pHUCZonalFld Is Nothing = True Then
                    nHUCZonalFieldIdx = pHUCFC.Fields.FindField("HYDROID")
                Else
                    nHUCZonalFieldIdx = pHUCZonalFld.index
                End If

                If nHUCZonalFieldIdx = -1 Then
                    nError = 1
                    If sMsg = "" Then
                        sMsg = "HydroID field not found in " & pCuLongestFLowPathFC.AliasName & "."
                    Else
                        sMsg = sMsg & vbNewLine & "HydroID field not found in " & pCuLongestFLowPathFC.AliasName & "."
                    End If
                    Exit Try
                End If
                Dim pDrainIDFld As ApField
                Dim nDrainIDFieldIdxC As Integer
                pDrainIDFld = pCuLongestFLowPath.Fields.GetApFieldByTagName("DRAINID")
                ' The DRAINID column name is needed for the where clause on CULongestFLowPath; the
                ' tag is preferred over the literal field.
                If pDrainIDFld Is Nothing Then
                    nDrainIDFieldIdxC = pCuLongestFLowPathFC.Fields.FindField("DRAINID")
                    If nDrainIDFieldIdxC <> -1 Then sDrainIDFieldNameC = (pCuLongestFLowPathFC.Fields.Field(nDrainIDFieldIdxC).Name)
                Else
                    nDrainIDFieldIdxC = pDrainIDFld.index
                    sDrainIDFieldNameC = pDrainIDFld.Name
                End If
                If nDrainIDFieldIdxC = -1 Then
                    nError = 1
                    If sMsg = "" Then
                        sMsg = "DrainID field not found in " & pCuLongestFLowPathFC.AliasName & "."
                    Else
                        sMsg = sMsg & vbNewLine & "DrainID field not found in " & pCuLongestFLowPathFC.AliasName & "."
                    End If
                    Exit Try
                End If

                ' LENGTHDOWN must be configured and present, since its value chooses which
                ' upstream path is extended.
                pLENGTHDOWNFld = pCuLongestFLowPath.Fields.GetApFieldByTagName("LENGTHDOWN")
                If pLENGTHDOWNFld Is Nothing Then
                    nError = 1
                    If sMsg = "" Then
                        sMsg = "LengthDown field not found in " & pCuLongestFLowPath.Name & "."
                    Else
                        sMsg = sMsg & vbNewLine & "LengthDown field not found in " & pCuLongestFLowPath.Name & "."
                    End If
                    Exit Try
                End If
                If pLENGTHDOWNFld.index = -1 Then
                    nError = 1
                    If sMsg = "" Then
                        sMsg = "LengthDown field not found in " & pCuLongestFLowPath.Name & "."
                    Else
                        sMsg = sMsg & vbNewLine & "LengthDown field not found in " & pCuLongestFLowPath.Name & "."
                    End If
                    Exit Try
                End If

            End If

            Dim pLargestLength As Double = 0
            Dim pLargestLongestFlowPathGeom As ICurve = Nothing
            Dim vInputIdField As Object
            Dim vHucId As Object
            Dim vLengthDown As Object
            Dim pQueryF As IQueryFilter
            Dim ppAdjHF As IFeature
            nErrLineNumber = 10
            Dim pHucFeature As IFeature

            ' For each related catchment with a non-null HYDROID, the first CULongestFLowPath
            ' feature with a matching DRAINID is read, and the one with the largest LENGTHDOWN is
            ' kept. E.g. values 5200, 7300 and Null keep 7300. Because the start is 0, a zero or
            ' negative length is never chosen.
            For Each vInputIdField In oRelatedHUCsDCol.ReturnKeys
                nErrLineNumber = 101
                pHucFeature = oRelatedHUCsDCol.GetValue(vInputIdField)
                nErrLineNumber = 102
                vHucId = pHucFeature.Value(nHUCZonalFieldIdx)
                nErrLineNumber = 105
                If IsDBNull(vHucId) = False Then
                    nErrLineNumber = 107
                    pQueryF = New QueryFilter
                    nErrLineNumber = 108
                    pQueryF.WhereClause = sDrainIDFieldNameC & " = " & vHucId & ""
                    nErrLineNumber = 109
                    pCUHsFCursor = pCuLongestFLowPathFC.Search(pQueryF, False)
                    nErrLineNumber = 110
                    ppAdjHF = pCUHsFCursor.NextFeature()
                    nErrLineNumber = 111
                    If ppAdjHF Is Nothing = False Then
                        nErrLineNumber = 112
                        vLengthDown = ppAdjHF.Value(pLENGTHDOWNFld.index)
                        nErrLineNumber = 113
                        If IsDBNull(vLengthDown) = False Then
                            nErrLineNumber = 114
                            If vLengthDown > pLargestLength Then

                                nErrLineNumber = 115
                                pLargestLength = vLengthDown
                                nErrLineNumber = 116
                                pLargestLongestFlowPathGeom = ppAdjHF.ShapeCopy
                                nErrLineNumber = 117
                            End If
                        End If

                    End If
                    ' The cursor and filter are released on each pass so that repeated searches do
                    ' not pile up open cursors.
                    If Not pCUHsFCursor Is Nothing Then Marshal.ReleaseComObject(pCUHsFCursor) : pCUHsFCursor = Nothing
                    If Not pQueryF Is Nothing Then Marshal.ReleaseComObject(pQueryF) : pQueryF = Nothing
                End If
            Next
            nErrLineNumber = 15
            ' trace downstream
            If pLargestLongestFlowPathGeom Is Nothing Then
                nError = 1
                sMsg = sMsg & vbNewLine & _
                "Flowpath with largest LengthDown field could not be located!"
                Exit Try
            End If
            Dim pLargestLFPFromPt As IPoint
            Dim pLargestLFPTPt As IPoint
            ' The to-point is where the downstream trace starts; the from-point fixes the
            ' orientation of the final curve.
            pLargestLFPFromPt = pLargestLongestFlowPathGeom.FromPoint
            pLargestLFPTPt = pLargestLongestFlowPathGeom.ToPoint
            nErrLineNumber = 16
            pMapF = dSupportingData.GetValue("MAP")

            Dim pSeqTable As IEnumNetEID
            Dim pCollTrace As dCollection

            Dim tmpDouble As Double
            tmpDouble = dSupportingData.GetValue("SEARCHDISTANCE")
            ' Traces downstream on the network from the to-point of the chosen path. A non-zero
            ' result is a failure, and pSeqTable receives the traced elements.
            If CInt(NetworkHelper.FindFlowElementsForServer(pApProgmgr.pApp, pHYDRODNetWork, pLargestLFPTPt, 1, 1, sError, Nothing, pSeqTable)) <> 0 Then
                nError = 1
                sMsg = sMsg & vbNewLine & _
                "Error occured during tracing downstream: " & sError
                Exit Try
            End If
            pCollTrace = New dCollection
            nErrLineNumber = 21
            If Not pSeqTable Is Nothing Then pSeqTable.Reset()
            Dim pFIN As IFeature
            Dim pPolylineNet As ICurve
            Dim vKeyOfMainLine As Object
            Dim pOutGeom As IGeometry
            ' Turns the traced elements into edge features keyed in pCollTrace.
            Call ApConfigWSHP.GetNetFeatures(pHYDRODNetWork, pSeqTable, EDGEFC, False, pCollTrace, "")
            Dim bFirstFound As Boolean
            bFirstFound = False
            ' Seeds the chain with the edge that starts exactly at the chosen path's to-point and
            ' removes it from the pool.
            For Each vKeyOfMainLine In pCollTrace.ReturnKeys

                pFIN = pCollTrace.GetValue(vKeyOfMainLine)

                pPolylineNet = pFIN.ShapeCopy
                If CType(pPolylineNet.FromPoint, IRelationalOperator).Equals(pLargestLFPTPt) Then
                    pOutGeom = pFIN.ShapeCopy

                    pCollTrace.RemoveByKey(vKeyOfMainLine)
                    bFirstFound = True
                    Exit For
                End If
            Next

            Dim pJGeom1 As ICurve
            Dim i3 As Short
            Dim j2 As Integer
            i3 = 0
            j2 = pCollTrace.Count
            ' Continues when the seed was found or no edges were traced; traced edges without a
            ' matching start point are an error.
            If bFirstFound = True Then
            ElseIf j2 <= 0 Then
            ElseIf pOutGeom Is Nothing = True Then
                nError = 1
                sMsg = sMsg & vbNewLine & _
                "No stream edge feature having from point equal to to point of longest huclongestflowpath feature: " & sError
                Exit Try
            End If
            ' Runs as many passes as edges remain. Each pass appends at most one edge whose start
            ' equals the chain's current end, then reorients the chain to start at the trace
            ' point. With edges B-C and C-D left after seed A-B, two passes give A-D.
            Do While i3 <> j2

                ' Trace the whole direction of the whole network
                For Each vKeyOfMainLine In pCollTrace.ReturnKeys

                    pFIN = pCollTrace.GetValue(vKeyOfMainLine)

                    pPolylineNet = pFIN.ShapeCopy

                    pJGeom1 = pOutGeom
                    If CType(pPolylineNet.FromPoint, IRelationalOperator).Equals(pJGeom1.ToPoint) Then
                        pOutGeom = CType(pJGeom1, ITopologicalOperator).Union(pPolylineNet)
                        pJGeom1 = pOutGeom
                        If CType(pJGeom1.FromPoint, IRelationalOperator).Equals(pLargestLFPTPt) = False Then

                            pJGeom1.ReverseOrientation()
                            pOutGeom = pJGeom1
                        End If
                        pCollTrace.RemoveByKey(vKeyOfMainLine)
                        Exit For
                    End If
                Next
                i3 = i3 + 1
            Loop
            nErrLineNumber = 26
            nErrLineNumber = 27
            Dim pColor As IRgbColor
            pColor = pApProgmgr.pUtils.GetRGBColor(0, 255, 0)
            Dim pLFOUGeom As IGeometry
            nErrLineNumber = 300
            ' Joins the chosen upstream path to the traced chain and orients the result to start
            ' at that path's first point.
            pLFOUGeom = CType(pLargestLongestFlowPathGeom, ITopologicalOperator).Union(pOutGeom)
            Dim pLongestFP As ICurve
            nErrLineNumber = 3001
            pLongestFP = pLFOUGeom
            If CType(pLongestFP.FromPoint, IRelationalOperator).Equals(pLargestLFPFromPt) = False Then
                pLongestFP.ReverseOrientation()
            End If
            nErrLineNumber = 301
            Dim pMPnt1 As IPoint
            pMPnt1 = pGlobalLongestFlowPath.ToPoint
            Dim pLineShapeCl As ICurve
            Dim pNewPoint As IPoint = New Point
            Dim tool5NearPnt As Double
            Dim tool5NearDist As Double
            Dim tool5RHS As Boolean

            nErrLineNumber = 3001
            ' With asRatio True, tool5NearPnt is the fraction along the joined path nearest the
            ' local path's end; a value of 0.8 keeps its first 80%.
            Call pLongestFP.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pMPnt1, True, _
                                                    pNewPoint, tool5NearPnt, tool5NearDist, tool5RHS)
            nErrLineNumber = 3002
            Call pLongestFP.GetSubcurve(0, tool5NearPnt, True, pLineShapeCl)
            nErrLineNumber = 3003 ' exclude some other paths that could be longer but from a different watershed
            pLongestFP = pLineShapeCl

            nErrLineNumber = 302

            'check which lp has maximum length and choose the longest
            If pLongestFP.Length > pGlobalLongestFlowPath.Length Then
            Else
                pLongestFP = pGlobalLongestFlowPath
            End If

            nErrLineNumber = 303
            Dim pDogAddParams As dCollection
            ' SMOOTH and UNITS options behave as in Evaluate.
            pDogAddParams = pApField.GetAdditionalParams("", ";", "=", False)
            If pDogAddParams Is Nothing = False Then
                If Trim(pDogAddParams.GetValueString("SMOOTH", "")) <> "0" Then
                    Dim pOutCurve2 As ICurve
                    ApConfigWSHP.SmoothZCurve(pLongestFP, pOutCurve2, "")
                    pLongestFP = pOutCurve2
                End If
            End If
            nErrLineNumber = 304
            Dim pDistMin As Double
            Dim pDistMax As Double
            Dim pDistMean As Double
            Dim pDistMed As Double
            Dim pDistWeightedMean As Double
            Dim pDistLength As Double
            Dim pFP85Pt As IPoint
            Dim pFP10Pt As IPoint

            Call ApConfigWSHP.ComputeFlowPathParameters(pLongestFP, pDistMin, pDistMax, pDistMean, pDistMed, pDistWeightedMean, pDistLength, pFP10Pt, pFP85Pt, Nothing)
            Dim unitConvFF2 As Double
            unitConvFF2 = 1.0#
            nErrLineNumber = 305
            Dim pExtractParams As ExtractParams
            Dim sFactoryUnit As String
            pExtractParams = New ExtractParams
            If Not pDogAddParams Is Nothing Then sFactoryUnit = pDogAddParams.GetValueString("UNITS", "")
            nErrLineNumber = 45
            If sFactoryUnit <> "" Then
                pExtractParams.GetUnitConv(sFactoryUnit, unitConvFF2, sWarnMsg)
            End If
            Dim peDist2 As Double
            ' Length times the UNITS factor, which stays 1.0 without UNITS.
            peDist2 = pDistLength * unitConvFF2

            pApField.Value = peDist2

            nErrLineNumber = 55

            Dim pApLayer As ApLayer
            pApLayer = pApLayers.GetApLayerByTagName("LongestFlowPath3D")
            Dim nDrainIdx As Integer
            ' dSpatialRef holds the watershed's DRAINID, or its HYDROID when DRAINID is missing or
            ' empty; it keys the stored path and points.
            nDrainIdx = pFeatureM.Class.FindField("DRAINID")
            If nDrainIdx >= 0 Then dSpatialRef = pFeatureM.Value(nDrainIdx)
            If "" & dSpatialRef = "" Then nDrainIdx = pFeatureM.Class.FindField("HYDROID")
            If "" & dSpatialRef = "" AndAlso nDrainIdx >= 0 Then dSpatialRef = pFeatureM.Value(nDrainIdx)
            nErrLineNumber = 60
            If Not pApLayer Is Nothing AndAlso Not pApLayer.pLayer Is Nothing Then
                ' Falls back to the local path's spatial reference when the chosen curve has none.
                If pLongestFP.SpatialReference Is Nothing Then
                    pLongestFP.SpatialReference = pGlobalLongestFlowPath.SpatialReference
                End If
                Call ApConfigWSHP.StoreLongestFlowPath(pLongestFP, pApLayer, pFeatureM, pDistMin, pDistMax, pDistMean, pDistMed, pDistWeightedMean, pDistLength, dSpatialRef, sMsg, strGeoTransMethod, Nothing)
            End If

            Dim pApLayer2 As ApLayer
            pApLayer2 = pApLayers.GetApLayerByTagName("Slp1085Point")
            If Not pApLayer2 Is Nothing AndAlso Not pApLayer2.pLayer Is Nothing Then

                ' The 10% and 85% points take the local path's spatial reference when they lack
                ' one.
                If pFP10Pt.SpatialReference Is Nothing Then
                    pFP10Pt.SpatialReference = pGlobalLongestFlowPath.SpatialReference
                End If
                If pFP85Pt.SpatialReference Is Nothing Then
                    pFP85Pt.SpatialReference = pGlobalLongestFlowPath.SpatialReference
                End If
                Call ApConfigWSHP.Store1085Point(pApLayer2, dSpatialRef, pDistMin, pDistMax, pFP10Pt, pFP85Pt, sMsg, strGeoTransMethod, Nothing)
            End If
            nErrLineNumber = 80
        Catch ex As Exception
            ' Whatever the trace returned is appended first. The generic text is added only when
            ' no validation failure already explained the stop.
            sMsg = sMsg & sError
            If nError = 0 Then
                If sMsg = "" Then
                    sMsg = "Error when computing parameter " & pApField.TagName & " for the global watershed: " & ex.Message & " line= " & nErrLineNumber & "."
                Else
                    sMsg = sMsg & vbNewLine & "Error when computing parameter " & pApField.TagName & " for the global watershed: " & ex.Message & " line= " & nErrLineNumber & "."
                End If
            End If
            nRetVal = 1
        Finally
            If sError1 <> "" Then
                sMsg = sMsg & vbNewLine & sError1
            End If
            ' Unit conversion warnings are appended after any error text.
            If sWarnMsg <> "" Then
                sMsg = sMsg & vbNewLine & sWarnMsg
            End If

            If Not pCUHsFCursor Is Nothing Then
                Marshal.ReleaseComObject(pCUHsFCursor)
                pCUHsFCursor = Nothing
            End If

            If Not pCurRow Is Nothing Then
                Marshal.ReleaseComObject(pCurRow)
                pCurRow = Nothing
            End If

            ' MSG is written back on every path so the caller receives the accumulated text.
            dSupportingData.SetValue(sMsg, "MSG")

        End Try

        GetGlobalParameter = nRetVal

    End Function

#End Region

End Class
