' Fills derived attribute fields of polygon features using rasters and shape areas.
' ExtParametersByLaye works on a whole feature class. It passes elevation fields to
' ExtParametersByFeature one feature at a time. It then rasterizes the selected polygons into a
' temporary zone grid keyed by object ID, writes zonal slope statistics back to each feature, and
' finally scales the stored shape area. ExtParametersByFeatureG works on one feature: it
' optionally projects the polygon, lets ExtParametersByPolyG fill the ApFields collection, and
' copies those values into the feature's fields. Both methods catch every exception and report
' failure through a Boolean result and a ByRef message string.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.NetworkAnalysis
Imports System.Runtime.InteropServices.Marshal
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.PRIREFEN.ApFramework
Imports System.Windows.Forms
Imports System.Math
Imports System.IO

Partial Public Class ExtractParams

    ''' <summary>
    ''' Raster-based fields are computed only when pDemRaster is given, but the area field is
    ''' handled either way. pSlpRaster and pSlpGE30 are ByRef, so when they are built here they go
    ''' back to the caller for reuse. Early exits on a failed check (no feature class, bad
    ''' workspace, an old grid that cannot be deleted, a failed conversion) set i and jump to lrtBox
    ''' without setting StrErr.
    ''' </summary>
    Public Function ExtParametersByLaye(ByRef pProgmgr As ApProgworkMgr, ByRef pFeatureClass As IFeatureClass, ByRef pDemRaster As IRaster, ByRef cApFields As ApFields, Optional ByRef pSlpRaster As IRaster = Nothing, Optional ByRef pQF As IQueryFilter = Nothing, Optional ByRef nSlpPercent As Short = 30, Optional ByVal SlopeType As esriGeoAnalysisSlopeEnum = ESRI.ArcGIS.GeoAnalyst.esriGeoAnalysisSlopeEnum.esriGeoAnalysisSlopePercentrise, Optional ByRef Unit2Miles As Double = 1, Optional ByRef zFactor As Double = 1, Optional ByRef pSlpGE30 As IRaster = Nothing, Optional ByRef pSlopeGE30N As IRaster = Nothing, Optional ByRef StrErr As String = "") As Boolean
        Dim cws As IWorkspace
        Dim demMeanSlope As Single
        Dim i As Short
        Dim nMin As Integer, nMax As Integer
        Dim EleMin As Integer
        Dim nCount As Integer, nSum As Integer
        Dim pRasterAnalysisEnv As IRasterAnalysisEnvironment
        Dim pFeatCursor As IFeatureCursor
        Dim pFeature As IFeature
        Dim pFeatLayerDesc As IFeatureClassDescriptor
        Dim sTempRasWKS As String
        Dim pExtractRaster As IGeoDataset
        Dim pTmpDs As IDataset
        Dim pTmpRasDS As IRasterDataset
        Dim pTmpRasDSGeo As IGeoDataset
        Dim pRasterConversionOp As IConversionOp
        Dim OutRasterName As String
        Dim pZonal As IZonalOp
        Dim pRasterMaker As IRasterMakerOp
        Dim pRasterConditional As IConditionalOp
        Dim pRasterLogical As ILogicalOp
        Dim pSurfaceOp As ISurfaceOp
        Dim pTmpRasTab As ITable
        Dim pQFilter As IQueryFilter
        Dim pCurTab As ICursor
        Dim pRowTemp As IRow
        Dim AField As ApField

        Try
            ' This is the default result. The elevation loop overwrites it for each feature, and
            ' only the last step sets it to True.
            ExtParametersByLaye = False
            ' i records which early check failed. The Catch block writes StrErr only while i is
            ' still 0.
            i = 0

            ' A missing feature class ends the run before any raster work, and no message is set
            ' for it.
            If pFeatureClass Is Nothing Then
                i = 1 ' changes i from 0 to 1
                GoTo lrtBox
            End If

            If Not pDemRaster Is Nothing Then
                ' The per-feature routine runs only if at least one of the elevation, relief,
                ' maximum-elevation or minimum-elevation fields is required.
                If FieldRequired(cApFields, GetConst(E_Const.ELEVATIONFLD)) = True Or FieldRequired(cApFields, GetConst(E_Const.RELIEFFLD)) = True _
                    Or FieldRequired(cApFields, GetConst(E_Const.ELEVMAXFLD)) = True Or FieldRequired(cApFields, GetConst(E_Const.ELEVMINFLD)) = True Then

                    ' calculate elevation max min ...
                    pFeatCursor = pFeatureClass.Search(Nothing, False)

                    pFeature = pFeatCursor.NextFeature()
                    Do Until pFeature Is Nothing

                        ' Elevation fields are filled one feature at a time with no query filter,
                        ' so every feature is processed, not only those matching pQF. The run
                        ' stops at the first feature that fails.
                        ExtParametersByLaye = Me.ExtParametersByFeature(pProgmgr, pFeature, pDemRaster, cApFields,
                                        pSlpRaster, 30, ESRI.ArcGIS.GeoAnalyst.esriGeoAnalysisSlopeEnum.esriGeoAnalysisSlopePercentrise,
                                        Unit2Miles, zFactor, pSlpGE30, pSlopeGE30N, StrErr, 1, Nothing)
                        ' A failing feature leaves the result False and skips every later step,
                        ' including the slope and area fields. The call always passes a fixed 30
                        ' and percent rise, not nSlpPercent and SlopeType.
                        If Not ExtParametersByLaye Then GoTo lrtBox
                        pFeature = pFeatCursor.NextFeature()
                    Loop

                End If

                ' Calculate Slope
                If SlopeType = ESRI.ArcGIS.GeoAnalyst.esriGeoAnalysisSlopeEnum.esriGeoAnalysisSlopePercentrise Then
                    ' The threshold is compared against the slope raster, so it must be in that
                    ' raster's units. For percent rise it is nSlpPercent as given.
                    demMeanSlope = nSlpPercent
                Else
                    ' For other slope types the percent is converted to degrees, since 57.2957… is
                    ' degrees per radian. For example, 30 percent gives Atan(0.3) = 0.2915 rad,
                    ' about 16.7 degrees.
                    demMeanSlope = Atan(nSlpPercent / 100) * 57.29571392250038
                End If

                ' slope, slpge30 and slpge30n
                If FieldRequired(cApFields, GetConst(E_Const.SLOPEGE30FLD)) = True Or FieldRequired(cApFields, GetConst(E_Const.SLOPEFLD)) = True Or FieldRequired(cApFields, GetConst(E_Const.SLOPEGE30NFLD)) = True Then

                    ' The descriptor rasterizes only features that match pQF and uses the object
                    ' ID as the cell value. Each zone in the grid therefore carries the OID of its
                    ' polygon, and the zonal tables below are matched back to features on VALUE =
                    ' OID.
                    pFeatLayerDesc = New FeatureClassDescriptor
                    pFeatLayerDesc.Create(pFeatureClass, pQF, pFeatureClass.OIDFieldName)
                    ' The temporary grid is written to the configured temp folder. If that folder
                    ' does not open as a workspace, the run stops with i = 2.
                    sTempRasWKS = ApConfigBasic.GetTempFolder
                    cws = ApConfigWork.apProgMgr.pUtils.OpenRasterWorkspace(sTempRasWKS)
                    If Not TypeOf cws Is Workspace Then
                        i = 2
                        GoTo lrtBox
                    End If

                    ' The DEM supplies the extent for the analysis environment. The variable is
                    ' then reused to look up an old grid.
                    pExtractRaster = pDemRaster
                    ' These environment settings are undone by the Reset call in the Finally
                    ' block, on every exit.
                    pRasterAnalysisEnv = pProgmgr.pUtils.SetAnalysisEnvironment(pDemRaster, pExtractRaster.Extent)
                    pRasterConversionOp = New RasterConversionOp
                    OutRasterName = "grd00"

                    ' Any grd00 already in the temp folder is removed first, so the conversion can
                    ' reuse that name. If it cannot be deleted, the run stops with i = 3.
                    pExtractRaster = ApConfigWork.apProgMgr.pUtils.GetDatasetByName(0, sTempRasWKS, "", OutRasterName, ESRI.ArcGIS.Geodatabase.esriDatasetType.esriDTRasterDataset, Nothing)

                    If Not pExtractRaster Is Nothing Then
                        pTmpDs = pExtractRaster
                        If pTmpDs.CanDelete = True Then
                            pTmpDs.Delete()
                        Else
                            i = 3
                            GoTo lrtBox
                        End If
                    End If

                    ' A Nothing result also fails the TypeOf test, so a failed conversion stops
                    ' the run with i = 4.
                    pTmpRasDS = pRasterConversionOp.ToRasterDataset(pFeatLayerDesc, "GRID", cws, OutRasterName)
                    If Not (TypeOf pTmpRasDS Is IRasterDataset) Then
                        i = 4
                        GoTo lrtBox
                    End If
                    ' Through this IGeoDataset view, the zone grid is the zone input for every
                    ' ZonalStatisticsAsTable call below.
                    pTmpRasDSGeo = pTmpRasDS
                    pTmpRasDS.CreateDefaultRaster()

                    pZonal = New RasterZonalOp
                    pRasterMaker = New RasterMakerOp
                    pRasterConditional = New RasterConditionalOp
                    pRasterLogical = New RasterMathOps
                    Dim pOIDFieldIndex As Integer
                    pOIDFieldIndex = pFeatureClass.Fields.FindField(pFeatureClass.OIDFieldName)

                    ' When no slope raster is supplied, one is built from the DEM in percent rise
                    ' using zFactor. Because that fixes the units, the slope type and threshold
                    ' are reset to match, which undoes the degree conversion above: 30 stays 30.
                    If pSlpRaster Is Nothing Then
                        pSurfaceOp = New RasterSurfaceOp
                        pSlpRaster = pSurfaceOp.Slope(pDemRaster, ESRI.ArcGIS.GeoAnalyst.esriGeoAnalysisSlopeEnum.esriGeoAnalysisSlopePercentrise, zFactor)
                        SlopeType = ESRI.ArcGIS.GeoAnalyst.esriGeoAnalysisSlopeEnum.esriGeoAnalysisSlopePercentrise
                        demMeanSlope = nSlpPercent
                    End If

                    ' The table holds one row per zone, where VALUE is the OID. Its statistics
                    ' columns are located by name below.
                    pTmpRasTab = pZonal.ZonalStatisticsAsTable(pTmpRasDSGeo, pSlpRaster, bIgnoreNoData)

                    AField = cApFields.GetApFieldByTagName(Me.GetConst(E_Const.SLOPEFLD))
                    If Not AField Is Nothing Then
                        If AField.Required = True Then
                            ' Only MEAN is used for the slope field. If the MEAN column or the
                            ' slope field is missing, features are left unchanged.
                            nMin = pTmpRasTab.Fields.FindField("MEAN")
                            nMax = pTmpRasTab.Fields.FindField("COUNT")
                            EleMin = pTmpRasTab.Fields.FindField("SUM")
                            If Not pFeatCursor Is Nothing Then ReleaseComObject(pFeatCursor)
                            ' This cursor honours pQF, so it visits the same features that were
                            ' rasterized. A feature with no row in the table, such as a polygon
                            ' that received no cells, keeps its previous value.
                            pFeatCursor = pFeatureClass.Search(pQF, False)
                            pFeature = pFeatCursor.NextFeature()
                            Dim nSlpFldIndex As Integer
                            nSlpFldIndex = pFeatCursor.Fields.FindField(AField.Name)
                            Do Until pFeature Is Nothing
                                pQFilter = New QueryFilterClass
                                pQFilter.WhereClause = "VALUE=" & pFeature.OID
                                ' The previous table cursor is released before a new one opens for
                                ' each feature, so at most one is held at a time.
                                If Not pCurTab Is Nothing Then ReleaseComObject(pCurTab)
                                pCurTab = pTmpRasTab.Search(pQFilter, False)
                                pRowTemp = pCurTab.NextRow

                                If pRowTemp Is Nothing = False Then
                                    If nMin >= 0 Then
                                        If nSlpFldIndex >= 0 Then
                                            pFeature.Value(nSlpFldIndex) = pRowTemp.Value(nMin)
                                            pFeature.Store()
                                        End If
                                    End If
                                End If
                                pFeature = pFeatCursor.NextFeature()
                            Loop
                        End If ' Required
                    End If
                    ' The zonal table is deleted as soon as its values are copied. The same
                    ' cleanup follows each zonal step below.
                    pRowTemp = Nothing
                    If Not pCurTab Is Nothing Then
                        ReleaseComObject(pCurTab)
                        pCurTab = Nothing
                    End If
                    pTmpDs = pTmpRasTab
                    If Not pTmpDs Is Nothing Then
                        If pTmpDs.CanDelete() = True Then
                            pTmpDs.Delete()
                        End If
                    End If
                    pTmpRasTab = Nothing

                    '';Get the percentage of the unit with the Slope >= 30
                    AField = cApFields.GetApFieldByTagName(Me.GetConst(E_Const.SLOPEGE30FLD))
                    ' The steep share is stored as a fraction from 0 to 1, not as a percentage.
                    If Not AField Is Nothing Then
                        If AField.Required = True Then
                            If pSlpGE30 Is Nothing Then
                                ' Cells at or above the threshold become 1 and all others 0, so
                                ' the zonal mean is the steep share. The ByRef result goes back to
                                ' the caller and is reused by the north step below.
                                pSlpGE30 = pRasterLogical.GreaterThanEqual(pSlpRaster, pRasterMaker.MakeConstant(demMeanSlope, True))
                            End If
                            pTmpRasTab = pZonal.ZonalStatisticsAsTable(pTmpRasDSGeo, pSlpGE30, bIgnoreNoData)
                            nMin = pTmpRasTab.Fields.FindField("MEAN")
                            nMax = pTmpRasTab.Fields.FindField("COUNT")
                            EleMin = pTmpRasTab.Fields.FindField("SUM")
                            ' The COUNT column must exist before any feature is visited. SUM is
                            ' checked for each row, and a zone with a COUNT of zero is skipped,
                            ' which avoids dividing by zero.
                            If nMax >= 0 Then
                                If Not pFeatCursor Is Nothing Then ReleaseComObject(pFeatCursor)
                                pFeatCursor = pFeatureClass.Search(pQF, False)
                                pFeature = pFeatCursor.NextFeature()
                                Dim nSlpFldIndex As Integer
                                nSlpFldIndex = pFeatCursor.Fields.FindField(AField.Name)
                                If nSlpFldIndex >= 0 Then
                                    Do Until pFeature Is Nothing
                                        pQFilter = New QueryFilterClass
                                        pQFilter.WhereClause = "VALUE=" & pFeature.OID
                                        If Not pCurTab Is Nothing Then ReleaseComObject(pCurTab)
                                        pCurTab = pTmpRasTab.Search(pQFilter, False)
                                        pRowTemp = pCurTab.NextRow
                                        If pRowTemp Is Nothing = False Then
                                            ' nCount and nSum are Integer, so the values read are
                                            ' converted to whole numbers. On the 0/1 raster, SUM
                                            ' is a whole cell count anyway. Example: a polygon
                                            ' with 40 cells, 12 at or above the threshold, gets 12
                                            ' / 40 = 0.3.
                                            nCount = pRowTemp.Value(nMax)
                                            If EleMin >= 0 Then
                                                nSum = pRowTemp.Value(EleMin)
                                                If nCount > 0 Then
                                                    ' use average not sum here
                                                    pFeature.Value(nSlpFldIndex) = CSng(nSum / nCount)
                                                    pFeature.Store()
                                                End If
                                            End If
                                        End If
                                        pFeature = pFeatCursor.NextFeature()
                                    Loop
                                End If
                            End If
                            pRowTemp = Nothing
                            If Not pCurTab Is Nothing Then
                                ReleaseComObject(pCurTab)
                                pCurTab = Nothing
                            End If
                            pTmpDs = pTmpRasTab
                            If Not pTmpDs Is Nothing Then
                                If pTmpDs.CanDelete() = True Then
                                    pTmpDs.Delete()
                                End If
                            End If
                            pTmpRasTab = Nothing
                        End If ' Required
                    End If

                    ' Calculate the percentage of the slope >= 30 and aspect north (300 - 60 degree)
                    AField = cApFields.GetApFieldByTagName(Me.GetConst(E_Const.SLOPEGE30NFLD))
                    ' A pSlopeGE30N passed in by the caller is used as it stands; otherwise it is
                    ' derived from the DEM's aspect and the steep flag.
                    If Not AField Is Nothing Then
                        If AField.Required = True Then
                            ''; First create the ConditionalOp Raster --> pSlopeGE30N
                            If pSlopeGE30N Is Nothing Then
                                ''compute the North aspect
                                If pSurfaceOp Is Nothing Then pSurfaceOp = New RasterSurfaceOp
                                Dim pAspectRaster As IRaster
                                ' Aspect is in degrees clockwise from north, and flat cells get
                                ' -1.
                                pAspectRaster = pSurfaceOp.Aspect(pDemRaster)
                                ' The next expression keeps these cells at 1. For the other cells
                                ' it tests whether aspect is at most 60, and the inner Con turns
                                ' negative aspects into 10000 so flat cells fail that test.
                                ' Examples: 330 gives 1, 45 gives 1, 200 gives 0, and -1 gives 0.
                                pSlopeGE30N = pRasterLogical.GreaterThanEqual(pAspectRaster, pRasterMaker.MakeConstant(300, True)) ' >= 300 --> pSlopeGE30N

                                'Note Slope is 0 - 90.  Only set to positive values.  MakeConstant has no data issues.
                                pSlopeGE30N = pRasterConditional.Con(pSlopeGE30N, pSlopeGE30N, pRasterLogical.LessThanEqual(pRasterConditional.Con(pRasterLogical.GreaterThanEqual(pAspectRaster, pRasterMaker.MakeConstant(0, True)), pAspectRaster, pRasterMaker.MakeConstant(10000, True)), pRasterMaker.MakeConstant(60, True)))
                                ' North cells take the steep flag from pSlpGE30 and all others get
                                ' 0. This needs pSlpGE30 to be set, either passed in, built in
                                ' the step above, or built here.
                                If pSlpGE30 Is Nothing Then pSlpGE30 = pRasterLogical.GreaterThanEqual(pSlpRaster, pRasterMaker.MakeConstant(demMeanSlope, True))
                                ' North cells take their 0 or 1 from pSlpGE30, and all other cells
                                ' get 0. The zonal mean is then the share of the polygon that is
                                ' both north-facing and steep. For example, 5 such cells out of 40
                                ' gives 0.125.
                                pSlopeGE30N = pRasterConditional.Con(pSlopeGE30N, pSlpGE30, pRasterMaker.MakeConstant(0, True))
                            End If
                            pTmpRasTab = pZonal.ZonalStatisticsAsTable(pTmpRasDSGeo, pSlopeGE30N, bIgnoreNoData)
                            nMin = pTmpRasTab.Fields.FindField("MEAN")
                            nMax = pTmpRasTab.Fields.FindField("COUNT")
                            EleMin = pTmpRasTab.Fields.FindField("SUM")
                            ' Both COUNT and SUM must be present before any feature is written.
                            If nMax >= 0 And EleMin >= 0 Then
                                If Not pFeatCursor Is Nothing Then ReleaseComObject(pFeatCursor)
                                pFeatCursor = pFeatureClass.Search(pQF, False)
                                pFeature = pFeatCursor.NextFeature()
                                Dim nSlpFldIndex As Integer
                                nSlpFldIndex = pFeatCursor.Fields.FindField(AField.Name)
                                Do Until pFeature Is Nothing
                                    pQFilter = New QueryFilterClass
                                    pQFilter.WhereClause = "VALUE=" & pFeature.OID
                                    If Not pCurTab Is Nothing Then ReleaseComObject(pCurTab)
                                    pCurTab = pTmpRasTab.Search(pQFilter, False)
                                    pRowTemp = pCurTab.NextRow
                                    If pRowTemp Is Nothing = False Then
                                        ' This is the same SUM / COUNT fraction as in the steep
                                        ' step, written to the north field.
                                        nCount = pRowTemp.Value(nMax)
                                        nSum = pRowTemp.Value(EleMin)
                                        ' use average not sum here
                                        pFeature.Value(nSlpFldIndex) = CSng(nSum / nCount)
                                        pFeature.Store()
                                    End If
                                    pFeature = pFeatCursor.NextFeature()
                                Loop
                            End If
                            pRowTemp = Nothing
                            If Not pCurTab Is Nothing Then
                                ReleaseComObject(pCurTab)
                                pCurTab = Nothing
                            End If
                            pTmpDs = pTmpRasTab
                            If Not pTmpDs Is Nothing Then
                                If pTmpDs.CanDelete() = True Then
                                    pTmpDs.Delete()
                                End If
                            End If
                            pTmpRasTab = Nothing
                        End If ' Required
                    End If
                End If ' required check
            End If

            ' get area of each feature (key word is SHAPE_AREA)
            AField = cApFields.GetApFieldByTagName(Me.GetConst(E_Const.AREAFLD))
            If Not AField Is Nothing Then
                If AField.Required = True Then
                    ' Area comes from a field literally named SHAPE_AREA. If the source has no
                    ' such field, the area field is left unchanged.
                    nMin = pFeatureClass.Fields.FindField("SHAPE_AREA")
                    If nMin >= 0 Then
                        If Not pFeatCursor Is Nothing Then ReleaseComObject(pFeatCursor)
                        pFeatCursor = pFeatureClass.Search(pQF, False)
                        pFeature = pFeatCursor.NextFeature()
                        Dim nAreaFldIndex As Integer
                        nAreaFldIndex = pFeatCursor.Fields.FindField(AField.Name)
                        Dim nUnit As Double
                        'assume Unit2Miles is the unit-squre for Area.
                        If Unit2Miles > 0 Then nUnit = Unit2Miles * Unit2Miles Else nUnit = 1
                        If nAreaFldIndex >= 0 Then
                            Do Until pFeature Is Nothing
                                ' Unit2Miles is squared because it scales lengths. With Unit2Miles
                                ' = 0.5, a stored area of 100 becomes 25. A factor of zero or less
                                ' falls back to 1, which keeps the raw area.
                                pFeature.Value(nAreaFldIndex) = nUnit * pFeature.Value(nMin)
                                pFeature.Store()
                                pFeature = pFeatCursor.NextFeature()
                            Loop
                        End If
                    End If
                End If
            End If
            ' This is the only place the result becomes True. The GoTo lands on the label at the
            ' end of the Try, so the Catch is skipped and Finally still runs.
            ExtParametersByLaye = True
            GoTo lrtBox

lrtBox:

        Catch ex As Exception
            ' The early exits never throw, so a message is built only for errors raised during the
            ' work.
            If i = 0 Then
                ' &H80004005 is the generic COM failure code (E_FAIL). For that code the message
                ' points the user to a read-only DEM.
                If Err.Number = &H80004005 Then
                    StrErr = "Please make sure the elevation DEM is not read only." & vbCrLf & ex.Message
                Else
                    StrErr = "From ExParametersByLayer: " & ex.ToString
                End If
            End If

            ' Any thrown error ends the call with False, even if the elevation loop had already
            ' set True.
            ExtParametersByLaye = False
        Finally
            If Not pRasterAnalysisEnv Is Nothing Then
                pRasterAnalysisEnv.Reset()
            End If

            pFeatLayerDesc = Nothing
            pExtractRaster = Nothing
            pTmpRasDSGeo = Nothing
            pTmpDs = Nothing
            pFeature = Nothing
            If Not pFeatCursor Is Nothing Then
                ReleaseComObject(pFeatCursor)
                pFeatCursor = Nothing
            End If
            pRasterConditional = Nothing
            pRasterLogical = Nothing
            pZonal = Nothing
            pRasterMaker = Nothing
            pSurfaceOp = Nothing
            pTmpRasTab = Nothing
            pQFilter = Nothing
            pRowTemp = Nothing
            If Not pCurTab Is Nothing Then
                ReleaseComObject(pCurTab)
                pCurTab = Nothing
            End If
            pRasterConversionOp = Nothing
            ' The temporary grid grd00 is deleted on every exit, success or failure, when the
            ' dataset allows it. If it stays, the next run tries to remove it again at the lookup
            ' above.
            If Not pTmpRasDS Is Nothing Then
                pTmpDs = pTmpRasDS
                If pTmpDs.CanDelete = True Then
                    pTmpDs.Delete()
                End If
            End If
            pTmpRasDS = Nothing
            cws = Nothing
            AField = Nothing
            pRasterAnalysisEnv = Nothing
            ' Clearing this ByRef argument leaves the caller's variable as Nothing after the call,
            ' even if a raster was passed in.
            pSlopeGE30N = Nothing

        End Try
    End Function

    ''' <summary>
    ''' dSupportingData must be supplied, because its entries are read before any other check;
    ''' without it the Catch block adds the exception to strMsg. dWshParams is also required. The
    ''' result is True once the write-back step is reached, even when ExtParametersByPolyG returns
    ''' False and nothing is written.
    ''' </summary>
    Public Function ExtParametersByFeatureG(ByRef pFeature As IFeature, ByRef pZonalRaster As IRaster, ByRef cApFields As ApFields, Optional ByRef strMsg As String = "", _
                    Optional ByRef dWshParams As dCollection = Nothing, Optional ByRef dSupportingData As dCollection = Nothing, _
                    Optional ByRef messages As ESRI.ArcGIS.Geodatabase.IGPMessages = Nothing, _
                    Optional ByRef pTmpWKS As ESRI.ArcGIS.Geodatabase.IWorkspace = Nothing, Optional tempwshrasterfullpath As String = "") As Boolean
        Dim i As Short
        Dim pProgmgr As New ApUtilsGen
        Dim AField As ApField
        Dim IsSG As Boolean
        Try
            ExtParametersByFeatureG = False

            i = 0

            ' ShapeCopy returns a separate geometry, so projecting it leaves the stored shape
            ' unchanged. A feature with no shape returns False without a message.
            Dim pInPolygon As IPolygon = pFeature.ShapeCopy
            If pInPolygon Is Nothing Then
                i = 1
                GoTo lrtBox
            End If

            ' If there is no LOCALPROJECTION entry, the polygon is used in its own coordinates.
            ' Otherwise it is projected with the named transformation, which is empty when none is
            ' given.
            Dim pPL As ISpatialReference2 = dSupportingData.GetValue("LOCALPROJECTION")
            Dim pPolygon As IPolygon
            Dim sTransformation As String = dSupportingData.GetValueString("GeoTransformationArea", "")
            If Not pPL Is Nothing Then
                pPolygon = ESRI.PRIREFEN.ApHydro.GeometryHelper.projectGeo(pInPolygon, pPL, sTransformation, "")
            Else
                pPolygon = pInPolygon
            End If

            ' A missing dWshParams adds a note to strMsg and returns False before any computation.
            If dWshParams Is Nothing Then
                strMsg = strMsg & "|dWshParams is needed."
                i = 1
                GoTo lrtBox
            End If
            ' Results are read back from cApFields below. The code uses each ApField's Value, and
            ' for fields with a DerivedParams layer it uses the Values of that layer's fields.
            IsSG = ExtParametersByPolyG(pPolygon, pZonalRaster, cApFields, strMsg, dWshParams, dSupportingData, messages, pTmpWKS, tempwshrasterfullpath)

            ' save the values from ExtParametersByPolyG to the feature.
            If IsSG Then
                Dim bUpdated As Boolean = False
                For Each AField In cApFields.Values
                    Dim newField As Boolean = False
                    If AField.Required Then
                        If Not AField.ApLayers Is Nothing Then
                            ' Fields that have a DerivedParams layer are written through that
                            ' layer's own fields. Each is matched to a feature field by name first
                            ' and then by alias.
                            If AField.ApLayers.GetApLayerByTagName("DerivedParams") IsNot Nothing Then
                                Dim fd As ApFields = AField.ApLayers.GetApLayerByTagName("DerivedParams").Fields
                                If Not fd Is Nothing Then
                                    For Each index As ApField In fd.Values
                                        Dim found As Integer = pFeature.Fields.FindField(index.Name)
                                        If found < 0 Then found = pFeature.Fields.FindField(index.AliasName) 'Correct the Alias Name with the correct Name of the field if necessary.
                                        If found >= 0 Then
                                            bUpdated = True
                                            newField = True
                                            ' A blank value writes a null and marks that derived
                                            ' field as not required. The change stays on the
                                            ' ApField object, so it persists in cApFields after
                                            ' this call. Other values are written as text.
                                            If Trim(index.Value & "") = "" Then
                                                index.Required = False
                                                pFeature.Value(found) = System.DBNull.Value
                                            Else
                                                pFeature.Value(found) = index.Value & ""
                                            End If
                                        End If
                                    Next
                                End If
                            End If
                        End If
                        ' The field writes its own value only when none of its derived fields
                        ' matched a feature field.
                        If Not newField Then
                            ' The FindField result is cached on the ApField, so later calls skip
                            ' the lookup. A result of -1 is looked up again each time.
                            If AField.index < 0 Then AField.index = pFeature.Fields.FindField(AField.Name)
                            ' The test is greater than 0, so a field at position 0 is never
                            ' written.
                            If AField.index > 0 Then
                                bUpdated = True
                                If Trim(AField.Value & "") <> "" Then
                                    pFeature.Value(AField.index) = AField.Value & ""
                                Else
                                    pFeature.Value(AField.index) = System.DBNull.Value
                                End If
                            End If
                        End If
                    End If
                Next
                ' Each feature is stored once, and only if at least one field was assigned.
                If bUpdated Then
                    pFeature.Store()
                End If
            End If

            ' This is also reached when ExtParametersByPolyG returned False.
            ExtParametersByFeatureG = True
            GoTo lrtBox

lrtBox:
        Catch ex As Exception
            ' The exception text is appended to strMsg along with a hint about a read-only zonal
            ' raster.
            If i = 0 Then
                strMsg = strMsg & ex.ToString & vbCrLf & " Please make sure the zonal raster is not read only."
            End If

            ExtParametersByFeatureG = False
        End Try
    End Function

End Class
