' Searches a grid of circle-placement offsets for the one whose circles best cover a fit raster,
' then builds a "_Best" feature class from the winning circles plus circles from the other
' placements that stay clear of them. DoUnitPatch60OP works in three phases. First, for each (dCX,
' dCY) offset it builds a centre-point class and a circle class through ConstructCirclesDXDY, runs
' Zonal Statistics as Table over sFitRasterPath, joins that table to the circle layer and
' calculates ValueSum and, when dLevel is positive, IsValid. It then scores each placement by its
' count of IsValid=1 circles, with their ValueSum total breaking ties, and writes one row per
' placement to pTable. Finally it copies the winner, drops circles without a ValueSum, adds
' disjoint valid circles from the other placements and writes a summary row; the two layer lists
' let RemoveLayersFromMap clear the temporary layers, and the geoprocessor settings saved at the
' start are restored on exit.
Option Strict Off
Option Explicit On
Imports Microsoft.VisualBasic
Imports System
Imports System.Collections.Generic
Imports System.Data
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.NetworkAnalysis
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApUniqueIDMgr

Partial Public Class ApConfig
    Inherits ApConfigWork


#Region " Unit Patch 6.0 OP"

    ''' <summary>
    ''' Unit Patch 6.0 OP
    ''' </summary>
    Public Shared Function DoUnitPatch60OP(ByVal pMap As ESRI.ArcGIS.Carto.IMap, ByVal pWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace, ByVal pApLayerUnitPatch As ApLayer, ByVal pFLPatch As ESRI.ArcGIS.Carto.IFeatureLayer, ByVal pTable As ESRI.ArcGIS.Geodatabase.ITable, ByVal sFitRasterPath As String, ByVal dR As Double, ByVal nSteps As Integer, ByVal dLevel As Double, ByRef nMaxCnt As Integer, ByRef dMaxSum As Double, Optional ByVal debugLevel As Integer = 0, Optional ByRef trackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel = Nothing, Optional ByRef messages As ESRI.ArcGIS.Geodatabase.IGPMessages = Nothing) As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim pFCLayer As ESRI.ArcGIS.Carto.IFeatureLayer
        Dim pFCCircleLayer As ESRI.ArcGIS.Carto.IFeatureLayer
        Dim pFCBestCircleLayer As ESRI.ArcGIS.Carto.IFeatureLayer = Nothing
        ' Holds one hidden circle layer per placement. Both the scoring pass and the extension
        ' pass walk this list, so its order is the order in which placements are compared.
        Dim pListFC As List(Of ESRI.ArcGIS.Carto.IFeatureLayer)
        ' Holds the hidden centre-point layers, kept only so they can be removed from the map at
        ' the end.
        Dim pListCenterFL As New List(Of ESRI.ArcGIS.Carto.IFeatureLayer)

        Dim pCursor As ESRI.ArcGIS.Geodatabase.ICursor
        Dim pFCCircles As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim pFCPatches As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim pFCCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim pFCCursor2 As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim nStepX As Integer
        Dim dTBX As Double
        Dim dTBY As Double
        Dim pGeoDataset As ESRI.ArcGIS.Geodatabase.IGeoDataset
        Dim pMouseCursor As ESRI.ArcGIS.Framework.IMouseCursor
        Dim sFN_IsValid As String
        Dim nCntValid As Integer
        Dim pFeature As ESRI.ArcGIS.Geodatabase.IFeature
        Dim pIDQKey As ESRI.ArcGIS.Geodatabase.IQueryFilter
        Dim pRowCircleTable As ESRI.ArcGIS.Geodatabase.IRow
        Dim q As Integer
        Dim pFCBestLayer As ESRI.ArcGIS.Carto.IFeatureLayer = Nothing
        Dim pSpatialReference As ESRI.ArcGIS.Geometry.ISpatialReference
        Dim i As Integer
        Dim pGeoProcessor As ESRI.ArcGIS.Geoprocessing.IGeoProcessor
        Dim bAddOutputsToMap_Def As Boolean
        Dim bOverwrite_Def As Boolean
        Dim bJoinOK As Boolean
        Dim pGPUtilities As IGPUtilities2
        Dim pFCAll As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim pTable2 As ESRI.ArcGIS.Geodatabase.ITable
        Dim pFC As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim pFeature1a As ESRI.ArcGIS.Geodatabase.IFeature
        Dim pFeatureNew As ESRI.ArcGIS.Geodatabase.IFeature
        Dim pPolygon As ESRI.ArcGIS.Geometry.IPolygon
        Dim pPolygon2 As ESRI.ArcGIS.Geometry.IPolygon
        Dim pAddedPolygons As ESRI.ArcGIS.Geometry.IGeometry
        Dim pFCRO As ESRI.ArcGIS.Geometry.IRelationalOperator
        Dim sS_Expr As String
        Dim sS_Expr2 As String
        Dim sC_Expr As String
        Dim sBestFL As String
        Dim sFN_CalcField As String
        Dim pApLayer As ApLayer
        Dim pArg As ESRI.ArcGIS.esriSystem.IVariantArray
        Dim pFCBest As ESRI.ArcGIS.Geodatabase.IFeatureClass = Nothing
        Dim pDS2 As ESRI.ArcGIS.Geodatabase.IDataset

        Dim sLayerName As String
        Dim sSP_Field_Ref As String
        Dim sTmp_Out_Workspace As String
        Dim sSP_CurrentLayer As String
        Dim sFN_CircleCenters As String
        Dim sFN_Circles As String
        Dim sFN_FitTableCircles As String
        Dim sFN_ZonalStatisticsTable As String

        Dim nYIndexFN As Integer
        Dim nSumIndexFN As Integer
        Dim nLayeName As Integer
        Dim nLayeNameBest As Integer
        Dim nSumIndexBest As Integer
        Dim sPath As String

        Dim sName As String

        Dim pFeaureLayer As ESRI.ArcGIS.Carto.FeatureLayerClass

        Dim nCnt As Integer
        Dim nCntAdded As Integer

        Dim k As Integer = 0
        ' Start tick for the progress timings. It is reset after every message, so each message
        ' reports the time since the one before it.
        Dim dt2 As Long = Date.Now.Ticks
        Dim nCntValid_Best As Integer = 0
        Dim dCX As Double = 0
        Dim dCY As Double = 0
        ' Name of the zonal-statistics field copied into ValueSum. It is declared outside the
        ' placement loop, so a field picked in the dialog is tried first on every later placement.
        Dim sFieldForZonalStats As String = "SUM"

        pMouseCursor = New ESRI.ArcGIS.Framework.MouseCursor
        ' The starting minimums let the first scored placement always become the best one, because
        ' its count is at least 0.
        nMaxCnt = Integer.MinValue
        dMaxSum = Double.MinValue

        Try
            pMouseCursor.SetCursor(2)

            pListFC = New List(Of ESRI.ArcGIS.Carto.IFeatureLayer)
            pGPUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilities
            pGeoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessorClass

            ' The current geoprocessor settings are saved here so they can be put back both in the
            ' Finally block near the end and after L_EXIT.
            bAddOutputsToMap_Def = pGeoProcessor.AddOutputsToMap
            bOverwrite_Def = pGeoProcessor.OverwriteOutput
            Dim sSP_SnapRaster_Def As String = pGeoProcessor.GetEnvironmentValue("SnapRaster")

            ' Intermediate tool outputs stay out of the map, and the per-placement tables and
            ' circle classes can be rewritten on a rerun.
            pGeoProcessor.AddOutputsToMap = False
            pGeoProcessor.OverwriteOutput = True
            ' Python code block for the IsValid calculation. Python uses indentation to mark
            ' blocks, so the lines are joined with CrLf and indented with exactly 4 or 8 spaces.
            ' IsOK returns 1 when val is at least level and 0 otherwise.
            sS_Expr2 = "def IsOK(val, level):"
            sS_Expr2 += ControlChars.CrLf + Space(4) + "i = 0"
            sS_Expr2 += ControlChars.CrLf + Space(4) + "if(val>=level):"
            sS_Expr2 += ControlChars.CrLf + Space(8) + "i = 1"
            sS_Expr2 += ControlChars.CrLf + Space(4) + "else:"
            sS_Expr2 += ControlChars.CrLf + Space(8) + "i = 0"
            sS_Expr2 += ControlChars.CrLf + Space(4) + "return i"

            pFCPatches = pFLPatch.FeatureClass
            pGeoDataset = CType(pFCPatches, ESRI.ArcGIS.Geodatabase.IGeoDataset)
            pSpatialReference = pGeoDataset.SpatialReference
            sLayerName = pApLayerUnitPatch.Name
            ' Both folder paths get a trailing backslash so that class and table names can be
            ' appended to them directly.
            sPath = IIf(pApLayerUnitPatch.FullDataPath.EndsWith("\") = True, pApLayerUnitPatch.FullDataPath, pApLayerUnitPatch.FullDataPath + "\")
            sTmp_Out_Workspace = IIf(pApLayerUnitPatch.TargetLocation.EndsWith("\") = True, pApLayerUnitPatch.TargetLocation, pApLayerUnitPatch.TargetLocation + "\")
            ' The radius is rounded to a whole number, both for the value passed to
            ' ConstructCirclesDXDY and for the text used in layer names. For example, 100.4
            ' becomes 100 and the label "100".
            sSP_Field_Ref = CInt(dR)
            dR = CInt(dR)
            sSP_Field_Ref = sSP_Field_Ref.Trim()

            ' Offset step on each axis. With dR=100 and nSteps=3 it is CInt(100/4)=25, so dCX and
            ' dCY each take the values 0, 25, 50 and 75, giving 16 placements. If dR is less than
            ' half of nSteps+1, the step rounds to 0 and every placement uses offset (0,0).
            nStepX = CInt(dR / (nSteps + 1))
            For i = 0 To nSteps
                dCX = (i) * nStepX
                For j = 0 To nSteps
                    If Not trackCancel Is Nothing Then
                        ' A cancel jumps to L_EXIT. That skips scoring and the best-layer phase,
                        ' so the function returns Nothing after the temporary layers are removed.
                        If trackCancel.Continue() = False Then GoTo L_EXIT
                    End If

                    dCY = (j) * nStepX
                    ' The offsets go into every name. For example, placement "100_25_50" of layer
                    ' "Unit" yields Unit_Center_100_25_50, Unit_Circle_100_25_50 and
                    ' Unit_TBL_100_25_50.
                    sSP_CurrentLayer = sSP_Field_Ref + "_" + CStr(dCX) + "_" + CStr(dCY)
                    sFN_CircleCenters = sLayerName + "_Center_" + sSP_CurrentLayer
                    sFN_Circles = sLayerName + "_Circle_" + sSP_CurrentLayer
                    sFN_FitTableCircles = sLayerName + "_TBL_" + sSP_CurrentLayer

                    sS_Expr = "Construct " + sFN_CircleCenters + "... " + GetDSMsg(dt2, -1, 10000000, "0.00", "s")
                    SetMsg(sS_Expr)
                    dt2 = Date.Now.Ticks

                    Try
                        pMouseCursor.SetCursor(2)
                        ' Describes the centre-point output class. Its fields, target location and
                        ' dataset come from the unit-patch layer, and its OID name, shape name and
                        ' spatial reference come from the patch class.
                        pApLayer = New ApLayer() With {
                            .TagName = sFN_CircleCenters,
                            .Name = sFN_CircleCenters,
                            .LayerType = ApLayer.ApLayerType.OutputLayer,
                            .ShapeType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint,
                            .CanCreate = ApLayer.ApLayerCreation.ExistOnDisk Or ApLayer.ApLayerCreation.FeatureLayer
                        }

                        With pApLayer
                            .Fields = pApLayerUnitPatch.Fields
                            .TargetLocation = pApLayerUnitPatch.TargetLocation
                            .TargetDataset = pApLayerUnitPatch.TargetDataset
                        End With
                        pApProgMgr.pUtils.CreateFeatureLayerFromApLayer(pApLayer, pWorkspace, pFCPatches.OIDFieldName, pFCPatches.ShapeFieldName, pSpatialReference, Nothing, Nothing, Nothing, "", 0, False)
                        pFCLayer = CType(pApLayer.pLayer, ESRI.ArcGIS.Carto.IFeatureLayer)
                        pFCAll = pFCLayer.FeatureClass

                        s = sPath + sFN_Circles
                        ' Builds the circles for this offset and saves them at sPath plus the
                        ' circle name. The circle class is returned, and nCntValid receives the
                        ' count used in the progress message.
                        pFCCircles = ConstructCirclesDXDY(pFLPatch, pFCAll, dR, dCX, dCY, dLevel, sPath + sFN_Circles, nCntValid, debugLevel, trackCancel, messages)
                        ' The centre class is wrapped in a layer named after its alias and added
                        ' to the map hidden, only so it can be removed later.
                        pFeaureLayer = New ESRI.ArcGIS.Carto.FeatureLayerClass()
                        pFeaureLayer.FeatureClass = pFCAll
                        pFeaureLayer.Name = pFCAll.AliasName
                        pFCCircleLayer = pFeaureLayer
                        pMap.AddLayer(pFCCircleLayer)
                        pFCCircleLayer.Visible = False
                        pListCenterFL.Add(pFCCircleLayer)
                        ' The circle class also gets a hidden map layer. The join and the field
                        ' calculations below work on this layer, by object and by name, rather
                        ' than on the class path.
                        pFeaureLayer = New ESRI.ArcGIS.Carto.FeatureLayerClass()
                        pFeaureLayer.FeatureClass = pFCCircles
                        pFeaureLayer.Name = pFCCircles.AliasName
                        pFCBestCircleLayer = pFeaureLayer
                        pMap.AddLayer(pFCBestCircleLayer)
                        pFCBestCircleLayer.Visible = False
                        pListFC.Add(pFCBestCircleLayer)
                        sS_Expr = CStr(nCntValid) + _
                            " circle polygons are created and saved to " + _
                            s + ". Getting Zonal Values.... dt=" + _
                            GetDSMsg(dt2, -1, 10000000, "0.00", "s")
                        SetMsg(sS_Expr)
                        dt2 = Date.Now.Ticks

                        pMouseCursor.SetCursor(2)
                        ' The zonal table is written to the target location, not to sPath where
                        ' the circles are stored. It is deleted again in the Finally block below.
                        sFN_ZonalStatisticsTable = sTmp_Out_Workspace + sFN_FitTableCircles
                        pArg = New ESRI.ArcGIS.esriSystem.VarArray
                        ' Zonal Statistics as Table arguments, in order: zone features, zone field
                        ' (the circle OID, so each circle is its own zone), value raster, output
                        ' table and "DATA", which ignores NoData cells.
                        pArg.Add(sPath + sFN_Circles)
                        pArg.Add(pFCCircles.OIDFieldName)
                        pArg.Add(sFitRasterPath)
                        pArg.Add(sFN_ZonalStatisticsTable)
                        pArg.Add("DATA")
                        pGeoProcessor.AddOutputsToMap = False
                        pGeoProcessor.Execute("ZonalStatisticsAsTable_sa", pArg, Nothing)
                        sS_Expr = "Done with ZonalStatistics. " + _
                            "Updating ValueSum and IsValid fields on " + _
                            CStr(nCntValid) + " features. dt = " + _
                            GetDSMsg(dt2, -1, 10000000, "0.00", "s")
                        SetMsg(sS_Expr)
                        dt2 = Date.Now.Ticks
                        pMouseCursor.SetCursor(2)
                        pTable2 = TryToOpenTableFromString(sFN_ZonalStatisticsTable, pGPUtilities)

                        ' The sum field is looked up as "SUM", then as "SUM_". If neither exists,
                        ' the user picks from the table's double, single, integer and
                        ' small-integer fields. If the dialog is dismissed, "SUM_" stays the field
                        ' name.
                        If pTable2.Fields.FindField(sFieldForZonalStats) < 0 Then
                            sFieldForZonalStats = "SUM_"
                            If pTable2.Fields.FindField(sFieldForZonalStats) < 0 Then

                                Dim pListFields() As String
                                Dim pListDialog As ESRI.ArcGIS.Framework.IListDialog
                                Dim pField As ESRI.ArcGIS.Geodatabase.IField
                                Dim q2 As Integer
                                q2 = 0
                                pListDialog = New ESRI.ArcGIS.Framework.ListDialog
                                ReDim pListFields(-1)
                                For k = 0 To pTable2.Fields.FieldCount - 1
                                    pField = pTable2.Fields.Field(k)
                                    ' Double and single fields fall through to be listed. Any
                                    ' other type is skipped unless it is an integer or a small
                                    ' integer.
                                    If pField.Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble OrElse pField.Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeSingle Then
                                    ElseIf pField.Type <> ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger Then
                                        If pField.Type <> ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeSmallInteger Then
                                            Continue For
                                        End If
                                    End If
                                    ' pListFields keeps the same order as the dialog entries, so
                                    ' the dialog's Choice index maps straight back to a field
                                    ' name.
                                    ReDim Preserve pListFields(q2)
                                    pListFields(q2) = pField.Name
                                    pListDialog.AddString(pField.Name)
                                    q2 += 1
                                Next
                                If pListDialog.DoModal("Select a field", 0, pApProgMgr.pApp.hWnd) Then
                                    sFieldForZonalStats = pListFields(pListDialog.Choice)
                                End If
                            End If
                        End If

                        ' first step is join pFCCircles with pTable2...
                        bJoinOK = JoinTableToLayer(CType(pFCBestCircleLayer, IGeoFeatureLayer), pTable2, pFCCircles.OIDFieldName, pFCCircles.OIDFieldName + "_1", Nothing)

                        ' After the join, table fields are qualified by the table name. For table
                        ' Unit_TBL_100_25_50 and field SUM the expression is
                        ' "!Unit_TBL_100_25_50.SUM!", which copies each circle's zonal sum.
                        sC_Expr = "!" + sFN_FitTableCircles + "." + sFieldForZonalStats + "!"

                        ' The target field is qualified by the circle class alias, because the
                        ' joined layer exposes fields from both sides.
                        sFN_CalcField = pFCCircles.AliasName + ".ValueSum"
                        pArg = New ESRI.ArcGIS.esriSystem.VarArray
                        pArg.Add(pFCBestCircleLayer.Name) ' input
                        pArg.Add(sFN_CalcField)
                        pArg.Add(sC_Expr)
                        pArg.Add("PYTHON")

                        pGeoProcessor.Execute("CalculateField_management", pArg, Nothing)
                        sS_Expr = "ValueSum field values are calculated. dt=" + _
                            GetDSMsg(dt2, -1, 10000000, "0.00", "s")
                        SetMsg(sS_Expr)
                        dt2 = Date.Now.Ticks

                        pMouseCursor.SetCursor(2)

                        ' IsValid is recalculated only for a positive threshold. Otherwise the
                        ' field is not touched here, yet the scoring below still filters on
                        ' IsValid=1.
                        If dLevel > 0 Then
                            sC_Expr = sFN_CalcField
                            sFN_CalcField = pFCCircles.AliasName + ".IsValid"

                            pArg = New ESRI.ArcGIS.esriSystem.VarArray
                            pArg.Add(pFCBestCircleLayer.Name) ' input
                            pArg.Add(sFN_CalcField)
                            ' The level is formatted with the invariant culture so Python always
                            ' sees a '.' decimal separator. For example, dLevel 0.5 gives
                            ' "IsOK(!Unit_Circle_100_25_50.ValueSum!,0.5)".
                            pArg.Add("IsOK(!" + sC_Expr + "!," + dLevel.ToString(System.Globalization.CultureInfo.InvariantCulture) + ")")
                            pArg.Add("Python")
                            pArg.Add(sS_Expr2)

                            pGeoProcessor.Execute("CalculateField_management", pArg, Nothing)
                            pMouseCursor.SetCursor(2)
                            sS_Expr = "IsValid field values are calculated. dt=" + _
                                GetDSMsg(dt2, -1, 10000000, "0.00", "s")
                            SetMsg(sS_Expr)
                            dt2 = Date.Now.Ticks
                        End If
                        Continue For
                    Catch ex As System.Exception
                        ' A failure logs the error and moves on to the next offset. The
                        ' placement's layer may already be in pListFC, in which case it is still
                        ' scored.
                        Write2Log("DoUnitPatch60OP: -3696" + ex.ToString, False, -1, True, "", Nothing)
                        Continue For
                    Finally
                        Try
                            ' Runs after every placement, whether it succeeded, failed or
                            ' continued. The join is removed so the layer shows only the circle
                            ' fields again, and the zonal table is deleted when the dataset allows
                            ' it. Errors here are swallowed.
                            pDS2 = CType(pTable2, ESRI.ArcGIS.Geodatabase.IDataset)
                            pArg = New ESRI.ArcGIS.esriSystem.VarArray
                            pArg.Add(pFCBestCircleLayer.Name)
                            pArg.Add(pDS2.Name)
                            pGeoProcessor.Execute("RemoveJoin_Management", pArg, Nothing)
                            If pDS2.CanDelete() Then
                                pDS2.Delete()
                            End If
                            pMouseCursor.SetCursor(2)
                            sS_Expr = "RemoveJoin_Management(" + _
                                pFCBestCircleLayer.Name + "," + _
                                pDS2.Name + ") . dt=" + _
                                GetDSMsg(dt2, -1, 10000000, "0.00", "s")
                            SetMsg(sS_Expr)
                            dt2 = Date.Now.Ticks
                        Catch ex As System.Exception

                        End Try
                    End Try
                Next
            Next

            ' Field indexes in the caller's results table, which receives one row per placement
            ' and one summary row.
            nYIndexFN = pTable.Fields.FindField(FN_ValidCount)
            nSumIndexFN = pTable.Fields.FindField("ValueSum")
            nLayeName = pTable.Fields.FindField(FN_LayerName)

            pCursor = pTable.Search(Nothing, False)
            ' Scoring pass. Each placement's count is the number of IsValid=1 circles, and its sum
            ' is the total of their ValueSum values.
            For Each pFCBestCircleLayer In pListFC
                Try
                    pFCCircles = pFCBestCircleLayer.FeatureClass
                    q = pFCCircles.Fields.FindField("ValueSum")
                    pIDQKey = New ESRI.ArcGIS.Geodatabase.QueryFilter()
                    pIDQKey.WhereClause = "IsValid=1"
                    pFCCursor = pFCCircles.Search(pIDQKey, False)

                    pFeature = pFCCursor.NextFeature()

                    dTBX = 0

                    nCnt = 0


                    While Not pFeature Is Nothing
                        Try
                            ' A null ValueSum cannot be converted to Double, so the exception is
                            ' logged. Because nCnt is incremented after the addition, that circle
                            ' counts toward neither the count nor the sum.
                            dTBY = pFeature.Value(q)
                            dTBX += dTBY

                            nCnt += 1
                        Catch ex As Exception
                            Write2Log("DoUnitPatch60OP: -3649 " + ex.ToString, False, -1, True, "", Nothing)
                        End Try
                        pFeature = pFCCursor.NextFeature()
                    End While
                    ' A higher count always wins, and the sum only breaks ties. For example, 12
                    ' circles summing 360 beat 12 summing 340, but 13 circles summing 200 beat
                    ' both.
                    If nCnt > nMaxCnt Then
                        nMaxCnt = nCnt
                        dMaxSum = dTBX
                        pFCBestLayer = pFCBestCircleLayer
                    ElseIf nCnt = nMaxCnt Then
                        If dTBX > dMaxSum Then
                            dMaxSum = dTBX
                            pFCBestLayer = pFCBestCircleLayer
                        End If
                    End If

                    ' Records the placement's alias, valid count and sum in pTable, whether or not
                    ' it became the best.
                    pRowCircleTable = pTable.CreateRow

                    pRowCircleTable.Value(nLayeName) = pFCCircles.AliasName
                    pRowCircleTable.Value(nYIndexFN) = nCnt
                    pRowCircleTable.Value(nSumIndexFN) = dTBX
                    pRowCircleTable.Store()
                    pMouseCursor.SetCursor(2)
                Catch ex As Exception
                    Write2Log("DoUnitPatch60OP: -3673 " + ex.ToString, False, -1, True, "", Nothing)
                Finally
                    If Not pFCCursor Is Nothing Then
                        ' Each placement's cursor is released before the next layer is searched,
                        ' so COM cursors do not pile up across the loop.
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCCursor)
                        pFCCursor = Nothing
                    End If
                End Try
            Next

        Catch ex As Exception
            Write2Log("DoUnitPatch60OP: -3683 " + ex.ToString, False, -1, True, "", Nothing)
        Finally
            If Not pCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
            ' Discards any edit session left open by the geoprocessing utilities, without saving
            ' it.
            If Not pGPUtilities Is Nothing Then pGPUtilities.CleanupEditSession(False)

        End Try

        Try
        If Not pFCBestLayer Is Nothing Then
            ' For layer "Unit" and radius 100 the output is "Unit_100_Best", stored in sPath.
            sBestFL = sLayerName + "_" + sSP_Field_Ref + "_Best"
            sS_Expr = "Constructing " + sBestFL + " layer from " + _
                pFCBestLayer.Name + " dt=" + GetDSMsg(dt2, -1, 10000000, "0.00", "s")
            SetMsg(sS_Expr)
            dt2 = Date.Now.Ticks

            ' This copy is the one output placed in the map.
            pGeoProcessor.AddOutputsToMap = True
            pArg = New ESRI.ArcGIS.esriSystem.VarArray
            pArg.Add(pFCBestLayer)
            pArg.Add(sPath + sBestFL)
            pGeoProcessor.Execute("CopyFeatures_management", pArg, Nothing)

            pArg = New ESRI.ArcGIS.esriSystem.VarArray
            pArg.Add(sPath + sBestFL)
            ' Adds an 80-character nullable text field to hold the source layer name of each
            ' circle.
            pArg.Add(FN_LayerName)
            pArg.Add("TEXT")
            pArg.Add("")
            pArg.Add("")
            pArg.Add("80")
            pArg.Add("")
            pArg.Add("NULLABLE")
            pArg.Add("")
            pGeoProcessor.Execute("AddField_management", pArg, Nothing)


            pArg = New ESRI.ArcGIS.esriSystem.VarArray
            pArg.Add(sPath + sBestFL)
            pArg.Add(FN_LayerName)
            ' The name is wrapped in double quotes so the Python expression is a string literal,
            ' not a field or variable reference.
            pArg.Add("""" + pFCBestLayer.Name + """")
            pArg.Add("PYTHON")
            pGeoProcessor.Execute("CalculateField_management", pArg, Nothing)

            sS_Expr = "Done, constructing " + sBestFL + " layer from " + _
                pFCBestLayer.Name + ". dt=" + GetDSMsg(dt2, -1, 10000000, "0.00", "s")
            SetMsg(sS_Expr)
            dt2 = Date.Now.Ticks

            pGeoProcessor.AddOutputsToMap = (0)
            ' A temporary layer that selects the copied circles with no ValueSum. Deleting its
            ' features removes those circles from the best class itself.
            sFN_IsValid = "FLWithNullData"
            sS_Expr = "ValueSum is NULL"
            pArg = New ESRI.ArcGIS.esriSystem.VarArray
            pArg.Add(sPath + sBestFL)
            pArg.Add(sFN_IsValid)
            pArg.Add(sS_Expr)
            pGeoProcessor.Execute("MakeFeatureLayer_management", pArg, Nothing)

            pArg = New ESRI.ArcGIS.esriSystem.VarArray
            pArg.Add(sFN_IsValid)
            pGeoProcessor.Execute("DeleteFeatures_Management", pArg, Nothing)

            pMouseCursor.SetCursor(2)
            pFCBest = TryToOpenFeatureClassFromString(sPath + sBestFL, pGPUtilities)
            If pFCBest Is Nothing = False Then
                ' The "%scratchworkspace%" variable makes the geoprocessor write the dissolved
                ' winner to its scratch workspace.
                sName = "%scratchworkspace%\" + pFCBestLayer.Name + "_Dsld"
                pArg = New ESRI.ArcGIS.esriSystem.VarArray
                pArg.Add(pFCBestLayer)
                pArg.Add(sName)
                pArg.Add(FN_IsValid)
                ' Dissolving the winning layer on FN_IsValid merges its circles by validity value,
                ' so the IsValid=1 feature gives one polygon covering all qualifying winning
                ' circles.
                pGeoProcessor.Execute("Dissolve_management", pArg, Nothing)
                nCntAdded = 0

                Try
                    nLayeNameBest = pFCBest.Fields.FindField(FN_LayerName)
                    nSumIndexBest = pFCBest.Fields.FindField("ValueSum")
                    pFC = TryToOpenFeatureClassFromString(sName, pGPUtilities)
                    ' If the dissolved class has no plain FN_IsValid field, its name is taken as
                    ' prefixed with the winning layer name, and the filter is built to match.
                    If pFC.Fields.FindField(FN_IsValid) >= 0 Then
                        pIDQKey = New ESRI.ArcGIS.Geodatabase.QueryFilter()
                        pIDQKey.WhereClause = "IsValid=1"
                    Else
                        pIDQKey = New ESRI.ArcGIS.Geodatabase.QueryFilter()
                        pIDQKey.WhereClause = pFCBestLayer.Name + "_IsValid=1"
                    End If
                    pFCCursor = pFC.Search(pIDQKey, False)
                    pFeature = pFCCursor.NextFeature()

                    ' Without a valid dissolved polygon, no circles are added, and the summary row
                    ' below is still written.
                    If Not pFeature Is Nothing Then
                        pPolygon = CType(pFeature.ShapeCopy, ESRI.ArcGIS.Geometry.IPolygon)
                        pFCRO = CType(pPolygon, ESRI.ArcGIS.Geometry.IRelationalOperator)

                        For Each pFCBestCircleLayer In pListFC
                            Try
                                ' The winning placement is skipped because its circles are already
                                ' in the copy.
                                If pFCBestCircleLayer.Name <> pFCBestLayer.Name Then
                                    sS_Expr = "Trying to add additional circles to " + _
                                        sBestFL + _
                                        " layer from " + pFCBestCircleLayer.Name + ". dt=" + _
                                        GetDSMsg(dt2, -1, 10000000, "0.00", "s")
                                    SetMsg(sS_Expr)
                                    dt2 = Date.Now.Ticks
                                    pMouseCursor.SetCursor(2)
                                    pFCCircles = pFCBestCircleLayer.FeatureClass
                                    pIDQKey = New ESRI.ArcGIS.Geodatabase.QueryFilter()
                                    pIDQKey.WhereClause = "IsValid=1"

                                    pFCCursor2 = pFCCircles.Search(pIDQKey, False)
                                    pAddedPolygons = Nothing
                                    pFeature1a = pFCCursor2.NextFeature()

                                    While Not pFeature1a Is Nothing
                                        pPolygon2 = CType(pFeature1a.ShapeCopy, ESRI.ArcGIS.Geometry.IPolygon)
                                        ' Disjoint is true only when the circle shares no point
                                        ' with the union of the winning placement's qualifying
                                        ' circles, so circles that merely touch that union are
                                        ' rejected too. After each placement, the circles taken
                                        ' from it join the union, so later placements are tested
                                        ' against them as well.
                                        If pFCRO.Disjoint(pPolygon2) Then
                                            pFeatureNew = pFCBest.CreateFeature
                                            ' Attributes are copied first. The layer name, the sum
                                            ' and the shape are then set explicitly so the new
                                            ' feature records which placement it came from.
                                            CopyAttributes(pFeatureNew, pFeature1a, Nothing)
                                            If nLayeNameBest >= 0 Then
                                                pFeatureNew.Value(nLayeNameBest) = pFCCircles.AliasName
                                            End If
                                            If nSumIndexBest >= 0 Then
                                                Try
                                                    ' dMaxSum grows by each added circle's ValueSum. A
                                                    ' null value is logged and skipped, and the feature
                                                    ' is still stored.
                                                    dMaxSum += pFeatureNew.Value(nSumIndexBest)
                                                Catch ex As Exception
                                                    Write2Log("DoUnitPatch60OP: -3797 " + ex.ToString, False, -1, True, "", Nothing)
                                                End Try
                                            End If
                                            pFeatureNew.Shape = pPolygon2
                                            pFeatureNew.Store()
                                            nCntAdded += 1
                                            ' pAddedPolygons collects the union of the circles
                                            ' taken from the current placement. Within one
                                            ' placement, candidates are tested only against the
                                            ' union as it stood when that placement began.
                                            If pAddedPolygons Is Nothing Then
                                                pAddedPolygons = pPolygon2
                                            Else
                                                pAddedPolygons = CType(pAddedPolygons, ESRI.ArcGIS.Geometry.ITopologicalOperator).Union(pPolygon2)
                                            End If
                                            sS_Expr = CStr(nCntAdded) + " unit patche(s) added to " + _
                                                sPath + sLayerName + "_Best layer."
                                            SetMsg(sS_Expr)
                                        End If
                                        pFeature1a = pFCCursor2.NextFeature()
                                    End While
                                    If Not pAddedPolygons Is Nothing Then
                                        ' pFCRO is rebuilt on the grown polygon, because the
                                        ' relational operator is bound to the polygon it was cast
                                        ' from.
                                        pPolygon = CType(CType(pPolygon, ESRI.ArcGIS.Geometry.ITopologicalOperator).Union(pAddedPolygons), ESRI.ArcGIS.Geometry.IPolygon)
                                        pFCRO = CType(pPolygon, ESRI.ArcGIS.Geometry.IRelationalOperator)
                                    End If
                                End If
                                pMouseCursor.SetCursor(2)
                            Catch ex As Exception
                                Write2Log("DoUnitPatch60OP: -3811 " + ex.ToString(), False, -1, True, "", Nothing)
                                ' A failure abandons the rest of this placement. Circles already
                                ' stored stay in the class, and the Finally block still releases
                                ' that placement's cursor.
                                Continue For
                            Finally
                                If Not pFCCursor2 Is Nothing Then
                                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCCursor2)
                                    pFCCursor2 = Nothing
                                End If
                            End Try
                        Next
                    End If
                Catch ex As Exception
                    Write2Log("DoUnitPatch60OP -3924 " + ex.ToString, False, -1, True, "", Nothing)
                Finally
                    If Not pFCCursor Is Nothing Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCCursor)
                        pFCCursor = Nothing
                    End If
                End Try


                ' Summary row for the best layer. The count is the winning placement's valid
                ' count, without the circles added later, while the sum includes their ValueSum
                ' values.
                pRowCircleTable = pTable.CreateRow
                pRowCircleTable.Value(nLayeName) = sBestFL
                pRowCircleTable.Value(nYIndexFN) = nMaxCnt
                pRowCircleTable.Value(nSumIndexFN) = dMaxSum
                pRowCircleTable.Store()


            End If
        End If
        Finally
            ' A failing tool above still puts the saved settings back.
            If Not pGeoProcessor Is Nothing Then
                pGeoProcessor.AddOutputsToMap = bAddOutputsToMap_Def
                pGeoProcessor.OverwriteOutput = bOverwrite_Def
            End If
        End Try

L_EXIT:
        ' Removes every hidden temporary layer from the map. This runs on the normal path and also
        ' after a cancel jump from the placement loop.
        RemoveLayersFromMap(pMap, pListFC)
        RemoveLayersFromMap(pMap, pListCenterFL)
        If Not pGeoProcessor Is Nothing Then
            ' Restores the settings again here, because a cancel jump never enters the best-layer
            ' block whose Finally would otherwise restore them.
            pGeoProcessor.AddOutputsToMap = bAddOutputsToMap_Def
            pGeoProcessor.OverwriteOutput = bOverwrite_Def
        End If
        ' Returns the best class, or Nothing when the run was cancelled, no placement was chosen
        ' or the copy could not be opened.
        Return pFCBest
    End Function

    ''' <summary>
    ''' Deletes each listed layer from the map. A Nothing list does nothing, and a failing delete is
    ''' ignored so the remaining layers are still removed.
    ''' </summary>
    Private Shared Sub RemoveLayersFromMap(ByVal pMap As ESRI.ArcGIS.Carto.IMap, ByVal pLayers As List(Of ESRI.ArcGIS.Carto.IFeatureLayer))
        If pLayers Is Nothing Then Return
        For Each pLayer As ESRI.ArcGIS.Carto.IFeatureLayer In pLayers
            Try
                pMap.DeleteLayer(pLayer)
            Catch ex As System.Exception
            End Try
        Next
    End Sub

#End Region

End Class ' ApConfig
