' Builds circular patches and scores each one against a raster through a chain of geoprocessing
' tools run through one GeoProcessor. The fit-grid raster is clipped to the functional patch
' layer, and circles are built from the centroid feature class. Zonal statistics are then summed
' per circle, and the result table is joined to a map layer over the circles. The sum is copied
' into ValueSum and, when a positive threshold is given, turned into a 0/1 IsValid flag. Each step
' reads the output path or layer name written by the step before it, so the order cannot change.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Catalog

Partial Public Class ApConfig
    Inherits ApConfigWork


#Region "Constants"


#End Region

#Region "Modules to create Functional patches and calculate height and isValid value"

    ''' <summary>
    ''' Runs the whole patch workflow and returns iResults; any exception is written to the log
    ''' instead of being passed to the caller.
    ''' </summary>
    Public Shared Function DoGeoEFMWork60(ByVal cApLayers As ApLayers, ByVal dR As Double, ByVal dShiftDelta As Double, ByVal dShiftDir As Double, ByVal dLevel As Double, Optional ByVal debugLevel As Integer = 15) As Integer
        '=== PARAMETERS
        '* dR = Circle radius
        '* dShiftDelta: m, >=0 shift amount to move one row from its previous row
        '* dShiftDir: degree, positive to right 0 right 90 up
        '* dLevel = Minimum EFM value (patch is solid if EFM is less than dLevel)
        '* debugLevel: 1-just create empty circle patches and save to geodatabase
        '* debugLevel: 2-create circle patches, build random heights, and do EFM


        Dim pApGP As IGeoProcessor

        Dim pIGPUtility As IGPUtilities2
        Dim pOutTable As ITable
        Dim pFC As IFeatureClass
        '------------


        Dim pIVArray As IVariantArray 'all geoprocess steps use a variant array

        Dim sMsg As String

        Dim tStart As Long = DateTime.Now.Ticks
        Dim t0 As Long = DateTime.Now.Ticks

        Dim iResults As Integer = 0
        Dim bolPGP_AddOutputsToMap As Boolean
        Dim bolPGP_OverwriteOutput As Boolean

        Dim pApLayer As ApLayer
        Dim pCircleFC As IFeatureClass

        Dim pFGridLayer As IFeatureLayer


        Dim fc As IFeatureClass

        Try

            Dim pDEMApLayer As ApLayer

            pIGPUtility = New GPUtilitiesClass
            pApGP = New GeoProcessorClass
            ' Overwriting lets a repeated run replace the fixed-name outputs FitGRD and
            ' ZonalTblTemp instead of failing because they already exist.
            pApGP.OverwriteOutput = True

            '1. Clip to HUC12 or DEFAULT
            pFGridLayer = cApLayers.GetApLayerByTagName(LN_FUNCTIONALPATCH).pLayer
            fc = pFGridLayer.FeatureClass

            'clip to HUC
            Dim iFld As Integer = fc.Fields.FindField("HYDROID")

            pDEMApLayer = cApLayers.GetApLayerByTagName(LN_FITGRID)
            '------------
            Dim sFitGrIDClip As String = "%scratchworkspace%\FitGRD"
            ' ExtractByMask takes the input raster, the mask and the output raster in that order;
            ' the geoprocessor expands the %scratchworkspace% token in the output path.
            pIVArray = New VarArray
            pIVArray.Add(pDEMApLayer.FullDataPathFC)
            pIVArray.Add(pFGridLayer)
            pIVArray.Add(sFitGrIDClip)

            pApGP.Execute("ExtractByMask", pIVArray, Nothing)

            pFC = CType(cApLayers.GetApLayerByTagName(LN_EFMCENTROID).pLayer, IFeatureLayer).FeatureClass
            pApLayer = cApLayers.GetApLayerByTagName(LN_EFMUnitPATCH)

            ' Every later step works on the returned circle feature class, so the rest of the
            ' method depends on this call.
            pCircleFC = ConstructCircles(pFGridLayer, pFC, dR, dShiftDelta, dShiftDir, dLevel, _
                   pApLayer.FullDataPathFC, debugLevel)
            If dShiftDelta > 0.0 Then
                Dim cs As Double = Math.Cos(dShiftDir / 180.0 * Math.PI)
                Dim sn As Double = Math.Sin(dShiftDir / 180.0 * Math.PI)
            End If

            iFld = fc.Fields.FindField("HYDROID")
            'End of clip
            '------------

            pIGPUtility.SetupEditSession(CType(pFC, IClass))

            sMsg = "Circle polygons are created and saved to " & s & ". Getting Zonal Values.... dt=" & _
                ApConfigBasic.GetDSMsg(tStart)
            SetMsg(sMsg)

            ' Resetting tStart before each step makes every message report only that step's time,
            ' while t0 keeps the total.
            tStart = DateTime.Now.Ticks


            Dim pTablePath As String = "ZonalTblTemp"
            Dim pTableLayer As IFeatureLayer
            pTableLayer = New FeatureLayer
            pTableLayer.FeatureClass = pCircleFC
            pTableLayer.Name = pCircleFC.AliasName
            pApProgMgr.pMap.AddLayer(pTableLayer)

            ' IIf adds a backslash only when one is missing, so a target location "Out" and "Out\"
            ' both give "Out\ZonalTblTemp".
            Dim sTbl As String = (IIf(pApLayer.TargetLocation.EndsWith("\"), pApLayer.TargetLocation, pApLayer.TargetLocation & "\")) & pTablePath

            ' Zones come from the circle OID field, so the table gets one row per circle keyed by
            ' OID; "DATA" makes the tool skip NoData cells when it sums.
            pIVArray = New VarArray
            pIVArray.Add(pApLayer.FullDataPathFC)
            pIVArray.Add(pCircleFC.OIDFieldName)
            pIVArray.Add(sFitGrIDClip)
            pIVArray.Add(sTbl)
            pIVArray.Add("DATA")

            ' Switching this off keeps the statistics table out of the map; only the circle layer
            ' added above takes part in the join.
            pApGP.AddOutputsToMap = False
            pApGP.Execute("ZonalStatisticsAsTable_sa", pIVArray, Nothing)

            sMsg = "Done with ZonalStatistics. dt=" & ApConfigBasic.GetDSMsg(tStart)
            SetMsg(sMsg)
            tStart = DateTime.Now.Ticks

            pOutTable = TryToOpenTableFromString(sTbl, pIGPUtility)

            ' The field with the sum is found by name, first as SUM and then as SUM_. If neither
            ' exists, the user picks from a list of the table's numeric fields.
            Dim sSumFld As String = "SUM"
            'In version 10.2 the field's name is "SUM_"
            If pOutTable.Fields.FindField(sSumFld) < 0 Then
                sSumFld &= "_"
                If pOutTable.Fields.FindField(sSumFld) < 0 Then
                    Dim iField As Integer
                    Dim iNumOfField As Integer = 0
                    Dim listDlg As IListDialog = New ListDialog
                    Dim fields(-1) As String

                    For iField = 0 To pOutTable.Fields.FieldCount - 1
                        Dim fld As IField = pOutTable.Fields.Field(iField)
                        If (fld.Type = esriFieldType.esriFieldTypeDouble OrElse fld.Type = esriFieldType.esriFieldTypeSingle OrElse _
                            fld.Type = esriFieldType.esriFieldTypeInteger OrElse fld.Type = esriFieldType.esriFieldTypeSmallInteger) Then
                            ReDim Preserve fields(iNumOfField)
                            fields(iNumOfField) = fld.Name
                            listDlg.AddString(fld.Name)
                            iNumOfField += 1
                        End If
                    Next
                    'fields holds name of the field name with numeric type
                    If listDlg.DoModal("Select a field", 0, pApProgMgr.pApp.hWnd) Then
                        'take the selected event from a list dialog
                        sSumFld = fields(listDlg.Choice)
                    End If
                End If
            End If

            'Add joined table has SUM field to the circle layer
            JoinTableToLayer(CType(pTableLayer, IGeoFeatureLayer), pOutTable, _
                             pCircleFC.OIDFieldName, pCircleFC.OIDFieldName & "_1", Nothing)

            ' After the join, field names are prefixed by their table name, and CalculateField's
            ' Python syntax wraps them in "!". So with alias C the source reads
            ' "!ZonalTblTemp.SUM!" and the target reads "C.ValueSum".
            Dim sValueSrc As String = "!" & pTablePath & "." & sSumFld & "!"
            Dim sValueTarget As String = pCircleFC.AliasName & ".ValueSum"

            pIVArray = New VarArray
            pIVArray.Add(pTableLayer.Name)
            pIVArray.Add(sValueTarget)
            pIVArray.Add(sValueSrc)
            pIVArray.Add("PYTHON")

            pApGP.Execute("CalculateField_management", pIVArray, Nothing)

            sMsg = "ValueSum field values calculated. dt=" & ApConfigBasic.GetDSMsg(tStart)
            SetMsg(sMsg)
            tStart = DateTime.Now.Ticks
            ' IsValid is only written when dLevel is above zero; with zero or a negative level the
            ' field is left unchanged.
            If dLevel > 0.0 Then
                sValueSrc = sValueTarget
                sValueTarget = pCircleFC.AliasName & ".IsValid"
                Dim sFunc As String
                ' Python reads blocks from indentation, so the four and eight spaces from Space()
                ' are required. With level 10, a ValueSum of 12.5 gives 1 and 8 gives 0; a value
                ' equal to the level counts as 1.
                sFunc = "def IsOK(val, level):"
                sFunc &= vbCrLf & Space(4) & "i = 0"
                sFunc &= vbCrLf & Space(4) & "if(val>=level):"
                sFunc &= vbCrLf & Space(8) & "i = 1"
                sFunc &= vbCrLf & Space(4) & "else:"
                sFunc &= vbCrLf & Space(8) & "i = 0"
                sFunc &= vbCrLf & Space(4) & "return i"

                pIVArray = New VarArray
                pIVArray.Add(pTableLayer.Name)
                pIVArray.Add(sValueTarget)
                ' Formatting with InvariantCulture keeps a dot as the decimal sign, so a level of
                ' 0.5 stays valid Python on systems that would print "0,5".
                pIVArray.Add("IsOK(!" & sValueSrc & "!," & dLevel.ToString(System.Globalization.CultureInfo.InvariantCulture) & ")")
                pIVArray.Add("Python")
                pIVArray.Add(sFunc)
                pApGP.Execute("CalculateField_management", pIVArray, Nothing)

            End If
        Catch ex As Exception
            ApConfigWork.Write2Log("DoGeoEFMwork60A" & ex.ToString)
        Finally
            ' The two output flags are set from the locals here whether the steps succeeded or
            ' threw.
            If pApGP IsNot Nothing Then
                pApGP.AddOutputsToMap = bolPGP_AddOutputsToMap
                pApGP.OverwriteOutput = bolPGP_OverwriteOutput
            End If

            ' The edit session is cleaned up only if pFC was assigned, which happens before the
            ' session is set up.
            If pIGPUtility IsNot Nothing AndAlso pFC IsNot Nothing Then
                pIGPUtility.CleanupEditSession(False)
            End If

            ' Uses t0 rather than tStart, so this message gives the elapsed time of the whole
            ' method.
            sMsg = "Patch creation process completed. dt=" & ApConfigBasic.GetDSMsg(t0)
            pApProgMgr.SetMsg(sMsg)

        End Try

        Return iResults

    End Function


#End Region


End Class
