' Clips a fit grid to functional patches, builds circle polygons around centroids and scores each
' circle by the summed grid values inside it. The Geoprocessor runs ExtractByMask,
' ZonalStatisticsAsTable and CalculateField in order. Each step depends on the previous one: the
' scratch raster feeds the zonal statistics, and the table joined onto the circle layer feeds the
' field calculations. Failures are logged, and the Finally block always resets Geoprocessor flags,
' closes the edit session and reports total elapsed time.
Option Explicit On
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Partial Public Class ApConfig
    Inherits ApConfigWork

    ''' <summary>
    ''' dR, dShiftDelta, dShiftDir and dLevel go straight to ConstructCircles. dLevel also decides
    ''' whether the IsValid flag is computed.
    ''' </summary>
    Public Shared Function DoGeoEFMWork60(ByVal cApLayers As ApLayers, ByVal dR As Double, ByVal dShiftDelta As Double, ByVal dShiftDir As Double, ByVal dLevel As Double, Optional ByVal debugLevel As Integer = 15) As Integer
        Dim bAddOutputsToMap As Boolean
        Dim bOverwriteOutput As Boolean
        Dim pFeatureClass2 As IFeatureClass = Nothing
        Dim pGP As IGeoProcessor = Nothing
        Dim pGPUtil As IGPUtilities2 = Nothing
        Dim iErr As Integer = 0
        ' dtS times the whole run for the final message. dtS1 is reset after each stage so each
        ' message reports only that stage's duration.
        Dim dtS As Long = DateTime.Now.Ticks
        Dim dtS1 As Long = DateTime.Now.Ticks
        '  get parameters 
        Dim IDX As Integer = 0 ' new ID if called to create an additioal EFM

        '  get parameters
        Dim dDX As Double = 0.0
        Dim dDY As Double = 0.0
        Dim pLayer As ApLayer
        Dim pLayer2 As ApLayer
        Dim pLayerGrid As ApLayer
        ''''''''''''''' GeoProcessor 
        Dim pFeatureClass As IFeatureClass
        Dim pCircles As IFeatureClass
        Dim iFID As Integer
        Dim sMsg As String

        Try
            pGPUtil = New GPUtilitiesClass
            pGP = New GeoProcessorClass
            pGP.OverwriteOutput = True
            pLayer = cApLayers.GetApLayerByTagName(LN_FUNCTIONALPATCH)
            Dim pFL As IFeatureLayer = pLayer.pLayer
            pFeatureClass = pFL.FeatureClass
            iFID = pFeatureClass.Fields.FindField("HYDROID")
            pLayerGrid = cApLayers.GetApLayerByTagName(LN_FITGRID)
            ' Output of ExtractByMask and later the value raster for the zonal statistics, so both
            ' steps must use this same scratch path.
            Dim sCWS As String = "%scratchworkspace%\FitGRD"
            Dim pVarArray As IVariantArray = New VarArray
            pVarArray.Add(pLayerGrid.FullDataPathFC)
            pVarArray.Add(pFL)
            pVarArray.Add(sCWS)
            ' The functional patch layer is the mask, so grid cells outside the patches become
            ' NoData and do not add to any circle's sum.
            pGP.Execute("ExtractByMask", pVarArray, Nothing)

            pLayer = cApLayers.GetApLayerByTagName(LN_EFMCENTROID)
            Dim pFLCenter As IFeatureLayer = pLayer.pLayer
            pFeatureClass2 = pFLCenter.FeatureClass
            pLayer2 = cApLayers.GetApLayerByTagName(LN_EFMUnitPATCH)
            ' Circles are written to the EFM unit patch feature class. Its path, not the map
            ' layer, is passed as the zone input to the zonal statistics below.
            pCircles = ConstructCircles(pFL, pFeatureClass2, dR, dShiftDelta, dShiftDir, dLevel, pLayer2.FullDataPathFC, debugLevel)

            If dShiftDelta > 0 Then
                ' Direction is in degrees, counterclockwise from east. For example, delta 10 and
                ' direction 90 give dDX of about 0 and dDY of 10.
                dDX = dShiftDelta * Math.Cos(dShiftDir / 180 * Math.PI)
                dDY = dShiftDelta * Math.Sin(dShiftDir / 180 * Math.PI)

            End If
            ''''''''''''''' GeoProcessor 
            iFID = pFeatureClass.Fields.FindField("HYDROID")
            ' Paired with CleanupEditSession in Finally, which runs only if pFeatureClass2 was
            ' assigned.
            pGPUtil.SetupEditSession(pFeatureClass2)
            ''''''''''''''''''''''''''''''''''
            ' pCircles is the Circles
            ''''''''''''''''''''''''''''''''''
            sMsg = "Circle polygons are created and saved to " & s & ". Getting Zonal Values.... dt=" & GetDSMsg(dtS1, -1L, 10000000L, "0.00", "s")
            SetMsg(sMsg)
            dtS1 = DateTime.Now.Ticks
            '''''''''' Now make zonal values 
            Dim sTB As String = "ZonalTblTemp"
            Dim zonalLayer As New FeatureLayerClass
            zonalLayer.FeatureClass = pCircles
            zonalLayer.Name = pCircles.AliasName
            Dim pZonalLayer As IFeatureLayer = zonalLayer
            ' The circles must be a map layer because the join and CalculateField below address it
            ' by layer name.
            pApProgMgr.pMap.AddLayer(pZonalLayer)
            ' Avoids a doubled or missing separator, e.g. "out\" and "out" both give
            ' "out\ZonalTblTemp".
            Dim sTableFullName As String = IIf(pLayer2.TargetLocation.EndsWith("\"), pLayer2.TargetLocation, pLayer2.TargetLocation & "\") & sTB
            pVarArray = New VarArray
            pVarArray.Add(pLayer2.FullDataPathFC)
            pVarArray.Add(pCircles.OIDFieldName)
            pVarArray.Add(sCWS)
            pVarArray.Add(sTableFullName)
            ' Zones use the circles' OID field, giving one row per circle. "DATA" makes NoData
            ' cells ignored when summing.
            pVarArray.Add("DATA")
            pGP.AddOutputsToMap = False
            pGP.Execute("ZonalStatisticsAsTable_sa", pVarArray, Nothing)
            sMsg = "Done with ZonalStatistics. dt=" & GetDSMsg(dtS1, -1L, 10000000L, "0.00", "s")
            SetMsg(sMsg)
            dtS1 = DateTime.Now.Ticks
            Dim pTable As ITable = TryToOpenTableFromString(sTableFullName, pGPUtil)
            Dim sField As String = "SUM"
            ' The sum column may be named "SUM" or "SUM_" depending on the output format. If
            ' neither exists, the user picks a numeric field.
            If pTable.Fields.FindField(sField) < 0 Then
                sField = "SUM_"
                If pTable.Fields.FindField(sField) < 0 Then
                    Dim iCount As Integer = 0
                    Dim pListDlg As IListDialog = New ListDialogClass
                    Dim sFields(-1) As String
                    For iField As Integer = 0 To pTable.Fields.FieldCount - 1
                        Dim pField As IField = pTable.Fields.Field(iField)
                        If pField.Type = esriFieldType.esriFieldTypeDouble OrElse pField.Type = esriFieldType.esriFieldTypeSingle OrElse pField.Type = esriFieldType.esriFieldTypeInteger OrElse pField.Type = esriFieldType.esriFieldTypeSmallInteger Then
                            ' sFields is filled in the same order as the dialog entries, so Choice
                            ' indexes straight into it. If the dialog is cancelled, sField stays
                            ' "SUM_".
                            ReDim Preserve sFields(iCount)
                            sFields(iCount) = pField.Name
                            pListDlg.AddString(pField.Name)
                            iCount += 1
                        End If
                    Next
                    If pListDlg.DoModal("Select a field", 0, pApProgMgr.pApp.hWnd) Then sField = sFields(pListDlg.Choice)
                End If
            End If
            ' Joins each circle's OID to the table's OID_1 column. After the join, field names
            ' carry their table prefix.
            Dim bJoined As Boolean = JoinTableToLayer(pZonalLayer, pTable, pCircles.OIDFieldName, pCircles.OIDFieldName & "_1", sMsg)
            ' Python field reference in the form !ZonalTblTemp.SUM!, using the joined table's
            ' prefixed name.
            Dim sValueSum As String = "!" & sTB & "." & sField & "!"
            Dim sInfoValueSum As String = pCircles.AliasName & "." & "ValueSum"
            pVarArray = New VarArray
            pVarArray.Add(pZonalLayer.Name)
            pVarArray.Add(sInfoValueSum)
            pVarArray.Add(sValueSum)
            pVarArray.Add("PYTHON")
            pGP.Execute("CalculateField_management", pVarArray, Nothing)
            sMsg = "ValueSum field values calculated. dt=" & GetDSMsg(dtS1, -1L, 10000000L, "0.00", "s")
            SetMsg(sMsg)
            dtS1 = DateTime.Now.Ticks
            If dLevel > 0 Then
                sValueSum = sInfoValueSum
                sInfoValueSum = pCircles.AliasName & "." & "IsValid"
                ' Python code block: IsOK returns 1 when the value reaches the level and 0
                ' otherwise. For example, val 5 and level 3 give 1.
                Dim sCode As String = "def IsOK(val, level):"
                sCode &= vbCrLf & Space(4) & "i = 0"
                sCode &= vbCrLf & Space(4) & "if(val>=level):"
                sCode &= vbCrLf & Space(8) & "i = 1"
                sCode &= vbCrLf & Space(4) & "else:"
                sCode &= vbCrLf & Space(8) & "i = 0"
                sCode &= vbCrLf & Space(4) & "return i"
                pVarArray = New VarArray
                pVarArray.Add(pZonalLayer.Name)
                pVarArray.Add(sInfoValueSum)
                ' InvariantCulture keeps a dot decimal, so 2.5 stays "2.5" in the Python
                ' expression whatever the system locale.
                pVarArray.Add("IsOK(!" & sValueSum & "!," & dLevel.ToString(System.Globalization.CultureInfo.InvariantCulture) & ")")
                pVarArray.Add("Python")
                pVarArray.Add(sCode)
                pGP.Execute("CalculateField_management", pVarArray, Nothing)
            End If
        Catch ex As Exception
            ' Errors are logged and not rethrown, so the caller gets the return value even after a
            ' failed step.
            Write2Log("DoGeoEFMwork60A" & ex.ToString, False, -1L, True, "", Nothing)
        Finally
            If Not pGP Is Nothing Then
                ' Runs even after an exception, so the shared Geoprocessor's flags are reset to
                ' these locals' values whatever happened.
                pGP.AddOutputsToMap = bAddOutputsToMap
                pGP.OverwriteOutput = bOverwriteOutput
            End If
            If Not pGPUtil Is Nothing AndAlso Not pFeatureClass2 Is Nothing Then pGPUtil.CleanupEditSession(False)
            sMsg = "Patch creation process completed. dt=" & GetDSMsg(dtS, -1L, 10000000L, "0.00", "s")
            pApProgMgr.SetMsg(sMsg)
        End Try
        ' IDX is set to 0 at its declaration and not assigned again in this method.
        Return IDX
    End Function
End Class
