' Computes a basin-length parameter for one drainage area and exposes it to COM as an IWSHParamOp.
' Both entry points run two steps in order. First, BasinLengthPointsWk trims the drainage's
' longest flow path, snaps its two ends to cells of a clipped DEM, and writes them as start
' (SRCTYPE 1) and end (SRCTYPE 0) points. Then BasinLengthWk reads those points back, builds a
' cost grid that is cheapest away from the basin edge, and traces a least-cost path from start to
' end, storing it with its length. The clipped DEM is carried between the two steps in the
' geoDEMCut field, so the second step depends on the first having run on the same instance. Local
' mode uses the BasinLengthGrid layer and the caller's polygon; global mode uses GlobalRawDEM and
' the drainage shape projected to it.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.PRIREFEN.ApHydro

<Microsoft.VisualBasic.ComClass("6ec1a9e8-8e76-4063-af68-bd933f662aa1", "472939ae-5e0c-4916-a1cc-568a9fdab2ab", "c51aa482-3f21-48cc-94c6-da750709cb02"), _
ProgId("ESRI.PRIREFEN.WSHPTools.BasinLengthOp")> _
Public Class BasinLengthOp
    Implements IWSHParamOp

    ''' <summary>
    ''' Progress manager read from the "PROGMGR" entry at the start of each worker method; its
    ''' pUtils opens workspaces and snaps points to cell centres.
    ''' </summary>
    Private pApProgmgr As ApProgworkMgr

    ''' <summary>
    ''' Clipped DEM written by BasinLengthPointsWk and read by BasinLengthWk as its mask and as the
    ''' base of the cost grid; it is only meaningful after the points step has run on this instance,
    ''' and each run replaces it.
    ''' </summary>
    Private geoDEMCut As IGeoDataset

#Region "COM GUIDs"
    ''' <summary>
    ''' These values repeat the GUIDs in the ComClass attribute above, and the two places must stay
    ''' identical for the class, interface and events identifiers to agree.
    ''' </summary>
    Public Const ClassId As String = "6ec1a9e8-8e76-4063-af68-bd933f662aa1"
    Public Const InterfaceId As String = "472939ae-5e0c-4916-a1cc-568a9fdab2ab"
    Public Const EventsId As String = "c51aa482-3f21-48cc-94c6-da750709cb02"
#End Region

    ''' <summary>
    ''' COM registration needs a public parameterless constructor; nothing is set up here because
    ''' all state is loaded from dSupportingData on each call.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Local-mode entry point: returns 0 on success and -1 on failure, and on failure appends a
    ''' line naming pApField.TagName to the "MSG" entry. When LOCALFEATURE and MFEATURE are
    ''' different features, the field is set to -9999 and 0 is returned without computing anything.
    ''' </summary>
    Public Function Evaluate(ByRef pApField As ApField, ByRef pRaster As IRaster, Optional ByRef pZonalRaster As IRaster = Nothing, Optional ByRef pPolygon As IPolygon = Nothing, Optional ByRef dSupportingData As dCollection = Nothing, Optional ByRef messages As IGPMessages = Nothing) As Short Implements IWSHParamOp.Evaluate
        Dim returncode As Short
        Dim bGlobal As Boolean 'do we get local or global parameters?
        Dim msg As String, msgReturn As String

        Try
            returncode = 0
            ' The existing message is read first so that a new error is appended to it rather than
            ' replacing it.
            msg = dSupportingData.GetValueString("MSG", "")
            Dim pLocalFeature As IFeature
            Dim pMFeature As IFeature
            pLocalFeature = dSupportingData.GetValue("LOCALFEATURE")
            pMFeature = dSupportingData.GetValue("MFEATURE")
            ' Exit Try leaves returncode at 0, so Finally adds no message for this skipped case.
            If pLocalFeature.OID <> pMFeature.OID Then
                pApField.Value = -9999
                Exit Try
            End If

            Dim returncode1 As Integer
            bGlobal = False
            ' The integer result is not used; failure is judged only by a non-empty msgReturn,
            ' because the worker's early validation exits set a message while leaving its return
            ' value at 0.
            returncode1 = BasinLengthPointsWk(pApField.ApLayers, dSupportingData, bGlobal, msgReturn, pPolygon)
            If msgReturn <> "" Then
                returncode = -1
                Exit Try
            End If

            ' Must follow the points step: it queries the points just written and uses the
            ' geoDEMCut raster that step produced.
            BasinLengthWk(pApField, dSupportingData, bGlobal, msgReturn, pPolygon)
            If msgReturn <> "" Then
                returncode = -1
                Exit Try
            End If
            returncode = 0
        Catch ex As Exception
            returncode = -1
            msgReturn = ex.Message
        Finally
            ' Finally runs on both the early exits and the Catch path, so every failure is
            ' reported once; messages are separated by vbCrLf.
            If returncode = -1 Then
                If msg = "" Then
                    msg = "Error when computing local parameter " & pApField.TagName & ": " & msgReturn & "."
                Else
                    msg = msg & vbCrLf & "Error when computing local parameter " & pApField.TagName & ": " & msgReturn & "."
                End If
                dSupportingData.SetValue(msg, "MSG")
            End If
        End Try
        Return returncode
    End Function

    ''' <summary>
    ''' Global-mode entry point with the same return and message convention as Evaluate. No polygon
    ''' is passed to the workers, so each of them builds its own from the MFEATURE shape projected
    ''' to GlobalRawDEM.
    ''' </summary>
    Public Function GetGlobalParameter(ByRef pApField As ApField, Optional ByRef pRaster As IRaster = Nothing, Optional ByRef pZonalRaster As IRaster = Nothing, Optional ByRef pPolygon As IPolygon = Nothing, Optional ByRef dSupportingData As dCollection = Nothing) As Short Implements IWSHParamOp.GetGlobalParameter
        Dim msg As String, msgReturn As String
        Dim returncode As Short
        Dim bglobal As Boolean

        Try
            returncode = 0
            bglobal = True
            msg = dSupportingData.GetValueString("MSG", "")
            Dim returncode1 As Integer
            returncode1 = BasinLengthPointsWk(pApField.ApLayers, dSupportingData, bglobal, msgReturn)
            If msgReturn <> "" Then
                returncode = -1
                Exit Try
            End If

            BasinLengthWk(pApField, dSupportingData, bglobal, msgReturn)
            If msgReturn <> "" Then
                returncode = -1
                Exit Try
            End If
            returncode = 0
        Catch ex As Exception
            msgReturn = ex.Message
            returncode = -1
        Finally
            If returncode = -1 Then
                If msg = "" Then
                    msg = "Error when computing parameter " & pApField.TagName & ": " & msgReturn & "."
                Else
                    msg = msg & vbCrLf & "Error when computing parameter " & pApField.TagName & ": " & msgReturn & "."
                End If
                dSupportingData.SetValue(msg, "MSG")
            End If
        End Try
        Return returncode
    End Function

    ''' <summary>
    ''' Writes the two endpoint features for one drainage and sets geoDEMCut. It returns 1 when an
    ''' exception is caught, with the iCount stage appended to the message; validation failures set
    ''' msgReturn and exit with the return value still 0.
    ''' </summary>
    Public Function BasinLengthPointsWk(ByRef apLayers As ApLayers, ByRef dSupportingData As dCollection, ByRef bglobal As Boolean, ByRef msgReturn As String, Optional ByRef pPolygon As IPolygon = Nothing) As Integer
        Dim CPpath As IFeature, MFeature As IFeature
        Dim IpFeatureCursor, UpdateCursor As IFeatureCursor
        Dim iCount As Integer
        Dim pCPFeatureu As IFeature
        Dim qfilt As IQueryFilter

        Dim pCurve1, pCurveToPrj As ICurve
        Dim index As Integer

        Dim pRasterProp As IRasterProps
        Dim pCellSize As Double
        Dim outputWorkspace As IWorkspace

        Try
            Dim drainageID As Object
            ' iCount records how far the method got and is reported as "lineposition" in the
            ' exception message; for example, a failure during Identify reports 70.
            iCount = 0

            'Make sure the progress manager is set
            pApProgmgr = dSupportingData.GetValue("PROGMGR")

            Dim pUtils As ApUtilsGen
            pUtils = pApProgmgr.pUtils

            Dim paLayer As ApLayer
            Dim pGeoDS As IGeoDataset
            Dim PLocalFeature As IFeature
            Dim pPoint As IPoint
            Dim pArra As ESRI.ArcGIS.esriSystem.IArray
            Dim pMapTipText As String
            Dim pRasterLayer As ESRI.ArcGIS.Carto.IRasterLayer

            'get geotransformation
            Dim GeoTransformationArea As String = CType(dSupportingData.GetValueString("GeoTransformationArea", ""), String)

            ' MFEATURE is the drainage feature; its HYDROID value is used below as the DRAINID key
            ' for both the flow path and the point classes.
            PLocalFeature = dSupportingData.GetValue("MFEATURE")

            If Not bglobal Then
                paLayer = apLayers.GetApLayerByTagName("BasinLengthGrid")
            Else
                paLayer = apLayers.GetApLayerByTagName("GlobalRawDEM")
            End If

            If paLayer Is Nothing Then
                If Not bglobal Then
                    msgReturn = "Basin length cannot be computed. Input BasinLengthGrid grid is not defined in the XML."
                Else
                    msgReturn = "Basin length cannot be computed. Input GlobalRawDEM grid is not defined in the XML."
                End If
                Exit Try
            End If

            ' The layer is cast to a raster layer; pGeoDS then supplies the spatial reference, the
            ' cell size and the DEM that gets clipped.
            pGeoDS = CType(paLayer.pLayer, IRasterLayer).Raster

            If bglobal Then
                ' In global mode the polygon is replaced by the drainage shape projected to the
                ' DEM's spatial reference; because pPolygon is ByRef, a caller that passed its own
                ' polygon sees the replacement.
                pPolygon = PLocalFeature.ShapeCopy
                pPolygon = GeometryHelper.projectGeo(CType(pPolygon, IGeometry2), pGeoDS.SpatialReference, GeoTransformationArea, "")
            End If

            iCount = 1
            'getting CP for current drain area
            Dim paLayerCP As ApLayer, pFClassCP As IFeatureClass

            paLayerCP = apLayers.GetApLayerByTagName("LongestFlowPath3D")
            If paLayerCP Is Nothing Then
                msgReturn = "Basin Length cannot be computed. Input LongestFlowPath3D is not defined in the XML."
                Exit Try
            End If
            pFClassCP = CType(paLayerCP.pLayer, IFeatureLayer).FeatureClass
            ' Field indexes are refreshed against the actual feature class before any
            ' GetApFieldByTagName(...).index lookup is read below.
            paLayerCP.Fields.UpdateFieldsIndex(CType(pFClassCP, ITable))

            iCount = 2

            Dim paLayerSPPT As ApLayer, pFClassSPPT As IFeatureClass

            paLayerSPPT = apLayers.GetApLayerByTagName("BasinLengthPoint")
            If paLayerSPPT Is Nothing Then
                msgReturn = "Basin Length cannot be computed. Input BasinLengthPoint is not defined in the XML."
                Exit Try
            End If
            pFClassSPPT = CType(paLayerSPPT.pLayer, IFeatureLayer).FeatureClass
            paLayerSPPT.Fields.UpdateFieldsIndex(CType(pFClassSPPT, ITable))

            iCount = 3

            Dim SrcType, DrainIdType As Integer, DrainidField As String

            ' DrainIdType and SrcType hold field indexes on the point class, not types;
            ' DrainidField holds the field name used to build where clauses.
            DrainIdType = paLayerSPPT.Fields.GetApFieldByTagName("DRAINID").index
            DrainidField = paLayerSPPT.Fields.GetApFieldByTagName("DRAINID").Name
            SrcType = paLayerSPPT.Fields.GetApFieldByTagName("SRCTYPE").index
            Dim idxDrainId As Integer
            idxDrainId = paLayerCP.Fields.GetApFieldByTagName("DRAINID").index

            iCount = 4

            index = PLocalFeature.Class.FindField("HYDROID")
            drainageID = PLocalFeature.Value(index)
            pRasterProp = CType(pGeoDS, IRasterProps)
            ' Uses the larger cell dimension; for example, cells of 10 by 12 give 12.
            pCellSize = IIf(pRasterProp.MeanCellSize.X > pRasterProp.MeanCellSize.Y, pRasterProp.MeanCellSize.X, pRasterProp.MeanCellSize.Y)
            iCount = 5

            ' Without a HYDROID value there is no key to match flow paths or points, so the method
            ' stops here.
            If IsDBNull(drainageID) Then
                msgReturn = "DrainID is not assigned to the longest flowpath feature!"
                Exit Try
            End If

            qfilt = New QueryFilter
            'delete existing spectation point
            qfilt.WhereClause = DrainidField & " = " & drainageID & ""
            UpdateCursor = pFClassSPPT.Search(qfilt, False)
            pCPFeatureu = UpdateCursor.NextFeature
            While Not pCPFeatureu Is Nothing
                pCPFeatureu.Delete()
                pCPFeatureu = UpdateCursor.NextFeature
            End While
            If Not UpdateCursor Is Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(UpdateCursor) : UpdateCursor = Nothing
            If Not qfilt Is Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(qfilt) : qfilt = Nothing

            qfilt = New QueryFilter
            'Getting point, one at the beginning and one at the end of the Pline
            qfilt.WhereClause = DrainidField & " = " & drainageID & ""
            ' Only the first flow path matching the drainage is used; any further matches are
            ' ignored.
            IpFeatureCursor = pFClassCP.Search(qfilt, False)
            CPpath = IpFeatureCursor.NextFeature


            If CPpath Is Nothing Then
                msgReturn = "There is no feature in " & pFClassCP.AliasName & " having " & qfilt.WhereClause
                Exit Try
            End If

                If Not qfilt Is Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(qfilt) : qfilt = Nothing
                If Not IpFeatureCursor Is Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(IpFeatureCursor) : IpFeatureCursor = Nothing

                pCurve1 = CPpath.ShapeCopy

                'make sure projection is fine for current pCurve1
                If Not pCurve1.SpatialReference Is Nothing AndAlso _
                    Not pPolygon.SpatialReference Is Nothing Then
                    ' Spatial references are compared by name. If the names differ, the curve is
                    ' projected to the polygon's reference so that its endpoints line up with the
                    ' clipped DEM.
                    If pCurve1.SpatialReference.Name <> pPolygon.SpatialReference.Name Then
                        ' reproject shape on the fly
                        pCurve1 = GeometryHelper.projectGeo(CType(pCurve1, IGeometry2), pPolygon.SpatialReference, GeoTransformationArea, "")
                    End If
                End If

                Dim pIGDS As IGeoDataset = CType(pFClassSPPT, IGeoDataset)
                ' The start point feature is created now; its shape and values are filled in below
                ' and it is stored afterwards.
                MFeature = pFClassSPPT.CreateFeature
                iCount = 6

                Dim pFrom As IPoint
                'old method using getcurvepoint is replaced to minimize error using roundvalue. Error may produced bend pline on cost path line
                'make subcurve for 25 % of cell size from beginning of the line(from point)
                pCurve1.GetSubcurve(0.25 * pCellSize, pCurve1.Length - 0.25 * pCellSize, False, pCurveToPrj)

                'left bank first
                iCount = 60
                pFrom = pCurveToPrj.FromPoint
                iCount = 61
                Dim rasEnv As IRasterAnalysisEnvironment
                ' The environment is derived from the DEM; its mask is assigned once the clip
                ' exists.
                rasEnv = ApConfigWSHP.SetNewDefaultEnvironment(pGeoDS)


                iCount = 62
                If msgReturn <> "" Then
                    Exit Try
                End If
                iCount = 63
                iCount = 64
                Dim strTempLoc As String

                strTempLoc = CType(dSupportingData.GetValueString("TempLocation", ""), String)
                If strTempLoc <> "" Then
                    ' A trailing backslash is appended when missing. If TempLocation is empty,
                    ' outputWorkspace stays Nothing and the clip gets no explicit output
                    ' workspace.
                    strTempLoc = IIf(Right(strTempLoc, 1) = "\", strTempLoc, strTempLoc & "\")
                    outputWorkspace = pUtils.OpenRasterWorkspace(strTempLoc)
                End If

                ' Clips the DEM to the basin polygon and keeps the result in the shared field,
                ' where BasinLengthWk later reuses it.
                geoDEMCut = ApConfigWSHP.extractByPolygon(pGeoDS, pPolygon, 6, 0R, outputWorkspace)

                iCount = 65
                ' Making the masked environment the default limits later analysis to cells of the
                ' clipped basin.
                rasEnv.Mask = geoDEMCut
                iCount = 66
                rasEnv.SetAsNewDefaultEnvironment()
                iCount = 67
                pRasterLayer = New RasterLayer
                iCount = 68
                ' This layer wraps the clip and is used only to probe cell values with Identify.
                pRasterLayer.CreateFromRaster(geoDEMCut)
                iCount = 69
                ' The trimmed start is moved to the centre of its cell in the clip, so Identify
                ' reads that single cell's MapTip text.
                pFrom = pApProgmgr.pUtils.SnapToCellCenter(pFrom, geoDEMCut)
                iCount = 70
                pArra = CType(pRasterLayer, IIdentify).Identify(pFrom)
                If Not pArra Is Nothing Then
                    pMapTipText = CType(pArra.Element(0), ESRI.ArcGIS.Carto.IRasterIdentifyObj).MapTip
                    ' "NODATA" text leads to SnapToClosestCellWithinPoly1; a numeric value leads
                    ' to CheckClosestCells, followed by SnapToClosestOtherCellWithinPoly1 when
                    ' that check returns False. Any other text leaves pFrom as snapped. Each
                    ' helper receives pFrom together with the untrimmed curve end.
                    If Not IsNumeric(pMapTipText) Then
                        If UCase(pMapTipText) = "NODATA" Then
                            ApConfigWSHP.SnapToClosestCellWithinPoly1(pFrom, pCurve1.FromPoint, pRasterLayer, pCellSize)
                        End If
                    Else
                        If Not ApConfigWSHP.CheckClosestCells(pFrom, pCurve1.FromPoint, pRasterLayer, pCellSize) Then
                            ApConfigWSHP.SnapToClosestOtherCellWithinPoly1(pFrom, pCurve1.FromPoint, pRasterLayer, pCellSize)
                        End If
                    End If
                End If

                pFrom.SpatialReference = pCurve1.SpatialReference 'need to add projection here, wihtout the location of left and right bank extension line may vary 1m above or below

                'make sure projection is fine from pfrom to ppoint before createfature
                pPoint = pFrom
                ' The point is projected to the point class's own spatial reference when the names
                ' differ, so the stored shape matches the class.
                If Not pCurve1.SpatialReference Is Nothing AndAlso _
                    Not pIGDS.SpatialReference Is Nothing AndAlso _
                    (pCurve1.SpatialReference.Name <> pIGDS.SpatialReference.Name) Then
                    ' reproject shape on the fly
                    pPoint = GeometryHelper.projectGeo(CType(pFrom, IGeometry2), pIGDS.SpatialReference, GeoTransformationArea, "")
                End If

                MFeature.Shape = pPoint
                iCount = 75
                MFeature.Value(DrainIdType) = drainageID
                iCount = 80
                ' SRCTYPE 1 marks the start of the flow path; BasinLengthWk queries SRCTYPE = 1
                ' for the point the path is traced from.
                MFeature.Value(SrcType) = 1
                iCount = 85

                MFeature.Store()
                iCount = 90

                ' A second feature is created for the end point.
                MFeature = pFClassSPPT.CreateFeature

                'then right bank
                pFrom = pCurveToPrj.ToPoint
                ' The end point goes through the same snapping and probing as the start, using the
                ' trimmed curve's ToPoint and comparing against the untrimmed ToPoint.
                pFrom = pApProgmgr.pUtils.SnapToCellCenter(pFrom, geoDEMCut)
                pArra = CType(pRasterLayer, IIdentify).Identify(pFrom)

                If Not pArra Is Nothing Then
                    pMapTipText = CType(pArra.Element(0), ESRI.ArcGIS.Carto.IRasterIdentifyObj).MapTip
                    If Not IsNumeric(pMapTipText) Then
                        If UCase(pMapTipText) = "NODATA" Then
                            ApConfigWSHP.SnapToClosestCellWithinPoly1(pFrom, pCurve1.ToPoint, pRasterLayer, pCellSize)
                        End If
                    Else
                        If Not ApConfigWSHP.CheckClosestCells(pFrom, pCurve1.ToPoint, pRasterLayer, pCellSize) Then
                            ApConfigWSHP.SnapToClosestOtherCellWithinPoly1(pFrom, pCurve1.ToPoint, pRasterLayer, pCellSize)
                        End If
                    End If
                End If

                pFrom.SpatialReference = pCurve1.SpatialReference 'need to add projection here, wihtout the location of left and right bank extension line may vary 1m above or below

                'make sure projection is fine from pfrom to ppoint before createfeature
                pPoint = pFrom
                If Not pCurve1.SpatialReference Is Nothing AndAlso _
                    Not pIGDS.SpatialReference Is Nothing AndAlso _
                    (pCurve1.SpatialReference.Name <> pIGDS.SpatialReference.Name) Then
                    ' reproject shape on the fly
                    pPoint = GeometryHelper.projectGeo(CType(pFrom, IGeometry2), pIGDS.SpatialReference, GeoTransformationArea, "")
                End If

                MFeature.Shape = pPoint
                MFeature.Value(DrainIdType) = drainageID
                ' SRCTYPE 0 marks the end point, which BasinLengthWk uses as the cost-distance
                ' source.
                MFeature.Value(SrcType) = 0

                MFeature.Store()
            BasinLengthPointsWk = 0
        Catch ex As Exception
            BasinLengthPointsWk = 1
            ' The exception text is combined with the stage number so that the failing step can be
            ' located.
            msgReturn = ex.Message & " lineposition " & iCount

        Finally
            ' Releases any cursor or filter still held after an early exit or an exception;
            ' objects released earlier were set to Nothing, so none is released twice.
            If Not IpFeatureCursor Is Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(IpFeatureCursor) : IpFeatureCursor = Nothing
            If Not UpdateCursor Is Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(UpdateCursor) : UpdateCursor = Nothing
            If Not qfilt Is Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(qfilt) : qfilt = Nothing

        End Try
    End Function

    ''' <summary>
    ''' Builds the basin-length line and sets pApField.Value from it. Errors are reported only
    ''' through msgReturn, since the function never assigns its return value. It also appends
    ''' unit-conversion messages to "MSG".
    ''' </summary>
    Public Function BasinLengthWk(ByRef pApField As ApField, ByRef dSupportingData As dCollection, ByRef bglobal As Boolean, ByRef msgReturn As String, Optional ByRef pPolygon As IPolygon = Nothing) As Integer
        Dim CPpath As IFeature
        Dim IpFeatureCursor, UpdateCursor As IFeatureCursor
        Dim SPFeaturePrj, SPFeature2 As IFeature
        Dim qfilt As IQueryFilter

        Dim pCurve2 As ICurve

        Dim pRasterProp As IRasterProps
        Dim pCellSize As Double
        Dim tempWS As IWorkspace
        Dim TempLoc As String
        Dim rasEnv As IRasterAnalysisEnvironment
        Dim strErrMsg As String
        Dim pExtractParams As New ExtractParams

        Dim attTableLong As Double
        Dim t As Double
        Dim bCreateOptional As Boolean

        Dim Otherunits As String
        Dim paLayer1 As ApLayer, pGeoDS As IGeoDataset

        Try
            'Make sure the progress manager is set
            pApProgmgr = dSupportingData.GetValue("PROGMGR")

            Dim pUtils As ApUtilsGen

            pUtils = pApProgmgr.pUtils
            Dim pLayers As ApLayers
            pLayers = pApField.ApLayers

            Dim PLocalFeature As IFeature
            Dim Pline As ICurve

            PLocalFeature = dSupportingData.GetValue("MFEATURE")

            Dim GeoTransformationArea As String = CType(dSupportingData.GetValueString("GeoTransformationArea", ""), String)

            If Not bglobal Then
                paLayer1 = pLayers.GetApLayerByTagName("BasinLengthGrid")
            Else
                paLayer1 = pLayers.GetApLayerByTagName("GlobalRawDEM")
            End If

            ' If TempLocation is empty, tempWS stays Nothing and raster outputs go to each
            ' operator's default workspace.
            TempLoc = CType(dSupportingData.GetValueString("TempLocation", ""), String)

            If TempLoc <> "" Then
                TempLoc = IIf(Right(TempLoc, 1) = "\", TempLoc, TempLoc & "\")
                tempWS = pUtils.OpenRasterWorkspace(TempLoc)
            End If

            ' The DEM layer is chosen by mode, as in the points step; a missing layer ends the run
            ' with a message.
            If paLayer1 Is Nothing Then
                If Not bglobal Then
                    msgReturn = "Basin length cannot be computed. Input BasinLengthGrid grid is not defined in the XML."
                Else
                    msgReturn = "Basin length cannot be computed. Input GlobalRawDEM grid is not defined in the XML."
                End If
                Exit Try
            End If

            pGeoDS = CType(paLayer1.pLayer, IRasterLayer).Raster

            '   Set the paLayerSPPt variables
            Dim paLayerSPPT As ApLayer, pFClassSPPT As IFeatureClass

            paLayerSPPT = pLayers.GetApLayerByTagName("BasinLengthPoint")
            If paLayerSPPT Is Nothing Then
                msgReturn = "Basin Length cannot be computed. Input BasinLengthPoint is not defined in the XML."
                Exit Try
            End If
            pFClassSPPT = CType(paLayerSPPT.pLayer, IFeatureLayer).FeatureClass
            paLayerSPPT.Fields.UpdateFieldsIndex(CType(pFClassSPPT, ITable))

            Dim paLayerBasinLength As ApLayer, pFClassBasinLength As IFeatureClass

            paLayerBasinLength = pLayers.GetApLayerByTagName("BasinLength")
            If paLayerBasinLength Is Nothing Then
                msgReturn = "Basin Length cannot be computed. Input BasinLength is not defined in the XML."
                Exit Try
            End If
            pFClassBasinLength = CType(paLayerBasinLength.pLayer, IFeatureLayer).FeatureClass
            paLayerBasinLength.Fields.UpdateFieldsIndex(CType(pFClassBasinLength, ITable))

            Dim idxDrainId, idxSrcType As Integer
            idxDrainId = paLayerSPPT.Fields.GetApFieldByTagName("DRAINID").index
            idxSrcType = paLayerSPPT.Fields.GetApFieldByTagName("SRCTYPE").index

            'define fields to hold data
            Dim DrainIdField, SrcTypeField As String
            Dim idxDrainIdCP As Integer, idxLength As Integer

            DrainIdField = paLayerSPPT.Fields.GetApFieldByTagName("DRAINID").Name
            SrcTypeField = paLayerSPPT.Fields.GetApFieldByTagName("SRCTYPE").Name
            idxDrainIdCP = paLayerBasinLength.Fields.GetApFieldByTagName("DRAINID").index
            idxLength = paLayerBasinLength.Fields.GetApFieldByTagName("LENGTHMI").index

            ' In global mode the polygon is rebuilt from the drainage shape, exactly as in
            ' BasinLengthPointsWk.
            If bglobal Then
                pPolygon = PLocalFeature.ShapeCopy
                pPolygon = GeometryHelper.projectGeo(CType(pPolygon, IGeometry2), pGeoDS.SpatialReference, GeoTransformationArea, "")
            End If

            rasEnv = ApConfigWSHP.SetNewDefaultEnvironment(pGeoDS)

            'get cell dimensions
            pRasterProp = CType(pGeoDS, IRasterProps)
            pCellSize = IIf(pRasterProp.MeanCellSize.X > pRasterProp.MeanCellSize.Y, pRasterProp.MeanCellSize.X, pRasterProp.MeanCellSize.Y)

            Dim dMetersPerUnit As Double
            ' Gets the metres per map unit of the DEM; a result of -1 means failure and ends the
            ' run.
            dMetersPerUnit = GDBHelper.ReturnMetersPerLinearUnit(pGeoDS, msgReturn)
            If dMetersPerUnit = -1 Then Exit Try
            ' t starts as the "MI" factor per metre and is then multiplied by metres per map unit,
            ' so multiplying a map-unit length by t gives miles.
            pExtractParams.GetUnitConv("MI", t, strErrMsg)
            t = t * dMetersPerUnit

            Dim qfilt2 As IQueryFilter
            Dim flatHydroIDavailable As Integer
            Dim hydroIdAvailable As Object

            flatHydroIDavailable = PLocalFeature.Class.FindField("HYDROID")
            hydroIdAvailable = PLocalFeature.Value(flatHydroIDavailable)

            If IsDBNull(hydroIdAvailable) Then
                msgReturn = "HydroID is not assigned to the drainage feature!"
                Exit Try
            End If

            'get the start and end points of the current drainage
            qfilt2 = New QueryFilter
            ' Reads the first start point (SRCTYPE 1) for this drainage, then the first end point
            ' (SRCTYPE 0) below.
            qfilt2.WhereClause = DrainIdField & " = " & hydroIdAvailable & " AND " & SrcTypeField & " = 1"
            IpFeatureCursor = pFClassSPPT.Search(qfilt2, False)
            SPFeaturePrj = IpFeatureCursor.NextFeature
            If Not IpFeatureCursor Is Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(IpFeatureCursor) : IpFeatureCursor = Nothing
            If Not qfilt2 Is Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(qfilt2) : qfilt2 = Nothing

            qfilt2 = New QueryFilter
            qfilt2.WhereClause = DrainIdField & " = " & hydroIdAvailable & " AND " & SrcTypeField & " = 0"
            IpFeatureCursor = pFClassSPPT.Search(qfilt2, False)
            SPFeature2 = IpFeatureCursor.NextFeature
            If Not IpFeatureCursor Is Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(IpFeatureCursor) : IpFeatureCursor = Nothing
            If Not qfilt2 Is Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(qfilt2) : qfilt2 = Nothing


            Dim DistpUpPtFromCLBL As IGeoDataset
            Dim weight As Double
            Dim pRasterDistanceOp As ESRI.ArcGIS.SpatialAnalyst.IDistanceOp
            Dim pbitwiseOpLogicalOp As ESRI.ArcGIS.SpatialAnalyst.IBitwiseOp


            ' Both points are required. Otherwise nothing is deleted or written and pApField.Value
            ' is left unchanged. And evaluates both operands.
            If Not SPFeaturePrj Is Nothing And Not SPFeature2 Is Nothing Then
                'must set raster environment
                rasEnv.SetExtent(ESRI.ArcGIS.GeoAnalyst.esriRasterEnvSettingEnum.esriRasterEnvValue, pPolygon.Envelope, pGeoDS)
                rasEnv.SetAsNewDefaultEnvironment()

                'Delete existing basin length line in case
                qfilt = New QueryFilter
                ' Basin-length lines already stored for this drainage are deleted before a new one
                ' is written.
                qfilt.WhereClause = DrainIdField & " = " & hydroIdAvailable & ""
                IpFeatureCursor = pFClassBasinLength.Search(qfilt, False)
                CPpath = IpFeatureCursor.NextFeature
                While Not CPpath Is Nothing
                    CPpath.Delete()
                    CPpath = IpFeatureCursor.NextFeature
                End While
                If Not IpFeatureCursor Is Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(IpFeatureCursor) : IpFeatureCursor = Nothing
                If Not qfilt Is Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(qfilt) : qfilt = Nothing


                ' This branch handles a basin of a single cell: with a cell size of 30, both
                ' rounded values are 900. Only a line record carrying DRAINID and no shape is
                ' stored, and pApField.Value is not set.
                If Math.Round(CType(pPolygon, IArea).Area, 0) = Math.Round(pCellSize ^ 2, 0) Then
                    CPpath = pFClassBasinLength.CreateFeature
                    CPpath.Value(idxDrainIdCP) = hydroIdAvailable
                    CPpath.Store()
                Else
                    ' The mask is the DEM clip produced by the points step.
                    rasEnv.Mask = geoDEMCut
                    rasEnv.SetAsNewDefaultEnvironment()


                    Dim pmathOpPoly2Raster7 As ESRI.ArcGIS.SpatialAnalyst.IMathOp
                    pmathOpPoly2Raster7 = New ESRI.ArcGIS.SpatialAnalyst.RasterMathOps
                    Dim pRasterMakerOpPD7 As ESRI.ArcGIS.GeoAnalyst.IRasterMakerOp
                    pRasterMakerOpPD7 = New ESRI.ArcGIS.GeoAnalyst.RasterMakerOp
                    Dim pRasterMakerOpLogical7 As ESRI.ArcGIS.SpatialAnalyst.ILogicalOp
                    pRasterMakerOpLogical7 = New ESRI.ArcGIS.SpatialAnalyst.RasterMathOps
                    Dim pConditionalOpRBWB7 As ESRI.ArcGIS.SpatialAnalyst.IConditionalOp
                    pConditionalOpRBWB7 = New ESRI.ArcGIS.SpatialAnalyst.RasterConditionalOp
                    pRasterMakerOpPD7 = New ESRI.ArcGIS.GeoAnalyst.RasterMakerOp
                    If Not tempWS Is Nothing Then
                        ' rasEnv is pointed at each operator in turn so that its OutWorkspace can
                        ' be set to tempWS. After this branch rasEnv refers to the last operator
                        ' assigned, and the mask reset at the end applies to that object.
                        rasEnv = pRasterMakerOpPD7
                        rasEnv.OutWorkspace = tempWS
                    End If
                    Dim pRasterLayerimgsrvr7 As IGeoDataset
                    Dim pivconstPD7 As Double
                    pivconstPD7 = 1
                    pRasterLayerimgsrvr7 = pRasterMakerOpPD7.MakeConstant(pivconstPD7, True)
                    Dim pRasterLayerDEMFill7 As IGeoDataset
                    If Not tempWS Is Nothing Then
                        rasEnv = pConditionalOpRBWB7
                        rasEnv.OutWorkspace = tempWS
                    End If
                    ' Con with no false raster gives 1 where the clip evaluates true (non-zero)
                    ' and NoData elsewhere, producing a basin mask of ones.
                    pRasterLayerDEMFill7 = pConditionalOpRBWB7.Con(geoDEMCut, pRasterLayerimgsrvr7)


                    Dim zoneValuesCP(0) As Short
                    Dim ZoneG7 As IGeoDataset
                    Dim arrayZoneCP As Object

                    zoneValuesCP(0) = 1
                    arrayZoneCP = zoneValuesCP
                    Dim pGener As ESRI.ArcGIS.SpatialAnalyst.IGeneralizeOp
                    pGener = New ESRI.ArcGIS.SpatialAnalyst.RasterGeneralizeOp

                    If Not tempWS Is Nothing Then
                        rasEnv = pGener
                        rasEnv.OutWorkspace = tempWS
                    End If

                    ' Shrinking zone 1 by one cell keeps only the interior of the basin mask.
                    ZoneG7 = pGener.Shrink(pRasterLayerDEMFill7, 1, arrayZoneCP)

                    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    '' Code added November 22, 2014 to handle cases where BL line overlay edges
                    pbitwiseOpLogicalOp = New ESRI.ArcGIS.SpatialAnalyst.RasterMathOps
                    If Not tempWS Is Nothing Then
                        rasEnv = CType(pbitwiseOpLogicalOp, IRasterAnalysisEnvironment)
                        rasEnv.OutWorkspace = tempWS
                        rasEnv = CType(pRasterMakerOpLogical7, IRasterAnalysisEnvironment)
                        rasEnv.OutWorkspace = tempWS

                    End If

                    ' IsNull(shrunk) And mask is true only in the one-cell ring that the shrink
                    ' removed. Con keeps 1 there and NoData elsewhere, so the basin edge ring
                    ' becomes the source for the distance.
                    pRasterLayerDEMFill7 = pConditionalOpRBWB7.Con(pbitwiseOpLogicalOp.And(pRasterMakerOpLogical7.IsNull(ZoneG7), pRasterLayerDEMFill7), pRasterLayerDEMFill7)

                    'Generate Euclidean Distance
                    'adding a check before doing Euclidean Distance
                    pRasterDistanceOp = New ESRI.ArcGIS.SpatialAnalyst.RasterDistanceOp
                    If Not tempWS Is Nothing Then
                        rasEnv = pRasterDistanceOp
                        rasEnv.OutWorkspace = tempWS
                    End If
                    Dim ptNameField As IGeoDataset
                    ' Euclidean distance from the edge ring to every cell of the basin.
                    ptNameField = pRasterDistanceOp.EucDistance(pRasterLayerDEMFill7)

                    'constant raster of half the cell size
                    Dim pHalfCellRaster As IGeoDataset
                    pivconstPD7 = pCellSize / 2
                    pHalfCellRaster = pRasterMakerOpPD7.MakeConstant(pivconstPD7, True)
                    If Not tempWS Is Nothing Then
                        rasEnv = pmathOpPoly2Raster7
                        rasEnv.OutWorkspace = tempWS
                    End If
                    pRasterLayerDEMFill7 = pmathOpPoly2Raster7.Plus(ptNameField, pHalfCellRaster)
                    ' Cost equals (c/2)/(d + c/2). It is 1 on the edge and falls inward: with a
                    ' cell size of 10 and a distance of 20, the cost is 5/25 = 0.2. Cheaper
                    ' interior cells draw the least-cost path away from the basin boundary.
                    pRasterLayerDEMFill7 = pmathOpPoly2Raster7.Divide(pHalfCellRaster, pRasterLayerDEMFill7)

                    Dim pPtSPPTProjected As IPoint
                    ' The end point (SRCTYPE 0) is projected to the polygon's reference whenever
                    ' both references exist, without a name comparison.
                    pPtSPPTProjected = CType(SPFeature2.ShapeCopy, IPoint)

                    Dim pPtSPPTProj As ESRI.ArcGIS.Geometry.IPoint
                    pPtSPPTProj = pPtSPPTProjected

                    If Not pPtSPPTProjected.SpatialReference Is Nothing AndAlso _
                        Not pPolygon.SpatialReference Is Nothing Then
                        ' reproject shape on the fly
                        pPtSPPTProj = GeometryHelper.projectGeo(CType(pPtSPPTProjected, IGeometry2), pPolygon.SpatialReference, GeoTransformationArea, "")
                    End If

                    Dim errPrefix As String

                    Dim pBasinLengthLongoutFC As IFeatureClass

                    '''''''''''''''''''
                    'Createing fc for the outlet point
                    Dim outWorkspace1 As IWorkspace

                    ' A temporary file geodatabase "AHTemp.gdb" is opened or created under
                    ' TempLoc; if that fails, the path of rasEnv's output workspace is used
                    ' instead.
                    outWorkspace1 = pUtils.Try2OpenOrCreateFileGDB(TempLoc, "AHTemp.gdb", "0", bCreateOptional, Nothing, True)
                    If outWorkspace1 Is Nothing Then
                        outWorkspace1 = pUtils.Try2OpenOrCreateFileGDB(rasEnv.OutWorkspace.PathName, "AHTemp.gdb", "0", bCreateOptional, Nothing, True)
                    End If

                    ' A point class named OutletPointPrj is created in the polygon's reference,
                    ' given a DRAINID field and one feature holding the end point. It serves as
                    ' the cost-distance source through the descriptor below.
                    pBasinLengthLongoutFC = _
                        GDBHelper.CreateFeatureClassGP(outWorkspace1.PathName, "OutletPointPrj", ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, errPrefix, "", "DISABLED", "DISABLED", pPolygon.SpatialReference, False)

                    GDBHelper.AddFieldToObjectClass(outWorkspace1.PathName & "\OutletPointPrj", "DRAINID", "LONG", errPrefix, False)

                    Dim pLongPathFeature As IFeature
                    pLongPathFeature = pBasinLengthLongoutFC.CreateFeature()
                    pLongPathFeature.Shape = pPtSPPTProj
                    'Add DRAINID field
                    pLongPathFeature.Value(pLongPathFeature.Fields.FindField("DRAINID")) = hydroIdAvailable
                    pLongPathFeature.Store()

                    Dim cPDFC1 As ESRI.ArcGIS.GeoAnalyst.IFeatureClassDescriptor
                    cPDFC1 = New ESRI.ArcGIS.GeoAnalyst.FeatureClassDescriptor
                    cPDFC1.Create(pBasinLengthLongoutFC, Nothing, DrainIdField)

                    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    Dim sCostGridPower As String

                    Dim pParams As dCollection

                    pParams = pApField.GetAdditionalParams("", ";", "=", False)

                    If Not pParams Is Nothing Then
                        sCostGridPower = CType(pParams.GetValueString("COSTGRIDPOWER", ""), String)
                    End If


                    ' COSTGRIDPOWER comes from the field's additional parameters, parsed with ';'
                    ' and '=' separators; a missing or non-numeric value gives 1.
                    If IsNumeric(sCostGridPower) = True Then
                        weight = CDbl(sCostGridPower)
                    Else
                        weight = 1
                    End If

                    ' raise the inverse distance raster to the cost grid power
                    DistpUpPtFromCLBL = pmathOpPoly2Raster7.Power(pRasterLayerDEMFill7, weight)

                    Dim pRsBandColl7 As ESRI.ArcGIS.DataSourcesRaster.IRasterBandCollection
                    Dim pCostDist7 As IRasterDataset
                    Dim pBacklDir7 As IRasterDataset

                    ' perform costdistance using esri method
                    pRsBandColl7 = CType(pRasterDistanceOp.CostDistanceFull(cPDFC1, DistpUpPtFromCLBL, True, True, False), ESRI.ArcGIS.DataSourcesRaster.IRasterBandCollection)
                    pCostDist7 = pRsBandColl7.Item(0).RasterDataset
                    pBacklDir7 = pRsBandColl7.Item(1).RasterDataset

                    Dim ptsProjectedCP As IPointCollection
                    ptsProjectedCP = New ESRI.ArcGIS.Geometry.Multipoint
                    Dim pPtSPPTProjected7 As IPoint

                    pPtSPPTProjected7 = CType(SPFeaturePrj.ShapeCopy, IPoint)

                    Dim pPtSPPTProj7 As IPoint
                    pPtSPPTProj7 = pPtSPPTProjected7

                    If Not pPtSPPTProjected7.SpatialReference Is Nothing AndAlso _
                        Not pPolygon.SpatialReference Is Nothing Then
                        ' reproject shape on the fly
                        pPtSPPTProj7 = GeometryHelper.projectGeo(CType(pPtSPPTProjected7, IGeometry2), pPolygon.SpatialReference, GeoTransformationArea, "")
                    End If

                    ' The start point (SRCTYPE 1), projected to the polygon's reference, is the
                    ' single destination from which the path is traced back to the source.
                    ptsProjectedCP.AddPoint(pPtSPPTProj7)

                    Dim pCPpathPolylOutput As IGeometryCollection

                    pCPpathPolylOutput = pRasterDistanceOp.CostPathAsPolyline(ptsProjectedCP, pCostDist7.CreateDefaultRaster(), pBacklDir7.CreateDefaultRaster())

                    Dim BasinLengthLongFc As IGeoDataset
                    BasinLengthLongFc = CType(pFClassBasinLength, IGeoDataset)

                    ' The line record is created before the path is checked, so when no geometry
                    ' is returned it is stored with DRAINID only and pApField.Value is not set.
                    CPpath = pFClassBasinLength.CreateFeature
                    CPpath.Value(idxDrainIdCP) = hydroIdAvailable
                    If pCPpathPolylOutput.GeometryCount > 0 Then
                        Pline = CType(pCPpathPolylOutput.Geometry(0), ICurve)
                        ' The length is taken in the polygon's map units before projection to the
                        ' class's reference, so the LENGTHMI factor t, based on the DEM's units,
                        ' applies to it.
                        attTableLong = Pline.Length
                        Pline.SpatialReference = pPolygon.SpatialReference
                        'make sure projection is fine
                        pCurve2 = Pline
                        If Not Pline.SpatialReference Is Nothing AndAlso _
                            Not BasinLengthLongFc.SpatialReference Is Nothing Then
                            ' reproject shape on the fly
                            pCurve2 = GeometryHelper.projectGeo(CType(Pline, IGeometry2), BasinLengthLongFc.SpatialReference, GeoTransformationArea, "")
                        End If

                        CPpath.Shape = pCurve2
                        ' LENGTHMI is the path length times the "MI" factor t (metres per map
                        ' unit times miles per metre). For example, a 2000-unit path with
                        ' t = 0.0005 stores 1.0.
                        CPpath.Value(idxLength) = attTableLong * t

                        Dim unitCG As Double
                        ' Without a UNITS parameter, unitCG stays 1 and the field value is the
                        ' length in map units. With UNITS, it is that unit's GetUnitConv factor
                        ' times metres per unit; "MI" gives the same number as LENGTHMI.
                        unitCG = 1

                        ' at this point check to see if Other units needs to be updated
                        If Not pParams Is Nothing Then
                            Otherunits = CType(pParams.GetValueString("UNITS", ""), String)
                        End If

                        If Otherunits <> "" Then
                            ' update unitCG to handle a different unit for the length
                            pExtractParams.GetUnitConv(Otherunits, unitCG, strErrMsg)
                            unitCG = unitCG * dMetersPerUnit
                        End If

                        pApField.Value = attTableLong * unitCG
                    End If

                    CPpath.Store()

                End If

            End If

            ' Clears the mask so later raster work is not limited to this basin; Finally repeats
            ' this on every exit.
            rasEnv.Mask = Nothing
            rasEnv.SetAsNewDefaultEnvironment()
        Catch ex As Exception
            msgReturn = ex.Message
            ' The full exception text, including the stack, replaces the message set on the line
            ' above.
            msgReturn = ex.ToString
        Finally
            If Not rasEnv Is Nothing Then
                rasEnv.Mask = Nothing
                rasEnv.SetAsNewDefaultEnvironment()
                System.Runtime.InteropServices.Marshal.ReleaseComObject(rasEnv)
                rasEnv = Nothing
            End If
            If Not IpFeatureCursor Is Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(IpFeatureCursor) : IpFeatureCursor = Nothing
            If Not UpdateCursor Is Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(UpdateCursor) : UpdateCursor = Nothing
            If Not qfilt Is Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(qfilt) : qfilt = Nothing
            ' Messages from GetUnitConv are appended to "MSG" even when the run itself succeeded.
            If strErrMsg <> "" Then
                Dim m_sMessage As String
                If Not dSupportingData Is Nothing Then
                    m_sMessage = CType(dSupportingData.GetValueString("MSG", ""), String)
                End If
                m_sMessage = m_sMessage & vbCrLf & strErrMsg
                dSupportingData.SetValue(m_sMessage, "MSG")
            End If

        End Try
    End Function

End Class
