' Computes catchment parameters for one polygon from a DEM, optional slope rasters and any extra
' rasters, and writes each result as the Value of a required ApField in cApFields. The DEM is
' clipped to the polygon. A mask of 1s is built over the clipped cells, and that mask is the
' single zone for every zonal-statistics call, so each statistics table holds one row for the
' whole polygon. Elevation fields come from the clipped DEM's statistics, slope fields from a
' slope raster and derived 0/1 rasters, area from the polygon geometry, and extra fields from
' SUM/COUNT of each raster in dOtherRasters. Slope and threshold rasters are ByRef, so any built
' here return to the caller. Each temporary statistics table is deleted after its row is read, and
' the analysis environment is reset at the end.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.PRIREFEN.ApFramework
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Partial Public Class ExtractParams
    ''' <summary>
    ''' Extract a number of parameters and return them as a string
    ''' </summary>
    ''' <param name="pProgmgr">HydroModeler Program Manager, ApProgworkMgr</param>
    ''' <param name="pPoly">Polygon feature representing the area of the catchment.  The area is used to extract the data from the input parameter raster layers.</param>
    ''' <param name="pDemRaster">Raster, the Digital Elevation Raster.</param>
    ''' <param name="cApFields">Collection of ApField type to be calculated here.</param>
    ''' <param name="pSlpRaster">Raster, Slope raster layer.</param>
    ''' <param name="nSlpPercent">Slope number, default to 30 Percent if the Slope Type is percent_rise</param>
    ''' <param name="SlopeType">esriGeoAnalysisSlopeEnum, slope as a precent rise (esriGeoAnalysisSlopePercentrise) or degree slope (esriGeoAnalysisSlopeDegrees)</param>
    ''' <param name="Unit2Miles">Double.  if the DEM is not in mile, set a ratio for convertion. </param>
    ''' <param name="zFactor">Double. The elevation is scaled to z.</param>
    ''' <param name="pSlpGE30">Raster.  A slope raster >=30 percent</param>
    ''' <param name="pSlopeGE30N">Raster.  A slope raster >=30 percent with aspect>=300 or aspect≤60 degree</param>
    ''' <param name="strMsg">String:  A message used for debugging.</param>
    ''' <param name="iWholeLayerProcessing">Short. 0 means that slope and slopeGE30 and slopeGE30N are processed; 1 means slope and slopeGE30 and slopeGE30N are not processed</param>
    ''' <returns>Boolean.  False means failed.  Success if True.  If success, the values are assigned to cApFields</returns>
    Public Function ExtParametersByPoly(ByRef pProgmgr As ApProgworkMgr, _
                                             ByRef pPoly As IPolygon, _
                                             ByRef pDemRaster As IRaster, _
                                             ByRef cApFields As apFields, _
                                             Optional ByRef pSlpRaster As IRaster = Nothing, _
                                             Optional ByRef nSlpPercent As Short = 30, _
                                             Optional ByVal SlopeType As esriGeoAnalysisSlopeEnum = esriGeoAnalysisSlopeEnum.esriGeoAnalysisSlopePercentrise, _
                                             Optional ByRef Unit2Miles As Double = 1.0#, _
                                             Optional ByRef zFactor As Double = 1.0#, _
                                             Optional ByRef pSlpGE30 As IRaster = Nothing, _
                                             Optional ByRef pSlopeGE30N As IRaster = Nothing, _
                                             Optional ByRef strMsg As String = "", _
                                             Optional ByRef iWholeLayerProcessing As Short = 0, _
                                             Optional ByRef dOtherRasters As dCollection = Nothing) As Boolean
        Dim pSurfOp As ESRI.ArcGIS.GeoAnalyst.ISurfaceOp
        Dim pRasAnaEnv As ESRI.ArcGIS.GeoAnalyst.IRasterAnalysisEnvironment
        Dim pExtractionOp As ESRI.ArcGIS.SpatialAnalyst.IExtractionOp
        Dim pZonalOp As ESRI.ArcGIS.SpatialAnalyst.IZonalOp
        Dim pCond As ESRI.ArcGIS.SpatialAnalyst.IConditionalOp
        Dim pMath As ESRI.ArcGIS.SpatialAnalyst.ILogicalOp
        Dim pRMakerOP As ESRI.ArcGIS.GeoAnalyst.IRasterMakerOp

        ' pGeoDs holds the DEM clipped to the polygon. pGeoDsNull is the one-zone mask of 1s built
        ' from it and passed as the zone raster to every ZonalStatisticsAsTable call below.
        Dim pGeoDs As IGeoDataset, pGeoDsNull As IGeoDataset
        Dim pDataset As IDataset
        Dim pZoneDs As ESRI.ArcGIS.Geodatabase.ITable
        Dim pCursor As ICursor
        Dim pRow As IRow
        Dim Fld As ApField
        Dim nCount As Integer, iValue As Double
        Dim Fld1 As Integer, Fld2 As Integer
        Dim bRemoveNoData As Boolean
        ' Set to 1 only on the two missing-input exits. The Catch adds to strMsg only while it is
        ' 0.
        Dim iErrStartNumber As Short = 0

        Dim Maxelev As Single
        Dim Minelev As Single
        Dim slopeGE30 As Double
        Dim pRasterRangeRef As IRasterStatistics
        Dim pExt As IEnvelope2 = Nothing
        Dim nSlpValue As Single

        ' Feet per DEM unit, derived from Unit2Miles. Elevations are multiplied by it before being
        ' stored.
        Dim Unit2Ft As Double
        Dim pIPoint As IPoint
        ' Counts the vertices removed while closing the cloned ring. It is only reported in a
        ' debug message box.
        Dim RemoveDir As Short
        Dim pIArea As IArea
        Dim pArea As Double
        Dim pTopoOp As ITopologicalOperator
        Dim pPolygon As IPolygon

        Try
        iErrStartNumber = 0
        ' A missing polygon or DEM leaves through Exit Try straight to Finally without assigning
        ' the function result, so the call returns False and strMsg is left unchanged.
        If pPoly Is Nothing Then
            iErrStartNumber = 1
            Exit Try
        End If

        If pDemRaster Is Nothing Then
            iErrStartNumber = 1
            Exit Try
        End If
        iErrStartNumber = 0

        ' With a DEM in feet, Unit2Miles is 1/5280 and Unit2Ft becomes 1. A zero or negative ratio
        ' also falls back to 1, so elevations then pass through unscaled.
        If Unit2Miles > 0 Then
            Unit2Ft = Unit2Miles * 5280
        Else
            Unit2Ft = 1
        End If

        pRMakerOP = New ESRI.ArcGIS.GeoAnalyst.RasterMakerOp
        pZonalOp = New ESRI.ArcGIS.SpatialAnalyst.RasterZonalOp
        pCond = New ESRI.ArcGIS.SpatialAnalyst.RasterConditionalOp
        Dim pConversionOp = New ESRI.ArcGIS.GeoAnalyst.RasterConversionOp
        pExtractionOp = New ESRI.ArcGIS.SpatialAnalyst.RasterExtractionOp
        pMath = New ESRI.ArcGIS.SpatialAnalyst.RasterMathOps

        'Set Analysis environment
        pRasAnaEnv = pProgmgr.pUtils.SetAnalysisEnvironment(pDemRaster, pPoly.Envelope)
        ' Bit 2 of ProgDebugLevel turns on debug output. Here it draws the analysis extent on the
        ' map, and the same bit gates every message and message box below.
        If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
            pRasAnaEnv.GetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, pExt)

            DrawExtent(pExt, pProgmgr.pMap, True)
        End If
        'Clear fields before entering any value
        For Each Fld In cApFields.Values
            ' Blanking every field first means any parameter that is skipped or cannot be computed
            ' stays an empty string instead of keeping a value from an earlier polygon.
            Fld.Value = ""
        Next

        ' pIArea keeps the caller's untrimmed polygon for the centroid and area steps. Only the
        ' clone made next is trimmed, so pPoly itself is not altered here.
        pIArea = pPoly
        Dim pCloneArea As IClone = pPoly
        pPolygon = pCloneArea.Clone

        Dim pPtCol As IPointCollection
        pPtCol = pPolygon

        Dim pPt1st = pPtCol.Point(0)
        Dim pPtLast = pPtCol.Point(pPtCol.PointCount - 1)

        ' The first vertex serves as the topological operator, so the intersection below tests
        ' whether the ring's last vertex coincides with its first.
        pTopoOp = pPt1st

        ' A zero-dimensional intersection of two points is empty when they differ. An empty result
        ' is what marks the ring as unclosed below.
        Dim pOutPoint As IPoint = pTopoOp.Intersect(pPtLast, esriGeometryDimension.esriGeometry0Dimension)

        'Extract elev by the polygon layer
        pGeoDs = pExtractionOp.Polygon(pDemRaster, pPoly, True)

        'If the first and the last point do not meet, remove points from the end of the polygon (at most 400 iterations)
        If pOutPoint.IsEmpty Then
            ' Each pass drops the final vertex of the clone and re-tests the new last vertex
            ' against the first one, until they meet or the removal limit is passed.
            RemoveDir = 0
            Do While pOutPoint.IsEmpty
                System.Windows.Forms.Application.DoEvents()
                RemoveDir = RemoveDir + 1
                pPtCol.RemovePoints(pPtCol.PointCount - 1, 1)
                pPtLast = pPtCol.Point(pPtCol.PointCount - 1)
                pOutPoint = pTopoOp.Intersect(pPtLast, esriGeometryDimension.esriGeometry0Dimension)
                If RemoveDir > 400 Then
                    Exit Do
                End If
            Loop

            ' The trimmed clone is clipped separately from the original extraction. Its cells are
            ' only used where the first extraction produced NoData.
            Dim pNewRaster = pExtractionOp.Polygon(pDemRaster, pPolygon, True)

            ' Con keeps every valid cell of the first extraction and takes values from the trimmed
            ' extraction only where the first one is NoData, so valid cells are never overwritten.
            pGeoDs = pCond.Con(pMath.IsNull(pGeoDs), CType(pNewRaster, IGeoDataset), pGeoDs)
        End If
        'Making all values at 1, so that the Region group has no missing hole on the edge of the polygon
        pGeoDsNull = pCond.SetNull(pMath.IsNull(pGeoDs), pRMakerOP.MakeConstant(1, True))

        If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
            ApConfigWSHP.AppendMsg(strMsg, Unit2Ft & ", " & zFactor)
        End If
        'Get Max,min,relief from Dem
        If FieldRequired(cApFields, GetConst(E_Const.ELEVATIONFLD)) Or _
            FieldRequired(cApFields, GetConst(E_Const.RELIEFFLD)) Or _
            FieldRequired(cApFields, GetConst(E_Const.ELEVMAXFLD)) Or _
            FieldRequired(cApFields, GetConst(E_Const.ELEVMINFLD)) Then

            ' GetGridProp fills pRasterRangeRef with statistics of the clipped DEM. When it
            ' returns False, none of the four elevation fields is set and they stay blank.
            bRemoveNoData = GetGridProp(pGeoDs, slopeGE30, pExt, pRasterRangeRef)

            If bRemoveNoData Then
                Maxelev = pRasterRangeRef.Maximum
                Minelev = pRasterRangeRef.Minimum
                If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
                    ApConfigWSHP.AppendMsg(strMsg, "Max,MinElev=" & Maxelev & ", " & Minelev)
                End If

                Fld = cApFields.GetApFieldByTagName(GetConst(E_Const.RELIEFFLD))
                If Not (Fld Is Nothing) Then
                    ' Relief is the elevation range scaled to feet and by zFactor. For example, a
                    ' max of 1200, a min of 800, Unit2Ft 1 and zFactor 1 give 400.
                    If Fld.Required Then Fld.Value = CStr((Maxelev - Minelev) * Unit2Ft * zFactor)
                End If

                Fld = cApFields.GetApFieldByTagName(GetConst(E_Const.ELEVMAXFLD))
                If Not (Fld Is Nothing) Then
                    If Fld.Required Then
                        Fld.Value = CStr(Maxelev * Unit2Ft * zFactor)
                    End If
                End If

                Fld = cApFields.GetApFieldByTagName(GetConst(E_Const.ELEVMINFLD))
                If Not (Fld Is Nothing) Then
                    If Fld.Required Then
                        Fld.Value = Minelev * Unit2Ft * zFactor
                    End If
                End If

                Fld = cApFields.GetApFieldByTagName(GetConst(E_Const.ELEVATIONFLD))
                If Not (Fld Is Nothing) Then
                    If Fld.Required Then
                        ' The mean elevation of the clipped cells is scaled the same way as the
                        ' max and min, so all four elevation fields share one unit.
                        Fld.Value = pRasterRangeRef.Mean * Unit2Ft * zFactor
                        If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
                            MsgBox("Mean=" & pRasterRangeRef.Mean & ", Unit2Ft=" & Unit2Ft & ",zFactor=" & _
                                   zFactor & vbCrLf & Fld.Name & "=" & Fld.Value & vbCrLf & CStr(RemoveDir) & " points removed from polygon")
                        End If
                    End If
                End If

            End If
        End If


        If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
            pProgmgr.pUtils.ShowMsgBox(cApFields.ToString, "ZoneDataset/Statistics Set")
        End If


        ' nSlpValue is the steepness threshold expressed in the units of the slope raster: the
        ' percent as given, or the equivalent angle in degrees.
        If SlopeType = esriGeoAnalysisSlopeEnum.esriGeoAnalysisSlopePercentrise Then
            'Slope Type is percent rise
            nSlpValue = nSlpPercent

        Else
            'Slope Type is degree or other
            Dim Slope30Deg As Double
            ' Math.Atan returns radians and the factor turns them into degrees. The default of 30
            ' percent gives atan(0.3) ≈ 0.2915, about 16.7 degrees.
            Slope30Deg = Math.Atan(nSlpPercent / 100) * 57.29571392250038
            nSlpValue = CSng(Slope30Deg)
        End If

        ' The three slope fields are computed only when iWholeLayerProcessing is 0. Any other
        ' value leaves them blank from the clearing step.
        If iWholeLayerProcessing = 0 Then
            'Get Slope
            If FieldRequired(cApFields, GetConst(E_Const.SLOPEGE30FLD)) Or _
                  FieldRequired(cApFields, GetConst(E_Const.SLOPEFLD)) Or _
                  FieldRequired(cApFields, GetConst(E_Const.SLOPEGE30NFLD)) Then

                ' With no slope raster supplied, slope is derived from the clipped DEM in percent
                ' rise. The threshold is therefore reset to the plain percent whatever SlopeType
                ' was, and the ByRef pSlpRaster hands this raster back to the caller.
                If pSlpRaster Is Nothing Then
                    pSurfOp = New ESRI.ArcGIS.GeoAnalyst.RasterSurfaceOp
                    pSlpRaster = pSurfOp.Slope(pGeoDs, esriGeoAnalysisSlopeEnum.esriGeoAnalysisSlopePercentrise, zFactor)
                    SlopeType = esriGeoAnalysisSlopeEnum.esriGeoAnalysisSlopePercentrise
                    nSlpValue = nSlpPercent
                End If
                ' Get Average Slope============================================================================

                Fld = cApFields.GetApFieldByTagName(GetConst(E_Const.SLOPEFLD))
                If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
                    pProgmgr.pUtils.ShowMsgBox("BeforeSlope" & vbCrLf & _
                                               "bIgnoreNoData=" & bIgnoreNoData, "BeforeSlope")
                End If
                If Not (Fld Is Nothing) Then
                    If Fld.Required Then
                        System.Windows.Forms.Application.DoEvents()
                        ' Because the mask of 1s is the only zone, the table has one row, and its
                        ' MEAN is the average slope inside the polygon. bIgnoreNoData decides
                        ' whether NoData slope cells are excluded from the statistics.
                        pZoneDs = pZonalOp.ZonalStatisticsAsTable(pGeoDsNull, pSlpRaster, bIgnoreNoData)
                        System.Windows.Forms.Application.DoEvents()

                        pCursor = pZoneDs.Search(Nothing, False)
                        pRow = pCursor.NextRow()

                        If Not pRow Is Nothing Then
                            Fld2 = pRow.Fields.FindField("MEAN")
                            If Fld2 >= 0 Then
                                ' Concatenating with an empty string turns a null cell into "", so
                                ' a null MEAN leaves the field blank rather than failing.
                                If ("" & pRow.Value(Fld2)) <> "" Then
                                    Fld.Value = "" & pRow.Value(Fld2)
                                End If
                            End If
                        End If

                        If Not pRow Is Nothing Then
                            ' The row and cursor are released before the table is deleted, so no
                            ' open cursor still refers to it during the delete.
                            Marshal.ReleaseComObject(pRow)
                            pRow = Nothing
                        End If

                        If Not pCursor Is Nothing Then
                            Marshal.ReleaseComObject(pCursor)
                            pCursor = Nothing
                        End If


                        ' The statistics table is a temporary dataset. It is deleted only when
                        ' CanDelete allows it.
                        pDataset = pZoneDs
                        If Not pDataset Is Nothing Then
                            If pDataset.CanDelete Then
                                pDataset.Delete()
                            End If
                        End If
                        pDataset = Nothing


                        pZoneDs = Nothing

                    End If

                End If
                System.Windows.Forms.Application.DoEvents()

                ' Find % of Slope area GE 30 in the Polygon ===========================================================
                If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
                    pProgmgr.pUtils.ShowMsgBox("AfterSlope" & vbCrLf & _
                                               "slope30 is nothing=" & (pSlpGE30 Is Nothing) & vbCrLf & _
                                               "bIgn=" & bIgnoreNoData, "AfterSlope")
                End If
                If FieldRequired(cApFields, GetConst(E_Const.SLOPEGE30FLD)) Or _
                      FieldRequired(cApFields, GetConst(E_Const.SLOPEGE30NFLD)) Then
                    ' A pSlpGE30 passed in is used unchanged, so it must already be a 0/1 raster.
                    ' One built here returns to the caller through the ByRef argument for reuse.
                    If pSlpGE30 Is Nothing Then
                        ' Gives 1 where slope is at or above the threshold and 0 elsewhere. The
                        ' zone's SUM/COUNT is then the steep share of cells.
                        pSlpGE30 = pMath.GreaterThanEqual(CType(pSlpRaster, IGeoDataset), pRMakerOP.MakeConstant(nSlpValue, True))
                    End If
                    Fld = cApFields.GetApFieldByTagName(GetConst(E_Const.SLOPEGE30FLD))
                    If Not (Fld Is Nothing) Then
                        If Fld.Required Then
                            pZoneDs = Nothing
                            System.Windows.Forms.Application.DoEvents()
                            ' SUM over the 0/1 raster counts the steep cells in the zone, and
                            ' COUNT counts all of the zone's cells.
                            pZoneDs = pZonalOp.ZonalStatisticsAsTable(pGeoDsNull, pSlpGE30, bIgnoreNoData)
                            System.Windows.Forms.Application.DoEvents()
                            pCursor = pZoneDs.Search(Nothing, False)
                            pRow = pCursor.NextRow()
                            If Not pRow Is Nothing Then
                                Fld1 = pRow.Fields.FindField("SUM")
                                Fld2 = pRow.Fields.FindField("COUNT")

                                If (Fld1 >= 0) And (Fld2 >= 0) Then
                                    iValue = CDbl(pRow.Value(Fld1))
                                    nCount = CInt(pRow.Value(Fld2))
                                    If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
                                        pProgmgr.pUtils.ShowMsgBox("iFld1/iFld2" & Fld1 & "/" & Fld2 & ", " & iValue & ", " & nCount, "")
                                    End If
                                    ' For example, a SUM of 250 over a COUNT of 1000 gives 25
                                    ' percent. A zero COUNT leaves the field blank instead of
                                    ' dividing by zero.
                                    If nCount > 0 Then
                                        Fld.Value = (iValue / nCount) * 100
                                    End If
                                End If
                            End If
                            pRow = Nothing
                            If Not pCursor Is Nothing Then
                                Marshal.ReleaseComObject(pCursor)
                                pCursor = Nothing
                            End If


                            pDataset = pZoneDs
                            If Not pDataset Is Nothing Then
                                If pDataset.CanDelete Then
                                    pDataset.Delete()
                                End If
                            End If
                            pDataset = Nothing
                            pZoneDs = Nothing
                            System.Windows.Forms.Application.DoEvents()
                        End If
                    End If
                    If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
                        pProgmgr.pUtils.ShowMsgBox("AfterSlope30", "AfterSlope30")
                    End If
                    ' pSlpGE30 is always set by this point, because the enclosing test includes
                    ' this field and the block above builds the raster when it is missing.
                    Fld = cApFields.GetApFieldByTagName(GetConst(E_Const.SLOPEGE30NFLD))
                    If Not (Fld Is Nothing) Then
                        If Fld.Required Then
                            If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
                                strMsg = strMsg & "|pSlopeGE30NIsNothing=" & (pSlopeGE30N Is Nothing)
                            End If
                            If pSlopeGE30N Is Nothing Then
                                If pSurfOp Is Nothing Then pSurfOp = New ESRI.ArcGIS.GeoAnalyst.RasterSurfaceOp
                                Dim pAspect As IRaster
                                pAspect = pSurfOp.Aspect(pGeoDs)

                                ' Cells facing 300 degrees or more are flagged first. The next Con
                                ' keeps those 1s and sets the remaining cells to (aspect ≤ 60),
                                ' with a negative aspect replaced by 10000 so flat cells never
                                ' count. Examples: 330 gives 1, 45 gives 1, 180 gives 0 and −1
                                ' gives 0.
                                pSlopeGE30N = pMath.GreaterThanEqual(CType(pAspect, IGeoDataset), pRMakerOP.MakeConstant(300, True))

                                'Get Aspect
                                pSlopeGE30N = pCond.Con(CType(pSlopeGE30N, IGeoDataset), CType(pSlopeGE30N, IGeoDataset), _
                                                        pMath.LessThanEqual(pCond.Con( _
                                                                               pMath.GreaterThanEqual(pAspect, pRMakerOP.MakeConstant(0, True)), _
                                                                               CType(pAspect, IGeoDataset), _
                                                                               pRMakerOP.MakeConstant(10000, True)), _
                                                                            pRMakerOP.MakeConstant(60, True)))
                                ' North-facing cells take their steep flag from pSlpGE30 and all
                                ' other cells become 0, so the zone's SUM/COUNT is the share of
                                ' cells that are both steep and north-facing.
                                pSlopeGE30N = pCond.Con(CType(pSlopeGE30N, IGeoDataset), CType(pSlpGE30, IGeoDataset), _
                                                        pRMakerOP.MakeConstant(0, True))
                                pAspect = Nothing
                            End If

                            System.Windows.Forms.Application.DoEvents()
                            ' The same one-zone mask is used here, so this table also holds a
                            ' single row for the polygon.
                            pZoneDs = pZonalOp.ZonalStatisticsAsTable(pGeoDsNull, pSlopeGE30N, bIgnoreNoData)
                            System.Windows.Forms.Application.DoEvents()

                            pCursor = pZoneDs.Search(Nothing, False)
                            pRow = pCursor.NextRow()
                            If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
                                strMsg = strMsg & "|pSlopeGE30NpRowIsNothing=" & (pRow Is Nothing)
                            End If
                            If Not pRow Is Nothing Then
                                Fld1 = pRow.Fields.FindField("SUM")
                                Fld2 = pRow.Fields.FindField("COUNT")
                                If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
                                    strMsg = strMsg & "|iFld1iFld2=" & Fld1 & "," & Fld2
                                End If
                                If (Fld1 >= 0) And (Fld2 >= 0) Then
                                    nCount = CInt(pRow.Value(Fld2))
                                    If nCount > 0 Then
                                        iValue = CDbl(pRow.Value(Fld1))
                                        ' The percentage is computed as for the steep share: a SUM
                                        ' of 40 over a COUNT of 400 gives 10. A zero COUNT leaves
                                        ' the field blank.
                                        Fld.Value = (iValue / nCount) * 100

                                    End If
                                End If
                            Else
                                ' Get the value of slopeGE30N at the Polygon
                                pIPoint = pIArea.Centroid
                                ' When the statistics table has no row, the value is read at the
                                ' polygon's centroid through an identify on a temporary raster
                                ' layer. The field then holds the identify MapTip text, not a
                                ' computed percentage.
                                Dim pRasterLayer As New RasterLayer
                                pRasterLayer.CreateFromRaster(pSlopeGE30N)
                                Dim pResult = CType(pRasterLayer, IIdentify).Identify(pIPoint)
                                If Not pResult Is Nothing Then
                                    If (pResult.Count > 0) Then
                                        Dim pRasterID = CType(pResult.Element(0), IRasterIdentifyObj)

                                        If Not pRasterID Is Nothing Then
                                            Fld.Value = pRasterID.MapTip
                                            If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
                                                strMsg = strMsg & "|SLP30RasterId.MapTip=" & Fld.Value
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                            pRow = Nothing
                            If Not pCursor Is Nothing Then
                                Marshal.ReleaseComObject(pCursor)
                                pCursor = Nothing
                            End If


                            ' This temporary table is deleted the same way as the earlier ones,
                            ' after its cursor has been released.
                            pDataset = pZoneDs
                            If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
                                strMsg = strMsg & "|pDatasetIsNothing=" & (pDataset Is Nothing)
                            End If
                            If Not pDataset Is Nothing Then
                                If pDataset.CanDelete Then
                                    pDataset.Delete()
                                End If
                            End If
                            pZoneDs = Nothing
                            pDataset = Nothing
                            System.Windows.Forms.Application.DoEvents()
                        End If
                    End If
                End If
            End If
        End If

        System.Windows.Forms.Application.DoEvents()
        ' Find the Area of The polygon =========================================================================


        Fld = cApFields.GetApFieldByTagName(GetConst(E_Const.AREAFLD))
        If Not (Fld Is Nothing) Then
            If Fld.Required Then
                ' Area scales by the square of the linear ratio. A polygon area of 100 square
                ' units with Unit2Miles 0.5 gives 25, and a zero or negative ratio leaves the raw
                ' area.
                If Unit2Miles > 0 Then
                    pArea = Unit2Miles * Unit2Miles
                Else
                    pArea = 1
                End If
                ' The area comes from the caller's untrimmed polygon, not from the clone trimmed
                ' above.
                pIArea = pPoly
                Fld.Value = pIArea.Area * pArea
            End If
        End If


        If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
            pProgmgr.pUtils.ShowMsgBox(cApFields.ToString, "ExtParametersByPoly")
        End If
        ' Each extra raster is matched to a field by tag name first, then by field name. Keys with
        ' a Nothing raster or no matching field are skipped, and a matched field is filled whether
        ' or not it is marked Required.
        If Not dOtherRasters Is Nothing Then
            For Each strKey As String In dOtherRasters.ReturnKeys
                Dim pRaster As IRaster = dOtherRasters.GetValue(strKey)
                If Not pRaster Is Nothing Then
                    Fld = cApFields.GetApFieldByTagName(strKey)
                    If Fld Is Nothing Then
                        Fld = cApFields.GetApFieldByName(strKey)
                    End If
                    If Not Fld Is Nothing Then
                        System.Windows.Forms.Application.DoEvents()
                        ' Each extra raster is summarised over the same one-zone mask, so one row
                        ' per raster is expected.
                        pZoneDs = pZonalOp.ZonalStatisticsAsTable(pGeoDsNull, pRaster, bIgnoreNoData)
                        System.Windows.Forms.Application.DoEvents()

                        pCursor = pZoneDs.Search(Nothing, False)
                        pRow = pCursor.NextRow()

                        If Not pRow Is Nothing Then
                            Fld1 = pRow.Fields.FindField("SUM")
                            Fld2 = pRow.Fields.FindField("COUNT")
                            If (Fld1 >= 0) And (Fld2 >= 0) Then
                                iValue = CDbl(pRow.Value(Fld1))
                                nCount = CInt(pRow.Value(Fld2))
                                If nCount > 0 Then
                                    ' When AllowNull is 1, the result is SUM/COUNT as a
                                    ' percentage, which for a 0/1 raster is the percent of flagged
                                    ' cells. Otherwise the plain mean is stored: a SUM of 30 over
                                    ' a COUNT of 120 gives 25 or 0.25.
                                    If Fld.AllowNull = 1 Then
                                        Fld.Value = (iValue / nCount) * 100
                                    Else
                                        Fld.Value = iValue / nCount
                                    End If
                                End If
                                If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
                                    Fld2 = pRow.Fields.FindField("MEAN")
                                    If (Fld2 >= 0) Then 'debug mode
                                        MsgBox("MEAN=" & pRow.Value(Fld2) & " FLd.Value=" & Fld.Value)
                                    End If
                                End If
                            End If
                        Else
                            ' When either input is Nothing, the field receives this diagnostic
                            ' text in place of a value.
                            If (pGeoDsNull Is Nothing) Or (pRaster Is Nothing) Then
                                Fld.Value = Fld.Name & ": ZonalDataset is nothing=" & (pGeoDsNull Is Nothing) & " pRasterIsNothing=" & (pRaster Is Nothing)
                            Else
                                If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
                                    strMsg = strMsg & "|" & Fld.Name & "=ZonalReturnsNothing."
                                End If
                                ' Try the process to get the value at the centroid of the input polygon
                                Dim pPoint = pIArea.Centroid

                                ' Get the value of raster at the Point
                                Dim pRasterLayer As New RasterLayer
                                ' As with the north-slope field, an empty statistics table falls
                                ' back to the raster value identified at the polygon's centroid,
                                ' stored as MapTip text.
                                pRasterLayer.CreateFromRaster(pRaster)
                                Dim pResult = CType(pRasterLayer, IIdentify).Identify(pPoint)
                                If Not pResult Is Nothing Then
                                    If (pResult.Count > 0) Then
                                        Dim pRasterID = CType(pResult.Element(0), IRasterIdentifyObj)
                                        If Not pRasterID Is Nothing Then
                                            Fld.Value = pRasterID.MapTip
                                            If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
                                                strMsg = strMsg & "|ValueFrompRasterId.MapTip=" & Fld.Value
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                        pRow = Nothing
                        If Not pCursor Is Nothing Then
                            Marshal.ReleaseComObject(pCursor)
                            pCursor = Nothing
                        End If
                        pDataset = pZoneDs
                        If Not pDataset Is Nothing Then
                            If pDataset.CanDelete Then
                                pDataset.Delete()
                            End If
                        End If
                        pDataset = Nothing
                        pZoneDs = Nothing
                        System.Windows.Forms.Application.DoEvents()
                    End If
                End If
            Next
        End If


        ' The result becomes True only after every step has completed. Any exception jumps to
        ' Catch, which sets False.
        ExtParametersByPoly = True

        Catch ex As Exception
            ' iErrStartNumber is back to 0 once the inputs pass their checks, so any later
            ' exception is recorded in strMsg. That error number gets a read-only hint, and other
            ' errors get their number and description.
            If iErrStartNumber = 0 Then
                If Err.Number = -2147467259 Then
                    strMsg = strMsg & "|err2147467259=Please make sure the elevation DEM is not read only."
                Else
                    strMsg = strMsg & "|ExtParametersByPoly=" & Err.Number & "," & Err.Description
                End If

            End If
            If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
                MsgBox("ExtParametersByPoly: " & (Err.Number) & "," & Err.Description & vbCrLf & strMsg)
            End If

            ExtParametersByPoly = False
        Finally
            ' Reset clears the analysis settings applied by SetAnalysisEnvironment for this
            ' polygon, so they do not carry over into later raster operations.
            If Not pRasAnaEnv Is Nothing Then
                pRasAnaEnv.Reset()
            End If
            pRasAnaEnv = Nothing

            pExtractionOp = Nothing
            pCond = Nothing
            pMath = Nothing
            pZonalOp = Nothing
            pRMakerOP = Nothing
            pSurfOp = Nothing
            pRasterRangeRef = Nothing

            pTopoOp = Nothing
            pPolygon = Nothing
            pGeoDsNull = Nothing
            pGeoDs = Nothing
            pDataset = Nothing
            pZoneDs = Nothing
            ' The cursor is the only object explicitly released here. The other references are
            ' just set to Nothing.
            If Not pCursor Is Nothing Then
                Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If

            pRow = Nothing
            Fld = Nothing

        End Try
    End Function
End Class
