' Computes the longest flow path of a watershed polygon as a parameter value through the
' IWSHParamOp interface. Evaluate takes the FlowDirGrid and RawDEM layers from the field and other
' inputs from keys in dSupportingData. It then builds a chain of Spatial Analyst rasters that
' isolates the polygon edge cell with the greatest flow length, traces a cost path from that cell
' along the flow-direction grid, clips the path to the polygon and drapes it on the DEM. The
' length, scaled to the requested units, goes into pApField.Value, the 3D curve into
' LONGESTFLOWPATH and any message text into MSG.
Option Strict Off
Option Explicit On
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.EditorExt
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.PRIREFEN.ApUniqueIDMgr.NameFeature
Imports ESRI.PRIREFEN.ApHydro.ApHydroUtils
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.WshpTools.ApConfigWSHP
Imports System.IO
Imports System.Text
Imports System
Imports atcUtility
Imports libStreamstatsDB


''' <summary>
'''			Summary of LFPathOp.
''' </summary>
<ComClass(LFPathOp.ClassId, LFPathOp.InterfaceId, LFPathOp.EventsId), System.Runtime.InteropServices.ProgId("ESRI.PRIREFEN.WSHPTools.LFPathOp")> _
Public Class LFPathOp
	Implements IWSHParamOp
    '''''''''''''''''''''''
    '''public variables
    Private pApProgmgr As ApProgworkMgr
    ''''''''''''''''''''''

#Region "COM GUIDs"
	' These  GUIDs provide the COM identity for this class 
	' and its COM interfaces. If you change them, existing 
	' clients will no longer be able to access the class.
    Public Const ClassId As String = "06a79a3c-0c9c-4948-b552-ed17e19a38c5"
    Public Const InterfaceId As String = "aa1346d5-0413-4df1-ab27-9ad91d91481a"
	Public Const EventsId As String = "b4c2671d-d8c7-4f96-9865-1870cef9a581"
#End Region

    ''' <summary>
    ''' Reads PROGMGR, LOCALFEATURE, TempLocation and GeoTransformationArea from dSupportingData and
    ''' uses pPolygon's envelope and area, so callers must supply both. pRaster and pZonalRaster are
    ''' not read, because the rasters come from the field's tagged layers. Failures are reported as
    ''' text in MSG rather than through the return value.
    ''' </summary>
    Public Function Evaluate(ByRef pApField As ApField, ByRef pRaster As IRaster, Optional ByRef pZonalRaster As IRaster = Nothing, Optional ByRef pPolygon As IPolygon = Nothing, Optional ByRef dSupportingData As dCollection = Nothing, Optional ByRef messages As IGPMessages = Nothing) As Short Implements IWSHParamOp.Evaluate

        Const sFN As String = "LFPathOp::Evaluate: "
        Dim ErrString As String = "" 'String to store the error message.
        Dim pUtils As ApFramework.ApUtilsGen 'utility class
        Dim sMSG As String = "" 'Message returned in dsupportingData
        Dim pOutFC As IFeatureCursor
        Dim pErrCode As Short = 0
        Dim ixErrCode As Short = 0
        Dim ErrMsg As StringBuilder

        'Longest floow path parameters
        '*****************************
        Dim fXorg As Double
        Dim fYorg As Double
        Dim fXdest As Double
        Dim fYdest As Double
        Dim fXMean As Double
        Dim fYMean As Double
        Dim dArea As Double
        Dim lDisposePoint As IPoint
        Dim lDestPoint As IPoint
        Dim dispPnt As IPoint
        Dim sErrorstr As String
        Dim sUnits As String
        Dim sPntFCName As String
        Dim pTempWorkspace As IWorkspace = Nothing
        Dim pLongestFlowpath As ICurve
        Dim pLongestFlowpath_s As ICurve
        Dim vtRes As Object
        Dim lFlowLongestPath As Double

        '****************************************
        Dim fUnitConv As Double
        Dim dMeanElevLFPath As Double  'As in ApHydro.bas ExtractParams
        Dim pExtractParams As ExtractParams = New ExtractParams


        Dim pGPProcessor As IGeoProcessor
        Dim vRes As String

        Dim pOldAddOutputsToMap As Boolean
        Dim pOldOverwriteOutput As Boolean

        Dim ixStatus As Short

        Dim pHydOp As IHydrologyOp                'user defined
        Dim pHydGrid As IGeoDataset               'user defined
        Dim pFlowLengthGrid As IGeoDataset        'user defined
        Dim pZonalOp As IZonalOp                  'user defined
        Dim pZonalDataset As IGeoDataset          'user defined
        Dim pResultRaster_clip As IGeoDataset     'look up
        Dim pCondOp As IConditionalOp             'user defined
        Dim pMathOp As ILogicalOp                 'user defined
        Dim pSubtraction As IGeoDataset           'user defined
        Dim pDistOp As IDistanceOp                'user defined
        Dim pResultRaster As IGeoDataset          'user defined
        Dim sMOID As String
        Dim sOID As String
        Dim pExtractOp As IExtractionOp           'user defined
        Dim pGeoData As IGeoDataset               'user defined
        Dim pOneRaster As IGeoDataset             'user defined
        Dim pGeneralizeOp As IGeneralizeOp        'user defined
        Dim pOneRasterShrink As IGeoDataset       'user defined
        Dim vNumCells As Object
        Dim pFeatureClass As IFeatureClass
        Dim pFeature As IFeature
        Dim pLocalFeature As IFeature
        Dim pCostPathOutput As IGeoDataset
        Dim pConversionOp As IConversionOp
        Dim pPointColl2 As IPointCollection
        Dim pMultipoint As IPoint
        Dim pOutWsFact As IWorkspaceFactory
        Dim pMultiPointR As IRaster
        Dim p2DDistancePathOp As IDistanceOp 'user defined
        Dim p2DDistanceRaster As IGeoDataset 'look up
        Dim pGeoCollection As IGeometryCollection
        Dim DistanceSurfaceCell As Long
        Dim pRasProp As IRasterProps
        Dim pRasAnEnv As IRasterAnalysisEnvironment 'user defined
        Dim pRasterStats As IRasterStatistics
        Dim pLFPathPnts As IPointCollection

        Dim pTempPolyline_in As IFeatureClass
        Dim pTempPolyline As IFeatureClass
        Dim pTempCursor As IFeatureCursor

        Dim strPath As String
        Dim pTempPath As String

        Dim pZonalRaster_clip As IRaster
        Dim pTempRasterWks As IWorkspace
        Dim TempRasterPath As String

        Dim pOneRasterMake As IRasterMakerOp
        Dim pOneRaster_MO As IGeoDataset
        Dim pOldBitWise As IBitwiseOp
        Dim pClipGeomColl As IGeometryCollection
        Dim pClipPoint As IPoint
        Dim pClipCurve As ICurve
        Dim pClipGeom As IGeometry
        Dim pApLayers As ApFramework.ApLayers
        Dim pApLayer As ApFramework.ApLayer
        Dim pRasterLayer As IRasterLayer

        Dim strPrevValue As String
        Dim fPrevValue As Double
        Dim pLongestFlowpath3D As ApFramework.ApLayer
        Dim dMeanElevLFPath1085 As Double
        Dim pSlp1085Point As ApFramework.ApLayer
        Dim pFeatureClass_0 As IFeatureClass
        Dim pFeature_0 As IFeature
        Dim pSubtypeDescription As String
        Dim pTempCostPath As IRaster
        Dim pWsFact As IWorkspaceFactory
        Dim pTemp As String
        Dim pDummyObj As Object
        Dim slpparams As ApFramework.dCollection
        Dim iObj(0) As Short
        Dim vCornerCells As Object

        'store values for resetting at the end
        Dim dSupportingDataTemp As dCollection
        ' ixLayer marks how far the method got; the Catch block reports it as "line=" so a failure
        ' can be placed among the numbered steps.
        Dim ixLayer As Short = 65
        Dim pGPUtilities2 As IGPUtilities2
        Dim pIntersectGeom As IGeometry
        Dim sProjection As String
        Dim pLongestFlowPathGeom As IGeometry
        Dim pDist2Point As Double
        Dim pProjectionGeometry As IGeometry
        Dim dLayerResolution As Double
        Dim lnumCells As Long
        Dim dPolygonArea As Double

        Try

            pGPUtilities2 = New GPUtilities
            pGPProcessor = New GeoProcessor
            ' The geoprocessor's previous settings are saved so Finally can restore them; during
            ' this run outputs stay off the map and may overwrite existing datasets.
            pOldAddOutputsToMap = pGPProcessor.AddOutputsToMap
            pOldOverwriteOutput = pGPProcessor.OverwriteOutput
            pGPProcessor.AddOutputsToMap = False
            pGPProcessor.OverwriteOutput = True
            ixLayer = 0

            'open required layers
            pApLayers = pApField.ApLayers
            ixLayer = 1

            ixErrCode = 0
            pErrCode = 0

            ' MSG is appended to rather than replaced, so text left by earlier parameters of the
            ' same run is kept.
            sMSG = dSupportingData.GetValueString("MSG", "")
            sMOID = dSupportingData.GetValueString("MOID", "")
            sOID = dSupportingData.GetValueString("OID", "")
            pLocalFeature = dSupportingData.GetValue("LOCALFEATURE")

            ' GoTo trap jumps to the label at the end of the Try block, so no exception is raised;
            ' Finally then writes the accumulated sMSG back to MSG.
            If pApLayers Is Nothing Then
                pErrCode = 1
                sMSG = sMSG & vbCrLf & "Slope 10-85 cannot be computed. Inputs FlowDirGrid and RawDEM are not defined in the XML."
                GoTo trap
            End If
            ' At least two layers are needed because both FlowDirGrid and RawDEM are looked up by
            ' tag below.
            If pApLayers.Count < 2 Then
                pErrCode = 1
                sMSG = sMSG & vbCrLf & "Slope 10-85 cannot be computed. Inputs FlowDirGrid and/or RawDEM are not defined in the XML."
                GoTo trap
            End If
            ixLayer = 2
            pApProgmgr = dSupportingData.GetValue("PROGMGR")
            pUtils = pApProgmgr.pUtils

            ' Only passed on to the two Store methods at the end.
            sProjection = dSupportingData.GetValueString("GeoTransformationArea", "")

            'check for flowdirgrid
            ixLayer = 3
            pApLayer = pApLayers.GetApLayerByTagName("FlowDirGrid")
            If pApLayer Is Nothing Then
                pErrCode = 1
                sMSG = sMSG & vbCrLf & "Slope 10-85 cannot be computed. Input FlowDirGrid is not defined in the XML."
                GoTo trap
            End If

            ixLayer = 4
            pRasterLayer = pApLayer.pLayer
            ixLayer = 5
            pHydGrid = pRasterLayer.Raster

            'set analysis environment to the local watershed
            ixLayer = 6

            ' The environment returned here is built from the flow-direction grid and the
            ' polygon's envelope, and it later receives the temporary output workspace.
            pRasAnEnv = pApProgmgr.pUtils.SetAnalysisEnvironment(pHydGrid, pPolygon.Envelope)

            ixLayer = 10
            pApLayer = pApLayers.GetApLayerByTagName("RawDEM")
            If pApLayer Is Nothing Then
                pErrCode = 1
                sMSG = sMSG & vbCrLf & "Slope 10-85 cannot be computed. Input RawDEM is not defined in the XML."
                GoTo trap
            End If
            ' From here pRasterLayer holds the DEM layer, which Create3DCurve later uses to give
            ' the path its z values.
            pRasterLayer = pApLayer.pLayer
            pZonalDataset = pRasterLayer.Raster

            'check if the polygon is the size of a single analysis cell
            pRasProp = pHydGrid
            ' Cell area in square map units; for 10 by 10 cells this is 100.
            dLayerResolution = pRasProp.MeanCellSize.X * pRasProp.MeanCellSize.Y
            ' A polygon whose rounded area equals one cell's (for example 100.4 against 100) has
            ' no path to trace, so LONGESTFLOWPATH is stored as Nothing.
            If Math.Round(CType(pPolygon, IArea).Area, 0) = Math.Round(dLayerResolution, 0) Then
                pLongestFlowpath_s = Nothing
                dSupportingData.SetValue(pLongestFlowpath_s, "LONGESTFLOWPATH")
            Else

                ixLayer = 20
                pConversionOp = New RasterConversionOp
                pHydOp = New RasterHydrologyOp

                pZonalOp = New RasterZonalOp
                pCondOp = New RasterConditionalOp
                pMathOp = New RasterMathOps
                pDistOp = New RasterDistanceOp
                pExtractOp = New RasterExtractionOp
                ' When TempLocation is set, each raster operator below writes its output there;
                ' otherwise the operators keep their default output location.
                strPath = dSupportingData.GetValueString("TempLocation", "")
                If strPath <> "" Then
                    ' Adds a trailing backslash when missing; the grid path later built for
                    ' RasterToPoint concatenates a name directly onto this path.
                    strPath = IIf(Right(strPath, 1) = "\", strPath, strPath & "\")
                    pTempWorkspace = pUtils.OpenRasterWorkspace(strPath)
                    If pTempWorkspace Is Nothing = False Then
                        pRasAnEnv.OutWorkspace = pTempWorkspace
                    End If
                End If

                'change raster so that NoData value within polygon are clipped
                'Extract grid by polygon
                pGeoData = ApConfigWSHP.extractByPolygon(pHydGrid, pPolygon, 6, 0, pTempWorkspace)
                ' pGeoData is the flow-direction grid cut to the polygon; it is both the source of
                ' flow lengths and the mask for the constant raster.
                pZonalRaster_clip = pGeoData

                'create a constant raster with the value of 1 in cells and envelope of input grid
                Dim pRasterLayer_CostPath As IRasterLayer
                pRasterLayer_CostPath = New RasterLayer
                pRasterLayer_CostPath.CreateFromRaster(pZonalRaster_clip)

                ixLayer = 35

                pOneRasterMake = New RasterMakerOpClass

                ' Each Spatial Analyst operator carries its own analysis environment, so the
                ' output workspace is set on every operator through IRasterAnalysisEnvironment
                ' before that operator runs.
                If pTempWorkspace Is Nothing = False Then
                    pRasAnEnv = pOneRasterMake
                    pRasAnEnv.OutWorkspace = pTempWorkspace
                End If
                ' A raster of 1s over the analysis extent.
                pOneRaster = pOneRasterMake.MakeConstant(1, True)

                'where cells are lakes change value to null
                If pTempWorkspace Is Nothing = False Then
                    pRasAnEnv = pCondOp
                    pRasAnEnv.OutWorkspace = pTempWorkspace
                End If

                ' Con without a false raster gives 1 where the clipped grid is non-zero and NoData
                ' elsewhere, so pOneRaster becomes a mask of the polygon.
                pOneRaster = pCondOp.Con(pGeoData, pOneRaster)
                iObj(0) = 1 ' (Action = 1,)"cornercells"
                vCornerCells = iObj
                pGeneralizeOp = New RasterGeneralizeOp

                If pTempWorkspace Is Nothing = False Then
                    pRasAnEnv = pGeneralizeOp
                    pRasAnEnv.OutWorkspace = pTempWorkspace
                End If
                ' Shrinking the mask by one cell, with corner cells counted, strips off its outer
                ' ring of cells.
                pOneRasterShrink = pGeneralizeOp.Shrink(pOneRaster, 1, vCornerCells)

                pOldBitWise = New RasterMathOps
                If pTempWorkspace Is Nothing = False Then
                    pRasAnEnv = pMathOp
                    pRasAnEnv.OutWorkspace = pTempWorkspace
                    pRasAnEnv = pOldBitWise
                    pRasAnEnv.OutWorkspace = pTempWorkspace
                End If

                ' IsNull of the shrunk mask And the full mask is true only on that stripped ring,
                ' so pOneRaster now holds 1 on the polygon's edge cells. Example: a 5 by 5 block
                ' keeps its inner 3 by 3 after the shrink, leaving 16 edge cells as the zone.
                pOneRaster = pCondOp.Con(pOldBitWise.And(pMathOp.IsNull(pOneRasterShrink), pOneRaster), pOneRaster)
                ixLayer = 40

                'compute talweg longest flowpath
                If pTempWorkspace Is Nothing = False Then
                    pRasAnEnv = pHydOp
                    pRasAnEnv.OutWorkspace = pTempWorkspace
                End If
                ' Flow lengths are computed from the clipped flow-direction grid, so they are
                ' measured only within the polygon.
                pFlowLengthGrid = pHydOp.FlowLength(pGeoData, True)

                'extract maximum extent flowpaths into new flowpath grid
                If pTempWorkspace Is Nothing = False Then
                    pRasAnEnv = pZonalOp
                    pRasAnEnv.OutWorkspace = pTempWorkspace
                End If
                ' With the edge ring as one zone, every ring cell receives the largest flow length
                ' found on the ring; cells off the ring are NoData.
                pResultRaster_clip = pZonalOp.ZonalStatistics(pOneRaster, pFlowLengthGrid, esriGeoAnalysisStatisticsEnum.esriGeoAnalysisStatsMaximum, True)
                'compute difference between original flowpath grid and new flowpath grid (for centerlines)
                If pTempWorkspace Is Nothing = False Then
                    pRasAnEnv = pMathOp
                    pRasAnEnv.OutWorkspace = pTempWorkspace
                End If

                ' Gives 1 where a ring cell's own flow length differs from the ring maximum and 0
                ' where it equals it.
                pSubtraction = pMathOp.NotEqual(pFlowLengthGrid, pResultRaster_clip)

                'setting cells to null in most flat part of lake
                If pTempWorkspace Is Nothing = False Then
                    pRasAnEnv = pCondOp
                    pRasAnEnv.OutWorkspace = pTempWorkspace
                End If

                ' SetNull blanks the differing cells, leaving only edge cells that hold the
                ' maximum, valued with that length. If ring lengths were 40, 75 and 75, the two
                ' cells with 75 remain.
                pResultRaster = pCondOp.SetNull(pSubtraction, pResultRaster_clip)

                ixLayer = 45
                'check if grid cell statistics were computed
                pRasterStats = CType(pResultRaster, IRasterBandCollection).Item(0).Statistics
                If pRasterStats.IsValid = False Then
                    Try
                        ' A failed recalculation is ignored here because the IsValid check just
                        ' after it decides the outcome.
                        pRasterStats.Recalculate()
                    Catch ex As Exception
                    End Try
                    If pRasterStats.IsValid = False Then
                        pErrCode = 1
                        sMSG = sMSG & vbCrLf & "The polygon is too small: slope 10-85 cannot be computed."
                        GoTo trap
                    End If
                End If

                'convert resultraster to featureclass
                ixLayer = 46
                ' The point shapefile goes into TempLocation when a temporary workspace was opened
                ' there, otherwise into the path returned by GetTempRasterWorkspace.
                If pTempWorkspace Is Nothing = False Then
                    TempRasterPath = strPath
                Else
                    TempRasterPath = ApConfigWSHP.GetTempRasterWorkspace("")
                End If
                ' From here pTempWorkspace is a shapefile workspace; the unique InPntTemp name
                ' avoids clashes, and Finally asks pUtils to remove files matching that name.
                pTempWorkspace = pUtils.OpenShapeFileWorkSpace(TempRasterPath, 0)
                sPntFCName = pUtils.GetUniqueFeatureClassName(pTempWorkspace, "InPntTemp")

                ' The temporary name only supplies a unique name for the permanent grid.
                pTemp = ESRI.PRIREFEN.ApHydro.RasterHelper.GetTempBaseName()
                ' The result raster is saved as a grid on disk under a temporary base name so the
                ' RasterToPoint tool can read it by path.
                ApConfigWSHP.MakePermanentGrid(pResultRaster, TempRasterPath, pTemp, True, vRes)
                Try

                    Dim pVA As IVariantArray = New VarArray()
                    pVA.Add(TempRasterPath & pTemp)
                    pVA.Add(pTempWorkspace.PathName & "\" & sPntFCName)
                    ' The tool arguments are the input grid path, then the output feature class
                    ' path.
                    pGPProcessor.Execute("RasterToPoint_conversion", pVA, Nothing)
                    pFeatureClass = pGPUtilities2.OpenFeatureClassFromString(pTempWorkspace.PathName & "\" & sPntFCName)

                Catch ex As Exception
                    ex.ToString()
                    ' On failure pFeatureClass is Nothing, so the Search call below throws and the
                    ' outer Catch reports the error at step 47.
                    pFeatureClass = Nothing
                End Try

                ixLayer = 47
                pOutFC = pFeatureClass.Search(Nothing, False)
                pFeature = pOutFC.NextFeature()

                pPointColl2 = New Multipoint
                ' Only the first point is used; when several edge cells tie for the maximum, the
                ' others are ignored.
                pPointColl2.AddPoint(pFeature.Shape)
                ' The flow-direction grid is passed as both the cost-distance and the backlink
                ' raster, so the traced path follows flow directions from cell to cell.
                pGeoCollection = pDistOp.CostPathAsPolyline(pPointColl2, pHydGrid, pHydGrid)
                ixLayer = 48
                pLongestFlowpath = pGeoCollection.Geometry(0)
                ' The start of the traced path is kept so its orientation can be checked after
                ' clipping.
                dispPnt = pLongestFlowpath.FromPoint

                ' Intersecting with the polygon as a one-dimensional result keeps only the part of
                ' the path inside the watershed.
                pIntersectGeom = CType(pPolygon, ITopologicalOperator).Intersect(pGeoCollection.Geometry(0), esriGeometryDimension.esriGeometry1Dimension)
                pLongestFlowpath = pIntersectGeom


                ' If the clipped line does not start at the traced start point, it is reversed to
                ' run in the traced direction.
                If CType(pLongestFlowpath.FromPoint, IRelationalOperator).Equals(dispPnt) = False Then
                    pLongestFlowpath.ReverseOrientation()
                End If
                ixLayer = 50

                ' ReverseOrientation changes the same object that pIntersectGeom refers to, so
                ' this reassignment keeps the reversed line.
                pLongestFlowpath = pIntersectGeom
                If pLongestFlowpath Is Nothing = False Then
                    ' The clipped path takes the local feature's spatial reference before it is
                    ' draped.
                    pLongestFlowpath.SpatialReference = pLocalFeature.Shape.SpatialReference
                End If

                sErrorstr = ""
                ' Create3DCurve takes z values from the RawDEM layer in pRasterLayer and returns
                ' the 3D curve in pLongestFlowpath_s; its error text in sErrorstr is added to MSG
                ' in Finally.
                Call ApConfigWSHP.Create3DCurve(pLongestFlowpath, pRasterLayer, pLongestFlowpath_s, sErrorstr)

                dSupportingData.SetValue(pLongestFlowpath_s, "LONGESTFLOWPATH")
            End If

            ixLayer = 60
            ' Additional field parameters are parsed with ';' and '=' as separators.
            slpparams = pApField.GetAdditionalParams("", ";", "=", False)

            If Not slpparams Is Nothing Then
                ' Smoothing runs unless SMOOTH is exactly 0 after trimming, so a missing SMOOTH
                ' key (empty string) also smooths.
                If Trim(slpparams.GetValueString("SMOOTH", "")) <> "0" Then
                    'smooth the longest flowpath curve
                    Dim smthLongestFlowpath As ICurve
                    Call ApConfigWSHP.SmoothZCurve(pLongestFlowpath_s, smthLongestFlowpath, "")
                    pLongestFlowpath_s = smthLongestFlowpath
                End If
            End If
            If Not pLongestFlowpath_s Is Nothing Then
                ' Of these outputs, only the path length feeds the field value; the coordinates
                ' and the two points are passed to the Store methods below.
                Call ApConfigWSHP.ComputeFlowPathParameters(pLongestFlowpath_s, fXorg, fYorg, fXdest, fYdest, fXMean, lFlowLongestPath, lDisposePoint, lDestPoint)
                fUnitConv = 1
                sUnits = slpparams.GetValueString("UNITS", "")
                If sUnits <> "" Then
                    ' Without UNITS the factor stays 1; otherwise GetUnitConv sets it, and its
                    ' error text goes to ErrString, which Finally appends to MSG.
                    Call pExtractParams.GetUnitConv(sUnits, fUnitConv, ErrString)
                End If
                ' Scaled path length: with a factor of 0.001, a length of 2500 is stored as 2.5.
                dMeanElevLFPath = lFlowLongestPath * fUnitConv
                pApField.Value = dMeanElevLFPath
            End If

            '*****************************************************************************************************************************************

            'store longest flow path and slope 10-85 points
            ixLayer = 80
            ' Both output layers are optional; each is written only when its tag exists and its
            ' layer is loaded.
            If pApLayers Is Nothing = False Then
                pLongestFlowpath3D = pApLayers.GetApLayerByTagName("LongestFlowPath3D")
                If pLongestFlowpath3D Is Nothing = False Then
                    If pLongestFlowpath3D.pLayer Is Nothing = False Then
                        Call ApConfigWSHP.StoreLongestFlowPath(pLongestFlowpath_s, pLongestFlowpath3D, pLocalFeature, _
                                fXorg, fYorg, fXdest, fYdest, fXMean, lFlowLongestPath, pDummyObj, sMSG, sProjection)

                    End If
                End If

                pSlp1085Point = pApLayers.GetApLayerByTagName("Slp1085Point")

                If pSlp1085Point Is Nothing = False Then
                    If pSlp1085Point.pLayer Is Nothing = False Then
                        Call ApConfigWSHP.Store1085Point(pSlp1085Point, pDummyObj, fXorg, fYorg, lDisposePoint, lDestPoint, sMSG, sProjection)
                    End If
                End If
            End If


            ixLayer = 83

' Target of the GoTo statements: reaching it ends the Try block normally, so Finally runs without
' the Catch block.
trap:

        Catch ex As Exception
            ' A generic message with the step marker is added only when pErrCode shows that no
            ' specific message was set.
            If pErrCode = 0 Then
                If sMSG = "" Then
                    sMSG = "Error when computing parameter " & pApField.TagName & " for the local watershed: " & ex.Message & " line= " & ixLayer & "."
                Else
                    sMSG = sMSG & vbCrLf & "Error when computing parameter " & pApField.TagName & ": " & ex.Message & " line= " & ixLayer & "."
                End If
            End If

        Finally
            ' Restores the geoprocessor settings saved at the start, whether the run succeeded or
            ' not.
            If pGPProcessor Is Nothing = False Then
                pGPProcessor.AddOutputsToMap = pOldAddOutputsToMap
                pGPProcessor.OverwriteOutput = pOldOverwriteOutput
            End If

            If ErrString <> "" Then
                sMSG = sMSG & vbCrLf & ErrString
            End If
            If sErrorstr <> "" Then
                sMSG = sMSG & vbCrLf & sErrorstr
            End If
            ' Because this is in Finally, early exits through trap and caught exceptions also get
            ' their messages written back.
            dSupportingData.SetValue(sMSG, "MSG")

            'remove temporary files including feature classes and grids
            If pUtils Is Nothing = False Then
                ' Removes leftover temporary grids and point shapefiles by name; this is skipped
                ' when pUtils was never obtained.
                pUtils.Try2RemoveTempFiles("", "mx")
                pUtils.Try2RemoveTempFiles("", "InPntTemp")
            End If


            'release COM objects
            'Prepare the ZonalStatistic datasets to avoid any lock on them
            If pOutFC Is Nothing = False Then
                ' Releasing the cursor frees its hold on the point feature class instead of
                ' waiting for garbage collection.
                Call System.Runtime.InteropServices.Marshal.ReleaseComObject(pOutFC)
                pOutFC = Nothing
            End If

            pHydGrid = Nothing


            pHydOp = Nothing                'user defined
            pFlowLengthGrid = Nothing       'user defined
            pZonalOp = Nothing              'user defined
            pZonalDataset = Nothing         'user defined
            pResultRaster_clip = Nothing    'look up
            pResultRaster = Nothing         'user defined
            pCondOp = Nothing               'user defined
            pMathOp = Nothing               'user defined
            pSubtraction = Nothing          'user defined
            pDistOp = Nothing               'user defined

            pExtractOp = Nothing            'user defined
            pGeoData = Nothing              'user defined
            pFeature = Nothing
            pFeatureClass = Nothing
            pPointColl2 = Nothing
            pGeoCollection = Nothing
            pRasProp = Nothing
            pRasAnEnv = Nothing
            pRasterStats = Nothing
            pRasterLayer = Nothing
            pLongestFlowpath = Nothing
            dispPnt = Nothing
            pExtractParams = Nothing
            slpparams = Nothing

        End Try
        ' ixErrCode is never changed from 0; results and errors reach the caller through
        ' pApField.Value and dSupportingData.
        Return ixErrCode
    End Function

    ''' <summary>
    ''' The body is empty, so callers receive 0, the default for Short, and nothing in
    ''' dSupportingData changes.
    ''' </summary>
    Public Function GetGlobalParameter(ByRef pApField As ApFramework.ApField, Optional ByRef pRaster As ESRI.ArcGIS.Geodatabase.IRaster = Nothing, Optional ByRef pZonalRaster As ESRI.ArcGIS.Geodatabase.IRaster = Nothing, Optional ByRef pPolygon As ESRI.ArcGIS.Geometry.IPolygon = Nothing, Optional ByRef dSupportingData As ApFramework.dCollection = Nothing) As Short Implements IWSHParamOp.GetGlobalParameter

    End Function
End Class
