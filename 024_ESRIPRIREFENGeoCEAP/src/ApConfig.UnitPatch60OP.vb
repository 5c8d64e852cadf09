' Tries a grid of shifted circle layouts over a patch layer, scores each layout by how many
' circles reach a level on a value raster, and builds a "Best" layer from the winning layout. For
' each offset it creates a temporary center-point layer and calls ConstructCirclesDXDY to make the
' circles. It then runs ZonalStatisticsAsTable and joins the result to fill ValueSum and IsValid
' on those circles. Every layout gets a summary row in pTable. The winner is copied, and valid
' circles from the other layouts that do not overlap it are added. The temporary map layers are
' removed at the end and the geoprocessor settings are put back.
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework

Partial Public Class ApConfig
    Inherits ApConfigWork

#Region "DoUnitPatch60OP"
    '' Same as DoUnitPatch30OP, except that takes column temp value for all rows and adds the
    '' result to ValueSum fields
    '' 2014-02-06: Adding implementation of Level-Maximization
    Public Shared Function DoUnitPatch60OP(pMap As ESRI.ArcGIS.Carto.IMap, pWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace, pApLayerUnitPatch As ApLayer, pFLPatch As IFeatureLayer, _
        pTable As ITable, sFitRasterPath As String, _
        dR As Double, nSteps As Integer, dLevel As Double, _
        ByRef nMaxCnt As Integer, ByRef dMaxSum As Double, _
        Optional debugLevel As Integer = 0, _
        Optional ByRef trackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel = Nothing, Optional ByRef messages As ESRI.ArcGIS.Geodatabase.IGPMessages = Nothing) As IFeatureClass
        ' Stays Nothing unless the Best copy is made and reopened, so callers get Nothing after a
        ' cancel or when no layout could be scored.
        Dim pOutFD As ESRI.ArcGIS.Geodatabase.IFeatureClass = Nothing
        Dim pFCPatchBufferBest As ESRI.ArcGIS.Geodatabase.IFeatureClass = Nothing
        Dim pFCSldBest As ESRI.ArcGIS.Geodatabase.IFeatureClass = Nothing

        Dim pGP As ESRI.ArcGIS.Geoprocessing.IGeoProcessor = Nothing
        Dim bAddOutputsToMap As Boolean
        Dim bOverwriteOutput As Boolean
        Dim sSnapRaster As String
        Dim pUtilsGP As ESRI.ArcGIS.Geoprocessing.IGPUtilities2 = Nothing
        Dim pFC As IFeatureClass = Nothing
        Dim pFCursorCircle As ESRI.ArcGIS.Geodatabase.IFeatureCursor = Nothing
        Dim pFCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor = Nothing
        Dim pV1 As ESRI.ArcGIS.esriSystem.IVariantArray
        Dim pFeature As IFeature = Nothing
        Dim sTempName As String
        Dim sLayerTagName As String = Nothing
        Dim sOutTempLocation As String = Nothing
        Dim sOutLocation As String
        Dim sOutName As String = Nothing
        Dim pFLCircleBestTmp As ESRI.ArcGIS.Carto.IFeatureLayer = Nothing
        Dim pTblMult As ITable = Nothing
        Dim pLstFLayer As List(Of ESRI.ArcGIS.Carto.IFeatureLayer) = Nothing
        Dim pLstCenterFL As New List(Of ESRI.ArcGIS.Carto.IFeatureLayer)
        Dim pCursor As ESRI.ArcGIS.Geodatabase.ICursor = Nothing
        ' Loop variable reused by both passes over pLstFLayer, the scoring pass and the pass that
        ' adds extra circles.
        Dim pFCircleCurr As ESRI.ArcGIS.Carto.IFeatureLayer = Nothing '' This is current circle.
        Dim pFCircleBest As ESRI.ArcGIS.Carto.IFeatureLayer = Nothing '' This is the BEST
        Dim nLayerFld As Integer
        Dim nValueSumFld As Integer
        Dim nCircleCount As Integer
        Dim pQF As IQueryFilter
        ' Declared outside the offset loop, so a fallback or user-chosen field name found in one
        ' iteration is kept for all later ones.
        Dim sFldNameNew As String = "SUM"
        ' Each status message reports the time since nTicks, and nTicks is reset after it, so each
        ' message times only its own step.
        Dim nTicks As Long = DateTime.Now.Ticks
        Dim pMouse As ESRI.ArcGIS.Framework.IMouseCursor = New ESRI.ArcGIS.Framework.MouseCursorClass()
        ' Starting at the smallest values means the first layer that is scored always becomes the
        ' best, even with zero valid circles.
        nMaxCnt = Integer.MinValue
        dMaxSum = Double.MinValue
        Try
            pMouse.SetCursor(2) ' Start Wait

            Dim l As Integer = 0

            '' Create a list of circle-layers to be used to constuct BestPatches
            pLstFLayer = New List(Of ESRI.ArcGIS.Carto.IFeatureLayer)

            pUtilsGP = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass()
            pGP = New ESRI.ArcGIS.Geoprocessing.GeoProcessorClass()
            ' The caller's geoprocessor settings are saved here and restored both in the Finally
            ' block and after L_EXIT.
            bAddOutputsToMap = pGP.AddOutputsToMap
            bOverwriteOutput = pGP.OverwriteOutput
            sSnapRaster = pGP.GetEnvironmentValue("SnapRaster")
            pGP.AddOutputsToMap = False
            ' Overwriting is needed because every offset writes tables and classes whose names
            ' repeat across runs with the same layer and radius.
            pGP.OverwriteOutput = True

            Dim sIsOK As String

            ' Python code block for CalculateField: IsOK returns 1 when val is at least level and
            ' 0 otherwise, so with level 50 a ValueSum of 50 gives 1 and 49.9 gives 0.
            sIsOK = "def IsOK(val, level):"
            sIsOK = sIsOK & vbCrLf & Space(4) & "i = 0"
            sIsOK = sIsOK & vbCrLf & Space(4) & "if(val>=level):"
            sIsOK = sIsOK & vbCrLf & Space(8) & "i = 1"
            sIsOK = sIsOK & vbCrLf & Space(4) & "else:"
            sIsOK = sIsOK & vbCrLf & Space(8) & "i = 0"
            sIsOK = sIsOK & vbCrLf & Space(4) & "return i"

            pFC = pFLPatch.FeatureClass

            Dim pSpRef As ISpatialReference
            pSpRef = CType(pFC, IGeoDataset).SpatialReference

            '' One of the applications of this task is to define many layers.
            '' Thus, we need the layer name to identify a layer.
            sLayerTagName = pApLayerUnitPatch.Name

            sOutTempLocation = pApLayerUnitPatch.FullDataPath

            ' A trailing backslash is needed because names are appended straight onto these paths.
            If sOutTempLocation.EndsWith("\") Then
            Else
                sOutTempLocation = sOutTempLocation & "\"
            End If

            sOutLocation = pApLayerUnitPatch.TargetLocation

            If sOutLocation.EndsWith("\") Then
            Else
                sOutLocation = sOutLocation & "\"
            End If

            ' The radius is rounded to a whole number for both the name and the geometry, so dR
            ' 99.6 gives the name "100" and circles of radius 100.
            sTempName = CStr(CInt(dR))

            dR = CInt(dR)

            sOutName = sTempName.Trim
            Dim nStep As Integer

            ' The offset step splits the radius into nSteps+1 parts, so dR 100 with nSteps 3 gives
            ' nStep 25, offsets 0, 25, 50 and 75 on each axis, and 16 layouts in all.
            nStep = CInt(dR / (nSteps + 1))

            Dim x0 As Double
            Dim y0 As Double

            ' x0 and y0 come from the integer nStep, so the offsets are whole numbers and the
            ' prefix reads like "100_25_50".
            For i As Integer = 0 To nSteps
                x0 = i * nStep
                For j = 0 To nSteps
                    ' Cancelling returns Nothing before any summary row is written; the layers
                    ' added to the map so far are removed at L_EXIT.
                    If (TypeOf trackCancel Is ITrackCancel) Then
                        If trackCancel.Continue = False Then
                            GoTo L_EXIT
                        End If
                    End If

                    y0 = j * nStep

                    Dim sPrefix As String

                    sPrefix = sOutName & "_" & CStr(x0) & "_" & CStr(y0)

                    Dim sCenterLayerName As String
                    Dim sCircleLayerName As String
                    Dim sTableName As String

                    ' Every output name carries the layer tag and the offset prefix, so the names
                    ' stay distinct across offsets and across layers of the same task.
                    sCenterLayerName = sLayerTagName & "_Center_" & sPrefix
                    sCircleLayerName = sLayerTagName & "_Circle_" & sPrefix
                    sTableName = sLayerTagName & "_TBL_" & sPrefix

                    Dim sMsg As String
                    sMsg = "Construct " & sCenterLayerName & "... " _
                         & ApConfigBasic.GetDSMsg(nTicks, -1, 10000000, "0.00", "s")
                    SetMsg(sMsg)
                    nTicks = DateTime.Now.Ticks

                    Try
                        pMouse.SetCursor(2) ' Start Wait

                        ' A temporary point layer takes its fields, target location and target
                        ' dataset from the unit patch layer and is created in the patch class's
                        ' spatial reference, to hold the circle centers for this offset.
                        Dim pALCenter As ApLayer
                        pALCenter = New ApLayer
                        With pALCenter
                            .TagName = sCenterLayerName
                            .Name = sCenterLayerName
                            .LayerType = ApLayer.ApLayerType.LT_Temporary
                            .ShapeType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint
                            .CanCreate = ApLayer.ApLayerCreation.CR_CreateAndUse
                        End With
                        pALCenter.Fields = pApLayerUnitPatch.Fields
                        pALCenter.TargetLocation = pApLayerUnitPatch.TargetLocation
                        pALCenter.TargetDataset = pApLayerUnitPatch.TargetDataset

                        '' Finally, convert pALCenter to a FeatureLayer
                        pApProgMgr.pUtils.CreateFeatureLayerFromApLayer(pALCenter, pWorkspace, pFC.OIDFieldName, pFC.ShapeFieldName, pSpRef)
                        Dim pFCNewCntrPnt As ESRI.ArcGIS.Geodatabase.IFeatureClass
                        pFCNewCntrPnt = CType(pALCenter.pLayer, IFeatureLayer).FeatureClass

                        s = sOutTempLocation & sCircleLayerName

                        Dim nCntrPnts As Integer

                        ' ConstructCirclesDXDY writes the circle polygons to the temp path given
                        ' here, and the same path is later used as the zone input. nCntrPnts is
                        ' reported afterwards as the number of circles.
                        pFCPatchBufferBest = ConstructCirclesDXDY(pFLPatch, pFCNewCntrPnt, dR, x0, y0, dLevel, sOutTempLocation & sCircleLayerName, nCntrPnts, debugLevel, trackCancel, messages)

                        ' This layer shows the center-point class and is kept in pLstCenterFL only
                        ' so that L_EXIT can remove it from the map.
                        Dim pFLCircles As New FeatureLayer
                        pFLCircles.FeatureClass = pFCNewCntrPnt
                        pFLCircles.Name = pFCNewCntrPnt.AliasName
                        pMap.AddLayer(pFLCircles)
                        pFLCircles.Visible = False
                        pLstCenterFL.Add(pFLCircles)

                        ' The circle layer is added hidden to the map because the join and the
                        ' CalculateField calls below address it by its layer name.
                        pFLCircleBestTmp = New FeatureLayer
                        pFLCircleBestTmp.FeatureClass = pFCPatchBufferBest
                        pFLCircleBestTmp.Name = pFCPatchBufferBest.AliasName
                        pMap.AddLayer(pFLCircleBestTmp)
                        pFLCircleBestTmp.Visible = False

                        ' Every circle layer that gets this far is later scored and removed at
                        ' L_EXIT, even if a later step for its offset fails.
                        pLstFLayer.Add(pFLCircleBestTmp)

                        sMsg = CStr(nCntrPnts) & " circle polygons are created and saved to " & s & ". Getting Zonal Values.... dt=" _
                            & ApConfigBasic.GetDSMsg(nTicks, -1, 10000000, "0.00", "s")
                        SetMsg(sMsg)
                        nTicks = DateTime.Now.Ticks

                        pMouse.SetCursor(2) ' Start Wait

                        '' Do zonal statistics to get sum
                        Dim sTableFullPath As String
                        sTableFullPath = sOutLocation & sTableName

                        '' ZonalStatisticsAsTable (in_zone_data, zone_field, in_value_raster, out_table, {ignore_nodata}, {statistics_type})
                        pV1 = New ESRI.ArcGIS.esriSystem.VarArray
                        pV1.Add(sOutTempLocation & sCircleLayerName)
                        pV1.Add(pFCPatchBufferBest.OIDFieldName)
                        pV1.Add(sFitRasterPath)
                        pV1.Add(sTableFullPath)
                        pV1.Add("DATA")
                        pGP.AddOutputsToMap = False
                        pGP.Execute("ZonalStatisticsAsTable_sa", pV1, Nothing)

                        sMsg = "Done with ZonalStatistics. Updating ValueSum and IsValid fields on " & nCntrPnts & " features. dt = " _
                            & ApConfigBasic.GetDSMsg(nTicks, -1, 10000000, "0.00", "s")
                        SetMsg(sMsg)
                        nTicks = DateTime.Now.Ticks

                        pMouse.SetCursor(2) ' Start Wait

                        ' The sum column is looked for as SUM, then SUM_. If neither exists, the
                        ' user picks any numeric column from a dialog.
                        pTblMult = TryToOpenTableFromString(sTableFullPath, pUtilsGP)

                        If pTblMult.Fields.FindField(sFldNameNew) >= 0 Then
                        Else
                            sFldNameNew = "SUM_"

                            If pTblMult.Fields.FindField(sFldNameNew) >= 0 Then
                            Else
                                Dim pLD As ESRI.ArcGIS.Framework.IListDialog
                                pLD = New ESRI.ArcGIS.Framework.ListDialogClass

                                Dim pValueList As String()
                                Dim nList As Integer
                                nList = 0
                                ReDim pValueList(-1)

                                For l = 0 To pTblMult.Fields.FieldCount - 1
                                    Dim pFld As ESRI.ArcGIS.Geodatabase.IField

                                    pFld = pTblMult.Fields.Field(l)

                                    If (pFld.Type = esriFieldType.esriFieldTypeDouble) _
                                        OrElse (pFld.Type = esriFieldType.esriFieldTypeSingle) _
                                        OrElse (pFld.Type = esriFieldType.esriFieldTypeInteger) _
                                        OrElse (pFld.Type = esriFieldType.esriFieldTypeSmallInteger) Then
                                        ' pValueList grows in step with the dialog entries, so the
                                        ' index in pLD.Choice points straight at the chosen field
                                        ' name.
                                        ReDim Preserve pValueList(nList)
                                        pValueList(nList) = pFld.Name
                                        pLD.AddString(pFld.Name)
                                        nList = nList + 1
                                    End If
                                Next l

                                ' If the dialog is cancelled, sFldNameNew stays "SUM_" and is used
                                ' as is in the expression below.
                                Dim bHasChosen As Boolean = pLD.DoModal("Select a field", 0, pApProgMgr.pApp.hWnd)

                                If bHasChosen Then
                                    sFldNameNew = pValueList(pLD.Choice)
                                End If
                            End If
                        End If

                        '' Join table with layer
                        JoinTableToLayer(pFLCircleBestTmp, pTblMult, pFCPatchBufferBest.OIDFieldName, pFCPatchBufferBest.OIDFieldName & "_1")
                        '' Calculating new values
                        Dim sValue As String
                        ' After the join the fields are qualified by their source, so the table's
                        ' sum is read as !table.field! and the target is named alias.ValueSum.
                        sValue = "!" & sTableName & "." & sFldNameNew & "!"

                        '' Calculate ValueSum field
                        Dim sField As String
                        sField = pFCPatchBufferBest.AliasName & ".ValueSum"

                        pV1 = New ESRI.ArcGIS.esriSystem.VarArray
                        pV1.Add(pFLCircleBestTmp.Name)
                        pV1.Add(sField)     ' Result goes here. This one is normal
                        pV1.Add(sValue)     ' This is from value_Sum in tbl. This is after join
                        pV1.Add("PYTHON")

                        pGP.Execute("CalculateField_management", pV1, Nothing)

                        sMsg = "ValueSum field values are calculated. dt=" _
                            & ApConfigBasic.GetDSMsg(nTicks, -1, 10000000, "0.00", "s")
                        SetMsg(sMsg)
                        nTicks = DateTime.Now.Ticks

                        pMouse.SetCursor(2) ' Start Wait

                        ' IsValid field
                        If dLevel > 0 Then
                            ' sValue now holds the qualified ValueSum field name, which is passed
                            ' to IsOK as the value being tested.
                            sValue = sField
                            sField = pFCPatchBufferBest.AliasName & "." & FN_IsValid
                            pV1 = New ESRI.ArcGIS.esriSystem.VarArray
                            pV1.Add(pFLCircleBestTmp.Name)
                            pV1.Add(sField)
                            ' The level is written with the invariant culture so the Python
                            ' literal always uses a decimal point, for example 2.5 and not 2,5.
                            pV1.Add("IsOK(" & "!" & sValue & "!," & dLevel.ToString(System.Globalization.CultureInfo.InvariantCulture) & ")")
                            pV1.Add("Python")
                            pV1.Add(sIsOK)
                            pGP.Execute("CalculateField_management", pV1, Nothing)
                            pMouse.SetCursor(2) ' Start Wait

                            sMsg = "IsValid field values are calculated. dt=" _
                                & ApConfigBasic.GetDSMsg(nTicks, -1, 10000000, "0.00", "s")
                            SetMsg(sMsg)
                            nTicks = DateTime.Now.Ticks
                        End If

                    Catch ex As Exception
                        ' A failure is only logged. The loop moves on to the next offset, and a
                        ' layer already in pLstFLayer is still scored.
                        Write2Log("DoUnitPatch60OP: " & "-3696" & ex.ToString, False)
                    Finally
                        '' Remove join
                        Dim pDB As ESRI.ArcGIS.Geodatabase.IDataset

                        Try
                            ' The join is removed by the table's dataset name and the zonal table
                            ' is then deleted. Any error here is ignored so the offset loop goes
                            ' on.
                            pDB = CType(pTblMult, ESRI.ArcGIS.Geodatabase.IDataset)

                            pV1 = New ESRI.ArcGIS.esriSystem.VarArray
                            pV1.Add(pFLCircleBestTmp.Name)
                            pV1.Add(pDB.Name)
                            pGP.Execute("RemoveJoin_Management", pV1, Nothing)

                            If pDB.CanDelete Then pDB.Delete()
                            pMouse.SetCursor(2) ' Start Wait

                            sMsg = "RemoveJoin_Management(" & pFLCircleBestTmp.Name & "," & pDB.Name & ") . dt=" _
                                  & ApConfigBasic.GetDSMsg(nTicks, -1, 10000000, "0.00", "s")
                            SetMsg(sMsg)
                            nTicks = DateTime.Now.Ticks
                        Catch ex2 As Exception

                        End Try
                    End Try
                Next
            Next

            ' Field indexes of the summary table. It gets one row per scored circle layer here and
            ' one more row for the Best layer later.
            nCircleCount = pTable.Fields.FindField(FN_ValidCount)
            nValueSumFld = pTable.Fields.FindField("ValueSum")

            nLayerFld = pTable.Fields.FindField(FN_LayerName)

            pCursor = pTable.Search(Nothing, False)

            For Each pFCircleCurr In pLstFLayer
                Try
                    pFC = pFCircleCurr.FeatureClass
                    Dim nIdxValueSum As Integer
                    nIdxValueSum = pFC.Fields.FindField("ValueSum")

                    pQF = New ESRI.ArcGIS.Geodatabase.QueryFilterClass
                    ' Only circles marked valid count toward a layer's score.
                    pQF.WhereClause = FN_IsValid & "=1"
                    pFCursorCircle = pFC.Search(pQF, False)
                    pFeature = pFCursorCircle.NextFeature()

                    Dim dSum As Double = 0
                    Dim nCnt As Integer = 0
                    Dim dVal As Double

                    While (Not pFeature Is Nothing)
                        Try
                            ' A circle whose ValueSum cannot be read, for example a null, is
                            ' logged and left out of both the count and the sum.
                            dVal = pFeature.Value(nIdxValueSum)
                            dSum = dSum + dVal
                            nCnt = nCnt + 1
                        Catch ex4 As Exception
                            Write2Log("DoUnitPatch60OP: " & "-3649 " & ex4.ToString(), False)
                        End Try
                        pFeature = pFCursorCircle.NextFeature()
                    End While

                    ' Layers are ranked by valid count first and by sum only on a tie. For (count,
                    ' sum) of (3,10), (4,5) and (4,8), the second beats the first on count and the
                    ' third beats the second on sum.
                    If nCnt > nMaxCnt Then
                        nMaxCnt = nCnt
                        dMaxSum = dSum
                        pFCircleBest = pFCircleCurr
                    ElseIf nCnt = nMaxCnt Then
                        '' Take sum
                        If dSum > dMaxSum Then
                            dMaxSum = dSum
                            pFCircleBest = pFCircleCurr
                        End If
                    End If

                    Dim pRowToStoreBest As ESRI.ArcGIS.Geodatabase.IRow
                    ' Each layer's summary row stores its class alias, its valid count and its
                    ' sum, whether or not it ended up best.
                    pRowToStoreBest = pTable.CreateRow

                    pRowToStoreBest.Value(nLayerFld) = pFC.AliasName
                    pRowToStoreBest.Value(nCircleCount) = nCnt
                    pRowToStoreBest.Value(nValueSumFld) = dSum
                    pRowToStoreBest.Store()
                    pMouse.SetCursor(2) ' Start Wait

                Catch ex3 As Exception
                    Write2Log("DoUnitPatch60OP: " & "-3673 " & ex3.ToString(), False)
                Finally
                    If Not pFCursorCircle Is Nothing Then
                        Runtime.InteropServices.Marshal.ReleaseComObject(pFCursorCircle)
                        pFCursorCircle = Nothing
                    End If
                End Try

            Next

        Catch ex As Exception
            Write2Log("DoUnitPatch60OP: " & "-3683 " & ex.ToString(), False)
        Finally
            If Not pCursor Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
            ' Any edit session left open by the geoprocessing helper is closed without saving.
            If Not pUtilsGP Is Nothing Then pUtilsGP.CleanupEditSession(False)
        End Try

        Try
        ' Runs only when some layer was scored. Otherwise the function returns Nothing after
        ' removing the temporary layers.
        If Not pFCircleBest Is Nothing Then
            '' We have chosen best circle patch layer
            Dim sFCircleBest As String

            sFCircleBest = sLayerTagName & "_" & sOutName & "_Best"

            Dim sMsg As String
            sMsg = "Constructing " & sFCircleBest & " layer from " & pFCircleBest.Name & " dt=" _
                 & ApConfigBasic.GetDSMsg(nTicks, -1, 10000000, "0.00", "s")
            SetMsg(sMsg)
            nTicks = DateTime.Now.Ticks

            '' Copy to DataSource
            pGP.AddOutputsToMap = True
            pV1 = New ESRI.ArcGIS.esriSystem.VarArray
            pV1.Add(pFCircleBest)
            pV1.Add(sOutTempLocation & sFCircleBest)
            pGP.Execute("CopyFeatures_management", pV1, Nothing)
            pV1 = New ESRI.ArcGIS.esriSystem.VarArray
            ' Adds a nullable text field of length 80 for the layer name. The empty arguments
            ' leave the tool defaults.
            pV1.Add(sOutTempLocation & sFCircleBest)
            pV1.Add(FN_LayerName)
            pV1.Add("TEXT")
            pV1.Add("")
            pV1.Add("")
            pV1.Add("80")
            pV1.Add("")
            pV1.Add("NULLABLE")
            pV1.Add("")
            pGP.Execute("AddField_management", pV1, Nothing)

            pV1 = New ESRI.ArcGIS.esriSystem.VarArray
            pV1.Add(sOutTempLocation & sFCircleBest)
            pV1.Add(FN_LayerName)
            ' The name is wrapped in quotes so Python treats it as a string literal, and every
            ' copied circle gets the best layer's name.
            pV1.Add("""" & pFCircleBest.Name & """")
            pV1.Add("PYTHON")

            pGP.Execute("CalculateField_management", pV1, Nothing)

            sMsg = "Done, constructing " & sFCircleBest & " layer from " & pFCircleBest.Name & ". dt=" _
                 & ApConfigBasic.GetDSMsg(nTicks, -1, 10000000, "0.00", "s")
            SetMsg(sMsg)
            nTicks = DateTime.Now.Ticks

            '' Remove features where ValueSum is NULL (null data)
            pGP.AddOutputsToMap = False
            Dim sFLWithNullData As String
            sFLWithNullData = "FLWithNullData"
            Dim sDefQueryNullData As String
            sDefQueryNullData = "ValueSum is NULL"
            pV1 = New ESRI.ArcGIS.esriSystem.VarArray
            pV1.Add(sOutTempLocation & sFCircleBest)
            pV1.Add(sFLWithNullData)
            pV1.Add(sDefQueryNullData)

            pGP.Execute("MakeFeatureLayer_management", pV1, Nothing)

            pV1 = New ESRI.ArcGIS.esriSystem.VarArray
            pV1.Add(sFLWithNullData)
            pGP.Execute("DeleteFeatures_Management", pV1, Nothing)

            pMouse.SetCursor(2) ' Start Wait

            pFCSldBest = TryToOpenFeatureClassFromString(sOutTempLocation & sFCircleBest, pUtilsGP)

            '' Dissolve mult and best tables
            If Not pFCSldBest Is Nothing Then
                Dim sDsldCircle As String
                ' Dissolving the best layer on IsValid merges all its valid circles into one
                ' shape, which becomes the starting footprint that other layers' circles must not
                ' touch.
                sDsldCircle = "%scratchworkspace%" & "\" & pFCircleBest.Name & "_Dsld"
                pV1 = New ESRI.ArcGIS.esriSystem.VarArray
                pV1.Add(pFCircleBest)
                pV1.Add(sDsldCircle)
                pV1.Add(FN_IsValid)
                pGP.Execute("Dissolve_management", pV1, Nothing)
                Dim pPolyGon As ESRI.ArcGIS.Geometry.IPolygon
                Dim pFE As ESRI.ArcGIS.Geodatabase.IFeature
                Dim pFESld As ESRI.ArcGIS.Geodatabase.IFeature
                Dim pRelOp As ESRI.ArcGIS.Geometry.IRelationalOperator
                Dim nFE As Integer = 0
                Dim pAdded As ESRI.ArcGIS.Geometry.IGeometry

                Try
                    Dim nLayerFldSld As Integer
                    nLayerFldSld = pFCSldBest.Fields.FindField(FN_LayerName)

                    Dim nSumFldSld As Integer
                    nSumFldSld = pFCSldBest.Fields.FindField("ValueSum")
                    Dim pFCDSldCircle As ESRI.ArcGIS.Geodatabase.IFeatureClass
                    pFCDSldCircle = TryToOpenFeatureClassFromString(sDsldCircle, pUtilsGP)
                    '' Find all the patches where IsValid=1
                    If pFCDSldCircle.Fields.FindField(FN_IsValid) >= 0 Then
                        pQF = New ESRI.ArcGIS.Geodatabase.QueryFilterClass
                        pQF.WhereClause = FN_IsValid & "=1"
                    Else
                        pQF = New ESRI.ArcGIS.Geodatabase.QueryFilterClass
                        pQF.WhereClause = pFCircleBest.Name & "_" & FN_IsValid & "=1"
                    End If
                    pFCursorCircle = pFCDSldCircle.Search(pQF, False)
                    pFeature = pFCursorCircle.NextFeature()

                    If Not pFeature Is Nothing Then
                        ' Only the first dissolved feature is used. It holds the merged IsValid=1
                        ' circles, and if there are none, no circles are added.
                        pRelOp = CType(pFeature.ShapeCopy, ESRI.ArcGIS.Geometry.IPolygon)

                        For Each pFCircleCurr In pLstFLayer
                            Try
                                ' The best layer is skipped because its circles are already in the
                                ' copy.
                                If pFCircleCurr.Name = pFCircleBest.Name Then
                                Else
                                    sMsg = "Trying to add additional circles to " & sFCircleBest & " layer from " & pFCircleCurr.Name & ". dt=" _
                                        & ApConfigBasic.GetDSMsg(nTicks, -1, 10000000, "0.00", "s")
                                    SetMsg(sMsg)
                                    nTicks = DateTime.Now.Ticks

                                    pMouse.SetCursor(2) ' Start Wait

                                    pFC = pFCircleCurr.FeatureClass
                                    '' Go through all the patches.
                                    '' Find all the patches where IsValid=1
                                    pQF = New ESRI.ArcGIS.Geodatabase.QueryFilterClass
                                    pQF.WhereClause = FN_IsValid & "=1"

                                    pFCursor = pFC.Search(pQF, False)
                                    pAdded = Nothing
                                    pFE = pFCursor.NextFeature()
                                    While Not pFE Is Nothing
                                        pPolyGon = CType(pFE.ShapeCopy, ESRI.ArcGIS.Geometry.IPolygon)

                                        ' Candidates are tested against the union of the best
                                        ' layer's valid circles. After each layer, the circles taken
                                        ' from it join the union, so later layers are tested against
                                        ' them as well.
                                        If pRelOp.Disjoint(pPolyGon) Then
                                            ''Pair layers with patches. Select next patch-feature where the circle is not contained in the patch-buffer-circle
                                            ''IF(disjoint) add circle to Best layer; 
                                            ''get circle->SUM_;  SUM = SUM + SUM_
                                            pFESld = pFCSldBest.CreateFeature

                                            ' Attributes are copied first, and the layer name and
                                            ' the shape are then set over them, so each added
                                            ' circle records the layer it came from.
                                            CopyAttributes(pFESld, pFE, Nothing)

                                            If nLayerFldSld >= 0 Then pFESld.Value(nLayerFldSld) = pFC.AliasName

                                            If nLayerFldSld >= 0 Then
                                                Try
                                                    ' The added circle's ValueSum is added to dMaxSum,
                                                    ' but nMaxCnt is left as the best layer's own valid
                                                    ' count.
                                                    dMaxSum = dMaxSum + pFESld.Value(nSumFldSld)
                                                Catch ex4 As Exception
                                                    Write2Log("DoUnitPatch60OP: " & "-3797 " & ex4.ToString(), False)
                                                End Try
                                            End If

                                            pFESld.Shape = pPolyGon
                                            pFESld.Store()
                                            If pAdded Is Nothing Then
                                                pAdded = pPolyGon
                                            Else
                                                pAdded = CType(pAdded, ESRI.ArcGIS.Geometry.ITopologicalOperator).Union(pPolyGon)
                                            End If
                                            nFE = nFE + 1

                                            sMsg = CStr(nFE) & " unit patche(s) added to " _
                                                & sOutTempLocation & sLayerTagName _
                                                & "_Best layer."
                                            SetMsg(sMsg)

                                        End If
                                        pFE = pFCursor.NextFeature()
                                    End While
                                    ' The circles taken from this layer join the footprint, so
                                    ' circles from later layers must also keep clear of them.
                                    If Not pAdded Is Nothing Then pRelOp = CType(pRelOp, ESRI.ArcGIS.Geometry.ITopologicalOperator).Union(pAdded)
                                End If

                                pMouse.SetCursor(2) ' Start Wait

                            Catch ex3 As Exception
                                Write2Log("DoUnitPatch60OP: " & "-3811 " & ex3.ToString(), False)
                            Finally
                                If Not pFCursor Is Nothing Then
                                    Runtime.InteropServices.Marshal.ReleaseComObject(pFCursor)
                                    pFCursor = Nothing
                                End If
                            End Try

                        Next
                    End If
                Catch ex As Exception
                    Write2Log("DoUnitPatch60OP -3924 " & ex.ToString(), False)
                Finally
                    If Not pFCursorCircle Is Nothing Then
                        Runtime.InteropServices.Marshal.ReleaseComObject(pFCursorCircle)
                        pFCursorCircle = Nothing
                    End If

                End Try

                Dim pRowToStoreLMax As ESRI.ArcGIS.Geodatabase.IRow
                pRowToStoreLMax = pTable.CreateRow

                ' The final summary row is labelled with the Best name and holds the best layer's
                ' count together with the sum increased by the added circles.
                pRowToStoreLMax.Value(nLayerFld) = sFCircleBest
                pRowToStoreLMax.Value(nCircleCount) = nMaxCnt
                pRowToStoreLMax.Value(nValueSumFld) = dMaxSum
                pRowToStoreLMax.Store()

            End If

        End If

        ' The returned class is the Best copy with the added circles, or Nothing if the copy could
        ' not be opened.
        pOutFD = pFCSldBest
        Finally
            ' A failing tool above still puts the saved settings back.
            If Not pGP Is Nothing Then
                pGP.AddOutputsToMap = bAddOutputsToMap
                pGP.OverwriteOutput = bOverwriteOutput
            End If
        End Try
' Reached both after normal completion and after a cancel. A cancel skips the Try block above, so
' the settings are restored again here.
L_EXIT:
        ' Only the map layers are removed. The circle classes and the Best copy stay on disk.
        For Each pFLTmp As ESRI.ArcGIS.Carto.IFeatureLayer In pLstCenterFL
            pMap.DeleteLayer(pFLTmp)
        Next
        If Not pLstFLayer Is Nothing Then
            For Each pFLTmp As ESRI.ArcGIS.Carto.IFeatureLayer In pLstFLayer
                pMap.DeleteLayer(pFLTmp)
            Next
        End If
        If Not pGP Is Nothing Then
            pGP.AddOutputsToMap = bAddOutputsToMap
            pGP.OverwriteOutput = bOverwriteOutput
        End If
        Return pOutFD

    End Function
#End Region

End Class
