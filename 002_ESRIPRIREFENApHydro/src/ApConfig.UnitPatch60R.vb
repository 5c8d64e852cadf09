' Searches for the grid offset that fits the most circular unit patches inside a functional patch
' area, then builds a combined "Best" patch layer from the result. The fit grid is first clipped
' to the unit layer. Then, for each pair of row and column offsets, circles are built and scored
' against that clipped raster with zonal statistics, and each circle is flagged valid when its sum
' reaches a threshold. The offset layer with the most valid circles, ties broken by the larger
' sum, is copied to the Best layer. Valid circles from the other layers that are disjoint from its
' valid area are then appended, and a summary table records one row per layer plus the Best total.
Option Strict Off
Imports System.Collections.Generic
Imports System.Runtime.InteropServices
Imports System.Diagnostics
Imports System.Math
Imports System.Environment
Imports System.Convert

Imports ESRI.ArcGIS.Common
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geoprocessor
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.AnalysisTools
Imports ESRI.ArcGIS.SpatialAnalystTools
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.DataManagementTools
Imports ESRI.ArcGIS.Geoprocessing

Imports VB = Microsoft.VisualBasic
Imports SDF2XML

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApMedShd

Partial Public Class ApConfig
    Inherits ApConfigWork

    ''' <summary>
    ''' Returns the Best feature class, or Nothing if no layer was ranked or a failure came first.
    ''' dR feeds both the step size and the output names, nSteps + 1 offsets are tried per axis, and
    ''' dLevel is the validity threshold, which only takes effect when it is greater than zero. The
    ''' geoprocessor's AddOutputsToMap, OverwriteOutput and SnapRaster values are saved on entry and
    ''' put back in the outer Finally, so the caller's settings survive both success and failure.
    ''' </summary>
    Public Shared Function DoUnitPatch60R_ORG(ByVal cApLayers As ApLayers, ByVal dR As Double, ByVal nSteps As Double, ByVal dLevel As Double, ByVal nCircels As Integer, Optional ByVal debugLevel As Integer = 15) As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim bAddOutputsToMap, bOverwriteOutput As Boolean
        Dim k As Integer = 0

        Dim pGeoProcessor As ESRI.ArcGIS.Geoprocessing.IGeoProcessor
        Dim pGPUtils As ESRI.ArcGIS.Geoprocessing.IGPUtilities2
        Dim pMouseCursor As ESRI.ArcGIS.Framework.IMouseCursor
        Dim pFLayers As List(Of IFeatureLayer)

        ' dtStart times the whole run for the closing message; dt is reset after every progress
        ' message, so each message reports only the time since the previous one.
        Dim dtStart, dt As Long
        dtStart = System.DateTime.Now.Ticks
        dt = System.DateTime.Now.Ticks

        Dim nCount As Integer = 0

        Dim cntr As Double = 0
        Dim cntc As Double = 0

        Dim rr As Integer

        Dim sMsg As String
        Dim sSnapRaster As String

        Dim nCount_valid_max As Integer
        Dim dValue_sum_max As Double

        ' statistic starts as "SUM" and may be replaced by "SUM_" or a field the user picks;
        ' because it is never reset, that choice carries over to every later offset.
        Dim statistic, statistic_In As String
        '----function
        statistic = "SUM"
        ' Starting at the smallest possible values means the first layer that reaches the ranking
        ' always becomes the best candidate, even when it has zero valid circles.
        nCount_valid_max = Integer.MinValue
        dValue_sum_max = Double.MinValue
        ' Python code block for CalculateField: IsOK returns 1 when val >= level and 0 otherwise.
        ' With level 5, a sum of 5 or 7 gives 1 and a sum of 4.9 gives 0.
        statistic_In = "def IsOK(val, level):"
        statistic_In &= vbCrLf & Space(4) & "i = 0"
        statistic_In &= vbCrLf & Space(4) & "if(val>=level):"
        statistic_In &= vbCrLf & Space(8) & "i = 1"
        statistic_In &= vbCrLf & Space(4) & "else:"
        statistic_In &= vbCrLf & Space(8) & "i = 0"
        statistic_In &= vbCrLf & Space(4) & "return i"

        Dim pFLayer As IFeatureLayer
        Dim pFL As IFeatureLayer
        Dim pFL_Center As IFeatureLayer
        Dim pFLBest As IFeatureLayer

        Dim pFC As IFeatureClass
        Dim pFC_Center As IFeatureClass
        Dim pFC_Valid As IFeatureClass
        Dim pFC_Best As IFeatureClass

        Dim pTbl_Zonal As ITable
        Dim pFeatCur As IFeatureCursor
        Dim pFeatCur_Other As IFeatureCursor

        Dim pWorkspace_EFM As IWorkspace

        Dim sFieldName As String
        Dim pSpatialRef As ISpatialReference

        Dim pMap As IMap

        Try
            pMouseCursor = New ESRI.ArcGIS.Framework.MouseCursor
            pMouseCursor.SetCursor(2)

            pFLayers = New List(Of IFeatureLayer)

            pGPUtils = New ESRI.ArcGIS.Geoprocessing.GPUtilities
            pGeoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessor
            ' The current settings are captured here so the Finally block can restore exactly what
            ' the caller had.
            bAddOutputsToMap = pGeoProcessor.AddOutputsToMap
            bOverwriteOutput = pGeoProcessor.OverwriteOutput
            sSnapRaster = CStr(pGeoProcessor.GetEnvironmentValue("SnapRaster"))
            pGeoProcessor.AddOutputsToMap = False
            ' OverwriteOutput lets repeated runs replace the scratch raster, the summary table and
            ' the per-offset outputs that have the same names.
            pGeoProcessor.OverwriteOutput = True

            ' All three layers are found by tag. The EFM layer supplies the map name, the output
            ' workspace and the field template; the functional patch layer is the analysis mask;
            ' the fit grid is both the source raster and the snap raster.
            Dim pCP_LayersEFM As ApLayer = cApLayers.GetApLayerByTagName(LN_EFMHD)
            Dim pCP_LayersPI_unit As ApLayer = cApLayers.GetApLayerByTagName(LN_FUNCTIONALPATCH)
            Dim pCP_LayersPI_fitG As ApLayer = cApLayers.GetApLayerByTagName(LN_FITGRID)

            Dim sMapName As String = pCP_LayersEFM.Name

            Dim pFLayer_unit As IFeatureLayer = pCP_LayersPI_unit.pLayer

            pFC = pFLayer_unit.FeatureClass
            Dim pGeoDataset As IGeoDataset
            pGeoDataset = CType(pFC, IGeoDataset)
            pSpatialRef = pGeoDataset.SpatialReference
            Dim pGeoFeatureLayer As IGeoFeatureLayer
            Dim nHydroIDField As Integer = pFC.Fields.FindField("HYDROID")

            '--extract unit analysis area
            pGeoProcessor.SetEnvironmentValue("SnapRaster", pCP_LayersPI_fitG.FullDataPathFC)

            ' AddOutputsToMap is switched on only for ExtractByMask, so the clipped raster shows
            ' in the map; it is switched off again straight after.
            pGeoProcessor.AddOutputsToMap = True
            ' The clipped raster lives in the scratch workspace, and every zonal statistics run
            ' below reads from this single path.
            Dim outRaster As String = "%scratchworkspace%\FitGrd"

            Dim aValues As VarArray
            aValues = New VarArray
            aValues.Add(pCP_LayersPI_fitG.FullDataPathFC)
            aValues.Add(pFLayer_unit)
            aValues.Add(outRaster)
            pGeoProcessor.Execute("ExtractByMask", aValues, Nothing)

            pGeoProcessor.AddOutputsToMap = False

            ' Center point feature classes are created in this workspace, which is opened from the
            ' EFM layer's target location.
            pWorkspace_EFM = pApProgMgr.pUtils.OpenFeatureWorkspace(pCP_LayersEFM.TargetLocation)

            ' An existing map with the EFM layer's name is reused and made the active view;
            ' otherwise a new map is created, so all the layers below go into that one map.
            pMap = pApProgMgr.pUtils.GetMapByName(pApProgMgr.pMxDoc, sMapName)
            If pMap Is Nothing Then
                pMap = pApProgMgr.pUtils.CreateMap(pApProgMgr.pMxDoc, sMapName, True, "")
            Else
                pApProgMgr.pMxDoc.ActiveView = CType(pMap, IActiveView)
            End If

            pMap.AddLayer(CType(pFLayer_unit, ILayer))
            pMap.AddLayer(pCP_LayersPI_fitG.pLayer)

            pCP_LayersEFM.TargetDataset = pCP_LayersEFM.Name
            Dim sDir As String
            ' sDir, built from FullDataPath, holds the circle, Best and dissolved outputs, while
            ' sDirOth, built from TargetLocation, holds the summary and zonal tables. Both get a
            ' trailing backslash so names can be appended directly.
            sDir = IIf(pCP_LayersEFM.FullDataPath.EndsWith("\"), (pCP_LayersEFM.FullDataPath), (pCP_LayersEFM.FullDataPath & "\"))

            Dim sDirOth As String
            sDirOth = IIf(pCP_LayersEFM.TargetLocation.EndsWith("\"), (pCP_LayersEFM.TargetLocation), (pCP_LayersEFM.TargetLocation & "\"))

            Dim sTbl_Summary As String
            sTbl_Summary = sDirOth & sMapName & "_Summary"

            Dim sOut_Center_S, sOut_Circle_S As String
            Dim sSuffix, sOutTbl_S, sOutTbl As String

            '-----Create summary table 
            sMsg = "Construct " & sMapName & "_Summary table. dt=" & ApConfigBasic.GetDSMsg(dt, -1, 10000000, "0.00", "s")

            SetMsg(sMsg)
            dt = System.DateTime.Now.Ticks


            aValues = New VarArray
            aValues.Add(pCP_LayersEFM.TargetLocation)
            aValues.Add(sMapName & "_Summary")
            ' The summary table is created in TargetLocation and then gets three fields: layer
            ' name (text, 80), valid count (long) and ValueSum (double), all nullable.
            pGeoProcessor.Execute("CreateTable_management", aValues, Nothing)

            aValues = New VarArray
            aValues.Add(sTbl_Summary)
            aValues.Add(FN_LayerName)
            aValues.Add("TEXT")
            aValues.Add("")
            aValues.Add("")
            aValues.Add("80")
            aValues.Add("")
            aValues.Add("NULLABLE")
            aValues.Add("")
            pGeoProcessor.Execute("AddField_management", aValues, Nothing)

            aValues = New VarArray
            aValues.Add(sTbl_Summary)
            aValues.Add(FN_ValidCount)
            aValues.Add("LONG")
            aValues.Add("")
            aValues.Add("")
            aValues.Add("")
            aValues.Add("")
            aValues.Add("NULLABLE")
            aValues.Add("")
            pGeoProcessor.Execute("AddField_management", aValues, Nothing)

            aValues = New VarArray
            aValues.Add(sTbl_Summary)
            aValues.Add("ValueSum")
            aValues.Add("DOUBLE")
            aValues.Add("")
            aValues.Add("")
            aValues.Add("")
            aValues.Add("")
            aValues.Add("NULLABLE")
            aValues.Add("")
            pGeoProcessor.Execute("AddField_management", aValues, Nothing)

            ' If the table cannot be opened, pTbl stays Nothing. The offset loop still runs, but
            ' ranking and the Best layer are skipped and a failure message is shown instead.
            Dim pTbl As ITable = TryToOpenTableFromString(sTbl_Summary, Nothing)


            Dim pStTableColl As ESRI.ArcGIS.Carto.ITableCollection
            ' Adding the table through the map's ITableCollection makes it visible in the map's
            ' table list.
            pStTableColl = pMap

            pStTableColl.AddTable(pTbl)

            Dim step_dist As Integer
            ' step_dist is an Integer, so the quotient is rounded on assignment. With dR = 100 and
            ' nSteps = 3 it is 25 and offsets 0, 25, 50 and 75 are tried. With dR = 10 and nSteps
            ' = 3, the quotient 2.5 rounds to 2.
            step_dist = dR / (nSteps + 1)
            ' The nested loops try every row and column offset pair, which is (nSteps + 1) squared
            ' layers: 16 for nSteps = 3.
            For rr = 0 To nSteps Step 1
                cntr = rr * step_dist
                For j = 0 To nSteps Step 1
                    cntc = j * step_dist
                    ' Example names: with dR = 100, a row offset of 25 and a column offset of 50,
                    ' the suffix is "100_25_50", giving "<map>_Center_100_25_50",
                    ' "<map>_Circle_100_25_50" and "<map>_TBL_100_25_50".
                    sSuffix = dR & "_" & cntr & "_" & cntc
                    sOut_Center_S = sMapName & "_Center_" & sSuffix
                    sOut_Circle_S = sMapName & "_Circle_" & sSuffix
                    sOutTbl_S = sMapName & "_TBL_" & sSuffix
                    sMsg = "Construct " & sOut_Center_S & "... " & ApConfigBasic.GetDSMsg(dt, -1, 10000000, "0.00", "s")
                    SetMsg(sMsg)
                    dt = System.DateTime.Now.Ticks
                    Try
                        ' Clearing pFL first means that if this offset fails before its circle
                        ' layer exists, the Catch removes nothing from pFLayers.
                        pFL = Nothing
                        pMouseCursor.SetCursor(2)

                        ' A point-layer description named after this offset is built from the EFM
                        ' layer's fields and target, then passed to the layer factory to create
                        ' the center feature class.
                        Dim pApLayer_unitChecked As New ApLayer
                        pApLayer_unitChecked.TagName = sOut_Center_S
                        pApLayer_unitChecked.Name = sOut_Center_S
                        pApLayer_unitChecked.LayerType = ApLayer.ApLayerType.FeatureLayer
                        pApLayer_unitChecked.ShapeType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint
                        pApLayer_unitChecked.CanCreate = ApLayer.ApLayerCreation.Optional_

                        With pApLayer_unitChecked
                            .Fields = pCP_LayersEFM.Fields
                            .TargetLocation = pCP_LayersEFM.TargetLocation
                            .TargetDataset = pCP_LayersEFM.TargetDataset

                        End With
                        pApProgMgr.pUtils.CreateFeatureLayerFromApLayer(pApLayer_unitChecked, pWorkspace_EFM, pFC.OIDFieldName, pFC.ShapeFieldName, pSpatialRef, Nothing, Nothing, Nothing, "", 0, False)
                        pFLayer = pApLayer_unitChecked.pLayer
                        pFC_Center = pFLayer.FeatureClass

                        ' ConstructCirclesDXDY receives the unit layer, the empty center class,
                        ' the radius, both offsets, the threshold and the circle output path. It
                        ' returns the circle feature class that the rest of this iteration scores.
                        pFC_Valid = ConstructCirclesDXDY(pFLayer_unit, pFC_Center, dR, cntr, cntc, dLevel, sDir & sOut_Circle_S, nCount, debugLevel, Nothing, Nothing)
                        ' The center and circle layers are added to the map but hidden; the circle
                        ' layer must be in the map because CalculateField below refers to it by
                        ' its layer name.
                        pFL_Center = New FeatureLayer
                        pFL_Center.FeatureClass = pFC_Center
                        pFL_Center.Name = pFC_Center.AliasName
                        pMap.AddLayer(pFL_Center)
                        pFL_Center.Visible = False

                        pFL = New FeatureLayer
                        pFL.FeatureClass = pFC_Valid
                        pFL.Name = pFC_Valid.AliasName
                        pMap.AddLayer(pFL)
                        pFL.Visible = False

                        ' Every offset layer that gets this far is kept here, unless a later step
                        ' fails. Both the ranking pass and the merge pass go through this list in
                        ' loop order.
                        pFLayers.Add(pFL)


                        sMsg = nCount & " circle polygons are created and saved to " & s & ". Getting Zonal Values.... dt=" & ApConfigBasic.GetDSMsg(dt, -1, 10000000, "0.00", "s")

                        SetMsg(sMsg)
                        dt = System.DateTime.Now.Ticks

                        sOutTbl = sDirOth & sOutTbl_S

                        ' Zonal statistics uses the circles' OID field as the zone, so each output
                        ' row describes one circle. "DATA" leaves NoData cells out of the
                        ' statistics.
                        aValues = New VarArray
                        aValues.Add(sDir & sOut_Circle_S)
                        aValues.Add(pFC_Valid.OIDFieldName)
                        aValues.Add(outRaster)
                        aValues.Add(sOutTbl)
                        aValues.Add("DATA")
                        pGeoProcessor.AddOutputsToMap = False
                        pGeoProcessor.Execute("ZonalStatisticsAsTable_sa", aValues, Nothing)

                        '-------------------------------------------------------

                        sMsg = "Done with ZonalStatistics. Updating ValueSum, IsValid fields on " & nCount & " features. dt = " & ApConfigBasic.GetDSMsg(dt, -1, 10000000, "0.00", "s")
                        SetMsg(sMsg)
                        dt = System.DateTime.Now.Ticks

                        pMouseCursor.SetCursor(2)

                        ' The zonal table is opened from its path so its fields can be checked and
                        ' it can be joined to the circle layer.
                        pTbl_Zonal = TryToOpenTableFromString(sOutTbl, pGPUtils)

                        ' The sum column is looked up first as "SUM" and then as "SUM_". If
                        ' neither exists, the user picks a numeric field from a list.
                        If Not pTbl_Zonal.Fields.FindField(statistic) > -1 Then
                            statistic = "SUM_"
                            If Not pTbl_Zonal.Fields.FindField(statistic) > -1 Then
                                Dim nSt As Integer = 0 'selected 

                                Dim pField As IField

                                Dim pListDlg As IListDialog
                                pListDlg = New ListDialog
                                Dim arrHabitat_N(-1) As String

                                ' Only Double, Single, Integer and SmallInteger fields are
                                ' offered; every other type is skipped. arrHabitat_N and the
                                ' dialog entries are filled in the same order, so the dialog's
                                ' Choice index matches the array index.
                                For k = 0 To pTbl_Zonal.Fields.FieldCount - 1
                                    pField = pTbl_Zonal.Fields.Field(k)

                                    If pField.Type = esriFieldType.esriFieldTypeDouble OrElse _
                                        pField.Type = esriFieldType.esriFieldTypeSingle _
                                        Then

                                    ElseIf pField.Type <> esriFieldType.esriFieldTypeInteger AndAlso _
                                        pField.Type <> esriFieldType.esriFieldTypeSmallInteger Then

                                        Continue For
                                    End If
                                    ReDim Preserve arrHabitat_N(0 To nSt)
                                    arrHabitat_N(nSt) = pField.Name
                                    pListDlg.AddString(pField.Name)
                                    nSt += 1
                                Next
                                ' If the dialog is cancelled, statistic keeps "SUM_", and the
                                ' field calculation that uses it is left to fail inside this
                                ' iteration's Try.
                                If pListDlg.DoModal("Select a field", 0, pApProgMgr.pApp.hWnd) = True Then statistic = arrHabitat_N(pListDlg.Choice)
                            End If
                        End If
                        pGeoFeatureLayer = pFL

                        Dim pDestinationTable As ITable = pTbl_Zonal

                        Dim DestinationKeyField As String
                        DestinationKeyField = pFC_Valid.OIDFieldName

                        Dim SourceKeyField As String
                        ' The join matches the circle layer's OID field with the zonal table field
                        ' named after that OID field plus "_1".
                        SourceKeyField = pFC_Valid.OIDFieldName & "_1"

                        JoinTableToLayer(pGeoFeatureLayer, pDestinationTable, DestinationKeyField, SourceKeyField, Nothing)

                        Dim sSQLStr As String

                        ' The Python expression reads the joined column as "!<zonal table
                        ' name>.<statistic>!", and the target field is qualified with the circle
                        ' class alias, because joined fields carry their table prefix.
                        sSQLStr = "!" & sOutTbl_S & "." & statistic & "!"

                        sFieldName = pFC_Valid.AliasName & ".ValueSum"

                        aValues = New VarArray
                        aValues.Add(pFL.Name)
                        aValues.Add(sFieldName)
                        aValues.Add(sSQLStr)
                        aValues.Add("PYTHON")
                        pGeoProcessor.Execute("CalculateField_management", aValues, Nothing)

                        pMouseCursor.SetCursor(2)

                        sMsg = "ValueSum field values are calculated. dt=" & ApConfigBasic.GetDSMsg(dt, -1, 10000000, "0.00", "s")
                        SetMsg(sMsg)
                        dt = System.DateTime.Now.Ticks

                        Dim sValueField, sField_CL As String
                        sValueField = sFieldName
                        ' IsValid is only calculated when dLevel > 0. Ranking and merging select
                        ' "IsValid=1", so with no threshold they depend on whatever IsValid
                        ' already holds.
                        If dLevel > 0 Then
                            sField_CL = pFC_Valid.AliasName & ".IsValid"

                            aValues = New VarArray
                            aValues.Add(pFL.Name)
                            aValues.Add(sField_CL)
                            ' Invariant culture keeps the decimal point in the Python expression:
                            ' 2.5 is written "2.5", never "2,5", whatever the system locale.
                            aValues.Add("IsOK(!" & sValueField & "!," & dLevel.ToString(System.Globalization.CultureInfo.InvariantCulture) & ")")
                            aValues.Add("Python")
                            aValues.Add(statistic_In)
                            pGeoProcessor.Execute("CalculateField_management", aValues, Nothing)

                            pMouseCursor.SetCursor(2)

                            sMsg = "IsValid field values are calculated. dt=" & ApConfigBasic.GetDSMsg(dt, -1, 10000000, "0.00", "s")
                            SetMsg(sMsg)
                            dt = System.DateTime.Now.Ticks
                        End If

                        '-------------------------------------------------------------------

                    Catch ex As Exception
                        ' A failed offset is dropped from the list, so only fully scored layers
                        ' are ranked and merged.
                        pFLayers.Remove(pFL)

                    Finally
                        Try
                            ' The join is removed and the zonal table deleted whether or not the
                            ' iteration succeeded; the inner Catch ignores any error here, so
                            ' cleanup problems never stop the loop.
                            Dim d As IDataset = pTbl_Zonal
                            aValues = New VarArray
                            aValues.Add(pFL.Name)
                            aValues.Add(d.Name)
                            pGeoProcessor.Execute("RemoveJoin_Management", aValues, Nothing)

                            If d.CanDelete = True Then
                                d.Delete()
                            End If
                            pMouseCursor.SetCursor(2)

                            sMsg = "RemoveJoin_Management(" & pFL.Name & "," & d.Name & ") . dt=" & ApConfigBasic.GetDSMsg(dt, -1, 10000000, "0.00", "s")
                            SetMsg(sMsg)
                            dt = System.DateTime.Now.Ticks
                        Catch ex As Exception

                        End Try
                    End Try

                Next
            Next

            ' Ranking needs the summary table; without it, the Best layer is not built and only a
            ' failure message is shown.
            If Not pTbl Is Nothing Then


                Dim rowBuf As IRow
                Dim nFCField_valid As Integer
                Dim nFCField_valueSum As Integer
                Dim nFCField_LN As Integer

                Dim cursor_Rslt As ICursor

                Dim pFLayerCustom As IFeatureLayer
                Dim pQf As IQueryFilter
                Dim pFeature As IFeature

                Try


                    ' An edit session is opened on the summary table so rows can be stored; it is
                    ' closed in the Finally below without saving through that call.
                    pGPUtils.SetupEditSession(pTbl)

                    nFCField_valid = pTbl.Fields.FindField(FN_ValidCount)
                    nFCField_valueSum = pTbl.Fields.FindField("ValueSum")
                    nFCField_LN = pTbl.Fields.FindField(FN_LayerName)

                    cursor_Rslt = pTbl.Search(Nothing, False)

                    Dim nCount_valid As Integer
                    Dim dValue_sum As Double
                    Dim dValue As Double
                    ' pFLayers holds layers in loop order, so the ranking runs in the same
                    ' row-then-column order as the offsets were tried.
                    For Each pFLayerCustom In pFLayers
                        Try
                            pFC = pFLayerCustom.FeatureClass
                            Dim nValue_sum As Integer = pFC.Fields.FindField("ValueSum")
                            Dim pQueryFilter As IQueryFilter
                            pQueryFilter = New QueryFilter
                            ' Only circles flagged valid are counted and summed for each layer.
                            pQueryFilter.WhereClause = "IsValid=1"
                            pQf = pQueryFilter

                            pFeatCur = pFC.Search(pQf, False)
                            pFeature = pFeatCur.NextFeature
                            dValue_sum = 0
                            nCount_valid = 0
                            Do Until pFeature Is Nothing
                                Try
                                    ' A feature whose ValueSum cannot be read as a Double, such as
                                    ' a null value, is skipped entirely, so it adds to neither the
                                    ' count nor the sum.
                                    dValue = pFeature.Value(nValue_sum)
                                    dValue_sum += dValue
                                    nCount_valid += 1
                                Catch ex As Exception

                                End Try
                                pFeature = pFeatCur.NextFeature
                            Loop

                            ' Most valid circles wins, and a tie goes to the larger sum. Example:
                            ' A has 10 valid with sum 50, B has 12 with sum 40, C has 12 with sum
                            ' 45, so C is chosen. Because the comparisons are strict, a full tie
                            ' keeps the earlier layer.
                            If nCount_valid > nCount_valid_max Then
                                nCount_valid_max = nCount_valid
                                dValue_sum_max = dValue_sum
                                pFLBest = pFLayerCustom
                            ElseIf nCount_valid = nCount_valid_max Then
                                If dValue_sum > dValue_sum_max Then
                                    dValue_sum_max = dValue_sum
                                    pFLBest = pFLayerCustom
                                End If
                            End If

                            ' Each ranked layer gets one summary row with its alias, valid count
                            ' and sum; a layer that throws during counting gets no row.
                            rowBuf = pTbl.CreateRow
                            rowBuf.Value(nFCField_LN) = pFC.AliasName
                            rowBuf.Value(nFCField_valid) = nCount_valid
                            rowBuf.Value(nFCField_valueSum) = dValue_sum
                            rowBuf.Store()
                            pMouseCursor.SetCursor(2)
                        Catch ex As Exception

                        Finally
                            ' Each cursor is released right after its layer is counted, so open
                            ' cursors do not build up over many offsets.
                            If Not pFeatCur Is Nothing Then
                                Marshal.ReleaseComObject(pFeatCur)
                                pFeatCur = Nothing
                            End If

                        End Try
                    Next
                Catch ex As Exception

                Finally
                    If Not cursor_Rslt Is Nothing Then
                        Marshal.ReleaseComObject(cursor_Rslt)
                        cursor_Rslt = Nothing
                    End If

                    If Not pGPUtils Is Nothing Then
                        pGPUtils.CleanupEditSession(False)
                    End If
                End Try

                ' The Best layer is only built when at least one layer was ranked.
                If Not pFLBest Is Nothing Then
                    Dim sBestName As String
                    ' Example: map "Hydro" with dR = 100 gives "Hydro_100_Best" in sDir, so runs
                    ' with different radii write to different outputs.
                    sBestName = sMapName & "_" & dR & "_Best"

                    sMsg = "Constructing " & sBestName & " layer from " & pFLBest.Name & " dt=" & ApConfigBasic.GetDSMsg(dt, -1, 10000000, "0.00", "s")
                    SetMsg(sMsg)
                    dt = System.DateTime.Now.Ticks

                    pGeoProcessor.AddOutputsToMap = True

                    aValues = New VarArray
                    aValues.Add(pFLBest)
                    aValues.Add(sDir & sBestName)
                    ' The winning layer's features are copied to the Best class, and the Best
                    ' class then gets a layer name field filled with the winner's name as a quoted
                    ' Python string literal.
                    pGeoProcessor.Execute("CopyFeatures_management", aValues, Nothing)

                    aValues = New VarArray
                    aValues.Add(sDir & sBestName)
                    aValues.Add(FN_LayerName)
                    aValues.Add("TEXT")
                    aValues.Add("")
                    aValues.Add("")
                    aValues.Add("80")
                    aValues.Add("")
                    aValues.Add("NULLABLE")
                    aValues.Add("")
                    pGeoProcessor.Execute("AddField_management", aValues, Nothing)

                    aValues = New VarArray
                    aValues.Add(sDir & sBestName)
                    aValues.Add(FN_LayerName)
                    aValues.Add("""" & pFLBest.Name & """")
                    aValues.Add("PYTHON")
                    pGeoProcessor.Execute("CalculateField_management", aValues, Nothing)

                    sMsg = "Done, constructing " & sBestName & " layer from " & pFLBest.Name & ". dt=" & ApConfigBasic.GetDSMsg(dt, -1, 10000000, "0.00", "s")
                    SetMsg(sMsg)
                    dt = System.DateTime.Now.Ticks

                    pGeoProcessor.AddOutputsToMap = False

                    '-----remove features without values
                    Dim sLayerNull As String
                    sLayerNull = "FLWithNullData"
                    ' sMsg is reused here as the where clause: features from the copy that have no
                    ' ValueSum are selected through a temporary layer and deleted.
                    sMsg = "ValueSum is NULL"

                    aValues = New VarArray
                    aValues.Add(sDir & sBestName)
                    aValues.Add(sLayerNull)
                    aValues.Add(sMsg)
                    pGeoProcessor.Execute("MakeFeatureLayer_management", aValues, Nothing)

                    aValues = New VarArray
                    aValues.Add(sLayerNull)
                    pGeoProcessor.Execute("DeleteFeatures_Management", aValues, Nothing)

                    pMouseCursor.SetCursor(2)

                    ' If the Best class cannot be reopened, nothing more is merged and no Best
                    ' summary row is written.
                    pFC_Best = TryToOpenFeatureClassFromString(sDir & sBestName, pGPUtils)
                    If Not pFC_Best Is Nothing Then
                        Dim sDissolved As String
                        ' The winning layer is dissolved on its IsValid field into the scratch
                        ' workspace, so all valid circles become one polygon and all invalid
                        ' circles another.
                        sDissolved = "%scratchworkspace%\" & pFLBest.Name & "_Dsld"

                        aValues = New VarArray
                        aValues.Add(pFLBest)
                        aValues.Add(sDissolved)
                        aValues.Add(FN_IsValid)
                        pGeoProcessor.Execute("Dissolve_management", aValues, Nothing)

                        Dim nAdded As Integer
                        Dim nFld_LN, nFld_ValueSum As Integer
                        Dim pFC_Dissolved As IFeatureClass
                        Dim pFeature_Other, pFeature_New As IFeature
                        Dim pPoly, pPolyValid As IPolygon
                        Dim pRelOp As IRelationalOperator
                        Dim pQueryFilter_Best As IQueryFilter

                        nAdded = 0
                        Try
                            nFld_LN = pFC_Best.Fields.FindField(FN_LayerName)
                            nFld_ValueSum = pFC_Best.Fields.FindField("ValueSum")

                            pFC_Dissolved = TryToOpenFeatureClassFromString(sDissolved, pGPUtils)
                            ' The dissolved field may keep the plain name or carry the layer-name
                            ' prefix from a join, so the filter uses whichever form is present.
                            If pFC_Dissolved.Fields.FindField(FN_IsValid) >= 0 Then
                                pQueryFilter_Best = New QueryFilter
                                pQueryFilter_Best.WhereClause = "IsValid=1"
                                pQf = pQueryFilter_Best
                            Else
                                pQueryFilter_Best = New QueryFilter
                                pQueryFilter_Best.WhereClause = pFLBest.Name & "_IsValid=1"
                                pQf = pQueryFilter_Best
                            End If

                            ' Only the first valid dissolved feature is used; its polygon is the
                            ' area the other layers' circles are tested against.
                            pFeatCur = pFC_Dissolved.Search(pQf, False)
                            pFeature = pFeatCur.NextFeature
                            If Not pFeature Is Nothing Then
                                pPolyValid = pFeature.ShapeCopy
                                pRelOp = pPolyValid

                                ' Every other ranked layer, matched by name, is scanned for valid
                                ' circles that do not touch the Best layer's valid area.
                                For Each pFLayerCustom In pFLayers
                                    Try
                                        If pFLayerCustom.Name <> pFLBest.Name Then
                                            pFC_Valid = pFLayerCustom.FeatureClass
                                            pQueryFilter_Best = New QueryFilter
                                            pQueryFilter_Best.WhereClause = "IsValid=1"
                                            pQf = pQueryFilter_Best

                                            pFeatCur_Other = pFC_Valid.Search(pQf, False)
                                            pFeature_Other = pFeatCur_Other.NextFeature
                                            Do Until pFeature_Other Is Nothing
                                                pPoly = pFeature_Other.ShapeCopy
                                                ' The test is only against the winner's dissolved
                                                ' valid polygon, which does not grow as features are
                                                ' added, so circles appended from different layers
                                                ' are never tested against each other.
                                                If pRelOp.Disjoint(pPoly) Then
                                                    pFeature_New = pFC_Best.CreateFeature
                                                    CopyAttributes(pFeature_New, pFeature_Other, Nothing)

                                                    ' The appended feature keeps its copied attributes,
                                                    ' is labelled with its source layer's alias, and its
                                                    ' ValueSum is added to the running total. A value
                                                    ' that cannot be added, such as null, leaves the
                                                    ' total unchanged.
                                                    If nFld_LN >= 0 Then pFeature_New.Value(nFld_LN) = pFC_Valid.AliasName
                                                    If nFld_LN >= 0 Then
                                                        Try
                                                            dValue_sum_max = dValue_sum_max + pFeature_New.Value(nFld_ValueSum)
                                                        Catch ex As Exception

                                                        End Try
                                                    End If
                                                    pFeature_New.Shape = pPoly
                                                    pFeature_New.Store()
                                                    nAdded += 1

                                                    sMsg = nAdded & " unit patche(s) added to " & sDir & sMapName & "_Best layer."
                                                    SetMsg(sMsg)
                                                End If
                                                pFeature_Other = pFeatCur_Other.NextFeature
                                            Loop
                                        End If
                                        pMouseCursor.SetCursor(2)
                                    Catch ex As Exception

                                    Finally
                                        If Not pFeatCur_Other Is Nothing Then
                                            Marshal.ReleaseComObject(pFeatCur_Other)
                                            pFeatCur_Other = Nothing
                                        End If
                                    End Try
                                Next
                            End If
                        Catch ex As Exception

                        Finally
                            If Not pFeatCur Is Nothing Then
                                Marshal.ReleaseComObject(pFeatCur)
                                pFeatCur = Nothing
                            End If
                        End Try

                        ' The Best row records the winner's valid count, without the appended
                        ' circles, and a sum that includes the appended circles' values.
                        rowBuf = pTbl.CreateRow
                        rowBuf.Value(nFCField_LN) = sBestName
                        rowBuf.Value(nFCField_valid) = nCount_valid_max
                        rowBuf.Value(nFCField_valueSum) = dValue_sum_max
                        rowBuf.Store()
                    End If
                End If

            Else
                sMsg = "Construct " & sMapName & "_Summary table failed. dt=" & ApConfigBasic.GetDSMsg(dt, -1, 10000000, "0.00", "s")
                SetMsg(sMsg)
                dt = System.DateTime.Now.Ticks
            End If


        Catch ex As Exception
            ' Any error not caught by an inner handler ends the run here and is written to the
            ' log; the Finally block still restores settings and reports the total time.
            Write2Log("DoGeoEFMwork60A" & ex.ToString, False, -1, True, "", Nothing)
        Finally
            ' The saved geoprocessor settings are restored here so later tools run with the
            ' caller's environment.
            If Not pGeoProcessor Is Nothing Then
                pGeoProcessor.AddOutputsToMap = bAddOutputsToMap
                pGeoProcessor.OverwriteOutput = bOverwriteOutput
                pGeoProcessor.SetEnvironmentValue("SnapRaster", sSnapRaster)
            End If

            If Not pMouseCursor Is Nothing Then
                ' The cursor is set back to 1 on every exit path; each earlier call in the run
                ' uses 2.
                pMouseCursor.SetCursor(1)
            End If

            sMsg = ("Patch creation process completed. dt=" & ApConfigBasic.GetDSMsg(dtStart, -1, 10000000, "0.00", "s"))
            pApProgMgr.SetMsg(sMsg)
        End Try

        ' pFC_Best is only set once the copied Best class is reopened, so any earlier failure or
        ' the lack of a ranked layer returns Nothing.
        Return pFC_Best

        '-----------------------------------------------------------------------------------------------------------------------
    End Function

End Class
