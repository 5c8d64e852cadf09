' Builds candidate circle layers over a functional patch layer at a grid of center offsets, scores
' each layer against a fit grid raster, and merges the best-scoring layer with non-overlapping
' circles from the others. DoUnitPatch60 sets up a geoprocessor and clips the fit grid to the
' patches once. For every X/Y offset it creates a center point class and a circle class, runs
' zonal statistics, and writes ValueSum and IsValid through a temporary table join. It then writes
' a summary table with one row per circle layer and picks the layer with the most valid circles.
' That layer is copied to a "_Best" class, which receives valid circles from other layers that are
' disjoint from the best layer's valid area. Geoprocessor settings saved at the start are restored
' in the outer Finally block, whether or not a step fails.
Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.SpatialAnalyst

Imports ESRI.PRIREFEN.ApFramework

Partial Public Class ApConfig
    Inherits ApConfigWork

#Region "Unit Patches"

    ''' <summary>
    ''' dR is passed on as the circle radius and also sets the offset spacing, nSteps sets how many
    ''' offsets there are per axis, and dLevel is the ValueSum threshold behind IsValid. Returns
    ''' every circle layer built, whether or not its scoring succeeded.
    ''' </summary>
    Public Shared Function DoUnitPatch60(cApLayers As ApLayers, dR As Double, nSteps As Double, dLevel As Double, _
                                        Optional debugLevel As Integer = 15) As List(Of IFeatureLayer)

        Dim sMsg As String
        ' Both hold DateTime ticks. sngDT is reset after each progress message, so each message
        ' reports the time since the previous step; sngTot keeps the start of the whole run for
        ' the final message.
        Dim sngDT As Long
        Dim sngTot As Long
        Dim i As Integer = 0

        Dim dCenterX As Double = 0   ' X coordinate of the center point of the target circle
        Dim dCenterY As Double = 0   ' Y coordinate of the center point of the target circle
        sngTot = DateTime.Now.Ticks
        sngDT = DateTime.Now.Ticks
        Dim idx As Integer = 0
        Dim lstCircles As List(Of IFeatureLayer)
        Dim pLayFitGrid As ApLayer
        Dim pGeoProc As IGeoProcessor
        Dim pMouseCursor As IMouseCursor
        Dim gpAddPrevious As Boolean
        Dim gpOverwrite As Boolean
        Dim strBValue As String = Nothing
        Dim pGPUtil As IGPUtilities2
        ' Declared outside the offset loops, so a fallback name found or picked for one offset
        ' stays in force for every later offset.
        Dim strCName As String = "SUM"
        ' Python code block for CalculateField. Its indentation is built with Space(4) and
        ' Space(8) after vbCrLf and must stay valid Python. IsOK returns 1 when val >= level, else
        ' 0; for example val 3.2 and level 2.5 give 1.
        Dim strBaseOnStorageCapacity As String = "def IsOK(val, level):"
        strBaseOnStorageCapacity = strBaseOnStorageCapacity & vbCrLf & Space(4) & "i = 0"
        strBaseOnStorageCapacity = strBaseOnStorageCapacity & vbCrLf & Space(4) & "if(val>=level):"
        strBaseOnStorageCapacity = strBaseOnStorageCapacity & vbCrLf & Space(8) & "i = 1"
        strBaseOnStorageCapacity = strBaseOnStorageCapacity & vbCrLf & Space(4) & "else:"
        strBaseOnStorageCapacity = strBaseOnStorageCapacity & vbCrLf & Space(8) & "i = 0"
        strBaseOnStorageCapacity = strBaseOnStorageCapacity & vbCrLf & Space(4) & "return i"
        Try
            Dim pCursor As ICursor
            Dim pFeatCur As IFeatureCursor
            Dim pFClass As IFeatureClass
            Dim pCntFClass As IFeatureClass
            Dim pFLay As IFeatureLayer
            Dim tFLay As IFeatureLayer
            Dim pTbl As ITable
            pMouseCursor = New MouseCursor
            pMouseCursor.SetCursor(2)
            lstCircles = New List(Of IFeatureLayer)
            pGPUtil = New GPUtilities
            'create a new geoprocesor
            pGeoProc = New GeoProcessor
            'store the previous values
            gpAddPrevious = pGeoProc.AddOutputsToMap
            gpOverwrite = pGeoProc.OverwriteOutput
            strBValue = pGeoProc.GetEnvironmentValue("SnapRaster")
            pGeoProc.AddOutputsToMap = False
            pGeoProc.OverwriteOutput = True
            Dim pLayEFMHD As ApLayer
            ' The EFMHD layer supplies the map name used as the prefix of every output name, plus
            ' the field list and target location for the center classes.
            pLayEFMHD = cApLayers.GetApLayerByTagName(LN_EFMHD)
            Dim strMapName As String = pLayEFMHD.Name
            Dim pLFtPatch As ApLayer = cApLayers.GetApLayerByTagName(LN_FUNCTIONALPATCH)
            Dim pFTPatchFLay As IFeatureLayer = pLFtPatch.pLayer
            Dim pFTPatchFclass As IFeatureClass = pFTPatchFLay.FeatureClass
            Dim pGDS As IGeoDataset
            pGDS = pFTPatchFclass
            Dim pSpatRefFC As ISpatialReference = pGDS.SpatialReference
            Dim intIndex As Integer
            intIndex = pFTPatchFclass.Fields.FindField("HYDROID")
            pLayFitGrid = cApLayers.GetApLayerByTagName(LN_FITGRID)

            '########################################################################################################
            '  create the fitgrid layer
            '- take the fitgrid and extract it by functional polygon
            pGeoProc.SetEnvironmentValue("SnapRaster", pLayFitGrid.FullDataPathFC)
            ' Only the clipped raster is added to the map; output adding is switched off again
            ' right after.
            pGeoProc.AddOutputsToMap = True
            ' The geoprocessor resolves the scratch workspace token. The clipped raster is the
            ' value raster for every zonal statistics call below.
            Dim strFitGridLocal As String = "%scratchworkspace%\FitGrid"
            Dim pVarArr As IVariantArray
            pVarArr = New VarArray
            pVarArr.Add(pLayFitGrid.FullDataPathFC)
            pVarArr.Add(pFTPatchFLay)
            pVarArr.Add(strFitGridLocal)
            pGeoProc.Execute("ExtractByMask", pVarArr, Nothing)
            pGeoProc.AddOutputsToMap = False


            Dim pWS As IWorkspace
            Dim pDS As IDataset
            ' Center feature classes for all offsets are created in this workspace.
            pWS = pApProgMgr.pUtils.OpenFeatureWorkspace(pLayEFMHD.TargetLocation)
            ' Reuses a map with the EFMHD name and makes it active, or creates one, so every layer
            ' added below lands in that map.
            Dim pMap As IMap = pApProgMgr.pUtils.GetMapByName(pApProgMgr.pMxDoc, strMapName)
            If pMap Is Nothing Then
                pMap = pApProgMgr.pUtils.CreateMap(pApProgMgr.pMxDoc, strMapName, True, "")
            Else
                pApProgMgr.pMxDoc.ActiveView = pMap
            End If
            ' add the functional patch and Fitgrid layers to the map document
            pMap.AddLayer(pFTPatchFLay)
            pMap.AddLayer(pLayFitGrid.pLayer)


            pLayEFMHD.TargetDataset = pLayEFMHD.Name
            ' Adds a trailing backslash when one is missing, so output names can be appended
            ' directly to both paths.
            Dim strTargetDataPath As String = IIf(pLayEFMHD.FullDataPath.EndsWith("\"), pLayEFMHD.FullDataPath, pLayEFMHD.FullDataPath & "\")
            Dim strTargetLoc As String = IIf(pLayEFMHD.TargetLocation.EndsWith("\"), pLayEFMHD.TargetLocation, pLayEFMHD.TargetLocation & "\")
            Dim strTable As String


            ' Loop through the number of steps in the X direction
            ' moving in the given direction
            Dim nPts As Integer

            Dim r1 As Integer
            ' r1 is an Integer, so the Double quotient is rounded to the nearest whole number with
            ' ties to even. For dR=100 and nSteps=3, r1=25 and the offsets are 0, 25, 50 and 75 on
            ' each axis. For dR=10 and nSteps=3, 2.5 becomes 2.
            r1 = dR / (nSteps + 1)
            ' Runs nSteps+1 times per axis, so nSteps=3 gives 16 offset pairs in all. CInt rounds
            ' a fractional nSteps the same way.
            For i = 0 To CInt(nSteps)
                dCenterX = i * r1

                ' Loop through the number of steps in the Y direction
                ' moving in the given direction
                For j = 0 To CInt(nSteps)
                    Dim pApLayer As ApLayer
                    Dim pFLay2 As IFeatureLayer
                    dCenterY = j * r1
                    ' The offsets become part of every output name; offsets 25 and 50 give the
                    ' suffix "25_50".
                    Dim strX As String = dCenterX
                    Dim strY As String = dCenterY
                    Dim strSuffix As String = strX & "_" & strY
                    Dim strCenterLName As String = strMapName & "_Center_" & strSuffix
                    Dim strCircleLName As String = strMapName & "_Circle_" & strSuffix
                    Dim strTableLName As String = strMapName & "_TBL_" & strSuffix
                    sMsg = "Construct " & strCenterLName & "... " & GetDSMsg(sngDT, -1, 10000000, "0.00", "s")
                    SetMsg(sMsg)
                    sngDT = DateTime.Now.Ticks

                    Try
                        pMouseCursor.SetCursor(2)
                        ' Each offset gets its own center point class, carrying the EFMHD fields
                        ' and stored in the same target location and dataset.
                        pApLayer = New ApLayer
                        pApLayer.TagName = strCenterLName
                        pApLayer.Name = strCenterLName
                        pApLayer.LayerType = ApLayer.ApLayerType.ExportData
                        pApLayer.ShapeType = esriGeometryType.esriGeometryPoint
                        pApLayer.CanCreate = ApLayer.ApLayerCreation.AsPoint + ApLayer.ApLayerCreation.AsPolygon
                        With pApLayer
                            .Fields = pLayEFMHD.Fields
                            .TargetLocation = pLayEFMHD.TargetLocation
                            .TargetDataset = pLayEFMHD.TargetDataset
                        End With
                        '  creates the feature layer and the feature class
                        With pApProgMgr.pUtils
                            ' Uses the functional patch class's OID and shape field names and
                            ' spatial reference, so centers, circles and patches share one
                            ' coordinate system.
                            .CreateFeatureLayerFromApLayer(pApLayer, pWS, pFTPatchFclass.OIDFieldName, pFTPatchFclass.ShapeFieldName, pSpatRefFC, _
                                                           Nothing, Nothing, Nothing, "", 0, False)

                        End With
                        pFLay = pApLayer.pLayer
                        pCntFClass = pFLay.FeatureClass

                        '### Now create circles layer based on feature layer
                        pFClass = ConstructCirclesDXDY(pFTPatchFLay, pCntFClass, dR, dCenterX, dCenterY, dLevel, _
                                                       strTargetDataPath & strCircleLName, nPts, debugLevel, Nothing, Nothing)


                        ' Both classes are wrapped in new hidden layers in the map. Only the
                        ' circle layers go into lstCircles, which drives the summary and
                        ' best-layer steps later.
                        tFLay = New FeatureLayer
                        tFLay.FeatureClass = pCntFClass
                        tFLay.Name = pCntFClass.AliasName
                        pFLay = tFLay
                        pMap.AddLayer(pFLay)
                        pFLay.Visible = False

                        tFLay = New FeatureLayer
                        tFLay.FeatureClass = pFClass
                        tFLay.Name = pFClass.AliasName
                        pFLay2 = tFLay
                        pMap.AddLayer(pFLay2)
                        pFLay2.Visible = False
                        lstCircles.Add(pFLay2)


                        sMsg = nPts & " circle polygons are created and saved to " & s & ". Getting Zonal Values.... dt=" & GetDSMsg(sngDT, -1, 10000000, "0.00", "s")
                        SetMsg(sMsg)
                        sngDT = DateTime.Now.Ticks

                        strTable = strTargetLoc & strTableLName

                        ' STATISTIC TABLE 
                        pVarArr = New VarArray
                        pVarArr.Add(strTargetDataPath & strCircleLName)
                        pVarArr.Add(pFClass.OIDFieldName)
                        pVarArr.Add(strFitGridLocal)
                        pVarArr.Add(strTable)
                        pVarArr.Add("DATA")
                        pGeoProc.AddOutputsToMap = False

                        pGeoProc.Execute("ZonalStatisticsAsTable_sa", pVarArr, Nothing)


                        sMsg = "Done with ZonalStatistics. Updating ValueSum, IsValid fields on " & nPts & " features. dt = " & GetDSMsg(sngDT, -1, 10000000, "0.00", "s")
                        SetMsg(sMsg)
                        sngDT = DateTime.Now.Ticks

                        pMouseCursor.SetCursor(2)

                        pTbl = TryToOpenTableFromString(strTable, pGPUtil)

                        ' Looks for the sum column as "SUM", then "SUM_". Failing both, it asks
                        ' the user to pick one of the table's numeric fields.
                        If pTbl.Fields.FindField(strCName) < 0 Then
                            ' try another column name
                            strCName = "SUM_"

                            If pTbl.Fields.FindField(strCName) < 0 Then

                                Dim pFld As IField
                                Dim nflds As Integer = 0
                                Dim pListDlg As IListDialog
                                pListDlg = New ListDialog
                                ' Empty array grown by one slot per numeric field. It stays
                                ' parallel to the dialog list, so the dialog's Choice index maps
                                ' straight to a field name.
                                Dim strNumeric(-1) As String
                                For idx = 0 To pTbl.Fields.FieldCount - 1
                                    pFld = pTbl.Fields.Field(idx)
                                    ' Double and Single fall through to the add step; Integer and
                                    ' SmallInteger do too; every other type is skipped with
                                    ' Continue For.
                                    If pFld.Type = esriFieldType.esriFieldTypeDouble OrElse _
                                        pFld.Type = esriFieldType.esriFieldTypeSingle Then
                                        '' pass
                                    ElseIf pFld.Type <> esriFieldType.esriFieldTypeInteger AndAlso _
                                        pFld.Type <> esriFieldType.esriFieldTypeSmallInteger Then
                                        Continue For
                                    End If
                                    ReDim Preserve strNumeric(nflds)
                                    strNumeric(nflds) = pFld.Name
                                    pListDlg.AddString(pFld.Name)
                                    nflds = nflds + 1
                                Next
                                ' If the dialog is cancelled, strCName stays "SUM_" even though
                                ' the table has no such field.
                                If pListDlg.DoModal("Select a field", 0, pApProgMgr.pApp.hWnd) Then

                                    strCName = strNumeric(pListDlg.Choice)

                                End If

                            End If

                        End If


                        ' Joins the zonal table to the circle layer on the circle OID. The table's
                        ' copy of the zone field is expected to carry a "_1" suffix, for example
                        ' OBJECTID_1.
                        Dim bJoined As Boolean = JoinTableToLayer(pFLay2, pTbl, pFClass.OIDFieldName, _
                                    pFClass.OIDFieldName & "_1", Nothing)


                        ' Joined fields must be qualified by table name, giving an expression like
                        ' !Map_TBL_0_0.SUM!.
                        Dim strPR2 As String = "!" & strTableLName & "." & strCName & "!"
                        '###################################
                        ' CALCULATE THE VALUE SUM
                        Dim sVSumfD As String = pFClass.AliasName & ".ValueSum"

                        pVarArr = New VarArray
                        pVarArr.Add(pFLay2.Name)
                        pVarArr.Add(sVSumfD)
                        pVarArr.Add(strPR2)
                        pVarArr.Add("PYTHON")

                        pGeoProc.Execute("CalculateField_management", pVarArr, Nothing)

                        pMouseCursor.SetCursor(2)

                        sMsg = "ValueSum field values are calculated. dt=" & GetDSMsg(sngDT, -1, 10000000, "0.00", "s")
                        SetMsg(sMsg)
                        sngDT = DateTime.Now.Ticks

                        ' IsValid is recalculated only for a positive level. With dLevel <= 0 it
                        ' keeps whatever values the circle construction left in it.
                        If dLevel > 0 Then
                            ' this is completely arbitrary and should be developed with technical feasibiliity in mind.

                            Dim strPR4 As String = sVSumfD

                            sVSumfD = pFClass.AliasName & ".IsValid"
                            pVarArr = New VarArray
                            pVarArr.Add(pFLay2.Name)
                            pVarArr.Add(sVSumfD)
                            ' Invariant culture keeps a decimal point in the Python call; dLevel
                            ' 0.75 yields IsOK(!Circle.ValueSum!,0.75) with the qualified field
                            ' name.
                            pVarArr.Add("IsOK(!" & strPR4 & "!," & dLevel.ToString(System.Globalization.CultureInfo.InvariantCulture) & ")")
                            pVarArr.Add("Python")
                            pVarArr.Add(strBaseOnStorageCapacity)
                            pGeoProc.Execute("CalculateField_management", pVarArr, Nothing)

                            pMouseCursor.SetCursor(2)

                            sMsg = "IsValid field values are calculated. dt=" & GetDSMsg(sngDT, -1, 10000000, "0.00", "s")
                            SetMsg(sMsg)
                            sngDT = DateTime.Now.Ticks
                        End If
                    Catch ex As Exception
                        ' A failure at one offset is logged, and the loop goes on to the next
                        ' offset.
                        Write2Log("DoUnitPatch60 " & strSuffix & ": " & ex.ToString, False, -1, True, "", Nothing)
                    Finally
                        ' Removes the join and deletes the zonal table after each offset. Errors
                        ' are swallowed, since pTbl or the join may not exist when an earlier step
                        ' failed.
                        Try
                            ' delete the joindata
                            pDS = pTbl
                            pVarArr = New VarArray
                            pVarArr.Add(pFLay2.Name)
                            pVarArr.Add(pDS.Name)
                            pGeoProc.Execute("RemoveJoin_Management", pVarArr, Nothing)
                            If pDS.CanDelete() Then pDS.Delete()
                            pMouseCursor.SetCursor(2)

                            sMsg = "RemoveJoin_Management(" & pFLay2.Name & "," & pDS.Name & ") . dt=" & GetDSMsg(sngDT, -1, 10000000, "0.00", "s")
                            SetMsg(sMsg)
                            sngDT = DateTime.Now.Ticks
                        Catch
                        End Try
                    End Try
                Next
            Next
            '########################################################

            Dim strNValids As String = FN_ValidCount ' "NValids"
            ' Summary field names; ValueSum is also the name read back from each circle class
            ' below.
            Dim strValSum As String = "ValueSum"
            Dim strLayerName As String = FN_LayerName ' "LayerName"

            'Save the Summary table 
            Dim strTableSaved As String = strTargetLoc & strMapName & "_Summary"

            sMsg = "Construct " & strMapName & "_Summary table. dt=" & GetDSMsg(sngDT, -1, 10000000, "0.00", "s")
            SetMsg(sMsg)
            sngDT = DateTime.Now.Ticks
            '
            pVarArr = New VarArray
            ' The table is created as strMapName_Summary in the target location, which is the same
            ' path as strTableSaved.
            pVarArr.Add(pLayEFMHD.TargetLocation)
            pVarArr.Add(strMapName & "_Summary")

            pGeoProc.Execute("CreateTable_management", pVarArr, Nothing)
            pVarArr = New VarArray
            pVarArr.Add(strTableSaved)
            ' Arguments follow AddField's order: table, name, type, precision, scale, length,
            ' alias, nullability and required. LayerName is text of length 80.
            pVarArr.Add(strLayerName)
            pVarArr.Add("TEXT")
            pVarArr.Add("")
            pVarArr.Add("")
            pVarArr.Add("80")
            pVarArr.Add("")
            pVarArr.Add("NULLABLE")
            pVarArr.Add("")

            pGeoProc.Execute("AddField_management", pVarArr, Nothing)

            pVarArr = New VarArray
            pVarArr.Add(strTableSaved)
            pVarArr.Add(strNValids)

            pVarArr.Add("LONG")
            pVarArr.Add("")
            pVarArr.Add("")
            pVarArr.Add("")
            pVarArr.Add("")
            pVarArr.Add("NULLABLE")
            pVarArr.Add("")

            pGeoProc.Execute("AddField_management", pVarArr, Nothing)

            pVarArr = New VarArray
            pVarArr.Add(strTableSaved)
            pVarArr.Add(strValSum)
            pVarArr.Add("DOUBLE")
            pVarArr.Add("")
            pVarArr.Add("")
            pVarArr.Add("")
            pVarArr.Add("")
            pVarArr.Add("NULLABLE")
            pVarArr.Add("")

            pGeoProc.Execute("AddField_management", pVarArr, Nothing)

            ' If the summary table cannot be opened, scoring and best-layer steps are skipped and
            ' only a failure message is shown.
            pTbl = TryToOpenTableFromString(strTableSaved, Nothing)


            Dim pTblColl As ITableCollection


            If Not pTbl Is Nothing Then

                Dim indexLayerName As Integer
                Dim maxCount As Integer
                Dim maxBValue As Double
                Dim cBestLayer As IFeatureLayer
                Dim pFilter As IQueryFilter

                Try
                    ' Adding the table to the map's table collection makes the summary visible in
                    ' the document.
                    pTblColl = pMap
                    pTblColl.AddTable(pTbl)
                    ' Start values below any real count or sum, so the first layer scored always
                    ' becomes the current best, even with zero valid circles.
                    maxCount = Integer.MinValue
                    maxBValue = Double.MinValue
                    ' Row inserts run inside this edit session, which the Finally block closes
                    ' with CleanupEditSession(False).
                    pGPUtil.SetupEditSession(pTbl)
                    Dim jSV As Integer
                    Dim pSV As Integer
                    Dim pRow As IRow


                    jSV = pTbl.Fields.FindField(strNValids)
                    pSV = pTbl.Fields.FindField(strValSum)
                    indexLayerName = pTbl.Fields.FindField(strLayerName)


                    pCursor = pTbl.Search(Nothing, False)
                    For Each pFLay In lstCircles
                        Try
                            pFClass = pFLay.FeatureClass
                            '########################################
                            ' get the circle layer with the most valid circles - Best Circle
                            Dim cvalSumIndex As Integer = pFClass.Fields.FindField("ValueSum")
                            pFilter = New QueryFilter
                            pFilter.WhereClause = "IsValid=1"
                            pFeatCur = pFClass.Search(pFilter, False)
                            Dim pFeat As IFeature = pFeatCur.NextFeature
                            Dim sValueSum As Double = 0
                            Dim cValid As Integer = 0
                            Dim delta As Double

                            Do Until pFeat Is Nothing
                                Try
                                    ' A feature whose ValueSum cannot convert, such as a null,
                                    ' throws here. It is skipped without being counted or summed.
                                    delta = pFeat.Value(cvalSumIndex)
                                    sValueSum += delta
                                    cValid += 1
                                Catch ex As Exception

                                End Try
                                pFeat = pFeatCur.NextFeature
                            Loop
                            ' If there are more patches in this layer, it is a better patch.
                            If cValid > maxCount Then
                                maxCount = cValid
                                maxBValue = sValueSum
                                cBestLayer = pFLay
                            ElseIf cValid = maxCount AndAlso sValueSum > maxBValue Then
                                maxBValue = sValueSum
                                cBestLayer = pFLay
                            End If
                            '
                            pRow = pTbl.CreateRow()

                            pRow.Value(indexLayerName) = pFClass.AliasName
                            pRow.Value(jSV) = cValid
                            pRow.Value(pSV) = sValueSum
                            pRow.Store()

                            pMouseCursor.SetCursor(2)

                        Catch ex As Exception
                            ' A failure on one layer is logged, and the remaining layers are still
                            ' scored.
                            Write2Log("DoUnitPatch60 " & pFLay.Name & ": " & ex.ToString, False, -1, True, "", Nothing)
                        Finally
                            ' Feature cursors are COM objects and are released for each layer
                            ' instead of waiting for garbage collection.
                            If Not pFeatCur Is Nothing Then
                                Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCur)
                                pFeatCur = Nothing
                            End If
                        End Try
                    Next

                Catch ex As Exception
                Finally
                    If Not pCursor Is Nothing Then
                        Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                        pCursor = Nothing
                    End If
                    If Not pGPUtil Is Nothing Then
                        pGPUtil.CleanupEditSession(False)
                    End If
                End Try


                '###################
                'ADD BESTCIRCLE CODE
                If Not cBestLayer Is Nothing Then
                    'This Code is to create the Bestcircle layer

                    sMsg = "Constructing " & strMapName & "_BestCircles layer from " & cBestLayer.Name & " dt=" & GetDSMsg(sngDT, -1, 10000000, "0.00", "s")
                    SetMsg(sMsg)
                    sngDT = DateTime.Now.Ticks

                    '##########################################
                    '  creates a best layer  >>>> cBestLayer
                    pGeoProc.AddOutputsToMap = True
                    ' Copies the whole best layer to strMapName_Best. Outputs are switched on so
                    ' the copy is added to the map.
                    pVarArr = New VarArray
                    pVarArr.Add(cBestLayer)
                    pVarArr.Add(strTargetDataPath & strMapName & "_Best")
                    pGeoProc.Execute("CopyFeatures_management", pVarArr, Nothing)

                    'Add LayerName column 
                    pVarArr = New VarArray
                    ' Adds LayerName so each feature in the _Best class records which circle layer
                    ' it came from.
                    pVarArr.Add(strTargetDataPath & strMapName & "_Best")
                    pVarArr.Add(FN_LayerName)
                    pVarArr.Add("TEXT")
                    pVarArr.Add("")
                    pVarArr.Add("")
                    pVarArr.Add("80")
                    pVarArr.Add("")
                    pVarArr.Add("NULLABLE")
                    pVarArr.Add("")

                    pGeoProc.Execute("AddField_management", pVarArr, Nothing)

                    ' store the best layer name in the LayerName column of all rows
                    pVarArr = New VarArray
                    pVarArr.Add(strTargetDataPath & strMapName & "_Best")
                    pVarArr.Add(FN_LayerName)

                    ' Quoted so the Python expression is a string literal and every copied row
                    ' gets the best layer's name.
                    pVarArr.Add("""" & cBestLayer.Name & """")
                    pVarArr.Add("PYTHON")

                    pGeoProc.Execute("CalculateField_management", pVarArr, Nothing)

                    sMsg = "Done, constructing " & strMapName & "_BestCircles layer from " & cBestLayer.Name & ". dt=" & GetDSMsg(sngDT, -1, 10000000, "0.00", "s")
                    SetMsg(sMsg)
                    sngDT = DateTime.Now.Ticks

                    ' delete all features that have NULLS in the ValueSum field
                    pGeoProc.AddOutputsToMap = False
                    ' A temporary layer filtered to null ValueSum lets DeleteFeatures remove only
                    ' those rows from the _Best class.
                    Dim strNoFeatureLayer As String = "FLWithNullData"
                    Dim layerWhereExpression As String = "ValueSum is NULL"
                    pVarArr = New VarArray
                    Dim strBestCircleLayer As String = strTargetDataPath & strMapName & "_Best"
                    pVarArr.Add(strBestCircleLayer)
                    pVarArr.Add(strNoFeatureLayer)
                    pVarArr.Add(layerWhereExpression)
                    pGeoProc.Execute("MakeFeatureLayer_management", pVarArr, Nothing)

                    pVarArr = New VarArray

                    pVarArr.Add(strNoFeatureLayer)
                    pGeoProc.Execute("DeleteFeatures_Management", pVarArr, Nothing)
                    pMouseCursor.SetCursor(2)

                    Dim pBFClass As IFeatureClass

                    pBFClass = TryToOpenFeatureClassFromString(strTargetDataPath & strMapName & "_Best", pGPUtil)

                    If Not pBFClass Is Nothing Then
                        Dim pFCur As IFeatureCursor
                        Dim pFCur2 As IFeatureCursor
                        Dim pFeat As IFeature
                        Dim pFeatBestLayer As IFeature

                        ' Dissolving on IsValid leaves one feature per distinct IsValid value, so
                        ' the IsValid=1 feature covers the union of the best layer's valid
                        ' circles.
                        Dim strDsld As String = "%scratchworkspace%\" & cBestLayer.Name & "_Dsld"
                        pVarArr = New VarArray
                        pVarArr.Add(cBestLayer)
                        pVarArr.Add(strDsld)
                        pVarArr.Add(FN_IsValid)
                        pGeoProc.Execute("Dissolve_management", pVarArr, Nothing)

                        Dim pfldBestLayer As Integer
                        Dim cntUnitPatches As Integer = 0
                        Try
                            pfldBestLayer = pBFClass.Fields.FindField(FN_LayerName)

                            Dim pFClass2 As IFeatureClass
                            Dim pSpF As IPolygon
                            pFClass2 = TryToOpenFeatureClassFromString(strDsld, pGPUtil)
                            Dim pFilterF As IQueryFilter
                            ' After dissolve the field may appear under a name prefixed by the
                            ' best layer's name, so the filter falls back to that form.
                            If pFClass2.Fields.FindField(FN_IsValid) >= 0 Then
                                pFilter = New QueryFilter
                                pFilter.WhereClause = "IsValid=1"
                                pFilterF = pFilter
                            Else
                                pFilter = New QueryFilter
                                pFilter.WhereClause = cBestLayer.Name & "_IsValid=1"
                                pFilterF = pFilter

                            End If
                            ' Only the first matching dissolved feature is used as the reference
                            ' area.
                            pFCur = pFClass2.Search(pFilterF, False)
                            pFeat = pFCur.NextFeature
                            If Not pFeat Is Nothing Then
                                Dim pGFBest As IFeature
                                Dim pRelOp As IRelationalOperator
                                Dim pFilter2 As IQueryFilter

                                ' The reference shape is fixed before the loop. Circles added from
                                ' other layers are tested against it only, not against each other.
                                pSpF = pFeat.ShapeCopy
                                pRelOp = pSpF
                                For Each pFLay In lstCircles
                                    Try
                                        ' Layers are told apart by name, so the best layer itself
                                        ' is skipped.
                                        If pFLay.Name <> cBestLayer.Name Then
                                            Dim pSpS As IGeometry

                                            pFClass = pFLay.FeatureClass

                                            pFilter = New QueryFilter
                                            pFilter.WhereClause = "IsValid=1"
                                            pFilter2 = pFilter

                                            pFCur2 = pFClass.Search(pFilter2, False)
                                            pGFBest = pFCur2.NextFeature

                                            Do Until pGFBest Is Nothing
                                                pSpS = pGFBest.ShapeCopy
                                                ' Disjoint is true only when the shapes share no
                                                ' point, so a circle that merely touches the best
                                                ' area is not added.
                                                If pRelOp.Disjoint(pSpS) Then
                                                    pFeatBestLayer = pBFClass.CreateFeature

                                                    ' Attributes are copied first, then LayerName is
                                                    ' overwritten with the source layer's alias and the
                                                    ' shape is set.
                                                    CopyAttributes(pFeatBestLayer, pGFBest, Nothing)

                                                    If pfldBestLayer >= 0 Then
                                                        pFeatBestLayer.Value(pfldBestLayer) = pFClass.AliasName
                                                    End If

                                                    pFeatBestLayer.Shape = pSpS
                                                    pFeatBestLayer.Store()

                                                    cntUnitPatches += 1
                                                    sMsg = cntUnitPatches & " unit patche(s) added to " & strTargetDataPath & strMapName & "_Best layer."
                                                    SetMsg(sMsg)
                                                End If
                                                pGFBest = pFCur2.NextFeature

                                            Loop
                                        End If

                                        pMouseCursor.SetCursor(2)
                                    Catch ex As Exception
                                    Finally
                                        ' Released per layer so a cursor is not left open when the
                                        ' next layer is searched.
                                        If Not pFCur2 Is Nothing Then
                                            Runtime.InteropServices.Marshal.ReleaseComObject(pFCur2)
                                            pFCur2 = Nothing

                                        End If
                                    End Try
                                Next
                            End If
                        Catch ex As Exception
                        Finally
                            If Not pFCur Is Nothing Then
                                Runtime.InteropServices.Marshal.ReleaseComObject(pFCur)
                                pFCur = Nothing

                            End If
                        End Try

                    End If

                End If

            Else
                sMsg = "Construct " & strMapName & "_Summary table failed. dt=" & GetDSMsg(sngDT, -1, 10000000, "0.00", "s")
                SetMsg(sMsg)
                sngDT = DateTime.Now.Ticks

            End If

        Catch ex As Exception
            ' Any failure outside the inner handlers ends the run here and is written to the log.
            Write2Log("DoGeoEFMwork60A" & ex.ToString, False, -1, True, "", Nothing)
        Finally
            ' Restores the geoprocessor settings saved at the start on every exit path.
            If Not pGeoProc Is Nothing Then
                pGeoProc.AddOutputsToMap = gpAddPrevious
                pGeoProc.OverwriteOutput = gpOverwrite
                pGeoProc.SetEnvironmentValue("SnapRaster", strBValue)
            End If
            If Not pMouseCursor Is Nothing Then
                pMouseCursor.SetCursor(1)
            End If
            sMsg = "Patch creation process completed. dt=" & GetDSMsg(sngTot, -1, 10000000, "0.00", "s")
            pApProgMgr.SetMsg(sMsg)
        End Try
        ' Holds the circle layers built before any failure; it is Nothing only if setup failed
        ' before the list was created.
        Return lstCircles
    End Function

#End Region


End Class
